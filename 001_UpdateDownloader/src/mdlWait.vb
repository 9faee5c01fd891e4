''' <summary>
''' Wait pumps UI messages until the given milliseconds pass, keeping forms responsive; StopWait
''' blocks the calling thread with kernel32 Sleep.
''' </summary>
Module mdlWait
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Public Sub Wait(ByVal ms As Integer)
        Dim waitSpan As New TimeSpan(0, 0, 0, 0, ms)
        Dim start As Date = Now
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop Until Now - start > waitSpan
    End Sub

    Public Sub StopWait(ByVal ms As Integer)
        Sleep(ms)
    End Sub
End Module
