' The files the welsaRio tests make under the (temporary) HOME's Daldarix folder.
Friend Module WelsaRioTestData
    ''' <summary>
    ''' Opens the file, loads SpatiaLite and runs the SQL. With bScalar it returns the first column
    ''' of the first row as invariant-culture text; otherwise it returns the affected-row count as
    ''' text.
    ''' </summary>
    Friend Function Exec(ByVal sFile As String, ByVal sSQL As String, Optional ByVal bScalar As Boolean = False) As String
        Using cn As New System.Data.SQLite.SQLiteConnection("Data Source=" & sFile)
            cn.Open()
            ' LoadExtension is refused unless extensions have been enabled on the open connection
            ' first, so this order is required.
            cn.EnableExtensions(True)
            cn.LoadExtension("mod_spatialite")
            Using cmd As New System.Data.SQLite.SQLiteCommand(sSQL, cn)
                If bScalar Then Return Convert.ToString(cmd.ExecuteScalar, Globalization.CultureInfo.InvariantCulture)
                Return cmd.ExecuteNonQuery.ToString
            End Using
        End Using
    End Function

    ' A fresh local store made from the shipped schema, holding the given JFL records as job sJob.
    Friend Function MakeKDB(ByVal sJob As String, ByVal ParamArray sRecords() As String) As String
        ' Deleting the file first means the store holds only what K-DB.sql creates plus this job,
        ' and no rows from an earlier test.
        Dim sDB As String = GetMyDaldarixDesktopDataFolder() & "\K-DB.sqlite"
        DeleteFile(sDB)
        Exec(sDB, ReadCompleteFile(IO.Path.Combine(AppContext.BaseDirectory, "K-DB.sql")))
        Return WriteJob(sJob, sRecords)
    End Function

    ''' <summary>
    ''' Writes one record per line to &lt;temp&gt;\&lt;job&gt;.JFL. Job8 has no header line, yet the
    ''' job filter finds it by this name, so the store takes the job name from the file name.
    ''' </summary>
    Friend Function WriteJob(ByVal sJob As String, ByVal ParamArray sRecords() As String) As String
        Dim sFile As String = GetTempFolder() & "\" & sJob & ".JFL"
        WriteCompleteFile(sFile, String.Join(Environment.NewLine, sRecords) & Environment.NewLine)
        Return sFile
    End Function

    ''' <summary>
    ''' sFields is pasted in raw, so it must already be comma-separated key:"value" pairs or empty.
    ''' The line closes with "}," like every JFL record.
    ''' </summary>
    Friend Function Rec(ByVal sClass As String, ByVal sFOID As String, ByVal sGeom As String, ByVal sEditted As String, ByVal sFields As String) As String
        Return "{_CLASS:""" & sClass & """,_FOID:""" & sFOID & """,_GEOM:""" & sGeom & """,_EDITTED:""" & sEditted & """," & sFields & "},"
    End Function
End Module

' pelritoDBaccess on the local feature store K-DB.sqlite.
Public Class KDBStoreTests
    Private ReadOnly _sJob7 As String

    ''' <summary>
    ''' Each test starts with an empty K-Config.TXT and a store holding three features from the
    ''' first user. The header line names the job and its user but is not a feature, so the insert
    ''' counts 3.
    ''' </summary>
    Public Sub New()
        WriteCompleteFile(GetMyDaldarixFolder() & "\K-Config.TXT", "")
        _sJob7 = MakeKDB("Job7", "{Name:""Job7"",User:""ann""},",
                         Rec("Pole", "P1", "POINT(1 2)", "2024-05-01 10:00:00", "Height:""10"""),
                         Rec("Pole", "P2", "POINT(3 4)", "2024-05-01 11:00:00", "Height:""12"",jfl_name:""x"""),
                         Rec("Tree", "T1", "POINT(5 6)", "2024-05-01 10:30:00", "Species:""Oak"""))
        Assert.Equal(3, New pelritoDBaccess("").InsertJFLintoDB(_sJob7, "ann"))
    End Sub

    <Fact>
    Public Sub Store_ImportsRebuildsAndMarksExported()
        Dim myDB As New pelritoDBaccess("")
        Dim sOut As String = GetTempFolder() & "\rebuilt.JFL"
        Dim dtNone As New Date(1970, 1, 1)
        Assert.Equal({"Pole", "Tree"}, myDB.GetClassList.OrderBy(Function(s) s).ToArray)

        ' a stored FOID that comes again is updated, not added
        Dim sNewP1 As String = Rec("Pole", "P1", "POINT(7 8)", "2024-05-01 10:00:00", "Height:""11""")
        ' P1 is already stored, so the insert counts 1 and updates it. Pole still rebuilds to 2
        ' rows, and the rebuilt P1 line equals the new record.
        Assert.Equal(1, myDB.InsertJFLintoDB(WriteJob("Job8", sNewP1), "bob"))
        ' dtNone in either date slot means that bound is not applied. An empty user or job string
        ' means no filter.
        Assert.Equal(2, myDB.RebuildJFLfromDB(sOut, "Pole", dtNone, dtNone, "", "", False))
        Assert.Contains(sNewP1, ReadAllLines(sOut))

        ' by user, job and date
        Assert.Equal(1, myDB.RebuildJFLfromDB(sOut, "", dtNone, dtNone, "bob", "", False))
        Assert.Equal(1, myDB.RebuildJFLfromDB(sOut, "", dtNone, dtNone, "", "Job8", False))
        ' All three stored edit times fall inside this range. In the next call the start lies
        ' after every edit time and there is no end bound, so nothing matches.
        Assert.Equal(3, myDB.RebuildJFLfromDB(sOut, "", New Date(2024, 4, 30), New Date(2024, 5, 2), "", "", False))
        Assert.Equal(0, myDB.RebuildJFLfromDB(sOut, "", New Date(2024, 5, 2), dtNone, "", "", False))

        ' the job name replaces jfl_name when COMMITJOBNAMES=1
        SetConfigSetting("COMMITJOBNAMES", "1")
        ' The Poles of the first user are now only P2, because P1 passed to the other user. P2's
        ' stored jfl_name "x" comes back as the job name Job7.
        myDB.RebuildJFLfromDB(sOut, "Pole", dtNone, dtNone, "ann", "", False)
        Assert.Equal("Job7", ExtractJSONfield("jfl_name", ReadCompleteFile(sOut)))
        ' Reset here so later rebuilds keep the stored jfl_name.
        SetConfigSetting("COMMITJOBNAMES", "0")

        ' Only P2 is in the file just rebuilt, so one feature is marked. The rebuild with True
        ' then leaves it out and returns the other 2 of 3.
        Assert.Equal(1, myDB.MarkAllExportedFeaturesAsExported(sOut))
        Assert.Equal(2, myDB.RebuildJFLfromDB(sOut, "", dtNone, dtNone, "", "", True))

        ' an edit date dd/MM/yyyy past the 12th is stored as that day
        Assert.Equal(1, myDB.InsertJFLintoDB(WriteJob("Job9", Rec("Tree", "T9", "POINT(9 9)", "15/12/2026 09:30:00", "")), "bob"))
        Assert.Equal(1, myDB.RebuildJFLfromDB(sOut, "", New Date(2026, 12, 15), New Date(2026, 12, 16), "", "", False))

        ' accented attributes come back as they were stored
        Dim sKowhai As String = Rec("Tree", "T10", "POINT(1 1)", "2024-06-01 09:00:00", "Species:""Kōwhai"",Note:""café""")
        Assert.Equal(1, myDB.InsertJFLintoDB(WriteJob("Job10", sKowhai), "bob"))
        ' Both the macron and the acute accent must come back byte for byte, since the whole line
        ' is compared.
        Assert.Equal(1, myDB.RebuildJFLfromDB(sOut, "", dtNone, dtNone, "", "Job10", False))
        Assert.Contains(sKowhai, ReadAllLines(sOut))
    End Sub

    <Fact>
    Public Sub Jobs_AreTrackedFromAssignedToReceived()
        Dim myDB As New pelritoDBaccess("")
        ' Job calls take the job file path; the store keys the job by its name. The count field is
        ' passed as text.
        Assert.True(myDB.UpdateJobStatus(_sJob7, "ann", "Assigned"))
        Assert.True(myDB.UpdateJobCount(_sJob7, "AssignedCount", "5", "ann"))
        ' A store path whose folder does not exist makes the update return False instead of
        ' raising.
        Assert.False(New pelritoDBaccess(GetTempFolder() & "/NoFolder/K-DB.sqlite").UpdateJobCount(_sJob7, "AssignedCount", "6", "ann"))
        ' Lines read "user - job (status)". The argument filters the list: with the job Assigned,
        ' 5 lists it and 1 does not.
        Assert.Equal({"ann - Job7 (Assigned)"}, myDB.GetJobList(5).ToArray)
        Assert.Empty(myDB.GetJobList(1))

        ' a partial return names the job with a suffix and the user inside the file
        Assert.True(myDB.UpdateJobStatus(WriteJob("Job7(2)", IO.File.ReadAllLines(_sJob7)), "", "Received"))
        Assert.Equal({"ann - Job7 (Received)"}, myDB.GetJobList(0).ToArray)
        ' Query returns "column:value" pairs separated by tabs, so the value is item 1 of the
        ' split. The column name is used as it stands.
        Assert.Equal("3", myDB.Query("SELECT RecievedCount FROM tblJobs").Split(":"c, ControlChars.Tab)(1))
        ' Each line is job,status,user,assigned,received. With the class filter Tree, only T1 is
        ' counted, so the received figure drops from 3 to 1.
        Assert.Equal({"Job7,Received,ann,5,3"}, myDB.getJobProgressSummary(1, "").ToArray)
        Assert.Equal({"Job7,Received,ann,5,1"}, myDB.getJobProgressSummary(2, "Tree").ToArray)
        myDB.UpdateJobStatus(_sJob7, "ann", "Finished")
        Assert.Empty(myDB.getJobProgressSummary(2, ""))
        Assert.Single(myDB.GetJobList(3))
    End Sub

    <Fact>
    Public Sub Users_AreAddedRenamedAndDeactivated()
        Dim myDB As New pelritoDBaccess("")
        ' An empty old name adds the user. The second call finds the user by the old name, renames
        ' it to a name with an apostrophe, and clears the active flag.
        Assert.True(myDB.UpdateUserDetails("", "ann", "ann@x.nz", "/data/ann", True))
        Assert.True(myDB.UpdateUserDetails("ann", "O'Neil", "on@x.nz", "/data/on", False))
        ' The user is now inactive: False lists nothing and True still lists it, so True includes
        ' inactive users.
        Assert.Empty(myDB.GetUserList(False))
        Assert.Equal("O'Neil", myDB.GetUserList(True).Single.sName)
        Dim u As pelritoDBaccess.clsUser = myDB.GetUserDetails("O'Neil")
        Assert.Equal("on@x.nz", u.sEmail)
        Assert.Equal("/data/on", u.sUserFolder)
        Assert.False(u.bActive)
    End Sub

    <Fact>
    Public Sub Reports_CountFeaturesByClassUserAndDay()
        Dim myDB As New pelritoDBaccess("")
        Dim dtDay As New Date(2024, 5, 1)
        ' The day holds two Poles and a Tree, grouped by class. The following day holds none, so
        ' its summary is empty.
        Assert.Equal({"Pole,2", "Tree,1"}, myDB.getFeatureSummary(dtDay, dtDay.AddDays(1)).OrderBy(Function(s) s).ToArray)
        Assert.Equal({"ann,3"}, myDB.getPatrollerSummary(dtDay, dtDay.AddDays(1)).ToArray)
        Assert.Empty(myDB.getFeatureSummary(dtDay.AddDays(1), dtDay.AddDays(2)))
        ' There is one row per day in the range, with a column per class. Start and End are the
        ' user's first and last edit times (10:00 and 11:00). A day with no features keeps the row
        ' with blank times and zero counts.
        Assert.Equal({"Date,Current,User,Start,End,Pole,Tree,", "01/05/2024,False,ann,10:00:00,11:00:00,2,1,", "02/05/2024,False,ann,,,0,0,"},
                     myDB.getPatrollerBreakdownSummary(dtDay, dtDay.AddDays(2)).ToArray)
        Dim dt As Date
        ' The latest edit among the three stored features is P2 at 11:00.
        Assert.True(myDB.getLatestRecordedDate(dt))
        Assert.Equal(New Date(2024, 5, 1, 11, 0, 0), dt)
    End Sub

    <Fact>
    Public Sub ValidateSystemTables_AddsMissingColumnsAndTables()
        Dim sDB As String = GetMyDaldarixDesktopDataFolder() & "\K-DB.sqlite"
        ' tblJobs is replaced by a one-column table. Validation must add the count columns back,
        ' or the SELECT below fails; "0" shows they exist and hold no values.
        Exec(sDB, "DROP TABLE tblJobs; CREATE TABLE tblJobs (JobName varchar(255));")
        Assert.True(New pelritoDBaccess("").ValidateSystemTables())
        Assert.Equal("0", Exec(sDB, "SELECT Count(AssignedCount)+Count(RecievedCount) FROM tblJobs", True))
        Assert.Equal("0", Exec(sDB, "SELECT Count(RetryCount) FROM tblSSFsessions", True))
        ' With tblUsers gone, validation reports False.
        Exec(sDB, "DROP TABLE tblUsers")
        Assert.False(New pelritoDBaccess("").ValidateSystemTables())
    End Sub
End Class
