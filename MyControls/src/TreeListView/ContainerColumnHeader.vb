Namespace TreeListView

    ''' <summary>A column of a TreeListView. Column 0 holds the tree, column k+1 shows sub-item k.</summary>
    Public Class ContainerColumnHeader

        Friend Owner As TreeListView
        Private lText As String = ""
        Private lWidth As Integer = 60
        Private lTextAlign As HorizontalAlignment = HorizontalAlignment.Center
        Private lHidden As Boolean

        Public Sub New()
        End Sub

        Public Property Text() As String
            Get
                Return lText
            End Get
            Set(ByVal value As String)
                lText = value
                If Owner IsNot Nothing Then Owner.Changed()
            End Set
        End Property

        Public Property Width() As Integer
            Get
                Return lWidth
            End Get
            Set(ByVal value As Integer)
                lWidth = value
                If Owner IsNot Nothing Then Owner.Changed()
            End Set
        End Property

        Public Property TextAlign() As HorizontalAlignment
            Get
                Return lTextAlign
            End Get
            Set(ByVal value As HorizontalAlignment)
                lTextAlign = value
                If Owner IsNot Nothing Then Owner.Changed()
            End Set
        End Property

        ''' <summary>A hidden column takes no room; only a flag, so it can be set before the handle exists.</summary>
        Public Property Hidden() As Boolean
            Get
                Return lHidden
            End Get
            Set(ByVal value As Boolean)
                lHidden = value
                If Owner IsNot Nothing Then Owner.Changed()
            End Set
        End Property

        ''' <summary>The header cell in client coordinates (width 0 when hidden).</summary>
        Public ReadOnly Property Bounds() As Rectangle
            Get
                If Owner Is Nothing Then Return New Rectangle(0, 0, If(lHidden, 0, lWidth), 0)
                Return Owner.ColumnBounds(Me)
            End Get
        End Property

    End Class

End Namespace
