Option Explicit On

Partial Public Class DTVStream

#Region "Sub-Classes"

    Partial Public Class MPEGTables

#Region "Tables"

        Partial Public Class CAT : Implements System.ICloneable

            Public Function GetPackets(ByVal IncrementVersion As Boolean) As Collections.PacketCollection
                If _AccessTable.Count = 0 Then Return New Collections.PacketCollection

                If IncrementVersion = True Then
                    ' The version is a 5-bit field, so 31 wraps to 0. An empty table returns
                    ' before this point and leaves the version unchanged.
                    If _VersionNumber = 31 Then _VersionNumber = 0 Else _VersionNumber += 1
                End If
                Dim sections As New List(Of Byte())
                ' The section length counts the 5 bytes after the length field plus the 4-byte
                ' CRC, hence 9 before any descriptor is added. 1021 is the largest length allowed
                ' below.
                Dim currentSectionLength As UInt16 = 9
                Dim currentdata(7) As Byte

                ' Table id 1. Bytes 3 and 4 are always written as 0xFF here.
                currentdata(0) = TableId.CAT
                'currentdata(1) : skrivs senare
                'currentdata(2) : skrivs senare
                currentdata(3) = &HFF
                currentdata(4) = &HFF
                ' This sets the reserved bits, puts the version in bits 1 to 5 and sets the
                ' current/next bit. Example: version 3 gives 0xC0 Or 6 Or 1 = 0xC7.
                currentdata(5) = CByte(&HC0 Or _VersionNumber << 1 Or 1)
                'currentdata(6) : description/section number
                'currentdata(7) : last section number

                For Each emmItem As EMM In _AccessTable
                    Dim currentemm(5) As Byte
                    currentemm(0) = Descriptors.ConditionalAccessDescriptor.DESCRIPTOR_TAG
                    currentemm(1) = emmItem.DescriptorLength
                    ' CA descriptor layout: tag 9, the length, a 2-byte system id, then the 13-bit
                    ' CA PID with the three reserved bits set. Private data follows when the
                    ' length is over 4.
                    currentemm(2) = MyMath.GetBytesFromUInt16(emmItem.CASystemId, True)
                    currentemm(3) = MyMath.GetBytesFromUInt16(emmItem.CASystemId, False)
                    currentemm(4) = MyMath.GetBytesFromUInt16(emmItem.CA_PID, True) Or &HE0
                    currentemm(5) = MyMath.GetBytesFromUInt16(emmItem.CA_PID, False)
                    If emmItem.DescriptorLength > 4 Then
                        'Private data vorhanden
                        Array.Resize(currentemm, currentemm.Length + emmItem.DescriptorLength - 4)
                        Array.Copy(emmItem.PrivateDataBytes, 0, currentemm, 6, emmItem.DescriptorLength - 4)
                    End If
                    ' This is checked before appending, so a section never exceeds length 1021. A
                    ' full section is stored and a new one is begun.
                    If currentSectionLength + currentemm.Length > 1021 Then
                        'Sektion ist voll : abschließen und neue Sektion erstellen
                        currentdata(1) = MyMath.GetBytesFromUInt16(currentSectionLength, True) Or &HB0
                        currentdata(2) = MyMath.GetBytesFromUInt16(currentSectionLength, False)
                        sections.Add(currentdata)
                        ' Array.Resize allocates a new array here. The section just added to the
                        ' list keeps its bytes, and the new section starts with a copy of header
                        ' bytes 0 to 7. Its length and section number bytes are overwritten later.
                        Array.Resize(currentdata, 8)
                        currentSectionLength = 9
                    End If
                    'Array zu Datenbuffer hinzufügen
                    Array.Resize(currentdata, currentdata.Length + currentemm.Length)
                    Array.Copy(currentemm, 0, currentdata, currentdata.Length - currentemm.Length, currentemm.Length)
                    currentSectionLength += CType(currentemm.Length, UInt16)
                Next
                'Letzte Sektion abschließen
                ' 0xB0 sets the top bits of byte 1 above the 4 high length bits. Example:
                ' length 13 gives 0xB0, 0x0D.
                currentdata(1) = MyMath.GetBytesFromUInt16(currentSectionLength, True) Or &HB0
                currentdata(2) = MyMath.GetBytesFromUInt16(currentSectionLength, False)
                sections.Add(currentdata)
                Dim result As New Collections.PacketCollection
                ' Section numbers are Bytes counted from 0, and each section carries the index of
                ' the last one.
                For i As Byte = 0 To sections.Count - 1
                    sections(i)(6) = i
                    sections(i)(7) = CByte(sections.Count - 1)
                    result.AddRange(Collections.PacketCollection.BuildSection(sections(i), TablePID.CAT, result.Count))
                Next
                Return result
            End Function

            Public Overloads Function Clone() As CAT
                Return DirectCast(IClone(), CAT)
            End Function
            Private Overloads Function IClone() As Object Implements System.ICloneable.Clone
                ' MemberwiseClone shares reference fields, so the EMM list is replaced by its own
                ' clone and the tag is cloned when present.
                Dim ret As CAT = DirectCast(Me.MemberwiseClone(), CAT)
                ret._AccessTable = _AccessTable.Clone

                If _Tag IsNot Nothing Then
                    Dim tagclone As Object = Nothing
                    Cloning.Clone(_Tag, tagclone)
                    ret._Tag = tagclone
                End If

                Return ret
            End Function

            ''' <summary>
            ''' Interne Tabellen zurücksetzen
            ''' </summary>
            ''' <param name="FirstPacket">Pakte, dass die Tabelle beginnt: Start des Zählens des Continuity-Counters</param>
            ''' <remarks></remarks>
            Private Sub ClearTable(ByVal FirstPacket As Packet)
                ' The low nibble of byte 3 is kept so that the next packet is expected to carry
                ' this continuity counter plus one.
                LastProcessedContinuityCounter = CByte(FirstPacket(3) And &HF)
                Array.Resize(BytesTable, 0)
                InsertedBytes = 0

            End Sub
            ''' <summary>
            ''' Pro Zeile existiert ein "EMM" Eintrag
            ''' </summary>
            ''' <remarks></remarks>
            <Serializable()> _
            Public Class EMMCollection
                Inherits System.Collections.CollectionBase
                Implements System.ICloneable


                ''' <summary>
                ''' The Indexer
                ''' </summary>
                ''' <param name="index">The position of the element in collection</param>
                ''' <value>CAT.EMM</value>
                Default Public ReadOnly Property Item(ByVal index As Byte) As EMM
                    Get
                        ' The index is a Byte, so only positions 0 to 255 are reachable through
                        ' this indexer.
                        Return DirectCast(List(index), CAT.EMM)
                    End Get
                End Property
                ''' <summary>
                ''' Amount of the elements
                ''' </summary>
                ''' <value></value>
                Public ReadOnly Property Count() As Integer
                    Get
                        Return List.Count
                    End Get
                End Property
                ''' <summary>
                ''' Adds a EMM element
                ''' </summary>
                ''' <param name="newEMM"></param>
                Public Sub Add(ByVal newEMM As EMM)
                    List.Add(newEMM)
                End Sub
                ''' <summary>
                ''' Checks if an EMM exists
                ''' </summary>
                ''' <param name="EMM">EMM to check</param>
                ''' <returns></returns>
                Public Function Contains(ByVal EMM As EMM) As Boolean
                    For Each EMMToCompare As EMM In List
                        ' Two entries count as equal when both the CA PID and the CA system id
                        ' match. Private data, rate and tag are not compared.
                        If EMM.CA_PID = EMMToCompare.CA_PID AndAlso EMM.CASystemId = EMMToCompare.CASystemId Then Return True
                    Next

                    Return False
                End Function
                ''' <summary>
                ''' Returns a new collection where the CA-PIDs are matching
                ''' </summary>
                ''' <param name="PID">CA-PID to check</param>
                ''' <returns></returns>
                Public Function GetByPID(ByVal PID As UInt16) As EMMCollection
                    Dim result As New EMMCollection
                    For Each EMM As EMM In List
                        ' The result holds the same EMM objects, not clones.
                        If EMM.CA_PID = PID Then result.Add(EMM)
                    Next

                    Return result
                End Function
                ''' <summary>
                ''' Returns the CA-EMM with the given System-ID
                ''' </summary>
                ''' <param name="SystemId">System-ID</param>
                ''' <returns></returns>
                Public Function GetBySystemId(ByVal SystemId As UInt16) As EMM
                    ' Returns the first match, or Nothing when no entry has this system id.
                    Dim ret As EMM

                    For Each EMM As EMM In List
                        If EMM.CASystemId = SystemId Then
                            ret = EMM
                            Exit For
                        End If
                    Next

                    Return ret
                End Function
                ''' <summary>
                ''' Sorts CA-EMMs by PID
                ''' </summary>
                ''' <param name="SortOrder">The order to sort the EMMs.</param>
                Public Sub Sort(ByVal SortOrder As SortOrdering)
                    ' This exit is needed because with an empty list the loop bound below would be
                    ' -1 converted to UInt16.
                    If List.Count = 0 Then Exit Sub

                    Dim sortedPIDs(List.Count - 1) As UInt16
                    For n As UInt16 = 0 To CType(List.Count - 1, UInt16)
                        sortedPIDs(n) = CType(List(n).CA_PID, UInt16)
                    Next

                    Array.Sort(sortedPIDs)
                    If SortOrder = SortOrdering.Descending Then Array.Reverse(sortedPIDs)

                    Dim sortedCollection As New EMMCollection
                    For Each PID As UInt16 In sortedPIDs
                        For Each emmItem As EMM In List
                            If emmItem.CA_PID = PID Then
                                ' Each PID takes the first remaining entry with that PID and
                                ' removes it, so repeated PIDs are each matched once and keep
                                ' their order. Exit For ends the enumeration right after the
                                ' removal. After the loop the list is empty and is refilled with
                                ' clones, so outside references no longer point into the
                                ' collection.
                                sortedCollection.Add(emmItem.Clone)
                                List.Remove(emmItem)
                                Exit For
                            End If
                        Next
                    Next

                    For n As Integer = 0 To sortedCollection.Count - 1
                        List.Add(sortedCollection(CType(n, Byte)))
                    Next

                End Sub

                ''' <summary>
                ''' Clones the class and all of its containing objects
                ''' </summary>
                ''' <returns>Returns a cloned object.</returns>
                Public Overloads Function Clone() As EMMCollection
                    Return DirectCast(IClone(), EMMCollection)
                End Function
                Private Overloads Function IClone() As Object Implements System.ICloneable.Clone
                    Dim ret As New EMMCollection
                    For Each emmItem As EMM In Me.InnerList
                        ' Each entry is cloned, so the copy shares no EMM with this collection.
                        ret.InnerList.Add(emmItem.Clone)
                    Next

                    Return ret
                End Function
                Sub New()
                    MyBase.New()
                End Sub
            End Class

            <Serializable()> _
            Public Class EMM : Inherits Descriptors.ConditionalAccessDescriptor

#Region "Properties"

                Private _Rate As UInt32
                Private _Tag As PMT.DefinitonTag
                ''' <summary>
                ''' Bitrate der EMMs (in Bit/s, max.: 100kilo-bit)
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property Rate() As UInt32
                    Get
                        Return _Rate
                    End Get
                    Set(ByVal value As UInt32)
                        _Rate = value
                    End Set
                End Property
                ''' <summary>
                ''' A beliebiges Element, welches an die Elementarströme angeheftet wird.
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property Tag() As PMT.DefinitonTag
                    Get
                        Return _Tag
                    End Get
                    Set(ByVal value As PMT.DefinitonTag)
                        _Tag = value
                    End Set
                End Property

#End Region

#Region "Methods"
                ''' <summary>
                ''' Creates a new instance of a CA EMM
                ''' </summary>
                ''' <param name="Data"></param>
                ''' <remarks></remarks>
                Sub New(ByVal Data() As Byte)
                    MyBase.New(Data)
                End Sub
                ''' <summary>
                ''' Klonen des Objektes mitsamt aller enthaltenen Objekte
                ''' </summary>
                ''' <remarks></remarks>
                Public Overloads Function Clone() As EMM
                    ' The new EMM is built from a copy of the raw descriptor bytes. The tag is
                    ' cloned when present and the rate is copied.
                    Dim ret As New EMM(CType(_Data.Clone, Byte()))

                    If _Tag IsNot Nothing Then
                        Dim tagclone As Object = Nothing
                        Cloning.Clone(_Tag, tagclone)
                        ret._Tag = DirectCast(tagclone, PMT.DefinitonTag)
                    End If
                    ret._Rate = _Rate

                    Return ret
                End Function

