Imports System.IO
Imports System.Net

''' <summary>
''' FTP client for sending and fetching files. The server, port, user and password come from the
''' settings FTPSERVER, FTPPORT, FTPUSER and FTPPASSWORD in K-Config.TXT. Remote paths may use
''' backslashes (e.g. "Recipient\File.ZIP") and are relative to the FTP user's home folder.
''' </summary>
Public Class pelritoFTP
    Public Event eProgressMessage(ByVal sMsg As String)
    Public Event eErrorMessage(ByVal sMsg As String)
    Private _sServer As String = ""
    Private _iPort As Integer = 21
    Private _sUser As String = ""
    Private _sPassword As String = ""
    Private _bPassive As Boolean = True

    Public Sub New()
    End Sub
    Public Sub ReadConfigFromSettings()
        Dim sPort As String
        _sServer = GetConfigSetting("FTPSERVER")
        _sUser = GetConfigSetting("FTPUSER")
        _sPassword = GetConfigSetting("FTPPASSWORD")
        sPort = GetConfigSetting("FTPPORT")
        If IsNumeric(sPort) Then _iPort = CInt(sPort) Else _iPort = 21
    End Sub
    Private Function MakeRequest(ByVal sRemotePath As String, ByVal sMethod As String) As FtpWebRequest
        Dim sUri As String
        sUri = "ftp://" & _sServer & ":" & _iPort & "/" & sRemotePath.Replace("\", "/").TrimStart("/"c)
        Dim myRequest As FtpWebRequest = CType(WebRequest.Create(sUri), FtpWebRequest)
        myRequest.Method = sMethod
        myRequest.Credentials = New NetworkCredential(_sUser, _sPassword)
        myRequest.UsePassive = _bPassive
        myRequest.KeepAlive = False
        myRequest.Timeout = 30000
        Return myRequest
    End Function
    ''' <summary>
    ''' Logs in and lists the home folder to check that the server and account work.
    ''' bPassive chooses passive mode for this and later transfers.
    ''' </summary>
    Public Function connect(ByVal bPassive As Boolean) As Boolean
        _bPassive = bPassive
        If _sServer = "" Then
            RaiseEvent eErrorMessage("No FTP server set (FTPSERVER)")
            Return False
        End If
        Try
            RaiseEvent eProgressMessage("Connecting to " & _sServer & "...")
            Using myResponse As FtpWebResponse = CType(MakeRequest("", WebRequestMethods.Ftp.ListDirectory).GetResponse(), FtpWebResponse)
            End Using
            RaiseEvent eProgressMessage("Connected to " & _sServer)
            Return True
        Catch ex As Exception
            RaiseEvent eErrorMessage("FTP connect failed: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uploads sLocalFile to sRemotePath, making the remote folders first when missing.
    ''' bAscii sends in text mode, otherwise binary.
    ''' </summary>
    Public Function SendToFTP(ByVal sLocalFile As String, ByVal sRemotePath As String, ByVal bAscii As Boolean) As Boolean
        Dim sFolders() As String = sRemotePath.Replace("\", "/").Trim("/"c).Split("/"c)
        Dim sFolder As String = ""
        For i As Integer = 0 To sFolders.Length - 2
            sFolder = sFolder & sFolders(i) & "/"
            Try
                ' Fails when the folder exists already, which is fine.
                MakeRequest(sFolder, WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
            Catch
            End Try
        Next
        Try
            RaiseEvent eProgressMessage("Sending " & Path.GetFileName(sLocalFile) & "...")
            Dim myRequest As FtpWebRequest = MakeRequest(sRemotePath, WebRequestMethods.Ftp.UploadFile)
            myRequest.UseBinary = Not bAscii
            Dim lSent As Long = 0
            Using fsIn As New FileStream(sLocalFile, FileMode.Open, FileAccess.Read), sOut As Stream = myRequest.GetRequestStream()
                Dim bBuffer(65535) As Byte
                Dim iRead As Integer = fsIn.Read(bBuffer, 0, bBuffer.Length)
                While iRead > 0
                    sOut.Write(bBuffer, 0, iRead)
                    lSent = lSent + iRead
                    RaiseEvent eProgressMessage("Sent " & lSent & " of " & fsIn.Length & " bytes")
                    iRead = fsIn.Read(bBuffer, 0, bBuffer.Length)
                End While
            End Using
            myRequest.GetResponse().Close()
            RaiseEvent eProgressMessage("Sent " & Path.GetFileName(sLocalFile))
            Return True
        Catch ex As Exception
            RaiseEvent eErrorMessage("FTP send failed: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Downloads sRemotePath into sLocalFile (overwritten). bAscii fetches in text mode, otherwise binary.
    ''' </summary>
    Public Function RetrieveFromFTP(ByVal sRemotePath As String, ByVal sLocalFile As String, ByVal bAscii As Boolean) As Boolean
        Try
            RaiseEvent eProgressMessage("Fetching " & Path.GetFileName(sLocalFile) & "...")
            Dim myRequest As FtpWebRequest = MakeRequest(sRemotePath, WebRequestMethods.Ftp.DownloadFile)
            myRequest.UseBinary = Not bAscii
            Dim lGot As Long = 0
            Using myResponse As WebResponse = myRequest.GetResponse(), sIn As Stream = myResponse.GetResponseStream(), fsOut As New FileStream(sLocalFile, FileMode.Create, FileAccess.Write)
                Dim bBuffer(65535) As Byte
                Dim iRead As Integer = sIn.Read(bBuffer, 0, bBuffer.Length)
                While iRead > 0
                    fsOut.Write(bBuffer, 0, iRead)
                    lGot = lGot + iRead
                    RaiseEvent eProgressMessage("Received " & lGot & " bytes")
                    iRead = sIn.Read(bBuffer, 0, bBuffer.Length)
                End While
            End Using
            RaiseEvent eProgressMessage("Received " & Path.GetFileName(sLocalFile))
            Return True
        Catch ex As Exception
            RaiseEvent eErrorMessage("FTP retrieve failed: " & ex.Message)
            Return False
        End Try
    End Function
End Class
