' DesktopExternalDataSource on SQLITE sources: a SpatiaLite file with plain E,N tables and a
' geometry column (loaded through the libspatialite-1.dll stand-in, stubs/spatialite).
Public Class SQLiteSourceTests
    ''' <summary>
    ''' Shared, so the SpatiaLite template is built once per test process. Each test instance then
    ''' copies it over assets.sqlite, and edits never carry from one test to the next.
    ''' </summary>
    Private Shared _sTemplate As String
    Private ReadOnly _sAssets As String = GetMyDaldarixDesktopDataFolder() & "\assets.sqlite"

    Public Sub New()
        If _sTemplate Is Nothing Then
            _sTemplate = GetTempFolder() & "\assets-template.sqlite"
            DeleteFile(_sTemplate)
            ' P2 is flagged for RemoveDeletes and P3 has an empty Installed. tblLights has a set,
            ' an empty and a NULL UniqueID for ADDUID. tblAssign has two unsent rows for
            ' BuildNextAssignment.
            Exec(_sTemplate, "SELECT InitSpatialMetadata(1);" &
                 "CREATE TABLE tblPoles (foid TEXT, E DOUBLE, N DOUBLE, Status TEXT, Height INTEGER, Installed TEXT, deleteflag TEXT);" &
                 "INSERT INTO tblPoles VALUES ('P1',1750000.5,5900000.25,'OK',10,'01/02/2020',NULL),('P2',1750100,5900100,'BAD',12,'05/06/2021','yes'),('P3',1760000,5910000,'OK',9,'',NULL);" &
                 "CREATE TABLE tblTrees (foid TEXT, Species TEXT, deleteflag TEXT); SELECT AddGeometryColumn('tblTrees','geom',2193,'POINT','XY');" &
                 "INSERT INTO tblTrees VALUES ('T1','Oak',NULL,GeomFromText('POINT(1750010 5900020)',2193)),('T2','Rimu',NULL,GeomFromText('POINT(1750030 5900040)',2193));" &
                 "CREATE TABLE tblLights (foid TEXT, LightingType TEXT, UniqueID TEXT, deleteflag TEXT);" &
                 "INSERT INTO tblLights VALUES ('L1','LED','SL0000005',NULL),('L2','LED','',NULL),('L3','LED',NULL,NULL),('L4','SODIUM',NULL,NULL);" &
                 "CREATE TABLE tblAssign (foid INTEGER, E DOUBLE, N DOUBLE, Inspector TEXT, Sent TEXT, deleteflag TEXT);" &
                 "INSERT INTO tblAssign VALUES (1,1750000,5900000,'North',NULL,NULL),(2,1750001,5900001,'North',NULL,NULL);")
        End If
        ' Overwrites the assets file so every test starts from the template rows.
        IO.File.Copy(_sTemplate, _sAssets, True)
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Config.TXT", "SRID=NZTM-2193")
        ' An empty settings file drops the calculation field that PerformQuery adds later.
        WriteCompleteFile(GetMyDaldarixDesktopDataFolder() & "\K-SourceSettings.TXT", "")
        ' Doubled braces are literal in String.Format. {2} is an E,N column pair, a SQL geometry
        ' expression, or empty for no geometry. {3} sets autopublish, which only Pole has.
        Dim sDef As String = "{{CLASS:""{0}"",SOURCETYPE:""SQLITE"",SOURCEFILE:""<DESKTOPDATA>\assets.sqlite"",SOURCETABLE:""{1}"",SOURCEFOID:""foid"",SOURCEGEOMETRY:""{2}"",SOURCEAUTOPUBLISH:""{3}"",}}," & Environment.NewLine
        WriteCompleteFile(GetMyDaldarixDesktopDataFolder() & "\K-Sources.TXT", String.Format(sDef, "Pole", "tblPoles", "E,N", "1") &
                          String.Format(sDef, "Tree", "tblTrees", "AsText(geom)", "0") & String.Format(sDef, "Street Lighting", "tblLights", "", "0") &
                          String.Format(sDef, "Job", "tblAssign", "E,N", "0"))
        ' Poles takes Status from a list. Poles on screen uses <Status> inside its WHERE clause
        ' plus the <lx>, <ux>, <ly>, <uy> extents. Next job is plain SQL picking the first unsent
        ' assignment.
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Queries.TXT",
            "{NAME:""Poles"",QUERY:""SELECT <FORMFIELDS> FROM <DATASOURCE>"",DATASOURCE:""Pole"",PARAM1NAME:""Status"",PARAM1LIST:""OK|BAD"",}," &
            "{NAME:""Poles on screen"",QUERY:""SELECT <FORMFIELDS> FROM <DATASOURCE> WHERE Status='<Status>' AND E BETWEEN <lx> AND <ux> AND N BETWEEN <ly> AND <uy>"",DATASOURCE:""Pole"",}," &
            "{NAME:""Trees"",QUERY:""SELECT <FORMFIELDS> FROM <DATASOURCE> ORDER BY foid"",DATASOURCE:""Tree"",}," &
            "{NAME:""Next job"",QUERY:""SELECT foid,E,N,* FROM tblAssign WHERE Sent IS NULL ORDER BY foid LIMIT 1"",DATASOURCE:""Job"",},")
    End Sub

    ''' <summary>
    ''' Reads one value from the assets file through Exec.
    ''' </summary>
    Private Function Scalar(ByVal sSQL As String) As String
        Return Exec(_sAssets, sSQL, True)
    End Function

    <Fact>
    Public Sub Definitions_AreSavedListedAndRead()
        Dim myDS As New DesktopExternalDataSource
        ' Pole replaces its existing entry and Sign is new. The list below shows Pole keeping its
        ' place and Sign appended at the end.
        Assert.True(myDS.SaveConnectionDetails("Pole", "SQLITE", "<DESKTOPDATA>\poles.sqlite", "tblPoles", "foid", "E,N", "Status", "tblVisit,Visit,LastPole", False, True, "INSERT x", True))
        Assert.True(myDS.SaveConnectionDetails("Sign", "POSTGIS", "signs.postgisconnection", "signs", "fid", "ST_AsText(geom)", "", "", True, False, "", False))
        Assert.Equal({"Pole", "Tree", "Street Lighting", "Job", "Sign"}, myDS.GetListOfExternalSources.ToArray)
        ' The flags start opposite to the expected values, so the assertions show they were set.
        Dim sType = "", sFile = "", sTable = "", sFoid = "", sGeom = "", bPub = True, bAuto = False, b3D = False
        Assert.True(myDS.GetIndividualSourceDetails("Pole", sType, sFile, sTable, sFoid, sGeom, bPub, bAuto, b3D))
        ' The <DESKTOPDATA> prefix comes back expanded to the desktop data folder.
        Assert.Equal({"SQLITE", GetMyDaldarixDesktopDataFolder() & "\poles.sqlite", "tblPoles", "foid", "E,N"}, {sType, sFile, sTable, sFoid, sGeom})
        ' The saved flags False, True and True in the Pole call come back as publish, autopublish
        ' and 3D.
        Assert.Equal({False, True, True}, {bPub, bAuto, b3D})
        Dim sHist = "", sInsp = "", sIns = ""
        Assert.True(myDS.GetIndividualSourceHistoryDetails("Pole", sHist, sInsp, sIns))
        Assert.Equal({"Status", "tblVisit,Visit,LastPole", "INSERT x"}, {sHist, sInsp, sIns})
        Assert.True(myDS.GetDataSourceType("Sign", sType))
        Assert.Equal("POSTGIS", sType)
        ' An unknown source name gives False.
        Assert.False(myDS.GetDataSourceType("Nothing", sType))

        ' queries: a new one is added, a saved one replaced, "" deletes
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Queries.TXT", "")
        ' A query entry laid out over several lines. The doubled braces survive String.Format as
        ' single ones.
        Dim sQ As String = "{{" & Environment.NewLine & "NAME:""{0}""," & Environment.NewLine & "QUERY:""{1}""," & Environment.NewLine & "DATASOURCE:""Pole""," & Environment.NewLine & "PARAM1NAME:""Status""," & Environment.NewLine & "PARAM1LIST:""OK|BAD""," & Environment.NewLine & "}},"
        myDS.SaveUpdatedQuery("A", String.Format(sQ, "A", "SELECT 1"))
        myDS.SaveUpdatedQuery("B", String.Format(sQ, "B", "SELECT 2"))
        ' A replaced query is taken out and written again at the end, so the order is B then A,
        ' not A then B.
        myDS.SaveUpdatedQuery("A", String.Format(sQ, "A", "SELECT 3"))
        Assert.Equal({"B", "A"}, myDS.GetListOfExternalQueries.ToArray)
        Assert.Equal("SELECT 3", myDS.GetQueryDefinition("A"))
        Assert.Equal("Pole", myDS.GetQueryDataSource("B"))
        Dim lstParams As New List(Of String)
        ' Returns the number of parameters and fills each as "name:list".
        Assert.Equal(1, myDS.GetQueryParamaters("A", lstParams))
        Assert.Equal("Status:OK|BAD", lstParams(0))
        ' An empty definition deletes the query.
        myDS.SaveUpdatedQuery("B", "")
        Assert.Equal({"A"}, myDS.GetListOfExternalQueries.ToArray)
    End Sub

    <Fact>
    Public Sub PerformQuery_WritesRowsOfPlainAndGeometryTables()
        Dim myDS As New DesktopExternalDataSource
        Dim sJFL As String = GetTempFolder() & "\query.JFL"
        ' Status:OK matches P1 and P3. The E,N pair becomes POINT(E N), and foid is also written
        ' as an ordinary field.
        Assert.Equal(2, myDS.PerformQuery("Poles", New List(Of String) From {"Status:OK"}, sJFL))
        Assert.StartsWith("{_CLASS:""Pole"",_FOID:""P1"",_GEOM:""POINT(1750000.5 5900000.25)"",_STYLE:""Yellow,1"",foid:""P1"",", ReadAllLines(sJFL)(0))
        ' A parameter whose value starts with a comparison keeps P1 (height 10) and drops P3
        ' (height 9).
        Assert.Equal(1, myDS.PerformQuery("Poles", New List(Of String) From {"Status:OK", "Height:> 9"}, sJFL))

        Assert.Equal(2, myDS.PerformQuery("Trees", New List(Of String), sJFL))
        ' The geometry comes from AsText(geom), and the geom column itself yields no field value.
        Assert.Equal({"POINT(1750010 5900020)", "POINT(1750030 5900040)"}, ReadAllLines(sJFL).Select(Function(s) ExtractJSONfield("_GEOM", s)).ToArray)
        Assert.Equal("", ExtractJSONfield("geom", ReadAllLines(sJFL)(0)))

        ' screen extents, a parameter inside the WHERE, a calculation field and the form's style
        WriteCompleteFile(GetMyDaldarixDesktopDataFolder() & "\K-SourceSettings.TXT", "Pole-CALCULATIONFIELD=CalcAge,Installed")
        ' A FeatureStyling entry in the form file replaces the default _STYLE.
        WriteCompleteFile(GetFormFilePath("Pole"), "{FeatureStyling:""Red,2""},")
        ' The arguments are lower X, lower Y, upper X and upper Y. Only P3 lies inside this box.
        myDS.SetScreenParameters(1755000, 5905000, 1765000, 5915000)
        Assert.Equal(1, myDS.PerformQuery("Poles on screen", New List(Of String) From {"Status:OK"}, sJFL))
        Dim sLine As String = ReadCompleteFile(sJFL)
        ' P3's Installed is empty, so the calculation gives Period UNK.
        Assert.Equal({"P3", "Red,2", "UNK"}, {ExtractJSONfield("_FOID", sLine), ExtractJSONfield("_STYLE", sLine), ExtractJSONfield("Period", sLine)})
        ' This box holds P1 only; P2 is excluded anyway by Status BAD.
        myDS.SetScreenParameters(0, 0, 1755000, 5905000)
        myDS.PerformQuery("Poles on screen", New List(Of String) From {"Status:OK"}, sJFL)
        sLine = ReadCompleteFile(sJFL)
        Assert.Equal({"P1", "Red,2", "Y5Q2"}, {ExtractJSONfield("_FOID", sLine), ExtractJSONfield("_STYLE", sLine), ExtractJSONfield("Period", sLine)})
        ' Age is the number of days from Installed, read day-first, to today.
        Assert.Equal(CInt(Date.Today.Subtract(New Date(2020, 2, 1)).TotalDays).ToString, ExtractJSONfield("Age", sLine))
        ' No empty field slot is left between fields.
        Assert.DoesNotContain(",,", sLine)
        ' Removing the form file puts Pole back on the default style for later queries.
        DeleteFile(GetFormFilePath("Pole"))

        Assert.Equal(-1, myDS.PerformQuery("No such query", New List(Of String), sJFL))
        ' The connection test counts all three rows, whatever their deleteflag.
        Assert.Equal(3, myDS.PerformConnectionTest("Pole", ""))
        Dim sErr As String = ""
        ' An unknown source gives -1 and fills the error text.
        Assert.Equal(-1, myDS.PerformConnectionTest("No such source", sErr))
        Assert.NotEqual("", sErr)

        ' a Lat,Lng source comes out in the projected coordinates of GPSCOORDSYS
        Dim sRepo As String = AppContext.BaseDirectory
        ' Walks up from the output folder until it reaches the folder holding Daldarix.
        Do Until IO.Directory.Exists(IO.Path.Combine(sRepo, "Daldarix"))
            sRepo = IO.Path.GetDirectoryName(sRepo.TrimEnd("/"c))
        Loop
        IO.Directory.CreateDirectory(GetMyDaldarixFolder() & "/Resources")
        ' The projection file is copied into the test's Daldarix resources so GPSCOORDSYS can find
        ' it.
        IO.File.Copy(IO.Path.Combine(sRepo, "Daldarix", "Resources", "NZTM2000.DAT"), GetMyDaldarixFolder() & "/Resources/NZTM2000.DAT", True)
        SetConfigSetting("GPSCOORDSYS", "NZTM2000")
        Exec(_sAssets, "CREATE TABLE tblGPS (foid TEXT, Lat DOUBLE, Lng DOUBLE); INSERT INTO tblGPS VALUES ('G1',-41.29,174.78)")
        ' Lat,Lng names the latitude column first; PerformQueryOnDataSource runs the SQL on the
        ' source without a saved query.
        myDS.SaveConnectionDetails("GPS", "SQLITE", "<DESKTOPDATA>\assets.sqlite", "tblGPS", "foid", "Lat,Lng", "", "", False, False, "", False)
        Assert.Equal(1, myDS.PerformQueryOnDataSource("GPS", "SELECT foid,Lat,Lng FROM tblGPS", sJFL))
        Dim pt As dPT3d = WKTtoPT(ExtractJSONfield("_GEOM", ReadCompleteFile(sJFL)))
        ' The ranges pin the projected easting and northing of -41.29, 174.78 to within a
        ' centimetre.
        Assert.InRange(pt.X, 1749045.8, 1749045.81)
        Assert.InRange(pt.Y, 5427521.38, 5427521.39)
    End Sub

    <Fact>
    Public Sub CommitAll_UpdatesTheEditedRowsOfEachSource()
        Dim lstPublished As New List(Of String)
        Dim myDS As New DesktopExternalDataSource
        ' The event is raised for sources with autopublish on. Only Pole has it.
        AddHandler myDS.eAutoPublishMe, Sub(s) lstPublished.Add(s)
        ' P1 has a pipe-separated Status and "<null>" for Installed. P9 is not in the table. P3
        ' has no _EDITTED. T1 has a Z value and an apostrophe.
        Dim sJob As String = MakeKDB("Job1", Rec("Pole", "P1", "POINT(1750001 5900002)", "2024-05-01 10:00:00", "Status:""BAD|Bad pole"",Height:""11"",Installed:""<null>"""),
                                      Rec("Pole", "P9", "POINT(1 2)", "2024-05-01 10:00:00", "Status:""NEW"""),
                                      "{_CLASS:""Pole"",_FOID:""P3"",_GEOM:""POINT(5 5)"",Status:""unedited""},",
                                      Rec("Tree", "T1", "POINT(1750500 5900600 12)", "2024-05-01 10:00:00", "Species:""O'Kauri"""))
        Assert.Equal(4, New pelritoDBaccess("").InsertJFLintoDB(sJob, "ann"))
        ' a new row is made with the source's own INSERT
        myDS.SaveConnectionDetails("Pole", "SQLITE", "<DESKTOPDATA>\assets.sqlite", "tblPoles", "foid", "E,N", "", "", True, False, "INSERT into <TABLE> (<FOIDFIELD>,deleteflag) values ('<FOID>','new')", False)
        Assert.Equal(4, myDS.CommitAll())
        ' E and N are written from the point, the code before "|" is kept, and "<null>" becomes
        ' SQL NULL.
        Assert.Equal("1750001.0|5900002.0|BAD|11|1", Scalar("SELECT E||'|'||N||'|'||Status||'|'||Height||'|'||(Installed IS NULL) FROM tblPoles WHERE foid='P1'"))
        Assert.Equal("NEW|new", Scalar("SELECT Status||'|'||deleteflag FROM tblPoles WHERE foid='P9'"))
        ' P3 carried no _EDITTED, and its table value is left unchanged.
        Assert.Equal("OK", Scalar("SELECT Status FROM tblPoles WHERE foid='P3'"))
        ' The geometry column takes the point without Z, and the apostrophe is stored intact.
        Assert.Equal("POINT(1750500 5900600)|O'Kauri", Scalar("SELECT AsText(geom)||'|'||Species FROM tblTrees WHERE foid='T1'"))
        Assert.Equal({"Pole"}, lstPublished.ToArray)
        Assert.False(myDS.AnyErrors)
        ' all are exported now
        Assert.Equal(0, myDS.CommitAll())

        ' an edit that fails (no such column) is not marked exported: it goes again on the next commit
        Assert.Equal(1, New pelritoDBaccess("").InsertJFLintoDB(WriteJob("Job2", Rec("Pole", "P3", "POINT(1 2)", "2024-05-02 10:00:00", "Colour:""red""")), "ann"))
        Assert.Equal(1, myDS.CommitAll())
        Assert.True(myDS.AnyErrors)
        Assert.Equal(1, myDS.CommitAll())
        ' a row whose count fails (no such FOID field) is not made
        Assert.False(New pelritoDBaccess(_sAssets).CreateNewRow("tblPoles", "nofield", "P4", ""))
    End Sub

    <Fact>
    Public Sub MultiSourceSelect_RunsOnEverySource()
        Dim myDS As New DesktopExternalDataSource
        Dim sReport As String = GetTempFolder() & "\MultiSQLReport.txt"
        ' <TABLE> is replaced by each source's table in turn. One row in each of the four tables
        ' matches, including integer foid 2 in tblAssign.
        myDS.MultiSourceSelect("UPDATE <TABLE> SET deleteflag='chk' WHERE foid IN ('P3','T2','L4',2)", "")
        Assert.Equal("4", Scalar("SELECT (SELECT Count(*) FROM tblPoles WHERE deleteflag='chk')+(SELECT Count(*) FROM tblTrees WHERE deleteflag='chk')+(SELECT Count(*) FROM tblLights WHERE deleteflag='chk')+(SELECT Count(*) FROM tblAssign WHERE deleteflag='chk')"))

        ' REPORT writes each result row as column:value lines into MultiSQLReport.txt in the temp
        ' folder.
        myDS.MultiSourceSelect("SELECT foid FROM <TABLE> WHERE deleteflag='chk'", "REPORT")
        Assert.Equal({"foid:P3", "foid:T2", "foid:L4", "foid:2"}, ReadAllLines(sReport).Where(Function(s) s.Trim <> "").Select(Function(s) s.Trim).ToArray)

        myDS.MultiSourceSelect("SELECT foid AS FOID, 'AB000012;CD7;XY0001234' AS CrossRef FROM <TABLE> WHERE foid='P1'", "FIXLINKS")
        ' The expected report line gives class, FOID, field and the new CrossRef value. In that
        ' value AB000012 becomes AB0000012 and CD7 is gone.
        Assert.Equal({"SFU" & vbTab & "Pole" & vbTab & "P1" & vbTab & "CrossRef" & vbTab & "AB0000012;XY0001234"}, ReadAllLines(sReport).ToArray)

        IO.Directory.CreateDirectory(GetMyDaldarixFolder() & "\Cache")
        WriteCompleteFile(GetMyDaldarixFolder() & "\Cache\Sites Not QAd.txt", "P1" & Environment.NewLine & "T1")
        ' <UNQAEDLIST> is filled from the FOIDs, one per line, in Cache\Sites Not QAd.txt. P1 and
        ' T1 are matched in their own tables.
        myDS.MultiSourceSelect("UPDATE <TABLE> SET deleteflag='qa' WHERE foid=<UNQAEDLIST>", "")
        Assert.Equal("P1,T1", Scalar("SELECT group_concat(foid) FROM (SELECT foid FROM tblPoles WHERE deleteflag='qa' UNION ALL SELECT foid FROM tblTrees WHERE deleteflag='qa')"))

        ' For Street Lighting, LED maps to the prefix SL and SODIUM to ???.
        WriteCompleteFile(GetTempFolder() & "\AsignUniqueIDsubfields.txt", "Street Lighting:" & Environment.NewLine & "LED,SL" & Environment.NewLine & "SODIUM,???")
        myDS.MultiSourceSelect("", "ADDUID")
        ' L1 keeps SL0000005, and the empty and NULL IDs of L2 and L3 are numbered on from it. L4
        ' (SODIUM) gets none.
        Assert.Equal("L1=SL0000005,L2=SL0000006,L3=SL0000007,L4=", Scalar("SELECT group_concat(foid||'='||ifnull(UniqueID,'')) FROM tblLights"))

        ' deleted rows are logged and removed
        myDS.RemoveDeletes("Pole")
        Assert.Equal("P1,P3", Scalar("SELECT group_concat(foid) FROM tblPoles"))
        Assert.Contains("foid:P2", ReadCompleteFile(GetMyDaldarixDesktopDataFolder() & "\DeleteLogs\" & ShortReadableDate(Date.Now) & ".TXT"))
        ' The result comes back as column:value plus a tab for each field, then CRLF for each row.
        Assert.Equal("Count(*):2" & vbTab & vbCrLf, myDS.SimpleQueryWithResults("Tree", "SELECT Count(*) FROM <TABLE>"))
    End Sub

    <Fact>
    Public Sub BuildNextAssignment_SendsTheNextRowAsAJob()
        Dim myDS As New DesktopExternalDataSource
        ' The job is named from the row's foid and written to Outbox\<Inspector>. Its header
        ' carries the name and, as User, the inspector, followed by the row as a point.
        Assert.Equal("Job-1", myDS.BuildNextAssignment("Next job"))
        Dim sLines As List(Of String) = ReadAllLines(GetMyDaldarixDesktopDataFolder() & "\Outbox\North\Job-1.JFL")
        Assert.Equal({"Job-1", "North"}, {ExtractJSONfield("Name", sLines(0)), ExtractJSONfield("User", sLines(0))})
        Assert.Equal("POINT(1750000 5900000)", ExtractJSONfield("_GEOM", sLines(1)))
        ' Sent is set to Y, so the next call takes foid 2. Once both rows are sent, the call
        ' returns "".
        Assert.Equal("Y", Scalar("SELECT Sent FROM tblAssign WHERE foid=1"))
        Assert.Equal("Job-2", myDS.BuildNextAssignment("Next job"))
        Assert.Equal("", myDS.BuildNextAssignment("Next job"))
    End Sub
End Class
