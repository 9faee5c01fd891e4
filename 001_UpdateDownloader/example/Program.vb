' The calling program's part: look for a newer setup on the FTP server and download it.
' Usage: UpdateDownloaderExample.exe host port user password currentVersion
Module Program
    <STAThread>
    Function Main(ByVal args As String()) As Integer
        ' Any argument count other than five prints the usage line and returns 2. That keeps wrong
        ' usage apart from 1, which this program returns for an unreachable server or a failed
        ' download.
        If args.Length <> 5 Then
            Console.WriteLine("Usage: UpdateDownloaderExample host port user password currentVersion")
            Return 2
        End If
        Dim updater As New Global.UpdateDownloader.UpdateDownloader
        updater.FtpAddress = args(0)
        ' CUShort throws on text that is not a whole number from 0 to 65535, so a bad port ends
        ' the program with an exception instead of an exit code.
        updater.FtpPort = CUShort(args(1))
        updater.Username = args(2)
        updater.Password = args(3)
        updater.SearchNewVersion(args(4), AppDomain.CurrentDomain.BaseDirectory)
        ' This is checked before NewVersionLocalized, so an unreachable server is reported as a
        ' failure and not as "no newer version".
        If Not updater.ConnectionAvailable Then
            Console.WriteLine("Update server not reachable.")
            Return 1
        End If
        If Not updater.NewVersionLocalized Then
            Console.WriteLine("No version newer than " & args(4) & " found.")
            Return 0
        End If
        Console.WriteLine("Newer version found: " & updater.NewVersionName)
        updater.Download()
        If Not updater.SuccessfullyDonwloaded Then
            Console.WriteLine("Download failed.")
            Return 1
        End If
        Console.WriteLine("Setup saved to: " & updater.SetupFilePath)
        Return 0
    End Function
End Module
