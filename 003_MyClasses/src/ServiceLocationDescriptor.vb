Imports System.ComponentModel
Partial Public Class DTVStream
    <Serializable()> Partial Public Class Descriptors
        Partial Public Class ServiceLocationDescriptor
            Inherits Descriptor
            ''' <summary>
            ''' Tag value handed to the base Descriptor constructor together with the payload bytes.
            ''' </summary>
            Public Const DESCRIPTOR_TAG As Byte = &HA1
            Private _PcrPID As UInt16
            ''' <summary>
            ''' Assigning the PID rebuilds the raw payload through FillBaseData, so the stored bytes
            ''' always follow the property.
            ''' </summary>
            Public Property PcrPID As UInt16
                Get
                    Return _PcrPID
                End Get
                Set(value As UInt16)
                    _PcrPID = value
                    FillBaseData()
                End Set
            End Property
            ''' <summary>
            ''' Declared WithEvents so that adding or removing an element fires
            ''' _Elements_CollectionChanged, which re-encodes the payload.
            ''' </summary>
            Private WithEvents _Elements As ServiceLocationElementCollection
            Public Sub New(ByVal Data As Byte())
                MyBase.New(DESCRIPTOR_TAG, Data)
                ' Keeps only the low 13 bits of the first two bytes and drops the three reserved
                ' top bits; for example, bytes E1 00 give 0xE100 And 0x1FFF = 256.
                _PcrPID = BigEndianBitConverter.ToUInt16(Data, 0) And 8191
                ' Byte 2 holds the element count, and each element is a fixed 6-byte record
                ' starting at offset 3 + 6*i.
                Dim ElementsCount As Byte = Data(2)
                Dim Elements As New ServiceLocationElementCollection
                For i As Integer = 0 To ElementsCount - 1
                    ' Element i ends at offset 8 + 6*i, so the data needs at least 9 + 6*i bytes.
                    ' With 9 bytes, element 0 is read and the loop stops at element 1 (15 > 9).
                    If 9 + i * 6 > Data.Length Then Exit For
                    Dim Element As New ServiceLocationElement
                    Element.StreamType = Data(3 + i * 6)
                    Element.ElementaryPID = BigEndianBitConverter.ToUInt16(Data, 4 + i * 6) And 8191
                    For x As Integer = 0 To 2
                        ' The three language characters are single bytes, each turned into a
                        ' character with Chr.
                        Element.ISO639LanguageCode(x) = Chr(Data(6 + i * 6 + x))
                    Next
                    Elements.Add(Element)
                Next
                ' The collection is filled before it is assigned to the WithEvents field, so its
                ' Add events are not handled and the payload passed to the base stays untouched
                ' during parsing.
                _Elements = Elements
            End Sub
            Private Sub _Elements_CollectionChanged() Handles _Elements.CollectionChanged
                If _Elements IsNot Nothing Then FillBaseData()
            End Sub
            Private Sub FillBaseData()
                ' Sizes _Data to 3 + 6*count bytes; for example, two elements give upper bound 14,
                ' which is 15 bytes.
                ReDim Preserve _Data(2 + _Elements.Count * 6)
                ' The OR with 0xE0 sets the three reserved bits above the 13-bit PID; the high
                ' byte comes first because the converter is big-endian.
                _Data(0) = BigEndianBitConverter.GetBytes(_PcrPID)(0) Or &HE0
                _Data(1) = BigEndianBitConverter.GetBytes(_PcrPID)(1)
                ' A count above 255 makes CType throw an OverflowException.
                _Data(2) = CType(_Elements.Count, Byte)
                For i As Integer = 0 To _Elements.Count - 1
                    _Data(3 + i * 6) = _Elements(i).StreamType
                    _Data(4 + i * 6) = BigEndianBitConverter.GetBytes(_Elements(i).ElementaryPID)(0) Or &HE0
                    _Data(5 + i * 6) = BigEndianBitConverter.GetBytes(_Elements(i).ElementaryPID)(1)
                    For x As Integer = 0 To 2
                        _Data(6 + i * 6 + x) = Asc(_Elements(i).ISO639LanguageCode(x))
                    Next
                Next
            End Sub
            Partial Public Class ServiceLocationElementCollection
                Inherits CollectionBase
                Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As ServiceLocationElement
                    Get
                        Return CType(InnerList(index), ServiceLocationElement)
                    End Get
                End Property
                Public Overloads ReadOnly Property Count As Integer
                    Get
                        Return MyBase.Count
                    End Get
                End Property
                Public Overloads Sub Add(ByVal Element As ServiceLocationElement)
                    ' Each added element is subscribed to Item_PropertyChanged before
                    ' CollectionChanged is raised, so the owning descriptor re-encodes its bytes.
                    AddHandler Element.PropertyChanged, AddressOf Item_PropertyChanged
                    InnerList.Add(Element)
                    RaiseEvent CollectionChanged()
                End Sub
                Public Overloads Sub Remove(ByVal Element As ServiceLocationElement)
                    RemoveHandler Element.PropertyChanged, AddressOf Item_PropertyChanged
                    InnerList.Remove(Element)
                    RaiseEvent CollectionChanged()
                End Sub
                Public Overloads Sub RemoveAt(ByVal index As Integer)
                    ' The element is fetched before removal so its handler can be detached while
                    ' it is still in the list.
                    RemoveHandler Item(index).PropertyChanged, AddressOf Item_PropertyChanged
                    InnerList.RemoveAt(index)
                    RaiseEvent CollectionChanged()
                End Sub
            End Class
        End Class
    End Class
End Class
