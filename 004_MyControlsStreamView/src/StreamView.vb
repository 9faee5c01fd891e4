''' <summary>
''' Base of InputStreamView and OutputStreamView: the tree-list control with the node icons.
''' </summary>
Public Class StreamView
    Inherits MyControls.TreeListView.TreeListView

    ''' <summary>
    ''' Column indices of the views.
    ''' </summary>
    Public Enum StreamView_Columns
        InputView
        Type
        OutputView
        From
    End Enum

    ''' <summary>
    ''' Number of node images: the views use image indices 1 to 41.
    ''' </summary>
    Private Const ImageCount As Integer = 42

    Public Sub New()
        MyBase.New()
        ' The icon art is missing, so every image is a blank placeholder.
        Dim images As New ImageList
        images.ImageSize = New Size(16, 16)
        For i As Integer = 0 To ImageCount - 1
            images.Images.Add(New Bitmap(16, 16))
        Next
        ImageList = images
    End Sub

End Class
