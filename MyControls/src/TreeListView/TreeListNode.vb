Namespace TreeListView

    ''' <summary>A row of a TreeListView with its child rows.</summary>
    Public Class TreeListNode
        Inherits ContainerListViewObject

        ''' <summary>The collection holding this node, Nothing while detached.</summary>
        Friend Owner As Collections.TreeListNodeCollection
        Private lNodes As Collections.TreeListNodeCollection
        Private lIsExpanded As Boolean
        Private lEditedSubItem As ContainerListViewSubItem

        Public Sub New()
            lNodes = New Collections.TreeListNodeCollection(Nothing, Me)
        End Sub

        Friend Overrides Sub Changed()
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.Changed()
        End Sub

        ''' <summary>The control this node shows in, Nothing while detached.</summary>
        Friend ReadOnly Property OwnerView() As TreeListView
            Get
                If Owner Is Nothing Then Return Nothing
                Return Owner.OwnerView
            End Get
        End Property

        Public ReadOnly Property Nodes() As Collections.TreeListNodeCollection
            Get
                Return lNodes
            End Get
        End Property

        ''' <summary>Nothing for a root node.</summary>
        Public ReadOnly Property ParentNode() As TreeListNode
            Get
                If Owner Is Nothing Then Return Nothing
                Return Owner.ParentNode
            End Get
        End Property

        ''' <summary>Position in the parent's Nodes, -1 while detached.</summary>
        Public ReadOnly Property Index() As Integer
            Get
                If Owner Is Nothing Then Return -1
                Return Owner.IndexOf(Me)
            End Get
        End Property

        ''' <summary>Depth below the root (0 for a root node).</summary>
        Friend ReadOnly Property Level() As Integer
            Get
                If ParentNode Is Nothing Then Return 0
                Return ParentNode.Level + 1
            End Get
        End Property

        ''' <summary>The Names (keys) from the root to this node joined with "\".</summary>
        Public ReadOnly Property FullPath() As String
            Get
                If ParentNode Is Nothing Then Return Name
                Return ParentNode.FullPath & "\" & Name
            End Get
        End Property

        Public ReadOnly Property IsExpanded() As Boolean
            Get
                Return lIsExpanded
            End Get
        End Property

        Public Sub Expand()
            If lIsExpanded Then Exit Sub
            lIsExpanded = True
            Changed()
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.RaiseAfterExpand(Me)
        End Sub

        Friend Sub Collapse()
            If Not lIsExpanded Then Exit Sub
            lIsExpanded = False
            Changed()
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.RaiseAfterCollapse(Me)
        End Sub

        Public Sub Remove()
            If Owner IsNot Nothing Then Owner.RemoveAt(Index)
        End Sub

        ''' <summary>True while the node is the control's selection; setting True selects only this node.</summary>
        Public Property Selected() As Boolean
            Get
                Dim v As TreeListView = OwnerView
                Return v IsNot Nothing AndAlso v.SelectedItems.Contains(Me)
            End Get
            Set(ByVal value As Boolean)
                Dim v As TreeListView = OwnerView
                If v IsNot Nothing Then v.SelectNode(Me, value)
            End Set
        End Property

        ''' <summary>The sub-item being edited, Nothing while the node's Text is (or nothing is).</summary>
        Public Property EditedSubItem() As ContainerListViewSubItem
            Get
                Return lEditedSubItem
            End Get
            Friend Set(ByVal value As ContainerListViewSubItem)
                lEditedSubItem = value
            End Set
        End Property

        ''' <summary>Opens an editor on the node's Text.</summary>
        Public Sub BeginEdit(ByVal EditOption As TreeListView.EditOption)
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.BeginEditing(Me, -1, EditOption)
        End Sub

        ''' <summary>Opens an editor on SubItems(SubItemIndex).</summary>
        Public Sub BeginEdit(ByVal SubItemIndex As Integer, ByVal EditOption As TreeListView.EditOption)
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing Then v.BeginEditing(Me, SubItemIndex, EditOption)
        End Sub

        ''' <summary>Closes this node's editor: Cancel True drops the typed text, False keeps it. Nothing happens when no edit is open.</summary>
        Public Sub EndEdit(ByVal Cancel As Boolean)
            Dim v As TreeListView = OwnerView
            If v IsNot Nothing AndAlso v.EditedObject Is Me Then v.EndEditing(Cancel)
        End Sub

        ''' <summary>The sub-item whose column holds the client point's X, Nothing in the tree column.</summary>
        Public Function GetSubItemAt(ByVal Point As Point) As ContainerListViewSubItem
            Dim v As TreeListView = OwnerView
            If v Is Nothing Then Return Nothing
            Dim c As Integer = v.ColumnIndexAt(Point.X)
            If c < 1 OrElse c > SubItems.Count Then Return Nothing
            Return SubItems(c - 1)
        End Function

    End Class

End Namespace
