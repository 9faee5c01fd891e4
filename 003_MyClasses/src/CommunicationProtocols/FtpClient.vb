Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CommunicationProtocols.FtpClient

    ''' <summary>
    ''' How the data connection is opened: PASV (the client connects) or PORT (the server connects).
    ''' </summary>
    Public Enum FtpDataConnectionType
        PASV
        PORT
    End Enum

    ''' <summary>
    ''' One entry of a directory listing.
    ''' </summary>
    Public Class FtpListItem
        Public Property Name As String
        Public Property Size As Long
    End Class

    ''' <summary>
    ''' FTP client on System.Net.FtpWebRequest: each command is one request in the working directory.
    ''' </summary>
    Public Class FtpClient
        ' A LIST line, Unix ("-rw-r--r-- 1 owner group 1234 Jan 01 12:00 name") or DOS ("01-01-20 12:00PM 1234 name").
        ' Sizes come from here, as servers may refuse SIZE in the ASCII type that FtpWebRequest leaves it in.
        Private Shared ReadOnly ListLine As New Regex("^(?:\S+\s.*?\s(?<size>\d+)\s+\w{3}\s+\d{1,2}\s+[\d:]{4,5}|" &
            "\d{2}-\d{2}-\d{2,4}\s+\d{1,2}:\d{2}(?:AM|PM)?\s+(?:<DIR>|(?<size>\d+)))\s+(?<name>.+)$")
        Private _Directory As Uri
        Private _ProgressPercentage As Integer
        Private _AsyncException As Exception

        Public Property DataConnectionType As FtpDataConnectionType
        Public Property Host As String
        Public Property Port As Integer = 21
        Public Property Credentials As NetworkCredential

        ''' <summary>
        ''' Progress of the last DownloadFileAsync, 0 to 100; 100 once the file is saved whole.
        ''' </summary>
        Public ReadOnly Property ProgressPercentage As Integer
            Get
                Return _ProgressPercentage
            End Get
        End Property

        ''' <summary>
        ''' Why the last DownloadFileAsync failed; Nothing while all is well.
        ''' </summary>
        Public ReadOnly Property AsyncException As Exception
            Get
                Return _AsyncException
            End Get
        End Property

        ''' <summary>
        ''' Reaches the server (SocketException when it can't), then logs in and asks for the working
        ''' directory (WebException when that fails).
        ''' </summary>
        Public Sub Connect()
            _Directory = New Uri("ftp://" & Host & ":" & Port & "/")
            Call New TcpClient(Host, Port).Close()
            Request(_Directory, WebRequestMethods.Ftp.PrintWorkingDirectory).Close()
        End Sub

        ''' <summary>
        ''' Sets the directory (absolute, or relative to the current one) of the requests that follow.
        ''' </summary>
        Public Sub ChangeWorkingDirectory(ByVal path As String)
            ' FtpWebRequest takes URI paths from the login directory; %2F roots an absolute one.
            _Directory = New Uri(_Directory, If(path.StartsWith("/"), "/%2F", "") & path.Trim("/"c) & "/")
        End Sub

        ''' <summary>
        ''' Lists the working directory.
        ''' </summary>
        Public Function GetList() As FtpListItem()
            Return List(_Directory)
        End Function

        ''' <summary>
        ''' Starts downloading remotePath (in the working directory) to localPath and returns at once;
        ''' watch ProgressPercentage and AsyncException.
        ''' </summary>
        Public Sub DownloadFileAsync(ByVal remotePath As String, ByVal localPath As String)
            _ProgressPercentage = 0
            _AsyncException = Nothing
            Dim remote As New Uri(_Directory, remotePath)
            Dim worker As New Thread(Sub() Download(remote, localPath))
            worker.IsBackground = True
            worker.Start()
        End Sub

        Private Sub Download(ByVal remote As Uri, ByVal localPath As String)
            Try
                Dim size As Long = List(remote)(0).Size
                Dim done As Long = 0
                Dim buffer(65535) As Byte
                Using response As FtpWebResponse = Request(remote, WebRequestMethods.Ftp.DownloadFile),
                        input As Stream = response.GetResponseStream(), output As New FileStream(localPath, FileMode.Create)
                    Dim n As Integer = input.Read(buffer, 0, buffer.Length)
                    Do While n > 0
                        output.Write(buffer, 0, n)
                        done += n
                        If size > 0 Then _ProgressPercentage = CInt(Math.Min(99, done * 100 \ size))
                        n = input.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
                _ProgressPercentage = 100
            Catch ex As Exception
                _AsyncException = ex
            End Try
        End Sub

        Private Function List(ByVal uri As Uri) As FtpListItem()
            Dim items As New List(Of FtpListItem)
            Using reader As New StreamReader(Request(uri, WebRequestMethods.Ftp.ListDirectoryDetails).GetResponseStream())
                Dim line As String = reader.ReadLine()
                Do While line IsNot Nothing
                    Dim m As Match = ListLine.Match(line)
                    If m.Success Then items.Add(New FtpListItem With {.Name = m.Groups("name").Value,
                        .Size = If(m.Groups("size").Success, CLng(m.Groups("size").Value), 0)})
                    line = reader.ReadLine()
                Loop
            End Using
            Return items.ToArray()
        End Function

        Private Function Request(ByVal uri As Uri, ByVal method As String) As FtpWebResponse
            Dim ftp As FtpWebRequest = CType(WebRequest.Create(uri), FtpWebRequest)
            ftp.Method = method
            ftp.Credentials = Credentials
            ftp.UsePassive = (DataConnectionType = FtpDataConnectionType.PASV)
            Return CType(ftp.GetResponse(), FtpWebResponse)
        End Function
    End Class

End Namespace
