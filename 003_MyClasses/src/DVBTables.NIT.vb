' Reassembles Network Information Table sections from 188-byte transport stream packets, checks
' each section's CRC, and parses its network descriptors and transport stream entries into
' descriptor collections and a TransportStreamCollection. GetPackets works in the other direction:
' it serializes those objects into sections whose section_length stays within 1021 and hands each
' section to PacketCollection.BuildSection. AddTablePart must receive packets in arrival order,
' because a table-start packet resets the held table through ClearTable and later packets are
' appended to a shared byte buffer tracked by InsertedBytes and BeginWriteFrom. The completion
' flag is shared state: the collection's add and remove events set it, and parsing then overrides
' it so that only the last section marks the table complete. The Clone methods give each copy its
' own descriptor and stream collections, and SDT declares Service Description Table fields and
' properties in the same style.
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class DTVStream

    Partial Public Class DVBTables
        ''' <summary>
        ''' Represents the Network Information Table
        ''' </summary>
        Partial Public Class NIT
            Implements ICloneable

#Region " New TransportStream Addition Events "

            ''' <summary>
            ''' Raises an event after every Add and Remove; NIT handles these events to keep its
            ''' completion flag in step with the list.
            ''' </summary>
            <Serializable>
            Public Class TransportStreamCollection
                Inherits System.Collections.CollectionBase
                Implements ICloneable
                ''' <summary>
                ''' Both events carry no arguments, so handlers learn only that the list changed,
                ''' not which item changed.
                ''' </summary>
                Public Event TransportStreamAdded()
                Public Event TransportStreamRemoved()
                Public Sub New()
                    MyBase.New()
                End Sub

                ''' <summary>
                ''' Adding through List rather than InnerList runs CollectionBase's validation hooks
                ''' before the event fires.
                ''' </summary>
                Public Sub Add(ByVal newTransportStream As TransportStream)
                    List.Add(newTransportStream)
                    RaiseEvent TransportStreamAdded()
                End Sub
                Public Sub Remove(ByVal transportStream As TransportStream)
                    List.Remove(transportStream)
                    RaiseEvent TransportStreamRemoved()
                End Sub
                ''' <summary>
                ''' The index goes straight to the underlying list, so an index outside 0 to Count -
                ''' 1 throws there.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal index As System.Int32) As TransportStream
                    Get
                        Return CType(List(index), TransportStream)
                    End Get
                End Property
                Public ReadOnly Property Count As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property
                ''' <summary>
                ''' The copy starts with no event subscribers, because events belong to each
                ''' instance.
                ''' </summary>
                Public Overloads Function Clone() As TransportStreamCollection
                    Return DirectCast(IClone(), TransportStreamCollection)
                End Function
                ''' <summary>
                ''' Items go into InnerList directly, so building the copy raises no
                ''' TransportStreamAdded events, and each stream is cloned so the copy shares no
                ''' stream objects with the original.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim coll As New TransportStreamCollection
                    For Each transportStream As TransportStream In InnerList
                        coll.InnerList.Add(transportStream.Clone())
                    Next
                    Return coll
                End Function
            End Class

#End Region

#Region " TransportStream "

            ''' <summary>
            ''' One entry of the NIT transport stream loop: two 16-bit identifiers and a list of
            ''' descriptors.
            ''' </summary>
            <Serializable>
            Public Class TransportStream
                Implements ICloneable
                Private lTransportStreamId As UShort
                Private lOriginalNetworkId As UShort
                ''' <summary>
                ''' Declared WithEvents so the DescriptorAdded handler below runs for every
                ''' descriptor added, including those added while parsing.
                ''' </summary>
                Private WithEvents lDescriptors As New Collections.DescriptorCollection
