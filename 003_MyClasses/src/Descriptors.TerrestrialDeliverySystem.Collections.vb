' Builds and parses the byte payloads of three descriptors, and provides typed collections of
' descriptors, ghosts, PMTs and packets. Each descriptor keeps its encoded bytes in _Data or Data.
' The service and terrestrial delivery system descriptors pack constructor arguments into that
' array, and the terrestrial one then decodes the array back into its fields. The video stream
' descriptor decodes its bit fields on each property read. The collections wrap CollectionBase:
' descriptor and PMT collections clone item by item, the ghost collection rebuilds itself when
' sorted, and the PMT collection finds PMTs by PID or program number and gathers their packets.
Partial Public Class DTVStream

    Partial Public Class Descriptors

        Partial Public Class ServiceDescriptor
            Inherits Descriptor

            ''' <summary>
            ''' Lays the payload out as service type, provider name length, provider name, service
            ''' name length and service name. For P and N characters the array holds 3 + P + N
            ''' bytes. Provider "AB" and name "XYZ" give 8 bytes: [type, 2, A, B, 3, X, Y, Z].
            ''' Lengths count characters, and each copy takes that many bytes of the code page 20269
            ''' encoding. A name over 255 characters makes CByte throw OverflowException. A Nothing
            ''' name throws NullReferenceException on Length.
            ''' </summary>
            Public Sub New(ByVal ServiceType As Byte, ByVal ServiceProviderName As String, ByVal ServiceName As String)
                ' The base starts with an empty payload; _Data is replaced once the bytes below
                ' are built.
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})
                Me._ServiceType = ServiceType
                Me._ServiceProviderName = ServiceProviderName
                Me._ServiceName = ServiceName
                Dim tmpData(2 + Me._ServiceProviderName.Length + 1 + Me._ServiceName.Length - 1) As Byte
                tmpData(0) = Me._ServiceType
                tmpData(1) = CByte(Me._ServiceProviderName.Length)
                ' An empty name skips the copy, but its length byte is still written as 0.
                If Me._ServiceProviderName.Length > 0 Then Array.Copy(System.Text.Encoding.GetEncoding(20269).GetBytes(Me._ServiceProviderName), 0, tmpData, 2, Me._ServiceProviderName.Length)
                ' Index 1 + P + 1 is 2 + P, the byte just after the provider name.
                tmpData(1 + Me._ServiceProviderName.Length + 1) = CByte(Me._ServiceName.Length)
                If Me._ServiceName.Length > 0 Then Array.Copy(System.Text.Encoding.GetEncoding(20269).GetBytes(Me._ServiceName), 0, tmpData, 2 + Me._ServiceProviderName.Length + 1, Me._ServiceName.Length)
                Me._Data = tmpData
            End Sub

            ''' <summary>
            ''' Rebuilds the payload in the same layout from the current names, sized by
            ''' ServiceProviderNameLength and ServiceNameLength. Byte 0 is taken from the old _Data,
            ''' so the stored service type survives a name change.
            ''' </summary>
            Private Sub OnNameChange()
                Dim tmpData(2 + Me.ServiceProviderNameLength + 1 + Me.ServiceNameLength - 1) As Byte
                tmpData(0) = Me._Data(0)
                tmpData(1) = Me.ServiceProviderNameLength
                Array.Copy(System.Text.Encoding.GetEncoding(20269).GetBytes(Me._ServiceProviderName), 0, tmpData, 2, Me.ServiceProviderNameLength)
                tmpData(2 + Me.ServiceProviderNameLength) = Me.ServiceNameLength
                Array.Copy(System.Text.Encoding.GetEncoding(20269).GetBytes(Me._ServiceName), 0, tmpData, 2 + Me.ServiceProviderNameLength + 1, Me.ServiceNameLength)
                Me._Data = tmpData
            End Sub

        End Class

        ''' <summary>
        ''' Encodes its fields into a payload or decodes them from one. Both constructors end in
        ''' SetValuesFromData, so the properties show what the bytes hold, which can differ from the
        ''' raw constructor arguments.
        ''' </summary>
        <Serializable()> Public Class TerrestrialDeliverySystemDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H5A

            Private _CenterFrequency As Decimal
            Private _BandWidth As BandWidthEnum
            Private _Priority As PriorityEnum
            ''' <summary>
            ''' These start True, but both constructors overwrite them from bits 3 and 2 of byte 4.
            ''' </summary>
            Private _TimeSlicingIndicator As Boolean = True
            Private _MpeFecIndicator As Boolean = True
            Private _Constellation As ConstellationEnum
            Private _HierarchyInformation As Byte
            Private _CodeRateHPstream As CodeRate
            Private _CodeRateLPstream As CodeRate
            Private _GuardInterval As GuardIntervalEnum
            Private _TransmissionMode As TransmissionModeEnum
            Private _OtherFrequencyFlag As Byte
            Public ReadOnly Property CenterFrequency() As Decimal
                Get
                    Return Me._CenterFrequency
                End Get
            End Property
            Public ReadOnly Property BandWidth() As BandWidthEnum
                Get
                    Return Me._BandWidth
                End Get
            End Property
            Public ReadOnly Property Priority() As PriorityEnum
                Get
                    Return Me._Priority
                End Get
            End Property
            Public ReadOnly Property TimeSlicingIndicator() As Boolean
                Get
                    Return Me._TimeSlicingIndicator
                End Get
            End Property
            Public ReadOnly Property MpeFecIndicator() As Boolean
                Get
                    Return Me._MpeFecIndicator
                End Get
            End Property
            Public ReadOnly Property Constellation() As ConstellationEnum
                Get
                    Return Me._Constellation
                End Get
            End Property
            Public ReadOnly Property HierarchyInformation() As Byte
                Get
                    Return Me._HierarchyInformation
                End Get
            End Property
            Public ReadOnly Property CodeRateHPstream() As CodeRate
                Get
                    Return Me._CodeRateHPstream
                End Get
            End Property
            Public ReadOnly Property CodeRateLPstream() As CodeRate
                Get
                    Return Me._CodeRateLPstream
                End Get
            End Property
            Public ReadOnly Property GuardInterval() As GuardIntervalEnum
                Get
                    Return Me._GuardInterval
                End Get
            End Property
            Public ReadOnly Property TransmissionMode() As TransmissionModeEnum
                Get
                    Return Me._TransmissionMode
                End Get
            End Property
            Public ReadOnly Property OtherFrequencyFlag() As Byte
                Get
                    Return Me._OtherFrequencyFlag
                End Get
            End Property

            Public Sub New(ByVal Data As Byte())
                MyBase.New(DESCRIPTOR_TAG, Data)
                Me.SetValuesFromData(Data)
            End Sub

            ''' <summary>
            ''' Encodes the arguments into 11 bytes. Some arguments are adjusted or checked on the
            ''' way, and the properties read back the encoded result, not the values passed.
            ''' </summary>
            Public Sub New(ByVal CenterFrequency As Decimal, ByVal BandWidth As BandWidthEnum, ByVal Priority As PriorityEnum, ByVal TimeSlicingIndicator As Boolean, ByVal MpeFecIndicator As Boolean, ByVal Constellation As ConstellationEnum, ByVal HierarchyInformation As Byte, ByVal CodeRateHPstream As CodeRate, ByVal CodeRateLPstream As CodeRate, ByVal GuardInterval As GuardIntervalEnum, ByVal TransmissionMode As TransmissionModeEnum, ByVal OtherFrequencyFlag As Byte)
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})
                Dim tmpData(10) As Byte

                ' CenterFrequency in MHz is scaled to 10 Hz steps: 474 MHz gives 47,400,000. CUInt
                ' rounds fractional steps to the nearest integer. It throws OverflowException for
                ' negative values or values above 42,949.67295 MHz. The scaled value is split over
                ' bytes 0 to 3, taking byte positions 3 down to 0.
                tmpData(0) = MyMath.GetBytesFromUInt32(CUInt(CenterFrequency * 100000), 3)
                tmpData(1) = MyMath.GetBytesFromUInt32(CUInt(CenterFrequency * 100000), 2)
                tmpData(2) = MyMath.GetBytesFromUInt32(CUInt(CenterFrequency * 100000), 1)
                tmpData(3) = MyMath.GetBytesFromUInt32(CUInt(CenterFrequency * 100000), 0)

                Dim prData As Byte
                ' Byte 4 holds bandwidth in bits 7-5, priority in bit 4, time slicing in bit 3 and
                ' MPE-FEC in bit 2, with bits 1-0 set. For 7 MHz, Low priority,
                ' HierarchyInformation 1, time slicing on and MPE-FEC off: &H20 Or &H8 Or &H3 =
                ' &H2B.
                prData = (CByte(BandWidth) << 5) Or (CByte(Priority) << 4)
                ' This sets the same bit 4 as Priority, so with HierarchyInformation 0, Priority
                ' reads back as High whatever was passed.
                If HierarchyInformation = 0 Then prData = prData Or &H10
                If TimeSlicingIndicator Then prData = prData Or &H8
                If MpeFecIndicator Then prData = prData Or &H4
                tmpData(4) = prData Or &H3

                ' Byte 5 holds constellation in bits 7-6, HierarchyInformation in bits 5-3 and the
                ' HP code rate in bits 2-0. Only HierarchyInformation 0 to 7 stays in its three
                ' bits; larger values spill into the constellation bits.
                tmpData(5) = (CByte(Constellation) << 6) Or (HierarchyInformation << 3) Or CodeRateHPstream
                ' For HierarchyInformation 0 or 4, the LP code rate is stored as 1/2 whatever was
                ' passed.
                If HierarchyInformation = 0 OrElse HierarchyInformation = 4 Then CodeRateLPstream = CodeRate._1_2

                ' HierarchyInformation 4 to 7 is refused only in 8k mode; 2k and 4k accept any
                ' value. The throw comes before _Data is assigned.
                If TransmissionMode = TransmissionModeEnum._8k AndAlso HierarchyInformation > 3 Then Throw New Exception(Me.ToString & ": When TransmissionMode is 8k mode, only the native interleaver shall be signalled.")
                ' Byte 6 holds the LP code rate in bits 7-5, guard interval in bits 4-3,
                ' transmission mode in bits 2-1 and OtherFrequencyFlag in bit 0.
                ' OtherFrequencyFlag is not masked, so only 0 or 1 leaves the transmission mode
                ' bits untouched.
                tmpData(6) = (CByte(CodeRateLPstream) << 5) Or (CByte(GuardInterval) << 3) Or (CByte(TransmissionMode) << 1) Or OtherFrequencyFlag

                ' Bytes 7 to 10 are filled with &HFF and take no argument.
                tmpData(7) = &HFF
                tmpData(8) = &HFF
                tmpData(9) = &HFF
                tmpData(10) = &HFF

                Me._Data = tmpData

                ' Reloads the fields from the encoded bytes, so rounding, the forced priority bit
                ' and the forced LP code rate show in the properties.
                Me.SetValuesFromData(tmpData)
            End Sub

            Private Sub SetValuesFromData(ByVal data As Byte())

                ' Data needs at least 7 bytes, or this throws IndexOutOfRangeException. Bytes past
                ' index 6 are never read.
                ' The field counts 10 Hz steps; the value is in MHz, as the constructor takes it.
                Me._CenterFrequency = MyMath.FormatUInt32(data(0), data(1), data(2), data(3)) / 100000D
                ' Each field is masked, then shifted down. Byte 4 = &H2B gives bandwidth 1 (7
                ' MHz), priority 0, time slicing True and MPE-FEC False.
                Me._BandWidth = CType((data(4) And &HE0) >> 5, BandWidthEnum)
                Me._Priority = CType((data(4) And &H10) >> 4, PriorityEnum)
                Me._TimeSlicingIndicator = CBool(((data(4) And &H8) >> 3))
                Me._MpeFecIndicator = CBool(((data(4) And &H4) >> 2))
                Me._Constellation = CType((data(5) And &HC0) >> 6, ConstellationEnum)
                ' HierarchyInformation comes back as a raw 0-7 value with no enum.
                Me._HierarchyInformation = CByte((data(5) And &H38) >> 3)
                Me._CodeRateHPstream = CType((data(5) And &H7), CodeRate)
                Me._CodeRateLPstream = CType((data(6) And &HE0) >> 5, CodeRate)
                Me._GuardInterval = CType((data(6) And &H18) >> 3, GuardIntervalEnum)
                Me._TransmissionMode = CType((data(6) And &H6) >> 1, TransmissionModeEnum)
                Me._OtherFrequencyFlag = CByte(data(6) And &H1)
            End Sub

            ''' <summary>
            ''' Members equal the 3-bit field in byte 4. Values 4 to 7 have no name but still
            ''' convert.
            ''' </summary>
            Public Enum BandWidthEnum As Byte
                _8MHZ = 0
                _7MHz = 1
                _6MHz = 2
                _5MHz = 3
            End Enum

            ''' <summary>
            ''' A 2-bit field; value 3 has no name.
            ''' </summary>
            Public Enum ConstellationEnum As Byte
                QPSK = 0
                _16QAM = 1
                _64QAM = 2
            End Enum

            Public Enum PriorityEnum As Byte
                Low = 0
                High = 1
            End Enum

            ''' <summary>
            ''' A 3-bit field shared by the HP and LP rates; values 5 to 7 have no name.
            ''' </summary>
            Public Enum CodeRate As Byte
                _1_2 = 0
                _2_3 = 1
                _3_4 = 2
                _5_6 = 3
                _7_8 = 4
            End Enum

            Public Enum GuardIntervalEnum As Byte
                _1_32 = 0
                _1_16 = 1
                _1_8 = 2
                _1_4 = 3
            End Enum

            ''' <summary>
            ''' Members are field values, not ordered by size: 8k is 1 and 4k is 2. Value 3 has no
            ''' name.
            ''' </summary>
            Public Enum TransmissionModeEnum As Byte
                _2k = 0
                _8k = 1
                _4k = 2
            End Enum

        End Class

        ''' <summary>
        ''' Reads every field straight from Data on each access, keeping no decoded copy. Its only
        ''' constructor takes a ready payload.
        ''' </summary>
        <Serializable()> Public Class VideoStreamDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = &H2

            Public Sub New(ByVal Data As Byte())
                MyBase.New(DESCRIPTOR_TAG, Data)
            End Sub

            ''' <summary>
            ''' Byte 0 holds this flag in bit 7, frame rate code in bits 6-3, MPEG-1 only in bit 2,
            ''' constrained parameter in bit 1 and still picture in bit 0. An empty payload makes
            ''' every accessor throw.
            ''' </summary>
            Public ReadOnly Property MultipleFrameRateFlag() As Boolean
                Get
                    Return CBool(Me.Data(0) And &H80)
                End Get
            End Property

            Public ReadOnly Property FrameRateCode() As FrameRateCodes
                Get
                    ' Four bits give 16 codes, one per FrameRateCodes member. For byte 0 = &H1A:
                    ' (&H1A And &H78) >> 3 = 3, which is FR25. The constrained parameter flag is
                    ' set and the other flags are clear.
                    Return CType((Me.Data(0) And &H78) >> 3, FrameRateCodes)
                End Get
            End Property
            Public ReadOnly Property MPEG1OnlyFlag() As Boolean
                Get
                    Return CBool(Me.Data(0) And &H4)
                End Get
            End Property
            Public ReadOnly Property ConstrainedParameterFlag() As Boolean
                Get
                    Return CBool(Me.Data(0) And &H2)
                End Get
            End Property
            Public ReadOnly Property StillPictureFlag() As Boolean
                Get
                    Return CBool(Me.Data(0) And &H1)
                End Get
            End Property
            Public ReadOnly Property ProfileAndLevelIndication() As Byte
                Get
                    ' For a one-byte payload, the accessors below return 0, Reserved or False. Any
                    ' other length is read as if bytes 1 and 2 exist, so a two-byte payload makes
                    ' ChromaFormat and FrameRateExtensionFlag throw.
                    If Me.Data.Length = 1 Then Return 0 Else Return Me.Data(1)
                End Get
            End Property
            Public ReadOnly Property ChromaFormat() As ChromaFormats
                Get
                    ' Bits 7-6 of byte 2. Reserved, value 0, is also what a one-byte payload
                    ' returns.
                    If Me.Data.Length = 1 Then Return ChromaFormats.Reserved Else Return CType((Me.Data(2) And &HC0) >> 6, ChromaFormats)
                End Get
            End Property
            Public ReadOnly Property FrameRateExtensionFlag() As Boolean
                Get
                    If Me.Data.Length = 1 Then Return False Else Return CBool(Me.Data(2) And &H20)
                End Get
            End Property

            Public Enum FrameRateCodes As Byte
                Forbidden = 0
                FR23p976 = 1
                FR24 = 2
                FR25 = 3
                FR29p97 = 4
                FR30 = 5
                FR50 = 6
                FR59p94 = 7
                FR60 = 8
                Reserved1 = 9
                Reserved2 = 10
                Reserved3 = 11
                Reserved4 = 12
                Reserved5 = 13
                Reserved6 = 14
                Reserved7 = 15
            End Enum

            ''' <summary>
            ''' Integer-based, unlike the other enums. Value 0 stands both for a stored 0 and for a
            ''' payload with no byte 2.
            ''' </summary>
            Public Enum ChromaFormats As Integer
                Reserved = 0
                FC420 = 1
                CF422 = 2
                CF444 = 3
            End Enum

        End Class

    End Class

    <Serializable()> Partial Public Class Collections

        ''' <summary>
        ''' An ordered list of descriptors with lookup by tag and item-by-item cloning.
        ''' </summary>
        <Serializable()> Public Class DescriptorCollection
            Inherits CollectionBase
            Implements ICloneable

            Default Public ReadOnly Property Item(ByVal index As Integer) As Descriptors.Descriptor
                Get
                    Return CType(List(index), Descriptors.Descriptor)
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return List.Count
                End Get
            End Property

            ''' <summary>
            ''' Only Add raises DescriptorAdded; Insert, Remove and cloning change the list without
            ''' it. Adding through List runs CollectionBase validation, which rejects Nothing with
            ''' ArgumentNullException.
            ''' </summary>
            Public Sub Add(ByVal newDescriptor As Descriptors.Descriptor)
                List.Add(newDescriptor)
                RaiseEvent DescriptorAdded()
            End Sub
            Public Sub Insert(ByVal index As Integer, ByVal newDescriptor As Descriptors.Descriptor)
                List.Insert(index, newDescriptor)
            End Sub
            ''' <summary>
            ''' Through List, removing a descriptor that is not present throws ArgumentException.
            ''' </summary>
            Public Sub Remove(ByVal descriptor As Descriptors.Descriptor)
                List.Remove(descriptor)
            End Sub

            Public Event DescriptorAdded()

            ''' <summary>
            ''' A linear scan that returns the first descriptor with the tag, or Nothing when none
            ''' matches. Later descriptors with the same tag are never returned.
            ''' </summary>
            Public Function GetByTag(ByVal descTag As Byte) As Descriptors.Descriptor
                For Each desc As Descriptors.Descriptor In Me.InnerList
                    If desc.DescriptorTag = descTag Then Return desc
                Next
                Return Nothing
            End Function
            Public Overloads Function Clone() As DescriptorCollection
                Return DirectCast(IClone(), DescriptorCollection)
            End Function
            ''' <summary>
            ''' Types exposing an interface named ICloneable are copied through a late-bound Clone
            ''' call. Other types are passed with copy to Cloning.Clone, and copy is added. Items go
            ''' straight into InnerList, so the new collection raises no DescriptorAdded and starts
            ''' with no handlers.
            ''' </summary>
            Private Function IClone() As Object Implements System.ICloneable.Clone
                Dim output As New DescriptorCollection
                Dim copy
                For Each obj As Object In Me.InnerList
                    If obj.GetType.GetInterface("ICloneable") IsNot Nothing Then
                        output.InnerList.Add(obj.Clone)
                    Else
                        Cloning.Clone(obj, copy)
                        output.InnerList.Add(copy)
                    End If
                Next
                Return output
            End Function
        End Class

        ''' <summary>
        ''' Ghosts go straight into InnerList, so Add and Remove skip CollectionBase validation.
        ''' Removing an absent ghost does nothing.
        ''' </summary>
        <Serializable()> Public Class GhostCollection
            Inherits CollectionBase

            Default Public ReadOnly Property Item(ByVal index As Integer) As DTVStream.Ghost
                Get
                    Return DirectCast(InnerList(index), DTVStream.Ghost)
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return MyBase.Count
                End Get
            End Property

            Public Sub Add(ByVal item As DTVStream.Ghost)
                InnerList.Add(item)
            End Sub

            Public Enum SortingType
                Ascending
                Descending
            End Enum

            ''' <summary>
            ''' Sorts by PID by rebuilding every entry. For each sorted PID, the first ghost with
            ''' that PID supplies Rate and Tag to a new Ghost. PIDs 300, 100, 200 come out as 100,
            ''' 200, 300, or as 300, 200, 100 when descending. Two ghosts sharing a PID both come
            ''' out with the first one's rate and tag. Afterwards the collection holds new objects,
            ''' not the ones added.
            ''' </summary>
            Public Sub Sort(ByVal sortType As SortingType)
                Dim tmpRate As UInt32, tmpTag
                Dim PIDCol As New List(Of UInt16)
                For Each item As DTVStream.Ghost In Me.InnerList
                    PIDCol.Add(item.PID)
                Next
                PIDCol.Sort()
                If sortType = SortingType.Descending Then PIDCol.Reverse()
                Dim tmpGhostCol As New GhostCollection
                For Each PID As UInt16 In PIDCol
                    For Each item As DTVStream.Ghost In Me.InnerList
                        If item.PID = PID Then
                            tmpRate = item.Rate
                            tmpTag = item.Tag
                            Exit For
                        End If
                    Next
                    Dim tmpGhost As New DTVStream.Ghost(PID, tmpRate)
                    tmpGhost.Tag = tmpTag
                    tmpGhostCol.Add(tmpGhost)
                Next
                ' The old entries are dropped only after the new list is complete.
                Me.InnerList.Clear()
                Me.InnerList.AddRange(tmpGhostCol)
            End Sub

            Public Sub Remove(ByVal item As DTVStream.Ghost)
                InnerList.Remove(item)
            End Sub
        End Class

        <Serializable()> Public Class PMTCollection
            Inherits CollectionBase
            Implements ICloneable

            ''' <summary>
            ''' Indexed by UInt16, so only the first 65,536 entries can be reached here.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal index As UInt16) As MPEGTables.PMT
                Get
                    Return DirectCast(List(index), MPEGTables.PMT)
                End Get
            End Property
            ''' <summary>
            ''' CUShort throws OverflowException once the list holds more than 65,535 PMTs.
            ''' </summary>
            Public ReadOnly Property Count() As UInt16
                Get
                    Return CUShort(List.Count)
                End Get
            End Property

            ''' <summary>
            ''' Replaces the contents with one new PMT per PAT entry, in the same order, then copies
            ''' PID and program number by index. An empty array makes CUShort(-1) throw
            ''' OverflowException after the list has already been cleared.
            ''' </summary>
            Public Sub Initialize(ByVal AssociationTable As MPEGTables.PAT.ProgramAssociationCls())
                List.Clear()
                For i As UInt16 = 0 To CUShort(AssociationTable.Length - 1)
                    List.Add(New MPEGTables.PMT)
                Next
                For i As UInt16 = 0 To CUShort(AssociationTable.Length - 1)
                    ' List returns Object, so PID and ProgramNumber are set through late binding.
                    List(i).PID = AssociationTable(i).PID
                    List(i).ProgramNumber = AssociationTable(i).ProgramNumber
                Next
            End Sub

            Public Sub Add(ByVal newPMT As MPEGTables.PMT)
                List.Add(newPMT)
            End Sub
            Public Sub AddRange(ByVal newPMTs As PMTCollection)
                For Each pmt As MPEGTables.PMT In newPMTs
                    List.Add(pmt)
                Next
            End Sub

            Public Sub Insert(ByVal index As Integer, ByVal newPMT As MPEGTables.PMT)
                List.Insert(index, newPMT)
            End Sub

            ''' <summary>
            ''' A linear search that returns -1 when no PMT has the PID, including on an empty list.
            ''' </summary>
            Public Function GetFirstIndexByPID(ByVal PID As UInt16) As Integer
                If List.Count > 0 Then
                    For i As Integer = 0 To List.Count - 1
                        If List(i).PID = PID Then Return i
                    Next
                End If
                Return -1
            End Function
            ''' <summary>
            ''' Returns all matching indices in ascending order, or an empty array when none match.
            ''' </summary>
            Public Function GetIndicesByPID(ByVal PID As UInt16) As Integer()
                If List.Count > 0 Then
                    Dim tmpList As New List(Of Integer)
                    For i As Integer = 0 To List.Count - 1
                        If List(i).PID = PID Then tmpList.Add(i)
                    Next
                    Return tmpList.ToArray
                Else
                    Return New Integer() {}
                End If
            End Function
            Public Function GetFirstIndexByProgramN(ByVal progNumber As UInt16) As Integer
                If List.Count > 0 Then
                    For i As Integer = 0 To List.Count - 1
                        If List(i).ProgramNumber = progNumber Then Return i
                    Next
                End If
                Return -1
            End Function
            Public Function GetIndicesByProgramN(ByVal progNumber As UInt16) As Integer()
                If List.Count > 0 Then
                    Dim tmpList As New List(Of Integer)
                    For i As Integer = 0 To List.Count - 1
                        If List(i).ProgramNumber = progNumber Then tmpList.Add(i)
                    Next
                    Return tmpList.ToArray
                Else
                    Return New Integer() {}
                End If
            End Function

            ''' <summary>
            ''' Returns a new collection with the matching PMTs in their current order; it is empty
            ''' when none match.
            ''' </summary>
            Public Function GetByPID(ByVal PID As UInt16) As PMTCollection
                Dim PMTCol As New PMTCollection
                For Each PMT As MPEGTables.PMT In List
                    If PMT.PID = PID Then PMTCol.Add(PMT)
                Next
                Return PMTCol
            End Function
            Public Function GetByProgramN(ByVal ProgramNumber As UInt16) As PMTCollection
                Dim PMTCol As New PMTCollection
                For Each PMT As MPEGTables.PMT In List
                    If PMT.ProgramNumber = ProgramNumber Then PMTCol.Add(PMT)
                Next
                Return PMTCol
            End Function

            ''' <summary>
            ''' Through List, removing a PMT that is not in the collection throws ArgumentException.
            ''' </summary>
            Public Sub Remove(ByVal PMT As MPEGTables.PMT)
                List.Remove(PMT)
            End Sub
            Public Sub RemoveAt(ByVal index As Integer)
                List.RemoveAt(index)
            End Sub

            Public Function IndexOf(ByVal PMT As MPEGTables.PMT) As Integer
                Return List.IndexOf(PMT)
            End Function

            ''' <summary>
            ''' The mask keeps the low 13 bits of the value FormatUInt16 builds from bytes 1 and 2,
            ''' so results run from 0 to 8191. A packet shorter than three bytes throws
            ''' IndexOutOfRangeException.
            ''' </summary>
            Public Shared Function GetPID(ByVal Packet As Byte()) As UInt16
                Return MyMath.FormatUInt16(Packet(1), Packet(2)) And &H1FFFUS
            End Function

            ''' <summary>
            ''' Gathers packets PMT by PMT: each PMT's own packets first, then its AIT packet when
            ''' present. IncrementVersion is passed on to every PMT.
            ''' </summary>
            Public Function GetPackets(ByVal IncrementVersion As Boolean) As PacketCollection
                Dim PackCol As New PacketCollection
                For Each PMT As MPEGTables.PMT In List
                    PackCol.AddRange(PMT.GetPackets(IncrementVersion))
                    If PMT.AITPacket IsNot Nothing Then PackCol.Add(PMT.AITPacket)
                Next
                Return PackCol
            End Function

            ''' <summary>
            ''' Finds the first PMT matching program number, PID and PCR PID. Each program
            ''' definition of the argument must then be found in that PMT; extra definitions in the
            ''' stored PMT are allowed. That first match alone decides the result, so a later entry
            ''' with the same keys is never tried.
            ''' </summary>
            Public Function ProgramExists(ByVal PMT As MPEGTables.PMT) As Boolean
                For Each p As MPEGTables.PMT In List
                    If p.ProgramNumber = PMT.ProgramNumber AndAlso p.PID = PMT.PID AndAlso p.PCR.PID = PMT.PCR.PID Then
                        For Each pd As MPEGTables.PMT.ProgramDefinition In PMT.ProgramDefinitions
                            If Not p.ProgramDefinitions.ElementaryExists(pd) Then Return False
                        Next
                        Return True
                    End If
                Next
                Return False
            End Function

            Public Overloads Function Clone() As PMTCollection
                Return DirectCast(IClone(), PMTCollection)
            End Function
            ''' <summary>
            ''' Each PMT is copied through its own Clone and added via InnerList, bypassing
            ''' validation.
            ''' </summary>
            Private Function IClone() As Object Implements System.ICloneable.Clone
                Dim newPMTCol As New PMTCollection
                For Each PMT As MPEGTables.PMT In Me.InnerList
                    newPMTCol.InnerList.Add(PMT.Clone)
                Next
                Return newPMTCol
            End Function
        End Class

        <Serializable()> Partial Public Class PacketCollection
            Inherits CollectionBase

            Default Public ReadOnly Property Item(ByVal index As Integer) As Packet
                Get
                    Return DirectCast(List(index), Packet)
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return List.Count
                End Get
            End Property

            ''' <summary>
            ''' Add goes through List, so Nothing is rejected with ArgumentNullException. RemoveAt
            ''' throws ArgumentOutOfRangeException for an index outside 0 to Count - 1.
            ''' </summary>
            Public Sub Add(ByVal packet As Packet)
                List.Add(packet)
            End Sub
            Public Sub RemoveAt(ByVal index As Integer)
                List.RemoveAt(index)
            End Sub

        End Class

    End Class

End Class
