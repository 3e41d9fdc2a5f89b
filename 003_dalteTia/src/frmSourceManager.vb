' A Windows form for editing named external data source definitions through
' welsaRio.DesktopExternalDataSource. On load it creates a definitions file holding one example
' SQL source if that file is missing, then fills the source list, ending with a "<New Source>"
' entry that switches to a free-text name box. Choosing a source copies its type, file, table,
' FOID and geometry fields into the controls, and the type combo decides which of four panels is
' visible and which fields are enabled. Save and Test both write the controls back through
' SaveConnection, and Test then queries the saved definition.
Imports System.IO

Public Class frmSourceManager
    ''' <summary>
    ''' Stacks all four panels on the Access panel's position, hides them and disables Test and both
    ''' field boxes, then turns back on only what the chosen type needs. The index order 0 Access, 1
    ''' SQL, 2 ESRI, 3 PostGIS must match LoadSourceDefinition and SaveConnection. An index of -1
    ''' matches no case and leaves every panel hidden.
    ''' </summary>
    Private Sub cboSourceType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceType.SelectedIndexChanged
        groupSQLconnection.Top = groupAccess.Top
        groupSQLconnection.Left = groupAccess.Left

        groupESRI.Top = groupAccess.Top
        groupESRI.Left = groupAccess.Left
        groupPostGIS.Top = groupAccess.Top
        groupPostGIS.Left = groupAccess.Left

        groupSQLconnection.Visible = False
        groupESRI.Visible = False
        groupAccess.Visible = False
        groupPostGIS.Visible = False

        lnkTest.Enabled = False

        txtGEOMfields.Enabled = False
        txtFOIDfield.Enabled = False
        Label9.Text = "(eg Trees)"

        Select Case cboSourceType.SelectedIndex

            Case 0
                'Access
                groupAccess.Visible = True
                lnkTest.Enabled = True
                txtGEOMfields.Enabled = True
                txtFOIDfield.Enabled = True

            Case 1
                'SQL
                groupSQLconnection.Visible = True
                lnkTest.Enabled = True
                txtGEOMfields.Enabled = True
                txtFOIDfield.Enabled = True

            ' ESRI keeps Test and both field boxes disabled, and the FOID field is fixed to
            ' "FOID".
            Case 2
                'ESRI gdb
                groupESRI.Visible = True
                txtFOIDfield.Text = "FOID"

            ' PostGIS lets the user edit the geometry fields but keeps the FOID box disabled with
            ' "FOID" in it.
            Case 3
                'PostGIS
                groupPostGIS.Visible = True
                lnkTest.Enabled = True
                txtFOIDfield.Text = "FOID"
                txtGEOMfields.Enabled = True
                Label9.Text = "(eg mySchema.tree)"

        End Select
        ' A new source has no stored definition to test until it is saved.
        If txtNewSource.Visible = True Then lnkTest.Enabled = False
    End Sub
    ''' <summary>
    ''' Runs only when K-Sources.TXT is missing from the data folder, so an existing definitions
    ''' file is never overwritten.
    ''' </summary>
    Private Sub CreateStartupSources()
        Dim sFile As String
        Dim sSQLconnectionSED As String 'SQL example connection details
        Dim sSQLexampleConnection As String
        sFile = pelritoUtils.GetMyDaldarixDesktopDataFolder() + "\K-Sources.TXT"
        If File.Exists(sFile) = True Then Exit Sub
        'Path of an example SQL connection details file
        sSQLconnectionSED = pelritoUtils.GetMyDaldarixDesktopDataFolder() + "\ExampleConnection.sqlconnection"
        'and create an 'example' connected source definition

        '{
        'CLASS:"ConnectionTest",
        'SOURCETYPE:"SQL",
        'SOURCEFILE:"C:\data\ExampleConnection.sqlconnection",
        'SOURCETABLE:"Ktree",
        'SOURCEFOID:"uKey",
        'SOURCEGEOMETRY:"East,North",
        '},

        sSQLexampleConnection = "{" + System.Environment.NewLine
        ' Each line is KEY:"value", with the quotes doubled inside the literal, and the block sits
        ' between "{" and "},".
        sSQLexampleConnection = sSQLexampleConnection + "CLASS:""ConnectionTest""," + System.Environment.NewLine
        sSQLexampleConnection = sSQLexampleConnection + "SOURCETYPE:""SQL""," + System.Environment.NewLine
        ' SOURCEFILE points at the companion connection file, which is written just below.
        sSQLexampleConnection = sSQLexampleConnection + "SOURCEFILE:""" + sSQLconnectionSED + """," + System.Environment.NewLine
        sSQLexampleConnection = sSQLexampleConnection + "SOURCETABLE:""Ktree""," + System.Environment.NewLine
        sSQLexampleConnection = sSQLexampleConnection + "SOURCEFOID:""uKey""," + System.Environment.NewLine
        sSQLexampleConnection = sSQLexampleConnection + "SOURCEGEOMETRY:""East,North""," + System.Environment.NewLine
        sSQLexampleConnection = sSQLexampleConnection + "}," + System.Environment.NewLine

        ' The definitions file is written first, and then the semicolon-separated connection file
        ' it refers to.
        pelritoUtils.WriteCompleteFile(sFile, sSQLexampleConnection)

        'and write example SQL connection details file
        pelritoUtils.WriteCompleteFile(sSQLconnectionSED, "localhost\DALDARIX;K-Assets;sa;<password>")
    End Sub
    ''' <summary>
    ''' "&lt;New Source&gt;" is always appended, so the count check always passes. Setting index 0
    ''' raises the selection handler, which loads the first stored source, or enters new-source mode
    ''' when nothing is stored.
    ''' </summary>
    Private Sub LoadDataSources()
        Dim obj As New welsaRio.DesktopExternalDataSource()
        Dim DataSources As List(Of String)

        DataSources = obj.GetListOfExternalSources

        cboDataSources.Items.Clear()
        cboDataSources.Items.AddRange(DataSources.ToArray)
        cboDataSources.Items.Add("<New Source>")

        If cboDataSources.Items.Count > 0 Then cboDataSources.SelectedIndex = 0
    End Sub
    ''' <summary>
    ''' The example file must exist before the list is read, so a first run already shows
    ''' ConnectionTest.
    ''' </summary>
    Private Sub frmSourceManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Create Daldarix startup sources

        CreateStartupSources()
        'Load Data Sources
        LoadDataSources()
    End Sub
    ''' <summary>
    ''' If the lookup fails, the controls keep whatever they showed before. The three False
    ''' arguments only fill flag slots that this method ignores.
    ''' </summary>
    Private Sub LoadSourceDefinition(ByVal sSourceName As String)
        Dim sType As String = ""
        Dim sFile As String = ""
        Dim sTable As String = ""
        Dim sFOID As String = ""
        Dim sGEOM As String = ""

        Dim obj As New welsaRio.DesktopExternalDataSource()

        If obj.GetIndividualSourceDetails(sSourceName, sType, sFile, sTable, sFOID, sGEOM, False, False, False) = False Then Exit Sub

        If sType = "ACCESS" Then
            ' Setting the type index runs the panel handler first, which may put "FOID" in the
            ' FOID box. The stored value assigned further down then replaces it.
            cboSourceType.SelectedIndex = 0
            txtMDB.Text = sFile
        ElseIf sType = "SQL" Then
            cboSourceType.SelectedIndex = 1
            txtSQLconnection.Text = sFile
        ElseIf sType = "ESRI" Then
            cboSourceType.SelectedIndex = 2
            txtMXD.Text = sFile
        ElseIf sType = "POSTGIS" Then
            cboSourceType.SelectedIndex = 3
            txtPostGISconnection.Text = sFile
        End If

        ' An unrecognised type leaves the type combo unchanged, but the table and field boxes are
        ' still filled in.
        txtTable.Text = sTable
        txtFOIDfield.Text = sFOID
        txtGEOMfields.Text = sGEOM
    End Sub
    ''' <summary>
    ''' The test is looked up by the name in cboDataSources.Text, so it runs against the stored
    ''' definition, not against the controls. A result of 0 or more is a record count, for example 0
    ''' gives "Query Successful: 0 records in table". A negative result reports sError.
    ''' </summary>
    Private Sub TestConnection()
        Dim obj As welsaRio.DesktopExternalDataSource
        Dim nResult As Integer
        Dim sError As String = ""

        obj = New welsaRio.DesktopExternalDataSource

        nResult = obj.PerformConnectionTest(cboDataSources.Text, sError)

        If nResult >= 0 Then
            MessageBox.Show("Query Successful: " & nResult & " records in table")
        Else
            MessageBox.Show("Query Failed: " & sError)
        End If
    End Sub
    Private Sub lnkTest_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkTest.LinkClicked
        ' Saving first makes the test reflect the current edits, and the edits stay saved even if
        ' the test fails.
        SaveConnection(cboDataSources.Text)
        TestConnection()
    End Sub
    ''' <summary>
    ''' Maps the type index to its type string and the matching path box. An index of -1 saves an
    ''' empty type and an empty file.
    ''' </summary>
    Private Sub SaveConnection(ByVal sSourceName As String)
        Dim sType As String = ""
        Dim sFile As String = ""

        Dim obj As New welsaRio.DesktopExternalDataSource()

        If cboSourceType.SelectedIndex = 0 Then
            sType = "ACCESS"
            sFile = txtMDB.Text
        ElseIf cboSourceType.SelectedIndex = 1 Then
            sType = "SQL"
            sFile = txtSQLconnection.Text
        ElseIf cboSourceType.SelectedIndex = 2 Then
            sType = "ESRI"
            sFile = txtMXD.Text
        ElseIf cboSourceType.SelectedIndex = 3 Then
            sType = "POSTGIS"
            sFile = txtPostGISconnection.Text
        End If

        ' The settings this form doesn't show are kept as the source already has them.
        Dim sHistory As String = "", sInspection As String = "", sINSERT As String = ""
        Dim bAutoPublish As Boolean = False, bIsAutoQuery As Boolean = False, b3D As Boolean = False
        obj.GetIndividualSourceHistoryDetails(sSourceName, sHistory, sInspection, sINSERT)
        ' The string arguments are literals, so only the three flags are read back from this call.
        ' Its return value is not checked, so a failed lookup leaves the flags at False.
        obj.GetIndividualSourceDetails(sSourceName, "", "", "", "", "", bAutoPublish, bIsAutoQuery, b3D)
        obj.SaveConnectionDetails(sSourceName, sType, sFile, txtTable.Text, txtFOIDfield.Text, txtGEOMfields.Text, sHistory, sInspection, bAutoPublish, bIsAutoQuery, sINSERT, b3D)
    End Sub
    ''' <summary>
    ''' The dialog result is not checked, so callers only reject an empty name. Cancelling a dialog
    ''' that opened with a path already in it hands back that same path.
    ''' </summary>
    Private Function SelectFile(ByVal d As FileDialog, ByVal sTitle As String, ByVal sInitFolder As String, ByVal sDefault As String, _
                          ByVal sFilter As String, _
                          ByVal bAsSave As Boolean) As String
        d.FileName = sDefault
        d.Filter = sFilter
        d.InitialDirectory = sInitFolder
        d.Title = sTitle

        d.ShowDialog()

        Return d.FileName
    End Function

    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Dim sPath As String

        sPath = SelectFile(OpenFileDialog, "Select Microsoft Access File", "", _
                              txtMDB.Text, "All Access Files|*.mdb;*.accdb", False)

        If sPath = "" Then Exit Sub
        txtMDB.Text = sPath
    End Sub
    Private Sub btnSelectSQL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectSQL.Click
        Dim sPath As String

        sPath = SelectFile(OpenFileDialog, "Select Microsoft SQL Connection File", "", _
                              txtSQLconnection.Text, "SQL connection details files|*.sqlconnection", False)

        If sPath = "" Then Exit Sub
        txtSQLconnection.Text = sPath
    End Sub
    ''' <summary>
    ''' Opens the SQL connection editor on the file named in the box. Nothing is read back into this
    ''' form afterwards.
    ''' </summary>
    Private Sub btnSQLedit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSQLedit.Click
        Dim obj As New frmSQLconnectionDetails

        obj.LoadConfig(txtSQLconnection.Text)

        obj.ShowDialog()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Moving back to index 0 reloads the first source. If that item is "<New Source>", the
        ' handler shows the name box again, and the next lines hide it.
        cboDataSources.SelectedIndex = 0
        txtNewSource.Visible = False
        cboDataSources.Visible = True
        btnCancel.Visible = False
        ' Test stays disabled for ESRI, as in the type handler.
        lnkTest.Enabled = (cboSourceType.SelectedIndex <> 2)
    End Sub
    Private Sub cboDataSources_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboDataSources.SelectedIndexChanged
        ' Any item starting with "<" is taken as the new-source entry and is not looked up.
        If cboDataSources.Text.StartsWith("<") = False Then
            LoadSourceDefinition(cboDataSources.Text)
        Else
            txtNewSource.Visible = True
            txtNewSource.Left = cboDataSources.Left
            cboDataSources.Visible = False
            ' The name box is already visible when the type handler runs, so its final check
            ' disables Test. The explicit disable below still covers the case where the type was
            ' already 0 and no event fires.
            cboSourceType.SelectedIndex = 0
            txtTable.Text = ""
            btnCancel.Visible = True
            lnkTest.Enabled = False
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim sName As String = ""
        Dim bIsNewSource As Boolean = False

        ' In new-source mode the name comes from the free-text box, otherwise from the selected
        ' list entry.
        If txtNewSource.Visible = True Then
            sName = txtNewSource.Text
            bIsNewSource = True
        Else
            sName = cboDataSources.Text
        End If

        If sName = "" Then
            MsgBox("Nothing to save")
            Exit Sub
        End If

        SaveConnection(sName)

        ' Reloading the list makes the new name appear, but it also selects index 0, so the first
        ' stored source is loaded into the controls.
        If bIsNewSource = True Then
            'Reset everything
            btnCancel.Visible = False
            txtNewSource.Visible = False
            cboDataSources.Visible = True
            lnkTest.Enabled = (cboSourceType.SelectedIndex <> 2)

            LoadDataSources()
        End If
    End Sub

    ''' <summary>
    ''' Fills the MXD path. Only an empty result is ignored.
    ''' </summary>
    Private Sub btnMXDsearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMXDsearch.Click
        Dim sPath As String

        sPath = SelectFile(OpenFileDialog, "Select Esri MXD", "", _
                              txtMXD.Text, "Esri Drawing Files|*.mxd", False)

        If sPath = "" Then Exit Sub
        txtMXD.Text = sPath
    End Sub

    Private Sub txtMXD_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMXD.TextChanged

    End Sub

    ''' <summary>
    ''' Fills the PostGIS connection file path. Only an empty result is ignored.
    ''' </summary>
    Private Sub btnPostGiSBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPostGiSBrowse.Click
        Dim sPath As String

        sPath = SelectFile(OpenFileDialog, "Select PostGIS Connection File", "", _
                              txtPostGISconnection.Text, "PostGIS connection details files|*.postgisconnection", False)

        If sPath = "" Then Exit Sub
        txtPostGISconnection.Text = sPath

    End Sub
    ''' <summary>
    ''' Opens the PostGIS connection editor on the path in the box. Nothing is read back afterwards.
    ''' </summary>
    Private Sub btnPostGISEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPostGISEdit.Click
        Dim obj As New frmPostGISconnectionDetails

        obj.LoadConfig(txtPostGISconnection.Text)

        obj.ShowDialog()

    End Sub
End Class
