Namespace TreeListView.EventArgClasses

    ''' <summary>Raised once the mouse leaves the drag rectangle with a button held down on a node.</summary>
    Public Class TreeListViewItemDragEventArgs
        Inherits EventArgs

        Private lButton As MouseButtons
        Private lItem As TreeListNode()

        Public Sub New(ByVal Button As MouseButtons, ByVal Item As TreeListNode())
            lButton = Button
            lItem = Item
        End Sub

        Public ReadOnly Property Button() As MouseButtons
            Get
                Return lButton
            End Get
        End Property

        ''' <summary>The dragged nodes; Item(0) is the node under the mouse.</summary>
        Public ReadOnly Property Item() As TreeListNode()
            Get
                Return lItem
            End Get
        End Property
    End Class

    ''' <summary>A finished in-place edit: the new text is already in place, OldValue holds the previous text (Nothing when it was empty).</summary>
    Public Class AfterEditEventArgs
        Inherits EventArgs

        Private lItem As TreeListNode
        Private lOldValue As String

        Public Sub New(ByVal Item As TreeListNode, ByVal OldValue As String)
            lItem = Item
            lOldValue = OldValue
        End Sub

        Public ReadOnly Property Item() As TreeListNode
            Get
                Return lItem
            End Get
        End Property

        Public ReadOnly Property OldValue() As String
            Get
                Return lOldValue
            End Get
        End Property
    End Class

    ''' <summary>A node that was expanded or collapsed.</summary>
    Public Class TreeListViewEventArgs
        Inherits EventArgs

        Private lItem As TreeListNode

        Public Sub New(ByVal Item As TreeListNode)
            lItem = Item
        End Sub

        Public ReadOnly Property Item() As TreeListNode
            Get
                Return lItem
            End Get
        End Property
    End Class

End Namespace
