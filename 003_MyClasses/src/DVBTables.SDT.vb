' Parses and rebuilds DVB Service Description Table sections and Time Offset Table packets carried
' in 188-byte transport stream packets, with enums for table ids and PIDs. SDT.AddTablePart
' gathers one section at a time from packets fed in arrival order, checking the continuity
' counter, then verifies the CRC32 and decodes each service and its descriptors into _Services.
' GetPackets goes the other way: it serializes the services into one or more sections, numbers
' them, and hands each to PacketCollection.BuildSection. The SDT's _IsCompleted flag is shared
' between AddTablePart and the handlers for the collection's ServiceAdded and ServiceRemoved
' events. TOT.Set reads the UTC time and an optional local time offset descriptor from one packet,
' and GetPacket writes them back into a single stuffed packet with its CRC.
Partial Public Class DTVStream

    Public Enum DTVStandard As Byte
        DVB = 0
        ATSC
    End Enum

    ''' <summary>
    ''' Table id byte values as they appear at the start of a section; AddTablePart compares packet
    ''' byte 5 against SDT_ACTUAL, and GetPackets and TOT.GetPacket write these as the first section
    ''' byte.
    ''' </summary>
    Public Enum TableId
        PAT = &H00
        CAT = &H01
        PMT = &H02

        NIT_ACTUAL = &H40
        NIT_OTHER = &H41
        SDT_ACTUAL = &H42
        SDT_OTHER = &H46
        BAT = &H4A
        EIT_ACTUAL_PF = &H4E
        EIT_OTHER_PF = &H4F
        EIT_ACTUAL_SCHEDULE_1 = &H50
        EIT_ACTUAL_SCHEDULE_2 = &H51
        EIT_ACTUAL_SCHEDULE_3 = &H52
        EIT_ACTUAL_SCHEDULE_4 = &H53
        EIT_ACTUAL_SCHEDULE_5 = &H54
        EIT_ACTUAL_SCHEDULE_6 = &H55
        EIT_ACTUAL_SCHEDULE_7 = &H56
        EIT_ACTUAL_SCHEDULE_8 = &H57
        EIT_ACTUAL_SCHEDULE_9 = &H58
        EIT_ACTUAL_SCHEDULE_10 = &H59
        EIT_ACTUAL_SCHEDULE_11 = &H5A
        EIT_ACTUAL_SCHEDULE_12 = &H5B
        EIT_ACTUAL_SCHEDULE_13 = &H5C
        EIT_ACTUAL_SCHEDULE_14 = &H5D
        EIT_ACTUAL_SCHEDULE_15 = &H5E
        EIT_ACTUAL_SCHEDULE_16 = &H5F
        EIT_OTHER_SCHEDULE_1 = &H60
        EIT_OTHER_SCHEDULE_2 = &H61
        EIT_OTHER_SCHEDULE_3 = &H62
        EIT_OTHER_SCHEDULE_4 = &H63
        EIT_OTHER_SCHEDULE_5 = &H64
        EIT_OTHER_SCHEDULE_6 = &H65
        EIT_OTHER_SCHEDULE_7 = &H66
        EIT_OTHER_SCHEDULE_8 = &H67
        EIT_OTHER_SCHEDULE_9 = &H68
        EIT_OTHER_SCHEDULE_10 = &H69
        EIT_OTHER_SCHEDULE_11 = &H6A
        EIT_OTHER_SCHEDULE_12 = &H6B
        EIT_OTHER_SCHEDULE_13 = &H6C
        EIT_OTHER_SCHEDULE_14 = &H6D
        EIT_OTHER_SCHEDULE_15 = &H6E
        EIT_OTHER_SCHEDULE_16 = &H6F
        TOT = &H73

        'ATSC
        MGT = &HC7
        TVCT = &HC8
        CVCT = &HC9
        RRT = &HCA
        ATSC_EIT = &HCB
        ETT = &HCC
        STT = &HCD
    End Enum

    ''' <summary>
    ''' Several names share one value (SDT and BAT, TDT and TOT, and the ATSC entries at 8187), so
    ''' turning a value back into a name with the Enum methods yields only one of them.
    ''' </summary>
    Public Enum TablePID
        PAT = &H0
        CAT = &H1
        NIT = &H10
        SDT = &H11
        BAT = &H11
        EIT = &H12
        RST = &H13
        TDT = &H14
        TOT = &H14
        MIP = &H15
        BASE_PID = &H1FFB 'the base data PID used by ATSC (everything above 8191 - 8183 = don't do this!)

        'ATSC
        STT = 8187
        MGT = 8187
        TVCT = 8187
        CVCT = 8187
    End Enum

    Partial Public Class DVBTables

        Partial Public Class SDT
            Implements ICloneable
            'for an exeplanation where the byte offset of 5 comes from,
            'see the exlanations of PAT

            'Informations about clearing the current stream, when AddTablePart gets a packet
            'of an already received and completed table with the same (except for) version
            'number see PAT.vb

#Region "Properties"

#Region "Services"

            ''' <summary>
            ''' This class represents the table for one service!
            ''' </summary>
            ''' <remarks></remarks>
            <Serializable>
            Public Class ServiceDescriptionCls
                Implements ICloneable

                ''' <summary>
                ''' These fields are Friend so that SDT.AddTablePart can fill them directly from
                ''' section bytes and GetPackets can read them without going through the properties.
                ''' </summary>
                Friend lServiceID As UInt16
                ''' <summary>
                ''' AddTablePart casts the 3-bit running status straight into this enum, so the five
                ''' named values cover 0 to 4, and 5 to 7 become unnamed enum values.
                ''' </summary>
                Public Enum RunningState
                    Undefined
                    NotRunning
                    StartsInAFewSeconds
                    Pausing
                    Running
                End Enum

                'in Programming guides, you find that this value is false. Thus, EPG data and Schedule is available!
                Friend lEIT_ScheduleFlag As Boolean = False
                ''' <summary>
                ''' These defaults apply only to services built in code; AddTablePart overwrites all
                ''' four flags from the section.
                ''' </summary>
                Friend lEIT_PresentFollowingFlag As Boolean = True
                Friend lRunningStatus As RunningState = RunningState.Running
                Friend lFreeCAmode As Boolean = False

                ''' <summary>
                ''' Holds the descriptors written after the service's 5 fixed bytes; their encoded
                ''' size drives DescriptorsLoopLength.
                ''' </summary>
                Friend WithEvents lDescriptors As New Collections.DescriptorCollection


                Public Sub New()
                End Sub

                Property ServiceId() As UInt16
                    Get
                        Return Me.lServiceID
                    End Get
                    Set(ByVal Value As UInt16)
                        Me.lServiceID = Value
                    End Set
                End Property

                Property EIT_ScheduleFlag() As Boolean
                    Get
                        Return Me.lEIT_ScheduleFlag
                    End Get
                    Set(ByVal value As Boolean)
                        Me.lEIT_ScheduleFlag = value
                    End Set
                End Property

                Property EIT_PresentFollowingFlag() As Boolean
                    Get
                        Return Me.lEIT_PresentFollowingFlag
                    End Get
                    Set(ByVal value As Boolean)
                        Me.lEIT_PresentFollowingFlag = value
                    End Set
                End Property


                Property RunningStatus() As RunningState
                    Get
                        Return Me.lRunningStatus
                    End Get
                    Set(ByVal value As RunningState)
                        Me.lRunningStatus = value
                    End Set
                End Property

                Property FreeCAmode() As Boolean
                    Get
                        Return Me.lFreeCAmode
                    End Get
                    Set(ByVal value As Boolean)
                        Me.lFreeCAmode = value
                    End Set
                End Property

                ''' <summary>
                ''' Recomputed on every read. Each descriptor adds its 2-byte tag and length header
                ''' plus its body, so bodies of 5 and 12 bytes give 2+5+2+12 = 21. GetPackets writes
                ''' this value as the 12-bit loop length, so it must match the byte count that
                ''' desc.GetBytes returns.
                ''' </summary>
                ReadOnly Property DescriptorsLoopLength() As UInt16
                    Get
                        Dim RetVal As UInt16

                        For Each desc As Descriptors.Descriptor In Me.lDescriptors
                            RetVal += 2 + desc.DescriptorLength
                        Next

                        Return RetVal
                    End Get
                End Property

                ReadOnly Property Descriptors() As Collections.DescriptorCollection
                    Get
                        Return Me.lDescriptors
                    End Get
                End Property

                Private lTag As Object
                Public Property Tag() As Object
                    Get
                        Return Me.lTag
                    End Get
                    Set(ByVal Value As Object)
                        Me.lTag = Value
                    End Set
                End Property


                ''' <summary>
                ''' Typed wrapper over the ICloneable implementation below.
                ''' </summary>
                Public Function Clone() As ServiceDescriptionCls
                    Return Me.IClone
                End Function

                ''' <summary>
                ''' MemberwiseClone copies value fields and references as they are. The descriptor
                ''' collection and a non-Nothing Tag are then replaced by the results of
                ''' lDescriptors.Clone and Cloning.Clone, instead of staying pointed at the
                ''' original's objects.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim Copy As ServiceDescriptionCls = Me.MemberwiseClone
                    Copy.lDescriptors = Me.lDescriptors.Clone

                    If Me.lTag IsNot Nothing Then
                        Dim CloneTag As Object = Nothing
                        Cloning.Clone(Me.lTag, CloneTag)
                        Copy.lTag = CloneTag
                    End If
                    Return Copy
                End Function
            End Class
#End Region

#End Region


            ''' <summary>
            ''' Takes packets of the SDT PID in arrival order. A table-start packet must be current
            ''' and carry SDT_ACTUAL, or it is ignored. Such a packet clears the services and reads
            ''' the transport stream id and version. Every later packet must continue the 4-bit
            ''' continuity counter. Section bytes are collected into BytesTable, and once a full
            ''' section with a matching CRC is in, its services are appended. Malformed lengths make
            ''' it return quietly, and any services decoded up to that point stay in place.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim PacketBytes As Byte() = packet.GetBytes
                ' The low 4 bits of header byte 3 are the continuity counter, from 0 to 15.
                Dim ActualContinuityCounter As Byte = PacketBytes(3) And &HF

                If Packet.IsFirstPacketOfTable(packet) Then
                    ' Byte 5 is the table id, the first byte after the 4-byte header and the
                    ' pointer field. The exit happens before LastProcessedContinuityCounter is
                    ' updated.
                    If Not Packet.IsCurrentlyApplicable(packet) OrElse packet(5) <> TableId.SDT_ACTUAL Then
                        Exit Sub
                    End If

                    ' A new table start discards the previous table's services, so a repeated
                    ' table does not append duplicates.
                    If Me._Services.Count > 0 Then Me._Services.Clear()

                    Me._TransportStreamId = MyMath.FormatUInt16(PacketBytes(8), PacketBytes(9))
                    ' The version sits in bits 1 to 5 of byte 10, giving 0 to 31. For example,
                    ' 0xC3 And 0x3E = 0x02, and shifting right by one gives version 1.
                    Me._VersionNumber = (PacketBytes(10) And &H3E) >> 1
                ElseIf CheckContinuityCounter AndAlso _
                Not (ActualContinuityCounter = LastProcessedContinuityCounter + 1 Or (ActualContinuityCounter = 0 And LastProcessedContinuityCounter = 15)) Then
                    ' The expected counter is the last one plus 1, wrapping from 15 to 0, so after
                    ' 15 only 0 is accepted. A gap or a repeat drops the packet but keeps the
                    ' partial section.
                    Exit Sub
                End If
                ' For a table-start packet this is stored whatever its counter, which
                ' resynchronizes the check at each table start.
                Me.LastProcessedContinuityCounter = ActualContinuityCounter

                If Packet.IsFirstPacketOfSection(packet) Then
                    'reset values set in the past
                    InsertedBytes = 0
                    BeginWriteFrom = 0

                    ' Section number and last section number are offsets 6 and 7 of the section,
                    ' which starts at packet byte 5.
                    SectionNumber = packet(11)
                    LastSectionNumber = packet(12)
                    ' The 12-bit section length counts the bytes after the length field, so the
                    ' whole section is this value plus 3 (the table id and the two length bytes).
                    Me._SectionLength = MyMath.FormatUInt16(PacketBytes(6), PacketBytes(7)) And &HFFF

                    ' BytesTable is sized to hold exactly one whole section.
                    Array.Resize(BytesTable, Me._SectionLength + 3)
                    ' The first packet carries at most 183 section bytes: 188 minus the 4 header
                    ' bytes and the pointer byte. A section length of 180 gives 188, which is not
                    ' over the limit, so all 183 bytes fit. A length of 181 gives 189, so 183
                    ' bytes are copied and 1 byte is awaited.
                    If Me._SectionLength + 8 > 188 Then
                        Array.Copy(PacketBytes, 5, BytesTable, BeginWriteFrom, 183)
                        InsertedBytes = 183
                        BeginWriteFrom = 183 'next destination
                    Else
                        Array.Copy(PacketBytes, 5, BytesTable, BeginWriteFrom, Me._SectionLength + 3)
                        InsertedBytes = Me._SectionLength + 3
                        BeginWriteFrom = Me._SectionLength + 3

                    End If
                ElseIf BytesTable IsNot Nothing Then
                    'we do not need to checki if we already have 188 bytes in table
                    'as this would already have been checked in the first part

                    If (Me._SectionLength + 3 - InsertedBytes >= 184) Then
                        ' Continuation packets have no pointer field, so their payload starts at
                        ' byte 4 and carries up to 184 bytes.
                        Array.Copy(PacketBytes, 4, BytesTable, BeginWriteFrom, 184)
                        InsertedBytes += 184
                        BeginWriteFrom += 184
                    Else
                        ' This is the last fragment, so only the missing bytes are copied. For a
                        ' 400-byte section after 183+184 = 367 bytes, it copies 33, and the
                        ' stuffing bytes after them are ignored.
                        Array.Copy(PacketBytes, 4, BytesTable, BeginWriteFrom, (Me._SectionLength + 3) - InsertedBytes)
                        InsertedBytes += (Me._SectionLength + 3) - InsertedBytes
                        BeginWriteFrom = Me._SectionLength + 3
                    End If
                Else
                    Exit Sub
                End If

                'capture complete
                If InsertedBytes = Me._SectionLength + 3 Then
                    ' A section needs the 11 bytes before the service loop plus the 4-byte CRC, so
                    ' anything shorter is dropped.
                    If Me._SectionLength + 3 < 15 Then Exit Sub

                    Dim crc(3) As Byte
                    ' The CRC is the last 4 section bytes. It is reversed before the comparison,
                    ' matching the byte order that GetCRC32 returns; GetPackets and TOT reverse
                    ' the calculated CRC before writing it.
                    Array.ConstrainedCopy(BytesTable, Me._SectionLength + 3 - 4, crc, 0, 4)
                    Array.Reverse(crc)

                    Dim SectionWithoutCRC(Me._SectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(BytesTable, 0, SectionWithoutCRC, 0, Me._SectionLength + 3 - 4)

                    ' The CRC covers everything before the CRC field. One mismatching byte drops
                    ' the whole section without adding any services.
                    Dim CalculatedCrc As Byte() = Collections.PacketCollection.GetCRC32(SectionWithoutCRC)
                    For i As Int32 = 0 To 3
                        If CalculatedCrc(i) <> crc(i) Then Exit Sub
                    Next

                    ' Only the section numbered as the last one sets completion; lower-numbered
                    ' sections still add their services.
                    If Me.SectionNumber = Me.LastSectionNumber Then
                        Me._IsCompleted = True
                    End If

                    ' From here on, offsets are section offsets (BytesTable(0) is the table id):
                    ' original network id at 8 and 9, services from 11.
                    Me._OriginalNetworkId = MyMath.FormatUInt16(BytesTable(8), BytesTable(9))
                    ' The service loop ends where the CRC begins.
                    Dim ServicesEnd As Int32 = Me._SectionLength + 3 - 4
                    Dim index As UInt16 = 11
                    ' Each service needs at least its 5 fixed bytes. In a 20-byte section with one
                    ' descriptor-less service, ServicesEnd is 16, and index 11 runs because 16 <=
                    ' 16. The next test, 21 > 16, stops the loop.
                    Do While index + 5 <= ServicesEnd
                        Dim NewService As New ServiceDescriptionCls
                        NewService.lServiceID = MyMath.FormatUInt16(BytesTable(index), BytesTable(index + 1))
                        index += 2

                        ' A nonzero masked byte converts to True when assigned to a Boolean.
                        NewService.lEIT_ScheduleFlag = BytesTable(index) And &H2
                        NewService.lEIT_PresentFollowingFlag = BytesTable(index) And &H1
                        index += 1

                        ' Byte 3 of the entry packs the running status (top 3 bits), free CA mode
                        ' (bit 4) and the top 4 bits of the 12-bit loop length, which is why the
                        ' 16-bit read below is masked with &HFFF.
                        NewService.lRunningStatus = (BytesTable(index) And &HE0) >> 5
                        NewService.lFreeCAmode = (BytesTable(index) And &H10) >> 4
                        Dim DescriptorsLoopLength As UInt16 = MyMath.FormatUInt16(BytesTable(index), BytesTable(index + 1)) And &HFFF

                        index += 2
                        If DescriptorsLoopLength > 0 Then
                            ' A loop that would run into the CRC aborts the whole call, and
                            ' services added before this one stay.
                            If index + DescriptorsLoopLength > ServicesEnd Then Exit Sub
                            Dim DescriptorBytes As Byte() = Array.CreateInstance(GetType(Byte), 0)
                            Dim indexMax As UInt16 = index + _
                            DescriptorsLoopLength

                            Do
                                ' Each descriptor is a tag, a length and a body, and a header or
                                ' body that crosses indexMax aborts the call. Every step advances
                                ' by at least 2 without passing indexMax, so the loop ends exactly
                                ' on indexMax.
                                If index + 2 > indexMax OrElse index + 2 + BytesTable(index + 1) > indexMax Then Exit Sub
                                Array.Resize(DescriptorBytes, BytesTable(index + 1))
                                Array.Copy(BytesTable, index + 2, DescriptorBytes, 0, BytesTable(index + 1))

                                ' The factory receives only the tag and the body, not the length
                                ' byte; when it returns Nothing, the descriptor is skipped.
                                Dim NewDesc = Descriptors.Descriptor.ReturnNewDescriptor(BytesTable(index), DescriptorBytes)
                                If NewDesc IsNot Nothing Then
                                    NewService.lDescriptors.Add(NewDesc)
                                End If

                                index += BytesTable(index + 1) + 2
                            Loop Until index = indexMax
                        End If

                        ' AddNoEvent keeps decoding from raising ServiceAdded, whose handler would
                        ' otherwise mark the table completed on any section.
                        Me._Services.AddNoEvent(NewService)
                    Loop
                End If

            End Sub

            ''' <summary>
            ''' Serializes _Services into sections of the SDT PID, starting a new section when one
            ''' would exceed a section length of 1021. Each section then gets its section number and
            ''' last section number, and is packetized. An empty collection returns an empty packet
            ''' collection.
            ''' </summary>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As Collections.PacketCollection
                If Me._Services.Count = 0 Then Return New Collections.PacketCollection
                If IncrementVersion Then
                    'this is good: don't mind about the sendtimeout of the stream
                    'as this doesn't matter, signal change works - not tested with 
                    'the worst signal

                    If Me._VersionNumber = &H1F Then
                        Me._VersionNumber = &H0
                    Else
                        Me._VersionNumber += 1
                    End If
                End If

                Dim TableParts As New List(Of Byte())

                ' Index tracks the section length value: the 8 header bytes after the length field
                ' plus the 4 CRC bytes give 12 before any service.
                Dim Index As UInt16 = 12
                ' Holds the 11 fixed section bytes. Services are appended to it, so it grows into
                ' the section without the CRC. Bytes 6 and 7 are filled in after all parts exist.
                Dim Header As Byte() = Array.CreateInstance(GetType(Byte), 11)
                Header(0) = TableId.SDT_ACTUAL
                Header(3) = MyMath.GetBytesFromUInt16(Me._TransportStreamId, True)
                Header(4) = MyMath.GetBytesFromUInt16(Me._TransportStreamId, False)
                ' Reserved bits on top, the version in bits 1 to 5, and the current-next bit set;
                ' version 3 gives 0xC7.
                Header(5) = (Me._VersionNumber << 1) Or &H1 Or &HC0
                Header(8) = MyMath.GetBytesFromUInt16(Me._OriginalNetworkId, True)
                Header(9) = MyMath.GetBytesFromUInt16(Me._OriginalNetworkId, False)
                Header(10) = &HFF

                'save all services in Bytes-Array
                For Each Service As ServiceDescriptionCls In Me._Services
                    ' Each service starts with 5 fixed bytes, and its descriptors are appended
                    ' after them.
                    Dim ServiceBytes As Byte() = New Byte(4) {}
                    ServiceBytes(0) = MyMath.GetBytesFromUInt16(Service.lServiceID, True)
                    ServiceBytes(1) = MyMath.GetBytesFromUInt16(Service.lServiceID, False)
                    ServiceBytes(2) = &HFC
                    If Service.lEIT_ScheduleFlag Then ServiceBytes(2) = ServiceBytes(2) Or &H2

                    If Service.lEIT_PresentFollowingFlag Then ServiceBytes(2) = ServiceBytes(2) Or &H1
                    ' Running (4) shifted left by 5 gives 0x80. CInt(True) is -1 with all bits
                    ' set, so And &H10 yields the free CA bit. The high byte of the loop length
                    ' supplies the low 4 bits: a length of 300 (0x012C) puts 0x01 here and 0x2C in
                    ' the next byte.
                    ServiceBytes(3) = ((Service.lRunningStatus << 5) Or (CInt(Service.lFreeCAmode) And &H10) Or MyMath.GetBytesFromUInt16(Service.DescriptorsLoopLength, True))
                    ServiceBytes(4) = MyMath.GetBytesFromUInt16(Service.DescriptorsLoopLength, False)

                    For Each desc As Descriptors.Descriptor In Service.Descriptors
                        ' The array grows by the descriptor's header plus body, and GetBytes is
                        ' then copied into the tail. This relies on GetBytes returning 2 +
                        ' DescriptorLength bytes.
                        Array.Resize(ServiceBytes, ServiceBytes.Length + 2 + desc.DescriptorLength)
                        Dim DescBytes() As Byte = desc.GetBytes
                        Array.Copy(DescBytes, 0, ServiceBytes, ServiceBytes.Length - DescBytes.Length, DescBytes.Length)

                    Next

                    ' When this service would push the section length past 1021, the current
                    ' section is closed before the service is appended.
                    If Index + ServiceBytes.Length > 1021 Then
                        ' The top nibble 0xF sets the flag and reserved bits above the 12-bit
                        ' length.
                        Header(1) = (MyMath.GetBytesFromUInt16(Index, True) Or &HF0)
                        Header(2) = MyMath.GetBytesFromUInt16(Index, False)
                        TableParts.Add(Header)

                        ' Array.Resize allocates a new 11-byte array with the same leading bytes,
                        ' so the part already in TableParts is not touched by later writes.
                        Array.Resize(Header, 11)
                        Index = 12
                    End If

                    Array.Resize(Header, Header.Length + ServiceBytes.Length)
                    Array.Copy(ServiceBytes, 0, Header, Header.Length - ServiceBytes.Length, ServiceBytes.Length)

                    Index += ServiceBytes.Length
                Next

                ' Closes the last section, which holds the remaining services.
                Header(1) = (MyMath.GetBytesFromUInt16(Index, True) Or &HF0)
                Header(2) = MyMath.GetBytesFromUInt16(Index, False)
                TableParts.Add(Header)

                Dim RetVal As New Collections.PacketCollection
                For i As Byte = 0 To TableParts.Count - 1
                    ' Section number and last section number are patched in now that the number of
                    ' parts is known.
                    TableParts.Item(i)(6) = i
                    TableParts.Item(i)(7) = TableParts.Count - 1
                    ' RetVal.Count, the number of packets built so far, is passed to BuildSection
                    ' along with the SDT PID.
                    RetVal.AddRange(Collections.PacketCollection.BuildSection(TableParts.Item(i), TablePID.SDT, RetVal.Count))
                Next

                Return RetVal
            End Function

            Public Function Clone() As SDT
                Return Me.IClone
            End Function

            ''' <summary>
            ''' MemberwiseClone shares every field except _Services, which gets a collection of
            ''' cloned services. Assigning it through the WithEvents field attaches the clone's
            ''' ServiceAdded and ServiceRemoved handlers to the new collection.
            ''' </summary>
            Private Function IClone() As Object Implements ICloneable.Clone
                Dim RetVal As SDT = Me.MemberwiseClone
                With RetVal
                    ._Services = Me._Services.Clone
                End With

                Return RetVal
            End Function

            ''' <summary>
            ''' Adding through the public Add or Insert marks the table completed, so a table built
            ''' in code counts as completed. AddTablePart avoids this by using AddNoEvent.
            ''' </summary>
            Private Sub ServiceAdded() Handles _Services.ServiceAdded
                Me._IsCompleted = True
            End Sub

            Private Sub ServiceRemoved() Handles _Services.ServiceRemoved
                ' Only emptying the collection clears completion.
                If Me._Services.Count = 0 Then Me._IsCompleted = False
            End Sub

            <Serializable>
            Public Class ServiceDescriptionCollection
                Inherits CollectionBase
                Implements ICloneable

                Default Public Shadows ReadOnly Property Item(ByVal index As Int32) As ServiceDescriptionCls
                    Get
                        Return List(index)
                    End Get
                End Property


                Public Event ServiceAdded()
                Public Event ServiceRemoved()

                Friend Sub AddNoEvent(ByVal newServiceDescription As ServiceDescriptionCls)
                    List.Add(newServiceDescription)
                End Sub
                Public Overloads Sub Add(ByVal newServiceDescription As ServiceDescriptionCls)
                    MyBase.List.Add(newServiceDescription)
                    RaiseEvent ServiceAdded()
                End Sub

                Public Overloads Sub Insert(ByVal index As Int32, ByVal newServiceDescription As ServiceDescriptionCls)
                    MyBase.List.Insert(index, newServiceDescription)
                    RaiseEvent ServiceAdded()
                End Sub

                Public Overloads ReadOnly Property Count() As Int32
                    Get
                        Return MyBase.List.Count
                    End Get
                End Property

                ''' <summary>
                ''' ServiceRemoved is raised even if the service was not in the list; the SDT
                ''' handler reacts only once the count reaches 0.
                ''' </summary>
                Public Overloads Sub Remove(ByVal service As ServiceDescriptionCls)
                    MyBase.List.Remove(service)
                    RaiseEvent ServiceRemoved()

                End Sub

                ''' <summary>
                ''' Scans the whole list and keeps the last match, returning Nothing when nothing
                ''' matches. GetIndexByProgramNumber instead returns the first matching index.
                ''' </summary>
                Public Function GetByProgramNumber(ByVal ProgramNumber As UInt16) As ServiceDescriptionCls
                    For index As Int32 = 0 To Me.List.Count - 1
                        If List(index).ServiceID = ProgramNumber Then GetByProgramNumber = List(index)
                    Next
                End Function

                Public Function GetIndexByProgramNumber(ByVal ProgramNumber As UInt16) As Int32
                    For index As Int32 = 0 To Me.List.Count - 1
                        If List(index).ServiceID = ProgramNumber Then Return index
                    Next

                    ' -1 means no service has this id.
                    Return -1
                End Function

                Public Function Clone() As ServiceDescriptionCollection
                    Return Me.IClone
                End Function

                ''' <summary>
                ''' Cloned services go straight into InnerList, so no events fire, and the new
                ''' collection starts with no event subscribers.
                ''' </summary>
                Private Function IClone() As Object Implements System.ICloneable.Clone
                    Dim Copy As New ServiceDescriptionCollection

                    For Each service As ServiceDescriptionCls In Me.InnerList
                        Copy.InnerList.Add(service.Clone)
                    Next
                    Return Copy
                End Function
            End Class
        End Class

        ''' <summary>
        ''' Holds a Time Offset Table: a UTC time and at most one local time offset descriptor, read
        ''' from and written to a single packet.
        ''' </summary>
        Public Class TOT
            Private _UTCtime As DateTime

            Private _LocalOffsetTimeDescriptor As Descriptors.LocalTimeOffsetDescriptor

            Public Property UTCtime() As DateTime
                Get
                    Return Me._UTCtime
                End Get
                Set(ByVal value As DateTime)
                    Me._UTCtime = value
                End Set
            End Property

            Property LocalOffsetTimeDescriptor() As Descriptors.LocalTimeOffsetDescriptor
                Get
                    Return Me._LocalOffsetTimeDescriptor
                End Get
                Set(ByVal value As Descriptors.LocalTimeOffsetDescriptor)
                    Me._LocalOffsetTimeDescriptor = value
                End Set
            End Property

            Public Property Tag() As Object
                Get
                    Return Me._Tag
                End Get
                Set(ByVal value As Object)
                    Me._Tag = value
                End Set
            End Property

            Dim _Tag As Object

            ''' <summary>
            ''' Offsets are packet offsets: after the 4-byte header and the pointer field, the table
            ''' id is at byte 5 and the section length at 6 and 7. Hex of a BCD byte reads as its
            ''' decimal digits, so 0x23 becomes "23" and then 23 hours.
            ''' </summary>
            Public Sub [Set](ByVal packet As Packet)
                Dim bytes As Byte() = packet.GetBytes
                ' Packet bytes 8-9 are the MJD of the UTC time and 10-12 its time in BCD.
                Me._UTCtime = GetDateFromMJD(MyMath.FormatUInt16(bytes(8), bytes(9))).Add(New TimeSpan(CInt(Hex(bytes(10))), CInt(Hex(bytes(11))), CInt(Hex(bytes(12)))))

                ' A 13-byte body is one local time offset entry. After table_id, the section
                ' length, the 5-byte UTC time and the loop length, the descriptor tag is at packet
                ' byte 15, its length at 16 and its body from 17. An empty loop holds none.
                If bytes(14) = 0 Then Me._LocalOffsetTimeDescriptor = Nothing : Exit Sub
                ' Exactly 13 bytes are copied whatever length byte 16 holds, so a loop with
                ' several entries keeps only the first one.
                Dim LocalOffsetTimeDescriptorBytes(12) As Byte
                Array.Copy(bytes, 17, LocalOffsetTimeDescriptorBytes, 0, LocalOffsetTimeDescriptorBytes.Length)
                ' The tag comes from byte 15, and the body goes to the same descriptor factory
                ' that the SDT uses.
                Me._LocalOffsetTimeDescriptor = Descriptors.Descriptor.ReturnNewDescriptor(bytes(15), LocalOffsetTimeDescriptorBytes)
            End Sub

            Public Function GetPacket(ByVal IncrementVersion As Boolean) As Packet
                Dim PacketBytes(4) As Byte
                ' Sync byte, then payload unit start with PID 0x014, then payload only with
                ' continuity counter 0, then a zero pointer field.
                PacketBytes(0) = &H47
                PacketBytes(1) = &H40
                PacketBytes(2) = &H14
                PacketBytes(3) = &H10
                PacketBytes(4) = 0

                ' Prefilled with 0xFF so that every byte after the CRC is stuffing.
                Dim FullSection(187) As Byte
                For i As Byte = 0 To 187
                    FullSection(i) = &HFF
                Next

                Dim TOTBytes(9) As Byte
                TOTBytes(0) = TableId.TOT
                ' 0x70 clears the syntax indicator, sets the reserved bits and leaves the length's
                ' high nibble at 0. 0x1A (26) is the length when a descriptor is present: 5 time
                ' bytes + 2 loop bytes + 15 descriptor bytes + 4 CRC bytes.
                TOTBytes(1) = &H70
                TOTBytes(2) = &H1A
                ' The UTC time: its MJD (GetMJD takes the year since 1900), then HH MM SS in BCD.
                Dim MJD As UInt16 = GetMJD(Me._UTCtime.Year - 1900, Me._UTCtime.Month, Me._UTCtime.Day)
                TOTBytes(3) = MyMath.GetBytesFromUInt16(MJD, True)
                TOTBytes(4) = MyMath.GetBytesFromUInt16(MJD, False)
                Array.Copy(MyMath.ToBCDbytes(Me._UTCtime, 6), 0, TOTBytes, 5, 3)
                ' The high nibble is reserved; the loop length fits in the low byte, TOTBytes(9).
                TOTBytes(8) = &HF0

                If Me._LocalOffsetTimeDescriptor Is Nothing Then
                    TOTBytes(9) = 0
                    ' 11 = 5 bytes UTC time + 2 loop length + 4 CRC.
                    TOTBytes(2) = &HB
                Else
                    ' A loop length of 15 is one descriptor: its 2 header bytes plus the 13-byte
                    ' body that Set reads.
                    TOTBytes(9) = &HF
                    Array.Resize(TOTBytes, TOTBytes.Length + 15)
                    Array.Copy(Me._LocalOffsetTimeDescriptor.GetBytes, 0, TOTBytes, 10, 15)
                End If

                ' The CRC covers the table id through the descriptor loop and is reversed into
                ' wire order, as in AddTablePart.
                Dim CRC32 As Byte() = Collections.PacketCollection.GetCRC32(TOTBytes)
                Array.Copy(PacketBytes, 0, FullSection, 0, 5)
                Array.Copy(TOTBytes, 0, FullSection, 5, TOTBytes.Length)
                Array.Reverse(CRC32)
                ' The CRC ends at 5 + TOTBytes.Length + 4: 34 with a descriptor (25 section bytes)
                ' or 19 without one. The rest of the 188 bytes stays 0xFF.
                Array.Copy(CRC32, 0, FullSection, 5 + TOTBytes.Length, 4)

                Return New Packet(FullSection)
            End Function
        End Class

    End Class
End Class
