Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports MyClasses
Imports MyClasses.CommunicationProtocols
Imports MyClasses.CommunicationProtocols.FtpClient

''' <summary>
''' Finds and downloads a newer installer over FTP. SearchNewVersion must run first, because it
''' connects the shared client and sets RemoteFileName, which Download needs. Callers read the flag
''' properties after each call to learn how far the process got.
''' </summary>
Public Class UpdateDownloader
    Private _FtpAddress As String
    Private _FtpPort As UInt16
    Private _Username As String
    Private _Password As String
    ''' <summary>
    ''' These three flags start False and are only ever set to True on success, so a failed step
    ''' leaves them False.
    ''' </summary>
    Private _ConnectionAvailable As Boolean = False
    Private _NewVersionLocalized As Boolean = False
    Private _SuccessfullyDonwloaded As Boolean = False
    Private _NewVersionName As String
    Private _SetupFilePath As String

    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents Label1 As Label
    Friend WithEvents Form1 As Form
    ''' <summary>
    ''' A single client is shared by both public methods: it is configured and connected in
    ''' SearchNewVersion and then reused, not reconnected, by Download.
    ''' </summary>
    Private FTP As New MyClasses.CommunicationProtocols.FtpClient.FtpClient
    Private RemoteFileName As String

    Public Property FtpAddress() As String
        Get
            Return _FtpAddress
        End Get
        Set(ByVal value As String)
            _FtpAddress = value
        End Set
    End Property

    Public Property FtpPort() As UInt16
        Get
            Return _FtpPort
        End Get
        Set(ByVal value As UInt16)
            _FtpPort = value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public ReadOnly Property ConnectionAvailable() As Boolean
        Get
            Return _ConnectionAvailable
        End Get
    End Property

    Public ReadOnly Property NewVersionLocalized() As Boolean
        Get
            Return _NewVersionLocalized
        End Get
    End Property

    Public ReadOnly Property SuccessfullyDonwloaded() As Boolean
        Get
            Return _SuccessfullyDonwloaded
        End Get
    End Property

    Public ReadOnly Property NewVersionName() As String
        Get
            Return _NewVersionName
        End Get
    End Property

    Public ReadOnly Property SetupFilePath() As String
        Get
            Return _SetupFilePath
        End Get
    End Property

    ''' <summary>
    ''' Builds the small progress window in code; Download shows it, and closes it when the download
    ''' ends.
    ''' </summary>
    Public Sub New()
        '
        'ProgressBar1
        '
        Me.ProgressBar1 = New ProgressBar
        Me.ProgressBar1.Location = New Point(12, 55)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New Size(308, 23)
        Me.ProgressBar1.TabIndex = 3
        '
        'Label1
        '
        Me.Label1 = New Label
        Me.Label1.AutoSize = True
        Me.Label1.Location = New Point(9, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New Size(124, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Downloading software ..."
        '
        'Form1
        '
        Me.Form1 = New Form
        Me.Form1.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.Form1.AutoScaleMode = AutoScaleMode.Font
        Me.Form1.ClientSize = New Size(332, 108)
        Me.Form1.Controls.Add(Me.ProgressBar1)
        Me.Form1.Controls.Add(Me.Label1)
        Me.Form1.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.Form1.Icon = My.Resources.ek_t
        Me.Form1.MaximizeBox = False
        Me.Form1.MinimizeBox = False
        Me.Form1.Name = "Form1"
        Me.Form1.StartPosition = FormStartPosition.CenterScreen
        Me.Form1.Text = "eNMS - Update Manager"
        Me.Form1.TopMost = True
    End Sub

    ''' <summary>
    ''' CurrentVersion needs at least three dot-separated integers, such as "2.4.7". If it has
    ''' fewer, or a part is not a number, the parsing below throws before the Try block and the
    ''' exception reaches the caller.
    ''' </summary>
    Public Sub SearchNewVersion(ByVal CurrentVersion As String, ByVal ProgramsPath As String)
        ' Removes any trailing slashes before the address is handed to the client as its host.
        If FtpAddress.EndsWith("/") Then FtpAddress = FtpAddress.TrimEnd("/"c)
        Dim arr() As String = CurrentVersion.Split(".")
        Dim currentMajor As Integer = CInt(arr(0))
        Dim currentMinor As Integer = CInt(arr(1))
        Dim currentBuild As Integer = CInt(arr(2))
        FTP.DataConnectionType = FtpDataConnectionType.PASV
        FTP.Host = FtpAddress
        FTP.Port = FtpPort
        FTP.Credentials = New NetworkCredential(Username, Password)
        Dim ftpList() As FtpListItem
        Dim remoteName As String
        Try
            FTP.Connect()
            Dim Network As MyClasses.NetworkInformation = MyClasses.NetworkInformation.LocalComputer
            ' On a machine joined to that domain, the listing comes from a fixed server directory;
            ' on any other machine it comes from the login directory.
            If Network.Status = MyClasses.NetworkInformation.JoinStatus.JoinedToDomain AndAlso
                    Network.DomainName = "SYREMEXTEL" Then FTP.ChangeWorkingDirectory("/export/dati/ute/Project/Syremex_Software_Suite/eNMS")
            ftpList = FTP.GetList()
        Catch ex As Exception
            ' Every connection or listing failure shows a message and returns, leaving all flags
            ' False. Name-resolution failures and socket errors are both reported as no Internet
            ' connection.
            If TypeOf ex Is WebException Then
                If (TryCast(ex, WebException)).Status = WebExceptionStatus.NameResolutionFailure Then
                    MsgBox("Connection to update server failed: no Internet connection." & vbNewLine &
                           "Please contact your network administrator.", MsgBoxStyle.Exclamation)
                Else
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End If
                Exit Sub
            Else
                If TypeOf ex Is SocketException Then
                    MsgBox("Connection to update server failed: no Internet connection." & vbNewLine &
                        "Please contact your network administrator.", MsgBoxStyle.Exclamation)
                    Exit Sub
                Else
                    MsgBox("Connection to update server failed: " & ex.Message, MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If
        End Try
        ' Reached only after connecting and listing succeeded.
        _ConnectionAvailable = True
        Dim ftpMajor As Integer = 0
        Dim ftpMinor As Integer = 0
        Dim ftpBuild As Integer = 0
        Dim ftpFileName As String
        ' Picks the installer name prefix that matches the process bitness, so a 32-bit process
        ' looks only for the x86 package.
        If Environment.Is64BitProcess Then
            ftpFileName = "eNMS-"
        Else
            ftpFileName = "eNMS_x86-"
        End If
        For Each fileInfo In ftpList
            If fileInfo.Name.StartsWith(ftpFileName) Then
                ' For a file named with the prefix followed by "2.4.7.msi", removing the prefix
                ' and ".msi" leaves "2.4.7", which splits into {"2","4","7"}.
                arr = fileInfo.Name.Substring(ftpFileName.Length).Replace(".msi", "").Split(".")
                Dim investigatedMajor As Integer = 0
                Dim investigatedMinor As Integer = 0
                Dim investigatedBuild As Integer = 0
                ' A matching name with fewer than three numeric parts ends the whole search. In
                ' that case ConnectionAvailable stays True, but no version is recorded.
                Try
                    investigatedMajor = CInt(arr(0))
                    investigatedMinor = CInt(arr(1))
                    investigatedBuild = CInt(arr(2))
                Catch ex As Exception
                    MsgBox("Error retrieving remote version: " & ex.Message, MsgBoxStyle.Exclamation)
                    Exit Sub
                End Try
                ' Compares major, then minor, then build, and keeps the highest. On an exact tie,
                ' the first file listed is kept.
                If investigatedMajor > ftpMajor Or (investigatedMajor = ftpMajor And investigatedMinor > ftpMinor) Or
                        (investigatedMajor = ftpMajor And investigatedMinor = ftpMinor And investigatedBuild > ftpBuild) Then
                    ftpMajor = investigatedMajor
                    ftpMinor = investigatedMinor
                    ftpBuild = investigatedBuild
                    remoteName = fileInfo.Name
                End If
            End If
        Next fileInfo
        ' ftpMajor still being 0 means no matching file was found. A remote version with major 0
        ' can never be chosen, because it never beats the starting 0.0.0.
        If ftpMajor <> 0 Then
            ' With current version 2.4.7 and remote 2.5.0, the majors are equal and 5 > 4, so the
            ' update is taken. With remote 2.4.7, nothing is taken.
            If ftpMajor > currentMajor Or (ftpMajor = currentMajor And ftpMinor > currentMinor) Or
                    (ftpMajor = currentMajor And ftpMinor = currentMinor And ftpBuild > currentBuild) Then
                RemoteFileName = remoteName
                _NewVersionLocalized = True
                _NewVersionName = ftpMajor & "." & ftpMinor & "." & ftpBuild
            End If
        End If
    End Sub

    Public Sub Download()
        ' DoEvents lets the window paint before the download loop starts.
        Form1.Show()
        Application.DoEvents()
        ' Saves to the user's temp folder under the file-name part of the remote path.
        ' SetupFilePath is set even if the download later fails.
        _SetupFilePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & My.Computer.FileSystem.GetName(RemoteFileName)
        ' attemptsLeft is decremented before each attempt: it is 1 during the first attempt and 0
        ' during the second, so at most two attempts are made.
        Dim attemptsLeft As Integer = 2
RETRY:  attemptsLeft -= 1
        FTP.DownloadFileAsync(RemoteFileName, _SetupFilePath)
        ' Polls the client's progress without blocking, and pumps messages so the bar updates. The
        ' loop ends at 100 percent or when the asynchronous download reports an exception.
        Do
            ProgressBar1.Value = FTP.ProgressPercentage
            Application.DoEvents()
        Loop Until FTP.ProgressPercentage = 100 OrElse FTP.AsyncException IsNot Nothing
        If FTP.AsyncException IsNot Nothing Then
            ' A nonzero Integer converts to True, so a failed first attempt retries once.
            If attemptsLeft Then GoTo RETRY
            MsgBox("Error while downloading " & RemoteFileName & ": " & FTP.AsyncException.Message, MsgBoxStyle.Exclamation)
            GoTo END_SUB
        End If
        ProgressBar1.Value = 100
        ' Holds the full bar on screen briefly before the window closes.
        Wait(800)
        _SuccessfullyDonwloaded = True
' Reached on both success and final failure, so the window is always closed.
END_SUB: Form1.Close()
    End Sub

End Class
