' Parses descriptor payloads into typed values and keeps the raw bytes in step when those values
' are edited. Each constructor that takes a byte array hands it to the base class with the type's
' tag, then decodes entries from it. The MHP data broadcast and service list descriptors hold
' WithEvents collections whose change events run a handler that rebuilds the whole byte array from
' the current values. Because entries are added through those collections, the bytes are
' regenerated after each parsed entry as well. Services and collections support deep copies, with
' each service's Tag passed through Cloning.Clone.
Option Explicit On
Option Strict On
Option Compare Binary

Partial Public Class DTVStream

    Partial Public Class Descriptors

#Region " Logical Channel Descriptor "

        ''' <summary>
        ''' Has Complete.
        ''' </summary>
        Partial Public Class LogicalChannelDescriptor
            Inherits Descriptor

            Partial Public Class Service
                Implements ICloneable
                Public Delegate Sub ServiceIdChangedEventHandler()
                Public Delegate Sub LogicalChannelNumberChangedEventHandler()
                Public Event ServiceIdChanged As ServiceIdChangedEventHandler
                Public Event LogicalChannelNumberChanged As LogicalChannelNumberChangedEventHandler
                ''' <summary>
                ''' Copies the service id, visible flag and channel number through the
                ''' three-argument constructor. Tag is copied only when set, so a copy of an
                ''' untagged service keeps Nothing.
                ''' </summary>
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    Dim Copy As New Service(_ServiceId, _VisibleServiceFlag, _LogicalChannelNumber)
                    Dim TagCopy As Object
                    If _Tag IsNot Nothing Then
                        Cloning.Clone(_Tag, TagCopy)
                        Copy._Tag = TagCopy
                    End If
                    Return Copy
                End Function
            End Class

        End Class

