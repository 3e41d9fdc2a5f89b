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
        _myListener = New TcpListener(IPAddress.Loopback, iPort)
        _myListener.Start()
        Dim myThread As New Threading.Thread(AddressOf AcceptLoop)
        myThread.IsBackground = True
        myThread.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim myClient As TcpClient
            Try
                myClient = _myListener.AcceptTcpClient()
            Catch
                Exit Do
            End Try
            Threading.ThreadPool.QueueUserWorkItem(AddressOf AnswerClient, myClient)
        Loop
    End Sub

    Private Sub AnswerClient(ByVal oClient As Object)
        Dim myClient As TcpClient = CType(oClient, TcpClient)
        Try
            Dim ns As NetworkStream = myClient.GetStream()
            Dim sr As New IO.StreamReader(ns, Text.Encoding.ASCII)
            'request line: GET http://host/tiles/h0213.jpeg?g=131 HTTP/1.1 (proxy form) or GET /tiles/...
            Dim sRequest As String = sr.ReadLine()
            Dim sLine As String = sRequest
            While sLine IsNot Nothing AndAlso sLine <> ""
                sLine = sr.ReadLine()
            End While
            Dim myMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(If(sRequest, ""), "/tiles/[a-zA-Z]?([0-3]+)\.")
            Dim bBody As Byte()
            Dim sHeader As String
            If myMatch.Success Then
                bBody = DrawTile(myMatch.Groups(1).Value)
                sHeader = "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf
            Else
                bBody = Text.Encoding.ASCII.GetBytes("no tile in this request")
                sHeader = "HTTP/1.0 404 Not Found" & vbCrLf & "Content-Type: text/plain" & vbCrLf
            End If
            sHeader = sHeader & "Content-Length: " & bBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
            Dim bHeader As Byte() = Text.Encoding.ASCII.GetBytes(sHeader)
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
        Dim iX As Integer = 0, iY As Integer = 0
        Dim iLevel As Integer = sQuadKey.Length
        For Each c As Char In sQuadKey
            iX = iX * 2 + (AscW(c) - 48) Mod 2
            iY = iY * 2 + (AscW(c) - 48) \ 2
        Next
        Dim cBack As Color = Color.FromArgb(90 + (iX * 37) Mod 160, 90 + (iY * 53) Mod 160, 90 + ((iX + iY) * 29 + iLevel * 11) Mod 160)
        Using bmp As New Bitmap(256, 256)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(cBack)
                Using myPen As New Pen(Color.FromArgb(60, 0, 0, 0))
                    For i As Integer = 32 To 224 Step 32
                        g.DrawLine(myPen, i, 0, i, 255)
                        g.DrawLine(myPen, 0, i, 255, i)
                    Next
                End Using
                g.DrawRectangle(Pens.White, 0, 0, 255, 255)
                Using myFont As New Font(FontFamily.GenericSansSerif, 9)
                    Dim sKey As String = sQuadKey
                    If sKey.Length > 9 Then sKey = sKey.Substring(0, 9) & vbLf & sKey.Substring(9)
                    g.DrawString(sKey, myFont, Brushes.Black, 6, 100)
                    g.DrawString("x" & iX & " y" & iY & " L" & iLevel, myFont, Brushes.Black, 6, 140)
                End Using
            End Using
            Using ms As New IO.MemoryStream
                bmp.Save(ms, ImageFormat.Jpeg)
                Return ms.ToArray()
            End Using
        End Using
    End Function
End Module
