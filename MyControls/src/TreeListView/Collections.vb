Namespace TreeListView.Collections

    ''' <summary>The child nodes of a TreeListView (root) or of a TreeListNode.</summary>
    Public Class TreeListNodeCollection
        Implements IEnumerable

        ''' <summary>
        ''' Three list wrappers hold the child nodes of a tree view, the sub-items of a row and the
        ''' columns of a view. Each Add, Insert, RemoveAt or Clear sets or clears the element's
        ''' Owner back-reference and then calls Changed on the owning view or row. Node collections
        ''' find their view through OwnerView, so changes to a detached subtree notify no one.
        ''' Enumeration hands out the inner list's enumerator, so changing a collection while
        ''' enumerating it throws.
        ''' </summary>
        Private lList As New List(Of TreeListNode)
        Friend ReadOnly View As TreeListView
        Friend ReadOnly ParentNode As TreeListNode

        Friend Sub New(ByVal View As TreeListView, ByVal ParentNode As TreeListNode)
            Me.View = View
            Me.ParentNode = ParentNode
        End Sub

        ''' <summary>The control this collection shows in, Nothing while detached.</summary>
        Friend ReadOnly Property OwnerView() As TreeListView
            Get
                ' Only the root collection, built with ParentNode Nothing, answers with its own
                ' View; a nested collection defers to its parent node's OwnerView.
                If ParentNode Is Nothing Then Return View
                Return ParentNode.OwnerView
            End Get
        End Property

        Private Sub Changed()
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.Changed()
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return lList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As TreeListNode
            Get
                Return lList(Index)
            End Get
        End Property

        ''' <summary>The first node whose Name is Key, Nothing when none is.</summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As TreeListNode
            Get
                Dim i As Integer = IndexOfKey(Key)
                If i = -1 Then Return Nothing
                Return lList(i)
            End Get
        End Property

        ''' <summary>Index of the first node whose Name is Key, -1 when none is.</summary>
        Public Function IndexOfKey(ByVal Key As String) As Integer
            ' FindIndex yields -1 when no node matches, and with duplicate names the lowest index
            ' wins, so the Key indexer returns the earliest such node.
            Return lList.FindIndex(Function(n) n.Name = Key)
        End Function

        Friend Function IndexOf(ByVal Node As TreeListNode) As Integer
            Return lList.IndexOf(Node)
        End Function

        Public Sub Add(ByVal Node As TreeListNode)
            Insert(lList.Count, Node)
        End Sub

        Public Sub Insert(ByVal Index As Integer, ByVal Node As TreeListNode)
            ' Index may equal Count, which appends as Add does; a larger or negative index throws
            ' here, before Owner is set or Changed is called.
            lList.Insert(Index, Node)
            Node.Owner = Me
            Changed()
        End Sub

        Public Sub RemoveAt(ByVal Index As Integer)
            ' The view is looked up before anything changes, and an out-of-range Index throws at
            ' the next line with the list left as it was.
            Dim v As TreeListView = OwnerView
            lList(Index).Owner = Nothing
            lList.RemoveAt(Index)
            If v IsNot Nothing Then v.Changed()
        End Sub

        Public Sub Clear()
            Dim v As TreeListView = OwnerView
            ' Every removed node loses its Owner, and the view is told once, after the list is
            ' empty, even when the collection held no nodes.
            For Each n As TreeListNode In lList
                n.Owner = Nothing
            Next
            lList.Clear()
            If v IsNot Nothing Then v.Changed()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lList.GetEnumerator()
        End Function

    End Class

    ''' <summary>The sub-items of a row, shown in columns 1, 2, ...</summary>
    Public Class ContainerListViewSubItemCollection
        Implements IEnumerable

        Private lList As New List(Of ContainerListViewObject.ContainerListViewSubItem)
        Private lOwner As ContainerListViewObject

        Friend Sub New(ByVal Owner As ContainerListViewObject)
            lOwner = Owner
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return lList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As ContainerListViewObject.ContainerListViewSubItem
            Get
                Return lList(Index)
            End Get
        End Property

        Public Function Add(ByVal Text As String) As ContainerListViewObject.ContainerListViewSubItem
            Dim s As New ContainerListViewObject.ContainerListViewSubItem(Text)
            s.Owner = lOwner
            ' With Add as the only way in, lIndex equals the sub-item's position: with two
            ' sub-items already held, the new one gets lIndex 2, which the class summary places in
            ' column 3.
            s.lIndex = lList.Count
            lList.Add(s)
            ' The row is notified on every Add; the constructor's Owner must not be Nothing or
            ' this call throws.
            lOwner.Changed()
            Return s
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lList.GetEnumerator()
        End Function

    End Class

    ''' <summary>The columns of a TreeListView.</summary>
    Public Class ContainerColumnHeaderCollection
        Implements IEnumerable

        Private lList As New List(Of ContainerColumnHeader)
        Private lOwner As TreeListView

        Friend Sub New(ByVal Owner As TreeListView)
            lOwner = Owner
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return lList.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As ContainerColumnHeader
            Get
                Return lList(Index)
            End Get
        End Property

        Friend Function IndexOf(ByVal Column As ContainerColumnHeader) As Integer
            Return lList.IndexOf(Column)
        End Function

        Public Sub Add(ByVal Column As ContainerColumnHeader)
            lList.Add(Column)
            ' Add does not check for a column already in the list, so the same header can appear
            ' twice.
            Column.Owner = lOwner
            lOwner.Changed()
        End Sub

        Public Sub Clear()
            ' Owners are cleared before the list empties, and Changed runs even when there were no
            ' columns.
            For Each c As ContainerColumnHeader In lList
                c.Owner = Nothing
            Next
            lList.Clear()
            lOwner.Changed()
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return lList.GetEnumerator()
        End Function

    End Class

End Namespace
