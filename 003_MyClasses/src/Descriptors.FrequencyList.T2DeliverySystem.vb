' Descriptor classes here convert between typed fields and the raw payload kept in the inherited
' _Data field. The frequency-list descriptor and both T2 delivery system constructors build their
' payload bytes directly. The T2 parser fills the fields and cells, and the CellAdded event of its
' WithEvents cell collection rebuilds _Data after every Add. The application signalling descriptor
' works the same way through ItemAdded. Service location elements raise PropertyChanged from each
' setter, and their collection can forward that as CollectionChanged.
Partial Public Class DTVStream
    Partial Public Class Descriptors
        Partial Public Class ServiceLocationDescriptor
            Inherits Descriptor

            Partial Public Class ServiceLocationElementCollection
                Inherits CollectionBase
                ''' <summary>
                ''' Raised only from Item_PropertyChanged, so it carries no detail about which
                ''' element or property changed.
                ''' </summary>
                Friend Event CollectionChanged As CollectionChangedEventHandler

                ''' <summary>
                ''' Its empty parameter list matches ServiceLocationElement.PropertyChanged, so it
                ''' can be attached to that event with AddHandler and re-raise it for the whole
                ''' collection.
                ''' </summary>
                Private Sub Item_PropertyChanged()
                    RaiseEvent CollectionChanged()
                End Sub

                ''' <summary>
                ''' Has no parameters, so handlers learn only that something changed and must
                ''' re-read the items.
                ''' </summary>
                Friend Delegate Sub CollectionChangedEventHandler()
            End Class

            ''' <summary>
            ''' Each setter stores the new value before raising PropertyChanged, so a handler
            ''' reading the property sees the updated value.
            ''' </summary>
            Public Class ServiceLocationElement
                Private _StreamType As Byte
                Private _ElementaryPID As UShort
                ''' <summary>
                ''' Sized to three characters, indices 0 to 2.
                ''' </summary>
                Private _ISO639LanguageCode(0 To 2) As Char
                Friend Event PropertyChanged()

                Public Property StreamType As Byte
                    Get
                        Return _StreamType
                    End Get
                    Set(value As Byte)
                        _StreamType = value
                        RaiseEvent PropertyChanged()
                    End Set
                End Property

                Public Property ElementaryPID As UShort
                    Get
                        Return _ElementaryPID
                    End Get
                    Set(value As UShort)
                        _ElementaryPID = value
                        RaiseEvent PropertyChanged()
                    End Set
                End Property

                Public Property ISO639LanguageCode As Char()
                    Get
                        Return _ISO639LanguageCode
                    End Get
                    Set(value As Char())
                        ' The array reference is stored as given, with no length check. Changing
                        ' elements through the returned array changes this element without raising
                        ' PropertyChanged.
                        _ISO639LanguageCode = value
                        RaiseEvent PropertyChanged()
                    End Set
                End Property
            End Class
        End Class
        Public Class FrequencyListDescriptor
            Inherits Descriptor
            Public Const DESCRIPTOR_TAG As Byte = &H62     '98
            Public Enum FLCodingType As Byte
                NotDefined = 0
                Satellite = 1
                Cable = 2
                Terrestrial = 3
            End Enum
            ''' <summary>
            ''' These fields are set only by the value constructor, which also encodes them into
            ''' _Data.
            ''' </summary>
            Private _CodingType As FLCodingType
            Private _CenterFrequency() As UInteger


            Public Sub New(Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
            End Sub
            Public Sub New(CodingType As FLCodingType, CenterFreq() As UInteger)
                MyBase.New(DESCRIPTOR_TAG, {})
                _CodingType = CodingType
                _CenterFrequency = CenterFreq
                ' One coding-type byte plus four bytes per frequency. Two frequencies give 1 + 8 =
                ' 9 bytes (indices 0 to 8), and an empty array gives a single byte.
                Dim lData(0 To 1 + _CenterFrequency.Length * 4 - 1) As Byte
                ' The coding type fills the low two bits and Or &HFC sets the upper six.
                ' Terrestrial (3) becomes &HFF and Cable (2) becomes &HFE.
                lData(0) = CByte(_CodingType) Or &HFC
                Dim pos As Integer = 1
                For i As Integer = 0 To CenterFreq.Length - 1
                    ' Each frequency takes four consecutive bytes, written with index arguments 3,
                    ' 2, 1, 0 in that order, the same order SetDataFromValues uses for T2 cell
                    ' frequencies.
                    lData(pos) = GetBytesFromUInt32(_CenterFrequency(i), 3)
                    lData(pos + 1) = GetBytesFromUInt32(_CenterFrequency(i), 2)
                    lData(pos + 2) = GetBytesFromUInt32(_CenterFrequency(i), 1)
                    lData(pos + 3) = GetBytesFromUInt32(_CenterFrequency(i), 0)
                    pos += 4
                Next
                ' The base constructor received an empty array, so the finished buffer replaces it
                ' here.
                _Data = lData
            End Sub
        End Class
        Public Class T2DeliverySystemDescriptor
            Inherits Descriptor
            Public Const DESCRIPTOR_TAG As Byte = &H7F     '127
            ''' <summary>
            ''' Written as the first payload byte by every constructor and by SetDataFromValues; the
            ''' parser skips it.
            ''' </summary>
            Public Const DESCRIPTOR_TAG_EXTENSION As Integer = &H4
            Private _PlpId As Byte
            Private _T2SystemId As UShort
            ''' <summary>
            ''' While SisoMiso stays Undefined, SetDataFromValues writes only the four-byte short
            ''' form, so added cells are left out of _Data.
            ''' </summary>
            Private _SisoMiso As T2SisoMiso = T2SisoMiso.Undefined
            Private _Bandwidth As T2Bandwidth = T2Bandwidth.Undefined
            Private _GuardInterval As T2GuardInterval = T2GuardInterval.Undefined
            Private _TransmissionMode As T2TransmissionMode = T2TransmissionMode.Undefined
            Private _OtherFrequencyFlag As Byte
            Private _TfsFlag As Byte
            ''' <summary>
            ''' WithEvents lets _Cells_CellAdded handle CellAdded and rebuild _Data whenever a cell
            ''' is added.
            ''' </summary>
            Private WithEvents _Cells As New T2CellCollection
            Public ReadOnly Property PlpId As Byte
                Get
                    Return _PlpId
                End Get
            End Property
            Public ReadOnly Property T2SystemId As UShort
                Get
                    Return _T2SystemId
                End Get
            End Property
            Public ReadOnly Property SisoMiso As T2SisoMiso
                Get
                    Return _SisoMiso
                End Get
            End Property
            Public ReadOnly Property Bandwidth As T2Bandwidth
                Get
                    Return _Bandwidth
                End Get
            End Property
            Public ReadOnly Property GuardInterval As T2GuardInterval
                Get
                    Return _GuardInterval
                End Get
            End Property
            Public ReadOnly Property TransmissionMode As T2TransmissionMode
                Get
                    Return _TransmissionMode
                End Get
            End Property
            ''' <summary>
            ''' Besagt, ob zusätzlich auf anderen Frequenzen Dienste angeboten werden.
            ''' </summary>
            Public ReadOnly Property OtherFrequencyFlag As Byte
                Get
                    Return _OtherFrequencyFlag
                End Get
            End Property
            Public ReadOnly Property TfsFlag As Byte
                Get
                    Return _TfsFlag
                End Get
            End Property
            Public ReadOnly Property Cells As T2CellCollection
                Get
                    Return _Cells
                End Get
            End Property
            ''' <summary>
            ''' Needs at least 4 bytes (index 3 is read) and, if longer than 4, at least 6; shorter
            ''' input throws IndexOutOfRangeException.
            ''' </summary>
            Public Sub New(Data() As Byte)
                MyBase.New(T2DeliverySystemDescriptor.DESCRIPTOR_TAG, Data)
                SetValuesFromData(Data)
            End Sub
            ''' <summary>
            ''' Builds the four-byte short form, then parses it back so the properties match. The
            ''' extended fields stay Undefined and the flags stay 0.
            ''' </summary>
            Public Sub New(PlpId As Byte, T2SystemId As UShort)
                MyBase.New(T2DeliverySystemDescriptor.DESCRIPTOR_TAG, {})
                Dim data(0 To 3) As Byte
                data(0) = T2DeliverySystemDescriptor.DESCRIPTOR_TAG_EXTENSION
                data(1) = PlpId
                data(2) = GetBytesFromUInt16(T2SystemId, True)
                data(3) = GetBytesFromUInt16(T2SystemId, False)
                _Data = data
                Me.SetValuesFromData(data)
            End Sub
            Public Sub New(PlpId As Byte, T2SystemId As UShort, SisoMiso As T2SisoMiso, Bandwidth As T2Bandwidth, GuardInterval As T2GuardInterval, TransmissionMode As T2TransmissionMode, OtherFrequencyFlag As Byte, TfsFlag As Byte)
                MyBase.New(T2DeliverySystemDescriptor.DESCRIPTOR_TAG, {})
                Dim data(0 To 5) As Byte
                data(0) = T2DeliverySystemDescriptor.DESCRIPTOR_TAG_EXTENSION
                data(1) = PlpId
                data(2) = GetBytesFromUInt16(T2SystemId, True)
                data(3) = GetBytesFromUInt16(T2SystemId, False)
                ' SisoMiso goes in bits 6–7, bandwidth in bits 2–5, and the low two bits are set
                ' to 1. MISO (1) with B_7MHz (1) gives 64 + 4 + 3 = 71 (&H47).
                data(4) = (SisoMiso << 6) Or (Bandwidth << 2) Or 3
                ' Guard interval in bits 5–7, transmission mode in bits 2–4, other-frequency flag
                ' in bit 1, TFS in bit 0. The flags are Or-ed in unmasked, so they must be 0 or 1.
                ' GI_1d8 (2), TM_32k (5), flag 1 and TFS 0 give 64 + 20 + 2 = 86 (&H56).
                data(5) = (GuardInterval << 5) Or (TransmissionMode << 2) Or (OtherFrequencyFlag << 1) Or TfsFlag
                _Data = data
                ' With no cells yet the payload is exactly 6 bytes, so the parser's cell loop does
                ' not run.
                Me.SetValuesFromData(data)
            End Sub
            ''' <summary>
            ''' Reverses the constructors' bit layout. From &amp;H47, SisoMiso is (&amp;H47 And
            ''' &amp;HC0) &gt;&gt; 6 = 1 and bandwidth is (&amp;H47 And &amp;H3C) &gt;&gt; 2 = 1;
            ''' the two filler bits are ignored.
            ''' </summary>
            Private Sub SetValuesFromData(data() As Byte)
                _PlpId = data(1)
                _T2SystemId = FormatUInt16(data(2), data(3))
                ' A payload longer than 4 bytes is taken to carry both flag bytes.
                If data.Length > 4 Then
                    _SisoMiso = CType((data(4) And &HC0) >> 6, T2SisoMiso)
                    _Bandwidth = CType((data(4) And &H3C) >> 2, T2Bandwidth)
                    _GuardInterval = CType((data(5) And &HE0) >> 5, T2GuardInterval)
                    _TransmissionMode = CType((data(5) And &H1C) >> 2, T2TransmissionMode)
                    _OtherFrequencyFlag = CByte((data(5) And &H2) >> 1)
                    _TfsFlag = CByte(data(5) And &H1)
                    ' The cells follow; each Add rebuilds _Data from the cells read so far.
                    Dim pos As Integer = 6
                    Do While pos < data.Length
                        ' Each cell is parsed from a copy of all remaining bytes, so it reads only
                        ' its own leading part.
                        Dim cell As New T2Cell(data.Skip(pos).ToArray(), _TfsFlag = 1)
                        ' Advances past the cell: 2 bytes of cell id, 1 length byte only when TFS
                        ' is 1, 4 per frequency, 1 sub-cell length byte and the sub-cell bytes.
                        ' With TFS, two frequencies and a sub-cell length of 10, that is 2 + 1 + 8
                        ' + 1 + 10 = 22.
                        pos += 2 + _TfsFlag + cell.CenterFrequency.Length * 4 + 1 + cell.SubCellInfoLoopLength
                        ' Add raises CellAdded, so _Data is rewritten once per parsed cell.
                        _Cells.Add(cell)
                    Loop
                End If
            End Sub
            ''' <summary>
            ''' Rewrites _Data entirely from the fields. Array.Resize to 4 keeps the first four
            ''' bytes and drops the rest before they are overwritten.
            ''' </summary>
            Private Sub SetDataFromValues()
                Array.Resize(Of Byte)(_Data, 4)
                _Data(0) = DESCRIPTOR_TAG_EXTENSION
                _Data(1) = _PlpId
                _Data(2) = GetBytesFromUInt16(_T2SystemId, True)
                _Data(3) = GetBytesFromUInt16(_T2SystemId, False)
                If _SisoMiso <> T2SisoMiso.Undefined Then
                    ' From here on, every block grows the array first and then writes at idx, so
                    ' idx equals _Data.Length at the start of each block.
                    Array.Resize(Of Byte)(_Data, _Data.Length + 2)
                    _Data(4) = CByte((_SisoMiso << 6) Or (_Bandwidth << 2) Or 3)
                    _Data(5) = CByte((_GuardInterval << 5) Or (_TransmissionMode << 2) Or (_OtherFrequencyFlag << 1) Or _TfsFlag)
                    Dim idx As Integer = 6
                    For Each cell As T2Cell In _Cells
                        Array.Resize(Of Byte)(_Data, _Data.Length + 2)
                        ' The two cell-id bytes come from GetBytesFromUInt16 with True then False,
                        ' the order FormatUInt16 reads them back in.
                        _Data(idx) = GetBytesFromUInt16(cell.CellId, True)
                        _Data(idx + 1) = GetBytesFromUInt16(cell.CellId, False)
                        idx = idx + 2
                        ' The frequency-loop length byte, 4 bytes per frequency, is written only
                        ' when the TFS flag is set, and at most 63 frequencies fit in it. One cell
                        ' with two frequencies and no sub-cells adds 2 + 1 + 8 + 1 = 12 bytes, for
                        ' 18 in all.
                        If _TfsFlag = 1 Then
                            Array.Resize(Of Byte)(_Data, _Data.Length + 1)
                            _Data(idx) = CByte(cell.CenterFrequency.Length * 4)
                            idx += 1
                        End If
                        For Each cf As UInteger In cell.CenterFrequency
                            Array.Resize(Of Byte)(_Data, _Data.Length + 4)
                            _Data(idx) = GetBytesFromUInt32(cf, 3)
                            _Data(idx + 1) = GetBytesFromUInt32(cf, 2)
                            _Data(idx + 2) = GetBytesFromUInt32(cf, 1)
                            _Data(idx + 3) = GetBytesFromUInt32(cf, 0)
                            idx += 4
                        Next
                        Array.Resize(Of Byte)(_Data, _Data.Length + 1)
                        ' Each sub-cell is 5 bytes, so at most 51 sub-cells fit before CByte
                        ' overflows (52 × 5 = 260). The length byte goes at the end of the buffer
                        ' and the sub-cells follow it, so the next cell starts after them.
                        _Data(_Data.Length - 1) = CByte(cell.SubCells.Count * 5)
                        ' Steps past the sub-cell length byte, keeping idx equal to the buffer
                        ' length.
                        idx += 1
                        For Each sc As T2Cell.T2SubCell In cell.SubCells
                            Array.Resize(Of Byte)(_Data, _Data.Length + 5)
                            _Data(idx) = sc.CellIdExtension
                            ' The four frequency bytes land at idx + 1 to idx + 4, after the
                            ' extension byte; T2Cell's parser reads them in that order with
                            ' FormatUInt32.
                            Array.Copy(BigEndianBitConverter.GetBytes(sc.TransponserFrequency), 0, _Data, idx + 1, 4)
                            idx += 5
                        Next
                    Next
                End If
            End Sub

            ''' <summary>
            ''' Handles every Add, whether from parsing or from outside code, by rebuilding the
            ''' whole payload.
            ''' </summary>
            Private Sub _Cells_CellAdded() Handles _Cells.CellAdded
                SetDataFromValues()
            End Sub

            ''' <summary>
            ''' Only Add raises CellAdded. Removing cells with inherited members such as RemoveAt or
            ''' Clear leaves _Data unchanged.
            ''' </summary>
            Public Class T2CellCollection
                Inherits CollectionBase
                Public Event CellAdded()
                Public Sub New()
                    MyBase.New()
                End Sub
                Default Public ReadOnly Property Cell(index As Integer) As T2Cell
                    Get
                        Return CType(Me.InnerList.Item(index), T2Cell)
                    End Get
                End Property
                Public Shadows ReadOnly Property Count As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property
                Public Sub Add(cell As T2Cell)
                    ' The cell is stored before the event is raised, so the handler already sees
                    ' it when it rebuilds _Data.
                    Me.InnerList.Add(cell)
                    RaiseEvent CellAdded()
                End Sub
            End Class
            Public Class T2Cell
                Private _CellId As UShort
                ''' <summary>
                ''' Starts as an empty array, so the parser can size it with Array.Resize.
                ''' </summary>
                Private _CenterFrequency() As UInteger = New UInteger() {}
                Private _SubCellInfoLoopLength As Byte
                Private _SubCells As New Generic.List(Of T2SubCell)

                Public ReadOnly Property CellId As UShort
                    Get
                        Return _CellId
                    End Get
                End Property

                Public ReadOnly Property CenterFrequency As UInteger()
                    Get
                        Return _CenterFrequency
                    End Get
                End Property

                Public ReadOnly Property SubCellInfoLoopLength As Byte
                    Get
                        Return _SubCellInfoLoopLength
                    End Get
                End Property

                Public ReadOnly Property SubCells As Generic.List(Of T2SubCell)
                    Get
                        Return _SubCells
                    End Get
                End Property

                ''' <summary>
                ''' Leaves SubCellInfoLoopLength at 0 and SubCells empty, so this cell writes a zero
                ''' sub-cell length byte.
                ''' </summary>
                Public Sub New(CellId As UShort, CenterFrequency As UInteger)
                    _CellId = CellId
                    ' One frequency; the frequency-loop length byte is written only with the TFS flag.
                    Array.Resize(Of UInteger)(_CenterFrequency, 1)
                    _CenterFrequency(0) = CenterFrequency
                End Sub
                ''' <summary>
                ''' data begins at this cell's first byte and may run on into later cells; only the
                ''' bytes this cell describes are read.
                ''' </summary>
                Public Sub New(data() As Byte, TfsFlag As Boolean)
                    _CellId = FormatUInt16(data(0), data(1))
                    Dim pos As Integer = 2
                    If TfsFlag = True Then
                        Dim FrequencyLoopLength As Byte = data(2)
                        ' The loop length counts bytes, so the frequency count is length \ 4. A
                        ' length of 8 gives two frequencies, 0 gives none, and any remainder is
                        ' dropped.
                        Array.Resize(Of UInteger)(_CenterFrequency, FrequencyLoopLength \ 4)
                        pos = 3
                    Else
                        ' Without TFS there is no length byte and exactly one frequency follows
                        ' the cell id.
                        Array.Resize(Of UInteger)(_CenterFrequency, 1)
                    End If
                    For i As Integer = 0 To _CenterFrequency.Length - 1
                        _CenterFrequency(i) = FormatUInt32(data(pos), data(pos + 1), data(pos + 2), data(pos + 3))
                        pos += 4
                    Next
                    _SubCellInfoLoopLength = data(pos)
                    ' Steps through the sub-cell bytes five at a time. A length of 10 with pos =
                    ' 11 reads at k = 12 and 17; a length of 0 reads nothing.
                    For k As Integer = pos + 1 To pos + _SubCellInfoLoopLength - 1 Step 5
                        _SubCells.Add(New T2SubCell With {.CellIdExtension = data(k), .TransponserFrequency = FormatUInt32(data(k + 1), data(k + 2), data(k + 3), data(k + 4))})
                    Next
                End Sub
                Public Structure T2SubCell
                    Public CellIdExtension As Byte
                    Public TransponserFrequency As UInteger
                End Structure
            End Class
            ''' <summary>
            ''' Except for Undefined (-1), each value is the code stored in its bit field: two bits
            ''' for SisoMiso, four for bandwidth, three for guard interval and transmission mode.
            ''' </summary>
            Public Enum T2SisoMiso
                Undefined = -1
                SISO = 0
                MISO = 1
            End Enum
            Public Enum T2Bandwidth
                Undefined = -1
                B_8MHz = 0
                B_7MHz = 1
                B_6MHz = 2
                B_5MHz = 3
                B_10MHz = 4
                B_1p712MHz = 5
            End Enum
            Public Enum T2GuardInterval
                Undefined = -1
                GI_1d32 = 0
                GI_1d16 = 1
                GI_1d8 = 2
                GI_1d4 = 3
                GI_1d128 = 4
                GI_19d128 = 5
                GI_19d256 = 6
            End Enum
            Public Enum T2TransmissionMode
                Undefined = -1
                TM_2k = 0
                TM_8k = 1
                TM_4k = 2
                TM_1k = 3
                TM_16k = 4
                TM_32k = 5
            End Enum
        End Class
        <Serializable()>
        Public Class ApplicationSignallingDescriptor
            Inherits Descriptor
            Public Const DESCRIPTOR_TAG As Byte = &H6F     '111
            ''' <summary>
            ''' WithEvents lets ItemAdded rebuild _Data after each application is added.
            ''' </summary>
            Private WithEvents _Applications As New ApplicationInformationCollection
            Public ReadOnly Property Applications As ApplicationInformationCollection
                Get
                    Return _Applications
                End Get
            End Property

            Public Sub New(Data() As Byte)
                MyBase.New(ApplicationSignallingDescriptor.DESCRIPTOR_TAG, Data)
                ' Each application takes 3 bytes, so a 6-byte payload is read at pos 0 and 3. A
                ' length that is not a multiple of 3 reads past the end and throws.
                For pos As Integer = 0 To Data.Length - 1 Step 3
                    Dim ApplicationType As UShort = FormatUInt16(Data(pos), Data(pos + 1))
                    ' Only the low five bits are kept as the version. Each Add below rebuilds
                    ' _Data, so the top three bits are written back as 1.
                    Dim AITVersionNumber As Byte = Data(pos + 2) And &H1F
                    _Applications.Add(New ApplicationInformation(ApplicationType, AITVersionNumber))
                Next
            End Sub
            '_______________________________________________________________________________________
            Public Sub New()

                MyBase.New(ApplicationSignallingDescriptor.DESCRIPTOR_TAG, {})
            End Sub
            ''' <summary>
            ''' Rebuilds three bytes per application. Version 5 is written as 5 Or &amp;HE0 =
            ''' &amp;HE5; version 40 (&amp;H28) becomes &amp;HE8 and reads back as 8, so only five
            ''' bits survive.
            ''' </summary>
            Private Sub ItemAdded() Handles _Applications.ItemAdded
                Dim Data(0 To _Applications.Count * 3 - 1) As Byte
                For p As Integer = 0 To _Applications.Count - 1
                    Data(p * 3) = GetBytesFromUInt16(_Applications(p).ApplicationType, True)
                    Data(p * 3 + 1) = GetBytesFromUInt16(_Applications(p).ApplicationType, False)
                    Data(p * 3 + 2) = CByte(_Applications(p).AITVersionNumber Or &HE0)
                Next
                _Data = Data
            End Sub
            <Serializable>
            Public Class ApplicationInformationCollection
                Inherits System.Collections.CollectionBase
                Public Event ItemAdded()
                '_______________________________________________________________________________________
                Public Sub Add(AppInfo As ApplicationInformation)
                    ' Adds through List, so CollectionBase's insert hooks run before ItemAdded is
                    ' raised.
                    Me.List.Add(AppInfo)
                    RaiseEvent ItemAdded()
                End Sub
                '_______________________________________________________________________________________
                Default Public ReadOnly Property Item(ByVal Index As Integer) As ApplicationInformation
                    Get
                        Return CType(Me.List.Item(Index), ApplicationInformation)
                    End Get
                End Property
                '_______________________________________________________________________________________
                Public ReadOnly Property Count() As Integer
                    Get
                        Return Me.List.Count
                    End Get
                End Property
            End Class
            <Serializable()>
            Public Class ApplicationInformation
                ''' <summary>
                ''' Set only in the constructor, so an application's values can't change after it is
                ''' added.
                ''' </summary>
                Private lApplicationType As UShort
                Private lAITVersionNumber As Byte
                Public Sub New(ApplicationType As UShort, AITVersionNumber As Byte)
                    lApplicationType = ApplicationType
                    lAITVersionNumber = AITVersionNumber
                End Sub
                Public ReadOnly Property ApplicationType As UShort
                    Get
                        Return lApplicationType
                    End Get
                End Property
                Public ReadOnly Property AITVersionNumber As Byte
                    Get
                        Return lAITVersionNumber
                    End Get
                End Property
            End Class
        End Class
        <Serializable()>
        Partial Public Class AssociationTagDescriptor
            Inherits Descriptor
            ''' <summary>
            ''' Unlike the other tags here, this value is written in decimal.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = 20

            Private lAssociationTag As UShort
            Private lUse As UShort
            Private lTransactionId As UInteger
            Private lTimeout As UInteger
        End Class
    End Class
End Class
