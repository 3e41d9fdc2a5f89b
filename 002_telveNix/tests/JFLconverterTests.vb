' The conversions of JFLtoASCII, each run on a job file made here and its output read back.
' The shipped Daldarix folder (templates, K-DXFannotation.txt, NZTM2000.DAT) is copied into the
' test HOME's Daldarix folder first.
Public Class JFLconverterTests
    Implements IDisposable
    ''' <summary>
    ''' sWork is a folder of its own for each test instance, and sJFL is the job file in it that
    ''' most conversions read.
    ''' </summary>
    Private ReadOnly sWork As String
    Private ReadOnly sJFL As String

    Public Sub New()
        Dim sRepo As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the output folder to the folder holding Daldarix\Resources.
        Do Until Directory.Exists(Path.Combine(sRepo, "Daldarix", "Resources"))
            sRepo = Path.GetDirectoryName(sRepo.TrimEnd("/"c))
        Loop
        For Each sFile In Directory.GetFiles(Path.Combine(sRepo, "Daldarix"), "*", SearchOption.AllDirectories)
            ' Cutting off the Daldarix path keeps the leading separator, so each file lands at the
            ' same relative path under the test's Daldarix folder.
            Dim sTarget As String = GetMyDaldarixFolder() & sFile.Substring(Path.Combine(sRepo, "Daldarix").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(sTarget))
            File.Copy(sFile, sTarget, True)
        Next
        SetConfigSetting("GPSCOORDSYS", "NZTM2000")
        SetConfigSetting("SEPARATECSV", "0")
        ' The "N" format is the GUID's 32 digits without hyphens, which gives each instance its
        ' own work folder.
        sWork = Path.Combine(GetTempFolder(), "JFLconv" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sWork)
        sJFL = Path.Combine(sWork, "job.jfl")
        ' The records are a header, a point with Z and two fields, a three-vertex line, a closed
        ' polygon ring, and a second point with a photo.
        File.WriteAllLines(sJFL, {"{Name:""job"",User:""tester""},",
            "{_CLASS:""Manhole"",_FOID:""MH1"",_GEOM:""POINT(1748735 5427916 12.5)"",_STYLE:""Red,2"",Depth:""1.25"",Photo:""mh1.jpg""},",
            "{_CLASS:""Pipe"",_FOID:""P1"",_GEOM:""LINESTRING(1748735 5427916 0,1748800 5428000 0,1748900 5428050 0)"",_STYLE:""Blue,1"",Size:""150""},",
            "{_CLASS:""Lot"",_FOID:""L1"",_GEOM:""POLYGON(1748700 5427900 0,1748760 5427900 0,1748760 5427950 0,1748700 5427900 0)"",Owner:""Kim""},",
            "{_CLASS:""Pole"",_FOID:""PL1"",_GEOM:""POINT(1748750 5427930 0)"",Height:""9"",Photo:""pl1.jpg""},"})
    End Sub

    ' The files and settings other test classes could meet are taken away again.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' These form files, the Pipe template and UKTM.DAT are made by single tests. Settings they
        ' change are put back so other test classes start from the copied state.
        For Each sFile In {GetFormFilePath("Manhole"), GetFormFilePath("Valve"), Path.Combine(getMyDaldarixFormsFolder(), "Templates", "Pipe.CSV"), Path.Combine(GetMyDaldarixFolder(), "Resources", "UKTM.DAT")}
            File.Delete(sFile)
        Next
        SetConfigSetting("IMPORTCSVFEATURE", "")
        SetConfigSetting("SEPARATECSV", "")
        SetConfigSetting("GPSCOORDSYS", "NZTM2000")
        Directory.Delete(sWork, True)
    End Sub

    ' "CLASS TYPE x y z,x y z" of a record, whatever number format the WKT has
    Private Shared Function Geo(sJSON As String) As String
        Dim pts As New List(Of pelritoMaths.dPT3d)
        ' WKTtoPTS fills pts from the WKT, and the type is the text before "(". With invariant
        ' culture, "1748735.000" prints as 1748735, so results compare whatever decimals the file
        ' used.
        pelritoMaths.WKTtoPTS(ExtractJSONfield("_GEOM", sJSON), pts)
        Return ExtractJSONfield("_CLASS", sJSON) & " " & ExtractJSONfield("_GEOM", sJSON).Split("("c)(0) & " " & String.Join(",", pts.Select(Function(p) String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", p.X, p.Y, p.Z)))
    End Function

    ''' <summary>
    ''' Resolves a file name inside this instance's work folder.
    ''' </summary>
    Private Function W(sName As String) As String
        Return Path.Combine(sWork, sName)
    End Function

    <Fact>
    Public Sub JFLtoCSV_PlainTemplateSeparateExcelAndXYZ()
        Dim sErr As String = ""
        Directory.CreateDirectory(Path.Combine(getMyDaldarixFormsFolder(), "Templates"))
        ' The first template line is the header row and the second lists the JFL fields that fill
        ' its columns.
        File.WriteAllLines(Path.Combine(getMyDaldarixFormsFolder(), "Templates", "Pipe.CSV"), {"Pipe Id,Diameter", "_FOID,Size"})
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sJFL, W("out.csv"), False, False, False, sErr))
        Dim sLines As String() = File.ReadAllLines(W("out.csv"))
        ' A class with no template gets _FOID, then X,Y,Z for a point, then its other fields in
        ' record order. Coordinates have three decimals, and the style is quoted because it holds
        ' a comma.
        Assert.Equal("_FOID,X,Y,Z,_STYLE,Depth,Photo", sLines(0))
        Assert.Equal("MH1,1748735.000,5427916.000,12.500,""Red,2"",1.25,mh1.jpg", sLines(1))
        ' A blank line separates the classes. Pipe takes its header and columns from the template.
        Assert.Equal({"", "Pipe Id,Diameter", "P1,150"}, sLines.Skip(2).Take(3).ToArray)
        ' Lot, a polygon, gets no X,Y,Z columns. Pole starts a new block with its own header.
        Assert.Equal({"", "_FOID,Owner", "L1,Kim", "", "_FOID,X,Y,Z,Height,Photo", "PL1,1748750.000,5427930.000,0.000,9,pl1.jpg"}, sLines.Skip(5).ToArray)

        ' The first flag gives tab-separated rows led by the class, with the photo as a hyperlink
        ' formula labelled by its name without the extension.
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sJFL, W("xl.csv"), True, False, False, sErr))
        Assert.Equal("Manhole" & vbTab & "MH1" & vbTab & "1748735.000" & vbTab & "5427916.000" & vbTab & "12.500" & vbTab & "Red,2" & vbTab & "1.25" & vbTab & "=hyperlink(""mh1.jpg"",""mh1"")", File.ReadAllLines(W("xl.csv"))(1))
        ' The second flag writes only the coordinates, with an empty first and last column.
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sJFL, W("xyz.csv"), False, True, False, sErr))
        Assert.Equal(",1748735.000,5427916.000,12.500,", File.ReadAllLines(W("xyz.csv"))(0))

        SetConfigSetting("SEPARATECSV", "1")
        ' With SEPARATECSV=1 and the last argument True, each class goes to its own file in a
        ' folder named after the output file without its extension.
        Assert.True(New JFLtoASCII().ConvertJFLtoCSV(sJFL, W("sep.csv"), False, False, True, sErr))
        SetConfigSetting("SEPARATECSV", "0")
        Assert.Equal({"Pipe Id,Diameter", "P1,150"}, File.ReadAllLines(Path.Combine(sWork, "sep", "Pipe.csv")))
        Assert.Equal("Manhole,MH1,1748735.000,5427916.000,12.500,""Red,2"",1.25,mh1.jpg", File.ReadAllLines(Path.Combine(sWork, "sep", "Manhole.csv"))(1))
    End Sub

    <Fact>
    Public Sub CSVtoJFL_TakesPointsFromEastingColumnsAndCountsNullCoords()
        ' The class given to imported rows is read from this setting.
        SetConfigSetting("IMPORTCSVFEATURE", "Imported")
        ' The first block has coordinates; the empty row ends it. "Code,Depth" then opens a block
        ' with no _FOID or coordinate columns.
        File.WriteAllLines(W("in.csv"), {"_FOID,X,Y,Depth", "A1,1748735,5427916,1.5", ",,,,", "Code,Depth", "B1,2"})
        Dim conv As New JFLtoASCII
        Assert.True(conv.ConvertCSVtoJFL(W("in.csv"), W("in.jfl"), "tester"))
        Dim sLines As String() = File.ReadAllLines(W("in.jfl"))
        ' The header takes the job name from the CSV file name and the user from the argument.
        Assert.StartsWith("{Name:""in"",User:""tester""", sLines(0))
        ' The X and Y columns become the point and do not appear as fields. The style is the
        ' default.
        Assert.Equal("{_CLASS:""Imported"",_FOID:""A1"",_GEOM:""POINT(1748735 5427916)"",_STYLE:""Yellow,1"",Depth:""1.5""},", sLines(1))
        ' With no _FOID column a numeric FOID is made, and with no coordinates the point is 0 0.
        ' Code is kept as an ordinary field, and the warning counts this one record.
        Assert.Matches("^\{_CLASS:""Imported"",_FOID:""\d+"",_GEOM:""POINT\(0 0\)"",_STYLE:""Yellow,1"",Code:""B1"",Depth:""2""\},$", sLines(2))
        Assert.Equal("1 null coorindate records imported", conv.GetAnyConversionWarning)
    End Sub

    <Fact>
    Public Sub FormDefinitions_FromCSVTXTandATP_AreReadByLoadFormDefinition()
        Dim conv As New JFLtoASCII
        ' Each header column after _CLASS becomes a Text field of length 32, the data row is not
        ' used, and the file closes with "]".
        File.WriteAllText(W("f.csv"), "_CLASS,Depth,Cover Type" & vbLf & "x,1,2")
        Assert.True(conv.ConvertCSVtoFormDefinition(W("f.csv"), W("f.frm")))
        Assert.Equal({"{FieldName:""Depth"",FieldType:""Text"",FieldLength:""32""},", "{FieldName:""Cover Type"",FieldType:""Text"",FieldLength:""32""},", "]"}, File.ReadAllLines(W("f.frm")))
        ' An unindented line starts a field. "List:" under it gives the type and entries, another
        ' indented line becomes the description, "Date" maps to Date/Time, and a blank line ends
        ' the field.
        File.WriteAllLines(W("f.txt"), {"Condition", "  List: Good,Poor", "  How it looks", "", "Inspected", "  Date", ""})
        Assert.True(conv.ConvertTXTtoFormDefinition(W("f.txt"), W("t.frm")))
        Assert.Equal({"{FieldName:""Condition"",FieldDesc:""How it looks"",FieldType:""List"",ListEntries:""Good,Poor""},", "{FieldName:""Inspected"",FieldType:""Date/Time""},", "]"}, File.ReadAllLines(W("t.frm")))
        File.WriteAllLines(W("v.atp"), {"[F0001]Size,N10020,=*5", "[F0002]Material,L00,=!MAT.AEF,PVC,Steel", "[F0003]Notes,C40,="})
        Assert.True(conv.ConvertATPtoFormDefinition(W("v.atp"), GetFormFilePath("Valve")))
        ' From the second ATP line come the list entries PVC,Steel, and the default becomes
        ' MAT.TXT.
        Assert.Equal("{FieldName:""Material"",FieldType:""List"",ListEntries:""PVC,Steel"",Default:""MAT.TXT""},", File.ReadAllLines(GetFormFilePath("Valve"))(1))
        Dim fields As New List(Of welsaRio.ExportHelper.FieldDefEntry)
        Call New welsaRio.ExportHelper().LoadFormDefinition("Valve", fields)
        ' LoadFormDefinition puts _FOID and _EDITTED before the fields of the file.
        Assert.Equal({"_FOID", "_EDITTED", "Size", "Material", "Notes"}, fields.Select(Function(f) f.sFieldName).ToArray)
        ' N10020 is read as type N, length 10 and 2 decimals, and C40 as length 40.
        Assert.Equal({"N", "10", "2"}, {fields(2).sFieldType, fields(2).iFieldLength.ToString, fields(2).iFieldDecs.ToString})
        Assert.Equal(40, fields(4).iFieldLength)
        ' the decimals of Size do not carry on to the fields after it
        Assert.Equal({0, 0}, {fields(3).iFieldDecs, fields(4).iFieldDecs})
    End Sub

    <Fact>
    Public Sub JFLtoHTML_FillsStationAndNumberedPoleFields()
        ' The station fields fill the template's plain placeholders, and each Pole fills the
        ' numbered slots _FOID_n and Height_n in record order.
        File.WriteAllLines(W("st.jfl"), {"{Name:""st""},", "{_CLASS:""Station"",_FOID:""S7"",Name:""Kelburn"",_GEOM:""POINT(1 2)""},",
            "{_CLASS:""Pole"",_FOID:""PA"",Height:""9""},", "{_CLASS:""Pole"",_FOID:""PB"",Height:""11""},"})
        Dim sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoHTML(W("st.jfl"), sErr))
        Dim sHTML As String = File.ReadAllText(W("st.HTML"))
        Assert.Contains("<h1>Station S7</h1>", sHTML)
        Assert.Contains("<td>Kelburn</td>", sHTML)
        ' PB is the second pole, so it fills slot 2. It has no geometry, so {_GEOM_2} is left as
        ' written.
        Assert.Contains("<tr><td>PB</td><td>{_GEOM_2}</td><td>11</td>", sHTML)
        ' Slots past the last pole, up to 9, are cleared.
        Assert.DoesNotContain("{_FOID_3}", sHTML)
        Assert.DoesNotContain("{Height_9}", sHTML)
        ' a single pole: the slots 2 to 9 are cleared as well
        File.WriteAllLines(W("one.jfl"), {"{Name:""one""},", "{_CLASS:""Station"",_FOID:""S8"",Name:""Karori""},", "{_CLASS:""Pole"",_FOID:""PC"",Height:""10""},"})
        Assert.True(New JFLtoASCII().ConvertJFLtoHTML(W("one.jfl"), sErr))
        sHTML = File.ReadAllText(W("one.HTML"))
        Assert.Contains("<tr><td>PC</td><td>{_GEOM_1}</td><td>10</td>", sHTML)
        Assert.DoesNotContain("{_FOID_2}", sHTML)
        Assert.DoesNotContain("{Height_9}", sHTML)
    End Sub

    <Fact>
    Public Sub JFLtoMIDMIF_AndBack_KeepsGeometryAndValues()
        ' Depth Numeric 6,2 becomes a Decimal(6,2) column. _FOID Char(32) and _EDITTED Char(20)
        ' are placed before it.
        File.WriteAllText(GetFormFilePath("Manhole"), "{FieldName:""Depth"",FieldType:""Numeric"",FieldLength:""6"",FieldDecimals:""2""}," & vbLf)
        Dim sErr As String = ""
        Dim conv As New JFLtoASCII
        Assert.True(conv.ConvertJFLtoMIDMIF(sJFL, sWork, sErr))
        Dim sMIF As String = File.ReadAllText(W("Manhole.MIF"))
        Assert.Contains("Columns 3" & Environment.NewLine & "  _FOID Char(32)" & Environment.NewLine & "  _EDITTED Char(20)" & Environment.NewLine & "  Depth Decimal(6,2)", sMIF)
        Assert.Contains("Point 1748735 5427916", sMIF)
        ' The MID row holds _FOID, an empty _EDITTED and Depth.
        Assert.Equal("MH1,,1.25", File.ReadAllLines(W("Manhole.MID"))(0))
        ' The three-vertex pipe is written as a Pline with three-decimal coordinates.
        Assert.Contains("Pline 3" & Environment.NewLine & "1748735.000 5427916.000", File.ReadAllText(W("Pipe.MIF")))
        Assert.True(conv.ConvertMIDMIFtoJFL(W("Manhole.MID"), W("mh.jfl"), "tester"))
        Dim sMH As String = File.ReadAllLines(W("mh.jfl"))(1)
        ' Read back from MIF, the point keeps X and Y but not the Z of 12.5. The _FOID and Depth
        ' values come from the MID columns.
        Assert.Equal("PC POINT 1748735 5427916 0", Geo(sMH))
        Assert.EndsWith(",_STYLE:""Yellow,1"",_EDITTED:"""",Depth:""1.25""},", sMH)
        Assert.Equal("MH1", ExtractJSONfield("_FOID", sMH))
        Assert.True(conv.ConvertMIDMIFtoJFL(W("Lot.MID"), W("lot.jfl"), "tester"))
        ' The polygon returns with its closing vertex, as in the source ring.
        Assert.Equal("PC POLYGON 1748700 5427900 0,1748760 5427900 0,1748760 5427950 0,1748700 5427900 0", Geo(File.ReadAllLines(W("lot.jfl"))(1)))
    End Sub

    ''' <summary>
    ''' Takes longitude and latitude, the first two numbers of a KML coordinate tuple.
    ''' </summary>
    Private Shared Function LngLat(sCoords As String) As Double()
        Return sCoords.Trim.Split(","c).Take(2).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray
    End Function

    <Fact>
    Public Sub JFLtoKML_PlacesNZTMPointsAtLngLat_WithGPXTrack_KMZ_AndReflectivity()
        ' Two track points five seconds apart, in UTC time.
        File.WriteAllText(W("t.gpx"), "<?xml version=""1.0""?><gpx version=""1.0""><trk><trkseg>" &
            "<trkpt lat=""-41.29"" lon=""174.78""><time>2009-10-17T18:37:26Z</time></trkpt>" &
            "<trkpt lat=""-41.291"" lon=""174.781""><time>2009-10-17T18:37:31Z</time></trkpt></trkseg></trk></gpx>")
        Dim conv As New JFLtoASCII
        ' Each fix becomes a $GPGGA line with the time as hhmmss and degrees with hemisphere
        ' letters. After "*" come fields whose second and third are the easting and northing in
        ' GPSCOORDSYS.
        conv.GPXtoLOG(W("t.gpx"), W("job.log"))
        Dim sLog As String() = File.ReadAllLines(W("job.log"))
        Assert.StartsWith("$GPGGA,183726,41.29,S,174.78,E,", sLog(0))
        Dim dEN As Double() = sLog(0).Split("*"c)(1).Split(","c).Skip(1).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray
        Assert.InRange(dEN(0), 1749045.3, 1749046.3)
        Assert.InRange(dEN(1), 5427520.9, 5427521.9)

        Dim sErr As String = ""
        Assert.True(conv.ConvertJFLtoKML(sJFL, W("job.kml"), sErr), sErr)
        Dim xKML As XDocument = XDocument.Load(W("job.kml"))
        Dim ns As XNamespace = "http://www.opengis.net/kml/2.2"
        Assert.Equal("job", xKML.Root.Element(ns + "Document").Element(ns + "name").Value)
        ' Placemarks are keyed by "class FOID".
        Dim marks = xKML.Descendants(ns + "Placemark").ToDictionary(Function(p) p.Element(ns + "name").Value, Function(p) p)
        ' MH1's projected point comes out near longitude 174.776, latitude -41.2865.
        Dim dPT As Double() = LngLat(marks("Manhole MH1").Descendants(ns + "coordinates").First.Value)
        Assert.InRange(dPT(0), 174.7759, 174.7765)
        Assert.InRange(dPT(1), -41.2868, -41.2862)
        ' The Red style is drawn as the red pin.
        Assert.Equal("#redPin", marks("Manhole MH1").Element(ns + "styleUrl").Value)
        Assert.Equal(3, marks("Pipe P1").Descendants(ns + "coordinates").First.Value.Trim.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        ' The pipe's coordinates are one vertex per line, starting at the manhole's position.
        Assert.StartsWith(marks("Manhole MH1").Descendants(ns + "coordinates").First.Value, marks("Pipe P1").Descendants(ns + "coordinates").First.Value.Trim)
        Assert.NotNull(marks("Lot L1").Descendants(ns + "outerBoundaryIs").FirstOrDefault)
        ' The track is read from job.log beside job.jfl and named from the first fix time. Its
        ' first point is the first GPX fix.
        Dim dTrack As Double() = LngLat(marks("GPStrack GPS183726").Descendants(ns + "coordinates").First.Value)
        Assert.InRange(dTrack(0), 174.7799, 174.7801)
        Assert.InRange(dTrack(1), -41.2901, -41.2899)

        Assert.True(conv.ConvertJFLtoKML(sJFL, W("job.kmz"), sErr), sErr)
        Using zip As New Ionic.Zip.ZipFile(W("job.kmz"))
            ' A .kmz output is a zip holding the KML as tmp/tmp_google.kml.
            Assert.Contains("tmp/tmp_google.kml", zip.EntryFileNames)
        End Using
        ' REFLECTKML in job.info names the earlier KMZ, whose placemarks are added again, so MH1
        ' appears twice.
        File.WriteAllText(W("job.info"), "REFLECTKML=" & W("job.kmz"))
        Assert.True(New JFLtoASCII().ConvertJFLtoKML(sJFL, W("job2.kml"), sErr), sErr)
        Assert.Equal(2, XDocument.Load(W("job2.kml")).Descendants(ns + "Placemark").Where(Function(p) p.Element(ns + "name").Value = "Manhole MH1").Count)

        ' a log with no position lines adds no track
        File.Delete(W("job.info"))
        ' The log holds only a GPGSA line and no position, so no track placemark is added. The
        ' four placemarks follow record order.
        File.WriteAllLines(W("job.log"), {"$GPGSA,A,3,04,05,,,,,,,,,,,2.5,1.3,2.1*39"})
        Assert.True(New JFLtoASCII().ConvertJFLtoKML(sJFL, W("job3.kml"), sErr), sErr)
        Assert.Equal({"Manhole MH1", "Pipe P1", "Lot L1", "Pole PL1"}, XDocument.Load(W("job3.kml")).Descendants(ns + "Placemark").Select(Function(p) p.Element(ns + "name").Value).ToArray)
    End Sub

    <Fact>
    Public Sub JFLtoSurveyCert_WritesLatLngAndDateColumns()
        File.WriteAllLines(W("sc.jfl"), {"{Name:""sc""},", "{_CLASS:""Locate"",_FOID:""A-17-3"",_GEOM:""POINT(1748735 5427916 3.5)"",Mode:""1"",Depth:""0.8"",Gain:""40"",QA:""1.1"",CapturedDate:""15/12/2026 10:30""},"})
        Dim sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoSurveyCert(W("sc.jfl"), W("sc.csv"), sErr))
        Dim sLines As String() = File.ReadAllLines(W("sc.csv"))
        ' The survey file has 26 columns.
        Assert.Equal(26, sLines(0).Split(","c).Length)
        Dim sRow As String() = sLines(1).Split(","c)
        ' The row starts with Mode, the middle part of the FOID (17 from A-17-3) and Depth.
        Assert.Equal({"1", "17", "0.8"}, sRow.Take(3).ToArray)
        Assert.Equal({"40", "15/12/2026 10:30"}, {sRow(7), sRow(8)})
        ' Latitude is written without its sign, and longitude follows two columns later.
        Assert.InRange(Double.Parse(sRow(9), Globalization.CultureInfo.InvariantCulture), 41.2862, 41.2868)
        Assert.Equal("2", sRow(10))
        Assert.InRange(Double.Parse(sRow(11), Globalization.CultureInfo.InvariantCulture), 174.7759, 174.7765)
        ' Z is written with three decimals.
        Assert.Equal({"4", "1.1", "3.500"}, {sRow(12), sRow(15), sRow(16)})
        ' The last columns hold the day, month and year of CapturedDate, then an empty one.
        Assert.Equal({"15", "12", "2026", ""}, sRow.Skip(23).ToArray)
    End Sub

    <Fact>
    Public Sub JFLtoDXF_WritesR12Pairs_ReadBackByDXFtoJFL()
        Dim sErr As String = ""
        Assert.True(New JFLtoASCII().ConvertJFLtoDXF(sJFL, W("job.dxf"), sErr))
        Dim sLines As String() = File.ReadAllLines(W("job.dxf"))
        ' group code / value pairs throughout, ending 0/EOF
        Assert.Equal(0, sLines.Length Mod 2)
        For i As Integer = 0 To sLines.Length - 1 Step 2
            Assert.True(Integer.TryParse(sLines(i).Trim, 0), "line " & (i + 1) & ": " & sLines(i))
        Next
        Assert.Equal("EOF", sLines.Last)
        Dim iSeed As Integer = Array.IndexOf(sLines, "$HANDSEED") + 2
        ' The $HANDSEED value sits two lines after the name, after its group code, and is read as
        ' hexadecimal.
        Assert.Equal(620 + 29, Convert.ToInt32(sLines(iSeed), 16))
        Dim sText As String = File.ReadAllText(W("job.dxf"))
        ' The PIPE layer entry has flags 0 (code 70) and colour 2 (code 62).
        Assert.Contains(vbCrLf & "  2" & vbCrLf & "PIPE" & vbCrLf & " 70" & vbCrLf & "0" & vbCrLf & " 62" & vbCrLf & "2" & vbCrLf, sText)
        Assert.Contains(vbCrLf & "  1" & vbCrLf & "Height:9" & vbCrLf, sText)
        ' Photo is written as attribute text for the Manhole, not for the Pole.
        Assert.DoesNotContain("Photo:pl1.jpg", sText)
        Assert.Contains("Photo:mh1.jpg", sText)

        Assert.True(New JFLtoASCII().ConvertDXFtoJFL(W("job.dxf"), W("back.jfl"), "tester"))
        Dim sBack As String() = File.ReadAllLines(W("back.jfl"))
        ' Layers come back as upper-case class names. TEXT records hold the attribute strings and
        ' are set aside here.
        Dim sGeoms As String() = sBack.Skip(1).Where(Function(s) Not s.Contains("_CLASS:""TEXT""")).Select(AddressOf Geo).ToArray
        Assert.Equal({"MANHOLE POINT 1748735 5427916 12.5", "PIPE LINESTRING 1748735 5427916 0,1748800 5428000 0,1748900 5428050 0", "POLE POINT 1748750 5427930 0"}, {sGeoms(0), sGeoms(1), sGeoms(3)})
        ' a closed polyline comes back with its first vertex repeated
        Assert.StartsWith("LOT LINESTRING 1748700 5427900 0,1748760 5427900 0,1748760 5427950 0,1748700 5427900 0", sGeoms(2))
        ' The attribute text returns in a TEXTSTR field.
        Assert.Contains(sBack, Function(s) s.Contains("TEXTSTR:""Depth:1.25"""))
    End Sub

    <Fact>
    Public Sub LOGandXMLtoJFL_MakeNodesTrackAndPoints()
        ' a transverse mercator on the Airy ellipsoid for the UK fixes the LOG import takes
        File.WriteAllLines(Path.Combine(GetMyDaldarixFolder(), "Resources", "UKTM.DAT"), {"SEMIMAJOR=6377563.396", "SEMIMINOR=6356256.909", "CENTRALMERIDIAN=-2", "LATITUDEOFORIGIN=49", "SCALE=0.9996012717", "FALSEEASTING=400000", "FALSENORTHING=-100000"})
        ' The setting is put back straight after the conversion, so a failing assertion cannot
        ' leave UKTM in place.
        SetConfigSetting("GPSCOORDSYS", "UKTM")
        ' Each line is time, A, latitude and longitude. The middle fix lies on the other side of
        ' the world from the other two.
        File.WriteAllLines(W("GSM2502.LOG"), {"120000,A,51.5,-0.12", "120005,A,41.29,174.78", "120010,A,51.501,-0.121"})
        Dim sErr As String = ""
        Dim conv As New JFLtoASCII
        Dim bOK As Boolean = conv.ConvertLOGtoJFL(W("GSM2502.LOG"), W("log.jfl"), sErr)
        SetConfigSetting("GPSCOORDSYS", "NZTM2000")
        Assert.True(bOK, sErr)
        Dim sLines As String() = File.ReadAllLines(W("log.jfl"))
        ' There are four lines: the header, the node points and the track.
        Assert.Equal(4, sLines.Length)
        ' A node's easting and northing are in the UKTM grid with three decimals, and it keeps the
        ' fix time.
        Assert.Matches("^\{_CLASS:""NODE"",_FOID:""\d+"",_GEOM:""POINT\(5304\d{2}\.\d{3} 1796\d{2}\.\d{3}\)"",TIMESTAMP:""120000""\},$", sLines(1))
        Assert.StartsWith("LINESTRING(530", ExtractJSONfield("_GEOM", sLines(3)))
        ' The track's class is the log file name without its extension.
        Assert.Equal("GSM2502", ExtractJSONfield("_CLASS", sLines(3)))

        File.WriteAllLines(W("s.xml"), {"<Survey>", " <Manhole>", "  <FOID>MH9</FOID>", "  <Easting>1748735</Easting>", "  <Northing>5427916</Northing>", "  <Depth>1.2</Depth>", " </Manhole>", "</Survey>"})
        Assert.True(conv.ConvertXMLtoJFL(W("s.xml"), W("x.jfl"), sErr))
        ' Each child of the root is a feature. FOID gives _FOID, Easting and Northing make a
        ' three-decimal point, and the other elements become fields.
        Assert.Equal("{_CLASS:""Manhole"",_FOID:""MH9"",_GEOM:""POINT(1748735.000 5427916.000)"",_STYLE:""Yellow,1"",Depth:""1.2""},", File.ReadAllLines(W("x.jfl"))(1))
        ' a class with no form file keeps the default style also on its second record after a styled class
        File.WriteAllText(GetFormFilePath("Valve"), "{FeatureStyling:""Red,2""}," & vbLf)
        File.WriteAllLines(W("s2.xml"), {"<Survey>", " <Valve>", "  <FOID>V1</FOID>", " </Valve>", " <Hydrant>", "  <FOID>H1</FOID>", " </Hydrant>", " <Hydrant>", "  <FOID>H2</FOID>", " </Hydrant>", "</Survey>"})
        Assert.True(conv.ConvertXMLtoJFL(W("s2.xml"), W("x2.jfl"), sErr))
        ' Valve takes Red,2 from its form file, and both Hydrants keep the default.
        Assert.Equal({"Red,2", "Yellow,1", "Yellow,1"}, File.ReadAllLines(W("x2.jfl")).Skip(1).Select(Function(s) ExtractJSONfield("_STYLE", s)).ToArray)
    End Sub
End Class
