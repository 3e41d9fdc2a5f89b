' POSTGIS sources through DesktopExternalDataSource, on the test server 127.0.0.1:54329 (gistest).
Public Class PostGISTests
    Friend Const sServer As String = "Host=127.0.0.1;Port=54329;Database=gistest;Username=postgres"

    ''' <summary>
    ''' Runs the SQL and returns the first column of the first row as text. Statements with no
    ''' result set give Nothing, which Convert.ToString turns into "".
    ''' </summary>
    Friend Shared Function PG(ByVal sSQL As String) As String
        Using cn As New Npgsql.NpgsqlConnection(sServer)
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sSQL, cn)
                Return Convert.ToString(cmd.ExecuteScalar)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Builds one K-Sources.TXT entry. The file sits under &lt;DESKTOPDATA&gt;, the FOID column is
    ''' FOID and the geometry is read through ST_AsText(geom). The entry ends with a newline so
    ''' entries can be concatenated.
    ''' </summary>
    Private Shared Function SourceDef(ByVal sClass As String, ByVal sType As String, ByVal sFile As String, ByVal sTable As String, ByVal sInspection As String) As String
        Return "{CLASS:""" & sClass & """,SOURCETYPE:""" & sType & """,SOURCEFILE:""<DESKTOPDATA>\" & sFile & """,SOURCETABLE:""" & sTable &
               """,SOURCEFOID:""FOID"",SOURCEGEOMETRY:""ST_AsText(geom)"",SOURCEINSPECTION:""" & sInspection & """,}," & Environment.NewLine
    End Function

    ' The sources of these tests (K-Sources.TXT) and a fresh store holding the given records.
    Friend Shared Sub MakeSources(ByVal ParamArray sRecords() As String)
        Dim sData As String = GetMyDaldarixDesktopDataFolder()
        ' The connection file lists host, port, database and user, each followed by a semicolon.
        WriteCompleteFile(sData & "\c2.postgisconnection", "127.0.0.1;54329;gistest;postgres;")
        ' There are three sources: a real table with an inspection link, a table that does not
        ' exist (for the failure paths), and the map source used by EsriTests.
        WriteCompleteFile(sData & "\K-Sources.TXT", SourceDef("C2Poles", "POSTGIS", "c2.postgisconnection", "c2_poles", "c2_visits,visit,lastpole") &
                          SourceDef("C2Nowhere", "POSTGIS", "c2.postgisconnection", "c2_nosuch", "") & SourceDef("C2Signs", "ESRI", "c2map\site.mxd", "Signs", ""))
        ' the records come into a fresh local store the way a returned job does
        Dim sJob As String = MakeKDB("c2job", sRecords)
        ' With no records the insert is skipped. Otherwise every record must be stored, or a later
        ' commit would silently send fewer rows.
        If sRecords.Length > 0 Then Assert.Equal(sRecords.Length, New pelritoDBaccess("").InsertJFLintoDB(sJob, "c2"))
    End Sub

    ''' <summary>
    ''' Each test rebuilds the tables: P1 with no installed date, P2 with one, both in SRID 2193.
    ''' The single visit row has an empty lastpole for the inspection update to fill.
    ''' </summary>
    Public Sub New()
        PG("DROP TABLE IF EXISTS c2_poles; DROP TABLE IF EXISTS c2_visits;" &
           "CREATE TABLE c2_poles (foid text PRIMARY KEY, kind text, height integer, geom geometry(Point,2193), installed date);" &
           "INSERT INTO c2_poles VALUES ('P1','Wood',5,ST_GeomFromText('POINT(1000 2000)',2193),NULL),('P2','Steel',7,ST_GeomFromText('POINT(1100 2100)',2193),'2021-11-25');" &
           "CREATE TABLE c2_visits (visit text, lastpole text); INSERT INTO c2_visits VALUES ('V9',NULL);")
    End Sub

    ' The rows of the table as the query C2 poles gives them.
    Private Shared Function QueryPoles() As List(Of String)
        Dim sJFL As String = GetTempFolder() & "\c2query.JFL"
        ' Called with no records, so the sources are written and the store is empty when the query
        ' runs.
        MakeSources()
        ' <FORMFIELDS> and <DATASOURCE> are filled from the C2Poles source, and ORDER BY foid
        ' fixes P1 as the first line.
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Queries.TXT", "{NAME:""C2 poles"",QUERY:""SELECT <FORMFIELDS> FROM <DATASOURCE> ORDER BY foid"",DATASOURCE:""C2Poles"",},")
        Assert.Equal(2, New DesktopExternalDataSource().PerformQuery("C2 poles", New List(Of String), sJFL))
        Return ReadAllLines(sJFL)
    End Function

    <Fact>
    Public Sub PerformQuery_WritesTheTableRowsAsJFL()
        Dim sLines As List(Of String) = QueryPoles()
        Assert.Equal(2, sLines.Count)
        ' _GEOM comes from the source's ST_AsText expression. With no form styling for the class,
        ' _STYLE is Yellow,1.
        Assert.StartsWith("{_CLASS:""C2Poles"",_FOID:""P1"",_GEOM:""POINT(1000 2000)"",_STYLE:""Yellow,1"",", sLines(0))
        Assert.Contains("kind:""Wood"",height:""5"",", sLines(0))
        Assert.Contains("_FOID:""P2""", sLines(1))
    End Sub

    <Fact>
    Public Sub PerformConnectionTest_GivesTheRowCount_OrMinusOne()
        MakeSources()
        ' The connection test returns the table's row count. The source whose table does not exist
        ' gives -1.
        Assert.Equal(2, New DesktopExternalDataSource().PerformConnectionTest("C2Poles", ""))
        Assert.Equal(-1, New DesktopExternalDataSource().PerformConnectionTest("C2Nowhere", ""))
    End Sub

    <Fact>
    Public Sub CommitAll_UpdatesEditedRowsAndInsertsNewOnes()
        ' P2 as the query gives it (its date dd/MM/yyyy), then edited
        Dim sP2 As String = ReplaceJSONfield("kind", "Iron", ReplaceJSONfield("_EDITTED", "2024-05-01 10:00:00", QueryPoles()(1)))
        ' P1 carries a Z value, a pipe-separated kind, a visit that links the inspection table,
        ' and a field with no column. P3 is not in the table and has an empty height.
        MakeSources(sP2, "{_CLASS:""C2Poles"",_FOID:""P1"",_GEOM:""POINT(1500 2500 30)"",_EDITTED:""2024-05-01 10:00:00"",kind:""Concrete|Concrete pole"",height:""9"",visit:""V9"",NotAColumn:""x""},",
                    "{_CLASS:""C2Poles"",_FOID:""P3"",_GEOM:""POINT(1 2 3)"",_EDITTED:""2024-05-01 10:00:00"",kind:""Wood"",height:""""},")
        Call New DesktopExternalDataSource().CommitAll()
        ' Only the text before "|" is stored, Z is dropped, and NotAColumn is skipped without
        ' failing the row.
        Assert.Equal("Concrete 9 POINT(1500 2500)", PG("SELECT kind||' '||height||' '||ST_AsText(geom) FROM c2_poles WHERE foid='P1'"))
        ' P2 went through the query (day-first date) and back. Its installed value is still the
        ' same day, and its unedited height and geometry are unchanged.
        Assert.Equal("Iron 7 POINT(1100 2100) 2021-11-25", PG("SELECT kind||' '||height||' '||ST_AsText(geom)||' '||installed FROM c2_poles WHERE foid='P2'"))
        ' The new row's empty height becomes NULL, and its point takes the column's SRID 2193.
        Assert.Equal("Wood  2193 POINT(1 2)", PG("SELECT kind||' '||coalesce(height::text,'')||' '||ST_SRID(geom)||' '||ST_AsText(geom) FROM c2_poles WHERE foid='P3'"))
        ' The inspection entry (table, key column, column to fill) writes P1's FOID into lastpole
        ' of visit V9.
        Assert.Equal("P1", PG("SELECT lastpole FROM c2_visits WHERE visit='V9'"))
        ' All edits were exported, so a second commit sends nothing.
        Assert.Equal(0, New DesktopExternalDataSource().CommitAll())

        ' a source whose commit fails (no such table) or a row that fails (not a number) keeps its edits for the next commit
        MakeSources("{_CLASS:""C2Nowhere"",_FOID:""N1"",_GEOM:""POINT(1 2)"",_EDITTED:""2024-05-01 10:00:00""},",
                    "{_CLASS:""C2Poles"",_FOID:""P1"",_GEOM:""POINT(1 2)"",_EDITTED:""2024-05-01 10:00:00"",height:""tall""},",
                    "{_CLASS:""C2Poles"",_FOID:""P2"",_GEOM:""POINT(1 2)"",_EDITTED:""2024-05-01 10:00:00"",height:""8""},")
        Dim myDS As New DesktopExternalDataSource
        Assert.Equal(3, myDS.CommitAll())
        ' Returning 3 again shows that none of the three edits was marked exported by the first
        ' call.
        Assert.Equal(3, myDS.CommitAll())
    End Sub
End Class