#Region " Constructors "
#End Region
#Region " Properties "
                Public Property TransportStreamId As UShort
                    Get
                        Return lTransportStreamId
                    End Get
                    Set(ByVal value As UShort)
                        lTransportStreamId = value
                    End Set
                End Property
                Public Property OriginalNetworkId As UShort
                    Get
                        Return lOriginalNetworkId
                    End Get
                    Set(ByVal value As UShort)
                        lOriginalNetworkId = value
                    End Set
                End Property
                ''' <summary>
                ''' Each descriptor counts its body plus 2 bytes for tag and length; for bodies of
                ''' 11 and 4 bytes this gives 13 + 6 = 19, the value GetPackets writes into the
                ''' 12-bit length field.
                ''' </summary>
                Public ReadOnly Property TransportDescriptorsLength As UShort
                    Get
                        Dim length As UShort = 0
                        For Each desc As Descriptors.Descriptor In lDescriptors
                            length += 2 + desc.DescriptorLength
                        Next
                        Return length
                    End Get
                End Property
                Public ReadOnly Property Descriptors As Collections.DescriptorCollection
                    Get
                        Return lDescriptors
                    End Get
                End Property
#End Region
#Region " Methods "
                Public Overloads Function Clone() As TransportStream
                    Return DirectCast(IClone(), TransportStream)
                End Function
                ''' <summary>
                ''' MemberwiseClone copies the two identifiers, and the descriptor collection is
                ''' then replaced by a cloned one so edits to the copy do not reach the original.
                ''' </summary>
                Private Overloads Function IClone() As Object Implements ICloneable.Clone
                    Dim ts As TransportStream = DirectCast(MemberwiseClone(), TransportStream)
                    ' Assigning a WithEvents field attaches the copy's DescriptorAdded handler to
                    ' the new collection.
                    ts.lDescriptors = lDescriptors.Clone()
                    Return ts
                End Function
#End Region
#Region " Event Handlers "
                ''' <summary>
                ''' Every addition triggers a scan; the first terrestrial or satellite delivery
                ''' system descriptor found is reinserted at index 0 as a clone and the original is
                ''' removed, so it is serialized first. If that descriptor is already first, the
                ''' clone goes to index 0 and the original, pushed to index 1, is removed, so the
                ''' order does not change.
                ''' </summary>
                Private Sub lDescriptors_DescriptorAdded() Handles lDescriptors.DescriptorAdded
                    'Move terrestrial descriptor to the first position
                    For Each desc As Descriptors.Descriptor In lDescriptors
                        If TypeOf desc Is Descriptors.TerrestrialDeliverySystemDescriptor OrElse TypeOf desc Is Descriptors.SatelliteDeliverySystemDescriptor Then
                            lDescriptors.Insert(0, desc.Clone())
                            lDescriptors.Remove(desc)
                            ' Leaving right after changing the collection stops the enumeration
                            ' from continuing over the altered list.
                            Exit For
                        End If
                    Next
                End Sub
#End Region
            End Class

#End Region

#Region " Properties "
#Region " ReadOnly "
#End Region
            ''' <summary>
            ''' Gets or sets whether or not this the id of this network
            ''' </summary>
            Public Property NetworkId As UShort
                Get
                    Return _NetworkID
                End Get
                Set(ByVal value As UShort)
                    _NetworkID = value
                End Set
            End Property
            ''' <summary>
            ''' Gets the version number.
            ''' </summary>
            Public ReadOnly Property VersionNumber As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            ''' <summary>
            ''' Same sum as a transport stream's descriptor length, taken over the table-level
            ''' descriptors; GetPackets writes it into section bytes 8 and 9.
            ''' </summary>
            Public ReadOnly Property NetworkDescriptorsLength As UShort
                Get
                    Dim length As UShort = 0
                    For Each desc As Descriptors.Descriptor In _NetworkDescriptors
                        length += 2 + desc.DescriptorLength
                    Next
                    Return length
                End Get
            End Property
            Public ReadOnly Property NetworkDescriptors As Collections.DescriptorCollection
                Get
                    Return _NetworkDescriptors
                End Get
            End Property
            Public ReadOnly Property TransportStreams As TransportStreamCollection
                Get
                    Return _TransportStreams
                End Get
            End Property
            ''' <summary>
            ''' Gets whether of not this table has been received completely.
            ''' </summary>
            Public ReadOnly Property IsCompleted As Boolean
                Get
                    Return _IsTableCompleted
                End Get
            End Property
            ''' <summary>
            ''' Gets or sets whether of not the table rate has been setted.
            ''' </summary>
            Public Property IsReferenced As Boolean
                Get
                    Return _IsReferenced
                End Get
                Set(ByVal value As Boolean)
                    _IsReferenced = value
                End Set
            End Property
            Public Property Rate As UInteger
                Get
                    Return _Rate
                End Get
                Set(ByVal value As UInteger)
                    _Rate = value
                End Set
            End Property
