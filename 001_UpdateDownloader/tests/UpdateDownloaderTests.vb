Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' A pyftpdlib server on a free loopback port, serving a temp folder with several setups and other files.
Public Class FtpServerFixture
    Implements IDisposable
    ''' <summary>
    ''' The setup names are chosen by the bitness of the test process. The tests expect only names
    ''' with this prefix to count, even where the other prefix carries a higher version.
    ''' </summary>
    Public ReadOnly Prefix As String = If(Environment.Is64BitProcess, "eNMS-", "eNMS_x86-")
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Newest is 200,000 bytes (indexes 0 to 199999). Seeding Random with 1 fills it with the same
    ''' bytes on every run, and the download test compares the received file against them.
    ''' </summary>
    Public ReadOnly Newest(199999) As Byte
    Private ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Call New Random(1).NextBytes(Newest)
        ' This setup must win over 1.9.9, so the tests expect versions to compare part by part as
        ' numbers: as text, "1.9.9" would sort after "1.10.0".
        File.WriteAllBytes(Path.Combine(Folder, Prefix & "1.10.0.msi"), Newest)
        ' The setups of the other bitness and other names are newer, and must be ignored.
        For Each name In {Prefix & "1.2.3.msi", Prefix & "1.9.9.msi", If(Environment.Is64BitProcess, "eNMS_x86-", "eNMS-") & "9.0.0.msi",
                          "Other-9.0.0.msi", "readme.txt"}
            ' Each filler file holds only its own name as text, so none of them can match the
            ' contents of Newest.
            File.WriteAllText(Path.Combine(Folder, name), name)
        Next
        ' Binding to port 0 makes the OS pick a free port. The listener is stopped right away so
        ' that the pyftpdlib server can bind that port instead.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            $"-m pyftpdlib -i 127.0.0.1 -p {Port} -d ""{Folder}"" -u user -P pass") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Standard error is redirected, so it is read asynchronously to keep the server's log
        ' output from filling the pipe.
        Server.BeginErrorReadLine()
        ' This waits for the server to accept a connection, trying up to 100 times 100 ms apart
        ' (about 10 seconds). If it never accepts, the loop simply ends and the tests fail later.
        For i = 1 To 100
            Try
                Call New TcpClient("127.0.0.1", Port).Close()
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each call builds a new downloader, so the tests share one server but no downloader state.
    ''' </summary>
    Public Function Search(ByVal currentVersion As String) As UpdateDownloader.UpdateDownloader
        Dim updater As New UpdateDownloader.UpdateDownloader With {.FtpAddress = "127.0.0.1", .FtpPort = CUShort(Port), .Username = "user", .Password = "pass"}
        updater.SearchNewVersion(currentVersion, Folder)
        Return updater
    End Function

    ''' <summary>
    ''' WaitForExit makes sure the server process has ended before its folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class UpdateDownloaderTests
    Implements IClassFixture(Of FtpServerFixture)
    Private ReadOnly Ftp As FtpServerFixture

    Public Sub New(ByVal ftp As FtpServerFixture)
        Me.Ftp = ftp
    End Sub

    <Fact>
    Public Sub NewestSetupIsFoundAndOtherNamesIgnored()
        Dim updater = Ftp.Search("1.2.3")
        Assert.True(updater.NewVersionLocalized)
        Assert.Equal("1.10.0", updater.NewVersionName)
    End Sub

    <Fact>
    Public Sub NothingNewerWhenCurrentIsNewest()
        Dim updater = Ftp.Search("1.10.0")
        ' ConnectionAvailable is asserted as well, so that "nothing newer" cannot pass because the
        ' server was unreachable.
        Assert.True(updater.ConnectionAvailable)
        Assert.False(updater.NewVersionLocalized)
    End Sub

    ' Needs MONO_IOMAP=all under Mono: SetupFilePath is built with a backslash.
    <Fact>
    Public Sub DownloadArrivesWholeAtSetupFilePathInTemp()
        Dim updater = Ftp.Search("1.2.3")
        updater.Download()
        Assert.True(updater.SuccessfullyDonwloaded)
        Assert.Equal(Ftp.Newest, File.ReadAllBytes(updater.SetupFilePath))
        ' The setup is expected in the system temp folder under its file name on the server. It is
        ' deleted afterwards because the fixture removes only its own folder.
        Assert.True(File.Exists(Path.Combine(Path.GetTempPath(), Ftp.Prefix & "1.10.0.msi")))
        File.Delete(updater.SetupFilePath)
    End Sub
End Class
