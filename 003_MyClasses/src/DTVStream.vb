<Serializable()> Partial Public Class DTVStream

    '''<summary>Δέχεται τα στοιχεία μιας ημερομηνίας (έτος, μήνας, μέρα) και επιστρέφει την αντίστοιχη μετατροπή ημέρας σε modified julian date.</summary>
    Public Shared Function GetMJD(ByVal Year As Integer, ByVal Month As Integer, ByVal Day As Integer) As UInt16
        ' L is 1 only for January and February, which the formula treats as months 13 and 14 of
        ' the previous year. This keeps the leap day at the end of the counted year.
        Dim L As Integer = 0 'Leap
        ' VB's Or evaluates both comparisons here. This makes no difference because both are plain
        ' integer tests.
        If Month = 1 Or Month = 2 Then L = 1
        ' Int truncates each product before the sum, and the day counts are added to the constant
        ' 14956. Year is counted from 1900, as GetDateFromMJD adds 1900 back. Example: Year 93,
        ' Month 10, Day 13 gives L=0, Int(93*365.25)=33968 and Int(11*30.6001)=336, so
        ' 14956+13+33968+336 = 49273. With Month 1, L=1, so (Year-1)*365.25 and 14*30.6001 are
        ' used instead. CUShort throws OverflowException once the sum passes 65535.
        Return CUShort(14956 + Day + Int((Year - L) * 365.25) + Int((Month + 1 + L * 12) * 30.6001))
    End Function
    '''<summary>The reverse of GetMJD: the date of a modified julian date.</summary>
    Public Shared Function GetDateFromMJD(ByVal MJD As UInt16) As Date
        ' Y is the year offset from 1900. For 49273, (49273-15078.2)/365.25 = 93.62, so Y=93.
        Dim Y As Integer = Int((MJD - 15078.2) / 365.25)
        ' M is the month in the shifted numbering where January and February are 14 and 15. For
        ' 49273, (49273-14956.1-33968)/30.6001 = 11.40, so M=11.
        Dim M As Integer = Int((MJD - 14956.1 - Int(Y * 365.25)) / 30.6001)
        ' K moves months 14 and 15 into the next year as months 1 and 2.
        Dim K As Integer = If(M = 14 Or M = 15, 1, 0)
        ' The day is what is left after removing the year and month day counts. For 49273 this is
        ' 49273-14956-33968-336 = 13, giving year 1993, month 11-1 = 10, day 13. Values that form
        ' no valid date make the Date constructor throw ArgumentOutOfRangeException.
        Return New Date(1900 + Y + K, M - 1 - K * 12, MJD - 14956 - Int(Y * 365.25) - Int(M * 30.6001))
    End Function
    '''<summary>Συγκεντρώνει τις πληροφορίες χαρακτήρων ενός συγκεκριμένου πίνακα του ATSC</summary>
    Partial Public Class ATSCTables
        '''<summary>Συλλογές επιμέρους "δομών" πινάκων του ATSC, όπως για παράδειγμα το EPG</summary>
        Public Class Collections
            '''<summary>Αντιπροσωπεύει μια δημιουργημένη από το χρήστη συλλογή πινάκων EIT για επιτόπια αναζήτηση. RO.</summary>
            Public Class EITCollection
                Inherits CollectionBase
                ''' <summary>
                ''' A plain positional lookup. An index out of range throws from the underlying
                ''' ArrayList.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal index As Integer) As EIT
                    Get
                        Return CType(Me.InnerList(index), EIT)
                    End Get
                End Property
                ''' <summary>
                ''' A linear scan that returns the first EIT whose PID and SourceId both match, or
                ''' Nothing when none does. Add does not reject duplicates, so a later duplicate is
                ''' never returned here.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal PID As UInt16, ByVal SourceId As UInt16) As EIT
                    Get
                        For Each CurrentEIT As EIT In Me.InnerList
                            If CurrentEIT.PID = PID AndAlso CurrentEIT.SourceId = SourceId Then
                                Return CurrentEIT
                            End If
                        Next
                        Return Nothing
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return Me.InnerList.Count
                    End Get
                End Property
                ''' <summary>
                ''' The item is stored as given, with no type or duplicate check beyond the
                ''' parameter type.
                ''' </summary>
                Public Sub Add(ByVal Item As EIT)
                    Me.InnerList.Add(Item)
                End Sub
                Public Sub Remove(ByVal Item As EIT)
                    Me.InnerList.Remove(Item)
                End Sub
                Public Sub RemoveAt(ByVal index As Integer)
                    Me.InnerList.RemoveAt(index)
                End Sub
            End Class
        End Class
        ''' <summary>
        ''' Assembles a CVCT section from transport packets through AddTablePart, parses its
        ''' channels and descriptors once the CRC checks, and rebuilds the section bytes in
        ''' GetStream for GetPackets. The Channels collection's ChannelAdded event is wired to mark
        ''' the table completed.
        ''' </summary>
        Public Class CVCT
            Implements ICloneable
            '''<summary>Αντιπροσωπεύει την όλη πληροφορία του πίνακα CVCT</summary>
            Public Class CVCTChannel
                Inherits TVCT.TVCTChannel
                ''' <summary>
                ''' The values match the one-bit path_select field, which is read and written at bit
                ''' 3 of byte 26 of each channel record.
                ''' </summary>
                Public Enum CVCTPath As Byte
                    Path1 = 0
                    Path2 = 1
                End Enum
                Private _PathSelect As CVCTPath
                Private _OutOfBand As Boolean
                '''<summary>Καθορίζει τη διαδρομή που πρέπει να ακολουθηθεί για την πρόσβαση στo κανάλι (ύπαρξη/όχι ενός αναμεταδότη)</summary>
                Public Property PathSelect() As CVCTPath
                    Get
                        Return _PathSelect
                    End Get
                    Set(ByVal Value As CVCTPath)
                        _PathSelect = Value
                    End Set
                End Property
                '''<summary>Καθορίζει αν το περιεχόμενο του καναλιού είναι σε OOB (εικονικό κανάλι για SI). Δεν διευκρινίζεται πως διαχειρίζονται τα περιεχόμενα καναλιών out of band</summary>
                Public Property OutOfBand() As Boolean
                    Get
                        Return _OutOfBand
                    End Get
                    Set(ByVal Value As Boolean)
                        _OutOfBand = Value
                    End Set
                End Property
                ''' <summary>
                ''' Relies on the base Clone returning an object whose runtime type is CVCTChannel.
                ''' Otherwise DirectCast throws InvalidCastException. Only the two fields this class
                ''' adds are copied here.
                ''' </summary>
                Public Shadows Function Clone() As CVCTChannel
                    Dim Result As CVCTChannel = DirectCast(MyBase.Clone, CVCTChannel)
                    Result._PathSelect = _PathSelect
                    Result._OutOfBand = _OutOfBand
                    Return Result
                End Function
            End Class
            '''<summary>Αντιπροσωπεύει μια συγκέντρωση ή/και συλλογή πληροφοριών καναλιών του πίνακα CVCT</summary>
            Public Class CVCTChannelCollection
                Inherits CollectionBase
                Implements ICloneable
                ''' <summary>
                ''' Raised only by Add. Remove, RemoveAt and Clone do not raise it.
                ''' </summary>
                Friend Event ChannelAdded()
                Default Public ReadOnly Property Item(ByVal index As Integer) As CVCTChannel
                    Get
                        Return CType(MyBase.InnerList(index), CVCTChannel)
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.InnerList.Count
                    End Get
                End Property
                ''' <summary>
                ''' Each Add raises ChannelAdded. The owning CVCT handles this event by setting
                ''' IsCompleted, so adding a channel by hand also marks the table completed.
                ''' </summary>
                Public Sub Add(ByVal Channel As CVCTChannel)
                    MyBase.InnerList.Add(Channel)
                    RaiseEvent ChannelAdded()
                End Sub
                Public Sub Remove(ByVal Channel As CVCTChannel)
                    MyBase.InnerList.Remove(Channel)
                End Sub
                Public Sub RemoveAt(ByVal index As Integer)
                    MyBase.InnerList.RemoveAt(index)
                End Sub
                '''<summary>Επιστρέφει το αντικείμενο CVCTChannel που διαθέτει το ζητούμενο αριθμό προγράμματος</summary>
                Public Function GetByProgramNumber(ByVal ProgramNumber As UInt16) As CVCTChannel
                    ' Returns the first channel with that program number, or Nothing. Duplicates
                    ' are not rejected on Add.
                    For Each CurrentChannel As CVCTChannel In InnerList
                        If CurrentChannel.ProgramNumber = ProgramNumber Then Return CurrentChannel
                    Next
                    Return Nothing
                End Function
                ''' <summary>
                ''' Shadows the base member so callers get a typed result. The work is done in
                ''' IClone.
                ''' </summary>
                Public Shadows Function Clone() As CVCTChannelCollection
                    Return CType(IClone, CVCTChannelCollection)
                End Function
                '''<summary>Επιστρέφει ένα αντίγραφο του αντικειμένου</summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    ' Channels are cloned one by one and added through InnerList, so the copy
                    ' holds independent channel objects and raises no ChannelAdded while being
                    ' filled.
                    Dim Result As New CVCTChannelCollection
                    For Each CurrentChannel As CVCTChannel In InnerList
                        Result.InnerList.Add(CurrentChannel.Clone)
                    Next
                    Return Result
                End Function
            End Class
            ''' <summary>
            ''' Collects the section from its table_id byte onward across packets. It is complete
            ''' when its length reaches InputSectionLength + 3.
            ''' </summary>
            Private SectionStream() As Byte
            ''' <summary>
            ''' The 12-bit section_length of the section being assembled, which counts the bytes
            ''' after the length field, CRC included.
            ''' </summary>
            Private InputSectionLength As UInt16
            Friend _VersionNumber As Byte
            Private _ProtocolVersion As Byte
            ''' <summary>
            ''' The value -1 means no packet has been accepted yet. It is updated only when a packet
            ''' is taken into SectionStream.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1
            Private _TransportStreamId As UInt16
            ''' <summary>
            ''' WithEvents so that _Channels_ChannelAdded runs on every Add to this collection.
            ''' </summary>
            Private WithEvents _Channels As New CVCTChannelCollection
            Private _AdditionalDescriptors As New DTVStream.Collections.DescriptorCollection
            Private _IsCompleted As Boolean

            Public ReadOnly Property SectionLength() As UInt16
                Get
                    ' GetStream's result ends before the CRC. Adding 1 converts its length to
                    ' section_length, which counts the 4 CRC bytes but not the 3 bytes up to the
                    ' length field. For example, a 60-byte stream gives 61.
                    Return CUShort(GetStream(False).Length + 1)
                End Get
            End Property
            Public Property TransportStreamId() As UInt16
                Get
                    Return _TransportStreamId
                End Get
                Set(ByVal Value As UInt16)
                    _TransportStreamId = Value
                End Set
            End Property
            Public ReadOnly Property VersionNumber() As Byte
                Get
                    Return _VersionNumber
                End Get
            End Property
            Public ReadOnly Property ProtocolVersion() As Byte
                Get
                    Return _ProtocolVersion
                End Get
            End Property
            Public ReadOnly Property Channels() As CVCTChannelCollection
                Get
                    Return _Channels
                End Get
            End Property
            Public ReadOnly Property AdditionalDescriptorsLength() As UInt16
                Get
                    Dim Result As UInt16
                    For Each CurrentDescriptor As DTVStream.Descriptors.Descriptor In _AdditionalDescriptors
                        ' Each descriptor takes its tag and length bytes plus its payload. Result
                        ' is UInt16, so a total above 65535 throws OverflowException.
                        Result += 2 + CurrentDescriptor.DescriptorLength
                    Next
                    Return Result
                End Get
            End Property
            Public ReadOnly Property AdditionalDescriptors() As DTVStream.Collections.DescriptorCollection
                Get
                    Return _AdditionalDescriptors
                End Get
            End Property
            Public ReadOnly Property IsCompleted() As Boolean
                Get
                    Return _IsCompleted
                End Get
            End Property
            ''' <summary>
            ''' Call first with the packet that starts the section, then with its continuation
            ''' packets in order. Continuation packets that arrive before any start packet are
            ''' ignored. Parsing runs only when the last byte arrives and the CRC matches.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As DTVStream.Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim PacketBytes() As Byte = packet.GetBytes
                ' The continuity counter is the low 4 bits of the fourth header byte.
                Dim ContinuityCounter As Byte = CByte(PacketBytes(3) And 15)
                ' A start packet is read with the section beginning at byte 5, after the 4-byte
                ' header and a pointer field. A new start packet restarts assembly, but it does
                ' not clear channels or descriptors left from an earlier parse.
                If DTVStream.Packet.IsFirstPacketOfTable(packet) Then
                    ' Bytes 6-7 carry the syntax bits and the 12-bit section_length, which the
                    ' mask 4095 keeps.
                    InputSectionLength = CUShort(BigEndianBitConverter.ToUInt16(PacketBytes, 6) And 4095)
                    ' The version number sits in bits 5-1 of section byte 5. Masking with 62 and
                    ' halving gives values 0 to 31.
                    _VersionNumber = CByte((PacketBytes(10) And 62) / 2)
                    ' Section byte 8 is the protocol version.
                    _ProtocolVersion = PacketBytes(13)
                    ' A start packet has 183 payload bytes after the header and the pointer field.
                    ' Sections longer than that keep the first 183 bytes and wait for more. For
                    ' example, section_length 300 gives 303 bytes: 183 here, then 120 from the
                    ' next packet.
                    If InputSectionLength + 8 > 188 Then
                        Array.Resize(SectionStream, 183)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, 183)
                    Else
                        Array.Resize(SectionStream, InputSectionLength + 3)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, InputSectionLength + 3)
                    End If
                ElseIf SectionStream IsNot Nothing Then
                    ' A continuation packet is accepted only if its counter is one more than the
                    ' last accepted one, or wraps from 15 to 0. A rejected packet leaves both the
                    ' buffer and the counter unchanged.
                    If CheckContinuityCounter AndAlso Not (ContinuityCounter = LastProcessedContinuityCounter + 1 Or ContinuityCounter = 0 And LastProcessedContinuityCounter = 15) Then
                        Exit Sub
                    End If
                    ' Continuation packets are taken as 184 payload bytes starting at byte 4. A
                    ' full 184 is appended while at least that much is still missing.
                    If InputSectionLength + 3 - SectionStream.Length >= 184 Then
                        Array.Resize(SectionStream, SectionStream.Length + 184)
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - 184, 184)
                    Else
                        ' The last packet supplies only the missing bytes, so padding after the
                        ' section is never copied.
                        Dim RemainingBytes As Integer = InputSectionLength + 3 - SectionStream.Length
                        Array.Resize(SectionStream, SectionStream.Length + RemainingBytes)
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - RemainingBytes, RemainingBytes)
                    End If
                Else
                    Exit Sub
                End If
                ' Stored for the next continuity check, both after a start packet and after a
                ' continuation packet.
                LastProcessedContinuityCounter = CSByte(ContinuityCounter)
                ' Nothing further happens until the buffer holds exactly the declared section.
                If SectionStream.Length = InputSectionLength + 3 Then
                    ' Fourteen bytes is the fixed header through num_channels plus the 4 CRC
                    ' bytes. A shorter section is left unparsed.
                    If SectionStream.Length < 14 Then Exit Sub
                    Dim CRCBytes(3) As Byte
                    ' The trailing four bytes are reversed before the byte-by-byte comparison with
                    ' GetCRC32's result over everything before them. Any mismatch leaves
                    ' IsCompleted unchanged and nothing parsed.
                    Array.ConstrainedCopy(SectionStream, InputSectionLength + 3 - 4, CRCBytes, 0, 4)
                    Array.Reverse(CRCBytes)
                    Dim DataBytes(InputSectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(SectionStream, 0, DataBytes, 0, InputSectionLength + 3 - 4)
                    Dim CalculatedCRC() As Byte = DTVStream.Collections.PacketCollection.GetCRC32(DataBytes)
                    For i As Integer = 0 To 3
                        If CalculatedCRC(i) <> CRCBytes(i) Then Exit Sub
                    Next
                    ' The table counts as completed as soon as the CRC matches, even if a bounds
                    ' check below stops parsing part-way.
                    _IsCompleted = True
                    ' Bytes 3-4 of the section hold the transport stream id, and byte 9 holds the
                    ' channel count.
                    _TransportStreamId = BigEndianBitConverter.ToUInt16(SectionStream, 3)
                    Dim NumberOfChannels As Byte = SectionStream(9)
                    Dim Position As Integer = 10
                    ' Parsing stays within the data and never reads into the CRC.
                    Dim DataEnd As Integer = InputSectionLength + 3 - 4
                    If NumberOfChannels > 0 Then
                        Dim AdditionalLength As UInt16
                        ' The loop stops when the collection holds NumberOfChannels entries, so
                        ' channels already present count toward that number. Each record is 32
                        ' fixed bytes followed by its descriptors. If a bounds check exits, the
                        ' channel being read is dropped.
                        Do While _Channels.Count < NumberOfChannels
                            If Position + 32 > DataEnd Then Exit Sub
                            Dim Channel As New CVCTChannel
                            With Channel
                                ' The short name is 14 bytes decoded as UTF-16 big-endian, which
                                ' gives seven characters.
                                .ShortName = System.Text.Encoding.BigEndianUnicode.GetString(SectionStream, Position, 14)
                                ' Bytes 14-16 hold 4 reserved bits, then a 10-bit major and a
                                ' 10-bit minor number. The major number's top 2 bits come from
                                ' bits 3-2 of byte 14, and its low 8 bits come from bits 1-0 of
                                ' byte 14 followed by bits 7-2 of byte 15. Example: bytes F0 08 01
                                ' give major 2 and minor 1.
                                .MajorChannelNumber = BigEndianBitConverter.ToUInt16(New Byte() {CByte((SectionStream(Position + 14) And 15) >> 2), CByte((SectionStream(Position + 14) And 3) << 6 Or (SectionStream(Position + 15) And 252) >> 2)}, 0)
                                ' The minor number is bits 1-0 of byte 15 followed by all of byte
                                ' 16.
                                .MinorChannelNumber = BigEndianBitConverter.ToUInt16(New Byte() {CByte(SectionStream(Position + 15) And 3), SectionStream(Position + 16)}, 0)
                                .ModulationMode = CType(SectionStream(Position + 17), TVCT.TVCTChannel.VCTChannelModulationMode)
                                .CarrierFrequency = BigEndianBitConverter.ToUInt32(SectionStream, Position + 18)
                                .ChannelTSID = BigEndianBitConverter.ToUInt16(SectionStream, Position + 22)
                                .ProgramNumber = BigEndianBitConverter.ToUInt16(SectionStream, Position + 24)
                                ' Byte 26 packs the ETM location in bits 7-6, then single-bit
                                ' flags for access control, hidden, path select, out of band and
                                ' hide guide in bits 5 to 1.
                                .ETMLocation = CType((SectionStream(Position + 26) And 192) >> 6, TVCT.TVCTChannel.VCTChannelETMLocation)
                                .AccessControlled = (SectionStream(Position + 26) And 32) <> 0
                                .Hidden = (SectionStream(Position + 26) And 16) <> 0
                                .PathSelect = CType((SectionStream(Position + 26) And 8) >> 3, CVCTChannel.CVCTPath)
                                .OutOfBand = (SectionStream(Position + 26) And 4) <> 0
                                .HideGuide = (SectionStream(Position + 26) And 2) <> 0
                                ' Only the low 6 bits are the service type. The top 2 bits are
                                ' reserved.
                                .ServiceType = CByte(SectionStream(Position + 27) And 63)
                                .SourceId = BigEndianBitConverter.ToUInt16(SectionStream, Position + 28)
                            End With
                            ' The descriptor block length is the low 10 bits of bytes 30-31.
                            Dim ChannelDescriptorsLength As UInt16 = CUShort(BigEndianBitConverter.ToUInt16(SectionStream, Position + 30) And 1023)
                            Position += 32
                            ' A block that would reach the CRC stops parsing for the whole
                            ' section.
                            If Position + ChannelDescriptorsLength > DataEnd Then Exit Sub
                            If ChannelDescriptorsLength > 0 Then
                                Dim DescriptorPosition As Integer = Position
                                Do
                                    ' Each descriptor needs its 2-byte header and its payload
                                    ' inside the channel's block. A descriptor that overruns the
                                    ' block ends the parse.
                                    If DescriptorPosition + 2 > Position + ChannelDescriptorsLength Then Exit Sub
                                    Dim DescriptorTag As Byte = SectionStream(DescriptorPosition)
                                    Dim DescriptorLength As Byte = SectionStream(DescriptorPosition + 1)
                                    If DescriptorPosition + 2 + DescriptorLength > Position + ChannelDescriptorsLength Then Exit Sub
                                    Dim DescriptorData(DescriptorLength - 1) As Byte
                                    Array.Copy(SectionStream, DescriptorPosition + 2, DescriptorData, 0, DescriptorLength)
                                    ' Tags for which ReturnNewDescriptor gives Nothing are
                                    ' skipped, but their bytes are still stepped over.
                                    Dim NewDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(DescriptorTag, DescriptorData)
                                    If NewDescriptor IsNot Nothing Then
                                        Channel.Descriptors.Add(DirectCast(NewDescriptor, DTVStream.Descriptors.Descriptor))
                                    End If
                                    ' The position advances by header plus payload. For example, a
                                    ' descriptor of length 3 moves it 5 bytes.
                                    DescriptorPosition += 2 + DescriptorLength
                                Loop While DescriptorPosition < ChannelDescriptorsLength + Position
                                Position += ChannelDescriptorsLength
                            End If
                            ' Adding raises ChannelAdded, which sets IsCompleted again.
                            _Channels.Add(Channel)
                        Loop
                        ' The additional descriptors are read only when the section declares at
                        ' least one channel. They are appended to any already held.
                        If Position + 2 > DataEnd Then Exit Sub
                        ' The additional_descriptors_length is the low 10 bits of the 2 bytes
                        ' after the last channel.
                        AdditionalLength = CUShort(BigEndianBitConverter.ToUInt16(SectionStream, Position) And 1023)
                        Position += 2
                        If Position + AdditionalLength > DataEnd Then Exit Sub
                        If AdditionalLength > 0 Then
                            Dim AdditionalPosition As Integer = Position
                            Do
                                If AdditionalPosition + 2 > Position + AdditionalLength Then Exit Sub
                                Dim AdditionalTag As Byte = SectionStream(AdditionalPosition)
                                Dim AdditionalDescriptorLength As Byte = SectionStream(AdditionalPosition + 1)
                                If AdditionalPosition + 2 + AdditionalDescriptorLength > Position + AdditionalLength Then Exit Sub
                                Dim AdditionalData(AdditionalDescriptorLength - 1) As Byte
                                Array.Copy(SectionStream, AdditionalPosition + 2, AdditionalData, 0, AdditionalDescriptorLength)
                                Dim NewAdditionalDescriptor As Object = DTVStream.Descriptors.Descriptor.ReturnNewDescriptor(AdditionalTag, AdditionalData)
                                If NewAdditionalDescriptor IsNot Nothing Then
                                    _AdditionalDescriptors.Add(DirectCast(NewAdditionalDescriptor, DTVStream.Descriptors.Descriptor))
                                End If
                                AdditionalPosition += 2 + AdditionalDescriptorLength
                            Loop While AdditionalPosition < AdditionalLength + Position
                        End If
                    End If
                End If
            End Sub
            ''' <summary>
            ''' IncrementVersion is passed to GetStream, which advances the version before building.
            ''' GetStream leaves bytes 1-2 empty, and they are filled here.
            ''' </summary>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As DTVStream.Collections.PacketCollection
                Dim Result As New DTVStream.Collections.PacketCollection
                Dim Stream() As Byte = GetStream(IncrementVersion)
                ' Stream.Length + 1 is the section_length, as in SectionLength. It is an Integer,
                ' so its low 16 bits are bytes 2-3 of the big-endian result.
                Dim LengthBytes() As Byte = BigEndianBitConverter.GetBytes(Stream.Length + 1)
                ' OR-ing 240 sets the syntax, private and reserved bits above the 12-bit length.
                ' For example, length 61 is written as F0 3D.
                LengthBytes(2) = CByte(LengthBytes(2) Or 240)
                Array.Copy(LengthBytes, 2, Stream, 1, 2)
                Result.AddRange(DTVStream.Collections.PacketCollection.BuildSection(Stream, TablePID.CVCT))
                Return Result
            End Function
            Public Function Clone() As CVCT
                Return CType(IClone(), CVCT)
            End Function
            Private Function IClone() As Object Implements ICloneable.Clone
                ' MemberwiseClone copies the fields shallowly, so SectionStream is shared by
                ' reference. The channel and descriptor collections are replaced with clones.
                Dim Result As CVCT = CType(MemberwiseClone(), CVCT)
                Result._AdditionalDescriptors = _AdditionalDescriptors.Clone
                Result._Channels = _Channels.Clone
                Return Result
            End Function
            ''' <summary>
            ''' Builds the section from the table id up to the last descriptor, without the CRC, and
            ''' leaves the section_length bytes 1-2 at zero. GetPackets fills them in.
            ''' </summary>
            Private Function GetStream(ByVal IncrementVersion As Boolean) As Byte()
                Dim Position As Integer
                Dim Result() As Byte, AdditionalLengthBytes() As Byte
                If IncrementVersion Then
                    ' The version field has 5 bits, so it wraps from 31 to 0.
                    If _VersionNumber = 31 Then
                        _VersionNumber = 0
                    Else
                        _VersionNumber += 1
                    End If
                End If
                ' The fixed header is 10 bytes. Bytes 6-7 (section numbers) and byte 8 stay zero.
                Result = New Byte(9) {}
                Result(0) = TableId.CVCT
                Result(3) = BigEndianBitConverter.GetBytes(_TransportStreamId)(0)
                Result(4) = BigEndianBitConverter.GetBytes(_TransportStreamId)(1)
                ' 193 sets the two reserved bits and the current_next_indicator around the version
                ' shifted into bits 5-1.
                Result(5) = CByte(_VersionNumber << 1 Or 193)
                ' CByte throws OverflowException when there are more than 255 channels.
                Result(9) = CByte(_Channels.Count)
                Position = Result.Length
                For Each Channel As CVCTChannel In _Channels
                    ' Space is made for the 32-byte record and the descriptor block together. The
                    ' block must total 2 + DescriptorLength per descriptor for the writes below to
                    ' fit.
                    Array.Resize(Result, Result.Length + 32 + Channel.DescriptorsLength)
                    With Channel
                        Dim ShortNameBytes() As Byte = System.Text.Encoding.BigEndianUnicode.GetBytes(.ShortName)
                        Array.Copy(ShortNameBytes, 0, Result, Position, ShortNameBytes.Length)
                        ' This reverses the parse in AddTablePart. Byte 14 takes the 2 high bits
                        ' of the major number plus the top 2 bits of its low byte, with 240 for
                        ' the reserved nibble.
                        Result(Position + 14) = CByte(BigEndianBitConverter.GetBytes(.MajorChannelNumber)(0) << 2 Or BigEndianBitConverter.GetBytes(.MajorChannelNumber)(1) >> 6 Or 240)
                        ' The low byte shifted left by 2 keeps its lower 6 bits. And binds tighter
                        ' than Or, so only the minor number's two high bits go into bits 1-0.
                        Result(Position + 15) = CByte(BigEndianBitConverter.GetBytes(.MajorChannelNumber)(1) << 2 Or BigEndianBitConverter.GetBytes(.MinorChannelNumber)(0) And 3)
                        Result(Position + 16) = BigEndianBitConverter.GetBytes(.MinorChannelNumber)(1)
                        Result(Position + 17) = .ModulationMode
                        Array.Copy(BigEndianBitConverter.GetBytes(.CarrierFrequency), 0, Result, Position + 18, 4)
                        Array.Copy(BigEndianBitConverter.GetBytes(.ChannelTSID), 0, Result, Position + 22, 2)
                        Array.Copy(BigEndianBitConverter.GetBytes(.ProgramNumber), 0, Result, Position + 24, 2)
                        ' The flag bits are laid out as the parse reads them. The final 1 fills
                        ' the reserved bit 0.
                        Result(Position + 26) = CByte(CInt(.ETMLocation) << 6 Or If(.AccessControlled, 1, 0) << 5 Or If(.Hidden, 1, 0) << 4 Or CByte(.PathSelect) << 3 Or If(.OutOfBand, 1, 0) << 2 Or If(.HideGuide, 1, 0) << 1 Or 1)
                        Result(Position + 27) = CByte(192 Or .ServiceType And 63)
                        Array.Copy(BigEndianBitConverter.GetBytes(.SourceId), 0, Result, Position + 28, 2)
                        Dim DescriptorsLengthBytes() As Byte = BigEndianBitConverter.GetBytes(.DescriptorsLength)
                        ' OR-ing 252 sets the six reserved bits above the 10-bit length. For
                        ' example, 18 becomes FC 12.
                        DescriptorsLengthBytes(0) = CByte(DescriptorsLengthBytes(0) Or 252)
                        Array.Copy(DescriptorsLengthBytes, 0, Result, Position + 30, 2)
                    End With
                    Position += 32
                    For Each CurrentDescriptor As DTVStream.Descriptors.Descriptor In Channel.Descriptors
                        Result(Position) = CurrentDescriptor.DescriptorTag
                        Result(Position + 1) = CurrentDescriptor.DescriptorLength
                        Array.Copy(CurrentDescriptor.Data, 0, Result, Position + 2, CurrentDescriptor.DescriptorLength)
                        ' The step is taken from the length byte just written, so each descriptor
                        ' moves 2 + DescriptorLength bytes.
                        Position += Result(Position + 1) + 2
                    Next
                Next
                ' Two bytes for additional_descriptors_length follow the last channel, even when
                ' there are no additional descriptors.
                Array.Resize(Result, Result.Length + 2)
                AdditionalLengthBytes = BigEndianBitConverter.GetBytes(AdditionalDescriptorsLength)
                ' As with the channel block, 252 fills the reserved bits.
                AdditionalLengthBytes(0) = CByte(AdditionalLengthBytes(0) Or 252)
                Array.Copy(AdditionalLengthBytes, 0, Result, Position, 2)
                Position += 2
                For Each AdditionalDescriptor As DTVStream.Descriptors.Descriptor In _AdditionalDescriptors
                    Array.Resize(Result, Result.Length + 2 + AdditionalDescriptor.DescriptorLength)
                    Result(Position) = AdditionalDescriptor.DescriptorTag
                    Result(Position + 1) = AdditionalDescriptor.DescriptorLength
                    Array.Copy(AdditionalDescriptor.Data, 0, Result, Position + 2, AdditionalDescriptor.DescriptorLength)
                    Position += Result(Position + 1) + 2
                Next
                Return Result
            End Function
            ''' <summary>
            ''' Any Add to Channels, whether while parsing or from outside, marks the table
            ''' completed.
            ''' </summary>
            Private Sub _Channels_ChannelAdded() Handles _Channels.ChannelAdded
                _IsCompleted = True
            End Sub
        End Class
        '''<summary>Αντιπροσωπεύει την όλη πληροφορία του πίνακα EIT με το συγκεκριμένο αναγνωριστικό (PID)</summary>
        Public Class EIT

            Private _PID As UInt16
            '''<summary>Επιστρέφει την τιμή PID του πίνακα EIT</summary>
            Public ReadOnly Property PID() As UInt16
                Get
                    Return _PID
                End Get
            End Property
            Private _SourceId As UInt16
            '''<summary>Επιστρέφει την τιμή SourceId του πίνακα EIT</summary>
            Public ReadOnly Property SourceId() As UInt16
                Get
                    Return _SourceId
                End Get
            End Property
            ''' <summary>
            ''' PID and SourceId are fixed at construction. They are the pair that EITCollection's
            ''' two-key indexer matches.
            ''' </summary>
            Public Sub New(ByVal PID As UInt16, ByVal SourceId As UInt16)
                _PID = PID
                _SourceId = SourceId
            End Sub
        End Class
        '''<summary>Αντιπροσωπεύει την όλη πληροφορία του πίνακα ETT</summary>
        Public Class ETT
            ''' <summary>
            ''' Works the same way as CVCT's buffer: the section from the table_id byte onward,
            ''' complete at SectionLength + 3 bytes.
            ''' </summary>
            Private SectionStream() As Byte
            ''' <summary>
            ''' Holds the section_length read from the last start packet. It is not recomputed by
            ''' GetPackets.
            ''' </summary>
            Friend SectionLength As UInt16
            Friend _VersionNumber As Byte
            Private _ProtocolVersion As Byte
            ''' <summary>
            ''' The value -1 means no packet has been accepted yet.
            ''' </summary>
            Private LastProcessedContinuityCounter As SByte = -1
            Private _EITTableIdExtension As UInt16
            ''' <summary>
            ''' Public fields: parsing writes into the existing instance, so a caller holding ETMid
            ''' sees the new values.
            ''' </summary>
            Public Class EttEtmId
                Public SourceId As UInt16 = 0
                Public EventId As UInt16 = 0
            End Class
            ''' <summary>
            ''' Replaced only through the ETMid setter. AddTablePart updates its fields in place.
            ''' </summary>
            Private _ETMid As New EttEtmId
            Private _ExtendedTextMessages As New MultipleStringStructureCollection
            Private _IsCompleted As Boolean

            Public Property EITTableIdExtension() As UInt16
                Get
                    Return _EITTableIdExtension
                End Get
                Set(ByVal Value As UInt16)
                    _EITTableIdExtension = Value
                End Set
            End Property
            Public Property ETMid() As EttEtmId
                Get
                    Return _ETMid
                End Get
                Set(ByVal Value As EttEtmId)
                    _ETMid = Value
                End Set
            End Property
            Public ReadOnly Property ExtendedTextMessages() As MultipleStringStructureCollection
                Get
                    Return _ExtendedTextMessages
                End Get
            End Property
            '''<summary>The PID that carries the ETT (the MGT names it); GetPackets builds on it.</summary>
            Public Property PID As UInt16
            ''' <summary>
            ''' Same assembly rules as CVCT.AddTablePart. Here the start packet also records the
            ''' PID, and there is no minimum-length check before the CRC test.
            ''' </summary>
            Public Sub AddTablePart(ByVal packet As DTVStream.Packet, Optional ByVal CheckContinuityCounter As Boolean = True)
                Dim PacketBytes() As Byte = packet.GetBytes
                Dim ContinuityCounter As Byte = CByte(PacketBytes(3) And 15)
                If DTVStream.Packet.IsFirstPacketOfTable(packet) Then
                    ' Taken from the start packet so that GetPackets can send on the same PID.
                    PID = packet.PID
                    SectionLength = CUShort(BigEndianBitConverter.ToUInt16(PacketBytes, 6) And 4095)
                    _VersionNumber = CByte((PacketBytes(10) And 62) / 2)
                    _ProtocolVersion = PacketBytes(13)
                    ' A start packet carries at most 183 section bytes after the header and the
                    ' pointer field.
                    If SectionLength + 8 > 188 Then
                        Array.Resize(SectionStream, 183)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, 183)
                    Else
                        Array.Resize(SectionStream, SectionLength + 3)
                        Array.Copy(PacketBytes, 5, SectionStream, 0, SectionLength + 3)
                    End If
                ElseIf SectionStream IsNot Nothing Then
                    If CheckContinuityCounter AndAlso Not (ContinuityCounter = LastProcessedContinuityCounter + 1 Or ContinuityCounter = 0 And LastProcessedContinuityCounter = 15) Then
                        Exit Sub
                    End If
                    If SectionLength + 3 - SectionStream.Length >= 184 Then
                        Array.Resize(SectionStream, SectionStream.Length + 184)
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - 184, 184)
                    Else
                        Dim RemainingBytes As Integer = SectionLength + 3 - SectionStream.Length
                        Array.Resize(SectionStream, SectionStream.Length + RemainingBytes)
                        Array.Copy(PacketBytes, 4, SectionStream, SectionStream.Length - RemainingBytes, RemainingBytes)
                    End If
                Else
                    Exit Sub
                End If
                ' Stored only when the packet was accepted, ready for the next continuity check.
                LastProcessedContinuityCounter = CSByte(ContinuityCounter)
                ' Parsing runs once, when the final byte arrives, and only if the CRC matches.
                If SectionStream.Length = SectionLength + 3 Then
                    Dim CRCBytes(3) As Byte
                    Array.ConstrainedCopy(SectionStream, SectionLength + 3 - 4, CRCBytes, 0, 4)
                    Array.Reverse(CRCBytes)
                    Dim DataBytes(SectionLength + 3 - 4 - 1) As Byte
                    Array.ConstrainedCopy(SectionStream, 0, DataBytes, 0, SectionLength + 3 - 4)
                    Dim CalculatedCRC() As Byte = DTVStream.Collections.PacketCollection.GetCRC32(DataBytes)
                    For i As Integer = 0 To 3
                        If CalculatedCRC(i) <> CRCBytes(i) Then Exit Sub
                    Next
                    _IsCompleted = True
                    ' The messages are cleared before each parse, so a re-parse replaces them
                    ' rather than appending.
                    _ExtendedTextMessages.Clear()
                    ' Section bytes 3-4 are the table id extension, 8 the protocol version, 9-12
                    ' the ETM id; the extended text message follows.
                    _EITTableIdExtension = BigEndianBitConverter.ToUInt16(SectionStream, 3)
                    Dim ETMIdValue As UInt32 = BigEndianBitConverter.ToUInt32(SectionStream, 9)
                    ' The upper 16 bits of the ETM id are the source id.
                    _ETMid.SourceId = CUShort((ETMIdValue And 4294901760UL) >> 16)
                    ' Bit 1 set marks an event's text, whose event id is in bits 15-2. Example:
                    ' 0x00030042 gives source 3 and event 16. When bit 1 is clear, EventId keeps
                    ' its earlier value.
                    If (ETMIdValue And 2UL) <> 0 Then
                        _ETMid.EventId = CUShort((ETMIdValue And 65532UL) >> 2)
                    End If
                    ' The text starts after the 13-byte header. Structures are read one after
                    ' another until the CRC is reached.
                    Dim Position As Integer = 13
                    Do While Position < SectionLength + 3 - 4
                        Dim MessageStructure As New MultipleStringStructure
                        Dim NumberOfStrings As Byte = SectionStream(Position)
                        Position += 1
                        ' Each string is a 3-byte language code, a segment count and that many
                        ' segments. Each segment has compression type, mode and byte count bytes,
                        ' followed by the bytes.
                        Do While MessageStructure.Strings.Count < NumberOfStrings
                            Dim CurrentString As New MultipleStringStructure.MSSString
                            For LanguageIndex As Integer = 0 To 2
                                ' Each language code byte becomes one character through Chr.
                                CurrentString.ISO639LanguageCode(LanguageIndex) = Chr(SectionStream(Position + LanguageIndex))
                            Next
                            Position += 3
                            Dim NumberOfSegments As Byte = SectionStream(Position)
                            Position += 1
                            Do While CurrentString.Segments.Count < NumberOfSegments
                                Dim Segment As New MultipleStringStructure.MSSString.MSSStringSegment
                                ' The byte is cast to CompressionMethod without checking that the
                                ' value is defined.
                                Segment.CompressionType = CType(SectionStream(Position), MultipleStringStructure.MSSString.MSSStringSegment.CompressionMethod)
                                Segment.Mode = SectionStream(Position + 1)
                                Dim NumberOfBytes As Byte = SectionStream(Position + 2)
                                Position += 3
                                For ByteIndex As Integer = 0 To NumberOfBytes - 1
                                    Segment.CompressedStringBytes.Add(SectionStream(Position + ByteIndex))
                                Next
                                Position += NumberOfBytes
                                CurrentString.Segments.Add(Segment)
                            Loop
                            MessageStructure.Strings.Add(CurrentString)
                        Loop
                        _ExtendedTextMessages.Add(MessageStructure)
                    Loop
                End If
            End Sub
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As DTVStream.Collections.PacketCollection
                ' The 5-bit version wraps from 31 to 0, as in CVCT.GetStream.
                If IncrementVersion Then
                    If _VersionNumber = 31 Then
                        _VersionNumber = 0
                    Else
                        _VersionNumber += CByte(1)
                    End If
                End If
                ' The 13-byte header is table id, two length bytes filled at the end, table id
                ' extension, version byte, two zero section numbers, protocol version and the
                ' 4-byte ETM id.
                Dim Stream(12) As Byte
                Stream(0) = TableId.ETT
                Array.Copy(BigEndianBitConverter.GetBytes(_EITTableIdExtension), 0, Stream, 3, 2)
                ' 193 adds the reserved bits and current_next_indicator around the version.
                Stream(5) = CByte(_VersionNumber << 1 Or 193)
                Stream(8) = _ProtocolVersion
                ' The ETM id is the source id, then for an event's text the event id over bits 15-2
                ' and 10 in bits 1-0 (00 for a channel's text).
                Dim ETMIdValue As UInt32 = CUInt(_ETMid.SourceId) << 16
                ' An EventId of 0 is written as channel text, with bits 15-0 left zero. Otherwise
                ' the id goes in bits 15-2 and bit 1 is set. Source 3 and event 16 give
                ' 0x00030042.
                If _ETMid.EventId <> 0 Then ETMIdValue = ETMIdValue Or CUInt(_ETMid.EventId) << 2 Or 2UI
                Array.Copy(BigEndianBitConverter.GetBytes(ETMIdValue), 0, Stream, 9, 4)
                For Each MessageStructure As MultipleStringStructure In _ExtendedTextMessages
                    Dim Position As Integer = Stream.Length
                    ' ReDim Preserve with upper bound Position grows the array by one byte, for
                    ' the number of strings.
                    ReDim Preserve Stream(Position)
                    Stream(Position) = CByte(MessageStructure.Strings.Count)
                    For Each CurrentString As MultipleStringStructure.MSSString In MessageStructure.Strings
                        Position = Stream.Length
                        ' Four bytes are added: three for the language code and one for the
                        ' segment count.
                        ReDim Preserve Stream(Position + 3)
                        For LanguageIndex As Integer = 0 To 2
                            Stream(Position + LanguageIndex) = CByte(Asc(CurrentString.ISO639LanguageCode(LanguageIndex)))
                        Next
                        Stream(Position + 3) = CByte(CurrentString.Segments.Count)
                        For Each Segment As MultipleStringStructure.MSSString.MSSStringSegment In CurrentString.Segments
                            Position = Stream.Length
                            ' Three header bytes are added plus the segment's own bytes. CByte
                            ' throws when a segment holds more than 255 bytes.
                            ReDim Preserve Stream(Position + 2 + Segment.CompressedStringBytes.Count)
                            Stream(Position) = Segment.CompressionType
                            Stream(Position + 1) = Segment.Mode
                            Stream(Position + 2) = CByte(Segment.CompressedStringBytes.Count)
                            Segment.CompressedStringBytes.CopyTo(Stream, Position + 3)
                        Next
                    Next
                Next
                ' As in CVCT.GetPackets, length + 1 accounts for the CRC, and 240 sets the bits
                ' above the 12-bit section_length.
                Dim LengthBytes() As Byte = BigEndianBitConverter.GetBytes(Stream.Length + 1)
                LengthBytes(2) = CByte(LengthBytes(2) Or 240)
                Array.Copy(LengthBytes, 2, Stream, 1, 2)
                Dim Result As New DTVStream.Collections.PacketCollection
                ' Packets go out on the PID property, which is set by the last start packet or by
                ' the caller.
                Result.AddRange(DTVStream.Collections.PacketCollection.BuildSection(Stream, PID))
                Return Result
            End Function
        End Class
        '''<summary>Αντιπροσωπεύει τα περιεχόμενα του MultipleStringStructure</summary>
        Partial Public Class MultipleStringStructure
            Implements ICloneable
        End Class
    End Class

End Class
