''' <summary>
''' What a drag from a stream view carries: the dragged element and the input it comes from.
''' </summary>
Public Class DragData

    ''' <summary>
    ''' A PMT, a PMT.ProgramDefinition or a Ghost.
    ''' </summary>
    Public Element As Object
    ''' <summary>
    ''' The source stream; Nothing for drags from the output view.
    ''' </summary>
    Public Input As MyClasses.DTVStream.InputStream
    Public PmtOptions As New PmtOption
    Public DataOptions As New DataOption

    Public Sub New()
    End Sub

    Public Class PmtOption
        ''' <summary>
        ''' Whether the dragged program's node was expanded.
        ''' </summary>
        Public IsExpanded As Boolean
    End Class

    Public Class DataOption
        ''' <summary>
        ''' The program a stream or ghost is dropped on, set by the host that receives the drop.
        ''' </summary>
        Public ToPMT As MyClasses.DTVStream.MPEGTables.PMT
    End Class

End Class
