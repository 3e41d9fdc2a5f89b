' STAND-IN for the public map tile server that frmBing (004_seldaNia) downloads from; that server
' cannot be reached here and is not rebuilt. This is a local HTTP proxy on 127.0.0.1: point
' http_proxy at it and every tile request (.../tiles/<letter><quadkey>.jpeg) is answered with a
' 256x256 JPEG drawn from the quadkey in the URL (colour, grid and the quadkey as text).
' Usage: mono TileServer.exe [port]   (default 18004)

Public Module TileServer
    Public Const DEFAULTPORT As Integer = 18004
    Private _myListener As TcpListener

    Public Sub Main(ByVal sArgs() As String)
        Dim iPort As Integer = DEFAULTPORT
        If sArgs.Length > 0 Then iPort = CInt(sArgs(0))
        StartServer(iPort)
        Console.WriteLine("Tile stand-in listening on 127.0.0.1:" & iPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on 127.0.0.1:iPort and answers each connection on a pool thread.
    ''' </summary>
    Public Sub StartServer(ByVal iPort As Integer)
        Dim myThread As Threading.Thread
        _myListener = New TcpListener(IPAddress.Loopback, iPort)
        _myListener.Start()
        myThread = New Threading.Thread(AddressOf AcceptLoop)
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Dim myClient As TcpClient
        Do
            Try
                myClient = _myListener.AcceptTcpClient()
            Catch
                Exit Do
            End Try
            Threading.ThreadPool.QueueUserWorkItem(AddressOf AnswerClient, myClient)
        Loop
    End Sub

    ' The quadkey of a request for .../tiles/<letter><quadkey>.jpeg; "" when it names no tile.
    Private Function QuadKeyOf(ByVal sRequest As String) As String
        Dim iPos As Integer
        Dim sKey As String = ""
        If sRequest Is Nothing Then Return ""
        iPos = sRequest.IndexOf("/tiles/")
        If iPos < 0 Then Return ""
        iPos = iPos + 7
        If iPos < sRequest.Length Then
            If Char.IsLetter(sRequest(iPos)) Then iPos = iPos + 1
        End If
        Do While iPos < sRequest.Length
            If "0123".IndexOf(sRequest(iPos)) < 0 Then Exit Do
            sKey = sKey & sRequest(iPos)
            iPos = iPos + 1
        Loop
        If iPos >= sRequest.Length Then Return ""
        If sRequest(iPos) <> "."c Then Return ""
        Return sKey
    End Function

    Private Sub AnswerClient(ByVal oClient As Object)
        Dim myClient As TcpClient = CType(oClient, TcpClient)
        Dim ns As NetworkStream
        Dim sr As IO.StreamReader
        Dim sRequest As String
        Dim sLine As String
        Dim sQuadKey As String
        Dim bBody As Byte()
        Dim bHeader As Byte()
        Dim sHeader As String
        Try
            ns = myClient.GetStream()
            sr = New IO.StreamReader(ns, Text.Encoding.ASCII)
            'request line: GET http://host/tiles/h0213.jpeg?g=131 HTTP/1.1 (proxy form) or GET /tiles/...
            sRequest = sr.ReadLine()
            sLine = sRequest
            Do While Not sLine Is Nothing
                If sLine = "" Then Exit Do
                sLine = sr.ReadLine()
            Loop
            sQuadKey = QuadKeyOf(sRequest)
            If sQuadKey <> "" Then
                bBody = DrawTile(sQuadKey)
                sHeader = "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf
            Else
                bBody = Text.Encoding.ASCII.GetBytes("no tile in this request")
                sHeader = "HTTP/1.0 404 Not Found" & vbCrLf & "Content-Type: text/plain" & vbCrLf
            End If
            sHeader = sHeader & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
            bHeader = Text.Encoding.ASCII.GetBytes(sHeader)
            ns.Write(bHeader, 0, bHeader.Length)
            ns.Write(bBody, 0, bBody.Length)
            ns.Flush()
        Catch ex As Exception
            Console.WriteLine("Tile request failed: " & ex.Message)
        Finally
            myClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Draws the tile a quadkey names: its colour comes from the tile's x, y and level, with a
    ''' grid every 32 pixels, a border and the quadkey and x/y/level as text.
    ''' </summary>
    Public Function DrawTile(ByVal sQuadKey As String) As Byte()
        Dim iX As Integer = 0
        Dim iY As Integer = 0
        Dim iLevel As Integer = sQuadKey.Length
        Dim cBack As Color
        Dim bmp As New Bitmap(256, 256)
        Dim g As Graphics
        Dim myPen As New Pen(Color.FromArgb(60, 0, 0, 0))
        Dim myFont As New Font(FontFamily.GenericSansSerif, 9)
        Dim sKey As String = sQuadKey
        Dim ms As New IO.MemoryStream
        For Each c As Char In sQuadKey
            iX = iX * 2 + (AscW(c) - 48) Mod 2
            iY = iY * 2 + (AscW(c) - 48) \ 2
        Next
        cBack = Color.FromArgb(90 + (iX * 37) Mod 160, 90 + (iY * 53) Mod 160, 90 + ((iX + iY) * 29 + iLevel * 11) Mod 160)
        g = Graphics.FromImage(bmp)
        g.Clear(cBack)
        For i As Integer = 32 To 224 Step 32
            g.DrawLine(myPen, i, 0, i, 255)
            g.DrawLine(myPen, 0, i, 255, i)
        Next
        g.DrawRectangle(Pens.White, 0, 0, 255, 255)
        If sKey.Length > 9 Then sKey = sKey.Substring(0, 9) & vbLf & sKey.Substring(9)
        g.DrawString(sKey, myFont, Brushes.Black, 6, 100)
        g.DrawString("x" & iX & " y" & iY & " L" & iLevel, myFont, Brushes.Black, 6, 140)
        g.Dispose()
        myPen.Dispose()
        myFont.Dispose()
        bmp.Save(ms, ImageFormat.Jpeg)
        bmp.Dispose()
        Return ms.ToArray()
    End Function
End Module
