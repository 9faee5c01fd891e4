Namespace TreeListView

    ''' <summary>What a row of a TreeListView shows: text and image in the tree column, sub-items in the others.</summary>
    Public MustInherit Class ContainerListViewObject

        ''' <summary>
        ''' Row text drawn in the tree column after the glyph and image. It starts empty rather than
        ''' Nothing, so measuring and drawing always get a string.
        ''' </summary>
        Private lText As String = ""
        ''' <summary>
        ''' -1 means no image: DrawRow draws only an index from 0 to Images.Count - 1.
        ''' </summary>
        Private lImageIndex As Integer = -1
        ''' <summary>
        ''' Used instead of ImageIndex only while the row is selected and this is 0 or more, so -1
        ''' falls back to ImageIndex.
        ''' </summary>
        Private lSelectedImageIndex As Integer = -1
        Private lForeColor As Color = Color.Empty
        Private lUseItemStyleForSubItems As Boolean = True
        ''' <summary>
        ''' Built once in the constructor and never replaced, so SubItems always returns the same
        ''' collection.
        ''' </summary>
        Private lSubItems As Collections.ContainerListViewSubItemCollection

        ''' <summary>The key the collections look the row up by.</summary>
        Public Property Name() As String = ""
        Public Property Tag() As Object

        ''' <summary>
        ''' Protected because the class is MustInherit; the sub-item collection is handed Me so it
        ''' knows which row it belongs to.
        ''' </summary>
        Protected Sub New()
            lSubItems = New Collections.ContainerListViewSubItemCollection(Me)
        End Sub

        ''' <summary>Asks the owning control to lay out and redraw.</summary>
        Friend MustOverride Sub Changed()

        Public Property Text() As String
            Get
                Return lText
            End Get
            Set(ByVal value As String)
                lText = value
                ' Each setter stores the value first and then calls Changed, so the redraw it
                ' triggers already sees the new value; TreeListNode forwards the call to its
                ' control, and a detached node does nothing.
                Changed()
            End Set
        End Property

        Public Property ImageIndex() As Integer
            Get
                Return lImageIndex
            End Get
            Set(ByVal value As Integer)
                lImageIndex = value
                Changed()
            End Set
        End Property

        Public Property SelectedImageIndex() As Integer
            Get
                Return lSelectedImageIndex
            End Get
            Set(ByVal value As Integer)
                lSelectedImageIndex = value
                Changed()
            End Set
        End Property

        ''' <summary>Color.Empty draws with the control's ForeColor.</summary>
        Public Property ForeColor() As Color
            Get
                Return lForeColor
            End Get
            Set(ByVal value As Color)
                lForeColor = value
                Changed()
            End Set
        End Property

        ''' <summary>True draws every sub-item with the row's ForeColor and no back colour of its own.</summary>
        Public Property UseItemStyleForSubItems() As Boolean
            Get
                Return lUseItemStyleForSubItems
            End Get
            Set(ByVal value As Boolean)
                lUseItemStyleForSubItems = value
                Changed()
            End Set
        End Property

        Public ReadOnly Property SubItems() As Collections.ContainerListViewSubItemCollection
            Get
                Return lSubItems
            End Get
        End Property

        ''' <summary>The text of one cell outside the tree column.</summary>
        Public Class ContainerListViewSubItem

            ''' <summary>
            ''' The row this cell belongs to; while Nothing, changes to the cell trigger no redraw.
            ''' </summary>
            Friend Owner As ContainerListViewObject
            ''' <summary>
            ''' Returned as-is by Index; this class never assigns it.
            ''' </summary>
            Friend lIndex As Integer
            Private lText As String = ""
            ''' <summary>
            ''' Center by default. CellFlags turns Center into HorizontalCenter and Right into
            ''' Right; any other value draws left-aligned.
            ''' </summary>
            Private lTextAlign As HorizontalAlignment = HorizontalAlignment.Center
            Private lForeColor As Color = Color.Empty
            Private lBackColor As Color = Color.Empty

            ''' <summary>
            ''' Owner stays Nothing here, so a sub-item can be built and filled before it joins a
            ''' row.
            ''' </summary>
            Public Sub New(ByVal Text As String)
                lText = Text
            End Sub

            ''' <summary>
            ''' Routes through the owning row, so a change to one cell lays out and repaints the
            ''' whole control.
            ''' </summary>
            Private Sub Changed()
                If Owner IsNot Nothing Then Owner.Changed()
            End Sub

            Public Property Text() As String
                Get
                    Return lText
                End Get
                Set(ByVal value As String)
                    lText = value
                    Changed()
                End Set
            End Property

            Public Property TextAlign() As HorizontalAlignment
                Get
                    Return lTextAlign
                End Get
                Set(ByVal value As HorizontalAlignment)
                    lTextAlign = value
                    Changed()
                End Set
            End Property

            ''' <summary>Color.Empty draws with the row's ForeColor.</summary>
            Public Property ForeColor() As Color
                Get
                    Return lForeColor
                End Get
                Set(ByVal value As Color)
                    lForeColor = value
                    Changed()
                End Set
            End Property

            ''' <summary>Color.Empty or Color.Transparent fill nothing.</summary>
            Public Property BackColor() As Color
                Get
                    Return lBackColor
                End Get
                Set(ByVal value As Color)
                    ' Drawn only when the row's UseItemStyleForSubItems is False.
                    lBackColor = value
                    Changed()
                End Set
            End Property

            ''' <summary>Position in the row's SubItems (shown in column Index + 1).</summary>
            Public ReadOnly Property Index() As Integer
                Get
                    Return lIndex
                End Get
            End Property

        End Class

    End Class

End Namespace