#End Region
#Region " Methods "
            ''' <summary>
            ''' Adds the packet bytes to the table.
            ''' </summary>
            ''' <param name="Packet">The packet corresponding to the NIT.</param>
            ''' <param name="CheckContinuityCounter">Optional. Default is True. if false not check continity counter.</param>
            Public Sub AddTablePart(ByVal Packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                ' The continuity counter is the low 4 bits of header byte 3, so it runs from 0 to
                ' 15.
                Dim ContinuityCounter As Byte = Packet(3) And &HF
                ' A table-start packet that is not flagged as currently applicable is dropped
                ' whole, without touching the counter or the buffer.
                If DTVStream.Packet.IsFirstPacketOfTable(Packet) Then
                    If DTVStream.Packet.IsCurrentlyApplicable(Packet) Then
                        ' The section begins at packet byte 5, after the 4-byte header and the
                        ' pointer field, so byte 10 is section byte 5, with the version in bits 1
                        ' to 5. For 0xC3, 0xC3 And 0x3E = 0x02, shifted right gives version 1.
                        _VersionNumber = (Packet(10) And &H3E) >> 1
                        ClearTable(Packet)
                        BeginWriteFrom = Nothing
                    Else
                        Exit Sub
                    End If
                ElseIf CheckContinuityCounter Then
                    ' And binds tighter than Or, so this reads (next counter) Or (0 after 15). A
                    ' rejected packet leaves the last counter unchanged, so after a gap every
                    ' continuation packet is dropped until one arrives carrying the expected
                    ' counter.
                    If ContinuityCounter = LastProcessedContinuityCounter + 1 Or ContinuityCounter = 0 And LastProcessedContinuityCounter = 15 Then
                    Else
                        Exit Sub
                    End If
                End If
                ' Reached only for accepted packets, or for any packet when the counter check is
                ' turned off.
                LastProcessedContinuityCounter = ContinuityCounter
                ' section_length is the low 12 bits of section bytes 1 and 2, and the network id
                ' is section bytes 3 and 4; the buffer also holds the 3 bytes that section_length
                ' does not count.
                If DTVStream.Packet.IsFirstPacketOfSection(Packet) Then
                    SectionLength = FormatUInt16(Packet(6), Packet(7)) And &HFFF
                    _NetworkID = MyMath.FormatUInt16(Packet(8), Packet(9))
                    'Da errore se la lunghezza è maggiore a quella del pid internamente
                    ' Each section is gathered and parsed on its own from offset 0.
                    Array.Resize(BytesTable, SectionLength + 3)
                    BeginWriteFrom = 0
                    ' A starting packet carries at most 183 section bytes (188 minus the 4-byte
                    ' header and the pointer field). For SectionLength 400, the 403 bytes arrive
                    ' as 183 here, then 184 from the next packet, then 36.
                    If SectionLength + 3 + 5 > 188 Then
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183
                    Else
                        Array.Copy(Packet.GetBytes, 5, BytesTable, BeginWriteFrom, SectionLength + 3)
                        InsertedBytes = SectionLength + 3
                        BeginWriteFrom = SectionLength + 3
                    End If
                ElseIf BytesTable IsNot Nothing Then
                    ' Continuation packets have no pointer field, so their payload runs from byte
                    ' 4 for 184 bytes; only the bytes still outstanding are copied, and any
                    ' trailing bytes after the section are ignored.
                    If SectionLength + 3 - InsertedBytes >= 184 Then
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        Array.Copy(Packet.GetBytes, 4, BytesTable, BeginWriteFrom, SectionLength + 3 - InsertedBytes)
                        InsertedBytes += SectionLength + 3 - InsertedBytes
                        ' Setting the end position directly equals adding the bytes just copied,
                        ' since that copy fills the section.
                        BeginWriteFrom = SectionLength + 3
                    End If
                Else
                    ' A continuation packet that arrives before any section start has allocated a
                    ' buffer is ignored.
                    Exit Sub
                End If
                ' Nothing is parsed until every byte of the section has arrived; until then
                ' control falls through to clear the completion flag.
                If InsertedBytes = SectionLength + 3 Then
                    ' 16 bytes is the smallest well-formed section: 8 header bytes, 2 for the
                    ' network descriptors length, 2 for the loop length and 4 for the CRC.
                    If SectionLength + 3 < 16 OrElse BytesTable.Length < SectionLength + 3 Then
                        Exit Sub
                    End If
                    ' The last 4 bytes are the CRC. They are reversed and then compared byte by
                    ' byte with GetCRC32 over everything before them; any mismatch drops the
                    ' section and leaves the completion flag unchanged.
                    Dim CRC32FromPacket As Byte() = New Byte(3) {}
                    Array.ConstrainedCopy(BytesTable, SectionLength + 3 - 4, CRC32FromPacket, 0, 4)
                    Array.Reverse(CRC32FromPacket)
                    Dim TableBytes As Byte() = New Byte(SectionLength + 3 - 4 - 1) {}
                    Array.ConstrainedCopy(BytesTable, 0, TableBytes, 0, SectionLength + 3 - 4)
                    Dim CRC32FromTable As Byte() = Collections.PacketCollection.GetCRC32(TableBytes)
                    For i As Byte = 0 To 3
                        If CRC32FromTable(i) <> CRC32FromPacket(i) Then
                            Exit Sub
                        End If
                    Next
                    ' Set before parsing, so it stays True even if the descriptor or stream loops
                    ' stop early on malformed lengths. After parsing only the last section keeps it.
                    _IsTableCompleted = True
                    ' Buffer layout: 0 table id, 1-2 section_length, 3-4 network id, 5 version, 6
                    ' section number, 7 last section number, 8-9 network descriptors length (low
                    ' 12 bits), descriptors from byte 10.
                    _NetworkDescriptorsLength = FormatUInt16(BytesTable(8), BytesTable(9)) And &HFFF
                    ' Parsing stops at the CRC. This uses the buffer length, which equals
                    ' SectionLength + 3.
                    Dim TableDataEnd As Integer = BytesTable.Length - 4
                    ' GetPackets repeats the network descriptors in every section, so they are
                    ' taken from section 0 only.
                    If _NetworkDescriptorsLength > 0 AndAlso BytesTable(6) = 0 Then
                        Dim byteCounter As Integer = 10
                        Dim NetworkDescriptorsEnd As Integer = Math.Min(_NetworkDescriptorsLength + 10, TableDataEnd)
                        ' Each descriptor is a tag byte, a length byte and that many body bytes.
                        ' The loop ends at the declared end or at the CRC, whichever comes first,
                        ' and a descriptor that would run past that end stops the loop.
                        Do While byteCounter + 2 <= NetworkDescriptorsEnd
                            Dim DescTag As Byte = BytesTable(byteCounter)
                            Dim DescLength As Byte = BytesTable(byteCounter + 1)
                            If byteCounter + 2 + DescLength > NetworkDescriptorsEnd Then
                                Exit Do
                            End If
                            Dim DescBytes As Byte() = New Byte(DescLength - 1) {}
                            Array.Copy(BytesTable, byteCounter + 2, DescBytes, 0, DescLength)
                            ' Tags that ReturnNewDescriptor gives Nothing for are skipped but
                            ' still stepped over.
                            Dim NewDesc As Object = Descriptors.Descriptor.ReturnNewDescriptor(DescTag, DescBytes)
                            If NewDesc IsNot Nothing Then
                                _NetworkDescriptors.Add(DirectCast(NewDesc, Descriptors.Descriptor))
                            End If
                            byteCounter += 2 + DescLength
                        Loop
                    End If
                    'Resolve Transport Streams
                    Dim Counter As Integer = 12 + _NetworkDescriptorsLength
                    ' Each entry needs 6 header bytes: transport stream id, original network id
                    ' and a 12-bit descriptors length.
                    Do While Counter + 6 <= TableDataEnd
                        Dim NewTS As New TransportStream
                        NewTS.TransportStreamId = MyMath.FormatUInt16(BytesTable(Counter), BytesTable(Counter + 1))
                        NewTS.OriginalNetworkId = FormatUInt16(BytesTable(Counter + 2), BytesTable(Counter + 3))
                        Dim TransportDescriptorsLength As UShort = FormatUInt16(BytesTable(Counter + 4), BytesTable(Counter + 5)) And &HFFF
                        Counter += 6
                        If TransportDescriptorsLength > 0 Then
                            Dim currentCount As Integer = Counter
                            ' The descriptor loop is clamped to the CRC start, so a length that is
                            ' too large cannot make the loop read the CRC as descriptors.
                            Dim TransportDescriptorsEnd As Integer = Math.Min(Counter + TransportDescriptorsLength, TableDataEnd)
                            Do While currentCount + 2 <= TransportDescriptorsEnd
                                Dim DescTag As Byte = BytesTable(currentCount)
                                Dim DescLength As Byte = BytesTable(currentCount + 1)
                                If currentCount + 2 + DescLength > TransportDescriptorsEnd Then
                                    Exit Do
                                End If
                                Dim DescBytes As Byte() = New Byte(DescLength - 1) {}
                                Array.Copy(BytesTable, currentCount + 2, DescBytes, 0, DescLength)
                                Dim NewDesc As Descriptors.Descriptor = DirectCast(Descriptors.Descriptor.ReturnNewDescriptor(DescTag, DescBytes), Descriptors.Descriptor)
                                If NewDesc IsNot Nothing Then
                                    NewTS.Descriptors.Add(NewDesc)
                                End If
                                currentCount += 2 + DescLength
                            Loop
                            ' Counter moves by the declared length even when the inner loop
                            ' stopped early, so the next entry is read where the declared layout
                            ' puts it.
                            Counter += TransportDescriptorsLength
                        End If
                        ' Add raises TransportStreamAdded, whose handler sets the completion flag;
                        ' the check below overrides it. Streams gather across sections, since only
                        ' a table start clears them.
                        TransportStreams.Add(NewTS)
                    Loop
                    ' Only the last section completes the table, so the sections after this one
                    ' are still read.
                    _IsTableCompleted = (BytesTable(6) = BytesTable(7))
                    Exit Sub
                End If
                ' Reached while bytes of the current section are still outstanding.
                _IsTableCompleted = False
            End Sub
            ''' <summary>
            ''' Gets packets that describes this table.
            ''' </summary>
            ''' <param name="IncrementVersion">Sets if the version number have to be incremented and set to the current table</param>
            ''' <returns>A collection of packets that describes this table.</returns>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As Collections.PacketCollection
                ' The version field is 5 bits wide, so it wraps from 31 to 0.
                If IncrementVersion Then
                    If _VersionNumber = 31 Then
                        _VersionNumber = 0
                    Else
                        _VersionNumber += 1
                    End If
                End If

                Dim Sections As New List(Of Byte())
                Dim SectionLength As UShort
                ' section_length counts the bytes after byte 2: header bytes 3 to 9 (7 bytes) plus
                ' the 4-byte CRC, giving 11. The Section array never holds the CRC bytes
                ' themselves.
                SectionLength = 11
                Dim Section As Byte()
                ' 10-byte header; the length bytes 1-2 and the section numbers 6-7 are filled in
                ' once the size and the number of sections are known.
                Section = DirectCast(Array.CreateInstance(GetType(Byte), 10), Byte())

                Section(0) = TableId.NIT_ACTUAL            'Table ID
                Section(3) = GetBytesFromUInt16(_NetworkID, True)
                Section(4) = GetBytesFromUInt16(_NetworkID, False)
                ' The top two reserved bits are set, the version goes in bits 1 to 5, and the
                ' current/next bit is 1; version 5 gives 0xC0 Or 0x0A Or 0x01 = 0xCB.
                Section(5) = &HC0 Or (_VersionNumber << 1) Or &H1
                ' Or &HF0 sets the 4 reserved bits above the 12-bit length.
                Section(8) = GetBytesFromUInt16(NetworkDescriptorsLength, True) Or &HF0
                Section(9) = GetBytesFromUInt16(NetworkDescriptorsLength, False)
                For Each networkDescriptor As Descriptors.Descriptor In _NetworkDescriptors
                    Dim NewDescriptor As Byte() = networkDescriptor.GetBytes
                    Array.Resize(Section, Section.Length + NewDescriptor.Length)
                    Array.Copy(NewDescriptor, 0, Section, Section.Length - NewDescriptor.Length, NewDescriptor.Length)
                    SectionLength += NewDescriptor.Length
                Next
                ' Two bytes are reserved for the loop length; TransportStreamLoopLengthPos is the
                ' index of the first loop byte and is used to measure the loop later.
                Array.Resize(Section, Section.Length + 2)
                Dim TransportStreamLoopLengthPos As Integer = Section.Length
                SectionLength += 2
                For Each transportStream As TransportStream In _TransportStreams
                    Dim tsTable As Byte() = New Byte(5) {}
                    tsTable(0) = GetBytesFromUInt16(transportStream.TransportStreamId, True)
                    tsTable(1) = GetBytesFromUInt16(transportStream.TransportStreamId, False)
                    tsTable(2) = GetBytesFromUInt16(transportStream.OriginalNetworkId, True)
                    tsTable(3) = GetBytesFromUInt16(transportStream.OriginalNetworkId, False)
                    tsTable(4) = GetBytesFromUInt16(transportStream.TransportDescriptorsLength, True) Or &HF0
                    tsTable(5) = GetBytesFromUInt16(transportStream.TransportDescriptorsLength, False)
                    For Each transportStreamDescriptor As Descriptors.Descriptor In transportStream.Descriptors
                        ' The entry grows by 2 + DescriptorLength and the descriptor's bytes are
                        ' copied to its end.
                        Array.Resize(tsTable, tsTable.Length + 2 + transportStreamDescriptor.DescriptorLength)
                        Dim NewDescriptor As Byte() = transportStreamDescriptor.GetBytes
                        Array.Copy(NewDescriptor, 0, tsTable, tsTable.Length - NewDescriptor.Length, NewDescriptor.Length)
                    Next
                    ' DVB caps section_length at 1021 (sections of 1024 bytes), so when this entry
                    ' would exceed it the current section is closed first and the entry starts a
                    ' new one.
                    If SectionLength + tsTable.Length > 1021 Then
                        Section(1) = GetBytesFromUInt16(SectionLength, True) Or &HF0
                        Section(2) = GetBytesFromUInt16(SectionLength, False)
                        ' The loop length is the number of bytes appended since
                        ' TransportStreamLoopLengthPos.
                        Section(TransportStreamLoopLengthPos - 2) = GetBytesFromUInt16(CUShort(Section.Length - TransportStreamLoopLengthPos), True) Or &HF0
                        Section(TransportStreamLoopLengthPos - 1) = GetBytesFromUInt16(CUShort(Section.Length - TransportStreamLoopLengthPos), False)
                        Sections.Add(Section)
                        ' Array.Resize allocates a new array, so the section already stored keeps
                        ' its bytes. The next section starts from the shared header and network
                        ' descriptors: the bytes after the length field plus the CRC.
                        Array.Resize(Section, TransportStreamLoopLengthPos)
                        ' With no network descriptors, TransportStreamLoopLengthPos is 12, giving
                        ' 13, the same as the 11 + 2 the first section started with.
                        SectionLength = TransportStreamLoopLengthPos + 1
                    End If
                    Array.Resize(Section, Section.Length + tsTable.Length)
                    Array.Copy(tsTable, 0, Section, Section.Length - tsTable.Length, tsTable.Length)
                    SectionLength += tsTable.Length
                Next
                ' The last open section is closed the same way, so at least one section is always
                ' produced.
                Section(1) = GetBytesFromUInt16(SectionLength, True) Or &HF0
                Section(2) = GetBytesFromUInt16(SectionLength, False)
                Section(TransportStreamLoopLengthPos - 2) = GetBytesFromUInt16(CUShort(Section.Length - TransportStreamLoopLengthPos), True) Or &HF0
                Section(TransportStreamLoopLengthPos - 1) = GetBytesFromUInt16(CUShort(Section.Length - TransportStreamLoopLengthPos), False)
                Sections.Add(Section)
                Dim NewPackets As New Collections.PacketCollection
                ' Each section gets its own number and the shared last number; with three
                ' sections, bytes 6 and 7 become 0/2, 1/2 and 2/2, and AddTablePart treats the 2/2
                ' section as the one that completes the table.
                For i As Byte = 0 To Sections.Count - 1
                    Sections(i)(6) = i
                    Sections(i)(7) = Sections.Count - 1
                    ' Each section is built on the NIT PID and is also passed the number of
                    ' packets already built.
                    NewPackets.AddRange(Collections.PacketCollection.BuildSection(Sections(i), TablePID.NIT, NewPackets.Count))
                Next
                Return NewPackets
            End Function
            Public Overloads Function Clone() As NIT
                Return DirectCast(IClone(), NIT)
            End Function
            ''' <summary>
            ''' The collections are replaced by clones; assigning the WithEvents transport stream
            ''' field attaches the copy's handlers to the new collection.
            ''' </summary>
            Private Overloads Function IClone() As Object Implements ICloneable.Clone
                Dim Table As NIT = DirectCast(MemberwiseClone(), NIT)
                Table._NetworkDescriptors = _NetworkDescriptors.Clone()
                Table._TransportStreams = _TransportStreams.Clone
                Return Table
            End Function
            ''' <summary>
            ''' The raw buffer, the write count, the continuity counter, the descriptors and the
            ''' transport streams are reset, so a table received again replaces the one held.
            ''' </summary>
            Private Sub ClearTable(ByVal FirstPacket As Packet)
                'Set Variables
                LastProcessedContinuityCounter = FirstPacket(3) And &HF
                ' This leaves an empty, non-Nothing buffer; the next section start resizes it to
                ' the full section.
                Array.Resize(BytesTable, 0)
                InsertedBytes = Nothing
                _NetworkDescriptors.Clear()
                _TransportStreams.Clear()
            End Sub
