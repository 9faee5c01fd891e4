' Parses MPEG transport stream packets into the program and service tables they carry and attaches
' measured per-PID rates to those tables. PacketCollection loads packets from a raw TS file or
' from a file of 256-byte records, filters, sorts and concatenates them by PID, and builds new
' sections into packets with a CRC-32. InputStream.Set takes a packet collection and an optional
' rate array indexed by PID, and rebuilds the PAT, CAT, PMTs and the DVB and ATSC tables by
' routing each packet on its PID and table_id. It then copies rates onto the table entries, lists
' rated PIDs that no table mentions as Ghost objects, and raises AfterSet and, if a rate moved,
' RateChanged. The table properties reflect only the last Set; changing Standard or exporting to
' an OutputStream works from that state.
Imports MyClasses.MyMath
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.Descriptors
Partial Public Class DTVStream
    Partial Public Class Collections
        Partial Public Class PacketCollection
            Inherits CollectionBase

            ''' <summary>
            ''' Removes in place. The index advances only when a packet is kept, because RemoveAt
            ''' shifts the next packet into the same slot. Example: for PIDs [5, 5, 7] with PID 5,
            ''' index 0 is removed twice and then 7 is kept at index 0.
            ''' </summary>
            Public Sub RemoveByPID(ByVal PID As UInt16)
                Dim a As UInt16
                Do While a < Me.List.Count
                    If Me.List(a).PID = PID Then
                        Me.List.RemoveAt(a)
                    Else
                        a += 1US
                    End If
                Loop
            End Sub
            Public Sub Clear()
                Me.List.Clear()
            End Sub
            ''' <summary>
            ''' Appends the same packet references in the source's order. Passing this collection to
            ''' itself would change the list while it is being enumerated, which throws
            ''' InvalidOperationException.
            ''' </summary>
            Public Sub AddRange(ByVal Packets As PacketCollection)
                For Each pk As Packet In Packets
                    Me.List.Add(pk)
                Next
            End Sub
            ''' <summary>
            ''' Reads the PID from raw header bytes 1 and 2, masked to 13 bits, instead of using
            ''' Packet.PID. Returns positions in ascending order, or an empty array when nothing
            ''' matches. The array grows by one element per match.
            ''' </summary>
            Public Function GetAllIndicesOf(ByVal PID As UInt16) As Integer()
                Dim indices(-1) As Integer
                For b As Integer = 0 To Me.List.Count - 1
                    If (FormatUInt16(Me.List.Item(b)(1), Me.List.Item(b)(2)) And &H1FFF) = PID Then
                        Array.Resize(indices, indices.Length + 1)
                        indices(indices.Length - 1) = b
                    End If
                Next
                Return indices
            End Function
            ''' <summary>
            ''' Numbers the continuity counters of the packets on this PID from 0 in their order
            ''' (payload only), so tables built apart that share the PID count on across each other.
            ''' </summary>
            Public Sub RunOnContinuityCounters(ByVal PID As UInt16)
                Dim indices() As Integer = GetAllIndicesOf(PID)
                For i As Integer = 0 To indices.Length - 1
                    ' Byte 3 is rewritten whole, so scrambling bits and any adaptation-field flag
                    ' are cleared. Example: the 16th packet (i = 15) gets &H1F and the 17th (i =
                    ' 16) wraps to &H10.
                    Item(indices(i))(3) = &H10 Or (i And &HF)
                Next
            End Sub
            ''' <summary>
            ''' Concatenates each packet's bytes in list order, so n packets of 188 bytes give 188·n
            ''' bytes. An empty collection gives an empty array.
            ''' </summary>
            Public Function GetBytes() As Byte()
                Dim bytes(-1) As Byte
                For Each pk As Packet In Me.List
                    Array.Resize(bytes, bytes.Length + pk.GetBytes.Length)
                    Array.Copy(pk.GetBytes, 0, bytes, bytes.Length - pk.GetBytes.Length, pk.GetBytes.Length)
                Next
                Return bytes
            End Function
            ''' <summary>
            ''' Replaces the current contents with packets read from a record file.
            ''' </summary>
            Public Sub FromFile(ByVal Path As String)
                Me.List.Clear()
                Dim fileBytes() As Byte = IO.File.ReadAllBytes(Path)
                ' Records are 256 bytes apart and only the first 188 bytes of each are used, so a
                ' record counts once those 188 bytes are in the file.
                For b As Integer = 0 To (fileBytes.Length + 68) \ 256 - 1
                    ' Example of the record count: a 444-byte file gives (444 + 68) \ 256 = 2
                    ' records, and the second uses bytes 256–443. A 443-byte file gives only 1
                    ' record.
                    Dim packetBytes(187) As Byte
                    Array.Copy(fileBytes, b * 256, packetBytes, 0, 188)
                    ' Swaps every byte pair, so each 16-bit word in the record comes out in the
                    ' opposite byte order. Since 188 is even, that is 94 swaps and no byte is left
                    ' over.
                    For d As Integer = 1 To packetBytes.Length - 1 Step 2
                        Dim tmp As Byte = packetBytes(d - 1)
                        packetBytes(d - 1) = packetBytes(d)
                        packetBytes(d) = tmp
                    Next
                    Me.List.Add(New Packet(packetBytes))
                Next
            End Sub
            ''' <summary>
            ''' Replaces the contents with 188-byte packets from a plain transport stream file.
            ''' </summary>
            Public Sub FromTSFile(Path As String)
                Me.List.Clear()
                Dim fileBytes() As Byte = IO.File.ReadAllBytes(Path)
                Dim pos As Integer = 0
                ' A position is accepted only when both it and the byte 188 further on are &H47,
                ' so a stray &H47 inside payload does not set the alignment. If no such pair
                ' exists, the search indexes past the array and throws IndexOutOfRangeException.
                Do Until fileBytes(pos) = &H47 AndAlso fileBytes(pos + 188) = &H47
                    pos += 1
                Loop
                Do
                    Dim packetBytes(187) As Byte
                    Array.Copy(fileBytes, pos, packetBytes, 0, 188)
                    Me.List.Add(New Packet(packetBytes))
                    pos += 188
                Loop While pos <= fileBytes.Length - 188 AndAlso fileBytes(pos) = &H47
            End Sub
            ''' <summary>
            ''' Groups packets by PID in ascending order and keeps their relative order within each
            ''' PID. The work grows with the number of distinct PIDs times the number of packets.
            ''' </summary>
            Public Sub SortByPID()
                'находим все pid
                Dim pids As New List(Of UInt16)
                For Each pk As Packet In Me.InnerList
                    If Not pids.Contains(pk.PID) Then pids.Add(pk.PID)
                Next
                'сортируем
                pids.Sort()
                Dim sorted As New PacketCollection
                'собираем
                For Each pid As UInt16 In pids
                    For Each pk As Packet In Me.InnerList
                        If pk.PID = pid Then sorted.Add(pk)
                    Next
                Next
                ' The list is refilled through InnerList, so CollectionBase's OnClear and OnInsert
                ' hooks are not called for this reordering.
                Me.InnerList.Clear()
                Me.InnerList.AddRange(sorted)
            End Sub
            ''' <summary>
            ''' Returns one of the two bytes that hold section_length in a section header. The high
            ''' byte is ORed with &amp;HB0, which sets section_syntax_indicator and both reserved
            ''' bits, leaving the low nibble for the top 4 bits of the 12-bit length. Example: a
            ''' length of &amp;H12D gives &amp;HB1 for the MS byte and &amp;H2D for the LS byte.
            ''' Lengths must stay below &amp;H1000 for the &amp;HB0 bits to remain intact.
            ''' </summary>
            Public Shared Function GetSectionLengthBytes(ByVal SectionLength As UInt16, ByVal MSbyte As Boolean) As Byte
                Dim result As UInt16
                If MSbyte Then
                    result = SectionLength And &HFF00
                    result >>= 8
                    result = result Or &HB0
                Else
                    result = SectionLength And &HFF
                End If
                Return CByte(result)
            End Function
            ''' <summary>
            ''' Splits one section, plus its CRC, into payload-only packets on PID. The first packet
            ''' carries 183 bytes after the pointer field and each later one carries 184. Example:
            ''' 400 data bytes plus 4 CRC bytes is 404, so 404 − 183 = 221 and ceil(221 / 184) = 2,
            ''' giving 3 packets carrying 183, 184 and 37 bytes. Data is passed ByVal, so the Resize
            ''' below lengthens only the local reference and the caller's array keeps its length.
            ''' </summary>
            Public Shared Function BuildSection(ByVal Data() As Byte, ByVal PID As UInt16, Optional ByVal FirstCounter As Integer = 0) As PacketCollection
                Dim packetCount As Byte
                If Data.Length <= 179 Then
                    packetCount = 1
                Else
                    packetCount = Math.Ceiling((Data.Length + 4 - 183) / 184) + 1
                End If
                Dim packets As New PacketCollection
                ' The CRC is taken over the data alone, before its four bytes are reversed and
                ' appended to the end.
                Dim checksum() As Byte = GetCRC32(Data)
                Array.Reverse(checksum)
                Array.Resize(Data, Data.Length + 4)
                Array.Copy(checksum, 0, Data, Data.Length - 4, 4)
                Dim dataindex As UInt16
                For a As Byte = 0 To packetCount - 1
                    Dim packetBytes(187) As Byte
                    ' Each packet starts filled with &HFF, so the bytes after the last section
                    ' byte are stuffing.
                    For b As Byte = 0 To 187
                        packetBytes(b) = &HFF
                    Next
                    packets.Add(New Packet(packetBytes))
                    packets(a)(0) = &H47
                    packets(a)(2) = GetBytesFromUInt16(PID, False)
                    ' 16 sets adaptation_field_control to payload only. The continuity counter
                    ' runs on from FirstCounter, the packets the table already has on this PID,
                    ' and wraps in the low nibble.
                    packets(a)(3) = 16 Or ((FirstCounter + a) And &HF)
                    If a = 0 Then
                        ' The &H40 bit sets payload_unit_start_indicator on the first packet only.
                        ' Pointer field byte 4 is 0, so the section begins at byte 5.
                        packets(a)(1) = GetBytesFromUInt16(PID, True) Or &H40
                        packets(a)(4) = 0
                        For b As Byte = 5 To 187
                            packets(a)(b) = Data(dataindex)
                            dataindex += 1US
                            ' Stops once every data and CRC byte is written; the remaining bytes
                            ' keep their &HFF fill.
                            If dataindex = Data.Length Then Exit For
                        Next
                    Else
                        packets(a)(1) = GetBytesFromUInt16(PID, True)
                        For b As Byte = 4 To 187
                            packets(a)(b) = Data(dataindex)
                            dataindex += 1US
                            If dataindex = Data.Length Then Exit For
                        Next
                    End If
                Next
                Return packets
            End Function
            ''' <summary>
            ''' Computes CRC-32/MPEG-2 over the data: polynomial &amp;H04C11DB7, initial value
            ''' &amp;HFFFFFFFF, bits taken most significant first, no reflection and no final XOR.
            ''' An empty array leaves the CRC at &amp;HFFFFFFFF.
            ''' </summary>
            Public Shared Function GetCRC32(ByVal data() As Byte) As Byte()
                Dim crc, xor1 As UInt32
                crc = &HFFFFFFFFUI
                For Each b As Byte In data
                    For c As Byte = 0 To 7
                        ' Compares the next data bit with the CRC's top bit. When they differ, the
                        ' shifted register is XORed with the polynomial. Shifting the Byte left
                        ' drops its top bit, which moves the next bit into position 7.
                        xor1 = (b >> 7) Xor (crc >> 31)
                        If xor1 Then crc = (crc << 1) Xor &H4C11DB7 Else crc <<= 1
                        b <<= 1
                    Next
                Next
                Return {GetBytesFromUInt32(crc, 0), GetBytesFromUInt32(crc, 1), GetBytesFromUInt32(crc, 2), GetBytesFromUInt32(crc, 3)}
            End Function
        End Class
    End Class
    ''' <summary>
    ''' Holds a PID and rate that InputStream.Set found in the rate array but that no parsed table
    ''' references. PID and rate are fixed at construction, and Tag is free for the caller's use.
    ''' </summary>
    Public Class Ghost
        Private _PID As UInt16
        Private _Rate As UInt32
        Private _Tag As Object
        Public ReadOnly Property PID() As UInt16
            Get
                Return _PID
            End Get
        End Property
        Public ReadOnly Property Rate() As UInt32
            Get
                Return _Rate
            End Get
        End Property
        Public Property Tag() As Object
            Get
                Return _Tag
            End Get
            Set(ByVal value As Object)
                _Tag = value
            End Set
        End Property
        Public Sub New(ByVal pid As UInt16, ByVal rate As UInt32)
            Me._PID = pid
            Me._Rate = rate
        End Sub
    End Class
    Partial Public Class InputStream
        Private _Packets As New Collections.PacketCollection
        ''' <summary>
        ''' Defaults to DVB. This value decides which tables are exported and whether the base PID
        ''' is excluded when ghosts are listed.
        ''' </summary>
        Private _Standard As DTVStream.DTVStandard = DTVStandard.DVB

        Private _PAT As PAT
        Private _PMTs As New Collections.PMTCollection

        Private _CAT As CAT

        'cat pid = 1
        'emm pid is provided by cat

        Private _NIT As NIT
        Private _SDT As SDT
        Private _EITPresent, _MIPPresent As Boolean

        Private _MGT As MGT
        Private _TVCT As TVCT
        Private _CVCT As CVCT
        Private _EITs As New ATSCTables.Collections.EITCollection
        Private _ETT As ETT
        Private _STTPresent, _RRTPresent As Boolean

        Private _Ghosts As New Collections.GhostCollection

        Private _Tag As Object

        ''' <summary>
        ''' Holds one rate per 13-bit PID, indices 0 to &amp;H1FFF. Set replaces it with the array
        ''' it is given, and compares against it to detect changes.
        ''' </summary>
        Private _Rates(&H1FFF) As UInt32

        ''' <summary>
        ''' When False, Set still rebuilds everything but raises neither AfterSet nor RateChanged.
        ''' </summary>
        Private _RaiseEvents As Boolean = True
        Private _IsRateChanged As Boolean
        Public Event AfterSet As AfterSetEventHandler
        Public ReadOnly Property Packets() As Collections.PacketCollection
            Get
                Return Me._Packets
            End Get
        End Property
        Public Property Standard() As DTVStandard
            Get
                Return Me._Standard
            End Get
            Set(ByVal value As DTVStandard)
                ' Re-runs Set on the current packets so that ghost filtering reflects the new
                ' standard. The current rate array is passed as the new rates, so each rate is
                ' compared with itself, and IsRateChanged comes out False whenever that array was
                ' already stored.
                Me._Standard = value
                If Me._Packets.Count = 0 Then Exit Property
                Me.Set(Me._Packets, True, Me._Rates)
            End Set
        End Property
        Public ReadOnly Property PAT() As PAT
            Get
                Return Me._PAT
            End Get
        End Property
        Public ReadOnly Property PMTs() As Collections.PMTCollection
            Get
                Return Me._PMTs
            End Get
        End Property
        Public ReadOnly Property CAT() As CAT
            Get
                Return Me._CAT
            End Get
        End Property
        Public ReadOnly Property NIT() As NIT
            Get
                Return Me._NIT
            End Get
        End Property
        Public ReadOnly Property SDT() As SDT
            Get
                Return Me._SDT
            End Get
        End Property
        Public ReadOnly Property EITPresent() As Boolean
            Get
                Return Me._EITPresent
            End Get
        End Property
        Public ReadOnly Property MIPPresent() As Boolean
            Get
                Return Me._MIPPresent
            End Get
        End Property
        Public ReadOnly Property MGT() As MGT
            Get
                Return Me._MGT
            End Get
        End Property
        Public ReadOnly Property TVCT() As TVCT
            Get
                Return Me._TVCT
            End Get
        End Property
        Public ReadOnly Property CVCT() As CVCT
            Get
                Return Me._CVCT
            End Get
        End Property
        Public ReadOnly Property EITs() As ATSCTables.Collections.EITCollection
            Get
                Return Me._EITs
            End Get
        End Property
        Public ReadOnly Property STTPresent() As Boolean
            Get
                Return Me._STTPresent
            End Get
        End Property
        Public ReadOnly Property RRTPresent() As Boolean
            Get
                Return Me._RRTPresent
            End Get
        End Property
        ''' <summary>
        ''' Builds a new collection on every read. For each PMT it takes the program-level ECMs
        ''' first, then the ECMs of each elementary stream.
        ''' </summary>
        Public ReadOnly Property ECMs() As PMT.ECMCollection
            Get
                Dim ecmp As New PMT.ECMCollection(Nothing)
                For Each pm As PMT In Me._PMTs
                    For Each cm As PMT.ECM In pm.ECMs
                        ecmp.Add(cm)
                    Next
                    For Each pd As PMT.ProgramDefinition In pm.ProgramDefinitions
                        For Each cm As PMT.ECM In pd.ECMs
                            ecmp.Add(cm)
                        Next
                    Next
                Next
                Return ecmp
            End Get
        End Property
        Public ReadOnly Property Ghosts() As Collections.GhostCollection
            Get
                Return Me._Ghosts
            End Get
        End Property
        ''' <summary>
        ''' Returns the stored array itself, not a copy, so writing into it changes the rates Set
        ''' compares against next time.
        ''' </summary>
        Public ReadOnly Property Rates() As UInt32()
            Get
                Return Me._Rates
            End Get
        End Property
        Public Property Tag() As Object
            Get
                Return Me._Tag
            End Get
            Set(ByVal value As Object)
                Me._Tag = value
            End Set
        End Property
        Public Property RaiseEvents() As Boolean
            Get
                Return Me._RaiseEvents
            End Get
            Set(ByVal value As Boolean)
                Me._RaiseEvents = value
            End Set
        End Property
        Public ReadOnly Property IsRateChanged() As Boolean
            Get
                Return Me._IsRateChanged
            End Get
        End Property
        ''' <summary>
        ''' Looks only at PIDs named by the parsed tables: PMT PIDs, PCR PIDs, elementary PIDs, ECMs
        ''' at both levels, CA PIDs in the CAT and table PIDs in the MGT. The fixed table PIDs are
        ''' not listed, which is why Set scans ghosts only from &amp;H20 upward.
        ''' </summary>
        Public Function IsPIDPresent(ByVal PID As UInt16) As Boolean
            For Each pm As PMT In Me._PMTs
                If pm.PID = PID Then Return True
                If pm.PCR.PID = PID Then Return True
                For Each pr As PMT.ProgramDefinition In pm.ProgramDefinitions
                    If pr.ElementaryPID = PID Then Return True
                    For Each cm As PMT.ECM In pr.ECMs
                        If cm.PID = PID Then Return True
                    Next
                Next
                For Each cm As PMT.ECM In pm.ECMs
                    If cm.PID = PID Then Return True
                Next
            Next
            If Me._CAT Is Nothing = False Then
                For Each dsc As ConditionalAccessDescriptor In Me._CAT.AccessTable
                    If dsc.CA_PID = PID Then Return True
                Next
            End If
            If Me._MGT Is Nothing = False Then
                For Each mgtable As MGT.MGTTable In Me._MGT.MGTTables
                    If mgtable.TableTypePID = PID Then Return True
                Next
            End If
            Return False
        End Function
        ''' <summary>
        ''' Copies, via Clone, the PAT, PMTs and CAT for either standard. It adds NIT and SDT only
        ''' for DVB, and MGT, TVCT and CVCT only for ATSC. Tables that were not found are left unset
        ''' on the new stream.
        ''' </summary>
        Public Function ExportTablesToOutputDVBStream() As OutputStream
            Dim tmpos As New OutputStream
            If Me._PAT Is Nothing = False Then tmpos.PAT = Me._PAT.Clone
            For Each pm As PMT In Me._PMTs
                tmpos.PMTs.Add(pm.Clone)
            Next
            If Me._CAT Is Nothing = False Then tmpos.CAT = Me._CAT.Clone
            If Me._Standard = DTVStandard.DVB Then
                If Me._NIT Is Nothing = False Then tmpos.NIT = Me._NIT.Clone
                If Me._SDT Is Nothing = False Then tmpos.SDT = Me._SDT.Clone
            ElseIf Me._Standard = DTVStandard.ATSC Then
                If Me._MGT Is Nothing = False Then tmpos.MGT = Me._MGT.Clone
                If Me._TVCT Is Nothing = False Then tmpos.TVCT = Me._TVCT.Clone
                If Me._CVCT Is Nothing = False Then tmpos.CVCT = Me._CVCT.Clone
            End If
            Return tmpos
        End Function
        ''' <summary>
        ''' Rebuilds all table state from the packets, then applies the rates if any are given. The
        ''' rates array must cover every referenced PID and index &amp;H1FFE, so an array of
        ''' &amp;H2000 entries, like _Rates, is expected.
        ''' </summary>
        Public Sub [Set](ByVal packets As Collections.PacketCollection, Optional ByVal checkContinuityCounter As Boolean = True, Optional ByRef rates() As UInt32 = Nothing)
            Me._Packets = packets
            Me._PAT = Nothing
            Me._CAT = Nothing
            Me._PMTs.Clear()
            Me._NIT = Nothing
            Me._SDT = Nothing
            Me._EITPresent = Nothing
            Me._MIPPresent = Nothing
            Me._MGT = Nothing
            Me._TVCT = Nothing
            Me._CVCT = Nothing
            Me._ETT = Nothing
            Me._RRTPresent = False
            Me._STTPresent = False
            Me._Ghosts.Clear()
            ' Count is used as a Boolean here, so an empty collection skips parsing but still
            ' reaches the rate handling below.
            If Me._Packets Is Nothing = False AndAlso Me._Packets.Count Then
                For X As Integer = 0 To packets.Count - 1
                    If Me._Packets(X).PID = TablePID.PAT Then
                        If Me._PAT Is Nothing Then Me._PAT = New PAT
                        ' Once a table reports IsCompleted, later packets on its PID are ignored,
                        ' so the first complete version in packet order is kept.
                        If Me._PAT.IsCompleted Then
                        Else
                            Me._PAT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                        End If
                    ElseIf Me._Packets(X).PID = TablePID.CAT Then
                        If Me._CAT Is Nothing Then Me._CAT = New CAT
                        If Me._CAT.IsCompleted Then
                        Else
                            Me._CAT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                        End If
                    ElseIf Me._Packets(X).PID = TablePID.NIT Then
                        If Me._NIT Is Nothing Then Me._NIT = New NIT
                        ' A packet that starts a section is accepted only if byte 5 holds the
                        ' table_id for the actual network, which is its position when there is no
                        ' adaptation field and the pointer field is 0. Continuation packets are
                        ' always passed on to the NIT until it completes.
                        If If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.NIT_ACTUAL, True) Then
                            If Me._NIT.IsCompleted Then
                            Else
                                Me._NIT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                            End If
                        End If
                    ElseIf Me._Packets(X).PID = TablePID.SDT Then
                        If Me._SDT Is Nothing Then Me._SDT = New SDT
                        If If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.SDT_ACTUAL, True) Then
                            If Me._SDT.IsCompleted Then
                            Else
                                Me._SDT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                            End If
                        End If
                    ElseIf Me._Packets(X).PID = TablePID.BASE_PID Then
                        ' MGT, TVCT, CVCT and STT share the base PID. A start packet opens a table
                        ' only if its table_id matches and that table does not exist yet. A
                        ' continuation packet goes to the first of MGT, TVCT and CVCT that exists
                        ' and is incomplete. Example: after the MGT completes and a TVCT starts,
                        ' the TVCT's continuations go to the TVCT, but while both are incomplete
                        ' they go to the MGT.
                        If If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.MGT AndAlso Me._MGT Is Nothing, Me._MGT Is Nothing = False AndAlso Me._MGT.IsCompleted = False) Then
                            If Me._MGT Is Nothing Then Me._MGT = New MGT
                            Me._MGT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                        ElseIf If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.TVCT AndAlso Me._TVCT Is Nothing, Me._TVCT Is Nothing = False AndAlso Me._TVCT.IsCompleted = False) Then
                            If Me._TVCT Is Nothing Then Me._TVCT = New TVCT
                            Me._TVCT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                        ElseIf If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.CVCT AndAlso Me._CVCT Is Nothing, Me._CVCT Is Nothing = False AndAlso Me._CVCT.IsCompleted = False) Then
                            If Me._CVCT Is Nothing Then Me._CVCT = New CVCT
                            Me._CVCT.AddTablePart(Me._Packets(X), checkContinuityCounter)
                        ElseIf If(Me._Packets(X).PayloadUnitStartIndicator, Me._Packets(X)(5) = TableId.STT, False) Then
                            Me._STTPresent = True
                        End If
                    Else
                        Dim pid As UInt16 = Me._Packets(X).PID
                        ' Any PID carrying a start packet with the PMT table_id becomes a PMT,
                        ' whether or not the PAT lists it. Continuation packets count only when a
                        ' PMT already exists for that PID. There is at most one PMT per PID.
                        If If(Me._Packets(X).PayloadUnitStartIndicator = True, Me._Packets(X)(5) = TableId.PMT, Me._PMTs.GetByPID(pid).Count <> 0) Then
                            Dim pm As PMT
                            If Me._PMTs.GetByPID(pid).Count = 0 Then
                                pm = New PMT
                                pm.PID = pid
                                Me._PMTs.Add(pm)
                            Else
                                pm = Me._PMTs.GetByPID(pid)(0)
                            End If
                            If pm._IsCompleted Then
                            Else
                                pm.AddTablePart(Me._Packets(X), checkContinuityCounter)
                            End If
                        ElseIf Me._Packets(X).PayloadUnitStartIndicator AndAlso Me._Packets(X)(5) = TableId.ATSC_EIT Then
                            ' Bytes 8–9 are where source_id sits in an ATSC EIT section header,
                            ' after table_id and the section_length bytes. Only the (PID,
                            ' source_id) pair is recorded, once per pair; the section body is not
                            ' parsed.
                            Dim sourceId As UInt16 = BigEndianBitConverter.ToUInt16(Me._Packets(X).GetBytes, 8)
                            If Me._EITs(pid, sourceId) Is Nothing Then Me._EITs.Add(New ATSCTables.EIT(pid, sourceId))
                        End If
                    End If
                Next
                ' These flags come only from the rates of PIDs 18 and 21. Without rates both stay
                ' False.
                If rates Is Nothing = False Then
                    Me._EITPresent = If(rates(TablePID.EIT) > 0, True, False)
                    Me._MIPPresent = If(rates(TablePID.MIP) > 0, True, False)
                End If
            End If
            ' This part runs whenever rates are supplied, even with no packets. In that case no
            ' table exists, so every rated PID from &H20 to &H1FFE becomes a ghost.
            Dim ratesChanged As Boolean = False
            If rates Is Nothing = False Then
                For Each pm As PMT In Me._PMTs
                    Dim pcrpidrated As Boolean = False
                    For Each progdefinition As PMT.ProgramDefinition In pm.ProgramDefinitions
                        Dim rate As UInt32 = rates(progdefinition.ElementaryPID)
                        progdefinition.Rate = rate
                        If rate <> Me._Rates(progdefinition.ElementaryPID) Then ratesChanged = True
                        ' When the PCR travels on one of the program's elementary PIDs, that
                        ' stream's rate already covers it, so the separate PCR rate below is not
                        ' set.
                        If progdefinition.ElementaryPID = pm.PCR.PID Then pcrpidrated = True

                        ' ECM rates are assigned only for PMTs marked as containing scrambled
                        ' streams; other ECM rates keep their old values.
                        If pm.ContainsCrypted Then
                            For Each cm As PMT.ECM In progdefinition.ECMs
                                rate = rates(cm.PID)
                                cm.Rate = rate
                                If rate <> Me._Rates(cm.PID) Then ratesChanged = True
                            Next
                        End If
                    Next
                    If pcrpidrated = False Then
                        Dim rate As UInt32 = rates(pm.PCR.PID)
                        pm.PCR.Rate = rate
                        If rate <> Me._Rates(pm.PCR.PID) Then ratesChanged = True
                    End If

                    If pm.ContainsCrypted Then
                        For Each cm As PMT.ECM In pm.ECMs
                            Dim rate As UInt32 = rates(cm.PID)
                            cm.Rate = rate
                            If rate <> Me._Rates(cm.PID) Then ratesChanged = True
                        Next
                    End If
                Next
                ' CA entries and MGT table entries get rates only when their table is complete.
                If Me._CAT Is Nothing = False AndAlso Me._CAT.IsCompleted Then
                    For Each emmEntry As CAT.EMM In Me._CAT.AccessTable
                        Dim rate As UInt32 = rates(emmEntry.CA_PID)
                        emmEntry.Rate = rate
                        If rate <> Me._Rates(emmEntry.CA_PID) Then ratesChanged = True
                    Next
                End If
                If Me._MGT Is Nothing = False AndAlso Me._MGT.IsCompleted Then
                    For Each mgtable As MGT.MGTTable In Me._MGT.MGTTables
                        Dim rate As UInt32 = rates(mgtable.TableTypePID)
                        mgtable.Rate = rate
                        If rate <> Me._Rates(mgtable.TableTypePID) Then ratesChanged = True
                    Next
                End If
                ' Skips the fixed table PIDs below &H20 and the null-packet PID &H1FFF. A PID
                ' counts as a ghost only if its new rate is above 0 and no parsed table references
                ' it. A ghost whose rate drops to 0 is therefore not compared.
                For X As UInt16 = &H20US To &H1FFEUS
                    If rates(X) > 0 AndAlso IsPIDPresent(X) = False Then
                        ' In ATSC mode the base PID's tables are read directly above, but
                        ' IsPIDPresent does not list that PID, so it is excluded here to avoid a
                        ' false ghost.
                        If X = TablePID.BASE_PID AndAlso Me._Standard = DTVStandard.ATSC Then Continue For
                        Dim rate As UInt32 = rates(X)
                        Me._Ghosts.Add(New Ghost(X, rates(X)))
                        If rate <> Me._Rates(X) Then ratesChanged = True
                    End If
                Next
                ' Stores the caller's array by reference. If the caller later fills that same
                ' array and passes it again, every comparison sees equal values.
                Me._Rates = rates
            End If
            Me._IsRateChanged = ratesChanged
            ' AfterSet is raised after every Set. RateChanged follows only when a referenced PID's
            ' rate or a ghost rate differs from the previously stored array.
            If Me._RaiseEvents Then
                RaiseEvent AfterSet()
                If ratesChanged Then RaiseEvent RateChanged()
            End If
        End Sub
    End Class
End Class
