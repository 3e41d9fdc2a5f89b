''' <summary>
''' Converts a file of JSON feature lines, each holding a _CLASS and a WKT _GEOM, into binary PMM
''' tile files, a GRP index and a BAG archive. ConvertJFLtoGRP clears the target folder, loads the
''' style config, then streams the input: polygons, linestrings and plain points go through
''' mmWritePolyline, TEXT points and annotation go through mmWriteText, and attribute rows go to a
''' fixed-width LAY file. Both writers call OpenNewOutputFile, which picks a PMM by grid cell and
''' entity type and keeps it open in the shared _fin/_sw/_br fields until another cell or type is
''' needed. Once those streams are closed, ReBuildMMGroup turns each PMM header into a GRP row and
''' CreateGroupBag packs the PMM files into the BAG, once per subfolder when SPLIT is set.
''' </summary>
Public Class JFLtoGRP
    ''' <summary>
    ''' Base cell edge in map units. LoadStyleConfig replaces it from CELLSIZE with a floor of 200,
    ''' and OpenNewOutputFile multiplies it by 5 or 20 for large entities.
    ''' </summary>
    Dim DEFCELLSIZE As Double = 200
    ''' <summary>
    ''' Cell number and type letter of the PMM that is open now, so consecutive entities in the same
    ''' cell and of the same type reuse the open streams. The Finally block in ConvertJFLtoGRP
    ''' clears both.
    ''' </summary>
    Dim _scurrFileNum As String = ""
    Dim _scurrFileType As String = ""
    ''' <summary>
    ''' _sw and _br both wrap _fin, so they share one stream position. OpenFileNum opens all three
    ''' and they are closed together.
    ''' </summary>
    Dim _sw As System.IO.BinaryWriter
    Dim _br As System.IO.BinaryReader
    Dim _fin As System.IO.FileStream
    ''' <summary>
    ''' Created only when ATTRIBFIELDS is configured. DoFeatureAttributes writes nothing while it is
    ''' Nothing.
    ''' </summary>
    Dim _srLAY As System.IO.StreamWriter = Nothing
    ''' <summary>
    ''' Only its version is copied into the headers of new PMM files.
    ''' </summary>
    Dim _mmFileHeader As New mmFileHeader
    Dim _sStyleAttribute As String
    ''' <summary>
    ''' Style values from the GRID config lines, kept in file order. Position plus one is the style
    ''' index that FindStyleInx returns for line entity headers.
    ''' </summary>
    Dim _sStyleValuse As New List(Of String)
    Dim _sAnnoFields As String
    Dim _sAttribFields As String
    Dim _sAnnoHeight As String
    Dim _sCellSize As String
    Dim _bSplitIntoFolders As Boolean = False
    ''' <summary>
    ''' Full width of each LAY record, line break included: 64, or 128 when ATTRIBFIELDS has more
    ''' than one comma.
    ''' </summary>
    Dim _iFixedAttribLength As Integer = 64
    ''' <summary>
    ''' Stored as ID2 of line entities. It rises once per polygon, line or plain point, the same
    ''' features that get a LAY row, so LAY row n after the header matches ID2 n.
    ''' </summary>
    Dim _iEntNumber As Integer = 0

    Private _sExportFolder As String

    ''' <summary>
    ''' Writes 16 bytes: X then Y as doubles.
    ''' </summary>
    Public Class dPoint
        Public dX As Double
        Public dY As Double

        Sub New()

        End Sub

        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(dX)
            sw.Write(dY)
        End Sub
    End Class

    ''' <summary>
    ''' A node offset from the previous node in hundredths of a unit, as two Int16 values (4 bytes).
    ''' The Int16 range of ±32767 caps one step at about 327 units, which is why polylines split
    ''' steps at 320.
    ''' </summary>
    Private Class cpt2d
        Public x As Int16
        Public y As Int16

        Sub New()

        End Sub
        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(x)
            sw.Write(y)
        End Sub
    End Class

    ''' <summary>
    ''' One 96-byte GRP record: a 40-byte UTF-16 name, a type byte, 7 pad bytes, then min X/Y and
    ''' max X/Y, each pair followed by an 8-byte filler.
    ''' </summary>
    Public Class pmpGroup
        Public sName As String
        Public GRPtype As Byte
        Public dptMin As New dPoint
        Public dptMax As New dPoint

        ''' <summary>
        ''' Reads one record from the reader's current position. Any failure sets GRPtype to 99: on
        ''' an empty file ReadBytes returns no bytes and GetString(bData, 0, 40) throws, which is
        ''' how AddGROUPInfo detects a new GRP.
        ''' </summary>
        Sub New(br As IO.BinaryReader)
            Try
                dptMin = New dPoint
                dptMax = New dPoint

                ' 40 bytes of UTF-16 give up to 20 characters, cut at the first null.
                Dim bData As Byte() = br.ReadBytes(40)
                sName = System.Text.Encoding.Unicode.GetString(bData, 0, 40)
                Dim iPos As Integer = sName.IndexOf(vbNullChar)
                If iPos > -1 Then sName = sName.Substring(0, iPos)
                GRPtype = br.ReadByte
                ' Skips the 7 pad bytes. The 8-byte skips after each pair pass over the zero
                ' filler doubles that write emits.
                br.BaseStream.Seek(7, IO.SeekOrigin.Current)
                dptMin.dX = br.ReadDouble
                dptMin.dY = br.ReadDouble
                br.BaseStream.Seek(8, IO.SeekOrigin.Current)
                dptMax.dX = br.ReadDouble
                dptMax.dY = br.ReadDouble
                br.BaseStream.Seek(8, IO.SeekOrigin.Current)

            Catch
                GRPtype = 99
            End Try
        End Sub

        Sub New()

        End Sub

        ''' <summary>
        ''' ReDim Preserve cuts the UTF-16 name to 40 bytes or zero-pads it, so names over 20
        ''' characters are truncated. Seven ASCII spaces fill the pad, and each pair is followed by
        ''' a zero double, giving the same 96 bytes the reader expects.
        ''' </summary>
        Sub write(sw As System.IO.BinaryWriter)
            Dim bData As Byte() = System.Text.Encoding.Unicode.GetBytes(sName)
            ReDim Preserve bData(39)
            Dim btfmt As Byte() = System.Text.Encoding.ASCII.GetBytes("       ")
            Dim dBounds As Double = 0
            sw.Write(bData)
            sw.Write(GRPtype)
            sw.Write(btfmt)
            sw.Write(dptMin.dX)
            sw.Write(dptMin.dY)
            sw.Write(dBounds)
            sw.Write(dptMax.dX)
            sw.Write(dptMax.dY)
            sw.Write(dBounds)
        End Sub
    End Class


    ''' <summary>
    ''' One 28-byte BAG directory entry: a 20-byte ASCII name, then Int32 start offset and Int32
    ''' length. CreateGroupBag relies on that fixed size.
    ''' </summary>
    Public Class pmpBAG
        Public filename As String
        Public fStart As Integer
        Public fLen As Integer

        Sub New(br As IO.BinaryReader)
            Dim bData As Byte() = br.ReadBytes(20)
            filename = System.Text.Encoding.ASCII.GetString(bData, 0, 20)
            Dim iPos As Integer = filename.IndexOf(vbNullChar)
            If iPos > -1 Then filename = filename.Substring(0, iPos)
            fStart = br.ReadInt32
            fLen = br.ReadInt32
        End Sub
        Sub write(sw As System.IO.BinaryWriter)

            ' Writes the name, a null and spaces up to 20 bytes. An empty name gives a null plus
            ' 19 spaces. A name over 19 characters makes ipad negative, and New String then
            ' throws.
            Dim ipad As Integer = (20 - 1) - filename.Length
            Dim bData As Byte() = System.Text.Encoding.ASCII.GetBytes(filename & vbNullChar & New String(" "c, ipad))
            sw.Write(bData)
            sw.Write(fStart)
            sw.Write(fLen)
        End Sub
        Sub New()
            filename = ""
            fStart = 0
            fLen = 0
        End Sub
    End Class

    ''' <summary>
    ''' The 41-byte PMM file header: a version byte, the min and max points, and the cell size. The
    ''' writers reread it from offset 0, widen the bounds and write it back in place.
    ''' </summary>
    Public Class mmFileHeader
        Public version As Byte
        Public mmMin As New dPoint
        Public mmMax As New dPoint
        Public dCellSize As Double

        Sub New()

        End Sub
        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(version)
            sw.Write(mmMin.dX)
            sw.Write(mmMin.dY)
            sw.Write(mmMax.dX)
            sw.Write(mmMax.dY)
            sw.Write(dCellSize)
        End Sub
        Public Sub read(ByVal br As System.IO.BinaryReader)
            version = br.ReadByte
            mmMin.dX = br.ReadDouble
            mmMin.dY = br.ReadDouble
            mmMax.dX = br.ReadDouble
            mmMax.dY = br.ReadDouble
            dCellSize = br.ReadDouble
        End Sub
    End Class
    ''' <summary>
    ''' 14-byte entity header: type (2 line, 3 text), two Int32 IDs, an Int16 length and three index
    ''' bytes.
    ''' </summary>
    Public Class mmEntityHeader
        Public mmEntityType As Byte
        Public ID1 As Integer
        Public ID2 As Integer
        Public ilen As Short
        Public inxTheme As Byte
        Public inxFeatureCode As Byte
        Public inxMake As Byte
        Sub New()

        End Sub
        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(mmEntityType)
            sw.Write(ID1)
            sw.Write(ID2)
            sw.Write(ilen)
            sw.Write(inxTheme)
            sw.Write(inxFeatureCode)
            sw.Write(inxMake)
        End Sub
    End Class

    ''' <summary>
    ''' Reads a 34-byte area header: the min and max points, then an Int16 polygon count.
    ''' </summary>
    Public Class mmAreaHeader
        Public entMin As New dPoint
        Public entMax As New dPoint
        Public PolygonCnt As Short
        Sub New(ByVal br As System.IO.BinaryReader)
            entMin = New dPoint
            entMax = New dPoint

            entMin.dX = br.ReadDouble
            entMin.dY = br.ReadDouble
            entMax.dX = br.ReadDouble
            entMax.dY = br.ReadDouble
            PolygonCnt = br.ReadInt16
        End Sub
    End Class

    ''' <summary>
    ''' Reads a 16-byte index entry made of four Int32 values.
    ''' </summary>
    Public Class mmAreaSegmentInx
        Public ID1 As Integer
        Public ID2 As Integer
        Public fpos As Integer
        Public FileNum As Integer

        Sub New(ByVal br As System.IO.BinaryReader)
            ID1 = br.ReadInt32
            ID2 = br.ReadInt32
            fpos = br.ReadInt32
            FileNum = br.ReadInt32

        End Sub

    End Class

    ''' <summary>
    ''' Int16 node count written before the nodes. mmWritePolyline patches it in place after
    ''' splitting long steps.
    ''' </summary>
    Private Class mmLine_type
        Public NumNodes As Short

        Sub New()

        End Sub
        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(NumNodes)
        End Sub
    End Class

    ''' <summary>
    ''' 20-byte text record: position, height in tenths and orientation in tenths.
    ''' </summary>
    Private Class mmText_type
        Public Position As New dPoint
        Public iHgt As Short
        Public iOrien As Short
        Sub New()

        End Sub
        Public Sub write(ByVal sw As System.IO.BinaryWriter)
            sw.Write(Position.dX)
            sw.Write(Position.dY)
            sw.Write(iHgt)
            sw.Write(iOrien)
        End Sub
    End Class

    Private Class mmArea_type
        Public min As pelritoMaths.dPT
        Public max As pelritoMaths.dPT
        Public PolygonCount As Short

        Public Sub New()

        End Sub
    End Class

    Public Class mmDrawingStyle
        Public bForceFill As Boolean
        Public cColor As Drawing.Color
        Public iSym As Integer
        Public iLineStyle As Integer

        Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Returns the mean of all vertices, not the bounding-box centre, and passes back through dSize
    ''' the larger side of the bounding box. pts must hold at least one point, because pts(0) seeds
    ''' the bounds. Example: (0,0), (10,0), (10,4) give a centre of (6.67, 1.33) and dSize 10. A
    ''' closed polygon's repeated first point is counted twice.
    ''' </summary>
    Private Function CalcCentre(ByVal pts As List(Of pelritoMaths.dPT3d), ByRef dSize As Double) As dPoint
        Dim i As Integer
        Dim ret As New dPoint
        Dim dMin As New dPoint
        Dim dMax As New dPoint
        Dim ex, ey As Double

        dMin.dX = pts(0).X : dMin.dY = pts(0).Y
        dMax.dX = pts(0).X : dMax.dY = pts(0).Y

        ex = 0 : ey = 0
        For i = 0 To pts.Count - 1
            ex = ex + pts(i).X : ey = ey + pts(i).Y
            If pts(i).X < dMin.dX Then dMin.dX = pts(i).X
            If pts(i).X > dMax.dX Then dMax.dX = pts(i).X
            If pts(i).Y < dMin.dY Then dMin.dY = pts(i).Y
            If pts(i).Y > dMax.dY Then dMax.dY = pts(i).Y
        Next
        dSize = Math.Max(dMax.dX - dMin.dX, dMax.dY - dMin.dY)

        ret.dX = ex / pts.Count : ret.dY = ey / pts.Count
        Return ret
    End Function

    ''' <summary>
    ''' Builds the PMM path from the export folder, the optional tile subfolder, the cell number and
    ''' the type letter, then opens it and sets the shared stream fields. OpenNewOutputFile must
    ''' close the previous streams first.
    ''' </summary>
    Private Function OpenFileNum(ByVal sFileNum As String, ByVal sSubTile As String, ByVal strFileType As String) As Integer
        Dim sFilename As String
        Dim ret As Integer

        If _bSplitIntoFolders = False Then
            sFilename = _sExportFolder & "\" & sFileNum & strFileType & ".PMM"
        Else
            sFilename = _sExportFolder & "\" & sSubTile & "\" & sFileNum & strFileType & ".PMM"
        End If

        ' Creates the tile subfolder in split mode. It does nothing when the folder already
        ' exists.
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sFilename))

        ' OpenOrCreate lets a cell visited earlier in the run be appended to instead of
        ' overwritten.
        _fin = New System.IO.FileStream(sFilename, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        _sw = New System.IO.BinaryWriter(_fin)
        _br = New System.IO.BinaryReader(_fin)

        Return ret
    End Function
    ''' <summary>
    ''' Switches the shared streams to the PMM for the cell that holds cpt and the given type, and
    ''' leaves the writer at the end of the file. A new file first gets a header whose bounds start
    ''' at cpt.
    ''' </summary>
    Private Sub OpenNewOutputFile(ByVal cpt As dPoint, ByVal strType As String, Optional ByVal CellSize As Double = 0, Optional ByVal eSize As Double = 0)
        Dim sFileNum As String
        Dim SFileFolder As String
        Dim iLen As Integer = 5
        Dim sCellX As String
        Dim sCellY As String

        If CellSize = 0 Then CellSize = DEFCELLSIZE
        ' Larger entities go into coarser cells so they fall in a single file. With the default
        ' 200: eSize 1500 exceeds 1000, so the cell becomes 4000. eSize 300 gives 1000.
        If eSize > CellSize * 5 Then
            CellSize = CellSize * 20
        ElseIf eSize > CellSize Then
            CellSize = CellSize * 5
        End If

        ' Fewer digits per axis for coarse cells: 5 up to 999, 4 up to 9999, and 3 above that.
        If CellSize > 9999 Then
            iLen = 3
        ElseIf CellSize > 999 Then
            iLen = 4
        End If

        Dim sFmt As String = New String("0"c, iLen)
        ' Example with cell 200 and cpt (12345, 67890): Int gives 61 and 339, so sFileNum is
        ' "0006100339", the file is "0006100339L.PMM" and the split folder is "000003".
        sCellX = Int(cpt.dX / CellSize).ToString(sFmt)
        sCellY = Int(cpt.dY / CellSize).ToString(sFmt)

        sFileNum = sCellX & sCellY
        SFileFolder = sCellX.Substring(0, 3) & sCellY.Substring(0, 3)
        ' Same cell and type as the last entity: the streams stay open and the writer is not
        ' moved, so the caller's own header read and seek still apply.
        If sFileNum = _scurrFileNum And strType = _scurrFileType Then Exit Sub
        _scurrFileNum = sFileNum : _scurrFileType = strType
        If Not _sw Is Nothing Then _sw.Close() : _sw = Nothing
        If Not _br Is Nothing Then _br.Close() : _br = Nothing
        If Not _fin Is Nothing Then _fin.Close() : _fin = Nothing

        OpenFileNum(_scurrFileNum, SFileFolder, strType)

        ' Only an empty file gets a header. A reopened file keeps its first header, including the
        ' cell size recorded then.
        If _sw.BaseStream.Length = 0 Then
            Dim mmFileHeader As New mmFileHeader
            mmFileHeader.version = Me._mmFileHeader.version
            mmFileHeader.dCellSize = CellSize
            mmFileHeader.mmMin = cpt
            mmFileHeader.mmMax = cpt
            mmFileHeader.write(_sw)
        End If
        ' New entities are always appended after the header and after existing entities.
        _sw.Seek(0, IO.SeekOrigin.End)
    End Sub
    ''' <summary>
    ''' Returns the 1-based position of sStyleValue in _sStyleValuse. A value not in the list gets
    ''' the count, which is the last index, and an empty list gives 0. Example: list A, B, C gives 2
    ''' for "B" and 3 for "X".
    ''' </summary>
    Private Function FindStyleInx(ByVal sStyleValue As String) As Integer
        Dim ret As Integer = 1
        For Each s As String In _sStyleValuse
            If sStyleValue = s Then Return ret
            ret = ret + 1
        Next
        Return ret - 1
    End Function
    ''' <summary>
    ''' Appends one text entity (type 3, IDs 0) to the text PMM of the point's cell at the default
    ''' cell size, then widens that file's header bounds to include the point.
    ''' </summary>
    Private Sub mmWriteText(ByVal pt As pelritoMaths.dPT3d, ByVal strText As String, ByVal dHgt As Double, ByVal dOrien As Double)
        Dim iPos As Integer

        Dim mmFileHeader As New mmFileHeader
        Dim mmEntityHeader As New mmEntityHeader
        Dim mmText_type As New mmText_type
        Dim ptk As New dPoint : ptk.dX = pt.X : ptk.dY = pt.Y

        OpenNewOutputFile(ptk, "T", , 0)

        ' The reader shares the stream with the writer, so the position is saved before reading
        ' the header at offset 0 and restored before appending.
        iPos = _sw.BaseStream.Position
        '***********************
        _br.BaseStream.Position = 0
        mmFileHeader.read(_br)
        _sw.Seek(iPos, IO.SeekOrigin.Begin)

        mmEntityHeader.ID1 = 0
        mmEntityHeader.ID2 = 0
        mmEntityHeader.inxFeatureCode = 0
        mmEntityHeader.inxMake = 0
        mmEntityHeader.inxTheme = 0
        mmEntityHeader.mmEntityType = 3
        ' The 20-byte text record plus one ASCII byte per character, so "ABC" gives 23.
        mmEntityHeader.ilen = _
           strText.Length + 20
        mmEntityHeader.write(_sw)

        mmText_type.Position.dX = pt.X
        mmText_type.Position.dY = pt.Y
        ' Stored in tenths and truncated: 2.56 becomes 25. Orientation is likewise the asDegs
        ' result times ten, as a Short.
        mmText_type.iHgt = CShort(Int(dHgt * 10))
        mmText_type.iOrien = pelritoMaths.asDegs(dOrien) * 10

        mmText_type.write(_sw)

        ' Encoding.ASCII replaces characters outside ASCII with "?", so the byte count stays equal
        ' to strText.Length.
        Dim btext As Byte() = System.Text.Encoding.ASCII.GetBytes(strText)
        _sw.Write(btext)
        If ptk.dX < mmFileHeader.mmMin.dX Then mmFileHeader.mmMin.dX = ptk.dX
        If ptk.dY < mmFileHeader.mmMin.dY Then mmFileHeader.mmMin.dY = ptk.dY
        If ptk.dX > mmFileHeader.mmMax.dX Then mmFileHeader.mmMax.dX = ptk.dX
        If ptk.dY > mmFileHeader.mmMax.dY Then mmFileHeader.mmMax.dY = ptk.dY

        ' The header is rewritten at offset 0 with the widened bounds, then the writer returns to
        ' the end for the next entity.
        Dim fPos As Long = _sw.BaseStream.Length
        _sw.Seek(0, IO.SeekOrigin.Begin)
        mmFileHeader.write(_sw)
        _sw.Seek(fPos, IO.SeekOrigin.Begin)
    End Sub

    ''' <summary>
    ''' The nodes mmWritePolyline writes for pts: a step longer than 320 on either axis is cut
    ''' into 320-unit chunks along its longer axis, one more node for each chunk after the first.
    ''' </summary>
    Private Function CountWrittenNodes(ByVal pts As List(Of pelritoMaths.dPT3d)) As Integer
        Dim iRet As Integer = pts.Count
        Dim dStep As Double
        For i As Integer = 1 To pts.Count - 1
            dStep = Math.Max(Math.Abs(pts(i).X - pts(i - 1).X), Math.Abs(pts(i).Y - pts(i - 1).Y))
            ' Example: a step of 1000 gives Ceiling(3.125) = 4 chunks, so 3 nodes are added.
            If dStep > 320 Then iRet = iRet + Math.Ceiling(dStep / 320) - 1
        Next
        Return iRet
    End Function
    Private Sub GeneraliseNodeList(ByVal pts As List(Of pelritoMaths.dPT3d))
        Dim i As Integer = 0
        Dim iGeneral As Integer = 5
        ' Drops every fifth point, walking back from the second-to-last, and never removes the
        ' first or last point, until the written nodes (split nodes included) fit in 32000.
        ' 40000 points with short steps lose 8000 in one pass, leaving exactly 32000.
        While CountWrittenNodes(pts) > 32000 And pts.Count > 2
            i = pts.Count - 2
            Do Until i <= 0
                ' Removing from the end toward the start keeps the indexes still to be visited
                ' unchanged.
                pts.RemoveAt(i)
                i = i - iGeneral
            Loop
        End While
    End Sub
    ''' <summary>
    ''' Writes pts as one line entity (type 2) to the line PMM of its centre's cell: the first node
    ''' as absolute doubles, then Int16 offsets in hundredths. Steps of 320 or more are broken into
    ''' 320-unit chunks, and the node count and file bounds are kept current.
    ''' </summary>
    Private Function mmWritePolyline(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal sStyleValue As String, ByVal bClose As Boolean) As Long
        Dim iNodes As Integer
        Dim iPos As Integer
        Dim ret As Long
        Dim dPT1 As dPoint
        Const DX_MAXVAL As Integer = 320
        Dim dSize As Double = 0
        Dim cpt As New cpt2d
        Dim mmFileHeader As New mmFileHeader

        ' Closes a polygon by repeating its first point. This changes the caller's list.
        If bClose = True Then pts.Add(pts.First)
        dPT1 = CalcCentre(pts, dSize)
        OpenNewOutputFile(dPT1, "L", , dSize)

        Dim fPos As Long = _sw.BaseStream.Position
        '***********************
        _br.BaseStream.Position = 0
        ' Loads this file's current bounds so the loop below can widen them. The header is read
        ' from offset 0 and the writer is put back at the end.
        mmFileHeader.read(_br)
        _sw.Seek(fPos, IO.SeekOrigin.Begin)
        '***********************


        Dim mmEntityHeader1 As New mmEntityHeader
        Dim mmLineType1 As New mmLine_type
        mmEntityHeader1.inxFeatureCode = 0
        mmEntityHeader1.ID1 = 0
        ' Lines carry the running entity number. inxMake is 2 unless a style value is given, in
        ' which case it is that value's style index.
        mmEntityHeader1.ID2 = _iEntNumber
        mmEntityHeader1.ilen = 0
        mmEntityHeader1.inxTheme = 255
        mmEntityHeader1.inxMake = 2
        If sStyleValue <> "" Then mmEntityHeader1.inxMake = FindStyleInx(sStyleValue)

        mmEntityHeader1.mmEntityType = 2
        mmEntityHeader1.write(_sw)
        '**************LINE***************
        If CountWrittenNodes(pts) > 32000 Then GeneraliseNodeList(pts)
        With mmLineType1
            .NumNodes = pts.Count
            ' Position of the NumNodes field, kept so it can be rewritten after each split step.
            iPos = _sw.BaseStream.Length
            .write(_sw)
            iNodes = .NumNodes
            ' VB evaluates the For bound once, so raising .NumNodes inside the loop adds no
            ' iterations over pts.
            For i = 0 To .NumNodes - 1
                If i = 0 Then ' start of polyine
                    Dim mmpt0 As New dPoint
                    mmpt0.dX = pts.First.X
                    mmpt0.dY = pts.First.Y
                    mmpt0.write(_sw)
                Else
                    ' Both offsets under 320 times 100 stay within ±32000, inside Int16. A step of
                    ' exactly 320 takes the other branch, where the While loop does not run and
                    ' one offset of 32000 is written.
                    If Math.Abs(pts(i).X - pts(i - 1).X) < DX_MAXVAL And Math.Abs(pts(i).Y - pts(i - 1).Y) < DX_MAXVAL Then
                        cpt.x = (pts(i).X - pts(i - 1).X) * 100
                        cpt.y = (pts(i).Y - pts(i - 1).Y) * 100
                        cpt.write(_sw)
                    Else
                        Dim dx, dy As Double
                        Dim ddx, ddy As Long
                        Dim dptSeg1 As New dPoint
                        Dim dptSeg2 As New dPoint

                        dx = pts(i).X - pts(i - 1).X
                        dy = pts(i).Y - pts(i - 1).Y
                        ' The longer axis moves by ±320 each chunk and the other by the same
                        ' slope, truncated to Long. Example: dx 1000, dy 100 give chunks of (320,
                        ' 32).
                        If Math.Abs(dx) > Math.Abs(dy) Then
                            ddx = DX_MAXVAL * (dx / Math.Abs(dx))
                            ddy = ddx * (dy / dx)
                        Else
                            ddy = DX_MAXVAL * (dy / Math.Abs(dy))
                            ddx = ddy * (dx / dy)
                        End If
                        dptSeg1.dX = pts(i - 1).X
                        dptSeg1.dY = pts(i - 1).Y
                        Dim iNewNumNodes As Long = .NumNodes
                        ' Continuing the example: three chunks leave dx 40 and dy 4. That adds
                        ' three nodes, the same count CountWrittenNodes gives.
                        While Math.Abs(dx) > DX_MAXVAL Or Math.Abs(dy) > DX_MAXVAL
                            dptSeg2.dX = dptSeg1.dX + ddx
                            dptSeg2.dY = dptSeg1.dY + ddy
                            cpt.x = (dptSeg2.dX - dptSeg1.dX) * 100
                            cpt.y = (dptSeg2.dY - dptSeg1.dY) * 100
                            cpt.write(_sw)
                            dptSeg1.dX = dptSeg2.dX
                            dptSeg1.dY = dptSeg2.dY
                            dx = dx - ddx
                            dy = dy - ddy
                            iNewNumNodes = iNewNumNodes + 1
                        End While
                        ' The last offset runs from the last chunk end to the real vertex, so
                        ' rounding in ddx and ddy never shifts later nodes.
                        cpt.x = (pts(i).X - dptSeg1.dX) * 100
                        cpt.y = (pts(i).Y - dptSeg1.dY) * 100
                        cpt.write(_sw)
                        ' The stored count is patched at iPos right away, so the entity header
                        ' always matches the nodes written so far.
                        .NumNodes = iNewNumNodes
                        Dim iPos2 As Integer = _sw.BaseStream.Length
                        _sw.Seek(iPos, IO.SeekOrigin.Begin)
                        .write(_sw)
                        _sw.Seek(iPos2, IO.SeekOrigin.Begin)
                    End If
                End If

                ' Bounds are widened only by input vertices. Split nodes lie on the segments
                ' between them.
                If pts(i).X < mmFileHeader.mmMin.dX Then mmFileHeader.mmMin.dX = pts(i).X
                If pts(i).Y < mmFileHeader.mmMin.dY Then mmFileHeader.mmMin.dY = pts(i).Y
                If pts(i).X > mmFileHeader.mmMax.dX Then mmFileHeader.mmMax.dX = pts(i).X
                If pts(i).Y > mmFileHeader.mmMax.dY Then mmFileHeader.mmMax.dY = pts(i).Y
            Next
            Dim fPos2 As Long = _sw.BaseStream.Length
            _sw.Seek(0, IO.SeekOrigin.Begin)
            mmFileHeader.write(_sw)
            _sw.Seek(fPos2, IO.SeekOrigin.Begin)
        End With
        Return ret
    End Function

    ''' <summary>
    ''' Appends a 96-byte row for sPMP to the GRP file and widens the summary record at offset 0 to
    ''' cover the row's bounds.
    ''' </summary>
    Public Sub AddGROUPInfo(ByVal sGRP As String, ByVal sPMP As String, ByVal minE As Double, ByVal minN As Double, ByVal maxE As Double, ByVal maxN As Double, ByVal itype As Integer)
        Dim fgrp As New System.IO.FileStream(sGRP, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim sw As New System.IO.BinaryWriter(fgrp)
        Dim br As New System.IO.BinaryReader(fgrp)
        Dim pgSummary As New pmpGroup(br)
        Dim pgRow As New pmpGroup()
        ' A new or empty GRP reads as type 99. It gets a summary record with inverted ±9999999999
        ' bounds, so the first row sets both extremes.
        If pgSummary.GRPtype = 99 Then
            pgSummary.dptMin.dX = 9999999999 : pgSummary.dptMin.dY = 9999999999
            pgSummary.dptMax.dX = -9999999999 : pgSummary.dptMax.dY = -9999999999
            pgSummary.GRPtype = 0
            pgSummary.sName = ""
            pgSummary.write(sw)
        End If
        ' The trailing nulls end the name inside its 40-byte field when it is short enough.
        ' pmpGroup's reader cuts at the first null.
        pgRow.sName = sPMP & vbNullChar & vbNullChar
        pgRow.dptMin.dX = minE : pgRow.dptMin.dY = minN
        pgRow.dptMax.dX = maxE : pgRow.dptMax.dY = maxN
        pgRow.GRPtype = itype
        ' The row goes after every existing record, then the writer returns to offset 0 so the
        ' summary is rewritten in place.
        sw.Seek(0, IO.SeekOrigin.End)
        pgRow.write(sw)
        sw.Seek(0, IO.SeekOrigin.Begin)
        If pgRow.dptMin.dX < pgSummary.dptMin.dX Then pgSummary.dptMin.dX = pgRow.dptMin.dX
        If pgRow.dptMin.dY < pgSummary.dptMin.dY Then pgSummary.dptMin.dY = pgRow.dptMin.dY

        If pgRow.dptMax.dX > pgSummary.dptMax.dX Then pgSummary.dptMax.dX = pgRow.dptMax.dX
        If pgRow.dptMax.dY > pgSummary.dptMax.dY Then pgSummary.dptMax.dY = pgRow.dptMax.dY

        pgSummary.write(sw)
        sw.Close() : br.Close() : fgrp.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds the GRP from scratch from the headers of the PMM files in its folder, one row per
    ''' file with type 5.
    ''' </summary>
    Public Sub ReBuildMMGroup(ByVal sGRP As String)
        Dim ipmp As Integer = 0, itype As Integer
        Dim sFolder As String
        Dim sFileList As String()
        Dim strFile As String

        sFolder = System.IO.Path.GetDirectoryName(sGRP)
        pelritoUtils.DeleteFile(sGRP)
        ' Three passes order the rows as all area files, then line files, then text files.
        For itype = 1 To 3
            sFileList = System.IO.Directory.GetFiles(sFolder)
            For Each strFile In sFileList
                ' Only the name is upper-cased: the folder keeps its case, as case-sensitive file systems need.
                strFile = System.IO.Path.Combine(sFolder, System.IO.Path.GetFileName(strFile).ToUpper)
                If (itype = 1 And strFile.Contains("A.PMM")) Or _
                    (itype = 2 And strFile.Contains("L.PMM")) Or _
                    (itype = 3 And strFile.Contains("T.PMM")) Then
                    Dim sf As System.IO.FileStream
                    ' Only the 41-byte header is read, and the file is closed before AddGROUPInfo
                    ' opens the GRP.
                    sf = New System.IO.FileStream(strFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                    Dim br As New System.IO.BinaryReader(sf)
                    Dim mmfh As New mmFileHeader
                    mmfh.read(br)
                    br.Close() : sf.Close()
                    ' A header whose max X is -1 gets no GRP row.
                    If mmfh.mmMax.dX <> -1 Then AddGROUPInfo(sGRP, System.IO.Path.GetFileName(strFile), _
                                                             mmfh.mmMin.dX, mmfh.mmMin.dY, mmfh.mmMax.dX, mmfh.mmMax.dY, 5)
                    ipmp = ipmp + 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Removes the previous run's GRP, BAG, LAY and PMM output, in the target folder and in the
    ''' temp vector folder, so PMM files are not appended to old ones.
    ''' </summary>
    Private Sub ClearTargetFolder(ByVal sGRP As String)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sGRP))
        pelritoUtils.DeleteFile(sGRP)
        pelritoUtils.DeleteFile(System.IO.Path.ChangeExtension(sGRP, ".BAG"))
        pelritoUtils.DeleteFile(System.IO.Path.ChangeExtension(sGRP, ".LAY"))
        pelritoUtils.DeleteFiles(System.IO.Path.GetDirectoryName(sGRP), "*.PMM")
        pelritoUtils.DeleteFiles(pelritoUtils.GetTempFolder() & "\vector", "*.PMM")
    End Sub
    ''' <summary>
    ''' Turns one GRID CSV row (style value, colour name, fill, line style, symbol) into
    ''' "fill,R,G,B,symbol,thickness". Example: a Filled row with colour R=10, G=20, B=30, line Wide
    ''' and symbol Dot gives "1,10,20,30,3,2". An unknown line style or symbol gives 1.
    ''' </summary>
    Private Function BuildRedrawStyleEntry(ByVal sGridData As String) As String
        Dim ret As String = ""
        If pelritoUtils.getCSVField(2, sGridData, ",") = "Filled" Then
            ret = "1,"
        Else
            ret = "0,"
        End If
        Dim cCol As Drawing.Color = pelritoUtils.GetColorFromName(pelritoUtils.getCSVField(1, sGridData, ","))
        ret = ret & cCol.R & "," & cCol.G & "," & cCol.B & ","

        Dim iThk As Integer = 1
        Dim iSym As Integer = 1
        Select Case pelritoUtils.getCSVField(3, sGridData, ",")
            Case "Standard" : iThk = 1
            Case "Wide" : iThk = 2
            Case "End Nodes" : iThk = 3
        End Select

        Select Case pelritoUtils.getCSVField(4, sGridData, ",")
            Case "Cone" : iSym = 1
            Case "Square" : iSym = 2
            Case "Dot" : iSym = 3
            Case "Circle" : iSym = 4
            Case "Diamond" : iSym = 5
            Case "Triangle" : iSym = 6
        End Select

        ret = ret & iSym.ToString & "," & iThk.ToString

        Return ret
    End Function
    ''' <summary>
    ''' Resets the style state and rebuilds the COL file from the style file. Each line may set
    ''' several keys, and later lines override earlier ones. _sAnnoHeight and DEFCELLSIZE are not
    ''' reset here and keep their earlier values.
    ''' </summary>
    Private Sub LoadStyleConfig(ByVal sStyleFile As String, ByVal sCOLfile As String)
        _sStyleAttribute = ""
        _sAttribFields = ""
        _sAnnoFields = ""
        _bSplitIntoFolders = False
        _sStyleValuse.Clear()
        ' The COL file is deleted even when no style file exists, so no stale styles remain.
        pelritoUtils.DeleteFile(sCOLfile)
        If IO.File.Exists(sStyleFile) = False Then Exit Sub

        Dim lB As List(Of String) = pelritoUtils.ReadAllLines(sStyleFile)
        Dim sRedrawStyles As String = ""
        For Each sLine As String In lB
            Dim sTemp As String = pelritoUtils.ExtractJSONfield("STYLEFIELD", sLine)
            If sTemp <> "" Then _sStyleAttribute = sTemp
            sTemp = pelritoUtils.ExtractJSONfield("ANNOHEIGHT", sLine)
            If sTemp <> "" Then _sAnnoHeight = sTemp
            sTemp = pelritoUtils.ExtractJSONfield("CELLSIZE", sLine)
            If sTemp <> "" Then
                DEFCELLSIZE = pelritoUtils.ToDouble(sTemp)
                If DEFCELLSIZE < 200 Then DEFCELLSIZE = 200
            End If
            sTemp = pelritoUtils.ExtractJSONfield("SPLIT", sLine)
            If sTemp <> "" Then
                If sTemp = "1" Then _bSplitIntoFolders = True
            End If
            sTemp = pelritoUtils.ExtractJSONfield("ANNOFIELDS", sLine)
            If sTemp <> "" Then _sAnnoFields = sTemp
            sTemp = pelritoUtils.ExtractJSONfield("ATTRIBFIELDS", sLine)
            If sTemp <> "" Then _sAttribFields = sTemp
            sTemp = pelritoUtils.ExtractJSONfield("GRID", sLine)
            ' Rows with an empty colour field are skipped. The style value list and the COL lines
            ' are added in the same order, so style index n matches COL line n.
            If sTemp <> "" And pelritoUtils.getCSVField(1, sTemp, ",") <> "" Then
                _sStyleValuse.Add(pelritoUtils.getCSVField(0, sTemp, ","))
                sRedrawStyles = sRedrawStyles & BuildRedrawStyleEntry(sTemp) & Environment.NewLine
            End If
        Next
        ' No COL file is written when no GRID row qualified.
        If sRedrawStyles <> "" Then pelritoUtils.WriteCompleteFile(sCOLfile, sRedrawStyles)
    End Sub
    ''' <summary>
    ''' Writes one text entity per listed field with a non-empty value, stacked upward from a copy
    ''' of the anchor point. The height comes from ANNOHEIGHT, or 2 when that yields 0.
    ''' </summary>
    Private Sub DoFeatureAnnotate(ByVal ptToAnno As pelritoMaths.dPT3d, ByVal sJSON As String, ByVal sAnnoFields As String)
        Dim ptAnno As New pelritoMaths.dPT3d(ptToAnno.X, ptToAnno.Y, ptToAnno.Z)
        Dim dAnnoHgt As Double = pelritoUtils.ToDouble(_sAnnoHeight)
        If dAnnoHgt = 0 Then dAnnoHgt = 2
        Dim iNumAnnoLines As Integer = pelritoUtils.getCharCount(sAnnoFields, ",") + 1
        If iNumAnnoLines > 1 Then
            ' Centres the stack on the anchor. With 3 fields and height 2 the lines go at Y-3,
            ' Y-0.6 and Y+1.8. An empty value does not advance Y.
            ptAnno.Y -= (iNumAnnoLines * dAnnoHgt) / 2.0
        End If
        For iA As Integer = 0 To iNumAnnoLines - 1
            Dim sAnnoField As String = pelritoUtils.getCSVField(iA, sAnnoFields, ",")
            Dim sAnnoStr As String = pelritoUtils.ExtractJSONfield(sAnnoField, sJSON)
            If sAnnoStr <> "" Then
                mmWriteText(ptAnno, sAnnoStr, dAnnoHgt, 0)
                ptAnno.Y += (dAnnoHgt * 1.2)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cuts or space-pads s to exactly iLen characters: "AB" with 4 gives "AB  ".
    ''' </summary>
    Private Function FixStrLength(ByVal s As String, ByVal iLen As Integer) As String
        If s.Length > iLen Then
            s = s.Substring(0, iLen)
        End If
        If s.Length < iLen Then
            s = s & New String(" "c, iLen - s.Length)
        End If
        Return s
    End Function
    ''' <summary>
    ''' Writes one LAY record: every listed field's value followed by a comma, missing values left
    ''' empty.
    ''' </summary>
    Private Sub DoFeatureAttributes(ByVal sJSON As String, ByVal sFields As String)
        Dim sLayEnt As String = ""
        If _srLAY Is Nothing Then Exit Sub
        Dim iNumFields As Integer = pelritoUtils.getCharCount(sFields, ",") + 1
        For iA As Integer = 0 To iNumFields - 1
            Dim sAnnoField As String = pelritoUtils.getCSVField(iA, sFields, ",")
            Dim sAttribVal As String = pelritoUtils.ExtractJSONfield(sAnnoField, sJSON)
            sLayEnt = sLayEnt & sAttribVal & ","
        Next
        ' Shortens whole-number values such as "12.000000000000000" to "12".
        sLayEnt = sLayEnt.Replace(".000000000000000", "")
        ' 62 characters plus the CRLF set as NewLine make exactly the 64-character record, or 126
        ' plus 2 for 128.
        sLayEnt = FixStrLength(sLayEnt, _iFixedAttribLength - 2)
        _srLAY.WriteLine(sLayEnt)
    End Sub
    ''' <summary>
    ''' The extension check ignores case, so ".pmm" and ".PMP" both count.
    ''' </summary>
    Private Function isBagContent(ByVal sFile As String) As Boolean
        Dim sExt As String = System.IO.Path.GetExtension(sFile).ToUpper()
        If sExt = ".PMM" Then
            Return True
        ElseIf sExt = ".PMP" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Counts the PMM and PMP files in the BAG's folder, which is the number of directory slots
    ''' CreateGroupBag reserves.
    ''' </summary>
    Public Function GetBagContentFileCount(ByVal strBAGFile As String) As Integer
        Dim iRet As Integer = 0
        Dim sFiles As String() = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(strBAGFile), "*.*")
        For Each sFile As String In sFiles
            If isBagContent(sFile) Then iRet = iRet + 1
        Next
        Return iRet
    End Function
    ''' <summary>
    ''' Packs every PMM/PMP file in the folder into one BAG: a directory of 28-byte entries followed
    ''' by the files' bytes. The source files are deleted afterwards when bDelete is set.
    ''' </summary>
    Public Sub CreateGroupBag(ByVal strBAGFile As String, ByVal bDelete As Boolean)
        Dim iRet As Integer
        pelritoUtils.DeleteFile(strBAGFile)
        Dim lNumFiles As Long = GetBagContentFileCount(strBAGFile)
        Dim l As Long
        Dim fin As New System.IO.FileStream(strBAGFile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim sw As New System.IO.BinaryWriter(fin)
        Dim pmpbg As New pmpBAG
        Dim i As Integer
        ' Reserves one blank entry per file. Three files give an 84-byte directory, and the first
        ' file's data starts at offset 84.
        For l = 0 To lNumFiles - 1
            pmpbg.filename = ""
            pmpbg.write(sw)
            i = sw.BaseStream.Length
        Next

        iRet = 0
        Dim sFiles As String() = System.IO.Directory.GetFiles(System.IO.Path.GetDirectoryName(strBAGFile), "*.*")
        For Each sFile As String In sFiles
            If isBagContent(sFile) Then
                Dim fc As New System.IO.FileStream(sFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim brc As New System.IO.BinaryReader(fc)

                pmpbg.filename = System.IO.Path.GetFileName(sFile)
                ' Data is always appended at the current end, so the start offset is the BAG
                ' length before the copy. An empty source file still gets an entry with length 0.
                pmpbg.fStart = sw.BaseStream.Length
                pmpbg.fLen = brc.BaseStream.Length
                If pmpbg.fLen > 0 Then
                    Dim b As Byte() = brc.ReadBytes(brc.BaseStream.Length)
                    If b.Length = 0 Then MsgBox("Err1")
                    sw.Seek(0, IO.SeekOrigin.End)
                    sw.Write(b)
                Else
                    MsgBox("Err2")
                End If

                brc.Close() : fc.Close()
                If bDelete Then pelritoUtils.DeleteFile(sFile)

                ' Slot iRet sits at offset iRet × 28. The writer is then left there, which is why
                ' the next copy seeks to the end first.
                sw.Seek(iRet * 28, IO.SeekOrigin.Begin)
                pmpbg.write(sw)
                iRet = iRet + 1
            End If
        Next
        sw.Close() : fin.Close()
    End Sub
    ''' <summary>
    ''' The first LAY record: "***", the record width and the field names with outer commas trimmed,
    ''' padded to the same width as data rows.
    ''' </summary>
    Private Sub WriteLAYHeader(ByVal sFields As String)
        Dim sLayEnt As String
        sLayEnt = "***," & _iFixedAttribLength.ToString & "," & sFields.Trim(","c)
        sLayEnt = FixStrLength(sLayEnt, _iFixedAttribLength - 2)
        _srLAY.WriteLine(sLayEnt)
    End Sub
    Public Event eProgress(ByVal iPC As Integer)
    ''' <summary>
    ''' Raises eProgress with the byte position as a whole percentage: 2500 of 10000 gives 25.
    ''' </summary>
    Private Sub FireProgress(ByVal iFPos As Integer, ByVal iFileLen As Integer)
        Dim dPC As Double = (iFPos / iFileLen) * 100
        RaiseEvent eProgress(Int(dPC))
    End Sub
    ''' <summary>
    ''' Runs the whole conversion in order: output setup, one pass over the input lines, closing all
    ''' streams, then building the GRP and BAG files.
    ''' </summary>
    Public Sub ConvertJFLtoGRP(ByVal sJFL As String, ByVal sGRP As String, ByVal sStyleFile As String)
        _sExportFolder = IO.Path.GetDirectoryName(sGRP)
        _mmFileHeader.version = 2
        _mmFileHeader.mmMin.dX = 0
        _mmFileHeader.mmMin.dY = 0
        _mmFileHeader.mmMax.dX = 0
        _mmFileHeader.mmMax.dY = 0
        _iFixedAttribLength = 64
        ClearTargetFolder(sGRP)

        LoadStyleConfig(sStyleFile, System.IO.Path.ChangeExtension(sGRP, ".COL"))


        If _sAttribFields <> "" Then
            ' More than one comma, meaning three or more fields, doubles the LAY record width to
            ' 128.
            If pelritoUtils.getCharCount(_sAttribFields, ",") > 1 Then
                _iFixedAttribLength = 128
            End If
            _srLAY = New System.IO.StreamWriter(System.IO.Path.ChangeExtension(sGRP, ".LAY"))
            _srLAY.NewLine = vbCrLf
            WriteLAYHeader(_sAttribFields)
        End If
        _iEntNumber = 0
        Dim iFileLen As Integer = pelritoUtils.GetFileLength(sJFL)
        Dim iFPos As Integer
        Dim fStreamI As New System.IO.StreamReader(sJFL)
        Dim bChangeOfFeature As Boolean = False
        Try
            Do
                Dim sLine As String = fStreamI.ReadLine
                If sLine Is Nothing Then Exit Do
                ' StreamReader reads ahead in blocks, so this position, and with it the progress,
                ' advances in buffer-sized steps.
                iFPos = fStreamI.BaseStream.Position
                Dim s As String = ""
                Dim sFEATURECLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                Dim sWKT As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                bChangeOfFeature = False
                ' Lines without both a class and a geometry are skipped, though progress still
                ' fires for them.
                If sWKT <> "" And sFEATURECLASS <> "" Then
                    If sWKT.StartsWith("POLYGON") Then
                        'AREA ENTITIES
                        Dim pptsI As New List(Of pelritoMaths.dPT3d)
                        pelritoMaths.WKTtoPTS(sWKT, pptsI)
                        If _sStyleAttribute <> "" Then s = pelritoUtils.ExtractJSONfield(_sStyleAttribute, sLine)
                        ' Annotation is anchored at the polygon's centre as computed by
                        ' PolyCentre, and is written before the geometry.
                        If _sAnnoFields <> "" Then DoFeatureAnnotate(pelritoMaths.PolyCentre(pptsI), sLine, _sAnnoFields)
                        If _sAttribFields <> "" Then DoFeatureAttributes(sLine, _sAttribFields)
                        mmWritePolyline(pptsI, s, True)
                        ' Counted after the entity is written, so the LAY row and the ID2 both use
                        ' the number from before the increment.
                        _iEntNumber += 1
                    ElseIf sWKT.StartsWith("LINESTRING") Then
                        'LINE ENTITIES
                        Dim pptsI As New List(Of pelritoMaths.dPT3d)
                        pelritoMaths.WKTtoPTS(sWKT, pptsI)
                        If _sStyleAttribute <> "" Then s = pelritoUtils.ExtractJSONfield(_sStyleAttribute, sLine)
                        If _sAnnoFields <> "" Then DoFeatureAnnotate(pptsI.First, sLine, _sAnnoFields)
                        If _sAttribFields <> "" Then DoFeatureAttributes(sLine, _sAttribFields)
                        mmWritePolyline(pptsI, s, False)
                        _iEntNumber += 1
                    ElseIf sWKT.StartsWith("POINT") And sFEATURECLASS = "TEXT" Then
                        'TEXT ENTITIES
                        Dim pptI As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sWKT)
                        Dim sTEXTSTR As String = pelritoUtils.ExtractJSONfield("TEXTSTR", sLine)
                        Dim dTEXTHGT As Double = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("TEXTHGT", sLine))
                        Dim dTEXTROT As Double = pelritoUtils.ToDouble(pelritoUtils.ExtractJSONfield("TEXTROT", sLine))
                        If sTEXTSTR <> "" Then
                            ' TEXTROT is in degrees (the DXF's code 50); mmWriteText takes radians.
                            mmWriteText(pptI, sTEXTSTR, dTEXTHGT, dTEXTROT * Math.PI / 180.0)
                        End If
                    ElseIf sWKT.StartsWith("POINT") Then
                        ' A plain point becomes a one-node line entity holding only its absolute
                        ' position.
                        Dim pptsI As New List(Of pelritoMaths.dPT3d)
                        pptsI.Add(pelritoMaths.WKTtoPT(sWKT))
                        If _sStyleAttribute <> "" Then s = pelritoUtils.ExtractJSONfield(_sStyleAttribute, sLine)
                        If _sAnnoFields <> "" Then DoFeatureAnnotate(pptsI.First, sLine, _sAnnoFields)
                        If _sAttribFields <> "" Then DoFeatureAttributes(sLine, _sAttribFields)
                        mmWritePolyline(pptsI, s, False)
                        _iEntNumber += 1
                    End If
                End If
                FireProgress(iFPos, iFileLen)
                bChangeOfFeature = True

            Loop
        Finally
            '************************************
            '************************************
            If Not _sw Is Nothing Then _sw.Close() : _sw = Nothing
            If Not _br Is Nothing Then _br.Close() : _br = Nothing
            If Not _fin Is Nothing Then _fin.Close() : _fin = Nothing
            ' Clearing the cached cell and type makes the next conversion reopen its files instead
            ' of returning early in OpenNewOutputFile.
            _scurrFileNum = "" : _scurrFileType = ""
            If Not _srLAY Is Nothing Then _srLAY.Close() : _srLAY = Nothing

            fStreamI.Close()
        End Try
        '************************************
        '************************************
        If _bSplitIntoFolders = False Then
            ' This runs after the Finally block because ReBuildMMGroup reads PMM headers and
            ' CreateGroupBag copies whole files; both need the writers closed and flushed.
            ReBuildMMGroup(sGRP)
            CreateGroupBag(System.IO.Path.ChangeExtension(sGRP, ".BAG"), True)
        Else
            ' In split mode each tile subfolder gets its own GRP named after the folder, and its
            ' own BAG.
            Dim sFolders() As String = System.IO.Directory.GetDirectories(System.IO.Path.GetDirectoryName(sGRP))
            For Each sTile As String In sFolders
                Dim sGRPFile As String = sTile & "\" & System.IO.Path.GetFileName(sTile) & ".GRP"
                ReBuildMMGroup(sGRPFile)
                CreateGroupBag(System.IO.Path.ChangeExtension(sGRPFile, ".BAG"), True)
            Next
            ' The map's own GRP then lists the subfolders' GRP files.
            ReBuildMMGroupOfGroups(System.IO.Path.GetDirectoryName(sGRP))
        End If
        '************************************
        '************************************
    End Sub

    ''' <summary>
    ''' Builds a GRP in sFolder with one type-6 row per child folder that has its own GRP, each row
    ''' using the bounds from that child's summary record. Returns the new GRP's path.
    ''' </summary>
    Public Function ReBuildMMGroupOfGroups(ByVal sFolder As String) As String
        Dim sGroup As String
        Dim sChildGrops() As String
        ' The path is built before the loop reuses sFolder as its loop variable.
        sGroup = sFolder & "\" & IO.Path.GetFileName(sFolder) & ".GRP"
        pelritoUtils.DeleteFile(sGroup)
        sChildGrops = System.IO.Directory.GetDirectories(sFolder)
        For Each sFolder In sChildGrops

            Dim strFile As String = sFolder & "\" & IO.Path.GetFileName(sFolder) & ".GRP"
            If IO.File.Exists(strFile) Then
                Dim sf As System.IO.FileStream
                sf = New System.IO.FileStream(strFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Dim br As New System.IO.BinaryReader(sf)
                ' Reading from offset 0 gives the child's summary record, whose bounds cover all
                ' its rows.
                Dim pmpg As New pmpGroup(br)
                br.Close() : sf.Close()

                AddGROUPInfo(sGroup, System.IO.Path.GetFileName(strFile), _
                                                         pmpg.dptMin.dX, pmpg.dptMin.dY, pmpg.dptMax.dX, pmpg.dptMax.dY, 6)
            End If
        Next
        Return sGroup

    End Function
End Class
