''' <summary>
''' Converts a source (JFL, DXF, MID/MIF, SHP, a world-filed TIF/JPG/BMP, or a folder of map tiles
''' with .INF files) into the background map (library)\(map name)\(map name).GRP, with the tiles
''' packed in the .BAG beside it.
''' </summary>
Public Class frmBkgndConvert
    ' GRP row type of a picture tile (.PMP); vector tiles (.PMM) take 5 and child groups 6.
    Private Const GRPTYPE_PMP As Integer = 4

    ''' <summary>
    ''' Shows the source, library folder and map name; the conversion runs when the user presses
    ''' Convert.
    ''' </summary>
    Public Sub SetSourceFolder(ByVal sSource As String, ByVal sLibraryFolder As String)
        txtSource.Text = sSource
        txtLibrary.Text = GetLibraryFolder(sLibraryFolder)
        txtMapName.Text = IO.Path.GetFileNameWithoutExtension(sSource)
    End Sub

    ''' <summary>Converts at once into the target library folder, the map named after the source.</summary>
    Public Sub AutoConvertNow(ByVal sSource As String, ByVal sTarget As String)
        ConvertToLibrary(sSource, GetLibraryFolder(sTarget), IO.Path.GetFileNameWithoutExtension(sSource))
    End Sub

    ''' <summary>Converts the tiles (with their .INF corners) of a tile folder into the map sMapName.</summary>
    Public Sub ConfigureForBing(ByVal sTileFolder As String, ByVal sMapName As String)
        ConvertToLibrary(sTileFolder, GetLibraryFolder(""), sMapName)
    End Sub

    ''' <summary>
    ''' The OS Data folder when none is given and it exists, else the ALTERNATIVEFOLDER setting of
    ''' K-Overlay.txt, else the OS Data folder.
    ''' </summary>
    Private Function GetLibraryFolder(ByVal sFolder As String) As String
        Dim sOSData As String = GetMyDaldarixFolder() & "\OS Data"
        If sFolder = "" And Not IO.Directory.Exists(sOSData) Then sFolder = pelritoUtils.GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt", -1)
        If sFolder = "" Then sFolder = sOSData
        Return sFolder
    End Function

    Private Function ConvertToLibrary(ByVal sSource As String, ByVal sLibrary As String, ByVal sMapName As String) As Boolean
        Dim sGRP As String = sLibrary & "\" & sMapName & "\" & sMapName & ".GRP"
        Dim sJFL As String = GetTempFolder() & "\" & sMapName & ".JFL"
        Dim bOK As Boolean = True
        lblStatus.Text = "Converting " & sSource
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sGRP))
            DeleteFiles(IO.Path.GetDirectoryName(sGRP), "*.PMP")
            Select Case IO.Path.GetExtension(sSource).ToUpper
                Case ".JFL"
                    sJFL = sSource
                Case ".DXF"
                    bOK = New telveNix.JFLtoASCII().ConvertDXFtoJFL(sSource, sJFL, Environment.UserName)
                Case ".MID", ".MIF"
                    bOK = New telveNix.JFLtoASCII().ConvertMIDMIFtoJFL(IO.Path.ChangeExtension(sSource, ".MID"), sJFL, Environment.UserName)
                Case ".SHP"
                    ConvertSHPtoJFL(sSource, sJFL)
                Case Else
                    'a picture, or a folder of map tiles
                    Dim sImages() As String = {sSource}
                    If IO.Directory.Exists(sSource) Then sImages = IO.Directory.GetFiles(sSource)
                    bOK = ConvertImages(sImages, sGRP)
                    sJFL = ""
            End Select
            If bOK And sJFL <> "" Then
                Dim myJFLtoGRP As New JFLtoGRP
                myJFLtoGRP.ConvertJFLtoGRP(sJFL, sGRP, GetMyDaldarixFolder() & "\Resources\BkgndStyle.TXT")
            End If
        Catch ex As Exception
            Console.Error.WriteLine("Background conversion " & sSource & ":" & ex.Message)
            bOK = False
        End Try
        lblStatus.Text = IIf(bOK, "Converted to " & sGRP, "Conversion failed: " & sSource)
        Return bOK
    End Function

    ''' <summary>
    ''' Each shape becomes one JFL record of class (file name) with its attributes; a polygon's
    ''' rings and a multi-part shape's parts become records of their own.
    ''' </summary>
    Private Sub ConvertSHPtoJFL(ByVal sSHP As String, ByVal sJFL As String)
        Dim iFOID As Long = GenerateStartingFOID()
        Dim sClass As String = IO.Path.GetFileNameWithoutExtension(sSHP)
        Dim swJFL As IO.StreamWriter
        Dim sAttribs As String
        Dim myGeom As NetTopologySuite.Geometries.Geometry
        Dim myPoly As NetTopologySuite.Geometries.Polygon
        Dim lParts As List(Of NetTopologySuite.Geometries.Geometry)
        Dim pts As List(Of pelritoMaths.dPT3d)
        Dim sWKT As String
        swJFL = New IO.StreamWriter(sJFL)
        swJFL.WriteLine(welsaRio.ExportHelper.mkJobHeader(IO.Path.GetFileNameWithoutExtension(sJFL), Environment.UserName))
        For Each myFeature As NetTopologySuite.Features.Feature In NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(sSHP)
            sAttribs = ""
            For Each sName As String In myFeature.Attributes.GetNames()
                sAttribs = sAttribs & "," & welsaRio.ExportHelper.mkJSONpair(sName, Convert.ToString(myFeature.Attributes(sName)).Trim)
            Next
            For i As Integer = 0 To myFeature.Geometry.NumGeometries - 1
                myGeom = myFeature.Geometry.GetGeometryN(i)
                lParts = New List(Of NetTopologySuite.Geometries.Geometry)
                If TypeOf myGeom Is NetTopologySuite.Geometries.Polygon Then
                    myPoly = myGeom
                    lParts.Add(myPoly.Shell)
                    lParts.AddRange(myPoly.Holes)
                Else
                    lParts.Add(myGeom)
                End If
                For Each myPart As NetTopologySuite.Geometries.Geometry In lParts
                    pts = New List(Of pelritoMaths.dPT3d)
                    For Each c As NetTopologySuite.Geometries.Coordinate In myPart.Coordinates
                        pts.Add(New pelritoMaths.dPT3d(c.X, c.Y, IIf(Double.IsNaN(c.Z), 0, c.Z)))
                    Next
                    If TypeOf myGeom Is NetTopologySuite.Geometries.Point Then
                        sWKT = pelritoMaths.PTtoWKT(pts(0))
                    Else
                        sWKT = pelritoMaths.PolyLinetoWKT(pts, TypeOf myGeom Is NetTopologySuite.Geometries.Polygon)
                    End If
                    swJFL.WriteLine("{" & welsaRio.ExportHelper.mkJSONpair("_CLASS", sClass) & "," & welsaRio.ExportHelper.mkJSONpair("_FOID", iFOID.ToString) & "," & welsaRio.ExportHelper.mkJSONpair("_GEOM", sWKT) & sAttribs & "},")
                    iFOID += 1
                Next
            Next
        Next
        swJFL.Close()
    End Sub

    ''' <summary>
    ''' Each picture with a known extent becomes a .PMP tile (JPEG) and a GRP row; the tiles are
    ''' then packed into the BAG. False when no picture had an extent.
    ''' </summary>
    Private Function ConvertImages(ByVal sImages() As String, ByVal sGRP As String) As Boolean
        Dim myJFLtoGRP As New JFLtoGRP
        Dim iTile As Integer = 0
        Dim dMinE, dMinN, dMaxE, dMaxN As Double
        Dim sPMP As String
        Dim bmp As Bitmap
        Dim fs As IO.FileStream
        DeleteFile(sGRP)
        For Each sImage As String In sImages
            Select Case IO.Path.GetExtension(sImage).ToUpper
                Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".BMP"
                Case Else
                    Continue For
            End Select
            sPMP = (iTile + 1).ToString("00000") & ".PMP"
            bmp = LoadImageFromFileNoLocking(sImage)
            If Not GetImageExtent(sImage, bmp.Width, bmp.Height, dMinE, dMinN, dMaxE, dMaxN) Then
                bmp.Dispose()
                Continue For
            End If
            fs = New IO.FileStream(IO.Path.GetDirectoryName(sGRP) & "\" & sPMP, IO.FileMode.Create)
            bmp.Save(fs, Imaging.ImageFormat.Jpeg)
            fs.Close()
            bmp.Dispose()
            myJFLtoGRP.AddGROUPInfo(sGRP, sPMP, dMinE, dMinN, dMaxE, dMaxN, GRPTYPE_PMP)
            iTile += 1
        Next
        If iTile = 0 Then Return False
        myJFLtoGRP.CreateGroupBag(IO.Path.ChangeExtension(sGRP, ".BAG"), True)
        Return True
    End Function

    ''' <summary>
    ''' The extent from the world file beside the picture (.jgw, .jpgw or .wld style: pixel sizes
    ''' and the centre of the top-left pixel), else from the tile's .INF file (lng1,lat1,lng2,lat2
    ''' of the top-left and bottom-right corners) projected on the GPSCOORDSYS system.
    ''' </summary>
    Private Function GetImageExtent(ByVal sImage As String, ByVal iWidth As Integer, ByVal iHeight As Integer, _
                                    ByRef dMinE As Double, ByRef dMinN As Double, ByRef dMaxE As Double, ByRef dMaxN As Double) As Boolean
        Dim sExt As String = IO.Path.GetExtension(sImage).ToLower
        Dim sWorlds() As String = {sExt.Substring(0, 2) & sExt.Substring(sExt.Length - 1) & "w", sExt & "w", ".wld"}
        Dim lW As List(Of String)
        For i As Integer = 0 To sWorlds.Length - 1
            'the world file's name in the picture extension's own case: MAP.TIF has MAP.TFW
            If IO.Path.GetExtension(sImage) = sExt.ToUpper Then sWorlds(i) = sWorlds(i).ToUpper
            lW = ReadAllLines(IO.Path.ChangeExtension(sImage, sWorlds(i)))
            If lW.Count >= 6 Then
                dMinE = ToDouble(lW(4)) - ToDouble(lW(0)) / 2
                dMaxN = ToDouble(lW(5)) - ToDouble(lW(3)) / 2
                dMaxE = dMinE + ToDouble(lW(0)) * iWidth
                dMinN = dMaxN + ToDouble(lW(3)) * iHeight
                Return True
            End If
        Next
        Dim sINF As String = ReadCompleteFile(IO.Path.ChangeExtension(sImage, ".INF"))
        Dim sDAT As String = GetMyDaldarixFolder() & "\Resources\" & GetConfigSetting("GPSCOORDSYS") & ".DAT"
        Dim myCoordSys As DesktopCoordSysConverter
        Dim dE1, dN1, dE2, dN2, dZ As Double
        If sINF = "" Or Not IO.File.Exists(sDAT) Then Return False
        myCoordSys = New DesktopCoordSysConverter(sDAT)
        myCoordSys.LatLngAlttoENZ(getCSVFieldN(1, sINF, ","), getCSVFieldN(0, sINF, ","), 0, dE1, dN1, dZ)
        myCoordSys.LatLngAlttoENZ(getCSVFieldN(3, sINF, ","), getCSVFieldN(2, sINF, ","), 0, dE2, dN2, dZ)
        dMinE = Math.Min(dE1, dE2) : dMaxE = Math.Max(dE1, dE2)
        dMinN = Math.Min(dN1, dN2) : dMaxN = Math.Max(dN1, dN2)
        Return True
    End Function

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        btnConvert.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        ConvertToLibrary(txtSource.Text, txtLibrary.Text, txtMapName.Text)
        Me.Cursor = Cursors.Default
        btnConvert.Enabled = True
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