#End Region
#Region " Events "
            ''' <summary>
            ''' Any Add marks the table complete, including additions by code that builds a table
            ''' for GetPackets.
            ''' </summary>
            Private Sub TransportStreamAdded() Handles _TransportStreams.TransportStreamAdded
                _IsTableCompleted = True
            End Sub
            ''' <summary>
            ''' Removing clears the flag only when the last stream is gone.
            ''' </summary>
            Private Sub TransportStreamRemoved() Handles _TransportStreams.TransportStreamRemoved
                If _TransportStreams.Count = 0 Then _IsTableCompleted = False
            End Sub
#End Region

        End Class
        ''' <summary>
        ''' Represents the Service Description Table
        ''' </summary>
        <Serializable>
        Partial Public Class SDT
            Implements ICloneable
            ''' <summary>
            ''' Like NIT, SDT keeps its section header values and reassembly state in private
            ''' fields; only the identifiers and Services are reachable for change from outside.
            ''' </summary>
            Private _SectionLength As UShort
            Private _TransportStreamId As UShort
            Private _VersionNumber As Byte
            Private SectionNumber As Byte
            Private LastSectionNumber As Byte
            Private _OriginalNetworkId As UShort
            ''' <summary>
            ''' Declared WithEvents, so Handles clauses in this class can react to the collection's
            ''' events.
            ''' </summary>
            Private WithEvents _Services As New ServiceDescriptionCollection
            Private BytesTable As Byte()
#Region " Private Read-only "
            ''' <summary>
            ''' Reassembly working state; IsCompleted exposes _IsCompleted read-only, and the other
            ''' three have no accessor here.
            ''' </summary>
            Private LastProcessedContinuityCounter As Byte
            Private BeginWriteFrom As UShort
            Private InsertedBytes As UShort
            Private _IsCompleted As Boolean
#End Region

#Region " Properties "
            Public Property TransportStreamId As UShort
                Get
                    Return _TransportStreamId
                End Get
                Set(ByVal value As UShort)
                    _TransportStreamId = value
                End Set
            End Property
            Public ReadOnly Property VersionNumber As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            Public Property OriginalNetworkId As UShort
                Get
                    Return _OriginalNetworkId
                End Get
                Set(ByVal value As UShort)
                    _OriginalNetworkId = value
                End Set
            End Property
            Public ReadOnly Property Services As ServiceDescriptionCollection
                Get
                    Return _Services
                End Get
            End Property
            Public ReadOnly Property IsCompleted As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property
            ''' <summary>
            ''' An auto-implemented property: it stores any value given, with no range check.
            ''' </summary>
            Public Property Rate As UInteger
#End Region

        End Class

    End Class

End Class
