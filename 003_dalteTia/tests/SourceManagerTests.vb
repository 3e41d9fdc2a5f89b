' Runs the source manager in-process (under Xvfb); modal dialogs are closed by WhenModal.
Public Class SourceManagerTests
    Private ReadOnly _sData As String = GetMyDaldarixDesktopDataFolder()
    ''' <summary>
    ''' The source manager reads this file. StartForm replaces it for each test.
    ''' </summary>
    Private ReadOnly _sSources As String = _sData & "\K-Sources.TXT"

    ''' <summary>
    ''' Builds one source record in K-Sources layout, one field per line, ending in "}," and a
    ''' newline so records can be concatenated. Any sMore text goes just before the closing brace
    ''' and must carry its own trailing commas and newlines.
    ''' </summary>
    Private Function Src(ByVal sClass As String, ByVal sType As String, ByVal sFile As String, ByVal sTable As String, Optional ByVal sMore As String = "") As String
        Dim nl As String = Environment.NewLine
        Return "{" & nl & "CLASS:""" & sClass & """," & nl & "SOURCETYPE:""" & sType & """," & nl & "SOURCEFILE:""" & sFile & """," & nl &
            "SOURCETABLE:""" & sTable & """," & nl & "SOURCEFOID:""gid""," & nl & "SOURCEGEOMETRY:""ST_AsText(geom)""," & nl & sMore & "}," & nl
    End Function

    ' the source manager started over this K-Sources.TXT ("" = first run)
    Private Function StartForm(ByVal sSources As String) As dalteTia.frmSourceManager
        ' The old file is deleted first, so the form sees only this test's sources. Passing ""
        ' leaves no file, which the form treats as a first run.
        IO.File.Delete(_sSources)
        If sSources <> "" Then WriteCompleteFile(_sSources, sSources)
        Dim frm As New dalteTia.frmSourceManager
        ' Show, not ShowDialog, is used so the test thread keeps going once the form has loaded
        ' its sources.
        frm.Show()
        Return frm
    End Function

    Private Function Ctl(ByVal frm As Form, ByVal sName As String) As Object
        ' Find searches nested containers too. The result is returned as Object, so callers set
        ' Text or SelectedIndex late-bound. An unknown name throws at the (0) index.
        Return frm.Controls.Find(sName, True)(0)
    End Function

    Private Sub Handler(ByVal frm As Form, ByVal sName As String)
        ' Private event handlers are invoked by reflection with Nothing for both sender and event
        ' args.
        frm.GetType().GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, New Object() {Nothing, Nothing})
    End Sub

    ' runs act on the next modal dialog that opens
    Private Sub WhenModal(ByVal act As Action(Of Form))
        ' The timer polls every 200 ms and can only tick while a modal dialog pumps messages. It
        ' stops before running act, so act runs once, and it must be armed before the handler that
        ' opens the dialog.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.Modal Then
                                       t.Stop()
                                       act(f)
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

    ' the text of the message box the handler shows
    Private Function MessageOf(ByVal frm As Form, ByVal sHandler As String) As String
        Dim sMsg As String = ""
        WhenModal(Sub(f)
                      ' The text is read from a private field named msgbox_text on the dialog's
                      ' type.
                      sMsg = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                      f.Close()
                  End Sub)
        Handler(frm, sHandler)
        ' sMsg is already set here, because the handler does not return until the modal dialog has
        ' been closed inside the callback.
        Return sMsg
    End Function

    <Fact>
    Public Sub FirstRun_SeedsTheExampleSourceAndShowsIt()
        Dim frm = StartForm("")
        Assert.Contains("CLASS:""ConnectionTest""", ReadCompleteFile(_sSources))
        Assert.Equal("localhost\DALDARIX;K-Assets;sa;<password>", ReadCompleteFile(_sData & "\ExampleConnection.sqlconnection"))
        ' "<New Source>" always follows the listed sources, so with one source it sits at index 1.
        Assert.Equal(New Object() {"ConnectionTest", "<New Source>"}, DirectCast(Ctl(frm, "cboDataSources"), ComboBox).Items.Cast(Of Object).ToArray)
        ' The seeded source shows as index 1 here, while a POSTGIS source shows as index 3 in the
        ' next test.
        Assert.Equal(1, Ctl(frm, "cboSourceType").SelectedIndex)
        Assert.Equal("Ktree", Ctl(frm, "txtTable").Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub ChoosingASource_FillsTheForm()
        Dim frm = StartForm(Src("Pipes", "SQL", "/tmp/p.sqlconnection", "pipe") & Src("Trees", "POSTGIS", "/tmp/t.postgisconnection", "public.tree"))
        ' Index 1 is the second record, Trees. Changing the selection fills the boxes from that
        ' record.
        Ctl(frm, "cboDataSources").SelectedIndex = 1
        Assert.Equal(3, Ctl(frm, "cboSourceType").SelectedIndex)
        Assert.Equal("/tmp/t.postgisconnection", Ctl(frm, "txtPostGISconnection").Text)
        Assert.Equal("public.tree", Ctl(frm, "txtTable").Text)
        Assert.Equal("gid", Ctl(frm, "txtFOIDfield").Text)
        Assert.Equal("ST_AsText(geom)", Ctl(frm, "txtGEOMfields").Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub Save_ChangesTheSourceAndKeepsItsOtherSettings()
        ' The extra history, inspection, autopublish, insert and IS3D fields are the ones Save
        ' must carry over unchanged.
        Dim frm = StartForm(Src("Trees", "SQL", "/tmp/t.sqlconnection", "tree", "SOURCEHISTORY:""h1""," & Environment.NewLine &
            "SOURCEINSPECTION:""insp""," & Environment.NewLine & "SOURCEAUTOPUBLISH:""1""," & Environment.NewLine & "SOURCEINSERT:""ins""," & Environment.NewLine & "IS3D:""1"","))
        Ctl(frm, "txtTable").Text = "tree2"
        Handler(frm, "btnSave_Click")
        Dim obj As New welsaRio.DesktopExternalDataSource
        Dim sType = "", sFile = "", sTable = "", sFOID = "", sGeom = "", sHist = "", sInsp = "", sIns = ""
        Dim bPublish, bAutoQuery, b3D As Boolean
        ' The values are read back through welsaRio.DesktopExternalDataSource, so this checks the
        ' saved file, not the form's boxes.
        Assert.True(obj.GetIndividualSourceDetails("Trees", sType, sFile, sTable, sFOID, sGeom, bPublish, bAutoQuery, b3D))
        obj.GetIndividualSourceHistoryDetails("Trees", sHist, sInsp, sIns)
        ' Autopublish "1" and IS3D "1" read as True. bAutoQuery is False because the record has no
        ' field for it.
        Assert.Equal("tree2|h1|insp|ins|True|False|True", String.Join("|", sTable, sHist, sInsp, sIns, bPublish, bAutoQuery, b3D))
        frm.Close()
    End Sub

    <Fact>
    Public Sub NewSource_IsSavedAndListed()
        Dim frm = StartForm(Src("Pipes", "SQL", "/tmp/p.sqlconnection", "pipe"))
        ' With one source, index 1 is "<New Source>", which shows the name box.
        Ctl(frm, "cboDataSources").SelectedIndex = 1
        Assert.True(Ctl(frm, "txtNewSource").Visible)
        Ctl(frm, "txtNewSource").Text = "Valves"
        Ctl(frm, "cboSourceType").SelectedIndex = 3
        ' Testing stays disabled for a source that has not been saved yet.
        Assert.False(Ctl(frm, "lnkTest").Enabled)
        Ctl(frm, "txtPostGISconnection").Text = "/tmp/v.postgisconnection"
        Ctl(frm, "txtTable").Text = "valve"
        Handler(frm, "btnSave_Click")
        Assert.Contains("Valves", DirectCast(Ctl(frm, "cboDataSources"), ComboBox).Items.Cast(Of String))
        Assert.Contains("CLASS:""Valves""," & Environment.NewLine & "SOURCETYPE:""POSTGIS""", ReadCompleteFile(_sSources))
        frm.Close()
    End Sub

    <Fact>
    Public Sub Cancel_LeavesNewSourceModeForTheFirstSource()
        Dim frm = StartForm(Src("Pipes", "SQL", "/tmp/p.sqlconnection", "pipe"))
        Ctl(frm, "cboDataSources").SelectedIndex = 1
        ' Cancel in new-source mode returns to the first source and refills its fields.
        Handler(frm, "btnCancel_Click")
        Assert.False(Ctl(frm, "txtNewSource").Visible)
        Assert.Equal("Pipes", Ctl(frm, "cboDataSources").Text)
        Assert.Equal("pipe", Ctl(frm, "txtTable").Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub Browse_PutsThePickedFileInTheBox()
        Dim sPicked As String = _sData & "/picked.sqlconnection"
        WriteCompleteFile(sPicked, "s;d;u;p")
        Dim frm = StartForm(Src("Pipes", "SQL", "start.sqlconnection", "pipe"))
        WhenModal(Sub(f)
                      ' The file dialog's name box starts with the current box value. The test
                      ' replaces it with the picked path and presses Open.
                      f.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "start.sqlconnection").Text = sPicked
                      f.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
        Handler(frm, "btnSelectSQL_Click")
        Assert.Equal(sPicked, Ctl(frm, "txtSQLconnection").Text)
        frm.Close()
    End Sub

    <Fact>
    Public Sub TestConnection_GivesThePostGISRowCount()
        Dim sConn As String = _sData & "/dalteTia.postgisconnection"
        WriteCompleteFile(sConn, "127.0.0.1;54329;gistest;postgres;")
        Dim pg As New pelrito.clsJFLtoPostGIS
        ' generate_series(1,7) gives the table seven rows, which is the count the test message
        ' must report.
        pg.SimpleQuery(sConn, "", "DROP TABLE IF EXISTS dalte_tia_test; CREATE TABLE dalte_tia_test AS SELECT generate_series(1,7) AS gid")
        Dim frm = StartForm(Src("Trees", "POSTGIS", sConn, "dalte_tia_test"))
        Assert.Equal("Query Successful: 7 records in table", MessageOf(frm, "lnkTest_LinkClicked"))
        frm.Close()
    End Sub

    <Fact>
    Public Sub TestConnection_ReportsASourceThatCannotConnect()
        Dim sConn As String = _sData & "/nowhere.postgisconnection"
        ' Port 1 has no server listening, so the connection fails and the message starts with
        ' "Query Failed".
        WriteCompleteFile(sConn, "127.0.0.1;1;gistest;postgres;")
        Dim frm = StartForm(Src("Trees", "POSTGIS", sConn, "tree"))
        Assert.StartsWith("Query Failed", MessageOf(frm, "lnkTest_LinkClicked"))
        frm.Close()
    End Sub

    ' opens the Edit dialog beside the box, checks what it loaded, changes one box and saves
    Private Sub EditThroughDialog(ByVal sBox As String, ByVal sHandler As String, ByVal sFile As String, ByVal sLoaded As String, ByVal sChange As String, ByVal sValue As String)
        ' The source's own file is empty, so the edit dialog opens whatever path the test then
        ' puts in the box.
        Dim frm = StartForm(Src("Pipes", "SQL", "", "pipe"))
        Ctl(frm, sBox).Text = sFile
        Dim sSeen As String = ""
        WhenModal(Sub(f)
                      ' Both connection dialogs have txtDatabase. It is field 1 of a
                      ' .sqlconnection line and field 2 of a .postgisconnection line.
                      sSeen = Ctl(f, "txtDatabase").Text
                      Ctl(f, sChange).Text = sValue
                      Ctl(f, "btnSave").PerformClick()
                  End Sub)
        Handler(frm, sHandler)
        Assert.Equal(sLoaded, sSeen)
        frm.Close()
    End Sub

    <Fact>
    Public Sub SQLEdit_SavesTheChangedConnectionFile()
        Dim sFile As String = _sData & "/edit.sqlconnection"
        WriteCompleteFile(sFile, "srv;assets;sa;pw")
        EditThroughDialog("txtSQLconnection", "btnSQLedit_Click", sFile, "assets", "txtUser", "bob")
        ' The SQL line is server;database;user;password, so changing the user turns
        ' "srv;assets;sa;pw" into "srv;assets;bob;pw".
        Assert.Equal("srv;assets;bob;pw", ReadCompleteFile(sFile))
    End Sub

    <Fact>
    Public Sub PostGISEdit_SavesTheChangedConnectionFile()
        Dim sFile As String = _sData & "/edit.postgisconnection"
        WriteCompleteFile(sFile, "127.0.0.1;54329;gistest;postgres;")
        EditThroughDialog("txtPostGISconnection", "btnPostGISEdit_Click", sFile, "gistest", "txtPort", "5432")
        ' Only the port field changes. The empty password keeps the trailing ";".
        Assert.Equal("127.0.0.1;5432;gistest;postgres;", ReadCompleteFile(sFile))
    End Sub
End Class