#End Region

            End Class

            Public Enum SortOrdering
                ''' <summary>
                ''' Tables with lowest VersionNumber will be on top
                ''' </summary>
                Ascending = 0
                ''' <summary>
                ''' Tables with highest VersionNumber will be on top
                ''' </summary>
                Descending = 1
            End Enum

        End Class

        <Serializable()> _
        Partial Public Class PAT : Implements System.ICloneable

#Region "Private Variables"

            Dim _SectionLength As UInt16
            Dim _TransportStreamId As UInt16
            Dim _VersionNumber As Byte
            Dim WithEvents _AssociationTable As New ProgramAssociationCollection
            Dim BytesTable() As Byte
            Dim LastProcessedContinuityCounter As Byte
            Dim BeginWriteFrom As UInt16
            Dim InsertedBytes As UInt16
            Dim _IsTableCompleted As Boolean
            Dim _NITreferenced As Boolean
            Dim _Rate As UInt32

#End Region

#Region "Properties"

            ''' <summary>
            ''' User Defined Transport Stream Id
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            Public Property TransportStreamId() As UInt16
                Get
                    Return _TransportStreamId
                End Get
                Set(ByVal value As UInt16)
                    _TransportStreamId = value
                End Set
            End Property
            ''' <summary>
            ''' PAT version
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ReadOnly Property VersionNumber() As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            ''' <summary>
            ''' Table with Program Association Information 
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            Public ReadOnly Property AssociationTable() As ProgramAssociationCollection
                Get
                    Return _AssociationTable
                End Get
            End Property
            ReadOnly Property IsCompleted() As Boolean
                Get
                    Return _IsTableCompleted
                End Get
            End Property
            ReadOnly Property IsNITReferenced() As Boolean
                Get
                    Return _NITreferenced
                End Get
            End Property
            ''' <summary>
            ''' Bitrate der Pakete (in Bit/s, max: 4000bit alle 0,5s)
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Rate() As UInt32
                Get
                    Return _Rate
                End Get
                Set(ByVal value As UInt32)
                    _Rate = value
                End Set
            End Property

