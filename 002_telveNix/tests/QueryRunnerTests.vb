' The jobs of frmExternalQueryRunner (run through the form's own Run button code, uploads and
' downloads through pelritoFTP), against the local FTP server (127.0.0.1:2121, gis/gis) and a POSTGIS source
' on the test database (127.0.0.1:54329, gistest).
Public Class QueryRunnerTests
    ''' <summary>
    ''' The random eight-character suffix gives each test its own recipient folder on the FTP
    ''' server, because xUnit makes a new instance per test. Uploads and downloads from different
    ''' tests or runs therefore never meet.
    ''' </summary>
    Private ReadOnly sRecipient As String = "d1test" & Guid.NewGuid.ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Every file the form produces or unpacks is checked in this folder: the JFL, the CSV and the
    ''' ZIP.
    ''' </summary>
    Private ReadOnly sLiveView As String = GetMyDaldarixDesktopDataFolder() & "\LiveView"

    ''' <summary>
    ''' This runs before each test. It points the app's FTP settings at the local server so that
    ''' pelritoFTP.ReadConfigFromSettings in NewFTP picks them up, and it makes sure the LiveView
    ''' folder exists.
    ''' </summary>
    Public Sub New()
        SetConfigSetting("FTPSERVER", "127.0.0.1")
        SetConfigSetting("FTPPORT", "2121")
        SetConfigSetting("FTPUSER", "gis")
        SetConfigSetting("FTPPASSWORD", "gis")
        IO.Directory.CreateDirectory(sLiveView)
    End Sub

    ' The saved query D1Query on the source D1Poles (a PostGIS table of two rows).
    Private Sub MakeQuerySource()
        ' These host, port and database values must match the one-line .postgisconnection file
        ' written further down, because the form reaches the table through that file, not through
        ' this connection.
        Using cn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Port=54329;Database=gistest;Username=postgres")
            cn.Open()
            ' The table is dropped and recreated, so each run starts with exactly the two rows P1
            ' and P2. The query's ORDER BY foid then returns them in that order.
            Using cmd As New Npgsql.NpgsqlCommand("DROP TABLE IF EXISTS d1_telvenix_poles; CREATE TABLE d1_telvenix_poles (foid text PRIMARY KEY, kind text, geom geometry(Point,2193));" &
                "INSERT INTO d1_telvenix_poles VALUES ('P1','Wood',ST_GeomFromText('POINT(1000 2000)',2193)),('P2','Steel',ST_GeomFromText('POINT(1100 2100)',2193));", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim sData As String = GetMyDaldarixDesktopDataFolder()
        ' The fields follow frmPostGISconnectionDetails order: host;port;database;user;password.
        ' The password is left empty.
        WriteCompleteFile(sData & "\d1.postgisconnection", "127.0.0.1;54329;gistest;postgres;")
        WriteCompleteFile(sData & "\K-Sources.TXT", "{CLASS:""D1Poles"",SOURCETYPE:""POSTGIS"",SOURCEFILE:""<DESKTOPDATA>\d1.postgisconnection"",SOURCETABLE:""d1_telvenix_poles"",SOURCEFOID:""foid"",SOURCEGEOMETRY:""ST_AsText(geom)"",},")
        ' K-Queries.TXT goes in the Daldarix folder, while K-Sources.TXT goes in the desktop data
        ' folder. The query's DATASOURCE must equal the source's CLASS, D1Poles.
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Queries.TXT", "{NAME:""D1Query"",QUERY:""SELECT <FORMFIELDS> FROM <DATASOURCE> ORDER BY foid"",DATASOURCE:""D1Poles"",},")
    End Sub

    Private Function NewFTP() As pelritoFTP
        NewFTP = New pelritoFTP
        NewFTP.ReadConfigFromSettings()
        ' Each call makes a fresh, connected client. A failed connect therefore fails the test
        ' here, not inside a later transfer.
        Assert.True(NewFTP.connect(True))
    End Function

    ' Clicks Run on a form made in-process with the given query and recipient and gives every
    ' caption the status label showed. A message box of a failing step is closed by a timer.
    Private Function RunForm(ByVal sQuery As String, ByVal sRecip As String) As List(Of String)
        Dim sCaptions As New List(Of String)
        ' btnRun_Click runs on the test thread, so the timer only ticks while a message loop is
        ' pumping, such as under a modal MsgBox. Each tick closes every other open form and
        ' records "Dialog closed" in place of its text.
        Using frm As New telveNix.frmExternalQueryRunner, tmrClose As New Timer With {.Interval = 500}
            AddHandler tmrClose.Tick, Sub()
                                          For Each fOpen In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot frm).ToList
                                              sCaptions.Add("Dialog closed")
                                              fOpen.Close()
                                          Next
                                      End Sub
            tmrClose.Start()
            frm.Controls("txtQueryName").Text = sQuery
            frm.Controls("txtRecipient").Text = sRecip
            ' The handler is attached after the two text boxes are filled, so only the status
            ' captions are recorded.
            AddHandler frm.Controls("lblStatus").TextChanged, Sub(s, e) sCaptions.Add(CType(s, Control).Text)
            ' This calls the private click handler by reflection with a Nothing sender. The call
            ' returns only when the whole job has finished.
            frm.GetType.GetMethod("btnRun_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {Nothing, EventArgs.Empty})
        End Using
        Return sCaptions
    End Function

    ' A zip on the server in the recipient's folder holding the given (name, text) files.
    Private Sub UploadZip(ByVal sZipName As String, ByVal ParamArray sEntries()() As String)
        Dim sZip As String = GetTempFolder() & "\" & sZipName
        DeleteFile(sZip)
        Using zip As New Ionic.Zip.ZipFile(sZip)
            For Each sEntry In sEntries
                ' Each entry is a {name, text} pair. The name is assigned to FileName as given,
                ' including a relative name such as "../d1slip.txt".
                zip.AddEntry(sEntry(0), sEntry(1)).FileName = sEntry(0)
            Next
            zip.Save()
        End Using
        Assert.True(NewFTP().SendToFTP(sZip, sRecipient & "\" & sZipName, False))
    End Sub

    <Fact>
    Public Sub Run_QueriesZipsAndUploadsToTheRecipient_AndSavesTheState()
        MakeQuerySource()
        Dim sCaptions As List(Of String) = RunForm("D1Query", sRecipient)
        ' With the two seeded rows, the second caption reads "2 results OK". Captions after the
        ' fifth come from FTP progress, so only the last one is checked.
        Assert.Equal({"Starting Query...", "2 results OK", "Zipping...", "Zipped OK", "Uploading To " & sRecipient & "..."}, sCaptions.Take(5))
        Assert.Equal("Query uploaded sucessfully", sCaptions.Last)
        ' The JFL has one line per row: two rows give two lines.
        Assert.Equal(2, ReadAllLines(sLiveView & "\ExternalQuery.JFL").Count)
        Dim sZip As String = GetTempFolder() & "\d1fetched.ZIP"
        Assert.True(NewFTP().RetrieveFromFTP(sRecipient & "\ExternalQuery.ZIP", sZip, False))
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(sZip)
            Assert.Equal({"ExternalQuery.JFL"}, zip.EntryFileNames)
        End Using
        ' A successful run stores the query and the recipient as the AUTOQUERY settings.
        Assert.Equal("D1Query", GetConfigSetting("AUTOQUERY"))
        Assert.Equal(sRecipient, GetConfigSetting("AUTOQUERYRECIP"))
    End Sub

    <Fact>
    Public Sub Run_WithANewCSVName_ConvertsTheResults_AndUploadsNothingWithoutRecipient()
        MakeQuerySource()
        DeleteFile(sLiveView & "\D1Out.ZIP")
        ' "Query,File.CSV" names a CSV output. With an empty recipient the last caption is the
        ' result count and no zip is made.
        Assert.Equal("2 results OK", RunForm("D1Query,D1Out.CSV", "").Last)
        Assert.Contains(ReadAllLines(sLiveView & "\D1Out.CSV"), Function(sLine) sLine.Contains("P2") And sLine.Contains("Steel"))
        Assert.False(IO.File.Exists(sLiveView & "\D1Out.ZIP"))
    End Sub

    <Fact>
    Public Sub Retrieve_DownloadsAndUnzips_AndCopiesTheCSVToTheDataFolder()
        DeleteFile(GetMyDaldarixDesktopDataFolder() & "\D1Back.CSV")
        UploadZip("D1Back.ZIP", {"D1Back.JFL", "{_CLASS:""Pole"",_FOID:""R1""},"}, {"D1Back.CSV", "FOID" & vbCrLf & "R1"})
        Dim sCaptions As List(Of String) = RunForm("Retrieve D1Back.ZIP", sRecipient)
        ' Captions starting with Connect, Fetching or Received come from download progress, and
        ' their number varies, so they are filtered out before comparing.
        Assert.Equal({"Starting Download...", "Downloaded OK", "Unzipping...", "Unzipped OK", "Retrival sucessful", "Moving CSV", "Procedure Complete"},
                     sCaptions.Where(Function(s) Not s.StartsWith("Connect") And Not s.StartsWith("Fetching") And Not s.StartsWith("Received")))
        Assert.Equal("{_CLASS:""Pole"",_FOID:""R1""},", ReadCompleteFile(sLiveView & "\D1Back.JFL"))
        Assert.Equal("FOID" & vbCrLf & "R1", ReadCompleteFile(GetMyDaldarixDesktopDataFolder() & "\D1Back.CSV"))
    End Sub

    <Fact>
    Public Sub Retrieve_RefusesAZipWithAnEntryOutsideTheFolder()
        Dim sOutside As String = GetMyDaldarixDesktopDataFolder() & "\d1slip.txt"
        DeleteFile(sOutside)
        ' LiveView sits inside the desktop data folder. An entry named "../d1slip.txt" unpacked
        ' there would therefore land at sOutside.
        UploadZip("D1Slip.ZIP", {"D1Slip.JFL", "x"}, {"../d1slip.txt", "x"})
        Assert.Equal("Failed to unzip", RunForm("Retrieve D1Slip.ZIP", sRecipient).Last)
        Assert.False(IO.File.Exists(sOutside))
        ' Nothing is unpacked at all, not even the valid JFL entry.
        Assert.False(IO.File.Exists(sLiveView & "\D1Slip.JFL"))
    End Sub
End Class
