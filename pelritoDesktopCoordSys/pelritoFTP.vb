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
    ''' <summary>
    ''' Passive until connect sets it; MakeRequest copies it into every request.
    ''' </summary>
    Private _bPassive As Boolean = True

    Public Sub ReadConfigFromSettings()
        Dim sPort As String
        _sServer = GetConfigSetting("FTPSERVER")
        _sUser = GetConfigSetting("FTPUSER")
        _sPassword = GetConfigSetting("FTPPASSWORD")
        sPort = GetConfigSetting("FTPPORT")
        ' A missing or non-numeric FTPPORT falls back to 21.
        If IsNumeric(sPort) Then _iPort = CInt(sPort) Else _iPort = 21
    End Sub
    Private Function MakeRequest(ByVal sRemotePath As String, ByVal sMethod As String) As FtpWebRequest
        Dim sUri As String
        Dim myRequest As FtpWebRequest
        ' Backslashes become slashes and leading slashes are dropped, so "\Recipient\File.ZIP"
        ' becomes "Recipient/File.ZIP" under the user's home folder.
        sUri = "ftp://" & _sServer & ":" & _iPort & "/" & sRemotePath.Replace("\", "/").TrimStart("/"c)
        myRequest = CType(WebRequest.Create(sUri), FtpWebRequest)
        myRequest.Method = sMethod
        myRequest.Credentials = New NetworkCredential(_sUser, _sPassword)
        myRequest.UsePassive = _bPassive
        ' Each request opens and closes its own control connection, so requests share no session
        ' state.
        myRequest.KeepAlive = False
        myRequest.Timeout = 30000
        Return myRequest
    End Function
    ''' <summary>
    ''' Logs in and lists the home folder to check that the server and account work.
    ''' bPassive chooses passive mode for this and later transfers.
    ''' </summary>
    Public Function connect(ByVal bPassive As Boolean) As Boolean
        ' Set before the checks, so even a failed connect changes the mode for later transfers.
        _bPassive = bPassive
        If _sServer = "" Then
            RaiseEvent eErrorMessage("No FTP server set (FTPSERVER)")
            Return False
        End If
        Try
            RaiseEvent eProgressMessage("Connecting to " & _sServer & "...")
            ' An empty path lists the home folder; only success matters, so the response is closed
            ' unread.
            MakeRequest("", WebRequestMethods.Ftp.ListDirectory).GetResponse().Close()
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
        Dim myRequest As FtpWebRequest
        Dim fsIn As FileStream = Nothing
        Dim sOut As Stream = Nothing
        Dim bBuffer(65535) As Byte
        Dim iRead As Integer
        Dim lSent As Long = 0
        ' Stops before the last element, the file name. "A\B\File.ZIP" creates "A/" and then
        ' "A/B/".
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
            myRequest = MakeRequest(sRemotePath, WebRequestMethods.Ftp.UploadFile)
            ' Text mode when bAscii, otherwise binary; RetrieveFromFTP does the same.
            myRequest.UseBinary = Not bAscii
            fsIn = New FileStream(sLocalFile, FileMode.Open, FileAccess.Read)
            sOut = myRequest.GetRequestStream()
            iRead = fsIn.Read(bBuffer, 0, bBuffer.Length)
            While iRead > 0
                sOut.Write(bBuffer, 0, iRead)
                lSent = lSent + iRead
                ' Raised once per buffer of up to 64 KiB, with the file's total size.
                RaiseEvent eProgressMessage("Sent " & lSent & " of " & fsIn.Length & " bytes")
                iRead = fsIn.Read(bBuffer, 0, bBuffer.Length)
            End While
            sOut.Close()
            fsIn.Close()
            ' The upload is completed and the server's reply read only after the request stream is
            ' closed, so server-side errors surface here.
            myRequest.GetResponse().Close()
            RaiseEvent eProgressMessage("Sent " & Path.GetFileName(sLocalFile))
            Return True
        Catch ex As Exception
            If Not sOut Is Nothing Then sOut.Close()
            If Not fsIn Is Nothing Then fsIn.Close()
            RaiseEvent eErrorMessage("FTP send failed: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Downloads sRemotePath into sLocalFile (overwritten). bAscii fetches in text mode, otherwise binary.
    ''' </summary>
    Public Function RetrieveFromFTP(ByVal sRemotePath As String, ByVal sLocalFile As String, ByVal bAscii As Boolean) As Boolean
        Dim myRequest As FtpWebRequest
        Dim myResponse As WebResponse = Nothing
        Dim sIn As Stream
        Dim fsOut As FileStream = Nothing
        Dim bBuffer(65535) As Byte
        Dim iRead As Integer
        Dim lGot As Long = 0
        Try
            RaiseEvent eProgressMessage("Fetching " & Path.GetFileName(sLocalFile) & "...")
            myRequest = MakeRequest(sRemotePath, WebRequestMethods.Ftp.DownloadFile)
            myRequest.UseBinary = Not bAscii
            myResponse = myRequest.GetResponse()
            sIn = myResponse.GetResponseStream()
            ' FileMode.Create replaces any existing local file, and an error part-way leaves the
            ' partial file in place.
            fsOut = New FileStream(sLocalFile, FileMode.Create, FileAccess.Write)
            iRead = sIn.Read(bBuffer, 0, bBuffer.Length)
            While iRead > 0
                fsOut.Write(bBuffer, 0, iRead)
                lGot = lGot + iRead
                ' No total is known for downloads, so only the running byte count is reported.
                RaiseEvent eProgressMessage("Received " & lGot & " bytes")
                iRead = sIn.Read(bBuffer, 0, bBuffer.Length)
            End While
            fsOut.Close()
            myResponse.Close()
            RaiseEvent eProgressMessage("Received " & Path.GetFileName(sLocalFile))
            Return True
        Catch ex As Exception
            If Not fsOut Is Nothing Then fsOut.Close()
            If Not myResponse Is Nothing Then myResponse.Close()
            RaiseEvent eErrorMessage("FTP retrieve failed: " & ex.Message)
            Return False
        End Try
    End Function
End Class