#End Region

        ''' <summary>
        ''' Has Complete.
        ''' </summary>
        <Serializable()>
        Public Class MHPDataBroadcastIdDescriptor
            Inherits Descriptor
            ''' <summary>
            ''' Both constructors pass this tag to the base constructor.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = 102
            Private _DataBroadcastId As UShort
            ''' <summary>
            ''' WithEvents lets the Handles clause on ItemAdded react to additions made through
            ''' ApplicationTypes.
            ''' </summary>
            Private WithEvents _ApplicationTypes As New ApplicationTypeCollection
            Public Property DataBroadcastId() As UShort
                Get
                    Return _DataBroadcastId
                End Get
                Set(ByVal value As UShort)
                    _DataBroadcastId = value
                    ' Calls the rebuild handler directly, since changing the id raises no
                    ' collection event, yet the first two bytes must change.
                    ItemAdded()
                End Set
            End Property
            Public ReadOnly Property ApplicationTypes() As ApplicationTypeCollection
                Get
                    Return _ApplicationTypes
                End Get
            End Property
            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' Expects at least two bytes; the first pair is always the data broadcast id.
                _DataBroadcastId = FormatUInt16(Data(0), Data(1))
                ' Even-length check done with floating-point division: length 6 gives 3 = 3, so
                ' pairs at offsets 2 and 4 become two application types. Length 5 gives 2.5
                ' against 2, so no types are read.
                If Data.Length / 2 = Int(Data.Length / 2) Then
                    For i As Integer = 2 To Data.Length - 2 Step 2
                        ' Each Add raises ItemAdded, so _Data is rewritten from the collection
                        ' after every parsed pair.
                        _ApplicationTypes.Add(FormatUInt16(Data(i), Data(i + 1)))
                    Next
                End If
            End Sub
            ''' <summary>
            ''' Starts with an empty payload and a zero id; bytes appear once the id is set or a
            ''' type is added.
            ''' </summary>
            Public Sub New()
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})
            End Sub
            Private Sub ItemAdded() Handles _ApplicationTypes.ItemAdded
                ' Payload size is two id bytes plus two per type: an id with two types gives an
                ' upper bound of 5, so six bytes.
                Dim NewData(_ApplicationTypes.Count * 2 + 2 - 1) As Byte
                NewData(0) = GetBytesFromUInt16(_DataBroadcastId, True)
                NewData(1) = GetBytesFromUInt16(_DataBroadcastId, False)
                For i As Integer = 0 To _ApplicationTypes.Count - 1
                    ' Type i takes the pair at offset 2 + 2i, after the id pair, mirroring the
                    ' layout the byte constructor reads.
                    NewData(2 + i * 2) = GetBytesFromUInt16(_ApplicationTypes(i), True)
                    NewData(2 + i * 2 + 1) = GetBytesFromUInt16(_ApplicationTypes(i), False)
                Next
                _Data = NewData
            End Sub
            ''' <summary>
            ''' Has Complete.
            ''' </summary>
            <Serializable()>
            Public Class ApplicationTypeCollection
                Inherits CollectionBase
                Public Event ItemAdded()
                Default Public ReadOnly Property Item(ByVal index As Integer) As UShort
                    Get
                        ' Items are stored boxed in the untyped List, so they are converted back
                        ' on read.
                        Return CUShort(List(index))
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property
                ''' <summary>
                ''' Only additions raise an event; this collection has no remove or clear of its own
                ''' that notifies.
                ''' </summary>
                Public Sub Add(ByVal applicationType As UShort)
                    List.Add(applicationType)
                    RaiseEvent ItemAdded()
                End Sub
            End Class
        End Class

        ''' <summary>
        ''' Has Complete.
        ''' </summary>
        <Serializable()>
        Public Class RegistrationDescriptor
            Inherits Descriptor
            ''' <summary>
            ''' Sent to the base constructor along with the raw bytes.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = &H5
            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
            End Sub
            Public ReadOnly Property FormatIdentifier() As UInt32
                Get
                    ' The first four payload bytes form the format identifier.
                    Return FormatUInt32(Data(0), Data(1), Data(2), Data(3))
                End Get
            End Property
            Public ReadOnly Property AdditionalIdentificationInfo() As Byte()
                Get
                    ' With exactly four bytes there is nothing after the identifier, so an empty
                    ' array is returned.
                    If DescriptorLength = 4 Then Return New Byte() {}
                    ' Holds everything after the identifier: a length of 7 gives an upper bound of
                    ' 2, so three bytes copied from offset 4.
                    Dim Info(DescriptorLength - 4 - 1) As Byte
                    Array.Copy(Data, 4, Info, 0, Info.Length)
                    Return Info
                End Get
            End Property
        End Class

        <Serializable()>
        Public Class ServiceListDescriptor
            Inherits Descriptor
            Public Const DESCRIPTOR_TAG As Byte = &H41
            ''' <summary>
            ''' WithEvents lets ServicesChanged handle the collection's events.
            ''' </summary>
            Private WithEvents _Services As New ServiceCollection
            Public ReadOnly Property Services() As ServiceCollection
                Get
                    Return _Services
                End Get
            End Property
            Public Sub New(ByVal Data() As Byte)
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' Each entry takes three bytes: two for the service id and one for the service
                ' type. A six-byte payload yields two services, at offsets 0 and 3.
                For i As Integer = 0 To Data.Length - 1 Step 3
                    Dim s As New Service(FormatUInt16(Data(i), Data(i + 1)), Data(i + 2))
                    ' Adding raises ServiceAdded, which triggers ServicesChanged and regenerates
                    ' _Data from the services parsed so far.
                    _Services.Add(s)
                Next
            End Sub
            Public Sub New()
                MyBase.New(DESCRIPTOR_TAG, New Byte() {})
            End Sub
            ''' <summary>
            ''' Runs on add, remove, clear and a change of any member's id. ServiceType is
            ''' read-only, so those are the only edits that alter the bytes.
            ''' </summary>
            Private Sub ServicesChanged() Handles _Services.ServiceAdded, _
                _Services.ServiceIdChanged, _Services.ServiceRemoved, _Services.Cleared
                ' With no services the upper bound is -1, which in Visual Basic gives a
                ' zero-length array, so clearing leaves an empty payload.
                Dim NewData(_Services.Count * 3 - 1) As Byte
                For i As Integer = 0 To _Services.Count - 1
                    NewData(i * 3) = GetBytesFromUInt16(_Services(i).ServiceId, True)
                    NewData(i * 3 + 1) = GetBytesFromUInt16(_Services(i).ServiceId, False)
                    NewData(i * 3 + 2) = _Services(i).ServiceType
                Next
                _Data = NewData
            End Sub
            ''' <summary>
            ''' Has Complete.
            ''' </summary>
            <Serializable()>
            Public Class ServiceCollection
                Inherits CollectionBase
                Implements ICloneable
                Public Event ServiceAdded()
                Public Event ServiceRemoved()
                Public Event ServiceIdChanged()
                Default Public ReadOnly Property Item(ByVal index As Integer) As Service
                    Get
                        Return DirectCast(List(index), Service)
                    End Get
                End Property
                Public ReadOnly Property Count() As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property
                Public Sub Add(ByVal newService As Service)
                    ' Subscribing here lets an id set on an individual service bubble up as the
                    ' collection's ServiceIdChanged, which the owning descriptor turns into a byte
                    ' rebuild.
                    AddHandler newService.ServiceIdChanged, AddressOf item_ServiceIdChanged
                    List.Add(newService)
                    RaiseEvent ServiceAdded()
                End Sub
                Public Sub Remove(ByVal service As Service)
                    ' Detaches before removal so a removed service no longer triggers rebuilds.
                    RemoveHandler service.ServiceIdChanged, AddressOf item_ServiceIdChanged
                    List.Remove(service)
                    RaiseEvent ServiceRemoved()
                End Sub
                ''' <summary>
                ''' Shadows the base Clear so that clearing raises Cleared and the owner's bytes are
                ''' rebuilt.
                ''' </summary>
                Public Shadows Sub Clear()
                    List.Clear()
                    RaiseEvent Cleared()
                End Sub
                Private Sub item_ServiceIdChanged()
                    RaiseEvent ServiceIdChanged()
                End Sub
                Public Function Clone() As ServiceCollection
                    ' Typed wrapper over the explicit ICloneable implementation.
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, ServiceCollection)
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    Dim Copy As New ServiceCollection
                    ' Copies go straight into InnerList, so building the copy raises no
                    ' ServiceAdded events on the new collection.
                    For Each item As Service In Me.InnerList
                        Copy.InnerList.Add(item.Clone)
                    Next
                    Return Copy
                End Function
                Public Event Cleared()
            End Class
            ''' <summary>
            ''' Has Complete.
            ''' </summary>
            <Serializable()>
            Public Class Service
                Implements ICloneable
                Public Event ServiceIdChanged()
                Private _ServiceId As UShort
                Private _ServiceType As Byte
                Private _Tag As Object
                Public Sub New(ByVal ServiceId As UShort, ByVal ServiceType As Byte)
                    _ServiceId = ServiceId : _ServiceType = ServiceType
                End Sub
                Public Property ServiceId() As UShort
                    Get
                        Return _ServiceId
                    End Get
                    Set(ByVal value As UShort)
                        ' Raising the event after storing the value means handlers rebuilding the
                        ' bytes already see the new id.
                        _ServiceId = value : RaiseEvent ServiceIdChanged()
                    End Set
                End Property
                Public ReadOnly Property ServiceType() As Byte
                    Get
                        Return _ServiceType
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
                Public Function Clone() As Service
                    Return DirectCast(DirectCast(Me, ICloneable).Clone, Service)
                End Function
                Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
                    ' The copy gets the same id and type; Tag is copied only when set, through
                    ' Cloning.Clone.
                    Dim Copy As New Service(_ServiceId, _ServiceType)
                    Dim TagCopy As Object
                    If _Tag IsNot Nothing Then
                        Cloning.Clone(_Tag, TagCopy)
                        Copy._Tag = TagCopy
                    End If
                    Return Copy
                End Function
            End Class

        End Class

    End Class

End Class
