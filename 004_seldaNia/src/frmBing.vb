' Shows a grid of aerial map tiles around the latitude,longitude typed in txtLL and caches each
' tile as a JPEG under a per-zoom folder in the temp area. Entry is myConfigure or any UI event
' that enables TimerStartNextDraw, whose tick calls RedrawScreen. RedrawScreen converts the centre
' point to pixel and tile numbers, works out pixels-per-degree from that tile's corners, then
' walks the grid twice: first drawing tiles already cached, then downloading missing ones and
' drawing them. Saving sets _bdrawOnBitMap and _BMP so the next redraw composes into a bitmap that
' is written to disk at its end.
Imports System.Text
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Math


Public Class frmBing
	''' <summary>
	''' Pixels per degree of longitude (X) and latitude (Y) for the centre tile, set by RedrawScreen
	''' and read by Recentre to turn a click offset into degrees.
	''' </summary>
	Private _dMapScaleX As Double
	Private _dMapScaleY As Double
	''' <summary>
	''' Set by Escape or the abort link, cleared at the start of each redraw, and checked after
	''' every download and at the end of each row and pass.
	''' </summary>
	Private _bAbort As Boolean = False
    ''' <summary>
    ''' True while RedrawScreen runs; btnGrabAll polls it to wait for the redraw to finish.
    ''' </summary>
    Private _bDrawing As Boolean = False
    ''' <summary>
    ''' When True, RefreshMap draws into _BMP instead of onto the screen, and RedrawScreen saves and
    ''' frees _BMP when it ends.
    ''' </summary>
    Private _bdrawOnBitMap As Boolean = False
	Private _BMP As Bitmap
	''' <summary>
	''' Nonzero only during a batch grab; makes RedrawScreen show a message after its first pass.
	''' </summary>
	Private _iForcedCells As Integer = 0


	'these values here
	Private EarthRadius As Double = 6378137
	''' <summary>
	''' The square Mercator map reaches only this far north and south; LatLongToPixelXY clips
	''' latitudes to it.
	''' </summary>
	Private MinLatitude As Double = -85.05112878
	Private MaxLatitude As Double = 85.05112878
	Private MinLongitude As Double = -180
	Private MaxLongitude As Double = 180
	''' <summary>
	''' Empty until myConfigure sets it; ClearCacheFolder does nothing while it is empty.
	''' </summary>
	Private _sCacheRoot As String = ""

	''' <summary>
	''' Slippy-map tile containing a point, floored to whole tiles. Example: lat 0, lon 0, level 1
	''' gives (0+180)/360*2 = 1 and (1-log(1)/PI)/2*2 = 1, so tile (1,1).
	''' </summary>
	Private Sub LatLongToTile(ByVal lat As Double, ByVal lon As Double, ByVal level As Integer, ByRef tilex As Integer, _
								ByRef tiley As Integer
							 )
		tilex = Floor((lon + 180.0) / 360.0 * (2 ^ level))
		tiley = Floor((1 - Log(Tan(lat * PI / 180.0) + 1 / Cos(lat * PI / 180.0)) / PI) / 2 * (2 ^ level))
	End Sub

    ''' <summary>
    ''' Returns the north-west corner of tile (x,y); RedrawScreen calls it for (x,y) and (x+1,y+1)
    ''' to get a tile's two opposite corners. Latitude uses atan(sinh(myx)); tile (0,0) gives
    ''' longitude -180 and latitude about 85.0511.
    ''' </summary>
    Private Sub tileTolatlong(ByVal x As Integer, ByVal y As Integer, ByVal level As Integer, _
                                ByRef dLat As Double, ByRef dlong As Double
                             )
        Dim myx As Double
        myx = Math.PI - 2 * Math.PI * y / (2 ^ level)
        dlong = x / 2 ^ level * 360 - 180
        dLat = 180 / Math.PI * Math.Atan(0.5 * (Math.Exp(myx) - Math.Exp(-myx)))
    End Sub


	''' <summary>
	''' Draws one cached tile with its top-left at pixTL, then redraws the 4x4 black centre marker
	''' so it stays on top of every tile. If the file cannot be loaded or drawn it is deleted, so
	''' the second pass of RedrawScreen or a later redraw downloads it again.
	''' </summary>
	Private Sub RefreshMap(ByVal sCacheFile As String, ByVal pixTL As Point)
		Dim bigImage As Bitmap = Nothing
		Dim oGraphic As Graphics = Nothing
		Dim myPen As Pen = Nothing
		Try
            bigImage = LoadImageFromFileNoLocking(sCacheFile)

			If _bdrawOnBitMap Then
				oGraphic = Graphics.FromImage(_BMP)
			Else
				' Drawing straight onto the control is not persistent; the timer tick clears it
				' with picCanvas.Refresh before each redraw.
				oGraphic = picCanvas.CreateGraphics()
			End If

			oGraphic.DrawImage(bigImage, pixTL)

            myPen = New Pen(Color.Black, 2)
            oGraphic.DrawRectangle(myPen, New Rectangle(picCanvas.Width / 2 - 2, picCanvas.Height / 2 - 2, 4, 4))

		Catch ex As Exception
			DeleteFile(sCacheFile)
		Finally
			If Not myPen Is Nothing Then myPen.Dispose()
			If Not oGraphic Is Nothing Then oGraphic.Dispose()
			If Not bigImage Is Nothing Then bigImage.Dispose()
		End Try
	End Sub

	''' <summary>
	''' Writes one line in x-first order: longitude1,latitude1,longitude2,latitude2, six decimals
	''' each. Example: dY1=51.5, dX1=-0.1 begins the line with "-0.100000,51.500000".
	''' </summary>
	Private Sub WritePsuedoWorldFile(ByVal sFile As String, ByVal dY1 As Double, ByVal dX1 As Double, _
										ByVal dY2 As Double, ByVal dX2 As Double
									)
		Dim sTxt As String
		sTxt = dX1.ToString("0.000000") & "," & dY1.ToString("0.000000") & "," _
				& dX2.ToString("0.000000") & "," & dY2.ToString("0.000000")
		WriteCompleteFile(sFile, sTxt)
	End Sub


	''' <summary>
	''' Builds root\&lt;x&gt;x&lt;y&gt;.jpg; creating the folder on every call does no harm when it
	''' already exists.
	''' </summary>
	Private Function mkCacheFileName(ByVal sRootFolder As String, ByVal RunX As Integer, _
										ByVal RunY As Integer, ByVal iLevel As Integer
									)
		Dim sFolder As String = sRootFolder

		System.IO.Directory.CreateDirectory(sFolder)
		Dim sFile As String = sFolder & "\" & RunX & "x" & RunY & ".jpg"

		Return sFile
	End Function

#Region "bing cookbook"


	''' <summary>
	''' Clip(90, -85.05112878, 85.05112878) returns 85.05112878.
	''' </summary>
	Private Function Clip(ByVal n As Double, ByVal minValue As Double, ByVal maxValue As Double) As Double
		Return Min(Max(n, minValue), maxValue)
	End Function


	''' <summary>
	''' The map is 256 pixels per tile side times 2^level; level 18 gives 67,108,864 pixels.
	''' </summary>
	Private Function CalcMapSize(ByVal levelOfDetail As Integer) As UInteger
		Return 256UI << levelOfDetail
	End Function

	Private Sub LatLongToPixelXY(ByVal latitude As Double, ByVal longitude As Double, _
									ByVal levelOfDetail As Integer, _
									ByRef iPixelX As Integer, ByRef iPixelY As Integer
								)
		latitude = Clip(latitude, MinLatitude, MaxLatitude)
		longitude = Clip(longitude, MinLongitude, MaxLongitude)

		Dim x As Double = (longitude + 180) / 360
		Dim sinLatitude As Double = Sin(latitude * PI / 180)
		Dim y As Double = 0.5 - Log((1 + sinLatitude) / (1 - sinLatitude)) / (4 * PI)

		Dim mapSize As UInteger = CalcMapSize(levelOfDetail)
		' Adding 0.5 and then converting rounds to the nearest pixel. Example: lat 0, lon 0, level
		' 1 gives x = y = 0.5 and 0.5*512+0.5 = 256.5, which converts to pixel 256.
		iPixelX = CType(Clip(x * mapSize + 0.5, 0, mapSize - 1), Int32)
		iPixelY = CType(Clip(y * mapSize + 0.5, 0, mapSize - 1), Int32)
	End Sub

	''' <summary>
	''' Integer division, so pixel 600 is in tile 2.
	''' </summary>
	Private Sub PixelXYToTileXY(ByVal ipixelX As Integer, ByVal ipixelY As Integer, ByRef itileX As Integer, ByRef itileY As Integer)
		itileX = ipixelX \ 256
		itileY = ipixelY \ 256
	End Sub

	''' <summary>
	''' Each level gives one digit, most significant bit first: 1 if that bit of X is set, plus 2 if
	''' that bit of Y is set. Example: tile (3,5) at level 3 gives bits X=011 and Y=101, so digits
	''' 2,1,3 and the key "213".
	''' </summary>
	Private Function TileXYToQuadKey(ByVal itileX As Integer, ByVal itileY As Integer, ByVal ilevelOfDetail As Integer) As String

		Dim quadKey As New StringBuilder()
		For i As Integer = ilevelOfDetail To 1 Step -1
			Dim digit As Integer = 0
			Dim mask As Integer = 1 << (i - 1)
			If 0 <> (itileX And mask) Then
				digit += 1
			End If
			If 0 <> (itileY And mask) Then
				digit += 1
				digit += 1
			End If
			quadKey.Append(digit.ToString())
		Next
		Return quadKey.ToString()
	End Function

	Private Sub TileXYToPixelXY(ByVal tileX As Integer, ByVal tileY As Integer, ByRef pixelX As Integer, _
								ByRef pixelY As Integer
							   )
		pixelX = tileX * 256
		pixelY = tileY * 256
	End Sub

#End Region


	''' <summary>
	''' Pixels are clipped onto the map, then centred so x and y run from -0.5 to 0.5. The map
	''' centre gives y=0 and latitude 90-360*atan(1)/PI = 0.
	''' </summary>
	Private Sub PixelXYToLatLong(ByVal pixelX As Integer, ByVal pixelY As Integer, ByVal levelOfDetail As Integer, _
								 ByRef latitude As Double, ByRef longitude As Double)

		Dim mapSize As Double = CalcMapSize(levelOfDetail)
		Dim x As Double = (Clip(pixelX, 0, mapSize - 1) / mapSize) - 0.5
		Dim y As Double = 0.5 - (Clip(pixelY, 0, mapSize - 1) / mapSize)

		latitude = 90 - 360 * Atan(Exp(-y * 2 * PI)) / PI
		longitude = 360 * x

	End Sub


	Private Sub RedrawScreen(ByVal dLat As Double, ByVal dLng As Double, ByVal iZoom As Integer)
		Dim itileX As Integer = 0
		Dim itileY As Integer = 0


		' One cache folder per zoom level, so tile names need no level in them.
		Dim sRoot As String = _sCacheRoot & "\" & iZoom

		_bDrawing = True
		_bAbort = False
		'ready the cache folder
		System.IO.Directory.CreateDirectory(sRoot)

		Dim ipixelX As Integer
		Dim ipixelY As Integer

		LatLongToPixelXY(dLat, dLng, iZoom, ipixelX, ipixelY)
		PixelXYToTileXY(ipixelX, ipixelY, itileX, itileY)

		TileXYToPixelXY(itileX, itileY, ipixelX, ipixelY)
		Dim dLat1 As Double
		Dim dLng1 As Double

		' North-west corner of the centre tile.
		PixelXYToLatLong(ipixelX, ipixelY, iZoom, dLat1, dLng1)

		TileXYToPixelXY(itileX + 1, itileY + 1, ipixelX, ipixelY)
		Dim dLat2 As Double
		Dim dLng2 As Double

		' South-east corner, taken as the north-west corner of the next tile diagonally.
		PixelXYToLatLong(ipixelX, ipixelY, iZoom, dLat2, dLng2)

		' Treats the tile as linear in degrees, so these scales hold only near the centre tile.
		_dMapScaleY = 256 / (dLat1 - dLat2)
		_dMapScaleX = 256 / (dLng2 - dLng1)


		Dim ipixelXc As Integer = CType(picCanvas.Width / 2, Int32)
		Dim ipixelYc As Integer = CType(picCanvas.Height / 2, Int32)


		Dim xD As Double = dLat1 - dLat 'difer in latitude
		Dim yD As Double = dLng - dLng1 'diff in longitude

		' How far the requested point lies inside its tile, in pixels; subtracting it from the
		' canvas centre gives where the centre tile's top-left must go.
		Dim ixD As Integer = CType(yD * _dMapScaleX, Int32)
		Dim iyD As Integer = CType(xD * _dMapScaleY, Int32)

		ipixelXc -= ixD
		ipixelYc -= iyD

		' 9 by 9 tiles unless an extent is chosen; even sizes cannot be centred exactly.
		Dim itxm As Integer = 9
		Dim ityM As Integer = 9

        If cboExtents.Text = "1 Km" Then
            itxm = 16 : ityM = 16
        End If
        If cboExtents.Text = "2 Km" Then
            itxm = 25 : ityM = 25
        End If
        If cboExtents.Text = "3 Km" Then
            itxm = 36 : ityM = 36
        End If
        If cboExtents.Text = "4 Km" Then
            itxm = 49 : ityM = 49
        End If
        If cboExtents.Text = "5 Km" Then
            itxm = 64 : ityM = 64
        End If

		myProgressBar.Value = 0
		myProgressBar.Maximum = itxm * ityM
		myProgressBar.Visible = True

		' Tiles to the left of and above the centre tile. 9 gives 4; 16 gives 7.5, which converts
		' to 8.
		Dim ipicCnt As Integer = CType((itxm - 1) / 2, Int32)
		Dim ipicCntY As Integer = CType((ityM - 1) / 2, Int32)

		itileX -= ipicCnt
		itileY -= ipicCntY

		ipixelXc -= 256 * ipicCnt
		ipixelYc -= 256 * ipicCntY

		' Pass 1 draws only tiles already cached, so the screen fills quickly. Pass 2 downloads
		' the missing ones and draws every tile.
		For i As Integer = 1 To 2
			myProgressBar.Value = 0
			For iRunY As Integer = 0 To ityM - 1
				For iRunX As Integer = 0 To itxm - 1

					Dim sCacheFile As String = mkCacheFileName(sRoot, itileX + iRunX, itileY + iRunY, iZoom)
					If i > 1 And Not File.Exists(sCacheFile) Then

                        Dim myWebClient As New System.Net.WebClient
						Dim quadKey As String = TileXYToQuadKey(itileX + iRunX, itileY + iRunY, iZoom)

                        Dim sFromURL As String 'getting the tileserver from here is against bing TOU
                        sFromURL = "http://h0.ortho.tiles.virtualearth.net/tiles/h" & quadKey & ".jpeg?g=131"
						Try
							myWebClient.DownloadFile(sFromURL, sCacheFile)

							' Greyscale is applied once at download, so the cached file is already
							' converted; ChkGreyScale_CheckedChanged clears the cache for that
							' reason.
							If chkGreyScale.Checked Then
								ConvertToGreyScale(sCacheFile)
							End If

                            ' dLat1..dLng2 are reused here for this tile's corners; the scales
                            ' were already worked out above.
                            tileTolatlong(itileX + iRunX, itileY + iRunY, iZoom, dLat1, dLng1)
                            tileTolatlong(itileX + iRunX + 1, itileY + iRunY + 1, iZoom, dLat2, dLng2)

							WritePsuedoWorldFile(System.IO.Path.ChangeExtension(sCacheFile, ".INF"), dLat1, dLng1, dLat2, dLng2)
						Catch

						End Try
						myWebClient.Dispose()
						pauseForSecs(0.1)
						' Leaves only the column loop; the row and pass loops check the flag again
						' below.
						If _bAbort Then Exit For
					End If
					If File.Exists(sCacheFile) Then RefreshMap(sCacheFile, New Point(ipixelXc + iRunX * 256, ipixelYc + iRunY * 256))

					' Stops one short of Maximum, so the bar never reaches full.
					If myProgressBar.Value < myProgressBar.Maximum - 1 Then
						myProgressBar.Value += 1
					End If

				Next
				If _bAbort Then Exit For
			Next
			If i = 1 And _iForcedCells > 0 Then
				MsgBox("folders created:")
			End If
			If _bAbort Then Exit For
		Next
		myProgressBar.Visible = False
		_bDrawing = False

        ' Only after Save: the composed canvas goes to OSMimage.jpg in the Temp folder as a JPEG,
        ' then drawing returns to the screen.
        If _bdrawOnBitMap Then
            _BMP.Save((GetTempFolder() & "\OSMimage.jpg").Replace("\", "/"), ImageFormat.Jpeg)
            _bdrawOnBitMap = False
            _BMP.Dispose()
            _BMP = Nothing

        End If
	End Sub

	''' <summary>
	''' Overwrites the cached tile with a brightened grey version. Every output R, G and B is
	''' 1.5*(0.3R+0.59G+0.11B) and alpha is kept, so mid grey 0.5 becomes 0.75 and white goes past 1
	''' and is capped at full white.
	''' </summary>
	Private Sub ConvertToGreyScale(ByVal sCacheFile As String)
		Dim bigImage As Bitmap = LoadImageFromFileNoLocking(sCacheFile)

		'now convert to greyscale
		'in AutoCad we want to be able to 'change' the colour
		'the layer uses (default white) with tis background
		'['cos anycad can 'change the colour of their layers
		'so OURs must be 'changable' by the user!

		'########################################################

		Dim ia As New ImageAttributes()
		Dim multiplier As Single = 1.5F

		Dim mx As Single()() = { _
		   New Single() {0.3F * multiplier, 0.3F * multiplier, 0.3F * multiplier, 0, 0}, _
		   New Single() {0.59F * multiplier, 0.59F * multiplier, 0.59F * multiplier, 0, 0}, _
		   New Single() {0.11F * multiplier, 0.11F * multiplier, 0.11F * multiplier, 0, 0}, _
		   New Single() {0, 0, 0, 1, 0}, _
		   New Single() {0, 0, 0, 0, 1}}


		Dim cm As New ColorMatrix(mx)
		ia.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)

		Dim bmpNew As New Bitmap(bigImage.Width, bigImage.Height)

		Dim g As Graphics = Graphics.FromImage(bmpNew)

		g.DrawImage(bigImage, New Rectangle(0, 0, bigImage.Width, _
		   bigImage.Height), 0, 0, bigImage.Width, _
		   bigImage.Height, GraphicsUnit.Pixel, ia)
		g.Dispose()


		bmpNew.Save(sCacheFile.Replace("\", "/"))
		bmpNew.Dispose()
		bigImage.Dispose()

	End Sub

	Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
		_bAbort = False
		' The timer makes the redraw start after this click handler returns.
		TimerStartNextDraw.Enabled = True
	End Sub

	Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
		If e.KeyCode = Keys.Escape Then
			_bAbort = True
		End If
	End Sub

	Private Sub PersonaliseMe()
		If isELTARELConsole() Then
			btnGo.BackColor = GetHeroColor()
			btnSaveAll.BackColor = GetHeroColor()
		End If
	End Sub

	Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim iW As Integer = Screen.PrimaryScreen.WorkingArea.Width
		Dim iH As Integer = Screen.PrimaryScreen.WorkingArea.Height
		Me.Width = iW - 100
		Me.Height = iH - 100
		Me.Left = 50
		Me.Top = 50
		cboExtents.SelectedIndex = 0
		' Disabling the box while checking it stops ChkGreyScale_CheckedChanged from clearing the
		' cache during load.
		If GetConfigSetting("BINGBANDW") = "1" Then
			chkGreyScale.Enabled = False
			chkGreyScale.Checked = True
			chkGreyScale.Enabled = True
		End If

		PersonaliseMe()
	End Sub

	Private Sub picCanvas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picCanvas.Click
	End Sub

	''' <summary>
	''' Moves txtLL by the click's offset from the canvas centre, with Y flipped so up is north.
	''' Example: canvas 800 wide, click at x=500 gives +100 pixels, which at 1000 pixels per degree
	''' adds 0.1 to longitude. It relies on the scales set by the last RedrawScreen.
	''' </summary>
	Private Sub Recentre(ByVal pX As Integer, ByVal pY As Integer)
		pX -= picCanvas.Width / 2 'relativce to centre of screen
		pY = picCanvas.Height / 2 - pY

		Dim dOffX As Double = pX / _dMapScaleX
		Dim dOffY As Double = pY / _dMapScaleY

		Dim dLat As Double = getCSVFieldN(0, txtLL.Text, ",")
		Dim dLng As Double = getCSVFieldN(1, txtLL.Text, ",")

		txtLL.Text = (dLat + dOffY).ToString("0.000000") & "," & (dLng + dOffX).ToString("0.000000")

	End Sub

	Private Sub picCanvas_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCanvas.MouseUp
		Recentre(e.X, e.Y)
		TimerStartNextDraw.Enabled = True

	End Sub

	Private Sub TrackBar1_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBar1.Scroll
		txtLevel.Text = TrackBar1.Value
		TimerStartNextDraw.Enabled = True
	End Sub

	Private Sub TimerStartNextDraw_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStartNextDraw.Tick
		' Turned off first so each enable gives one redraw.
		TimerStartNextDraw.Enabled = False
		picCanvas.Refresh()
		RedrawScreen(getCSVFieldN(0, txtLL.Text, ","), getCSVFieldN(1, txtLL.Text, ","), ToInt(txtLevel.Text))
	End Sub

	Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

		' Same size as the canvas; RedrawScreen draws into it, then saves and disposes it.
		_BMP = New Bitmap(picCanvas.Width, picCanvas.Height)
		_bdrawOnBitMap = True
		TimerStartNextDraw.Enabled = True

	End Sub

	Private Sub lnkAbort_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAbort.LinkClicked
		_bAbort = True
	End Sub

	Private Sub btnGrabAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGrabAll.Click
		MsgBox("Start Batch Grab")

		_iForcedCells = ToInt(txtCells.Text)
		MsgBox("Force " & txtLevel.Text & " cells" & _iForcedCells)
		' Set here as well, so the wait below starts even before the timer fires; RedrawScreen
		' clears it when it finishes.
		_bDrawing = True
		TimerStartNextDraw.Enabled = True
		While _bDrawing
			pauseForSecs(1)
		End While

		_iForcedCells = 0
		MsgBox("level done")

	End Sub

	''' <summary>
	''' Starts the form at level 18 on the given point, deleting cached level-18 tiles and their
	''' .inf files so files from an earlier run are not reused.
	''' </summary>
	Public Sub myConfigure(ByVal dLat As Double, ByVal dLng As Double, ByVal sName As String)
		txtLevel.Text = "18" 'dfeault to sreen map level
		txtLL.Text = dLat.ToString("0.000000") & "," & dLng.ToString("0.000000")
		txtMapName.Text = sName

		_sCacheRoot = GetTempFolder() & "\MapCacheBing"

		'delete all files, by zoom level 18
		DeleteFiles(_sCacheRoot & "\18", "*.jpg")
        DeleteFiles(_sCacheRoot & "\18", "*.inf")

        TimerStartNextDraw.Enabled = True

	End Sub

	Private Sub TimerStartGrab_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStartGrab.Tick

	End Sub

	Private Sub btnSaveAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAll.Click

		' Stored as "1" or "0" and read back in Form1_Load.
		SetConfigSetting("BINGBANDW", IIf(chkGreyScale.Checked, "1", "0"))

		Dim iFrm As New frmBkgndConvert
		' Hands over the level-18 cache folder whatever level is shown.
		iFrm.ConfigureForBing(_sCacheRoot & "\18", txtMapName.Text)
		iFrm.Close()
		MsgBox("Background Conversion Complete!")
		Me.Close()

	End Sub

	Private Sub cboExtents_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboExtents.SelectedIndexChanged

	End Sub
	''' <summary>
	''' Deletes the cached tiles and .inf files for the level in txtLevel only; other levels keep
	''' theirs.
	''' </summary>
	Private Sub ClearCacheFolder()
		' need to remove all the cached files else they are reused and draw incorrectly
		If _sCacheRoot = "" Then Exit Sub
		Dim iLvl As Integer = ToInt(txtLevel.Text)

		Dim sRoot As String = _sCacheRoot & "\" & iLvl
		DeleteFiles(sRoot, "*.jpg")
		DeleteFiles(sRoot, "*.inf")

	End Sub
	Private Sub ChkGreyScale_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkGreyScale.CheckedChanged
		' Skipped when the change comes from Form1_Load, which disables the box first.
		If chkGreyScale.Enabled Then Call ClearCacheFolder()
	End Sub
End Class
