' Holds a set of MPEG, DVB and ATSC tables for one transport stream and converts between them and
' raw 188-byte packets. FillFromPackets sends each packet, by PID and by the table id at byte 5,
' to the table object that assembles it. BuildPacketsStream does the reverse: it empties the
' shared packet list and refills it with packets regenerated from the tables, in a fixed order.
' Packet exposes header fields and shared tests that recognise the first packet of each table
' type. CAT.AddTablePart joins a section across packets using the continuity counter, checks its
' CRC32, and then parses its descriptors.
Imports MyClasses.DTVStream.Collections
Imports MyClasses.DTVStream.Descriptors
Imports MyClasses.DTVStream.DVBTables
Imports MyClasses.DTVStream.ATSCTables
Imports MyClasses.DTVStream.MPEGTables
Imports MyClasses.DTVStream.MPEGTables.PMT

Partial Public Class DTVStream
    Partial Public Class InputStream
        ''' <summary>
        ''' Parameterless event on InputStream, declared next to two argument-free delegate types.
        ''' </summary>
        Public Event RateChanged As RateChangedEventHandler
        Public Delegate Sub AfterSetEventHandler()
        Public Delegate Sub RateChangedEventHandler()
    End Class

    ''' <summary>
    ''' Keeps the parsed or edited tables together with the packet list they were read from or
    ''' rebuilt into; most tables stay Nothing until FillFromPackets or Clear creates them.
    ''' </summary>
    <Serializable()> Public Class OutputStream
        Private _Packets As New PacketCollection
        ''' <summary>
        ''' Defaults to DVB. The standard decides whether TOT, NIT and SDT are written by
        ''' BuildPacketsStream and whether BASE_PID packets count as SI in GetSiTablePackets.
        ''' </summary>
        Private _Standard As DTVStandard = DTVStandard.DVB
        Private _PAT As PAT
        Private _PMTs As New PMTCollection
        Private _CAT As CAT
        Private _NIT As NIT
        Private _SDT As SDT
        ''' <summary>
        ''' EITPresent and EITRate are only stored here; Clear resets EITPresent but not EITRate.
        ''' </summary>
        Private _EITPresent As Boolean
        Private _EITRate As UInt32
        Private _TOT As TOT
        Private _MIP As MIP
        Private _MGT As MGT
        Private _TVCT As TVCT
        Private _CVCT As CVCT
        ''' <summary>
        ''' Ghost PIDs are counted as occupied by IsPIDPresent.
        ''' </summary>
        Private _Ghosts As New GhostCollection

        Public ReadOnly Property Packets() As PacketCollection
            Get
                Return _Packets
            End Get
        End Property

        Public Property Standard() As DTVStandard
            Get
                Return _Standard
            End Get
            Set(ByVal Value As DTVStandard)
                _Standard = Value
            End Set
        End Property

        Public Property [PAT]() As PAT
            Get
                Return _PAT
            End Get
            Set(ByVal value As PAT)
                _PAT = value
            End Set
        End Property

        Public ReadOnly Property PMTs() As PMTCollection
            Get
                Return _PMTs
            End Get
        End Property

        Public Property [CAT]() As CAT
            Get
                Return _CAT
            End Get
            Set(ByVal value As CAT)
                _CAT = value
            End Set
        End Property

        Public Property NIT() As NIT
            Get
                Return _NIT
            End Get
            Set(ByVal value As NIT)
                _NIT = value
            End Set
        End Property

        Public Property SDT() As SDT
            Get
                Return _SDT
            End Get
            Set(ByVal value As SDT)
                _SDT = value
            End Set
        End Property

        Public Property EITPresent() As Boolean
            Get
                Return _EITPresent
            End Get
            Set(ByVal Value As Boolean)
                _EITPresent = Value
            End Set
        End Property

        Public Property EITRate() As UInt32
            Get
                Return _EITRate
            End Get
            Set(ByVal Value As UInt32)
                _EITRate = Value
            End Set
        End Property

        Public Property TOT() As TOT
            Get
                Return _TOT
            End Get
            Set(ByVal value As TOT)
                _TOT = value
            End Set
        End Property

        Public Property MIP() As MIP
            Get
                Return _MIP
            End Get
            Set(ByVal value As MIP)
                _MIP = value
            End Set
        End Property

        Public Property [MGT]() As MGT
            Get
                Return _MGT
            End Get
            Set(ByVal value As MGT)
                _MGT = value
            End Set
        End Property

        Public Property TVCT() As TVCT
            Get
                Return _TVCT
            End Get
            Set(ByVal value As TVCT)
                _TVCT = value
            End Set
        End Property

        Public Property CVCT() As CVCT
            Get
                Return _CVCT
            End Get
            Set(ByVal value As CVCT)
                _CVCT = value
            End Set
        End Property

        Public ReadOnly Property Ghosts() As GhostCollection
            Get
                Return _Ghosts
            End Get
        End Property

        ''' <summary>
        ''' Stores the caller's collection itself, not a copy, and feeds each packet to at most one
        ''' table. Packets for a table that is already completed are ignored.
        ''' </summary>
        Public Sub FillFromPackets(ByVal Packets As PacketCollection)
            _Packets = Packets
            ' Only the PMT list is reset. PAT, CAT, NIT, SDT, TOT and the ATSC tables keep
            ' whatever state they already had, so a table completed by an earlier call ignores
            ' these packets.
            _PMTs.Clear()

            If _Packets IsNot Nothing AndAlso _Packets.Count <> 0 Then
                For i As Integer = 0 To Packets.Count - 1
                    If _Packets(i).PID = TablePID.PAT Then
                        If _PAT Is Nothing Then _PAT = New PAT
                        If Not _PAT.IsCompleted Then _PAT.AddTablePart(_Packets(i), True)
                    ElseIf _Packets(i).PID = TablePID.CAT Then
                        If _CAT Is Nothing Then _CAT = New CAT
                        If Not _CAT.IsCompleted Then _CAT.AddTablePart(_Packets(i), True)
                    ElseIf _Packets(i).PID = TablePID.NIT Then
                        If _NIT Is Nothing Then _NIT = New NIT
                        ' Byte 5 is taken as the table id of a start packet, which holds only with
                        ' no adaptation field and a zero pointer field at byte 4. Start packets
                        ' are accepted only for the actual-network NIT, but continuation packets
                        ' are accepted whatever their table id.
                        If ((_Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.NIT_ACTUAL) OrElse Not _Packets(i).PayloadUnitStartIndicator) AndAlso Not _NIT.IsCompleted Then
                            _NIT.AddTablePart(_Packets(i), True)
                        End If
                    ElseIf _Packets(i).PID = TablePID.SDT Then
                        If _SDT Is Nothing Then _SDT = New SDT
                        If ((_Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.SDT_ACTUAL) OrElse Not _Packets(i).PayloadUnitStartIndicator) AndAlso Not _SDT.IsCompleted Then
                            ' Same filtering as the NIT, but continuity-counter checking is
                            ' switched off for the SDT.
                            _SDT.AddTablePart(_Packets(i), False)
                        End If
                    ElseIf _Packets(i).PID = TablePID.TOT Then
                        If _TOT Is Nothing Then _TOT = New TOT
                        ' Set is called for every TOT start packet, not only the first; the TOT
                        ' has no completion check here.
                        If _Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.TOT Then
                            _TOT.Set(_Packets(i))
                        End If
                    ElseIf _Packets(i).PID = TablePID.BASE_PID Then
                        ' MGT, TVCT and CVCT share BASE_PID. A start packet creates a table only
                        ' if that table does not exist yet. A continuation packet goes to the
                        ' first of MGT, TVCT, CVCT that exists and is incomplete. For example,
                        ' while the MGT is incomplete, every continuation packet on this PID goes
                        ' to it.
                        If (_Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.MGT AndAlso _MGT Is Nothing) OrElse (Not _Packets(i).PayloadUnitStartIndicator AndAlso _MGT IsNot Nothing AndAlso Not _MGT.IsCompleted) Then
                            If _MGT Is Nothing Then _MGT = New MGT
                            _MGT.AddTablePart(_Packets(i), True)
                        ElseIf (_Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.TVCT AndAlso _TVCT Is Nothing) OrElse (Not _Packets(i).PayloadUnitStartIndicator AndAlso _TVCT IsNot Nothing AndAlso Not _TVCT.IsCompleted) Then
                            If _TVCT Is Nothing Then _TVCT = New TVCT
                            _TVCT.AddTablePart(_Packets(i), True)
                        ElseIf (_Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.CVCT AndAlso _CVCT Is Nothing) OrElse (Not _Packets(i).PayloadUnitStartIndicator AndAlso _CVCT IsNot Nothing AndAlso Not _CVCT.IsCompleted) Then
                            If _CVCT Is Nothing Then _CVCT = New CVCT
                            _CVCT.AddTablePart(_Packets(i), True)
                        End If
                    Else
                        ' Any other PID is treated as a possible PMT, recognised only by table id
                        ' at byte 5.
                        Dim PID As UInt16 = _Packets(i).PID

                        ' The first PMT start packet on a PID creates that PID's PMT. Later start
                        ' packets on the same PID are ignored, so the list holds at most one PMT
                        ' per PID.
                        If _Packets(i).PayloadUnitStartIndicator AndAlso _Packets(i)(5) = TableId.PMT AndAlso _PMTs.GetByPID(PID).Count = 0 Then
                            Dim NewPMT As New PMT
                            NewPMT.PID = PID
                            NewPMT.AddTablePart(_Packets(i), True)
                            _PMTs.Add(NewPMT)
                        ElseIf Not _Packets(i).PayloadUnitStartIndicator AndAlso _PMTs.GetByPID(PID).Count <> 0 Then
                            Dim pm As PMT = _PMTs.GetByPID(PID)(0)

                            If Not pm.IsCompleted Then pm.AddTablePart(_Packets(i), True)
                        End If
                    End If
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds _Packets in this order: TOT, PAT, NIT, PMTs sorted by PID, CAT, SDT. Needs _PAT
        ''' to be set, and _NIT too under DVB; Clear creates both.
        ''' </summary>
        Public Sub BuildPacketsStream()
            ' Because FillFromPackets keeps the caller's collection, this clears that same
            ' collection object.
            _Packets.Clear()

            ' A TOT is written only under DVB and only when it has a local time offset descriptor.
            If _Standard = DTVStandard.DVB AndAlso _TOT IsNot Nothing AndAlso _TOT.LocalOffsetTimeDescriptor IsNot Nothing Then _Packets.Add(_TOT.GetPacket(True))
            If _PAT.AssociationTable.Count > 0 Then _Packets.AddRange(_PAT.GetPackets(True))
            If _Standard = DTVStandard.DVB AndAlso _NIT.TransportStreams.Count > 0 Then _Packets.AddRange(_NIT.GetPackets(True))

            If _PMTs.Count > 0 Then
                Dim TempPackets As PacketCollection = _PMTs.GetPackets(True)

                ' Packets of all PMTs are ordered by PID before being appended, whatever order the
                ' PMT list has.
                TempPackets.SortByPID()
                _Packets.AddRange(TempPackets)
            End If

            If _CAT IsNot Nothing AndAlso _CAT.AccessTable.Count > 0 Then _Packets.AddRange(_CAT.GetPackets(True))

            If _Standard = DTVStandard.DVB AndAlso _SDT IsNot Nothing AndAlso _SDT.Services.Count > 0 Then _Packets.AddRange(_SDT.GetPackets(True))
        End Sub

        ''' <summary>
        ''' Replaces the DVB/MPEG tables with fresh empty ones. MGT, TVCT, CVCT, Ghosts, Packets,
        ''' Standard and EITRate are left as they are.
        ''' </summary>
        Public Sub Clear()
            _PAT = New PAT
            _PMTs = New PMTCollection
            _CAT = New CAT
            _NIT = New NIT
            _SDT = New SDT
            _EITPresent = False
            _TOT = New TOT
            _MIP = New MIP
        End Sub

        ''' <summary>
        ''' Reports whether a PID is already referenced, so a new stream can avoid clashing. It
        ''' checks, in turn, each PMT's own PID and PCR PID; every elementary PID; CA PIDs in
        ''' elementary descriptors; PMT-level ECM PIDs; CAT entries; MGT table PIDs; and ghosts. It
        ''' returns at the first match.
        ''' </summary>
        Public Function IsPIDPresent(ByVal PID As UInt16) As Boolean
            For Each pm As PMT In _PMTs
                If pm.PID = PID Then Return True
                If pm.PCR.PID = PID Then Return True

                For Each pd As ProgramDefinition In pm.ProgramDefinitions
                    If pd.ElementaryPID = PID Then Return True

                    For Each desc As Descriptor In pd.Descriptors
                        If TypeOf desc Is ConditionalAccessDescriptor Then
                            Dim cad As ConditionalAccessDescriptor = desc

                            If cad.CA_PID = PID Then Return True
                        End If
                    Next desc
                Next pd

                For Each ecmEntry As ECM In pm.ECMs
                    If ecmEntry.PID = PID Then Return True
                Next ecmEntry
            Next pm

            If _CAT IsNot Nothing Then
                ' Each CAT entry is read as a ConditionalAccessDescriptor for its CA_PID.
                For Each cad As ConditionalAccessDescriptor In _CAT.AccessTable
                    If cad.CA_PID = PID Then Return True
                Next cad
            End If

            ' The MGT is checked only when present, so under DVB this loop is skipped.
            If _MGT IsNot Nothing Then
                For Each tbl As MGT.MGTTable In _MGT.MGTTables
                    If tbl.TableTypePID = PID Then Return True
                Next tbl
            End If

            For Each gh As Ghost In _Ghosts
                If gh.PID = PID Then Return True
            Next gh

            Return False
        End Function

        ''' <summary>
        ''' Looks only at the descriptors of the NIT's first transport stream, so an LCN declared
        ''' for another transport stream returns False.
        ''' </summary>
        Public Function IsLcnPresent(ByVal LCN As UInt16) As Boolean
            If _NIT IsNot Nothing AndAlso _NIT.TransportStreams.Count > 0 Then
                For Each desc As Descriptor In _NIT.TransportStreams(0).Descriptors
                    If TypeOf desc Is LogicalChannelDescriptor Then
                        Dim lcd As LogicalChannelDescriptor = desc

                        For Each svc As LogicalChannelDescriptor.Service In lcd.Services
                            If svc.LogicalChannelNumber = LCN Then Return True
                        Next svc
                    End If
                Next desc
            End If

            Return False
        End Function

        ''' <summary>
        ''' Flattens program-level and elementary-stream ECMs of every PMT into one new collection.
        ''' Duplicates are kept, and an empty PMT list gives an empty collection.
        ''' </summary>
        Public Function GetAllECMs() As PMT.ECMCollection
            Dim ECMs As New PMT.ECMCollection(Nothing)

            For Each pm As PMT In _PMTs
                For Each ecmEntry As ECM In pm.ECMs
                    ECMs.Add(ecmEntry)
                Next ecmEntry

                For Each pd As ProgramDefinition In pm.ProgramDefinitions
                    For Each ecmEntry As ECM In pd.ECMs
                        ECMs.Add(ecmEntry)
                    Next ecmEntry
                Next pd
            Next pm

            Return ECMs
        End Function

        ''' <summary>
        ''' Selects SI packets from _Packets. Under either standard these are PIDs 0 to 31; under
        ''' ATSC, BASE_PID packets are added as well.
        ''' </summary>
        Public Function GetSiTablePackets() As PacketCollection
            Dim SiPackets As New PacketCollection

            For Each pk As Packet In _Packets
                If pk.PID < 32 Then SiPackets.Add(pk)
                If _Standard = DTVStandard.ATSC AndAlso pk.PID = TablePID.BASE_PID Then SiPackets.Add(pk)
            Next pk

            Return SiPackets
        End Function
    End Class

    ''' <summary>
    ''' Wraps one transport stream packet as a byte array. Header bits are read on demand and never
    ''' cached.
    ''' </summary>
    <Serializable()> Public Class Packet
        ''' <summary>
        ''' This 188-byte array is replaced by whatever array the constructor receives; the length
        ''' is not checked.
        ''' </summary>
        Private _Bytes(187) As Byte

        Public Sub New(ByVal bytes() As Byte)
            _Bytes = bytes
        End Sub

        Default Public Property [Byte](ByVal index As Integer) As Byte
            Get
                Return _Bytes(index)
            End Get
            Set(ByVal value As Byte)
                _Bytes(index) = value
            End Set
        End Property

        Public ReadOnly Property TransportErrorIndicator() As Boolean
            Get
                ' A Byte masked with And converts to True whenever the result is nonzero, so each
                ' flag tests a single bit of byte 1.
                Return _Bytes(1) And &H80
            End Get
        End Property

        Public ReadOnly Property PayloadUnitStartIndicator() As Boolean
            Get
                Return _Bytes(1) And &H40
            End Get
        End Property

        Public ReadOnly Property TransportPriority() As Boolean
            Get
                Return _Bytes(1) And &H20
            End Get
        End Property

        Public ReadOnly Property [PID]() As UInt16
            Get
                ' The PID is the low 13 bits of bytes 1 and 2. For example, 0x40 0x11 gives 0x4011
                ' And 0x1FFF = 0x0011, which is 17.
                Return FormatUInt16(_Bytes(1), _Bytes(2)) And &H1FFF
            End Get
        End Property

        Public ReadOnly Property AdaptationFieldControl() As Byte
            Get
                ' Bits 5 and 4 of byte 3. For example, 0x1A gives 0x10 >> 4 = 1, meaning payload
                ' only, no adaptation field.
                Return (_Bytes(3) And &H30) >> 4
            End Get
        End Property

        Public Function GetBytes() As Byte()
            Return _Bytes
        End Function

        Public Shared Function IsFirstPacketOfPAT(ByVal packet As Packet) As Boolean
            ' Each operand joined by And is evaluated, with no short-circuit. A match needs the
            ' 0x47 sync byte, the start flag, the PAT PID and the PAT table id at byte 5.
            If packet._Bytes(0) = &H47 And _
                packet.PayloadUnitStartIndicator And _
                packet.PID = TablePID.PAT And _
                packet._Bytes(5) = TableId.PAT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfCAT(ByVal packet As Packet) As Boolean
            ' Instead of the PID property, it compares whole header bytes: byte 1 must be exactly
            ' 0x40 and byte 2 exactly 0x01. That means PID 1 with the start flag set and the error
            ' and priority bits clear.
            If packet._Bytes(0) = &H47 And _
              packet.PayloadUnitStartIndicator And _
              packet._Bytes(1) = &H40 And _
              packet._Bytes(2) = &H1 And _
              packet._Bytes(5) = TableId.CAT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfPMT(ByVal packet As Packet) As Boolean
            ' Accepts any PID above 0x1F carrying the PMT table id, without checking which PID the
            ' PAT assigned.
            If packet._Bytes(0) = &H47 And _
                packet.PayloadUnitStartIndicator And _
                packet.PID > &H1F And _
                packet._Bytes(5) = TableId.PMT Then Return True
            Return False
        End Function

        Public Shared Function IsCorrectPMT(ByVal packet As Packet, ByVal PID As UInt16, ByVal ProgramNumber As UInt16) As Boolean
            ' Bytes 8 and 9 hold the program number when the section starts at byte 5. The start
            ' flag is not checked, so on a continuation packet these bytes are payload.
            Dim PacketProgramNumber As UInt16 = FormatUInt16(packet._Bytes(8), packet._Bytes(9))

            If packet.PID = PID And
                PacketProgramNumber = ProgramNumber And
                packet._Bytes(0) = &H47 And
                packet._Bytes(5) = TableId.PMT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfNITActual(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.NIT And _
               packet._Bytes(5) = TableId.NIT_ACTUAL Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfNITOther(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.NIT And _
               packet._Bytes(5) = TableId.NIT_OTHER Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfSDTActual(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
                   packet.PayloadUnitStartIndicator And _
                   packet.PID = TablePID.SDT AndAlso _
                   packet._Bytes(5) = TableId.SDT_ACTUAL Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfSDTOther(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.SDT AndAlso _
               packet._Bytes(5) = TableId.SDT_OTHER Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfEITActualPF(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
                packet.PayloadUnitStartIndicator And _
                packet.PID = TablePID.EIT AndAlso _
                packet._Bytes(5) = TableId.EIT_ACTUAL_PF Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfEITOtherPF(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
                packet.PayloadUnitStartIndicator And _
                packet.PID = TablePID.EIT AndAlso _
                packet._Bytes(5) = TableId.EIT_OTHER_PF Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfEITActualSchedule(ByVal packet As Packet) As Boolean
            ' Accepts the whole run of schedule table ids from the first to the sixteenth,
            ' inclusive.
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.EIT AndAlso _
               packet._Bytes(5) >= TableId.EIT_ACTUAL_SCHEDULE_1 AndAlso _
               packet._Bytes(5) <= TableId.EIT_ACTUAL_SCHEDULE_16 Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfEITOtherSchedule(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.EIT AndAlso _
               packet._Bytes(5) >= TableId.EIT_OTHER_SCHEDULE_1 AndAlso _
               packet._Bytes(5) <= TableId.EIT_OTHER_SCHEDULE_16 Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfTOT(ByVal packet As Packet) As Boolean
            If packet._Bytes(0) = &H47 And _
                packet.PayloadUnitStartIndicator And _
                packet.PID = TablePID.TOT AndAlso _
                packet._Bytes(5) = TableId.TOT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfMGT(ByVal packet As Packet) As Boolean
            ' Requires adaptation field control 1 so that byte 5 really is the table id position.
            If packet._Bytes(0) = &H47 And _
               packet.PayloadUnitStartIndicator And _
               packet.PID = TablePID.MGT And
               packet.AdaptationFieldControl = 1 And
               packet._Bytes(5) = TableId.MGT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfTVCT(ByVal packet As Packet) As Boolean
            ' Reads the PID through BigEndianBitConverter rather than the PID property. No start
            ' flag is required, only payload-only packets with the TVCT table id at byte 5.
            Dim pid As UInt16 = BigEndianBitConverter.ToUInt16(packet._Bytes, 1) And &H1FFF

            If packet._Bytes(0) = &H47 And
                pid = TablePID.TVCT And
                packet.AdaptationFieldControl = 1 And
                packet._Bytes(5) = TableId.TVCT Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfCVCT(ByVal packet As Packet) As Boolean
            Dim pid As UInt16 = BigEndianBitConverter.ToUInt16(packet._Bytes, 1) And &H1FFF

            If packet._Bytes(0) = &H47 And
                pid = TablePID.CVCT And
                packet.AdaptationFieldControl = 1 And
                packet._Bytes(5) = TableId.CVCT Then Return True
            Return False
        End Function

        Public Shared Function IsCorrectEMM(ByVal packet As Packet, ByVal PID As UInt16) As Boolean
            ' Matches by PID and sync byte alone; the contents are not inspected.
            If (FormatUInt16(packet._Bytes(1), packet._Bytes(2)) And &H1FFF) = PID And
                packet._Bytes(0) = &H47 Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfTable(ByVal packet As Packet) As Boolean
            ' Byte 11 is the section number when the section starts at byte 5, so this picks the
            ' start packet of section 0.
            If IsFirstPacketOfSection(packet) And packet._Bytes(11) = &H0 Then Return True
            Return False
        End Function

        Public Shared Function IsFirstPacketOfSection(ByVal packet As Packet) As Boolean
            ' The bit test divides to 1 or 0, so any set start flag gives True.
            If (packet._Bytes(1) And &H40) / &H40 <> 0 Then Return True
            Return False
        End Function

        Public Shared Function IsCurrentlyApplicable(ByVal packet As Packet) As Boolean
            ' Bit 0 of byte 10 is the current/next indicator; 0 means the section is not yet
            ' applicable.
            If (packet._Bytes(10) And &H1) Then Return True
            Return False
        End Function
    End Class

    <Serializable()> Partial Public Class MPEGTables
        <Serializable()> Partial Public Class CAT
            Implements ICloneable
            Private _VersionNumber As Byte
            ''' <summary>
            ''' Rebuilt from each completed section; AddTablePart clears it before parsing.
            ''' </summary>
            Private _AccessTable As New EMMCollection
            Private _IsCompleted As Boolean
            ''' <summary>
            ''' Section bytes being assembled. BeginWriteFrom is the next write offset and
            ''' InsertedBytes counts bytes received for the current section.
            ''' </summary>
            Private BytesTable() As Byte
            Private LastProcessedContinuityCounter As Byte
            Private SectionLength As UInt16
            Private BeginWriteFrom As UInt16
            Private InsertedBytes As UInt16
            Private _Rate As UInt32
            Private _Tag As Object

            Public ReadOnly Property VersionNumber() As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property

            Public ReadOnly Property AccessTable() As EMMCollection
                Get
                    Return _AccessTable
                End Get
            End Property

            Public ReadOnly Property IsCompleted() As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property

            Public Property Rate() As UInt32
                Get
                    Return _Rate
                End Get
                Set(ByVal value As UInt32)
                    _Rate = value
                End Set
            End Property

            Public Property Tag() As Object
                Get
                    Return _Tag
                End Get
                Set(ByVal Value As Object)
                    _Tag = Value
                End Set
            End Property

            ''' <summary>
            ''' Called once per CAT packet in stream order. Returns early when a packet cannot be
            ''' used, so _IsCompleted keeps its previous value in those cases. Sets it to True only
            ''' after a full section passes its CRC.
            ''' </summary>
            Public Sub AddTablePart(ByVal Packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                ' The continuity counter is the low 4 bits of byte 3.
                Dim ContinuityCounter As Byte = Packet(3) And &HF

                If Packet.IsFirstPacketOfTable(Packet) Then
                    ' Sections not yet applicable are dropped before any state changes.
                    If Not Packet.IsCurrentlyApplicable(Packet) Then Exit Sub
                    ' Version is bits 5 to 1 of byte 10. For example, 0xC3 And 0x3E = 0x02,
                    ' shifted right once gives 1.
                    _VersionNumber = (Packet(10) And &H3E) >> 1
                    ClearTable(Packet)
                    BeginWriteFrom = 0
                Else
                    ' A continuation packet is kept only if its counter is one more than the last
                    ' kept counter or wraps from 15 to 0. For example, after 3, a 5 is dropped;
                    ' after 15, a 0 is kept.
                    If CheckContinuityCounter AndAlso (ContinuityCounter = LastProcessedContinuityCounter + 1 Or (ContinuityCounter = 0 And LastProcessedContinuityCounter = 15)) = False Then Exit Sub
                End If

                LastProcessedContinuityCounter = ContinuityCounter
                If Packet.IsFirstPacketOfSection(Packet) Then
                    ' The section length is the low 12 bits of bytes 6 and 7 of the section's
                    ' first packet, kept for its continuation packets. The section holds
                    ' SectionLength + 3 bytes, counting the table id and the two length bytes. For
                    ' example, 400 gives 403 bytes.
                    SectionLength = FormatUInt16(Packet(6), Packet(7)) And &HFFF
                    If BytesTable Is Nothing Then Exit Sub
                    ' The buffer grows by the full section size, room for the whole section before
                    ' its bytes arrive.
                    Array.Resize(BytesTable, BytesTable.Length + (SectionLength + 3))
                    If BeginWriteFrom + Math.Min(SectionLength + 3, 183) > BytesTable.Length Then Exit Sub

                    ' A start packet carries at most 183 section bytes: 188 minus 4 header bytes
                    ' minus the pointer field, copied from offset 5.
                    If SectionLength + 3 > 183 Then
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183
                    Else
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, SectionLength + 3)
                        InsertedBytes = SectionLength + 3
                        BeginWriteFrom = SectionLength + 3
                    End If
                Else
                    ' Continuation packets add up to 184 payload bytes from offset 4. For the
                    ' 403-byte example, 183 bytes come first, then 184 (367 so far), then the
                    ' remaining 36 (403).
                    Dim CopyLength As Integer = Math.Min(SectionLength + 3 - InsertedBytes, 184)
                    If BytesTable Is Nothing OrElse CopyLength < 0 OrElse BeginWriteFrom + CopyLength > BytesTable.Length Then Exit Sub

                    If SectionLength + 3 - InsertedBytes >= 184 Then
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, SectionLength + 3 - InsertedBytes)
                        InsertedBytes += (SectionLength + 3 - InsertedBytes)
                        BeginWriteFrom = SectionLength + 3
                    End If
                End If

                ' The section is whole only when the count matches exactly; otherwise control
                ' falls through and _IsCompleted is set False.
                If InsertedBytes = SectionLength + 3 Then
                    If SectionLength + 3 < 4 OrElse SectionLength + 3 > BytesTable.Length Then Exit Sub
                    Dim CRC32Buf(3) As Byte
                    Array.ConstrainedCopy(BytesTable, SectionLength + 3 - 4, CRC32Buf, 0, 4)
                    ' The last four section bytes are reversed before being compared byte by byte
                    ' with GetCRC32 of everything before them. The two must agree in that byte
                    ' order, and any mismatch leaves the table incomplete.
                    Array.Reverse(CRC32Buf)
                    Dim Buf(SectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(BytesTable, 0, Buf, 0, SectionLength + 3 - 4)
                    Dim CRC32 As Byte() = PacketCollection.GetCRC32(Buf)

                    For i As Integer = 0 To 3
                        If CRC32(i) <> CRC32Buf(i) Then Exit Sub
                    Next i

                    _IsCompleted = True
                    ' The first 8 bytes are table id, two length bytes, two reserved bytes,
                    ' version, section number and last section number.
                    Dim Index As UInt16 = 8 'First 8 bytes reserved.
                    _AccessTable.Clear()

                    ' Descriptors are read as tag byte, length byte and body until the CRC is
                    ' reached. For a 21-byte section the CRC starts at 17, so a descriptor at 8 of
                    ' length 4 ends at 14 and is kept.
                    While Index + 2 <= SectionLength + 3 - 4
                        Dim DescriptorLength As Byte = BytesTable(Index + 1)
                        ' A descriptor that would run into the CRC stops parsing. Entries already
                        ' added stay, and the table is still marked complete.
                        If Index + 2 + DescriptorLength > SectionLength + 3 - 4 Then Exit While
                        Dim buf2(DescriptorLength - 1) As Byte
                        ' Only the descriptor body goes to the EMM; the tag and length bytes are
                        ' skipped.
                        Array.Copy(BytesTable, Index + 2, buf2, 0, DescriptorLength)

                        _AccessTable.Add(New EMM(buf2))
                        Index += 2 + DescriptorLength
                    End While

                    Exit Sub
                End If

                _IsCompleted = False
            End Sub

            ''' <summary>
            ''' Appends every entry of the other CAT without clearing this one or removing
            ''' duplicates, and leaves version and completion unchanged.
            ''' </summary>
            Public Sub ImportCAT(ByVal CAT As CAT)
                For Each cad As ConditionalAccessDescriptor In CAT.AccessTable
                    _AccessTable.Add(cad)
                Next cad
            End Sub
        End Class
    End Class
End Class
