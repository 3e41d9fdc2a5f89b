Imports System.Data.SQLite

Imports pelrito.MXD


''' <summary>
''' Wraps one data source named by _sDB. Connect picks an OLE DB or SQLite connection from the text
''' of that name. Most public methods follow the same pattern: connect, run SQL against tblFeatures,
''' tblJobs or tblUsers, then close. CreateNewRow, UpdateSingleField, Query and SimpleQuery can
''' instead reuse a connection opened by KeepConnect.
''' </summary>
Public Class pelritoDBaccess

    ''' <summary>
    ''' Holds a single open connection to either SQLite or an OLE DB provider, plus at most one
    ''' command/reader pair at a time. Every accessor branches on _bLITE. HasRows, Read and the Get
    ''' methods need a successful initReader first. A new initReader overwrites the reader fields,
    ''' so callers end each result set with closeReader or Close before starting another.
    ''' </summary>
    Public Class pelritoConnection
        ''' <summary>
        ''' Fixed once in the constructor; decides which of each paired field below is used for the
        ''' life of the object.
        ''' </summary>
        Private _bLITE As Boolean

        Private _cn As OleDb.OleDbConnection = Nothing
        Private _cnLITE As SQLite.SQLiteConnection = Nothing

        ''' <summary>
        ''' Only one command and one reader of each kind are held, so reads from two queries cannot
        ''' be interleaved on one instance.
        ''' </summary>
        Private _cmd As OleDb.OleDbCommand
        Private _reader As OleDb.OleDbDataReader
        Private _cmdLITE As SQLite.SQLiteCommand
        Private _readerLITE As SQLite.SQLiteDataReader

        ''' <summary>
        ''' Written by initReader, closeReader and ExecuteScalar when they swallow an exception, and
        ''' never cleared, so it holds the most recent failure message. CreateNewRow and Query log
        ''' it after a failed call.
        ''' </summary>
        Public sLastErr As String = ""

        Public Sub New(sConnect As String)
            ' A case-insensitive test on the whole connection string. Connect builds "Data
            ' Source=<path>" for .sqlite files, so a path ending in "K-DB.SQLITE" selects SQLite.
            ' Every other string goes to OLE DB.
            If sConnect.ToLower.Contains(".sqlite") Then
                _bLITE = True
            Else
                _bLITE = False
            End If

            If _bLITE Then
                ' The field is always Nothing in a fresh object, so this always creates the
                ' connection. Open throws on failure, and the exception leaves New for Connect to
                ' catch and report.
                If _cnLITE Is Nothing Then
                    _cnLITE = New SQLite.SQLiteConnection(sConnect)
                End If
                _cnLITE.Open()

                ' A case-sensitive test. Connection strings containing "K-DB", such as the default
                ' database path, skip the spatial extension entirely.
                If sConnect.Contains("K-DB") = False Then
                    'HACK FOR Graphite basemaps - should be moved into a SQLite layer for a SQLiteDB class
                    Dim cmd As New SQLite.SQLiteCommand(_cnLITE)
                    'extension loading is off until enabled; load_extension() then loads through the connection
                    _cnLITE.EnableExtensions(True)
                    ' Registers a one-argument scalar SQL function named load_extension that calls
                    ' this instance's LoadExtension. The SELECT below then runs the connection's
                    ' own LoadExtension with the DLL name as oArgs(0).
                    _cnLITE.BindFunction(New SQLite.SQLiteFunctionAttribute("load_extension", 1, SQLite.FunctionType.Scalar), New SQLite.SQLiteInvokeDelegate(AddressOf LoadExtension), Nothing)
                    cmd.CommandText = "SELECT load_extension('libspatialite-1.dll');"
                    cmd.ExecuteScalar()
                End If
            Else
                If _cn Is Nothing Then
                    _cn = New OleDb.OleDbConnection(sConnect)
                End If
                _cn.Open()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing on success. If loading fails, the exception is caught and returned as
        ''' the function's value instead of being thrown. sFn is not read.
        ''' </summary>
        Private Function LoadExtension(sFn As String, oArgs As Object()) As Object
            Try
                _cnLITE.LoadExtension(oArgs(0))
            Catch ex As Exception
                Return ex
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Opens a reader for sSQL with at most one positional string parameter. It returns False
        ''' and sets sLastErr instead of throwing, so callers must check the result before touching
        ''' the reader.
        ''' </summary>
        Public Function initReader(sSQL As String, Optional sParam As String = "") As Boolean
            Try
                If _bLITE Then
                    ' SQLite has no TOP, so the literal "TOP 1" is removed and LIMIT 1 appended.
                    ' For example, "SELECT TOP 1 foid FROM tblFeatures" becomes "SELECT  foid FROM
                    ' tblFeatures LIMIT 1". This only works when LIMIT can legally go at the very
                    ' end of the statement.
                    If sSQL.Contains("TOP 1") Then
                        sSQL = sSQL.Replace("TOP 1", "") & " LIMIT 1"
                    End If

                    _cmdLITE = New SQLite.SQLiteCommand(sSQL, _cnLITE)
                    ' An empty sParam means no parameter is bound. RebuildJFLfromDB only writes
                    ' "job=?" when its job string is non-empty, which keeps the placeholder count
                    ' and the parameter count in step.
                    If sParam <> "" Then _cmdLITE.Parameters.AddWithValue(Nothing, sParam)
                    _readerLITE = _cmdLITE.ExecuteReader
                Else
                    _cmd = New OleDb.OleDbCommand(sSQL, _cn)
                    ' OLE DB parameters bind by position to "?" markers, so the name given here is
                    ' not used for matching.
                    If sParam <> "" Then _cmd.Parameters.AddWithValue("?", sParam)
                    _reader = _cmd.ExecuteReader
                End If
            Catch ex As Exception
                sLastErr = ex.Message
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Unlike Close, this leaves the connection open. EnsureColumnInPlace, GetColCount,
        ''' GetEarlistLastestTime and getPatrollerSummary use it so further SQL can run on the same
        ''' connection. With no reader open, the null reference is caught and False is returned.
        ''' </summary>
        Public Function closeReader() As Boolean
            Try
                If _bLITE Then
                    _cmdLITE.Dispose()

                    _readerLITE.Close()
                    _readerLITE = Nothing
                    _cmdLITE = Nothing
                Else

                    _cmd.Dispose()

                    _reader.Close()
                    _reader = Nothing
                    _cmd = Nothing
                End If
            Catch ex As Exception
                sLastErr = ex.Message
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' HasRows, Read and the Get methods below rely on a reader from the last successful
        ''' initReader. If no reader is open, the call throws.
        ''' </summary>
        Public Function HasRows() As Boolean
            If _bLITE Then
                Return _readerLITE.HasRows

            End If

            Return _reader.HasRows
        End Function


        Public Function Read() As Boolean
            If _bLITE Then
                Return _readerLITE.Read
            End If

            Return _reader.Read
        End Function

        ''' <summary>
        ''' A value that cannot be read as a date (for example NULL) yields Nothing, which is
        ''' Date.MinValue with year 1. getLatestRecordedDate relies on that year to reject the
        ''' result.
        ''' </summary>
        Public Function GetDate(iInx As Int32) As Date
            Dim dt As Date = Nothing

            If _bLITE Then
                Try
                    dt = _readerLITE.GetDateTime(iInx)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Try
                    dt = _reader.GetDateTime(iInx)
                Catch ex As Exception
                    Return Nothing
                End Try
            End If

            Return dt
        End Function

        ''' <summary>
        ''' Turns any column into text without throwing. The SQLite path checks in order: a Byte[]
        ''' column gives "", a declared type of exactly "Double" or "INTEGER" uses the typed getter,
        ''' and anything else tries GetString. If any of these throws, it falls back to
        ''' GetValue.ToString and finally to "".
        ''' </summary>
        Public Function GetString(iInx As Int32) As String

            If _bLITE Then
                Try
                    If _readerLITE.GetFieldType(iInx).Name = "Byte[]" Then
                        Return ""
                    End If

                    ' GetDataTypeName is compared case-sensitively. Columns declared as REAL or
                    ' double fall through to GetString, and if that throws, the GetValue fallback
                    ' handles them.
                    If _readerLITE.GetDataTypeName(iInx) = "Double" Then
                        Return _readerLITE.GetDouble(iInx).ToString
                    End If

                    If _readerLITE.GetDataTypeName(iInx) = "INTEGER" Then
                        Return _readerLITE.GetInt32(iInx).ToString
                    End If

                    Return _readerLITE.GetString(iInx)
                Catch ex As Exception
                    Try
                        Return _readerLITE.GetValue(iInx).ToString
                    Catch ex1 As Exception
                        Return ""
                    End Try
                End Try

            Else

                Try
                    ' On the OLE DB side, every type goes through GetValue.ToString. A NULL comes
                    ' back as DBNull, whose ToString is "".
                    Return _reader.GetValue(iInx).ToString
                Catch ex As Exception
                    Return ""
                End Try
            End If
        End Function

        ''' <summary>
        ''' The Object index is converted implicitly to the reader's Integer index. There is no
        ''' catch, so a NULL or non-integer value throws to the caller.
        ''' </summary>
        Public Function GetInt32(iInx As Object) As Int32
            If _bLITE Then
                Return _readerLITE.GetInt32(iInx)
            End If

            Return _reader.GetInt32(iInx)
        End Function

        Public Function GetByte(iInx As Int32) As Byte
            If _bLITE Then
                Return _readerLITE.GetByte(iInx)
            End If

            Return _reader.GetByte(iInx)
        End Function

        ''' <summary>
        ''' Always reads column 1, which is the attribs column in RebuildJFLfromDB's SELECT. Passing
        ''' Nothing as the buffer makes GetBytes return the field's total length without copying.
        ''' That method calls this once to size the array and once to fill it.
        ''' </summary>
        Public Function GetAllBytes(bArray As Byte()) As Int64
            If _bLITE Then
                Return _readerLITE.GetBytes(1, 0, bArray, 0, Int32.MaxValue)
            End If
            Return _reader.GetBytes(1, 0, bArray, 0, Int32.MaxValue)
        End Function

        Public Function FieldCount() As Integer
            If _bLITE Then
                Return _readerLITE.FieldCount
            End If

            Return _reader.FieldCount
        End Function

        Public Function GetName(iInx As Integer) As String
            If _bLITE Then
                Return _readerLITE.GetName(iInx)
            End If

            Return _reader.GetName(iInx)
        End Function

        ''' <summary>
        ''' Has no declared return type, so the reader's Boolean is returned as Object.
        ''' </summary>
        Public Function IsDBNull(iInx As Integer)
            If _bLITE Then
                Return _readerLITE.IsDBNull(iInx)
            End If

            Return _reader.IsDBNull(iInx)
        End Function

        ''' <summary>
        ''' Closes the reader and then the connection, and sets both to Nothing. Repeated calls do
        ''' nothing more. After Close, this instance cannot run SQL again, so Connect always builds
        ''' a new pelritoConnection.
        ''' </summary>
        Public Sub Close()
            If _bLITE Then
                If _readerLITE IsNot Nothing Then
                    _readerLITE.Close()
                    _readerLITE = Nothing
                End If
                If _cnLITE IsNot Nothing Then
                    _cnLITE.Close()
                    _cnLITE = Nothing
                End If
            Else
                If _reader IsNot Nothing Then
                    _reader.Close()
                    _reader = Nothing
                End If

                If _cn IsNot Nothing Then
                    _cn.Close()
                    _cn = Nothing
                End If
            End If

        End Sub

        ''' <summary>
        ''' Despite its name, this runs an UPDATE, so the tblFeatures row for sFOID must already
        ''' exist; InsertJFLintoDB creates it first through InsertOrUpdateHeader. The JSON is stored
        ''' as UTF-8 bytes in attribs. If no row matches, the update silently changes nothing.
        ''' Exceptions are not caught here; InsertJSONasBLOB catches them.
        ''' </summary>
        Public Sub InsertBlob(sFOID As String, sJSON As String)
            If _bLITE Then
                ' The foid is inlined with single quotes doubled, so "A'1" becomes WHERE
                ' foid='A''1'. Only the blob goes through a parameter.
                Dim cmdInsert As New SQLite.SQLiteCommand("UPDATE tblFeatures SET attribs=? WHERE foid='" & Replace(sFOID, "'", "''") & "'", _cnLITE)

                Dim bytAllAttribs() As Byte = System.Text.Encoding.UTF8.GetBytes(sJSON)


                ' The binary parameter is sized to the byte count and is the only parameter,
                ' matching the single "?" in the statement.
                Dim p0 As New SQLite.SQLiteParameter("@attribs", DbType.Binary, bytAllAttribs.Length, ParameterDirection.Input, False, 0, 0, Nothing, System.Data.DataRowVersion.Current, bytAllAttribs)
                cmdInsert.Parameters.Add(p0)

                cmdInsert.ExecuteNonQuery()
                Return
            End If

            Dim cmdInsert1 As New OleDb.OleDbCommand("UPDATE tblFeatures SET attribs=? WHERE foid='" & Replace(sFOID, "'", "''") & "'", _cn)

            Dim bytAllAttribs1() As Byte = System.Text.Encoding.UTF8.GetBytes(sJSON)


            Dim p As New OleDb.OleDbParameter("@attribs", OleDb.OleDbType.LongVarBinary, bytAllAttribs1.Length, ParameterDirection.Input, False, 0, 0, Nothing, System.Data.DataRowVersion.Current, bytAllAttribs1)
            cmdInsert1.Parameters.Add(p)

            cmdInsert1.ExecuteNonQuery()
        End Sub

        ''' <summary>
        ''' Not wrapped in Try. Failures reach the caller, which decides what they mean;
        ''' InsertOrUpdateHeader, for example, inspects the message text. Returns the number of rows
        ''' affected.
        ''' </summary>
        Public Function ExecuteNonQuery(sSQL As String) As Integer
            If _bLITE Then
                Dim cmd As New SQLite.SQLiteCommand(sSQL, _cnLITE)
                Return cmd.ExecuteNonQuery
            End If

            Dim cmd1 As New OleDb.OleDbCommand(sSQL, _cn)
            Return cmd1.ExecuteNonQuery
        End Function

        ''' <summary>
        ''' The first column of the first row is converted implicitly to Int32. Any failure returns
        ''' -1 and sets sLastErr, including a NULL result such as Max over an empty table, because
        ''' converting DBNull to Int32 throws. So -1 doubles as the error value for every caller.
        ''' </summary>
        Public Function ExecuteScalar(sSQL As String) As Int32
            Try
                If _bLITE Then
                    Dim cmd As New SQLite.SQLiteCommand(sSQL, _cnLITE)
                    Return cmd.ExecuteScalar
                End If

                Dim cmd1 As New OleDb.OleDbCommand(sSQL, _cn)
                Return cmd1.ExecuteScalar
            Catch ex As Exception
                sLastErr = ex.Message
                Return -1
            End Try

        End Function

    End Class

    ''' <summary>
    ''' One tblUsers row. Both constructors start bActive as True, and GetUserList and
    ''' GetUserDetails set it to False only when the UserActive byte is 0.
    ''' </summary>
    Public Class clsUser
        Public sName As String
        Public sEmail As String
        Public sUserFolder As String
        Public bActive As Boolean

        Public Sub New(sName As String, sEmail As String, sUserFolder As String)
            Me.sName = sName
            Me.sEmail = sEmail
            Me.sUserFolder = sUserFolder
            bActive = True
        End Sub

        Public Sub New()
            sName = ""
            sEmail = ""
            sUserFolder = ""
            bActive = True
        End Sub
    End Class

    ''' <summary>
    ''' Either a database file path or a descriptor file path. Connect chooses the provider from
    ''' substrings of this text, not by inspecting the file.
    ''' </summary>
    Private _sDB As String
    ''' <summary>
    ''' Replaced on every Connect. Most public methods close it before returning; the exception is a
    ''' session opened by KeepConnect.
    ''' </summary>
    Private _pelritoCN As pelritoConnection = Nothing
    ''' <summary>
    ''' When True, CreateNewRow, UpdateSingleField, Query and SimpleQuery skip their own Connect and
    ''' Close. Every other public method still calls Connect, which closes the kept connection, and
    ''' then closes its own. Those methods must therefore not be called in the middle of a kept-open
    ''' batch.
    ''' </summary>
    Private _bConnectionKeptOpen As Boolean = False
    ''' <summary>
    ''' Reset at the start of each Connect and set again per source type. mkSQLSafe reads it to
    ''' decide whether to bracket every field name.
    ''' </summary>
    Private _bForceSQLSafeNames As Boolean = False '.MDB stuff is case sensitive - .ACCDB isnt

    'Defines whether SQL value are formated for access,postgres or ora
    'ACCDB=1,POSTGIS=3,ORACLE=7 etc
    Private _iDBSourceType As Int32 = 0


    ''' <summary>
    ''' Toggled by SetFullLogging. When True, UpdateSingleField logs each statement before it runs.
    ''' </summary>
    Private _bFullLogging As Boolean = False

    ''' <summary>
    ''' Only stores the path; no connection is opened until a method calls Connect. An empty path
    ''' falls back to K-DB.accdb in the desktop data folder if that file exists, and otherwise to
    ''' K-DB.sqlite in the same folder without checking that it exists.
    ''' </summary>
    Public Sub New(sDB As String)
        _sDB = sDB
        If _sDB = "" Then
            _sDB = GetMyDaldarixDesktopDataFolder() & "\K-DB.accdb"
            If Not IO.File.Exists(_sDB) Then
                _sDB = GetMyDaldarixDesktopDataFolder() & "\K-DB.sqlite"
            End If
        End If
    End Sub

    ''' <summary>
    ''' The tests run in order and the first match wins, so the order matters. "C:\Data\K-DB.accdb"
    ''' matches ACCDB and gets type 1. "C:\Data\K-DB.sqlite" matches none of the earlier tests and
    ''' reaches the last branch, type 8. A path that matches no test leaves sConnect empty, so
    ''' opening the connection fails and is reported below.
    ''' </summary>
    Private Function Connect() As Boolean
        Dim sConnect = ""

        _bForceSQLSafeNames = False
        ' This test has no dot, so "ACCDB" anywhere in the path, including folder names, selects
        ' ACE.
        If _sDB.ToUpper.Contains("ACCDB") Then
            '2007 (or-newer) mdb files
            _bForceSQLSafeNames = True
            sConnect = "Provider = Microsoft.ACE.OLEDB.12.0;Data Source=" & _sDB & ";Persist Security Info=False;"
            _iDBSourceType = 1
        ElseIf _sDB.ToUpper.Contains(".DB") Then
            '2007 (or-newer) mdb files
            _bForceSQLSafeNames = True
            sConnect = "Provider = Microsoft.ACE.OLEDB.12.0;Data Source=" & _sDB & ";Persist Security Info=False;"
            _iDBSourceType = 2
        ElseIf _sDB.ToUpper.StartsWith("POSTGRES") Then
            ' The POSTGRES branch reuses the ACE provider string with _sDB as the data source. Its
            ' type 3 is what makes UpdateSingleField reformat dates.
            sConnect = "Provider = Microsoft.ACE.OLEDB.12.0;Data Source=" & _sDB & ";Persist Security Info=False;"
            _iDBSourceType = 3
        ElseIf _sDB.ToUpper.Contains("MDB") Then
            '95-2003 mdb files
            _bForceSQLSafeNames = True
            ' Jet 4.0 with engine type 5. Mode=Share Deny None lets other processes open the same
            ' file while it is connected.
            sConnect = "Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;" &
                      "Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Database Password=;" &
                      "Data Source='" & _sDB & "';Password=;" & _
                      "Jet OLEDB:Engine Type=5;Jet OLEDB:Global Bulk Transactions=1;" &
                      "Provider='Microsoft.Jet.OLEDB.4.0';Jet OLEDB:System database=;" &
                      "Jet OLEDB:SFP=False;Extended Properties=;Mode=Share Deny None;" &
                      "Jet OLEDB:New Database Password=;Jet OLEDB:Create System Database=False;" &
                      "Jet OLEDB:Don't Copy Locale on Compact=False;" &
                      "Jet OLEDB:Compact Without Replica Repair=False;" &
                      "User ID=Admin;Jet OLEDB:Encrypt Database=False"
            _iDBSourceType = 4
        ElseIf _sDB.ToUpper.Contains("CSV") Then
            ' The Jet text driver is pointed at the CSV file's folder rather than the file. SQL
            ' then names the file as its table, and HDR=Yes takes the first row as column names.
            sConnect = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                "Data Source=" & IO.Path.GetDirectoryName(_sDB) & "\;" & _
                "Extended Properties=""text;HDR=Yes;FMT=Delimited"""
            _iDBSourceType = 5
        ElseIf _sDB.ToUpper.Contains(".SQLCONNECTION") Then
            '.. grab the information from that file 
            _bForceSQLSafeNames = True
            ' The descriptor holds a single semicolon-separated line:
            ' server;database;user;password. An empty user field, as in "SRV;Db;;", switches to
            ' Windows integrated authentication.
            Dim sSrc As String = ReadCompleteFile(_sDB)
            Dim sDBname As String = getCSVField(1, sSrc, ";")
            Dim sUser As String = getCSVField(2, sSrc, ";")
            Dim sServer As String = getCSVField(0, sSrc, ";")
            Dim sPass As String = getCSVField(3, sSrc, ";")

            If sUser <> "" Then
                sConnect = "Provider=sqloledb;" & _
                           "Data Source=" & sServer & ";" & _
                           "Initial Catalog=" & sDBname & ";" & _
                           "User Id=" & sUser & ";Password=" & sPass & ";"
            Else
                'windows authentication attempted
                sConnect = "Provider=sqloledb;" & _
                          "Data Source=" & sServer & ";" & _
                          "Initial Catalog=" & sDBname & ";" & _
                          "Integrated Security=SSPI;"
            End If
            _iDBSourceType = 6

        ElseIf _sDB.ToUpper.Contains(".ORACLECONNECTION") Then
            '.. grab the information from that file 
            Dim sSrc As String = ReadCompleteFile(_sDB)
            ' The Oracle descriptor uses a different order: server;user;password, with no database
            ' field.
            Dim sServer As String = getCSVField(0, sSrc, ";")
            Dim sUser As String = getCSVField(1, sSrc, ";")
            Dim sPass As String = getCSVField(2, sSrc, ";")

            sConnect = "Provider=OraOLEDB.Oracle;" & _
                   "Data Source=" & sServer & ";" & _
                   "User Id=" & sUser & ";Password=" & sPass & ";"
            _iDBSourceType = 7

        ElseIf _sDB.ToLower.Contains(".sqlite") Then
            ' Plain "Data Source=<path>". pelritoConnection recognises it as SQLite by the
            ' ".sqlite" it contains.
            sConnect = "Data Source=" & _sDB
            _iDBSourceType = 8
        End If

        ' Any previous connection is closed first, including one kept open by KeepConnect, so each
        ' Connect starts a fresh pelritoConnection.
        If _pelritoCN IsNot Nothing Then _pelritoCN.Close()
        Try
            ' The constructor opens immediately. Any failure, including the spatial extension
            ' load, is shown through ShowError and returns False, leaving _pelritoCN as the failed
            ' object or the earlier closed one.
            _pelritoCN = New pelritoConnection(sConnect)
        Catch ex As Exception
            ShowError("CONNECT FAIL:" & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds an Access-style #yyyy-MM-dd HH:mm:ss# literal. For .sqlite paths the # marks become
    ''' single quotes, giving a fixed-width text value that compares in date order. Only the path is
    ''' checked, so every non-SQLite source gets the # form.
    ''' </summary>
    Public Function SQLAccessDate(dt As Date) As String
        Dim sVal As String = "#" & dt.ToString("yyyy-MM-dd HH:mm:ss") & "#"
        If _sDB.ToLower.Contains(".sqlite") Then
            sVal = sVal.Replace("#", "'")
        End If

        Return sVal
    End Function


    'Rebuild JFL from the data held in the DB
    Public Function RebuildJFLfromDB(sFile As String, sClass As String, _
                                     dtLower As Date, dtUpper As Date, _
                                     sUser As String, sJOB As String, _
                                     bOnlyNotExported As Boolean) As Integer
        Dim sSQL As String = ""
        ' The column order is fixed: foid is 0, attribs is 1 (the column GetAllBytes reads) and
        ' job is 2.
        Dim sQ As String = "SELECT foid,attribs,job FROM tblFeatures"

        Dim bCTXKeepJobNames As Boolean = False
        ' With COMMITJOBNAMES set to "1", each JSON line's jfl_name field is overwritten with the
        ' row's job column.
        If GetConfigSetting("COMMITJOBNAMES") = "1" Then
            bCTXKeepJobNames = True
        End If

        ' Each condition is appended with a trailing " AND " (five characters), which is trimmed
        ' once at the end. A class of "Pole" and a user of "u1" give "class='Pole' AND
        ' username='u1' AND ", which ends as "... WHERE class='Pole' AND username='u1'".
        If sClass <> "" Then sSQL &= "class='" & Replace(sClass, "'", "''") & "' AND "

        ' A bound only applies when its year is after 1970, so passing a default Date (year 1), or
        ' any date in 1970 or earlier, means no bound on that side.
        Dim dt As New Date(1970, 1, 1)
        If dtLower.Year > dt.Year Then sSQL &= "editted>" & SQLAccessDate(dtLower) & " AND "
        If dtUpper.Year > dt.Year Then sSQL &= "editted<" & SQLAccessDate(dtUpper) & " AND "

        If sUser <> "" Then sSQL &= "username='" & Replace(sUser, "'", "''") & "' AND "
        ' The only placeholder. sJOB is passed as initReader's single parameter below; when sJOB
        ' is empty, neither the placeholder nor the parameter appears.
        If sJOB <> "" Then sSQL &= "job=? AND "
        If bOnlyNotExported Then sSQL &= "exported<>1 AND "

        If sSQL <> "" Then
            '.. trim the last AND 
            sQ &= " WHERE " & sSQL.Substring(0, sSQL.Length - 5)
        End If

        If Connect() = False Then
            Return -1
        End If

        ' On failure no output file is created and -1 is returned.
        If _pelritoCN.initReader(sQ, sJOB) = False Then
            _pelritoCN.Close()
            Return -1
        End If

        Dim iLineCount As Int32 = 0
        ' The file is created or overwritten before any row is read, so a query with no rows
        ' leaves an empty file and returns 0.
        Dim sw As New IO.StreamWriter(sFile)
        If _pelritoCN.HasRows Then
            While _pelritoCN.Read
                ' Each row is guarded on its own. Any failure on a row skips it without logging,
                ' and iLineCount counts only the lines actually written.
                Try
                    Dim sFOID As String = _pelritoCN.GetString(0)

                    Dim iLen As Int32
                    iLen = _pelritoCN.GetAllBytes(Nothing)

                    ' Dim with upper bound iLen-1 gives exactly iLen bytes; an empty blob (iLen 0)
                    ' gives an empty array.
                    Dim bValue(iLen - 1) As Byte
                    _pelritoCN.GetAllBytes(bValue)

                    'got the json blob, add it to the jfl file. 
                    Dim sJSON As String = System.Text.Encoding.UTF8.GetString(bValue)

                    If bCTXKeepJobNames Then
                        Dim sJOBNAME As String = _pelritoCN.GetString(2)
                        sJSON = ReplaceJSONfield("jfl_name", sJOBNAME, sJSON)
                    End If

                    sw.WriteLine(sJSON)
                    iLineCount += 1
                Catch ex As Exception

                End Try

            End While
        End If

        sw.Close()
        _pelritoCN.Close()

        Return iLineCount

    End Function

    ''' <summary>
    ''' Reduces InsertBlob's exception to False and drops the message. InsertJFLintoDB logs the
    ''' whole JSON line instead.
    ''' </summary>
    Private Function InsertJSONasBLOB(sFOID As String, sJSON As String) As Boolean

        Try
            _pelritoCN.InsertBlob(sFOID, sJSON)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Tries the INSERT first and falls back to an UPDATE only when the failure message looks like
    ''' a unique-key clash. The UPDATE leaves editted untouched. Both paths set exported to 0, so a
    ''' resent feature is exported again.
    ''' </summary>
    Private Function InsertOrUpdateHeader(sFOID As String, sClass As String, sUser As String, sJobname As String, _
                                          sEditted As String) As Boolean
        Dim bExists As Boolean = False

        Dim sSQL As String = ""


        Dim sStamp As String = "NULL"
        Dim sPath As String = ""

        Dim dt As Date
        ' CDate parses with the current culture. A string it cannot parse throws inside the Try
        ' before sSQL is built, so that case is logged with an empty statement and returns False.
        If sEditted = "" Then sEditted = "1/1/1900"

        Try
            dt = CDate(sEditted)
            sSQL = "INSERT into tblFeatures (foid,class,username,job,editted,exported) values (" &
                    sqlTextDelim(sFOID) & "," &
                    sqlTextDelim(sClass) & "," &
                    sqlTextDelim(sUser) & "," &
                    sqlTextDelim(sJobname) & "," &
                    SQLAccessDate(dt) & "," &
                    "0)"
            _pelritoCN.ExecuteNonQuery(sSQL)
        Catch ex As Exception
            ' The three message fragments are the only texts treated as "row already exists". Any
            ' other insert failure is logged and stops the header write.
            If (ex.Message.Contains("duplicate") Or ex.Message.Contains("not unique") Or ex.Message.Contains("UNIQUE constraint")) Then
                bExists = True
            Else
                AddLogEntry("Error Creating Header:" & sSQL & " - " & ex.Message)
                Return False
            End If
        End Try

        If bExists Then
            'update the record
            sSQL = "UPDATE tblFeatures set class=" & sqlTextDelim(sClass) & _
                    ",username=" & sqlTextDelim(sUser) & _
                    ",job=" & sqlTextDelim(sJobname) & _
                    ",exported=0" & _
                    " WHERE foid=" & sqlTextDelim(sFOID)
            Try
                _pelritoCN.ExecuteNonQuery(sSQL)
            Catch ex As Exception
                AddLogEntry("Error Updating Header:" & sSQL & " - " & ex.Message)
                Return False
            End Try


        End If

        Return True
    End Function

    ''' <summary>
    ''' Scans lines until the first one with a non-empty "User" field. Returns "" when the file is
    ''' missing or no line has that field. With no declared return type, the result is returned as
    ''' Object.
    ''' </summary>
    Private Function FindUserFromJFL(sJFL As String)
        Dim sUser As String = ""
        If IO.File.Exists(sJFL) = False Then Return ""
        Dim sr As New IO.StreamReader(sJFL)
        Dim sLine As String = ""
        Do
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            sUser = ExtractJSONfield("User", sLine)

        Loop Until sUser <> ""
        sr.Close()
        Return sUser
    End Function

    ''' <summary>
    ''' Cuts at the first "-" unless it is the first character. "GDB7-3" becomes "GDB7", while "-3"
    ''' and "GDB7" are returned unchanged.
    ''' </summary>
    Private Function GuessOriginalWebTaskName(sJobName As String) As String
        'so far for 2013, webtasks were naemd .GDBNAME-3 in the format gdbname-iteration
        Dim iPost = sJobName.IndexOf("-")
        If iPost > 0 Then sJobName = sJobName.Substring(0, iPost)
        Return sJobName

    End Function

    ''' <summary>
    ''' Appends one line per call to &lt;WEBMETRICS&gt;\&lt;base job&gt;.TXT, so partial uploads of
    ''' the same base job share a file. It does nothing when the setting is empty or the folder does
    ''' not exist.
    ''' </summary>
    Private Sub AddWebMaticsSentComment(sJobName As String, sUser As String, iSentCount As Integer)
        Dim sLogTo As String = GetConfigSetting("WEBMETRICS") 'eg "c:\temp\logs"
        If sLogTo = "" Then Exit Sub
        If IO.Directory.Exists(sLogTo) = False Then Exit Sub

        sJobName = GuessOriginalWebTaskName(sJobName)
        Dim sLogFile As String = sLogTo & "\" & sJobName & ".TXT"  'there may be multiple (partials) for each webtask

        Dim sLine As String = "Sent:" & sJobName & ", FieldUser:" & sUser & ", At:" & StandardDate(Date.Now, True) & _
            ", Records:" & iSentCount.ToString

        AppendToFile(sLogFile, sLine)

    End Sub


    ''' <summary>
    ''' The job name is the file name without its extension, so "C:\out\GDB7-3.JFL" gives "GDB7-3".
    ''' sCountField and iNewCount are inserted into the SQL as written, so they must be a column
    ''' name and numeric text. Returns True only if a tblJobs row was changed; no row is inserted,
    ''' and a failing UPDATE propagates to the caller.
    ''' </summary>
    Public Function UpdateJobCount(sFile As String, sCountField As String, iNewCount As String, sUser As String) As Boolean
        Dim sJOB As String = IO.Path.GetFileNameWithoutExtension(sFile)
        Dim iAffected As Int32

        Dim sSQL As String = "UPDATE tblJobs set " & _
                sCountField & "=" & iNewCount.ToString & _
                " WHERE jobname=" & sqlTextDelim(sJOB)


        If Connect() = False Then Return False

        iAffected = _pelritoCN.ExecuteNonQuery(sSQL)
        _pelritoCN.Close()

        AddWebMaticsSentComment(sJOB, sUser, iNewCount)
        Return iAffected > 0

    End Function

    ''' <summary>
    ''' Cuts at the first "~", so "dWebTask_E1~1816" becomes "dWebTask_E1". If the result has at
    ''' least seven characters and ends in "HC" plus four characters that ToInt turns into a
    ''' positive value, those six characters are dropped. "ZoneAHC0012" therefore becomes "ZoneA"
    ''' when ToInt("0012") is positive.
    ''' </summary>
    Private Function RemoveDeviceIDSuffix(sJobName As String) As String
        'Clicktivity appends the deviceID to both the KMS and JFL
        ' eg dWebTask_E1~1816

        Dim iPost = sJobName.IndexOf("~")
        If iPost > 0 Then sJobName = sJobName.Substring(0, iPost)
        If sJobName.Length < 7 Then Return sJobName

        Dim sSuffix As String = sJobName.Substring(sJobName.Length - 6)
        If sSuffix.StartsWith("HC") = False Then Return sJobName

        If ToInt(sSuffix.Substring(2)) <= 0 Then Return sJobName

        Return sJobName.Substring(0, sJobName.Length - 6)
    End Function

    ''' <summary>
    ''' Cuts at the first "(" unless it is the first character, so "Job5(2)" becomes "Job5". Spaces
    ''' are not trimmed, so "Job5 (2)" becomes "Job5 ".
    ''' </summary>
    Private Function RemovePartialSuffix(sJobName As String) As String
        Dim iPost = sJobName.IndexOf("(")
        If iPost <= 0 Then Return sJobName

        sJobName = sJobName.Substring(0, iPost)
        Return sJobName

    End Function

    ''' <summary>
    ''' Uses the connection that is already open, so it must run before the caller's Close;
    ''' UpdateJobStatus calls it in that order. A failed count is logged as -1.
    ''' </summary>
    Private Sub AddWebMaticsRecievedComment(sJobName As String, sUser As String)
        Dim sLogTo As String = GetConfigSetting("WEBMETRICS") 'eg "c:\temp\logs"
        If sLogTo = "" Then Exit Sub
        If IO.Directory.Exists(sLogTo) = False Then Exit Sub

        sJobName = GuessOriginalWebTaskName(sJobName)

        ' LIKE 'base%' matches every job that starts with the base name, so partials such as
        ' "GDB7-2" are counted together with "GDB7".
        Dim iCount = _pelritoCN.ExecuteScalar("SELECT Count(*) FROM tblFeatures WHERE job LIKE " & sqlTextDelim(sJobName & "%"))

        sJobName = GuessOriginalWebTaskName(sJobName)

        Dim sLogFile As String = sLogTo & "\" & sJobName & ".TXT"  'there may be multiple (partials) for each webtask

        Dim sLine As String = "Received:" & sJobName & ", FieldUser:" & sUser & ", At:" & StandardDate(Date.Now, True) & _
        ", Records:" & iCount.ToString

        AppendToFile(sLogFile, sLine)

    End Sub


    ''' <summary>
    ''' Updates by job name first and inserts a new tblJobs row if the update throws or matches
    ''' nothing. Returns False only when that insert fails. LastUpdated is stamped on every
    ''' successful path, and GetJobList and getJobProgressSummary sort and filter on it.
    ''' </summary>
    Public Function UpdateJobStatus(sFile As String, sUser As String, sStatus As String) As Boolean
        If Connect() = False Then Return False

        Dim bErr As Boolean = False
        Dim iAffected As Int32 = 0
        ' FindUserFromJFL reads sFile, so a user can only be recovered when sFile is a JFL path.
        If sUser = "" Then
            sUser = FindUserFromJFL(sFile)
        End If

        Dim sJOB As String = IO.Path.GetFileNameWithoutExtension(sFile)
        ' "GDB7-3(2).JFL" gives "GDB7-3(2)" and then "GDB7-3", so partial files update the same
        ' job row.
        sJOB = RemovePartialSuffix(sJOB)

        Try
            iAffected = _pelritoCN.ExecuteNonQuery("UPDATE tblJobs set jobstatus=" & sqlTextDelim(sStatus) & " WHERE jobname=" & sqlTextDelim(sJOB))
        Catch ex As Exception
            bErr = True
        End Try

        If bErr Or iAffected = 0 Then
            Try
                _pelritoCN.ExecuteNonQuery("INSERT into tblJobs (jobname,username,jobstatus) values (" & sqlTextDelim(sJOB) & "," & _
                                       sqlTextDelim(sUser) & "," & sqlTextDelim(sStatus) & ")")
            Catch ex As Exception
                _pelritoCN.Close()
                Return False
            End Try
        End If

        ' The comparison is case-sensitive: only "Received" and "Finished" trigger the recount.
        If sStatus = "Received" Or sStatus = "Finished" Then
            '...count the number of features for this job 
            Dim iRcnt As Int32 = _pelritoCN.ExecuteScalar("SELECT Count(*) FROM tblFeatures WHERE job LIKE " & sqlTextDelim(sJOB & "%"))
            _pelritoCN.ExecuteNonQuery("UPDATE tblJobs set recievedCount=" & iRcnt.ToString & " WHERE jobname=" & sqlTextDelim(sJOB))

            AddWebMaticsRecievedComment(sJOB, sUser)

        End If

        Try
            _pelritoCN.ExecuteNonQuery("UPDATE tblJobs set LastUpdated=" & SQLAccessDate(Date.Now) & _
                                   " WHERE jobname=" & sqlTextDelim(sJOB))

        Catch ex As Exception
        End Try

        _pelritoCN.Close()

        Return True

    End Function


    ''' <summary>
    ''' Reads one JSON object per line. Lines without both _CLASS and _FOID are skipped and not
    ''' counted. The job is the raw file name, with any partial suffix kept, which is why job counts
    ''' elsewhere use LIKE. The first failure stops the loop and returns -1, but rows written before
    ''' it stay in the table.
    ''' </summary>
    Public Function InsertJFLintoDB(sFile As String, sUser As String) As Int32
        Dim bSAVE As Boolean = False
        Dim iCount As Int32 = 0
        If Connect() = False Then Return -1
        Dim sr As New IO.StreamReader(sFile)
        Dim bErr As Boolean = False
        Dim sJOB As String = IO.Path.GetFileNameWithoutExtension(sFile)

        Dim sLine As String
        While True
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sCLASS As String = ExtractJSONfield("_CLASS", sLine)
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            Dim sEDITTED As String = ExtractJSONfield("_EDITTED", sLine)

            If sCLASS <> "" And sFOID <> "" Then
                ' The header must come first because InsertBlob only updates an existing row.
                If InsertOrUpdateHeader(sFOID, sCLASS, sUser, sJOB, sEDITTED) = False Then
                    'flag error 
                    AddLogEntry("Insert Header Err:" & sLine)
                    bErr = True
                    Exit While
                Else
                    'header updated - insert the JSON version
                    If InsertJSONasBLOB(sFOID, sLine) = False Then
                        AddLogEntry("Insert JSON err:" & sLine)
                        bErr = True
                        Exit While
                    Else
                        iCount += 1
                    End If
                End If
            End If

        End While
        sr.Close()
        _pelritoCN.Close()

        If bErr Then Return -1
        Return iCount

    End Function

    ''' <summary>
    ''' Each distinct class becomes one string; rows that fail to read are skipped.
    ''' </summary>
    Public Function GetClassList() As List(Of String)
        Dim lst As New List(Of String)

        If Connect() = False Then Return lst

        _pelritoCN.initReader("SELECT DISTINCT class FROM tblFeatures")

        Dim iCnt As Int32 = 0
        If _pelritoCN.HasRows Then
            While _pelritoCN.Read
                Try
                    Dim s As String = _pelritoCN.GetString(0)
                    lst.Add(s)
                Catch ex As Exception

                End Try
            End While
        End If
        _pelritoCN.Close()

        Return lst
    End Function

    ''' <summary>
    ''' Counts every line with a _FOID whose UPDATE did not throw, whether or not a row actually
    ''' matched, since the affected count is ignored. Returns -1 only when Connect fails.
    ''' </summary>
    Public Function MarkAllExportedFeaturesAsExported(sJFL As String) As Int32
        'on error return -1
        'otherwise return count marked as exported
        Dim iLineCount As Int32 = 0

        If Connect() = False Then Return -1

        Dim sr As New IO.StreamReader(sJFL)
        Dim sLine As String
        While True
            sLine = sr.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sFOID As String = ExtractJSONfield("_FOID", sLine)
            If sFOID <> "" Then
                'update the feature
                Try
                    _pelritoCN.ExecuteNonQuery("UPDATE tblFeatures SET exported=1 WHERE foid='" & Replace(sFOID, "'", "''") & "'")
                    iLineCount += 1
                Catch ex As Exception
                End Try
            End If
        End While
        sr.Close()
        _pelritoCN.Close()

        Return iLineCount
    End Function

    ''' <summary>
    ''' bAll False restricts the list to UserActive=1. The flag is read as a byte from column 3,
    ''' following the SELECT's column order.
    ''' </summary>
    Public Function GetUserList(bAll As Boolean) As List(Of clsUser)
        Dim lst As New List(Of clsUser)

        If Connect() = False Then Return lst

        Dim sSQL As String = "SELECT UserName,UserEmail,UserFolder,UserActive FROM tblUsers"
        If bAll = False Then
            sSQL = sSQL & " WHERE UserActive=1"
        End If
        _pelritoCN.initReader(sSQL)

        Dim iCnt As Int32 = 0
        If _pelritoCN.HasRows Then
            While _pelritoCN.Read
                Dim u As New clsUser
                u.sName = _pelritoCN.GetString(0)
                u.sEmail = _pelritoCN.GetString(1)
                u.sUserFolder = _pelritoCN.GetString(2)
                If _pelritoCN.GetByte(3) = 0 Then
                    u.bActive = False
                End If
                lst.Add(u)
            End While
        End If
        _pelritoCN.Close()

        Return lst
    End Function

    ''' <summary>
    ''' An unknown user returns a blank clsUser with empty strings and bActive True, so callers must
    ''' test sName. Only the first matching row is read.
    ''' </summary>
    Public Function GetUserDetails(sUsername As String) As clsUser
        Dim u As New clsUser

        Dim sSQL As String = "SELECT UserName,UserEmail,UserFolder,UserActive FROM tblUsers WHERE UserName='" & Replace(sUsername, "'", "''") & "'"
        If Connect() = False Then Return u
        _pelritoCN.initReader(sSQL)

        Dim iCnt As Int32 = 0
        If _pelritoCN.HasRows Then
            _pelritoCN.Read()
            u.sName = _pelritoCN.GetString(0)
            u.sEmail = _pelritoCN.GetString(1)
            u.sUserFolder = _pelritoCN.GetString(2)
            If _pelritoCN.GetByte(3) = 0 Then
                u.bActive = False
            Else
                u.bActive = True
            End If
        End If
        _pelritoCN.Close()

        Return u

    End Function

    ''' <summary>
    ''' Updates by the existing name, which also allows renaming. An empty sExistingUser, a failed
    ''' update or an update matching nothing all fall through to inserting sNewUserName as a new
    ''' row. Returns False only when that insert fails.
    ''' </summary>
    Public Function UpdateUserDetails(sExistingUser As String, sNewUserName As String, sEmail As String, sFolder As String, bActive As Boolean) As Boolean
        If Connect() = False Then Return False

        Dim iAffected As Int32 = 0
        Try
            If sExistingUser <> "" Then
                iAffected = _pelritoCN.ExecuteNonQuery("UPDATE tblUsers set UserName='" & Replace(sNewUserName, "'", "''") & "'" & _
                                                   ",UserEmail='" & Replace(sEmail, "'", "''") & "'" & _
                                                   ",UserFolder='" & Replace(sFolder, "'", "''") & "'" & _
                                                   ",UserActive=" & IIf(bActive, "1", "0") & _
                                                   " WHERE UserName='" & Replace(sExistingUser, "'", "''") & "'")
            End If
        Catch ex As Exception
            'keep going 
            iAffected = 0
        End Try

        If iAffected = 0 Then
            Try
                _pelritoCN.ExecuteNonQuery("INSERT into tblUsers (UserName,UserEmail,UserFolder,UserActive) values ('" & Replace(sNewUserName, "'", "''") & _
                                       "','" & Replace(sEmail, "'", "''") & _
                                       "','" & Replace(sFolder, "'", "''") & _
                                       "'," & IIf(bActive, "1", "0") & ")")
            Catch ex As Exception
                _pelritoCN.Close()
                Return False
            End Try
        End If

        _pelritoCN.Close()
        Return True
    End Function

    ''' <summary>
    ''' Each line has the form "user - job (status)", for example "u1 - GDB7 (Received)". Filter
    ''' codes 0 to 5 select statuses; any other value, like 5, applies no filter. Errors are
    ''' swallowed, so a partial or empty list can come back.
    ''' </summary>
    Public Function GetJobList(iFilter As Int32) As List(Of String)
        Dim lst As New List(Of String)
        Dim sSQL As String = "SELECT JobName,UserName,JobStatus FROM tbljobs"

        Dim sFilter As String = ""
        If iFilter = 0 Then
            ' Received jobs whose LastUpdated falls within the 24 hours before now.
            sFilter = "WHERE JobStatus='Received' AND LastUpdated>" & SQLAccessDate(Date.Now.AddDays(-1))
        ElseIf iFilter = 1 Then
            sFilter = "WHERE JobStatus='Received'"
        ElseIf iFilter = 2 Then
            sFilter = "WHERE JobStatus='Finished'"
        ElseIf iFilter = 3 Then
            sFilter = "WHERE JobStatus='Finished' OR JobStatus='Received'"
        ElseIf iFilter = 4 Then
            sFilter = "WHERE JobStatus='Exported'"
        ElseIf iFilter = 5 Then
            sFilter = ""
        End If
        If sFilter <> "" Then sSQL = sSQL & " " & sFilter
        sSQL = sSQL & " ORDER BY LastUpdated desc"


        Try
            If Connect() = False Then Return lst
            _pelritoCN.initReader(sSQL)

            Dim iCnt As Int32 = 0
            If _pelritoCN.HasRows Then
                Dim sJOB As String
                Dim sUser As String
                Dim sStatus As String

                While _pelritoCN.Read
                    Try
                        sJOB = _pelritoCN.GetString(0)
                        sUser = _pelritoCN.GetString(1)
                        sStatus = _pelritoCN.GetString(2)

                        lst.Add(sUser & " - " & sJOB & " (" & sStatus & ")")


                    Catch ex As Exception
                    End Try

                End While

            End If
            _pelritoCN.Close()

        Catch ex As Exception
        End Try

        Return lst
    End Function

    ''' <summary>
    ''' One log file per day in the temp folder, named ddMMMyy.log; the month abbreviation follows
    ''' the current culture.
    ''' </summary>
    Private Sub AddLogEntry(sMsg As String)
        Dim sLogFile As String = GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log"
        Dim sLine As String = Date.Now.ToString("HH:mm:ss") & " " & sMsg
        AppendToFile(sLogFile, sLine)
    End Sub

    ''' <summary>
    ''' Brackets a name that contains a space or starts with "_", or every name when
    ''' _bForceSQLSafeNames is set. "_CLASS" becomes "[_CLASS]" and "Pole Type" becomes "[Pole
    ''' Type]".
    ''' </summary>
    Private Function mkSQLSafe(sFieldName As String) As String
        If sFieldName.Contains(" ") Or sFieldName.StartsWith("_") Or _bForceSQLSafeNames Then
            Return "[" & sFieldName & "]"
        Else
            Return sFieldName
        End If
    End Function

    ''' <summary>
    ''' KeepConnect(True) opens the connection and sets the flag for the four flag-aware methods.
    ''' KeepConnect(False) closes the connection and clears the flag. Returns False only when
    ''' Connect fails.
    ''' </summary>
    Public Function KeepConnect(bOpen As Boolean) As Boolean
        If bOpen Then
            If Connect() = False Then
                Return False
            End If
            _bConnectionKeptOpen = True
        Else
            If _pelritoCN IsNot Nothing Then
                _pelritoCN.Close()
            End If
            _bConnectionKeptOpen = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Fills the &lt;TABLE&gt;, &lt;FOIDFIELD&gt; and &lt;FOID&gt; placeholders of a caller
    ''' template, using a default template when none is given. Table "Poles", field "FOID" and foid
    ''' "A'1", with forced names off, give "INSERT into Poles (FOID) values ('A''1')". The template
    ''' must supply the quotes around &lt;FOID&gt;.
    ''' </summary>
    Private Function CreateInsertSQL(sTable As String, sFoidField As String, sFOID As String, sSourceINSERT As String) As String
        Dim sInsert As String = ""

        sInsert = sSourceINSERT


        If sInsert = "" Then
            sInsert = "INSERT into <TABLE> (<FOIDFIELD>) values ('<FOID>')"
        End If

        sInsert = sInsert.Replace("<TABLE>", sTable)
        sInsert = sInsert.Replace("<FOIDFIELD>", mkSQLSafe(sFoidField))
        sInsert = sInsert.Replace("<FOID>", Replace(sFOID, "'", "''"))
        Return sInsert

    End Function

    ''' <summary>
    ''' Counts rows with the foid and inserts only when the count is 0. A count of -1 means
    ''' ExecuteScalar failed; that is logged with sLastErr and returns False. A count above 0 leaves
    ''' the existing row alone and returns True.
    ''' </summary>
    Public Function CreateNewRow(sTable As String, sFoidField As String, sFOID As String, sSourceINSERT As String) As Boolean
        Dim bOK As Boolean = True
        Dim sSQL As String = ""
        If _bConnectionKeptOpen = False Then
            If Connect() = False Then
                Return False
            End If
        End If

        Try
            sSQL = "SELECT Count(*) FROM " & sTable & " WHERE " & mkSQLSafe(sFoidField) & "='" & Replace(sFOID, "'", "''") & "'"
            Dim iRcnt As Int32 = _pelritoCN.ExecuteScalar(sSQL)

            If iRcnt = 0 Then
                sSQL = CreateInsertSQL(sTable, sFoidField, sFOID, sSourceINSERT)
                _pelritoCN.ExecuteNonQuery(sSQL)
            ElseIf iRcnt < 0 Then
                bOK = False
                AddLogEntry("Error CreatingRow:" & _pelritoCN.sLastErr & "(" & sSQL & ")")
            End If
        Catch ex As Exception
            bOK = False

            AddLogEntry("Error CreatingRow:" & ex.Message & "(" & sSQL & ")")
        End Try
        If _bConnectionKeptOpen = False Then
            _pelritoCN.Close()
        End If
        Return bOK
    End Function

    '.. split a date into dd/mm/yyy hh:nn:ss or dd/mm/yyyy 
    'assuming string is NOT NULL
    Private Function isFormatedDate(sValue As String) As Boolean
        'Assuming string is dd/mm/yyyy hh:mm:ss
        'or                     dd/mm/yyyy 
        'and Mysql wants a value yyyy-MM-dd 
        If sValue.Length = 19 Then
            'check for two ':'
            If getCharCount(sValue, "/") <> 2 Then Return False
            ' Only characters are counted. A 19-character value needs exactly two '/' and two ':';
            ' digits and positions are not checked.
            If getCharCount(sValue, ":") <> 2 Then Return False
        ElseIf sValue.Length = 10 Then
            If getCharCount(sValue, "/") <> 2 Then Return False
        Else
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Reorders dd/mm/yyyy into yyyy-mm-dd and keeps everything from index 10 onward, so
    ''' "dd/mm/yyyy hh:mm:ss" becomes "yyyy-mm-dd hh:mm:ss". "00/00/0000" becomes "0000-00-00",
    ''' which UpdateSingleField turns into &lt;null&gt;. Other lengths return "".
    ''' </summary>
    Private Function FormatAsSQLDate(sValue As String) As String
        Dim sDate As String = ""
        If sValue.Length = 19 Then
            sDate = sValue.Substring(6, 4) & "-" & sValue.Substring(3, 2) & "-" & sValue.Substring(0, 2) & sValue.Substring(10)
        ElseIf sValue.Length = 10 Then
            sDate = sValue.Substring(6, 4) & "-" & sValue.Substring(3, 2) & "-" & sValue.Substring(0, 2)
        End If
        Return sDate
    End Function

    ''' <summary>
    ''' Builds a single-column UPDATE. Returns False only when an exception is thrown; the number of
    ''' affected rows is not checked. bNumericFOID leaves the key unquoted, so the caller must pass
    ''' digits.
    ''' </summary>
    Public Function UpdateSingleField(sTable As String, sFoidField As String, sFOID As String, sFieldName As String, sValue As String, Optional ByVal bNumericFOID As Boolean = False) As Boolean
        Dim bOK As Boolean = True
        Dim iRowsFound As Int32 = 0
        Dim sErr As String = ""
        Dim sSQL As String = ""
        Dim sPH As String = "'"

        ' Only source types 6 (the SQL Server connection file) and 3 (the POSTGRES branch)
        ' reformat dd/mm/yyyy values.
        If _iDBSourceType = 6 Or _iDBSourceType = 3 Then
            If isFormatedDate(sValue) Then
                '.. same on mssql and postgres
                sValue = FormatAsSQLDate(sValue)
                If sValue.StartsWith("0000") Then sValue = "<null>"
            End If
        End If

        If _bConnectionKeptOpen = False Then
            If Connect() = False Then Return False
        End If

        Try
            If bNumericFOID = False Then sFOID = "'" & Replace(sFOID, "'", "''") & "'"
            If sValue.Contains("'") Then
                ' A value containing a quote and "FromText" or "SDO_GEOMETRY" is treated as a
                ' geometry expression and inserted unquoted, so "ST_GeomFromText('POINT(1 2)')"
                ' goes in as written. Other quoted text is escaped, so "it's" becomes 'it''s'.
                If sValue.Contains("FromText") Or sValue.Contains("SDO_GEOMETRY") Then
                    sPH = ""
                Else
                    sValue = Replace(sValue, "'", "''")
                End If

            End If
            ' The literal "<null>", whether passed in or produced by the zero-date rule above, is
            ' written as an unquoted null.
            If sValue = "<null>" Then
                sValue = "null"
                sPH = ""
            End If

            sSQL = "UPDATE " & sTable & " set " & mkSQLSafe(sFieldName) & " =" & sPH & sValue & sPH & _
                        " WHERE " & mkSQLSafe(sFoidField) & "=" & sFOID


            If _bFullLogging Then AddLogEntry("EXECUTING :" & sSQL)

            _pelritoCN.ExecuteNonQuery(sSQL)

        Catch ex As Exception
            AddLogEntry("CATCH :" & ex.Message)

            bOK = False
            iRowsFound = 0
            sErr = ex.Message

        End Try

        ' Only the catch sets sErr, so this extra log line is written exactly when the update
        ' threw.
        If iRowsFound <> 1 And sErr <> "" Then
            AddLogEntry("Error Updating Single Field:" & sErr & "(" & sSQL & ")")
        End If

        If _bConnectionKeptOpen = False Then
            _pelritoCN.Close()
        End If

        Return bOK
    End Function

    ''' <summary>
    ''' Each field becomes "name:value" followed by a tab, and each row ends with CRLF; a row with
    ''' foid A1 and class Pole gives "foid:A1&lt;TAB&gt;class:Pole&lt;TAB&gt;&lt;CRLF&gt;". Returns
    ''' "" when Connect or initReader fails. iPROGRESS records how far it got for the error log.
    ''' </summary>
    Public Function Query(sSQL As String) As String
        '.. intended for generic requests that returns within a couple of values.
        Dim sSrc As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim iFieldCount As Int32 = -1
        Dim iPROGRESS As Int32 = 0

        If _bConnectionKeptOpen = False Then
            If Connect() = False Then
                Return ""
            End If
        End If

        If _pelritoCN.initReader(sSQL) = False Then
            AddLogEntry("Generic Query INIT Err:" & sSQL & " (" & _pelritoCN.sLastErr & ")")
            If _bConnectionKeptOpen = False Then
                _pelritoCN.Close()
            End If
            Return ""
        End If


        Try
            Dim i As Int32 = 0
            iPROGRESS = 1
            If _pelritoCN.HasRows Then
                iPROGRESS = 2
                While _pelritoCN.Read

                    iPROGRESS = 3
                    iFieldCount = _pelritoCN.FieldCount()
                    iPROGRESS = 4
                    For iLoop = 0 To iFieldCount - 1
                        iPROGRESS = 5
                        Try
                            iPROGRESS = 6
                            sSrc.Append(_pelritoCN.GetName(iLoop) & ":")
                            sSrc.Append(_pelritoCN.GetString(iLoop) & vbTab)
                        Catch ex As Exception
                            ' A failing field leaves "err>" in its place, and the rest of the row
                            ' is still read.
                            sSrc.Append("err>")
                            iPROGRESS = 7
                        End Try

                    Next

                    sSrc.Append(vbCrLf)

                    i += 1
                End While
                iPROGRESS = 8
            End If

        Catch ex As Exception
            AddLogEntry("Generic Query Err:" & sSQL & " (" & ex.Message & ") at " & iPROGRESS)
            AddLogEntry(sSrc.ToString)
        End Try

        If _bConnectionKeptOpen = False Then
            _pelritoCN.Close()
        End If

        '.. return the whole result
        Return sSrc.ToString
    End Function

    ''' <summary>
    ''' Created on the first conversion and reused for the life of this object, so GPSCOORDSYS is
    ''' only read once.
    ''' </summary>
    Private _H2E As pelritoDesktopCoordSys.DesktopCoordSysConverter
    ''' <summary>
    ''' Passes a fixed altitude of 100 and discards the converted altitude. Returns True once a
    ''' converter exists.
    ''' </summary>
    Private Function ConvertLatLngtoEN(dLat As Double, dLng As Double, ByRef dE As Double, ByRef dN As Double) As Boolean
        'latitude is northings, longitude is eastings
        Dim dAltOUT As Double = 0

        If _H2E Is Nothing Then
            'Only tested for NZGD2000...
            Dim sCoords As String = GetConfigSetting("GPSCOORDSYS")
            ' The resource path has the form <app folder>\Resources\<GPSCOORDSYS>.DAT.
            sCoords = GetMyDaldarixFolder() & "\Resources\" & sCoords & ".DAT"

            _H2E = New pelritoDesktopCoordSys.DesktopCoordSysConverter(sCoords)
            If _H2E Is Nothing Then
                Return False
            End If
        End If

        _H2E.LatLngAlttoENZ(dLat, dLng, 100, dE, dN, dAltOUT)
        Return True
    End Function

    ''' <summary>
    ''' "E,N" and "LAT,LNG" build a POINT from two columns and set iStartField to 3, so attributes
    ''' start after both coordinate columns. Any other format treats sPart1 as WKT and tightens its
    ''' spacing: "POLYGON ((1 2, 3 4))" becomes "POLYGON(1 2,3 4)". iStartField then stays at the
    ''' caller's value.
    ''' </summary>
    Private Function DBtoWKT(sGeomFormat As String, sPart1 As String, sPart2 As String, ByRef iStartField As String)
        Dim sGeom As String = ""

        If sGeomFormat = "E,N" Then
            'POINT(1851676 5545085)
            sGeom = "POINT(" & sPart1 & " " & sPart2 & ")"
            iStartField = 3
        ElseIf sGeomFormat = "LAT,LNG" Then
            'straight to TEXT in E/N
            Dim dE As Double = 0, dN As Double = 0
            ConvertLatLngtoEN(ToDouble(sPart1), ToDouble(sPart2), dE, dN)

            ' Three decimals, so an easting of 1851676.5 is written as "1851676.500".
            sGeom = "POINT(" & dE.ToString("0.000") & " " & dN.ToString("0.000") & ")"
            iStartField = 3
        Else
            sGeom = sPart1
            sGeom = sGeom.Replace("  ( ", "(")
            sGeom = sGeom.Replace(" (", "(")
            sGeom = sGeom.Replace("((", "(").Replace("))", ")")
            sGeom = sGeom.Replace(", ", ",")
        End If
        Return sGeom
    End Function

    ''' <summary>
    ''' Runs the text before the first "|" and turns column 0 into a quoted, comma-separated list,
    ''' skipping empty values and doubling quotes, so values A and B'C give 'A','B''C'. Both MsgBox
    ''' calls show a modal box and wait for the user.
    ''' </summary>
    Private Function PerformSubQuery(sSQL As String) As String
        Dim sList As String = ""
        sSQL = getCSVField(0, sSQL, "|")

        MsgBox(sSQL)
        Dim sItem As String

        _pelritoCN.initReader(sSQL)
        Try
            Dim i As Int32 = 0
            If _pelritoCN.HasRows Then
                While _pelritoCN.Read
                    sItem = _pelritoCN.GetString(0)
                    If sItem <> "" Then
                        sList &= "'" & Replace(sItem, "'", "''") & "',"
                    End If
                End While
            End If

        Catch ex As Exception
            ShowError("SubQuery:" & sSQL & Environment.NewLine & ex.Message)
        End Try

        MsgBox(sList)
        Return sList.Trim(",")


    End Function

    ''' <summary>
    ''' Only a value containing ".JPG" in any case and a backslash after its first character is cut
    ''' to the file name, so "C:\photos\p1.jpg" becomes "p1.jpg".
    ''' </summary>
    Private Function CleanValue(sValue As String) As String
        If sValue.IndexOf(".JPG", 0, StringComparison.CurrentCultureIgnoreCase) > -1 And sValue.IndexOf("\") > 0 Then
            sValue = IO.Path.GetFileName(sValue)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Writes one line per row of sSQL. Column 0 is the FOID, columns 1 and 2 feed DBtoWKT, and the
    ''' remaining columns become name:"value" attributes. Returns -1 when Connect fails or the
    ''' subquery yields nothing; otherwise it returns the number of lines written before any
    ''' failure.
    ''' </summary>
    Public Function RebuildJFLfromDBquery(sFile As String, sSQL As String, sClass As String, sGeomFormat As String) As Integer
        Dim sFilter As String = ""

        Dim sStyle As String
        Dim sStyleIncExc As String
        Dim sGeom As String
        Dim iLineCount As Int32 = 0
        Dim oWriter As IO.StreamWriter = Nothing

        ' A class given as "code as label" keeps only the part after " as ".
        If sClass.Contains(" as ") Then
            'eg UTIL as "Utilty OH Line"
            sClass = sClass.Replace(" as ", "|")
            sClass = getCSVField(1, sClass, "|")
        End If

        If Connect() = False Then
            Return -1
        End If

        'handle subquery
        If sSQL.Contains("|") Then
            Dim sIN As String = PerformSubQuery(sSQL)
            If sIN = "" Then
                _pelritoCN.Close()
                Return -1
            End If
            sSQL = getCSVField(1, sSQL, "|").Replace("<SubQuery>", sIN)
        End If

        'always apply to the nominate class, not whatever the database field contains
        'this also forces the restyling logif to supress itself.
        sStyleIncExc = ""
        ' One style is computed for the class and applied to every row. Attribute-based restyling
        ' runs only if sStyleIncExc is non-empty after this call.
        sStyle = "_STYLE:""" & ExportHelper.FindAppropiateStyle(sClass, sStyleIncExc) & """"

        _pelritoCN.initReader(sSQL)
        Try
            oWriter = New IO.StreamWriter(sFile)

            If _pelritoCN.HasRows Then
                While _pelritoCN.Read()
                    ' When DBtoWKT keeps 2 (the WKT case), column 2 is read as the first
                    ' attribute; in the coordinate cases DBtoWKT moves the start to 3.
                    Dim iPtr As Int32 = 2 '..where does the first geom field start (without FOID?)

                    Dim sFoid As String = "_FOID:""" & _pelritoCN.GetString(0) & """"

                    sGeom = "_GEOM:""" & DBtoWKT(sGeomFormat, _pelritoCN.GetString(1), _pelritoCN.GetString(2), iPtr) & """"

                    Dim sBuild As String
                    Dim sValue As String
                    Dim sFName As String


                    Dim sAFields As String = ""

                    Dim sSB As New Text.StringBuilder

                    For iLoop = iPtr To _pelritoCN.FieldCount - 1
                        sFName = _pelritoCN.GetName(iLoop)
                        If Not _pelritoCN.IsDBNull(iLoop) Then
                            sValue = _pelritoCN.GetString(iLoop)
                        Else
                            sValue = ""
                        End If
                        sValue = CleanValue(sValue)

                        sSB.Append(sFName & ":""" & sValue & """,")
                    Next

                    ' The line is built as {class pair,_FOID,_GEOM,_STYLE,attributes}, followed by
                    ' a comma. Because every attribute ends with a comma, the line ends in ",},".
                    sBuild = "{" & mkJSONpair("_CLASS", sClass) & "," & sFoid & "," & sGeom & "," & sStyle & "," & sSB.ToString & "},"

                    If sStyleIncExc <> "" Then
                        ExportHelper.RestyleOnAttribute(sBuild, sStyleIncExc, sClass)
                    End If

                    oWriter.WriteLine(sBuild)

                    iLineCount += 1
                End While
            End If
            oWriter.Close()
        Catch ex As Exception
            ShowError("Invalid Query:" & Environment.NewLine & sSQL & Environment.NewLine & ex.Message)
            If oWriter IsNot Nothing Then oWriter.Close()
        End Try

        _pelritoCN.Close()
        Return iLineCount

    End Function

    ''' <summary>
    ''' Returns -1 both when Connect fails and when ExecuteScalar fails, so a genuine result of -1
    ''' cannot be told apart from an error.
    ''' </summary>
    Public Function SimpleQuery(sSQL As String) As Int32
        'gets a simple integer answer from the database.

        If _bConnectionKeptOpen = False Then
            If Connect() = False Then Return -1
        End If
        Dim iRes As Int32 = _pelritoCN.ExecuteScalar(sSQL)
        If _bConnectionKeptOpen = False Then
            _pelritoCN.Close()

        End If
        Return iRes
    End Function

    Private Sub CreateSSFsessionsTable()
        Dim sSQL As String = "CREATE TABLE tblSSFsessions(" & _
            "JFLFile varchar(255)," & _
            "SSFsession varchar(255)," & _
            "SessionStatus varchar(16)," & _
            "InsertedTime DateTime," & _
            "RetryCount int" & _
            ")"
        _pelritoCN.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Opens SELECT * just to read the column names, compared exactly and case-sensitively.
    ''' closeReader keeps the connection open for the ALTER. Only "int" maps to INTEGER; any other
    ''' sColType adds the column with no type. Returns True unless the ALTER throws.
    ''' </summary>
    Private Function EnsureColumnInPlace(sTable As String, sCol As String, sColType As String) As Boolean
        Dim bExists As Boolean = False

        Dim sSQL As String = "SELECT * FROM " & sTable
        _pelritoCN.initReader(sSQL)

        Try
            For i = 0 To _pelritoCN.FieldCount() - 1
                If _pelritoCN.GetName(i) = sCol Then
                    bExists = True
                End If
            Next
        Catch ex As Exception
        End Try
        _pelritoCN.closeReader()

        If bExists Then Return True

        sSQL = "ALTER TABLE " & sTable & " ADD " & sCol & " "
        If sColType = "int" Then
            sSQL &= "INTEGER"
        End If

        Dim i2 = _pelritoCN.ExecuteNonQuery(sSQL)

        Return True

    End Function

    ''' <summary>
    ''' A table that cannot be opened leaves no reader, so FieldCount throws and the count becomes
    ''' 0. That 0 is what ValidateSystemTables treats as "missing". With no declared return type,
    ''' the result is returned as Object.
    ''' </summary>
    Private Function GetColCount(sTable As String)
        Dim iCnt As Int32 = -1

        Dim sSQL As String = "SELECT * FROM " & sTable
        _pelritoCN.initReader(sSQL)
        Try
            iCnt = _pelritoCN.FieldCount()

        Catch ex As Exception
            iCnt = 0
            If ex.Message.Contains("cannot find the input table") Then
                Return 0
            End If
        End Try
        _pelritoCN.closeReader()

        Return iCnt
    End Function

    ''' <summary>
    ''' Runs everything on one connection: tblUsers must be readable, two count columns are added to
    ''' tblJobs if absent, and tblSSFsessions is created when it cannot be read.
    ''' </summary>
    Public Function ValidateSystemTables() As Boolean
        If Connect() = False Then Return False

        '.. make sure the system tables are in place 
        If GetColCount("tblUsers") <= 0 Then
            _pelritoCN.Close()
            Return False
        End If

        If EnsureColumnInPlace("tblJobs", "AssignedCount", "int") > 0 Then
            Return False
        End If

        If EnsureColumnInPlace("tblJobs", "RecievedCount", "int") > 0 Then
            Return False
        End If

        If GetColCount("tblSSFSessions") = 0 Then
            CreateSSFsessionsTable()
        End If

        _pelritoCN.Close()

        Return True
    End Function

    ''' <summary>
    ''' Returns one "class,count" entry per class whose editted falls in the range, for example
    ''' "Tree,12". BETWEEN includes both ends.
    ''' </summary>
    Public Function getFeatureSummary(dtFromDate As Date, dtToDate As Date) As List(Of String)
        'return the number of individual highly similar features
        ' eg Tree,1
        Dim lst As New List(Of String)

        Dim sSQL As String = "SELECT class, Count(class) FROM(tblFeatures)"

        sSQL &= " WHERE editted BETWEEN " & SQLAccessDate(dtFromDate) & " AND " & _
                    SQLAccessDate(dtToDate)


        sSQL &= " GROUP BY class"


        If Connect() = False Then Return lst
        _pelritoCN.initReader(sSQL)

        Dim i As Int32 = 0
        If _pelritoCN.HasRows Then
            Dim sLine As String
            While _pelritoCN.Read()
                sLine = _pelritoCN.GetString(0) & "," & _pelritoCN.GetInt32(1)
                lst.Add(sLine)
            End While

        End If
        _pelritoCN.Close()

        Return lst
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and keeps it open with closeReader. Returns the text after
    ''' the first space of the first editted value, which is the time part of "yyyy-mm-dd hh:mm:ss".
    ''' Returns "" when the user has no edits in the window, which the caller reads as no activity
    ''' that day.
    ''' </summary>
    Private Function GetEarlistLastestTime(sRecentUser As String, dtFromDate As Date, dtToDate As Date, bEarliest As Boolean) As String
        Dim sSQL As String = "SELECT editted FROM(tblFeatures)"

        sSQL &= " WHERE editted BETWEEN " & SQLAccessDate(dtFromDate) & " AND " & _
                    SQLAccessDate(dtToDate)

        sSQL &= " AND username=""" & Replace(sRecentUser, """", """""") & """"

        If bEarliest Then
            sSQL &= " ORDER BY editted asc"
        Else
            sSQL &= " ORDER BY editted desc"

        End If

        _pelritoCN.initReader(sSQL)

        Dim i As Int32 = 0
        Dim sTimeOnly As String = ""
        If _pelritoCN.HasRows Then
            If _pelritoCN.Read() Then
                sTimeOnly = _pelritoCN.GetString(0)
                sTimeOnly = getCSVField(1, sTimeOnly, " ")
            End If
        End If
        _pelritoCN.closeReader()

        Return sTimeOnly
    End Function

    ''' <summary>
    ''' Produces CSV lines: a header listing the classes, then one line per day and user with start
    ''' time, end time and a count per class. Users and classes come from a 3000-day look-back
    ''' ending now. Those two calls connect and close by themselves, so they must finish before this
    ''' method's own Connect.
    ''' </summary>
    Public Function getPatrollerBreakdownSummary(dtFromDate As Date, dtToDate As Date) As List(Of String)
        'gets formated results.
        ' (*) current/active

        Dim lst As New List(Of String)

        Dim i As Date, dt1 As Date

        Dim iDaysToLookBack As Int32 = 3000
        Dim lstUsers As List(Of String) = getPatrollerSummary(dtToDate.AddDays(-1 * iDaysToLookBack), Date.Now)
        Dim lstFeatures As List(Of String) = getFeatureSummary(dtToDate.AddDays(-1 * iDaysToLookBack), Date.Now)



        If Connect() = False Then Return lst

        Dim sResultLine As String

        sResultLine = "Date,Current,User,Start,End,"
        For Each sFeat As String In lstFeatures
            sFeat = getCSVField(0, sFeat, ",")
            sResultLine &= sFeat & ","
        Next
        lst.Add(sResultLine)

        i = dtFromDate.Date
        While i < dtToDate

            Dim sCurrentDate As String = "False"
            ' 23.9 hours after midnight is 23:54, the end of each day's window. sCurrentDate is
            ' "True" only for the day containing the current time.
            dt1 = i.AddHours(23.9)
            If i < Date.Now And dt1 > Date.Now Then
                sCurrentDate = "True"
            End If


            For Each user In lstUsers
                ' The list entries have the form "name,count", so only the name is kept.
                user = getCSVField(0, user, ",")

                Dim sStartTime As String = GetEarlistLastestTime(user, i, dt1, True) 'earliest
                Dim sEndTime As String = GetEarlistLastestTime(user, i, dt1, False) 'lastest

                sResultLine = StandardDate(i, False) & "," & sCurrentDate & "," & user & "," & sStartTime & "," & sEndTime & ","


                For Each sFeature As String In lstFeatures

                    Dim iCnt As Int32 = 0

                    ' Per-class counts are queried only when the user has an edit that day;
                    ' otherwise every class column is 0.
                    If sStartTime <> "" Then
                        'this user DID make some edits
                        sFeature = getCSVField(0, sFeature, ",")

                        Dim sFEATCNT As String

                        sFEATCNT = "SELECT Count(*) FROM(tblFeatures)"
                        sFEATCNT &= " WHERE editted BETWEEN " & SQLAccessDate(i) & " AND " & _
                            SQLAccessDate(dt1)
                        sFEATCNT &= " AND username=""" & Replace(user, """", """""") & """"
                        sFEATCNT &= " AND class=""" & Replace(sFeature, """", """""") & """"

                        iCnt = _pelritoCN.ExecuteScalar(sFEATCNT)

                    End If
                    sResultLine &= iCnt & ","

                Next

                lst.Add(sResultLine)

            Next

            i = i.AddDays(1)
        End While


        _pelritoCN.Close()

        Return lst
    End Function

    ''' <summary>
    ''' Returns one "username,count" entry per user with edits in the range.
    ''' </summary>
    Public Function getPatrollerSummary(dtFromDate As Date, dtToDate As Date) As List(Of String)
        Dim lst As New List(Of String)

        Dim sSQL As String = "SELECT username, Count(username) FROM(tblFeatures)"

        sSQL &= " WHERE editted BETWEEN " & SQLAccessDate(dtFromDate) & " AND " & _
                    SQLAccessDate(dtToDate)


        sSQL &= " GROUP BY username"


        If Connect() = False Then Return lst
        _pelritoCN.initReader(sSQL)

        Dim i As Int32 = 0
        If _pelritoCN.HasRows Then
            Dim sLine As String
            While _pelritoCN.Read()
                sLine = _pelritoCN.GetString(0) & "," & _pelritoCN.GetInt32(1)
                lst.Add(sLine)
            End While

        End If
        _pelritoCN.closeReader()

        _pelritoCN.Close()

        Return lst

    End Function

    ''' <summary>
    ''' dt is set whenever a row is read, even when the result is rejected. True only for a year
    ''' after 2014; an empty table gives NULL, which GetDate turns into year 1.
    ''' </summary>
    Public Function getLatestRecordedDate(ByRef dt As Date) As Boolean
        Dim bOK As Boolean = False
        Dim sSQL As String = "SELECT Max(editted) FROM tblfeatures"

        If Connect() = False Then Return bOK

        _pelritoCN.initReader(sSQL)

        Dim i As Int32 = 0
        If _pelritoCN.HasRows Then
            _pelritoCN.Read()
            dt = _pelritoCN.GetDate(0)
            If dt.Year > 2014 Then
                bOK = True
            End If
        End If
        _pelritoCN.Close()

        Return bOK

    End Function
    ''' <summary>
    ''' Matches on "job," as a prefix, so two partials of the same base job produce only one line.
    ''' </summary>
    Private Function ExistingPartialFile(sJob As String, sSummaries As List(Of String)) As Boolean

        For Each sSum As String In sSummaries
            If sSum.StartsWith(sJob & ",") Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Looks for &lt;data folder&gt;\Sent\&lt;user&gt;\&lt;job&gt;.JFL and returns the first
    ''' non-empty _CLASS found. The Until condition is never true, so the loop only ends through
    ''' Exit Do.
    ''' </summary>
    Private Function GuessFeatureOfInterest(sJob As String, sUser As String) As String
        '.. open the JFL/KMS if it exists
        Dim sJFL As String = GetMyDaldarixDesktopDataFolder & "\Sent\" & sUser & "\" & sJob & ".JFL"
        If IO.File.Exists(sJFL) = False Then Return ""
        Dim sr As New IO.StreamReader(sJFL)
        Dim sFOI As String = ""
        Dim sLine As String

        Do
            sLine = sr.ReadLine()
            If sLine Is Nothing Then Exit Do
            sFOI = ExtractJSONfield("_CLASS", sLine)
            If sFOI <> "" Then Exit Do
        Loop Until 1 = 2

        sr.Close()
        Return sFOI

    End Function

    ''' <summary>
    ''' Lines have the form "job,status,user,assigned". Each job name has its partial suffix
    ''' removed, and only the first row per base job is kept. Each line then gets a feature count
    ''' for jobs equal to or starting with that name, optionally limited to a class, where "*" means
    ''' the class is taken from the job's JFL.
    ''' </summary>
    Public Function getJobProgressSummary(iMode As Int32, sFeatureOfInterest As String) As List(Of String)
        'used to generate reports tracking which patrol task has been recieved - how many features
        'have been recovered etc.
        'Pending ones have been assigned, but not recieved.

        'This differentiates between partial and complete patrol tasks, 
        'and coudl also require the JFL's to be examined for a seed feature 

        Dim lst As New List(Of String)

        If Connect() = False Then Return lst

        Dim sSQL As String = "SELECT JobName,JobStatus,Username,AssignedCount FROM tblJobs WHERE "

        If iMode = 1 Then
            ' Matches any non-null status.
            sSQL &= "JobStatus like  ""%"""
        ElseIf iMode = 2 Then
            sSQL &= "JobStatus != ""Finished"""
        ElseIf iMode = 3 Then
            sSQL &= "Lastupdated >" & SQLAccessDate(Date.Now.AddDays(-7))
        ElseIf iMode = 4 Then
            sSQL &= "Lastupdated >" & SQLAccessDate(Date.Now.AddDays(-30))
        End If


        _pelritoCN.initReader(sSQL)

        Dim sJobName As String, sLine As String, sUser As String

        If _pelritoCN.HasRows() Then
            While _pelritoCN.Read()
                sJobName = _pelritoCN.GetString(0)
                sJobName = RemovePartialSuffix(sJobName)
                If ExistingPartialFile(sJobName, lst) = False Then
                    sLine = sJobName & "," & _pelritoCN.GetString(1) & "," & _pelritoCN.GetString(2) & "," & _pelritoCN.GetString(3)
                    lst.Add(sLine)
                End If
            End While
        End If

        '.. for each row, query the RECIEVED number of rows if the job was marked as Recieved

        Dim sCnt As String, sRcvdCount As String
        Dim iFeatureCount As Int32
        Dim lstCNT As New List(Of String)

        For Each joblet In lst
            sJobName = getCSVField(0, joblet, ",")
            sUser = getCSVField(2, joblet, ",")

            sCnt = "SELECT count(*) FROM tblFeatures WHERE (job=" & sqlTextDelim(sJobName)
            sCnt &= " OR job like " & sqlTextDelim(sJobName & "%") & ")"

            If sFeatureOfInterest <> "" Then
                Dim sFOI As String = sFeatureOfInterest
                If sFOI = "*" Then
                    'work out the feature of interest based of the JFL/KMS
                    sFOI = GuessFeatureOfInterest(sJobName, sUser)
                End If

                If sFOI <> "" Then
                    sCnt &= " AND class=" & sqlTextDelim(sFOI)
                End If
            End If
            ' A failed count is appended as -1.
            iFeatureCount = _pelritoCN.ExecuteScalar(sCnt)

            Console.WriteLine(joblet & "=" & iFeatureCount)
            joblet = joblet & "," & iFeatureCount
            lstCNT.Add(joblet)
        Next

        _pelritoCN.Close()
        Return lstCNT
    End Function

    ''' <summary>
    ''' Enables or disables logging of every UpdateSingleField statement.
    ''' </summary>
    Public Sub SetFullLogging(bON As Boolean)
        _bFullLogging = bON
    End Sub
End Class