#End Region

#Region "Methods"
            ''' <summary>
            ''' Adds a table part to this instance
            ''' </summary>
            ''' <param name="Packet">The packet that contains a table part to be added.</param>
            ''' <param name="CheckContinuityCounter">If True then the CC of the packets will be checked continuously. Otherwise the CC will
            ''' be ignored. Set it to False if table updates can be expected. True by default.</param>
            Sub AddTablePart(ByVal Packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                ' Only the low nibble of byte 3 is the continuity counter. A table start resets
                ' state without checking it. When CheckContinuityCounter is True, any other packet
                ' must carry the previous value plus one, or 0 after 15, or it is dropped without
                ' touching the buffer.
                Dim actCC As Byte = CByte(Packet(3) And &HF)
                If DTVStream.Packet.IsFirstPacketOfTable(Packet) Then
                    ' Sections that are not currently applicable are dropped entirely, so they
                    ' never reset the buffer or overwrite the stream id and version. Programs read
                    ' from an earlier table are dropped with the buffer, the byte counters and the
                    ' NIT flag, so a table received again is not added twice.
                    If DTVStream.Packet.IsCurrentlyApplicable(Packet) Then
                        _TransportStreamId = MyMath.FormatUInt16(Packet(8), Packet(9))
                        ' The transport stream id comes from bytes 8 and 9, and the version from
                        ' bits 1 to 5 of byte 10. Both are taken only from a table start.
                        _VersionNumber = CByte((Packet(10) And &H3E) >> 1)
                        Array.Resize(BytesTable, 0)
                        InsertedBytes = 0
                        _NITreferenced = False
                        _AssociationTable.Clear()
                        BeginWriteFrom = 0
                    Else
                        Exit Sub
                    End If
                ElseIf CheckContinuityCounter = True AndAlso Not (actCC = LastProcessedContinuityCounter + 1 Or (actCC = 0 And LastProcessedContinuityCounter = 15)) Then
                    'CC überprüfen wenn: kein Tablestart, gewünscht, nicht erfüllt : Ignorieren
                    Exit Sub
                End If
                ' This is stored before the section length is checked. A packet whose section is
                ' rejected below still sets the counter that the next packet must follow.
                LastProcessedContinuityCounter = actCC
                If DTVStream.Packet.IsFirstPacketOfSection(Packet) = True Then
                    Dim newSectionLength As UInt16 = CUShort(MyMath.FormatUInt16(Packet(6), Packet(7)) And &HFFF)
                    ' The length is 12 bits. Under 9 it cannot hold the header and CRC, and over
                    ' 1021 it exceeds the maximum used here. Either case discards the partial
                    ' buffer and clears the completed flag.
                    If newSectionLength < 9 OrElse newSectionLength > 1021 Then
                        'Ungültige Sektionslänge : Sektion verwerfen
                        Array.Resize(BytesTable, 0)
                        InsertedBytes = 0
                        BeginWriteFrom = 0
                        _SectionLength = 0
                        _IsTableCompleted = False
                        Exit Sub
                    End If
                    _SectionLength = newSectionLength
                    If BytesTable Is Nothing Then Array.Resize(BytesTable, 0)
                    ' The buffer grows by the section length plus the 3 bytes of table id and
                    ' length field that the length does not count.
                    Array.Resize(BytesTable, BytesTable.Length + _SectionLength + 3)
                    ' A section is read from byte 5 onward, right after the pointer byte, which
                    ' leaves 183 payload bytes in this packet. Each continuation packet adds 184
                    ' bytes from offset 4. Example: section length 300 means 303 bytes, 183 here
                    ' and 120 in the next packet.
                    If _SectionLength + 3 > 183 Then
                        'Sektion beginnt im aktuellen Paket und ist noch nicht fertig
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183
                    Else
                        'Sektion wird hier begonnen und noch in diesem Paket beendet
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, _SectionLength + 3)
                        InsertedBytes = _SectionLength + 3US
                        BeginWriteFrom = _SectionLength + 3US
                    End If
                Else
                    Dim remainingBytes As Integer = _SectionLength + 3 - InsertedBytes
                    ' Continuation packets are dropped when no section is open, when the section
                    ' is already whole, or when the copy would run past the buffer.
                    If _SectionLength = 0 OrElse BytesTable Is Nothing OrElse remainingBytes <= 0 OrElse _
                        BeginWriteFrom + Math.Min(remainingBytes, 184) > BytesTable.Length Then
                        'Keine begonnene Sektion : Paket ignorieren
                        Exit Sub
                    End If
                    If _SectionLength + 3 - InsertedBytes >= 184 Then
                        'Sektion musste begonnen werden und wird jetzt fortgesetzt
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        'Sektion kann vollendet werden
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, _SectionLength + 3 - InsertedBytes)
                        InsertedBytes += CUShort(_SectionLength + 3 - InsertedBytes)
                        BeginWriteFrom = _SectionLength + 3US
                    End If
                End If

                If InsertedBytes = _SectionLength + 3 Then
                    'Tabelle vollständig : überprüfung auf CRC-32
                    Dim crcFromStream(3) As Byte
                    ' The CRC is the last 4 bytes of the section. They are reversed before the
                    ' byte-by-byte comparison with GetCRC32. On a mismatch the method returns
                    ' without marking the table complete and without reading any program.
                    Array.ConstrainedCopy(BytesTable, _SectionLength + 3 - 4, crcFromStream, 0, 4)
                    Array.Reverse(crcFromStream)
                    Dim bytesToCrc(_SectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(BytesTable, 0, bytesToCrc, 0, _SectionLength + 3 - 4)
                    Dim newCrc() As Byte = Collections.PacketCollection.GetCRC32(bytesToCrc)
                    For n As Integer = 0 To 3
                        If newCrc(n) <> crcFromStream(n) Then Exit Sub ' bei CRC-Fehler : Ende
                    Next

                    'Tabelle vollständig (!!!)
                    _IsTableCompleted = True

                    'Verarbeitung / Array kopieren
                    Dim entryBytes(_SectionLength - 5 - 4 - 1) As Byte
                    ' Entries start at offset 8, after 3 bytes of table id and length and 5 header
                    ' bytes. The count is the section length minus 9. Example: length 17 gives 8
                    ' bytes, which is two entries.
                    Array.ConstrainedCopy(bytesToCrc, 8, entryBytes, 0, entryBytes.Length)

                    If entryBytes.Length >= 4 Then
                        ' Each entry is 4 bytes: the program number, then a 13-bit PID under three
                        ' reserved bits. Trailing bytes too few for a full entry are skipped.
                        For pr As UInt16 = 0 To CType(entryBytes.Length \ 4 - 1, UInt16)
                            Dim ProgNum As UInt16 = MyMath.FormatUInt16(entryBytes(pr * 4), entryBytes(1 + pr * 4))
                            Dim ProgPID As UInt16 = CUShort(MyMath.FormatUInt16(entryBytes(2 + pr * 4), entryBytes(3 + pr * 4)) And &H1FFF)
                            ' Program number 0 only sets the NIT flag. Its PID is not kept, and
                            ' GetPackets always writes PID 16 for it.
                            If ProgNum = 0 Then
                                'NIT
                                _NITreferenced = True
                            Else
                                Dim newItem As New ProgramAssociationCls
                                newItem.PID = ProgPID
                                newItem.ProgramNumber = ProgNum
                                _AssociationTable.Add(newItem)
                            End If
                        Next
                    End If
                Else
                    'Tabelle noch nicht vollständig
                    _IsTableCompleted = False
                End If

            End Sub
            ''' <summary>
            ''' Builds the packets that make this table.
            ''' </summary>
            ''' <param name="IncrementVersion">Try to increment VersionNumber?</param>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As Collections.PacketCollection
                ' With no programs nothing is built, even when a NIT reference is set, and the
                ' version stays as it is.
                If _AssociationTable.Count = 0 Then Return New Collections.PacketCollection

                If IncrementVersion = True Then
                    If _VersionNumber = 31 Then _VersionNumber = 0 Else _VersionNumber += 1
                End If
                Dim sections As New List(Of Byte())
                Dim currentSectionLength As UInt16 = 9
                Dim currentdata(7) As Byte

                ' Table id 0, followed by the transport stream id in bytes 3 and 4.
                currentdata(0) = TableId.PAT
                'currentdata(1) : skrivs senare
                'currentdata(2) : skrivs senare
                currentdata(3) = MyMath.GetBytesFromUInt16(_TransportStreamId, True)
                currentdata(4) = MyMath.GetBytesFromUInt16(_TransportStreamId, False)
                currentdata(5) = CByte(&HC0 Or _VersionNumber << 1 Or 1)
                'currentdata(6) : description/section number
                'currentdata(7) : last section number

                'Prepare NIT reference,
                If _NITreferenced = True Then
                    ' The NIT entry goes first: program number 0 with PID 16 and the three
                    ' reserved bits set.
                    Dim temp() As Byte = New Byte() {0, 0, MyMath.GetBytesFromUInt16(TablePID.NIT, True) Or &HE0, MyMath.GetBytesFromUInt16(TablePID.NIT, False)}
                    Array.Resize(currentdata, currentdata.Length + 4)
                    Array.Copy(temp, 0, currentdata, currentdata.Length - 4, 4)
                    currentSectionLength += CType(temp.Length, UInt16)
                End If
                'The rest
                For p As Integer = 0 To _AssociationTable.Count - 1
                    Dim temp() As Byte = New Byte() { _
                        MyMath.GetBytesFromUInt16(_AssociationTable(p).ProgramNumber, True), _
                        MyMath.GetBytesFromUInt16(_AssociationTable(p).ProgramNumber, False), _
                        MyMath.GetBytesFromUInt16(_AssociationTable(p).PID, True) Or &HE0, _
                        MyMath.GetBytesFromUInt16(_AssociationTable(p).PID, False)}

                    ' At 4 bytes per entry, a section holds up to 253 entries, or 252 with the NIT
                    ' entry: 9 + 4 × 253 = 1021.
                    If currentSectionLength + 4 > 1021 Then
                        'Sektion ist voll : abschließen und neue Sektion erstellen
                        currentdata(1) = MyMath.GetBytesFromUInt16(currentSectionLength, True) Or &HB0
                        currentdata(2) = MyMath.GetBytesFromUInt16(currentSectionLength, False)
                        sections.Add(currentdata)
                        Array.Resize(currentdata, 8)
                        currentSectionLength = 9
                    End If
                    'Array zu Datenbuffer hinzufügen
                    Array.Resize(currentdata, currentdata.Length + temp.Length)
                    Array.Copy(temp, 0, currentdata, currentdata.Length - temp.Length, temp.Length)
                    currentSectionLength += CType(temp.Length, UInt16)
                Next
                'Letzte Sektion abschließen
                currentdata(1) = MyMath.GetBytesFromUInt16(currentSectionLength, True) Or &HB0
                currentdata(2) = MyMath.GetBytesFromUInt16(currentSectionLength, False)
                sections.Add(currentdata)
                Dim result As New Collections.PacketCollection
                For i As Byte = 0 To sections.Count - 1
                    sections(i)(6) = i
                    sections(i)(7) = CByte(sections.Count - 1)
                    result.AddRange(Collections.PacketCollection.BuildSection(sections(i), TablePID.PAT, result.Count))
                Next
                Return result
            End Function
            ''' <summary>
            ''' Sets the NIT reference entry to this PAT
            ''' </summary>
            Sub AddNitReference()
                ' Only the flag changes here; IsCompleted is not touched.
                _NITreferenced = True
            End Sub
            ''' <summary>
            ''' Remove all NIT reference entries from this PAT
            ''' </summary>
            Sub RemoveNitReference()
                ' Only the flag changes here; IsCompleted is not touched.
                _NITreferenced = False
            End Sub

            Private Function IClone() As Object Implements System.ICloneable.Clone
                Dim ret As PAT = DirectCast(Me.MemberwiseClone(), PAT)
                ' Assigning through the WithEvents field hooks this clone's ProgramAdded and
                ' ProgramRemoved handlers to the new collection. The memberwise copy alone would
                ' leave them unhooked.
                ret._AssociationTable = _AssociationTable.Clone

                Return ret
            End Function
            Public Function Clone() As PAT
                Return CType(IClone(), PAT)
            End Function

            ''' <summary>
            ''' Eine neue Zuweisung wird nach vollständigem Verlesen der Tabelle hinzugefügt
            ''' </summary>
            ''' <remarks></remarks>
            Private Sub ProgramAdded() Handles _AssociationTable.ProgramAdded
                ' Any Add or Insert marks the table complete, including entries added by hand.
                _IsTableCompleted = True
            End Sub
            ''' <summary>
            ''' Wenn alle Programmzuweisungen entfernt werden, wird die Tabelle als unvollständig markiert
            ''' </summary>
            ''' <remarks></remarks>
            Private Sub ProgramRemoved() Handles _AssociationTable.ProgramRemoved
                'Nicht aktualisieren, wenn die Eigenschaft die Methode aufruft...
                If _AssociationTable.Count = 0 AndAlso _NITreferenced = False Then
                    ' The table counts as incomplete only once no program and no NIT reference
                    ' remain.
                    _IsTableCompleted = False
                End If
            End Sub

#End Region


#Region "ProgramAssociationCollection"

            ''' <summary>
            ''' Pro Zeile exsistiert eine Programmzuweisung der PAT
            ''' </summary>
            ''' <remarks></remarks>
            <Serializable()> _
            Partial Public Class ProgramAssociationCollection : Inherits System.Collections.CollectionBase : Implements System.ICloneable

                ''' <summary>
                ''' The Indexer
                ''' </summary>
                ''' <param name="index">The position of the element in collection</param>
                ''' <value>PAT.ProgramAssociationCls</value>
                Default Public ReadOnly Property Item(ByVal index As Integer) As ProgramAssociationCls
                    Get
                        Return CType(List.Item(index), ProgramAssociationCls)
                    End Get
                End Property
                ''' <summary>
                ''' Adds a ProgramAssociation element
                ''' </summary>
                ''' <param name="newProgAssociation">element to add</param>
                ''' <remarks></remarks>
                Sub Add(ByVal newProgAssociation As ProgramAssociationCls)
                    List.Add(newProgAssociation)
                    OnAdd()
                End Sub
                ''' <summary>
                ''' Inserts a new element
                ''' </summary>
                ''' <param name="index">Insert position</param>
                ''' <param name="newProgAssociation">The element to insert</param>
                ''' <remarks></remarks>
                Sub Insert(ByVal index As Integer, ByVal newProgAssociation As ProgramAssociationCls)
                    List.Insert(index, newProgAssociation)
                    OnAdd()
                End Sub
                ''' <summary>
                ''' Adds a ProgramAssociation element
                ''' </summary>
                ''' <param name="ProgramNumber"></param>
                ''' <param name="PID"></param>
                ''' <remarks></remarks>
                Sub Add(ByVal ProgramNumber As UInt16, ByVal PID As UInt16)
                    List.Add(New ProgramAssociationCls(ProgramNumber, PID))
                    OnAdd()
                End Sub

                ''' <summary>
                ''' Amount of the elements
                ''' </summary>
                ''' <value></value>
                ''' <remarks></remarks>
                Public Shadows ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property

                ''' <summary>
                ''' A Program assoc is added
                ''' </summary>
                ''' <remarks></remarks>
                Protected Sub OnAdd()
                    RaiseEvent ProgramAdded()
                End Sub
                ''' <summary>
                ''' Sorts the Service Assocations by the Program Number
                ''' </summary>
                Public Sub SortByProgramNumber(ByVal SortOrder As PAT.SortOrdering)
                    Dim sortedProgNums(List.Count - 1) As UInt16
                    For n As Integer = 0 To List.Count - 1
                        sortedProgNums(n) = CType(List(n).ProgramNumber, UInt16)
                    Next
                    Array.Sort(sortedProgNums)
                    If SortOrder = PAT.SortOrdering.Descending Then Array.Reverse(sortedProgNums)
                    Dim sortedCollection As New List(Of ProgramAssociationCls)
                    Dim copied(List.Count - 1) As Boolean
                    ' An empty list still gives a zero-length array above. The exit has to come
                    ' before the UInt16 loop, whose bound would be -1.
                    If List.Count = 0 Then Exit Sub
                    For n As UInt16 = 0 To CType(List.Count - 1, UInt16)
                        Dim ProgNum As UInt16 = sortedProgNums(n)
                        For i As Integer = 0 To List.Count - 1
                            ' Equal program numbers are matched in list order. The check below
                            ' skips an entry already copied, and the search moves on to the next
                            ' one. Entries are rebuilt with only the program number, PID and Tag.
                            If List(i).ProgramNumber = ProgNum Then
                                Dim newprog As New ProgramAssociationCls(ProgNum, CType(List(i).PID, UInt16))
                                newprog.Tag = List(i).Tag
                                If copied(i) Then GoTo dontadd
                                sortedCollection.Add(newprog)
                                copied(i) = True
                                Exit For
dontadd:
                            End If
                        Next
                    Next
                    For n As Integer = 0 To List.Count - 1
                        List(n) = sortedCollection(n)
                    Next
                End Sub
                ''' <summary>
                ''' Sorts the Program Association by the PID
                ''' </summary>
                Public Sub SortByPID(ByVal SortOrder As PAT.SortOrdering)
                    Dim sortedpids(List.Count - 1) As UInt16
                    For n As Integer = 0 To List.Count - 1
                        sortedpids(n) = CType(List(n).PID, UInt16)
                    Next
                    Array.Sort(sortedpids)
                    If SortOrder = PAT.SortOrdering.Descending Then Array.Reverse(sortedpids)
                    Dim sortedCollection As New List(Of ProgramAssociationCls)
                    Dim copied(List.Count - 1) As Boolean
                    If List.Count = 0 Then Exit Sub
                    For n As UInt16 = 0 To CType(List.Count - 1, UInt16)
                        Dim sortedPid As UInt16 = sortedpids(n)
                        For i As Integer = 0 To List.Count - 1
                            ' This matches SortByProgramNumber, except that entries are found by
                            ' PID and rebuilt from their program number and Tag.
                            If List(i).PID = sortedPid Then
                                Dim newprog As New ProgramAssociationCls(CType(List(i).ProgramNumber, UInt16), sortedPid)
                                newprog.Tag = List(i).Tag
                                If copied(i) Then GoTo dontadd
                                sortedCollection.Add(newprog)
                                copied(i) = True
                                Exit For
dontadd:
                            End If
                        Next
                    Next
                    For n As Integer = 0 To List.Count - 1
                        List(n) = sortedCollection(n)
                    Next
                End Sub
                ''' <summary>
                ''' Linear search that returns True at the first entry with this program number.
                ''' </summary>
                Public Function ProgramExists(ByVal ProgramNumber As UInt16) As Boolean
                    If List.Count > 0 Then
                        For nr As UInt32 = 0 To CType(List.Count - 1, UInt32)
                            If List(CInt(nr)).ProgramNumber = ProgramNumber Then Return True
                        Next
                    End If
                    Return False
                End Function
            End Class

#End Region

        End Class
#End Region

    End Class

#End Region

End Class
