Partial Public Class InputStreamView

    Friend WithEvents ContainerColumnHeader1 As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents ContainerColumnHeader2 As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents ContainerColumnHeader3 As MyControls.TreeListView.ContainerColumnHeader
    Friend WithEvents ContainerColumnHeader4 As MyControls.TreeListView.ContainerColumnHeader

End Class
