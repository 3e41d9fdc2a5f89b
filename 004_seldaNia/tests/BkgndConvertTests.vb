''' <summary>
''' Each source kind becomes a background map (library)\(map)\(map).GRP whose rows and BAG entries
''' are read back. The tile job runs frmBing against the tile stand-in (stubs/TileServer).
''' </summary>
Public Class BkgndConvertTests
    ''' <summary>
    ''' Work folder for the sources that WriteSource creates; the library folder below lies inside
    ''' it, so both share one temporary tree.
    ''' </summary>
    Private ReadOnly _sWork As String = IO.Path.Combine(IO.Path.GetTempPath(), "seldaNiaTests")
    ' the library folder's name holds a space, as the default OS Data does
    Private ReadOnly _sLib As String = IO.Path.Combine(IO.Path.GetTempPath(), "seldaNiaTests", "OS Data")

    ''' <summary>
    ''' Copies the two resources the conversions read into the Daldarix Resources folder:
    ''' BkgndStyle.TXT is the style ConvertToLibrary passes to JFLtoGRP, and NZTM2000.DAT is the
    ''' coordinate system GetImageExtent loads for .INF corners.
    ''' </summary>
    Public Sub New()
        Dim sRes As String = IO.Path.Combine(GetMyDaldarixFolder(), "Resources")
        Dim sRepo As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs one parent folder at a time from the test binaries until it reaches the folder
        ' holding GisSuite.slnx, where the Daldarix resources are kept.
        Do Until IO.File.Exists(IO.Path.Combine(sRepo, "GisSuite.slnx"))
            ' The trailing slash is trimmed first: GetDirectoryName("/r/bin/") gives "/r/bin" and
            ' the first step would not move, while "/r/bin" gives "/r".
            sRepo = IO.Path.GetDirectoryName(sRepo.TrimEnd("/"c))
        Loop
        IO.Directory.CreateDirectory(sRes)
        For Each sFile As String In {"BkgndStyle.TXT", "NZTM2000.DAT"}
            ' Overwrite is on, so a second run finds the copies already there and does not throw.
            IO.File.Copy(IO.Path.Combine(sRepo, "Daldarix", "Resources", sFile), IO.Path.Combine(sRes, sFile), True)
        Next
        ' GetImageExtent builds Resources\(GPSCOORDSYS).DAT, so this value must name the file
        ' copied above.
        SetConfigSetting("GPSCOORDSYS", "NZTM2000")
        ' CreateDirectory makes every missing parent, so this also creates _sWork, which
        ' WriteSource needs.
        IO.Directory.CreateDirectory(_sLib)
    End Sub

    Private Function WriteSource(ByVal sName As String, ByVal sText As String) As String
        Dim sFile As String = IO.Path.Combine(_sWork, sName)
        ' "|" stands for a line break so sources fit on one code line: "0|SECTION|" is written as
        ' "0", "SECTION" and a closing LF.
        IO.File.WriteAllText(sFile, sText.Replace("|", vbLf))
        Return sFile
    End Function

    ''' <summary>
    ''' Reads fixed records by letting each pmpGroup consume its own bytes until the stream ends,
    ''' then drops the first; the file must hold at least the summary record or RemoveAt throws.
    ''' </summary>
    Private Function ReadGRP(ByVal sGRP As String) As List(Of JFLtoGRP.pmpGroup)
        Dim lRows As New List(Of JFLtoGRP.pmpGroup)
        Using br As New IO.BinaryReader(IO.File.OpenRead(sGRP))
            Do While br.BaseStream.Position < br.BaseStream.Length
                lRows.Add(New JFLtoGRP.pmpGroup(br))
            Loop
        End Using
        lRows.RemoveAt(0) 'the summary record
        Return lRows
    End Function

    ''' <summary>
    ''' Names of the BAG's directory entries in file order; the directory ends where the first
    ''' entry's data begins, so that offset bounds the loop.
    ''' </summary>
    Private Function ReadBAG(ByVal sBAG As String) As List(Of String)
        Dim lNames As New List(Of String)
        Using br As New IO.BinaryReader(IO.File.OpenRead(sBAG))
            Dim myEntry As New JFLtoGRP.pmpBAG(br)
            'the first file's data starts right after the directory
            Dim iDirLen As Integer = myEntry.fStart
            lNames.Add(myEntry.filename)
            Do While br.BaseStream.Position < iDirLen
                lNames.Add(New JFLtoGRP.pmpBAG(br).filename)
            Loop
        End Using
        Return lNames
    End Function

    ''' <summary>The bytes of the first BAG entry whose name ends with sSuffix.</summary>
    Private Function ReadBAGEntry(ByVal sBAG As String, ByVal sSuffix As String) As Byte()
        ' Scans the directory for a matching name and stops at its end; when nothing matches, the
        ' last entry read fails the assertion below.
        Using br As New IO.BinaryReader(IO.File.OpenRead(sBAG))
            Dim myEntry As New JFLtoGRP.pmpBAG(br)
            Dim iDirLen As Integer = myEntry.fStart
            Do Until myEntry.filename.EndsWith(sSuffix) Or br.BaseStream.Position >= iDirLen
                myEntry = New JFLtoGRP.pmpBAG(br)
            Loop
            Assert.EndsWith(sSuffix, myEntry.filename)
            ' fStart and fLen locate the entry's bytes, which lie after the directory.
            br.BaseStream.Position = myEntry.fStart
            Return br.ReadBytes(myEntry.fLen)
        End Using
    End Function

    ''' <summary>Rows and BAG entries name the same tiles, and all rows lie inside the given box.</summary>
    Private Function CheckMap(ByVal sMap As String, ByVal dMinE As Double, ByVal dMinN As Double, ByVal dMaxE As Double, ByVal dMaxN As Double) As List(Of JFLtoGRP.pmpGroup)
        ' Both files sit in (library)\(map)\, with the map name used for the folder and for the
        ' file names.
        Dim lRows As List(Of JFLtoGRP.pmpGroup) = ReadGRP(IO.Path.Combine(_sLib, sMap, sMap & ".GRP"))
        Assert.NotEmpty(lRows)
        ' Both lists are sorted first, so only the set of names must agree, not their order.
        Assert.Equal(lRows.Select(Function(r) r.sName).OrderBy(Function(s) s), ReadBAG(IO.Path.Combine(_sLib, sMap, sMap & ".BAG")).OrderBy(Function(s) s))
        For Each r In lRows
            ' Each row's corners must both fall inside the box, on each axis.
            Assert.InRange(r.dptMin.dX, dMinE, dMaxE) : Assert.InRange(r.dptMax.dX, dMinE, dMaxE)
            Assert.InRange(r.dptMin.dY, dMinN, dMaxN) : Assert.InRange(r.dptMax.dY, dMinN, dMaxN)
        Next
        Return lRows
    End Function

    <Fact>
    Public Sub GoCommandConvertsJFLWithoutDialog()
        ' A header record followed by three records, each ending in "},", of a polygon, a line and
        ' a text.
        Dim sJFL As String = WriteSource("roads.jfl", "{Name:""roads""},|" &
            "{_CLASS:""PC"",_FOID:""1"",_GEOM:""POLYGON(1748000 5427000 0,1748100 5427000 0,1748100 5427100 0,1748000 5427000 0)""},|" &
            "{_CLASS:""ROAD"",_FOID:""2"",_GEOM:""LINESTRING(1748000 5427000 0,1749000 5427250 0)""},|" &
            "{_CLASS:""TEXT"",_FOID:""3"",_GEOM:""POINT(1748050 5427050 0)"",TEXTSTR:""Wellington"",TEXTHGT:""2.5""},|")
        ' Runs the built program under mono with one argument, GO|source|library, quoted whole
        ' because the library path holds a space.
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seldaNia.exe") & """ ""GO|" & sJFL & "|" & _sLib & """") With {.UseShellExecute = False})
        ' A hung run is killed after 60 seconds, and HasExited then still holds; the map checks
        ' below decide the result.
        If Not p.WaitForExit(60000) Then p.Kill()
        Assert.True(p.HasExited)
        ' The box is the span of every coordinate in the three records, from 1748000,5427000 to
        ' 1749000,5427250.
        Dim lRows = CheckMap("roads", 1748000, 5427000, 1749000, 5427250)
        ' GRP type 5 marks a vector tile, as against 4 for the picture tiles frmBkgndConvert
        ' writes.
        Assert.Contains(lRows, Function(r) r.sName.EndsWith("L.PMM") And r.GRPtype = 5)
        Assert.Contains(lRows, Function(r) r.sName.EndsWith("T.PMM"))
        Assert.StartsWith("0,0,0,0,", IO.File.ReadAllText(IO.Path.Combine(_sLib, "roads", "roads.COL")))
    End Sub

    <Fact>
    Public Sub DXFBecomesMap()
        ' DXF group codes: 0 starts an entity, 8 names its layer, 10/20/30 and 11/21/31 are the
        ' line's ends, 40 the text height and 1 its string.
        Dim sDXF As String = WriteSource("site.dxf", "0|SECTION|2|ENTITIES|0|LINE|8|FENCE|10|1748000.0|20|5427000.0|30|0.0|11|1748050.0|21|5427080.0|31|0.0|" &
                                        "0|TEXT|8|LABELS|10|1748010.0|20|5427010.0|30|0.0|40|2.0|1|GATE|0|ENDSEC|0|EOF|")
        ' The map is named site after the source file and goes through ConvertDXFtoJFL and then
        ' JFLtoGRP.
        Call New frmBkgndConvert().AutoConvertNow(sDXF, _sLib)
        Dim lRows = CheckMap("site", 1748000, 5427000, 1748050, 5427080)
        Assert.Contains(lRows, Function(r) r.sName.EndsWith("L.PMM"))
        Assert.Contains(lRows, Function(r) r.sName.EndsWith("T.PMM"))
    End Sub

    <Fact>
    Public Sub MIDMIFBecomesMap()
        ' The .MID holds one attribute row per .MIF object (a point, then a three-node polyline)
        ' and is written first, since ConvertToLibrary reads it through its .MID name even when
        ' given the .MIF.
        WriteSource("parcels.MID", "1,""Peg""|2,""Boundary""|")
        Dim sMIF As String = WriteSource("parcels.MIF", "Version 300|Columns 2|  ID Integer|  NAME Char(20)|Data||Point 1748200 5427200|" &
                                         "    Symbol (35,0,12)|Pline 3|1748000 5427000|1748100 5427050|1748200 5427000|    Pen (1,2,0)|")
        Call New frmBkgndConvert().AutoConvertNow(sMIF, _sLib)
        Assert.Equal(2, CheckMap("parcels", 1748000, 5427000, 1748200, 5427200).Count)
    End Sub

    <Fact>
    Public Sub ShapefileBecomesMap()
        ' C shifts small offsets onto the 1748000,5427000 origin so the rings stay readable.
        Dim sSHP As String = IO.Path.Combine(_sWork, "lots.shp")
        Dim myFactory As New NetTopologySuite.Geometries.GeometryFactory()
        Dim C = Function(x As Double, y As Double) New NetTopologySuite.Geometries.Coordinate(1748000 + x, 5427000 + y)
        'a parcel with a hole: the shell and the hole become records of their own
        Dim myParcel = myFactory.CreatePolygon(myFactory.CreateLinearRing({C(0, 0), C(300, 0), C(300, 400), C(0, 400), C(0, 0)}),
                                               {myFactory.CreateLinearRing({C(100, 100), C(150, 100), C(150, 150), C(100, 100)})})
        Dim myAttribs As New NetTopologySuite.Features.AttributesTable()
        myAttribs.Add("NAME", "Lot 1")
        ' One feature with one NAME attribute; ConvertSHPtoJFL copies that attribute onto the
        ' shell's record and the hole's.
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures({New NetTopologySuite.Features.Feature(myParcel, myAttribs)}, sSHP)
        Call New frmBkgndConvert().AutoConvertNow(sSHP, _sLib)
        ' The box is the shell's extent, 300 by 400 units from the origin.
        Assert.Equal(2, CheckMap("lots", 1748000, 5427000, 1748300, 5427400).Count)
    End Sub

    <Fact>
    Public Sub WorldFiledTIFBecomesTile()
        ' A blank 200 by 100 picture; only its size matters, since the extent comes from the world
        ' file.
        Using bmp As New Bitmap(200, 100)
            bmp.Save(IO.Path.Combine(_sWork, "MAP.TIF"), Imaging.ImageFormat.Tiff)
        End Using
        ' Pixel size 0.5 across and -0.5 down, no rotation, top-left pixel centre at
        ' 1748000.25,5427099.75. The upper-case .TIF makes GetImageExtent look for .TFW first.
        WriteSource("MAP.TFW", "0.5|0|0|-0.5|1748000.25|5427099.75|")
        Call New frmBkgndConvert().AutoConvertNow(IO.Path.Combine(_sWork, "MAP.TIF"), _sLib)
        Dim r = Assert.Single(CheckMap("MAP", 1748000, 5427050, 1748100, 5427100))
        ' Traced: MinE 1748000.25-0.25=1748000, MaxN 5427099.75+0.25=5427100, MaxE
        ' 1748000+0.5*200=1748100, MinN 5427100-0.5*100=5427050.
        Assert.Equal({1748000.0, 5427050, 1748100, 5427100}, {r.dptMin.dX, r.dptMin.dY, r.dptMax.dX, r.dptMax.dY})
    End Sub

    <Fact>
    Public Sub SplitJFLBecomesGroupOfGroupsWithLayAndCol()
        ' Two records 20000 units apart in easting, the pole lacking the KIND attribute.
        Dim sJFL As String = WriteSource("split.jfl", "{Name:""split""},|" &
            "{_CLASS:""ROAD"",_FOID:""1"",_GEOM:""LINESTRING(1748000 5427000 0,1748100 5427050 0)"",NAME:""Main"",KIND:""A""},|" &
            "{_CLASS:""POLE"",_FOID:""2"",_GEOM:""POINT(1768000 5427000 0)"",NAME:""P1""},|")
        ' SPLIT makes the map a group of child groups, and ATTRIBFIELDS names the columns of the
        ' LAY file; ROAD has the only GRID style.
        Dim sStyle As String = WriteSource("split.sty", "{STYLEFIELD:""_CLASS"",SPLIT:""1"",ATTRIBFIELDS:""NAME,KIND""}|{GRID:""ROAD,Red,Filled,Wide,Square""}|")
        ' Called directly, without the form, so this style file replaces BkgndStyle.TXT.
        Call New JFLtoGRP().ConvertJFLtoGRP(sJFL, IO.Path.Combine(_sLib, "split", "split.GRP"), sStyle)
        Dim lRows = ReadGRP(IO.Path.Combine(_sLib, "split", "split.GRP"))
        Assert.Equal({"087271.GRP", "088271.GRP"}, lRows.Select(Function(r) r.sName).OrderBy(Function(s) s))
        ' Every row is a child group, GRP type 6.
        Assert.All(lRows, Sub(r) Assert.Equal(6, CInt(r.GRPtype)))
        Dim sSub As String = IO.Path.Combine(_sLib, "split", "088271", "088271")
        ' The child map's own rows and BAG directory list the same names in the same order.
        Assert.Equal(ReadGRP(sSub & ".GRP").Select(Function(r) r.sName), ReadBAG(sSub & ".BAG"))
        ' The easternmost row starts at the pole's easting.
        Assert.Equal(1768000, lRows.Max(Function(r) r.dptMin.dX))
        Assert.Equal("1,255,0,0,2,2", IO.File.ReadAllText(IO.Path.Combine(_sLib, "split", "split.COL")).Trim)
        Dim sLAY() As String = IO.File.ReadAllLines(IO.Path.Combine(_sLib, "split", "split.LAY"))
        ' A header row, then one row per record with its values in ATTRIBFIELDS order, left empty
        ' where a record has no such field.
        Assert.Equal({"***,64,NAME,KIND", "Main,A,", "P1,,"}, sLAY.Select(Function(l) l.Trim))
        'rows of 64 bytes with their CR LF
        Assert.Equal(3 * 64, New IO.FileInfo(IO.Path.Combine(_sLib, "split", "split.LAY")).Length)
    End Sub

    ''' <summary>
    ''' A second conversion on the same object opens its tiles again and takes only the new style
    ''' file's styles (the entity's style index, byte 54 of the tile, is its line in the new COL).
    ''' </summary>
    <Fact>
    Public Sub SecondConversionOnSameObjectStartsAfresh()
        Dim sJFL As String = WriteSource("again.jfl", "{Name:""again""},|" &
            "{_CLASS:""ROAD"",_FOID:""1"",_GEOM:""LINESTRING(1748000 5427000 0,1748100 5427050 0)""},|")
        Dim sStyle1 As String = WriteSource("again1.sty", "{STYLEFIELD:""_CLASS""}|{GRID:""PC,Black,Line,Standard,Dot""}|{GRID:""ROAD,Red,Line,Standard,Dot""}|")
        Dim sStyle2 As String = WriteSource("again2.sty", "{STYLEFIELD:""_CLASS""}|{GRID:""ROAD,Blue,Line,Standard,Dot""}|")
        Dim sGRP As String = IO.Path.Combine(_sLib, "again", "again.GRP")
        Dim myConverter As New JFLtoGRP
        ' Under the first style ROAD is the second GRID line, so its index is 2.
        myConverter.ConvertJFLtoGRP(sJFL, sGRP, sStyle1)
        Assert.Equal(2, CInt(ReadBAGEntry(IO.Path.ChangeExtension(sGRP, ".BAG"), "L.PMM")(54)))
        myConverter.ConvertJFLtoGRP(sJFL, sGRP, sStyle2)
        ' Only the second style's single line is left in the COL file, with nothing kept from the
        ' first.
        Assert.Equal("0,0,0,255,3,1", IO.File.ReadAllText(IO.Path.ChangeExtension(sGRP, ".COL")).Trim)
        Assert.Equal(1, CInt(ReadBAGEntry(IO.Path.ChangeExtension(sGRP, ".BAG"), "L.PMM")(54)))
    End Sub

    ''' <summary>
    ''' A text keeps its rotation (tenths of a degree at byte 73 of the tile), and a line capped at
    ''' 32000 nodes with a thousand steps over 320 units is stored whole: its deltas end at its last point.
    ''' </summary>
    <Fact>
    Public Sub RotatedTextAndLongLineAreStored()
        ' Builds 40000 points along one northing: 39000 steps of 1 unit and 999 steps of 400
        ' (every 40th step), ending at easting 2186600.
        Dim sbWKT As New Text.StringBuilder("LINESTRING(1748000 5427000 0")
        Dim dX As Double = 1748000
        For i As Integer = 1 To 39999
            dX += IIf(i Mod 40 = 0, 400, 1)
            sbWKT.Append("," & dX & " 5427000 0")
        Next
        Dim sJFL As String = WriteSource("rotlong.jfl", "{Name:""rotlong""},|" &
            "{_CLASS:""TEXT"",_FOID:""1"",_GEOM:""POINT(1748050 5427050 0)"",TEXTSTR:""Gate"",TEXTHGT:""2.5"",TEXTROT:""45.0""},|" &
            "{_CLASS:""ROAD"",_FOID:""2"",_GEOM:""" & sbWKT.ToString & ")""},|")
        Dim sGRP As String = IO.Path.Combine(_sLib, "rotlong", "rotlong.GRP")
        ' An empty style path: no style file is given.
        Call New JFLtoGRP().ConvertJFLtoGRP(sJFL, sGRP, "")
        Dim bText() As Byte = ReadBAGEntry(IO.Path.ChangeExtension(sGRP, ".BAG"), "T.PMM")
        ' 45.0 degrees is stored as 450 tenths.
        Assert.Equal(450, CInt(BitConverter.ToInt16(bText, 73)))
        Dim bLine() As Byte = ReadBAGEntry(IO.Path.ChangeExtension(sGRP, ".BAG"), "L.PMM")
        ' The node count is read at byte 55, the start easting as a double at 57, then per node
        ' four bytes whose first two hold the easting step in hundredths.
        Dim iNodes As Integer = BitConverter.ToInt16(bLine, 55)
        Dim dEndX As Double = BitConverter.ToDouble(bLine, 57)
        For i As Integer = 1 To iNodes - 1
            dEndX += BitConverter.ToInt16(bLine, 73 + (i - 1) * 4) / 100.0
        Next
        ' The stored node count must stay within the 32000 cap, though the line has 40000 points.
        Assert.InRange(iNodes, 2, 32000)
        ' Summing the stored steps must reach the line's true last easting, to the nearest unit.
        Assert.Equal(dX, dEndX, 0)
    End Sub

    ''' <summary>
    ''' Port 0 lets the system pick a free port; the listener is stopped at once so TileServer can
    ''' bind it, and the default proxy then sends frmBing's web requests to it.
    ''' </summary>
    Private Sub StartTileStandIn()
        Dim myPortFinder As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        myPortFinder.Start()
        Dim iPort As Integer = CType(myPortFinder.LocalEndpoint, Net.IPEndPoint).Port
        myPortFinder.Stop()
        Global.TileServer.TileServer.StartServer(iPort)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("127.0.0.1", iPort)
    End Sub

    ''' <summary>
    ''' Abort stops the whole draw (no tile of the next rows is fetched); the next draw, for Save,
    ''' fetches the rest and writes a JPEG-encoded OSMimage.jpg to the Temp folder.
    ''' </summary>
    <Fact>
    Public Sub TileSelectorAbortStopsDrawAndSaveWritesJpeg()
        StartTileStandIn()
        ' Here 0; the grey test sets 1 and checks that a tile's colour channels nearly match.
        SetConfigSetting("BINGBANDW", "0")
        Dim sTiles As String = IO.Directory.CreateDirectory(IO.Path.Combine(GetMyDaldarixFolder(), "Temp", "MapCacheBing", "18")).FullName
        'myConfigure clears "*.inf", which misses the .INF files on Linux; the counts below need none left
        Array.ForEach(IO.Directory.GetFiles(sTiles, "*.INF"), Sub(x) IO.File.Delete(x))
        Dim f As New frmBing
        f.myConfigure(-41.29, 174.78, "Abort")
        f.Show()
        Dim sImage As String = IO.Path.Combine(GetTempFolder(), "OSMimage.jpg")
        DeleteFile(sImage)
        Dim myBar As Control = f.Controls.Find("myProgressBar", True)(0)
        Dim lnkAbort As LinkLabel = CType(f.Controls.Find("lnkAbort", True)(0), LinkLabel)
        Dim iAtAbort As Integer = 0
        'the draw runs inside the test's pauses, so the abort link is clicked from a timer
        Dim tmrAbort As New Timer With {.Interval = 50}
        ' Clicks abort once at least three tiles have arrived; OnLinkClicked is protected, so it
        ' is reached by reflection and raises LinkClicked as a user click would.
        AddHandler tmrAbort.Tick, Sub()
                                      iAtAbort = IO.Directory.GetFiles(sTiles, "*.INF").Length
                                      If iAtAbort < 3 Then iAtAbort = 0 : Return
                                      tmrAbort.Stop()
                                      GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lnkAbort, {New LinkLabelLinkClickedEventArgs(lnkAbort.Links(0))})
                                  End Sub
        tmrAbort.Start()
        Dim dtEnd As Date = Now.AddSeconds(60)
        ' Ends once abort has been clicked and the progress bar is hidden, or after 60 seconds.
        Do Until (iAtAbort > 0 And Not myBar.Visible) Or Now > dtEnd
            pauseForSecs(0.2)
        Loop
        tmrAbort.Stop()
        ' No tile was added after the abort, so the rest of the draw was skipped.
        Assert.Equal(iAtAbort, IO.Directory.GetFiles(sTiles, "*.INF").Length)
        'Save is hidden on the form; a failed save's error box is closed from a timer
        Dim tmrClose As New Timer With {.Interval = 300}
        ' Every 300 ms closes any modal form other than frmBing.
        AddHandler tmrClose.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal And x IsNot f).ToList.ForEach(Sub(x) x.Close())
        tmrClose.Start()
        Dim btnSave As Button = CType(f.Controls.Find("btnSave", True)(0), Button)
        ' PerformClick raises Click only on a button that can be selected, which needs it visible.
        btnSave.Visible = True
        btnSave.PerformClick()
        dtEnd = Now.AddSeconds(60)
        Do Until IO.File.Exists(sImage) Or Now > dtEnd
            pauseForSecs(0.2)
        Loop
        tmrClose.Stop()
        f.Close()
        ' The Save draw fetched the remaining tiles, 81 in all.
        Assert.Equal(81, IO.Directory.GetFiles(sTiles, "*.INF").Length)
        Array.ForEach(IO.Directory.GetFiles(sTiles, "*.INF"), Sub(x) IO.File.Delete(x))
        Dim bImage() As Byte = IO.File.ReadAllBytes(sImage)
        ' FF D8 is the start-of-image marker every JPEG file begins with.
        Assert.Equal({&HFF, &HD8}, {bImage(0), bImage(1)})
    End Sub

    <Fact>
    Public Sub TileSelectorSavesGreyTilesAsMap()
        StartTileStandIn()
        SetConfigSetting("BINGBANDW", "1")
        Dim f As New frmBing
        f.myConfigure(-41.29, 174.78, "Test")
        f.Show()
        Dim sTiles As String = IO.Directory.CreateDirectory(IO.Path.Combine(GetMyDaldarixFolder(), "Temp", "MapCacheBing", "18")).FullName
        Dim dtEnd As Date = Now.AddSeconds(120)
        ' Waits for all 81 tiles or 120 seconds, whichever comes first.
        Do Until IO.Directory.GetFiles(sTiles, "*.INF").Length >= 81 Or Now > dtEnd
            pauseForSecs(0.2)
        Loop
        'Save ends with a message box: close it from a timer
        Dim tmrClose As New Timer With {.Interval = 300}
        AddHandler tmrClose.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal And x IsNot f).ToList.ForEach(Sub(x) x.Close())
        tmrClose.Start()
        CType(f.Controls.Find("btnSaveAll", True)(0), Button).PerformClick()
        tmrClose.Stop()
        ' Save All ends by closing and disposing the form.
        Assert.True(f.IsDisposed)
        Dim sMap As String = IO.Path.Combine(GetMyDaldarixFolder(), "OS Data", "Test", "Test")
        Dim lRows = ReadGRP(sMap & ".GRP")
        ' One GRP row per tile.
        Assert.Equal(81, lRows.Count)
        Assert.Equal(lRows.Select(Function(r) r.sName).OrderBy(Function(s) s), ReadBAG(sMap & ".BAG").OrderBy(Function(s) s))
        'NZTM of -41.29,174.78 is about 1749046,5427521
        Assert.All(lRows, Sub(r) Assert.InRange(r.dptMin.dX, 1748300, 1749800))
        Assert.All(lRows, Sub(r) Assert.InRange(r.dptMax.dY, 5426800, 5428300))
        Using br As New IO.BinaryReader(IO.File.OpenRead(sMap & ".BAG"))
            ' The first directory entry's data is decoded as a picture.
            Dim myEntry As New JFLtoGRP.pmpBAG(br)
            br.BaseStream.Position = myEntry.fStart
            Using bmp As New Bitmap(New IO.MemoryStream(br.ReadBytes(myEntry.fLen)))
                Dim c As Color = bmp.GetPixel(128, 200)
                ' Channel differences summing to at most 6 at a pixel mean the tile was stored in
                ' shades of grey.
                Assert.InRange(Math.Abs(CInt(c.R) - c.G) + Math.Abs(CInt(c.G) - c.B), 0, 6)
            End Using
        End Using
    End Sub
End Class
