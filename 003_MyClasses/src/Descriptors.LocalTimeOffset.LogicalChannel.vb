' Each nested class turns the payload bytes of one descriptor kind into typed values. Through its
' other constructors or property setters, it writes typed values back into the _Data buffer it
' inherits from Descriptor, at fixed byte offsets. Multi-byte numbers go through the MyMath
' helpers, and the local time offset class reads and writes BCD times and MJD dates. In the
' logical channel class, a change to a Service raises an event on the ServiceCollection. The
' descriptor handles that event by rebuilding its whole payload, so _Data follows the collection
' rather than being edited in place.
Partial Public Class DTVStream
    Partial Public Class Descriptors
        Partial Public Class AssociationTagDescriptor
            Inherits Descriptor

            ''' <summary>
            ''' Read from payload bytes 0-1 by the byte-array constructor, or taken from the
            ''' argument by the other constructors.
            ''' </summary>
            Public ReadOnly Property AssociationTag() As UInt16
                Get
                    Return lAssociationTag
                End Get
            End Property

            ''' <summary>
            ''' Payload bytes 2-3; it decides how SelectorLength and the constructors treat the
            ''' selector that follows the five header bytes.
            ''' </summary>
            Public ReadOnly Property Use() As UInt16
                Get
                    Return lUse
                End Get
            End Property

            ''' <summary>
            ''' Holds the selector bytes that follow the five-byte header. It starts empty, so
            ''' SelectorLength and PrivateDataBytes see length 0 until a constructor sets it.
            ''' </summary>
            Private lSelectorBytes() As Byte = New Byte() {}
            Public ReadOnly Property SelectorLength() As Byte
                Get
                    ' Use 0 and 1 give fixed lengths of 8 and 0 without looking at the stored
                    ' selector, so a parsed payload with Use 0 reports 8 even if its byte 4 says
                    ' otherwise. Only other Use values report the stored length.
                    If lUse = 0 Then
                        Return 8
                    ElseIf lUse = 1 Then
                        Return 0
                    Else
                        Return CByte(lSelectorBytes.Length)
                    End If
                End Get
            End Property

            Public ReadOnly Property TransactionId() As UInt32
                Get
                    Return lTransactionId
                End Get
            End Property

            Public ReadOnly Property Timeout() As UInt32
                Get
                    Return lTimeout
                End Get
            End Property

            Public ReadOnly Property PrivateDataBytes() As Byte()
                Get
                    ' Everything after the header and the stored selector is private data: a
                    ' 15-byte payload with an 8-byte selector gives 15 - 5 - 8 = 2 bytes copied
                    ' from offset 13. It uses the stored selector's length, not the Use-based
                    ' SelectorLength.
                    Dim Bytes() As Byte = New Byte(_Data.Length - 5 - 1 - lSelectorBytes.Length) {}
                    System.Array.Copy(_Data, 5 + lSelectorBytes.Length, Bytes, 0, Bytes.Length)
                    Return Bytes
                End Get
            End Property

            Public Sub New(Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)

                ' The payload needs at least five bytes: the tag, Use, then the selector length in
                ' byte 4.
                lAssociationTag = MyMath.FormatUInt16(Data(0), Data(1))
                lUse = MyMath.FormatUInt16(Data(2), Data(3))
                ' Take stops at the end of the array, so a byte 4 larger than the bytes left
                ' yields a shorter selector instead of an error.
                lSelectorBytes = Data.Skip(5).Take(Data(4)).ToArray()
                ' With Use 0 the selector holds the transaction id and the timeout, so the payload
                ' must then reach byte 12.
                If lUse = 0 Then
                    lTransactionId = MyMath.FormatUInt32(Data(5), Data(6), Data(7), Data(8))
                    lTimeout = MyMath.FormatUInt32(Data(9), Data(10), Data(11), Data(12))
                End If
            End Sub

            Public Sub New(AssociationTag As UInt16)
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})

                Me.lAssociationTag = AssociationTag
                lUse = &H1
                ' Five bytes: the tag, Use 0x0001 in bytes 2-3 and a zero selector length, so
                ' PrivateDataBytes comes out empty.
                ReDim Preserve _Data(4)
                _Data(0) = MyMath.GetBytesFromUInt16(lAssociationTag, True)
                _Data(1) = MyMath.GetBytesFromUInt16(lAssociationTag, False)
                _Data(2) = 0
                _Data(3) = 1
                _Data(4) = 0
            End Sub

            Public Sub New(AssociationTag As UInt16, TransactionId As UInt32, Timeout As UInt32)
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})

                Me.lAssociationTag = AssociationTag
                lUse = &H0
                lTransactionId = TransactionId
                lTimeout = Timeout
                ' Thirteen bytes: five of header and an eight-byte selector made of the
                ' transaction id and the timeout, each written from byte index 3 down to 0.
                ReDim Preserve _Data(12)
                _Data(0) = MyMath.GetBytesFromUInt16(lAssociationTag, True)
                _Data(1) = MyMath.GetBytesFromUInt16(lAssociationTag, False)
                _Data(2) = 0
                _Data(3) = 0
                _Data(4) = 8

                _Data(5) = MyMath.GetBytesFromUInt32(lTransactionId, 3)
                _Data(6) = MyMath.GetBytesFromUInt32(lTransactionId, 2)
                _Data(7) = MyMath.GetBytesFromUInt32(lTransactionId, 1)
                _Data(8) = MyMath.GetBytesFromUInt32(lTransactionId, 0)

                _Data(9) = MyMath.GetBytesFromUInt32(lTimeout, 3)
                _Data(10) = MyMath.GetBytesFromUInt32(lTimeout, 2)
                _Data(11) = MyMath.GetBytesFromUInt32(lTimeout, 1)
                _Data(12) = MyMath.GetBytesFromUInt32(lTimeout, 0)
                ' Taking the selector from the written buffer keeps lSelectorBytes at 8 bytes, so
                ' PrivateDataBytes returns 13 - 5 - 8 = 0 bytes.
                lSelectorBytes = _Data.Skip(5).ToArray()
            End Sub

            Public Sub New(AssociationTag As UInt16, Use As UInt16, SelectorBytes() As Byte)
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})

                Me.lAssociationTag = AssociationTag
                Me.lUse = Use
                Me.lSelectorBytes = SelectorBytes
                ' The 5 header bytes, then the selector bytes.
                ReDim Preserve _Data(4 + SelectorBytes.Length)
                _Data(0) = MyMath.GetBytesFromUInt16(lAssociationTag, True)
                _Data(1) = MyMath.GetBytesFromUInt16(lAssociationTag, False)
                _Data(2) = MyMath.GetBytesFromUInt16(lUse, True)
                _Data(3) = MyMath.GetBytesFromUInt16(lUse, False)
                ' Byte 4 can only hold 0-255, and CByte throws OverflowException for a longer
                ' selector.
                _Data(4) = CByte(SelectorBytes.Length)
                SelectorBytes.CopyTo(_Data, 5)
            End Sub
        End Class

        <System.Serializable>
        Public Class CAIdentifierDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = 83

            ''' <summary>
            ''' One entry per two payload bytes, in payload order; duplicates are kept.
            ''' </summary>
            Private _CASystemIds As List(Of UInt16)
            Public ReadOnly Property CASystemIds() As List(Of UInt16)
                Get
                    Return _CASystemIds
                End Get
            End Property

            Public Sub New(Data() As Byte)
                MyBase.New(CAIdentifierDescriptor.DESCRIPTOR_TAG, Data)

                _CASystemIds = New List(Of UInt16)

                ' Data must have an even length: with an odd length the last step reads Data(i +
                ' 1) past the end and throws. An empty payload gives an empty list.
                For i As Integer = 0 To Data.Length - 1 Step 2
                    _CASystemIds.Add(MyMath.FormatUInt16(Data(i), Data(i + 1)))
                Next
            End Sub
        End Class

        <System.Serializable>
        Public Class CarouselIdentifierDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = 19

            Private _CarouselId As UInt32
            Public ReadOnly Property CarouselId() As UInt32
                Get
                    Return _CarouselId
                End Get
            End Property

            Private _FormatId As Byte
            Public ReadOnly Property FormatId() As Byte
                Get
                    Return _FormatId
                End Get
            End Property

            Public ReadOnly Property PrivateDataBytes() As Byte()
                Get
                    ' With FormatId 0 no private data is returned, even if the payload has bytes
                    ' after offset 4. Otherwise the bytes from offset 5 up to DescriptorLength are
                    ' copied.
                    If _FormatId = 0 Then
                        Return {}
                    Else
                        Dim Bytes(DescriptorLength - 5 - 1) As Byte
                        Array.Copy(_Data, 5, Bytes, 0, Bytes.Length)
                        Return Bytes
                    End If
                End Get
            End Property

            Public Sub New(Data() As Byte)
                MyBase.New(CarouselIdentifierDescriptor.DESCRIPTOR_TAG, Data)

                ' The payload needs at least five bytes: the 32-bit carousel id, then the format
                ' id.
                _CarouselId = MyMath.FormatUInt32(Data(0), Data(1), Data(2), Data(3))
                _FormatId = Data(4)
            End Sub

            Public Sub New(CarouselId As UInt32, FormatId As Byte, Optional PrivateDataBytes() As Byte = Nothing)
                MyBase.New(CarouselIdentifierDescriptor.DESCRIPTOR_TAG, {})

                _CarouselId = CarouselId
                _FormatId = FormatId

                ' Grows the buffer by five bytes and fills the five new slots counted back from
                ' the end, so whatever _Data held before stays in front.
                ReDim Preserve _Data(_Data.Length + 4)
                _Data(_Data.Length - 5) = MyMath.GetBytesFromUInt32(CarouselId, 3)
                _Data(_Data.Length - 4) = MyMath.GetBytesFromUInt32(CarouselId, 2)
                _Data(_Data.Length - 3) = MyMath.GetBytesFromUInt32(CarouselId, 1)
                _Data(_Data.Length - 2) = MyMath.GetBytesFromUInt32(CarouselId, 0)
                _Data(_Data.Length - 1) = FormatId

                If PrivateDataBytes IsNot Nothing Then
                    ' Private data is appended after the format id. If _Data held five bytes here,
                    ' three private bytes make it eight long and land at indexes 5-7.
                    ReDim Preserve _Data(_Data.Length + PrivateDataBytes.Length - 1)
                    Array.Copy(PrivateDataBytes, 0, _Data, _Data.Length - PrivateDataBytes.Length, PrivateDataBytes.Length)
                End If
            End Sub
        End Class

        Public Class DataStreamAlignmentDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = 6

            Public Sub New(Data() As Byte)
                MyBase.New(DataStreamAlignmentDescriptor.DESCRIPTOR_TAG, Data)
            End Sub

            ''' <summary>
            ''' Reads the first payload byte through the inherited Data member each time; no field
            ''' caches it.
            ''' </summary>
            Public ReadOnly Property AlignmentType As Byte
                Get
                    Return Data(0)
                End Get
            End Property
        End Class

        <System.Serializable>
        Public Class LocalTimeOffsetDescriptor
            Inherits Descriptor

            Public Const DESCRIPTOR_TAG As Byte = 88

            ''' <summary>
            ''' Three characters, filled from payload bytes 0-2 or by the CountryCode setter.
            ''' </summary>
            Private _CountryCode(2) As Char
            Private _CountryRegionId As Byte
            Private _LocalTimeOffsetPolarity As Boolean
            Private _LocalTimeOffset As TimeSpan
            Private _TimeOfChange As Date
            Private _NextTimeOffset As TimeSpan

            Public Sub New()
                MyBase.New(LocalTimeOffsetDescriptor.DESCRIPTOR_TAG, New Byte() {})

                ' The setters write fixed indexes up to 12, so the buffer is sized to 13 bytes
                ' first. Only _Data is set here; the backing fields keep their defaults until a
                ' setter runs.
                ReDim Preserve _Data(12)
                _Data(3) = &H2
            End Sub

            Public Sub New(Data() As Byte)
                MyBase.New(LocalTimeOffsetDescriptor.DESCRIPTOR_TAG, Data)

                For i As Integer = 0 To 2
                    _CountryCode(i) = Chr(Data(i))
                Next
                ' Bits 7-2 of byte 3 hold the region id and bit 0 the polarity; bit 1 is not read.
                _CountryRegionId = (Data(3) And &HFC) >> 2
                _LocalTimeOffsetPolarity = (Data(3) And &H1) <> 0
                ' The offset is read as two BCD bytes for hours and minutes, so 0x01 0x30 gives
                ' 1:30.
                Dim HourTens As Byte = (Data(4) And &HF0) >> 4
                Dim HourUnits As Byte = Data(4) And &HF
                Dim MinuteTens As Byte = (Data(5) And &HF0) >> 4
                Dim MinuteUnits As Byte = Data(5) And &HF
                _LocalTimeOffset = New TimeSpan(HourTens * 10 + HourUnits, MinuteTens * 10 + MinuteUnits, 0)
                ' Bytes 6-7 are the MJD of the time of change, 8-10 its time in BCD and 11-12 the
                ' next offset in BCD.
                If Data.Length >= 13 Then
                    ' Only runs for payloads of at least 13 bytes; shorter ones leave TimeOfChange
                    ' and NextTimeOffset at their defaults. Hex turns each BCD byte back into its
                    ' digits, so 0x14 0x05 0x30 becomes "14", "5", "30" and adds 14:05:30 to the
                    ' MJD date. A byte with a nibble above 9 gives a string such as "1A", which
                    ' CInt cannot convert, so it throws.
                    _TimeOfChange = DTVStream.GetDateFromMJD(MyMath.FormatUInt16(Data(6), Data(7))).Add(New TimeSpan(CInt(Hex(Data(8))), CInt(Hex(Data(9))), CInt(Hex(Data(10)))))
                    _NextTimeOffset = New TimeSpan(CInt(Hex(Data(11))), CInt(Hex(Data(12))), 0)
                End If
            End Sub

            Public Property CountryCode As Char()
                Get
                    ' The setter keeps the given array itself and writes the codes of its first
                    ' three characters into bytes 0-2, so the array needs at least three elements.
                    Return _CountryCode
                End Get
                Set(value As Char())
                    _CountryCode = value
                    For i As Byte = 0 To 2
                        _Data(i) = Asc(value(i))
                    Next
                End Set
            End Property

            Public Property CountryRegionId As Byte
                Get
                    Return _CountryRegionId
                End Get
                Set(value As Byte)
                    ' Byte shifts drop high bits, so only six bits of the id survive: 5 becomes
                    ' 0x14, which gives 0x16 over a previous byte of 0x02, while 64 shifts out to
                    ' 0.
                    _CountryRegionId = value
                    ' The shifted id replaces bits 7 to 2, and bits 1 and 0 keep their values.
                    _Data(3) = (value << 2) Or (_Data(3) And &H3)
                End Set
            End Property

            Public Property LocalTimeOffsetPolarity As Boolean
                Get
                    Return _LocalTimeOffsetPolarity
                End Get
                Set(value As Boolean)
                    _LocalTimeOffsetPolarity = value
                    ' Only bit 0 of byte 3 changes; the region id bits are left as they are.
                    If value Then
                        _Data(3) = _Data(3) Or &H1
                    Else
                        _Data(3) = _Data(3) And Not &H1
                    End If
                End Set
            End Property

            Public Property LocalTimeOffset As TimeSpan
                Get
                    Return _LocalTimeOffset
                End Get
                Set(value As TimeSpan)
                    _LocalTimeOffset = value
                    ' Only the Hours and Minutes parts are written, each as the first byte
                    ' MyMath.ToBCDbytes returns for two digits. Days and seconds stay in the field
                    ' but not in the payload.
                    _Data(4) = MyMath.ToBCDbytes(_LocalTimeOffset.Hours, 2)(0)
                    _Data(5) = MyMath.ToBCDbytes(_LocalTimeOffset.Minutes, 2)(0)
                End Set
            End Property

            Public Property TimeOfChange As Date
                Get
                    Return _TimeOfChange
                End Get
                Set(value As Date)
                    ' The field keeps the Date exactly as given, while the payload gets only the
                    ' MJD and three BCD bytes.
                    _TimeOfChange = value
                    ' The date goes into bytes 6-7 as a 16-bit MJD, and the first three bytes of
                    ' the BCD form fill bytes 8-10. GetMJD takes the year since 1900.
                    Dim MJD As UInt16 = DTVStream.GetMJD(value.Year - 1900, value.Month, value.Day)
                    _Data(6) = MyMath.GetBytesFromUInt16(MJD, True)
                    _Data(7) = MyMath.GetBytesFromUInt16(MJD, False)

                    Array.Copy(MyMath.ToBCDbytes(value, 6), 0, _Data, 8, 3)
                End Set
            End Property

            Public Property NextTimeOffset As TimeSpan
                Get
                    Return _NextTimeOffset
                End Get
                Set(value As TimeSpan)
                    _NextTimeOffset = value
                    ' Like LocalTimeOffset, this writes fixed indexes 11-12, so _Data must be at
                    ' least 13 bytes long, as the parameterless constructor makes it. Only hours
                    ' and minutes are stored.
                    _Data(11) = MyMath.ToBCDbytes(_NextTimeOffset.Hours, 2)(0)
                    _Data(12) = MyMath.ToBCDbytes(_NextTimeOffset.Minutes, 2)(0)
                End Set
            End Property

            Private _Tag As Object
            ''' <summary>
            ''' Caller-owned value that is never written to _Data.
            ''' </summary>
            Public Property Tag() As Object
                Get
                    Return _Tag
                End Get
                Set(value As Object)
                    _Tag = value
                End Set
            End Property
        End Class

        <Serializable>
        Partial Public Class LogicalChannelDescriptor
            Inherits Descriptor

            ''' <summary>
            ''' The payload is a run of four-byte entries, one per service.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = 131

            ''' <summary>
            ''' WithEvents lets ServicesChanged run on this collection's events. Assigning a
            ''' collection to the field attaches those handlers.
            ''' </summary>
            Private WithEvents _Services As ServiceCollection
            Public ReadOnly Property Services() As ServiceCollection
                Get
                    Return _Services
                End Get
            End Property

            Private Sub ServicesChanged() Handles _Services.ServiceIdChanged, _Services.LogicalChannelNumberChanged, _Services.ServiceAdded, _Services.ServiceRemoved
                ' Rebuilds the whole payload from the collection, in list order, at four bytes per
                ' service. An empty collection gives bytes(-1), a zero-length array.
                Dim bytes(_Services.Count * 4 - 1) As Byte
                For i As Integer = 0 To _Services.Count - 1
                    bytes(i * 4) = MyMath.GetBytesFromUInt16(_Services(i).ServiceId, True)
                    bytes(i * 4 + 1) = MyMath.GetBytesFromUInt16(_Services(i).ServiceId, False)
                    ' Byte 2 packs the visible flag into bit 7, sets bits 6-2 with 0x7C, and ORs
                    ' in the True-selected channel-number byte. Flag 1 with that byte 0x01 gives
                    ' 0x80 Or 0x01 Or 0x7C = 0xFD. The parser keeps only bits 1-0 of this byte, so
                    ' higher bits do not survive a reparse.
                    bytes(i * 4 + 2) = (_Services(i).VisibleServiceFlag << 7) Or MyMath.GetBytesFromUInt16(_Services(i).LogicalChannelNumber, True) Or &H7C
                    bytes(i * 4 + 3) = MyMath.GetBytesFromUInt16(_Services(i).LogicalChannelNumber, False)
                Next
                ' Replaces the buffer instead of editing it, so an earlier reference to the old
                ' array no longer follows the descriptor.
                _Data = bytes
            End Sub

            Public Sub New(Data() As Byte)
                MyBase.New(LogicalChannelDescriptor.DESCRIPTOR_TAG, Data)

                ' _Services is assigned before the loop, so each Add raises ServiceAdded and
                ' ServicesChanged rewrites _Data. After construction the payload is the re-encoded
                ' form, with bits 6-2 of every entry's third byte set, not necessarily the bytes
                ' passed in.
                _Services = New ServiceCollection
                ' Data length must be a multiple of four, or a partial last entry indexes past the
                ' end.
                For i As Integer = 0 To Data.Length - 1 Step 4
                    ' Masking bit 7 of byte 2 and shifting it down gives the flag as 0 or 1.
                    Dim Service As New Service(MyMath.FormatUInt16(Data(i), Data(i + 1)), (Data(i + 2) And &H80) >> 7, MyMath.FormatUInt16(Data(i + 2) And &H3, Data(i + 3)))
                    _Services.Add(Service)
                Next
            End Sub

            Public Sub New()
                MyBase.New(LogicalChannelDescriptor.DESCRIPTOR_TAG, {})

                ' The payload stays empty until the first collection event rebuilds it.
                _Services = New ServiceCollection
            End Sub

            ''' <summary>
            ''' Typed list over CollectionBase that re-raises its services' change events, so one
            ''' handler on the collection sees edits to any member.
            ''' </summary>
            <Serializable>
            Public Class ServiceCollection
                Inherits CollectionBase
                Implements ICloneable

                Public Delegate Sub ServiceAddedEventHandler()
                Event ServiceAdded As ServiceAddedEventHandler

                Public Delegate Sub ServiceRemovedEventHandler()
                Event ServiceRemoved As ServiceRemovedEventHandler

                Public Delegate Sub ServiceIdChangedEventHandler()
                Event ServiceIdChanged As ServiceIdChangedEventHandler

                Public Delegate Sub LogicalChannelNumberChangedEventHandler()
                Event LogicalChannelNumberChanged As LogicalChannelNumberChangedEventHandler

                Default Public ReadOnly Property Item(index As Integer) As Service
                    Get
                        Return DirectCast(List.Item(index), Service)
                    End Get
                End Property

                Public Overloads ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property

                ''' <summary>
                ''' Handlers are attached before the item is stored, and ServiceAdded fires after,
                ''' so a listener such as ServicesChanged sees the new item in Count. Adding the
                ''' same Service twice attaches its handlers twice, and one change then raises the
                ''' collection event twice.
                ''' </summary>
                Public Overloads Sub Add(newService As Service)
                    AddHandler newService.ServiceIdChanged, AddressOf item_ServiceIdChanged
                    AddHandler newService.LogicalChannelNumberChanged, AddressOf item_LogicalChannelNumberChanged

                    List.Add(newService)
                    RaiseEvent ServiceAdded()
                End Sub

                ''' <summary>
                ''' The item's handlers are detached first, so later edits to the removed Service no
                ''' longer reach the collection; ServiceRemoved fires after the list shrinks.
                ''' </summary>
                Public Overloads Sub Remove(service As Service)
                    RemoveHandler service.ServiceIdChanged, AddressOf item_ServiceIdChanged
                    RemoveHandler service.LogicalChannelNumberChanged, AddressOf item_LogicalChannelNumberChanged
                    List.Remove(service)
                    RaiseEvent ServiceRemoved()
                End Sub

                ''' <summary>
                ''' Returns the first service with the id, in list order. With no tag, any tag
                ''' matches; otherwise Object.Equals must hold, so two services sharing an id can be
                ''' told apart by tag. Returns Nothing when none matches.
                ''' </summary>
                Public Function GetById(serviceId As UInt16, Optional tag As Object = Nothing) As Service
                    For Each item As Service In InnerList
                        If item.ServiceId = serviceId Then
                            If tag Is Nothing Then Return item
                            If Object.Equals(tag, item.Tag) Then Return item
                        End If
                    Next
                    Return Nothing
                End Function

                ''' <summary>
                ''' Forwards an item's event with no arguments, so listeners learn only that
                ''' something changed, not which service.
                ''' </summary>
                Private Sub item_ServiceIdChanged()
                    RaiseEvent ServiceIdChanged()
                End Sub

                Private Sub item_LogicalChannelNumberChanged()
                    RaiseEvent LogicalChannelNumberChanged()
                End Sub

                Public Overloads Function Clone() As Object
                    Return IClone()
                End Function

                ''' <summary>
                ''' Items go straight into InnerList, so the copy attaches no handlers of its own
                ''' and raises no ServiceAdded while it is filled.
                ''' </summary>
                Private Function IClone() As Object Implements System.ICloneable.Clone
                    Dim result As New ServiceCollection
                    For Each item As Service In InnerList
                        result.InnerList.Add(item.Clone)
                    Next
                    Return result
                End Function
            End Class

            <Serializable>
            Partial Public Class Service
                Implements ICloneable

                Private _ServiceId As UInt16
                ''' <summary>
                ''' The setter raises ServiceIdChanged even when the value is unchanged, and through
                ''' the collection that rewrites the descriptor payload.
                ''' </summary>
                Public Property ServiceId() As UInt16
                    Get
                        Return _ServiceId
                    End Get
                    Set(value As UInt16)
                        _ServiceId = value
                        RaiseEvent ServiceIdChanged()
                    End Set
                End Property

                Private _VisibleServiceFlag As Byte
                ''' <summary>
                ''' Set only by the constructor, so changing visibility means removing the service
                ''' and adding a new one.
                ''' </summary>
                Public ReadOnly Property VisibleServiceFlag() As Byte
                    Get
                        Return _VisibleServiceFlag
                    End Get
                End Property

                Private _LogicalChannelNumber As UInt16
                Public Property LogicalChannelNumber() As UInt16
                    Get
                        Return _LogicalChannelNumber
                    End Get
                    Set(value As UInt16)
                        _LogicalChannelNumber = value
                        RaiseEvent LogicalChannelNumberChanged()
                    End Set
                End Property

                Private _Tag As Object
                ''' <summary>
                ''' GetById uses this to tell apart services with the same id; it is not written to
                ''' the payload.
                ''' </summary>
                Public Property Tag() As Object
                    Get
                        Return _Tag
                    End Get
                    Set(value As Object)
                        _Tag = value
                    End Set
                End Property

                ''' <summary>
                ''' Fields are set directly, so no change events fire while a service is built.
                ''' </summary>
                Public Sub New(ServiceId As UInt16, VisibleServiceFlag As Byte, LogicalChannelNumber As UInt16)
                    _ServiceId = ServiceId
                    _VisibleServiceFlag = VisibleServiceFlag
                    _LogicalChannelNumber = LogicalChannelNumber
                End Sub

                ''' <summary>
                ''' Returns the result of the ICloneable implementation as a Service.
                ''' </summary>
                Public Function Clone() As Service
                    Return ICloneable_Clone()
                End Function
            End Class
        End Class
    End Class

End Class
