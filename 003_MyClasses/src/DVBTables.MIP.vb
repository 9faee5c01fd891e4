' Serializes DVB event information into transport stream packets, and reads and writes a
' single-packet table of transmitter entries. EventInformationSection.GetPackets turns each
' ProgramEvent and its descriptors into bytes, spreads them over as many sections as the length
' limit needs and passes each section to PacketCollection.BuildSection. MIP.SetMIP parses one
' packet into TransmitterInformations entries whose functions are decoded by
' FunctionCollection.Add, and MIP.GetPacket writes those entries back in the same layout, so the
' byte 20 count and the entry offsets must stay aligned between the two. The Clone methods copy
' the event and descriptor collections instead of sharing them.
Imports System.ComponentModel
Imports System.Security.Cryptography

Partial Public Class DTVStream

    Partial Public Class DVBTables

        Partial Public Class EventInformationSection
            Implements ICloneable

            ''' <summary>
            ''' Fills a shared 14-byte header first, then appends events until the running count
            ''' would pass 1021; at that point it closes the section and starts a new one from a
            ''' copy of the header. Section lengths are written when a section closes. Section
            ''' numbers are written only after every section exists, because the count is unknown
            ''' until then. Passing True advances the stored version before anything is written.
            ''' </summary>
            Public Function GetPackets(IncrementVersion As Boolean) As Collections.PacketCollection
                ' The version is a 5-bit field, so it wraps from 31 back to 0; for example, 4
                ' becomes 5 and 31 becomes 0. The new value stays in the object for later calls.
                If IncrementVersion Then
                    If lVersionNumber = 31 Then
                        lVersionNumber = 0
                    Else
                        lVersionNumber += 1
                    End If
                End If

                Dim Sections As New List(Of Byte())
                Dim RemainingLength As UShort = 8
                ' The fourteen header bytes hold the table id, two length bytes, service id,
                ' version byte, section number, last section number, transport stream id and
                ' original network id; bytes 12 and 13 stay zero.
                Dim CurrentSection(13) As Byte

                'Header
                CurrentSection(0) = TableId.EIT_ACTUAL_PF

                'BytesLen will be fixed in loop

                CurrentSection(3) = GetBytesFromUInt16(lServiceId, True)
                CurrentSection(4) = GetBytesFromUInt16(lServiceId, False)
                ' The version fills bits 1 to 5, and &HC1 sets the two top bits and the lowest
                ' bit; version 3 gives 6 Or &HC1 = &HC7. The final And &HFF keeps the result
                ' within a byte.
                CurrentSection(5) = ((lVersionNumber << 1) Or &HC1) And &HFF

                'Current section + following sections index will be fixed after loop

                CurrentSection(8) = GetBytesFromUInt16(lTransportStreamId, True)
                CurrentSection(9) = GetBytesFromUInt16(lTransportStreamId, False)

                CurrentSection(10) = GetBytesFromUInt16(lOriginalNetworkId, True)
                CurrentSection(11) = GetBytesFromUInt16(lOriginalNetworkId, False)

                For iProgEvent As Integer = 0 To lProgramEvents.Count - 1
                    Dim ProgEvent As ProgramEvent = lProgramEvents.Item(iProgEvent)

                    ' Each event starts as 12 fixed bytes: event id (0-1), MJD date (2-3), BCD
                    ' start time (4-6), BCD duration (7-9), status byte (10) and the low byte of
                    ' the descriptor loop length (11). Descriptor bytes are appended after these.
                    Dim BytesProgEvent(11) As Byte

                    BytesProgEvent(0) = GetBytesFromUInt16(ProgEvent.EventId, True)
                    BytesProgEvent(1) = GetBytesFromUInt16(ProgEvent.EventId, False)

                    ' GetMJD takes the year since 1900.
                    Dim MJDDate As UInt16 = GetMJD(ProgEvent.StartTime.Year - 1900, ProgEvent.StartTime.Month, ProgEvent.StartTime.Day)

                    BytesProgEvent(2) = GetBytesFromUInt16(MJDDate, True)
                    BytesProgEvent(3) = GetBytesFromUInt16(MJDDate, False)

                    ' Start time and duration are HH MM SS in BCD, as AddTablePart reads them.
                    Array.Copy(ToBCDbytes(ProgEvent.StartTime, 6), 0, BytesProgEvent, 4, 3)
                    ' The duration is packed as the decimal number HHMMSS before BCD conversion;
                    ' for example, 1 h 30 min 5 s gives 10000 + 3000 + 5 = 13005, or the six
                    ' digits 013005. TimeSpan.Hours holds only the hours component (0 to 23), so
                    ' whole days do not enter the value.
                    Array.Copy(ToBCDbytes(ProgEvent.Duration.Hours * 10000 + ProgEvent.Duration.Minutes * 100 + ProgEvent.Duration.Seconds, 6), 0, BytesProgEvent, 7, 3)

                    ' RunningStatus takes the top three bits, free CA mode takes bit 4, and the
                    ' upper four bits of the 12-bit descriptor loop length fill the low nibble.
                    ' For example, Running (value 4) with no CA and a loop length of 300 (&H12C)
                    ' gives &H80 Or 0 Or &H01 = &H81, and byte 11 then holds &H2C.
                    BytesProgEvent(10) = ((CInt(ProgEvent.RunningStatus) << 5) Or If(ProgEvent.FreeCAmode, &H10, 0) Or (GetBytesFromUInt16(ProgEvent.DescriptorsLoopLength, True) And &HF)) And &HFF

                    BytesProgEvent(11) = GetBytesFromUInt16(ProgEvent.DescriptorsLoopLength, False)

                    If ProgEvent.DescriptorsLoopLength > 0 Then
                        For iDescr As Integer = 0 To ProgEvent.Descriptors.Count - 1
                            Dim Descriptor As DTVStream.Descriptors.Descriptor = ProgEvent.Descriptors.Item(iDescr)
                            ' The array grows by 2 + DescriptorLength for each descriptor, and
                            ' GetBytes is copied into the new tail. GetBytes must therefore return
                            ' exactly that many bytes for consecutive descriptors to line up, and
                            ' the total added then matches DescriptorsLoopLength.
                            Array.Resize(BytesProgEvent, BytesProgEvent.Length + 2 + Descriptor.DescriptorLength)

                            Dim BytesDescr As Byte() = Descriptor.GetBytes()
                            Array.Copy(BytesDescr, 0, BytesProgEvent, BytesProgEvent.Length - BytesDescr.Length, BytesDescr.Length)
                        Next
                    End If

                    ' RemainingLength counts 8 plus the bytes of every event in the open section,
                    ' including the one just built, and it is checked before that event is
                    ' appended.
                    RemainingLength += BytesProgEvent.Length

                    ' When the new event would push the count past 1021, the open section is
                    ' closed without it. For example, with 1000 already counted, a 30-byte event
                    ' makes 1030, so the section is stored and the event becomes the first of a
                    ' new section, whose count restarts at 8 + 30 = 38.
                    If RemainingLength > 1021 Then
                        ' Length + 1 equals the bytes after the three-byte prefix plus four, so
                        ' the length also counts a trailing 4-byte CRC. A 14-byte header plus one
                        ' 12-byte event is 26 bytes, giving 27: byte 1 becomes &HB0 and byte 2
                        ' becomes 27. &HB0 sets the flag bits above the 4-bit high part of the
                        ' length.
                        CurrentSection(1) = (GetBytesFromUInt16(CurrentSection.Length + 1, True) Or &HB0) And &HFF
                        CurrentSection(2) = GetBytesFromUInt16(CurrentSection.Length + 1, False)

                        Sections.Add(CurrentSection)

                        ' Array.Resize allocates a new array, so the section just added keeps its
                        ' bytes, while the next section starts from a copy of the 14 header bytes
                        ' and holds the event that did not fit.
                        Array.Resize(CurrentSection, 14)
                        RemainingLength = 8 + BytesProgEvent.Length
                    End If

                    ' The event is appended after the size check, so an event that caused a split
                    ' lands at offset 14 of the new section.
                    Array.Resize(CurrentSection, CurrentSection.Length + BytesProgEvent.Length)
                    Array.Copy(BytesProgEvent, 0, CurrentSection, CurrentSection.Length - BytesProgEvent.Length, BytesProgEvent.Length)
                Next

                ' The last open section is always stored, so even with no events one 14-byte
                ' section of length 15 is produced.
                CurrentSection(1) = (GetBytesFromUInt16(CurrentSection.Length + 1, True) Or &HB0) And &HFF
                CurrentSection(2) = GetBytesFromUInt16(CurrentSection.Length + 1, False)
                Sections.Add(CurrentSection)

                ' Byte 6 gets each section's index and byte 7 gets the index of the last one; with
                ' three sections they read 0/2, 1/2 and 2/2. They are patched here because the
                ' count is known only after the loop.
                For iSection As Byte = 0 To Sections.Count - 1
                    Sections(iSection)(6) = iSection
                    Sections(iSection)(7) = Sections.Count - 1
                Next

                Dim Ret As New Collections.PacketCollection
                For iSection As Byte = 0 To Sections.Count - 1
                    Ret.AddRange(Collections.PacketCollection.BuildSection(Sections(iSection), TablePID.EIT, Ret.Count))
                Next

                Return Ret
            End Function

            ''' <summary>
            ''' Shadows gives callers a typed Clone, while the ICloneable implementation stays
            ''' private in IClone.
            ''' </summary>
            Public Shadows Function Clone() As EventInformationSection
                Return IClone()
            End Function

            ''' <summary>
            ''' MemberwiseClone copies every field, and then the event list is replaced by a clone,
            ''' so editing events in the copy leaves the original untouched. The tag is copied
            ''' through Cloning.Clone only when it is set; otherwise the copy keeps Nothing.
            ''' </summary>
            Private Function IClone() As Object Implements ICloneable.Clone
                Dim Cloned As EventInformationSection = MyBase.MemberwiseClone()

                Cloned.lProgramEvents = Me.lProgramEvents.Clone

                If Me.lTag IsNot Nothing Then
                    Dim ObjectCloned As Object = Nothing
                    Cloning.Clone(Me.lTag, ObjectCloned)
                    Cloned.lTag = ObjectCloned
                End If

                Return Cloned
            End Function

            Public Class ProgramEventCollection
                Inherits CollectionBase
                Implements ICloneable

                Default Public ReadOnly Property Item(ByVal index As Integer) As ProgramEvent
                    Get
                        Return MyBase.List(index)
                    End Get
                End Property

                Public Sub Add(ByVal newProgEvent As ProgramEvent)
                    Me.InnerList.Add(newProgEvent)
                End Sub

                Public Shadows Function Clone() As ProgramEventCollection
                    Return IClone()
                End Function

                ''' <summary>
                ''' Each event is cloned in turn, so the new collection shares no ProgramEvent
                ''' objects with this one, and the order of events is kept.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim NewProgEventCollection As New ProgramEventCollection
                    For Each ProgramEvent As ProgramEvent In InnerList
                        NewProgEventCollection.InnerList.Add(ProgramEvent.Clone)
                    Next
                    Return NewProgEventCollection
                End Function
            End Class

            Public Class ProgramEvent
                Implements ICloneable

                Private lEventId As UShort
                Private lStartTime As DateTime
                Private lDuration As TimeSpan
                Private lRunningStatus As RunningState
                Private lFreeCAmode As Boolean
                Private WithEvents lDescriptors As New Collections.DescriptorCollection

                ''' <summary>
                ''' The member values 0 to 4 are what GetPackets shifts into the top three bits of
                ''' the event status byte.
                ''' </summary>
                Enum RunningState
                    Undefined
                    NotRunning
                    StartsInAFewSeconds
                    Pausing
                    Running
                End Enum

                Public Property EventId() As UShort
                    Get
                        Return lEventId
                    End Get
                    Set(ByVal value As UShort)
                        lEventId = value
                    End Set
                End Property

                Public Property StartTime() As DateTime
                    Get
                        Return lStartTime
                    End Get
                    Set(ByVal value As DateTime)
                        lStartTime = value
                    End Set
                End Property

                Public Property Duration() As TimeSpan
                    Get
                        Return lDuration
                    End Get
                    Set(ByVal value As TimeSpan)
                        lDuration = value
                    End Set
                End Property

                Public Property RunningStatus() As RunningState
                    Get
                        Return lRunningStatus
                    End Get
                    Set(ByVal value As RunningState)
                        lRunningStatus = value
                    End Set
                End Property

                Public Property FreeCAmode() As Boolean
                    Get
                        Return lFreeCAmode
                    End Get
                    Set(ByVal value As Boolean)
                        lFreeCAmode = value
                    End Set
                End Property

                ''' <summary>
                ''' The value is recomputed on every read as the sum of 2 + DescriptorLength over
                ''' the descriptors; lengths 10 and 5 give 12 + 7 = 19. GetPackets uses it both for
                ''' the length bits and to decide whether to append descriptors.
                ''' </summary>
                Public ReadOnly Property DescriptorsLoopLength() As UShort
                    Get
                        Dim RetValue As UShort = 0
                        For Each descr As DTVStream.Descriptors.Descriptor In lDescriptors
                            RetValue += 2 + descr.DescriptorLength
                        Next
                        Return RetValue
                    End Get
                End Property

                Public ReadOnly Property Descriptors() As Collections.DescriptorCollection
                    Get
                        Return lDescriptors
                    End Get
                End Property

                Public Shadows Function Clone() As ProgramEvent
                    Return IClone()
                End Function

                ''' <summary>
                ''' MemberwiseClone copies the id, start time, duration, status and flag. The
                ''' descriptor collection is then replaced by its clone, so the copy does not share
                ''' that list.
                ''' </summary>
                Private Function IClone() As Object Implements ICloneable.Clone
                    Dim Cloned As ProgramEvent = MyBase.MemberwiseClone()

                    Cloned.lDescriptors = Me.lDescriptors.Clone

                    Return Cloned
                End Function

            End Class
        End Class

        ''' <summary>
        ''' Holds transmitter entries read from or written to a single 188-byte packet. Each entry
        ''' is an identifier plus a list of tagged functions whose FunctionLength counts the tag and
        ''' length bytes along with the data.
        ''' </summary>
        Public Class MIP

            Private _TxInformations As New TransmitterInformationsCollection

            Public ReadOnly Property TxInformations() As TransmitterInformationsCollection
                Get
                    Return _TxInformations
                End Get
            End Property

            ''' <summary>
            ''' Byte 20 holds the byte count of all entries, the value GetPacket writes at
            ''' SectionData(16), and entries start at byte 21. Each entry is a 2-byte identifier and
            ''' a 1-byte function loop length, followed by functions made of a tag, a length and
            ''' length - 2 data bytes.
            ''' </summary>
            Public Sub SetMIP(packet As Packet)
                ' Clearing first means the collection reflects only this packet, even when parsing
                ' stops early.
                Me._TxInformations.Clear()

                Dim BytesPacket() As Byte = packet.GetBytes

                If BytesPacket.Length <= 20 Then Exit Sub

                Dim SectionLength As Byte = BytesPacket(20)
                If SectionLength = 0 Then Exit Sub

                Dim tindex As Integer = 21
                Do
                    ' Any bounds failure ends the parse silently. Entries already added stay, but
                    ' the entry in progress is dropped, because it is added only after its
                    ' functions are read.
                    If tindex + 3 > BytesPacket.Length Then Exit Sub

                    Dim TxIdentifier As UInt16 = FormatUInt16(BytesPacket(tindex), BytesPacket(tindex + 1))

                    Dim TxInfo As New TransmitterInformations(TxIdentifier)

                    Dim FunctionLoopLength As Byte = BytesPacket(tindex + 2)

                    tindex += 3
                    If FunctionLoopLength > 0 Then
                        Dim StartIndex As Integer = tindex
                        Do While tindex < StartIndex + FunctionLoopLength
                            If tindex + 2 > BytesPacket.Length Then Exit Sub

                            Dim FunctionTag As Byte = BytesPacket(tindex)
                            Dim FunctionLength As Byte = BytesPacket(tindex + 1)

                            ' A length below 2 would give a negative data size, and a length
                            ' running past the packet end cannot be copied, so both stop parsing.
                            ' For example, bytes 00 04 FF 88 give tag 0, length 4 and the two data
                            ' bytes FF 88.
                            If FunctionLength < 2 OrElse tindex + FunctionLength > BytesPacket.Length Then Exit Sub

                            ' The upper bound FunctionLength - 3 yields FunctionLength - 2
                            ' elements, exactly the data that follows the tag and length bytes.
                            Dim FunctionData(FunctionLength - 3) As Byte
                            Array.ConstrainedCopy(BytesPacket, tindex + 2, FunctionData, 0, FunctionLength - 2)

                            ' The overload decodes tags 0 to 3 into typed functions; other tags
                            ' fall through its Select Case and are not stored.
                            TxInfo.Functions.Add(FunctionTag, FunctionData)

                            ' The inner loop ends once tindex reaches the end of the function
                            ' loop. A function that runs past that end still ends the loop, and
                            ' the next entry is read from wherever tindex stands.
                            tindex += FunctionLength
                        Loop
                    End If

                    ' An entry is kept even when its function loop is empty. The outer loop
                    ' continues while tindex is below 21 plus the entry byte count read at byte
                    ' 20.
                    Me.TxInformations.Add(TxInfo)
                Loop While tindex < 21 + SectionLength
            End Sub

            ''' <summary>
            ''' Builds one 188-byte packet from four header bytes, the section data with every entry
            ''' serialized, and a CRC over the header and section data; &amp;HFF fills the rest.
            ''' </summary>
            Public Function GetPacket() As Packet
                Dim BytesPacket(187) As Byte
                For i As Byte = &H0 To &HBB
                    BytesPacket(i) = &HFF
                Next

                ' The value 19 counts the fixed section bytes, and each entry adds 3 header bytes
                ' plus its FunctionLoopLength. One entry holding a single TimeOffsetFunction
                ' (length 4) gives 19 + 4 + 3 = 26.
                Dim SectionLength As Byte = 19
                For t As Integer = 0 To Me._TxInformations.Count - 1
                    SectionLength += Me._TxInformations.Item(t).FunctionLoopLength + 3
                Next

                Dim PSIHeader(3) As Byte
                ' These four fixed transport packet header bytes begin with the &H47 sync byte and
                ' also enter the CRC calculation below.
                PSIHeader(0) = &H47
                PSIHeader(1) = &H60
                PSIHeader(2) = &H15
                PSIHeader(3) = &H10

                ' The upper bound SectionLength - 3 gives SectionLength - 2 bytes. For the example
                ' of 26 that is 24 bytes: indices 0 to 16 hold the fixed part and 17 to 23 hold
                ' the entry.
                Dim SectionData(SectionLength - 3) As Byte

                SectionData(0) = 0      'Transport ID (will be fixed by encoder)
                SectionData(1) = SectionLength
                SectionData(2) = 0      'v No
                SectionData(3) = 0      'Section No
                SectionData(4) = &HFF   'Last Section No
                SectionData(5) = &HFF

                SectionData(6) = 0
                SectionData(7) = 0
                SectionData(8) = 0
                SectionData(9) = 0
                SectionData(10) = 0

                SectionData(11) = 0
                SectionData(12) = 0
                SectionData(13) = 0
                SectionData(14) = 0
                SectionData(15) = 0

                ' SectionLength - 19 equals the total bytes of all entries, 7 in the example.
                ' SetMIP reads this value back from packet byte 20 to know where the entries end.
                SectionData(16) = SectionLength - 3 - 16      'Info Length

                ' Entries start at byte 17, right after the info length; this becomes packet byte
                ' 21 once the 4 header bytes are prepended.
                Dim tIndex As Byte = 17
                For t As Integer = 0 To Me._TxInformations.Count - 1
                    SectionData(tIndex) = GetBytesFromUInt16(Me._TxInformations.Item(t).TxIdentifier, True)
                    SectionData(tIndex + 1) = GetBytesFromUInt16(Me._TxInformations.Item(t).TxIdentifier, False)
                    SectionData(tIndex + 2) = Me._TxInformations.Item(t).FunctionLoopLength

                    tIndex += 3

                    ' Each function is written as its tag, FunctionLength and Data bytes. This
                    ' stays consistent with FunctionLoopLength as long as FunctionLength equals
                    ' Data.Length + 2, which each function constructor sets.
                    For f As Integer = 0 To Me._TxInformations.Item(t).Functions.Count - 1
                        SectionData(tIndex) = Me._TxInformations.Item(t).Functions.Item(f).FunctionTag
                        SectionData(tIndex + 1) = Me._TxInformations.Item(t).Functions.Item(f).FunctionLength

                        tIndex += 2
                        For Offset As Integer = 0 To Me._TxInformations.Item(t).Functions.Item(f).Data.Length - 1
                            SectionData(tIndex + Offset) = Me._TxInformations.Item(t).Functions.Item(f).Data(Offset)
                        Next
                        tIndex += Me._TxInformations.Item(t).Functions.Item(f).Data.Length
                    Next
                Next

                ' The CRC input is the 4 header bytes followed by the section data, so the array
                ' is 4 + SectionData.Length long.
                Dim CRCCalculationBytes(3 + SectionData.Length) As Byte
                Array.Copy(PSIHeader, 0, CRCCalculationBytes, 0, 4)
                Array.Copy(SectionData, 0, CRCCalculationBytes, 4, SectionData.Length)

                Dim CRC32 As Byte() = Collections.PacketCollection.GetCRC32(CRCCalculationBytes)

                Array.Copy(PSIHeader, 0, BytesPacket, 0, 4)
                Array.Copy(SectionData, 0, BytesPacket, 4, SectionData.Length)

                ' The bytes from GetCRC32 are reversed in place and written right after the
                ' section data. In the example they take packet bytes 28 to 31, and everything
                ' after them stays &HFF.
                Array.Reverse(CRC32)
                Array.Copy(CRC32, 0, BytesPacket, 4 + SectionData.Length, 4)

                Return New Packet(BytesPacket)
            End Function

            <Serializable> Public Class TransmitterInformationsCollection
                Inherits CollectionBase


                ''' <summary>
                ''' Item is typed As Object, so code such as GetPacket reaches TxIdentifier and
                ''' Functions on it through late binding.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal index As Integer) As Object
                    Get
                        Return Me.List(index)
                    End Get
                End Property

                Public ReadOnly Property Count As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property

                Public Sub Add(ByVal newTxInfo As TransmitterInformations)
                    Me.List.Add(newTxInfo)
                End Sub

            End Class


            ''' <summary>
            ''' The identifier is fixed by the constructor and has no setter; functions are added
            ''' afterwards through Functions.
            ''' </summary>
            <Serializable> Public Class TransmitterInformations
                Public Sub New(ByVal TxIdentifier As UInt16)
                    Me.lTxIdentifier = TxIdentifier
                End Sub

                Private lTxIdentifier As UInt16

                Private lFunctions As New FunctionCollection

                Public ReadOnly Property TxIdentifier() As UInt16
                    Get
                        Return Me.lTxIdentifier
                    End Get
                End Property

                ''' <summary>
                ''' Sums the FunctionLength of each function, which already includes the two tag and
                ''' length bytes; a time offset (4) and a frequency offset (5) give 9. GetPacket
                ''' writes this as the entry's loop length, and SetMIP uses the same byte to bound
                ''' the function loop.
                ''' </summary>
                Public ReadOnly Property FunctionLoopLength() As Byte
                    Get
                        Dim Ret As Byte = 0
                        For Each Fun As BaseFunction In lFunctions
                            Ret += Fun.lFunctionLength
                        Next
                        Return Ret
                    End Get
                End Property

                Public ReadOnly Property Functions() As FunctionCollection
                    Get
                        Return lFunctions
                    End Get
                End Property

                <Serializable> Public Class FunctionCollection
                    Inherits CollectionBase

                    Default Public ReadOnly Property Item(ByVal index As Integer) As BaseFunction
                        Get
                            Return Me.List(index)
                        End Get
                    End Property

                    Public ReadOnly Property Count As Integer
                        Get
                            Return MyBase.Count
                        End Get
                    End Property

                    Public Sub Add(ByVal newFunction As BaseFunction)
                        Me.List.Add(newFunction)
                    End Sub

                    ''' <summary>
                    ''' Data that is Nothing, or shorter than the tag needs, adds nothing. For tags
                    ''' 0 to 2, bytes beyond the first 2 or 3 are ignored, so re-encoding produces
                    ''' the fixed length of the typed function.
                    ''' </summary>
                    Public Sub Add(functionTag As Byte, data() As Byte)
                        If data Is Nothing Then Exit Sub

                        Select Case functionTag
                            Case 0
                                If data.Length < 2 Then Exit Select
                                ' Reverses the caller's array in place so that BitConverter, on a
                                ' little-endian machine, reads the first byte as the high byte;
                                ' data FF 88 becomes 88 FF and decodes to -120.
                                Array.Reverse(data)
                                Dim timeOffset As Short = BitConverter.ToInt16(data, 0)

                                Me.List.Add(New TimeOffsetFunction(timeOffset))
                            Case 1
                                If data.Length < 3 Then Exit Select
                                ' The three bytes are read high byte first into the low three
                                ' bytes of a little-endian Int32. The top byte is set to &HFF when
                                ' bit 23 is set, so negative offsets keep their sign: data 00 01
                                ' 00 gives 256, and FF FF FE gives -2.
                                Dim bData(3) As Byte
                                bData(2) = data(0)
                                bData(1) = data(1)
                                bData(0) = data(2)

                                If bData(2) > 127 Then
                                    bData(3) = &HFF
                                End If

                                Dim frequencyOffset As Integer = BitConverter.ToInt32(bData, 0)

                                Me.List.Add(New TransmitterInformations.FrequencyOffsetFunction(frequencyOffset))
                            Case 2
                                If data.Length < 2 Then Exit Select
                                Dim txPower As UInt16 = FormatUInt16(data(0), data(1))

                                Me.List.Add(New TransmitterPowerFunction(txPower))
                            Case 3
                                ' Each byte becomes one character through Chr, with no length
                                ' check; an empty array yields an empty string.
                                Dim str As String = ""
                                For x As Integer = 0 To data.Length - 1
                                    str &= Chr(data(x))
                                Next
                                Me.List.Add(New PrivateDataFunction(str))
                        End Select
                    End Sub
                End Class

                ''' <summary>
                ''' Serves as the base for the typed functions. Subclasses set the Friend fields
                ''' directly, and FunctionLength counts the tag and length bytes plus Data.
                ''' </summary>
                <Serializable> Public Class BaseFunction
                    Friend lFunctionTag As Byte
                    Friend lFunctionLength As Byte
                    Friend lData() As Byte = {}

                    Public ReadOnly Property FunctionTag As Byte
                        Get
                            Return Me.lFunctionTag
                        End Get
                    End Property

                    Public ReadOnly Property FunctionLength As Byte
                        Get
                            Return Me.lFunctionLength
                        End Get
                    End Property

                    Public ReadOnly Property Data() As Byte()
                        Get
                            Return Me.lData
                        End Get
                    End Property
                End Class

                <Serializable> Public Class TimeOffsetFunction
                    Inherits BaseFunction

                    Public Sub New(ByVal TimeOffset As Short)
                        MyBase.New()

                        Me.lFunctionTag = 0
                        Me.lFunctionLength = 4

                        ' Stores the Short high byte first. GetBytes gives the low byte first on a
                        ' little-endian machine, so -120 (&HFF88) is stored as FF 88, and the
                        ' TimeOffset getter swaps the bytes back.
                        Array.Resize(Me.lData, 2)
                        Me.lData(0) = BitConverter.GetBytes(TimeOffset)(1)
                        Me.lData(1) = BitConverter.GetBytes(TimeOffset)(0)
                    End Sub

                    Public ReadOnly Property TimeOffset As Short
                        Get
                            Return BitConverter.ToInt16({Me.lData(1), Me.lData(0)}, 0)
                        End Get
                    End Property
                End Class

                <Serializable> Public Class FrequencyOffsetFunction
                    Inherits BaseFunction

                    Public Sub New(ByVal FrequencyOffset As Integer)
                        MyBase.New()

                        Me.lFunctionTag = 1
                        Me.lFunctionLength = 5

                        ' Keeps only the low three bytes of the Integer, high byte first, so 256
                        ' is stored as 00 01 00. Values outside the signed 24-bit range lose their
                        ' top byte, and the getter sign-extends from bit 23 to return the value.
                        Array.Resize(Me.lData, 3)
                        Me.lData(0) = BitConverter.GetBytes(FrequencyOffset)(2)
                        Me.lData(1) = BitConverter.GetBytes(FrequencyOffset)(1)
                        Me.lData(2) = BitConverter.GetBytes(FrequencyOffset)(0)
                    End Sub

                    Public ReadOnly Property FrequencyOffset As Integer
                        Get
                            Dim bData(3) As Byte
                            bData(2) = Me.lData(0)
                            bData(1) = Me.lData(1)
                            bData(0) = Me.lData(2)

                            If bData(2) > 127 Then
                                bData(3) = &HFF
                            End If

                            Return BitConverter.ToInt32(bData, 0)

                        End Get
                    End Property
                End Class

                <Serializable> Public Class TransmitterPowerFunction
                    Inherits BaseFunction

                    Public Sub New(ByVal TxPower As UInt16)
                        MyBase.New()

                        Me.lFunctionTag = 2
                        Me.lFunctionLength = 4

                        ' The bytes are written with the same GetBytesFromUInt16 pair and read
                        ' back with FormatUInt16, matching how SetMIP decodes tag 2 data.
                        Array.Resize(Me.lData, 2)
                        Me.lData(0) = GetBytesFromUInt16(TxPower, True)
                        Me.lData(1) = GetBytesFromUInt16(TxPower, False)
                    End Sub

                    Public ReadOnly Property TxPower As UInt16
                        Get
                            Return FormatUInt16(Me.lData(0), Me.lData(1))
                        End Get
                    End Property
                End Class

                <Serializable> Public Class PrivateDataFunction
                    Inherits BaseFunction

                    Public Sub New(ByVal Data As String)
                        MyBase.New()

                        Me.lFunctionTag = 3
                        ' FunctionLength is the character count plus 2. Each character is
                        ' converted with Asc and stored as one byte, the counterpart of the Chr
                        ' conversion in FunctionCollection.Add.
                        Me.lFunctionLength = Data.Length + 2

                        Array.Resize(Me.lData, Data.Length)
                        If Data.Length > 0 Then
                            For Offset As Byte = 0 To Data.Length - 1
                                Me.lData(Offset) = Asc(Data.Substring(Offset, 1))
                            Next
                        End If
                    End Sub
                End Class

            End Class
        End Class


        <Serializable> Partial Public Class NIT
            Implements System.ICloneable

            Private SectionLength As UInt16

            Private _NetworkID As UInt16
            Private _VersionNumber As Byte
            Private _NetworkDescriptorsLength As UInt16
            ''' <summary>
            ''' WithEvents lets this class handle events from its descriptor and transport stream
            ''' collections through Handles clauses.
            ''' </summary>
            Private WithEvents _NetworkDescriptors As New Collections.DescriptorCollection
            Private WithEvents _TransportStreams As New TransportStreamCollection

            Private BytesTable() As Byte
            Private LastProcessedContinuityCounter As Byte
            Private BeginWriteFrom As UInt16
            Private InsertedBytes As UInt16

            Private _IsTableCompleted As Boolean
            Private _IsReferenced As Boolean
            Private _Rate As UInteger

        End Class

    End Class

End Class
