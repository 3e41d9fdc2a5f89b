Namespace Global.pelrito
    ''' <summary>
    ''' POSTGIS data sources. The source file is a .postgisconnection file: one line
    ''' host;port;database;user;password (port blank for 5432, password may be blank).
    ''' The source's geometry is given as ST_AsText(column), so queries read it as WKT.
    ''' </summary>
    Public Class clsJFLtoPostGIS

        Private Function Connect(ByVal sConnectionFile As String) As Npgsql.NpgsqlConnection
            ' The whole trimmed file is read as one line and split on ";": host, port, database,
            ' user, password.
            Dim sSrc As String = ReadCompleteFile(sConnectionFile).Trim
            Dim csb As New Npgsql.NpgsqlConnectionStringBuilder
            Dim cn As Npgsql.NpgsqlConnection
            csb.Host = getCSVField(0, sSrc, ";").Trim
            ' A blank, zero or non-numeric port field falls back to 5432.
            csb.Port = IIf(getCSVFieldI(1, sSrc, ";") > 0, getCSVFieldI(1, sSrc, ";"), 5432)
            csb.Database = getCSVField(2, sSrc, ";").Trim
            csb.Username = getCSVField(3, sSrc, ";").Trim
            csb.Password = getCSVField(4, sSrc, ";").Trim
            cn = New Npgsql.NpgsqlConnection(csb.ConnectionString)
            ' Returned open; each caller closes it on its own success and failure paths.
            cn.Open()
            Return cn
        End Function

        Friend Shared Sub AddLogEntry(ByVal sMsg As String)
            ' One log file a day in the temp folder, named by day, month abbreviation and
            ' two-digit year; each line starts with the time.
            AppendToFile(GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log", DateTime.Now.ToString("HH:mm:ss") & " " & sMsg)
        End Sub

        ''' <summary>A record of the class, and edited unless COMMITONLYEDITS=0 (as the OLE DB commit).</summary>
        Friend Shared Function isRecordToCommit(ByVal sLine As String, ByVal sClass As String) As Boolean
            ' Class names match case-insensitively, and an empty class never matches.
            If ExtractJSONfield("_CLASS", sLine).ToUpper <> sClass.ToUpper Or sClass = "" Then Return False
            If GetConfigSetting("COMMITONLYEDITS") = "0" Then Return True
            ' Unless COMMITONLYEDITS is "0", a record counts as edited only when it has a
            ' non-empty _EDITTED or CaptureDate field.
            Return ExtractJSONfield("_EDITTED", sLine) <> "" Or ExtractJSONfield("CaptureDate", sLine) <> ""
        End Function

        ' the value as a parameter PostgreSQL types from where it goes; "" is null
        Private Sub AddParam(ByVal cmd As Npgsql.NpgsqlCommand, ByVal sName As String, ByVal sValue As String)
            Dim p As New Npgsql.NpgsqlParameter(sName, NpgsqlTypes.NpgsqlDbType.Unknown)
            ' An empty string goes in as NULL, so a blank value clears the column rather than
            ' storing "".
            If sValue = "" Then p.Value = DBNull.Value Else p.Value = sValue
            cmd.Parameters.Add(p)
        End Sub

        ' the column of a geometry expression: ST_AsText(geom) gives geom
        Private Function GeometryColumn(ByVal sGeometryField As String) As String
            Dim sCol As String = sGeometryField
            ' "ST_AsText(geom)" becomes "geom)" after the last "(", and taking field 0 on ")"
            ' gives "geom". A plain "geom" passes through, and "" stays "", which callers treat as
            ' no geometry.
            If sCol.Contains("(") Then sCol = sCol.Substring(sCol.LastIndexOf("(") + 1)
            Return getCSVField(0, sCol, ")").Trim
        End Function

        Private Function ValueText(ByVal rdr As Npgsql.NpgsqlDataReader, ByVal i As Integer) As String
            Try
                ' NULLs and values that cannot be read both come back as "".
                If rdr.IsDBNull(i) Then Return ""
                Return rdr.GetValue(i).ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>The single integer answer of the SQL (0 when it gives none), -1 on failure.</summary>
        Public Function SimpleQuery(ByVal sConnectionFile As String, ByVal sTable As String, ByVal sSQL As String) As Integer
            Dim cn As Npgsql.NpgsqlConnection = Nothing
            Dim cmd As Npgsql.NpgsqlCommand
            Dim oResult As Object
            Try
                cn = Connect(sConnectionFile)
                cmd = New Npgsql.NpgsqlCommand(sSQL, cn)
                ' ExecuteScalar yields the first column of the first row, so no rows or NULL gives
                ' 0. A value CInt cannot convert throws and is logged as -1.
                oResult = cmd.ExecuteScalar
                cn.Close()
                If oResult Is Nothing Then Return 0
                If IsDBNull(oResult) Then Return 0
                Return CInt(oResult)
            Catch ex As Exception
                If Not cn Is Nothing Then cn.Close()
                AddLogEntry("PostGIS SimpleQuery Err:" & sSQL & " (" & ex.Message & ")")
                Return -1
            End Try
        End Function

        ''' <summary>The rows as name:value(TAB)... lines.</summary>
        Public Function Query(ByVal sConnectionFile As String, ByVal sTable As String, ByVal sSQL As String) As String
            Dim sSrc As New System.Text.StringBuilder
            Dim cn As Npgsql.NpgsqlConnection = Nothing
            Dim cmd As Npgsql.NpgsqlCommand
            Dim rdr As Npgsql.NpgsqlDataReader
            Try
                cn = Connect(sConnectionFile)
                cmd = New Npgsql.NpgsqlCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    For i As Integer = 0 To rdr.FieldCount - 1
                        ' A row of id = 7, name = A comes out as "id:7", TAB, "name:A", TAB, then
                        ' CRLF.
                        sSrc.Append(rdr.GetName(i) & ":" & ValueText(rdr, i) & vbTab)
                    Next
                    sSrc.Append(vbCrLf)
                End While
                rdr.Close()
            Catch ex As Exception
                ' On error the rows already read are still returned, so a partial result is not
                ' marked as failed.
                AddLogEntry("PostGIS Query Err:" & sSQL & " (" & ex.Message & ")")
            End Try
            If Not cn Is Nothing Then cn.Close()
            Return sSrc.ToString
        End Function

        ''' <summary>
        ''' Writes the rows of the query (FOID, WKT geometry, then the attributes) as JFL records of
        ''' the class; returns the number of rows, -1 when there is no connection.
        ''' </summary>
        Public Function RebuildJFLfromPostGISDBquery(ByVal sConnectionFile As String, ByVal sTable As String, ByVal sClass As String, ByVal sSQL As String, ByVal sJFL As String) As Integer
            Dim iLineCount As Integer = 0
            Dim cn As Npgsql.NpgsqlConnection
            Dim sStyle As String
            Dim sGeom As String
            Dim sValue As String
            Dim sSB As System.Text.StringBuilder
            Dim oWriter As IO.StreamWriter = Nothing
            Dim cmd As Npgsql.NpgsqlCommand
            Dim rdr As Npgsql.NpgsqlDataReader
            Try
                ' Without a connection nothing is written and the JFL file is left untouched.
                cn = Connect(sConnectionFile)
            Catch ex As Exception
                AddLogEntry("PostGIS Connect Err:" & sConnectionFile & " (" & ex.Message & ")")
                Return -1
            End Try
            ' the class's style from its form, as ExportHelper.FindAppropiateStyle gives it
            sValue = ReadCompleteFile(GetFormFilePath(sClass))
            sStyle = ExtractJSONfield("FeatureStyling", sValue)
            ' Classes without FeatureStyling get "Yellow,1". A MapAnno above 0 is appended as a
            ' further style field.
            If sStyle = "" Then sStyle = "Yellow,1"
            If ToInt(ExtractJSONfield("MapAnno", sValue)) > 0 Then sStyle = sStyle & "," & ExtractJSONfield("MapAnno", sValue)
            Try
                oWriter = New IO.StreamWriter(sJFL)
                cmd = New Npgsql.NpgsqlCommand(sSQL, cn)
                rdr = cmd.ExecuteReader
                While rdr.Read
                    sSB = New System.Text.StringBuilder
                    ' Turns the server's WKT into the JFL form with single brackets and no spaces
                    ' after commas. "POLYGON ((1 2, 3 4))" becomes "POLYGON((1 2,3 4))" and then
                    ' "POLYGON(1 2,3 4)".
                    sGeom = ValueText(rdr, 1).Replace(" (", "(").Replace("((", "(").Replace("))", ")").Replace(", ", ",")
                    ' Column 0 is taken as the FOID and column 1 as the WKT geometry, so the query
                    ' must list them first.
                    For i As Integer = 2 To rdr.FieldCount - 1
                        ' geometry columns are given as WKT in _GEOM
                        If rdr.GetDataTypeName(i).EndsWith("geometry") Then Continue For
                        sValue = ValueText(rdr, i)
                        ' Picture paths are cut to the file name, so "C:\pics\a.JPG" becomes
                        ' "a.JPG".
                        If sValue.ToUpper.Contains(".JPG") And sValue.Contains("\") Then sValue = sValue.Substring(sValue.LastIndexOf("\") + 1)
                        sSB.Append(rdr.GetName(i) & ":""" & sValue & """,")
                    Next
                    ' Each record is one line ending in "},", with the fixed _CLASS, _FOID, _GEOM
                    ' and _STYLE pairs first.
                    oWriter.WriteLine("{" & mkJSONpair("_CLASS", sClass) & "," & mkJSONpair("_FOID", ValueText(rdr, 0)) & "," & _
                                      mkJSONpair("_GEOM", sGeom) & "," & mkJSONpair("_STYLE", sStyle) & "," & sSB.ToString & "},")
                    iLineCount += 1
                End While
                rdr.Close()
            Catch ex As Exception
                ' A failed query is shown to the user; the rows written so far stay in the file
                ' and their count is returned.
                ShowError("Invalid Query:" & Environment.NewLine & sSQL & Environment.NewLine & ex.Message)
            End Try
            If Not oWriter Is Nothing Then oWriter.Close()
            cn.Close()
            Return iLineCount
        End Function

        ''' <summary>
        ''' Commits the JFL's records of the class into the table: each record's row (found by FOID,
        ''' added when missing) gets the attributes the table has and the geometry (2D unless
        ''' is3d); sLatestInspection "table,field,foidfield" sets foidfield to the FOID in the rows of
        ''' table whose field holds the record's value of field. Returns the rows committed, or -1 when
        ''' the table can't be read or any record fails.
        ''' </summary>
        Public Function clsJFLtoPOSTGIS(ByVal sJFL As String, ByVal sConnectionFile As String, ByVal sClass As String, ByVal sTable As String, _
                                        ByVal sFoidField As String, ByVal sGeometryField As String, ByVal bIs3d As Boolean, ByVal sLatestInspection As String) As Integer
            Dim iCommits As Integer = 0
            Dim bFailed As Boolean = False
            Dim sColumns As New List(Of String)
            ' An empty result means no geometry is written and the SRID stays "0".
            Dim sGeomColumn As String = GeometryColumn(sGeometryField)
            Dim sSRID As String = "0"
            Dim sFOID As String
            Dim sGeom As String
            Dim sSet As String
            Dim sColumn As String
            Dim sValue As String
            Dim cn As Npgsql.NpgsqlConnection = Nothing
            Dim cmd As Npgsql.NpgsqlCommand
            Dim rdr As Npgsql.NpgsqlDataReader
            Try
                cn = Connect(sConnectionFile)
                ' LIMIT 0 returns no rows, only the column names used to match JFL fields.
                cmd = New Npgsql.NpgsqlCommand("SELECT * FROM " & sTable & " LIMIT 0", cn)
                rdr = cmd.ExecuteReader
                For i As Integer = 0 To rdr.FieldCount - 1
                    sColumns.Add(rdr.GetName(i))
                Next
                rdr.Close()
                If sGeomColumn <> "" Then
                    cmd = New Npgsql.NpgsqlCommand("SELECT Find_SRID(@schema, @table, @column)", cn)
                    ' "gis.roads" splits into schema "gis" and table "roads", and a name without a
                    ' dot uses schema "public". Names are lower-cased so they match unquoted names
                    ' as PostgreSQL stores them.
                    AddParam(cmd, "schema", IIf(sTable.Contains("."), getCSVField(0, sTable.ToLower, "."), "public"))
                    AddParam(cmd, "table", IIf(sTable.Contains("."), getCSVField(1, sTable.ToLower, "."), sTable.ToLower))
                    AddParam(cmd, "column", sGeomColumn.ToLower)
                    sSRID = CInt(cmd.ExecuteScalar).ToString
                End If
            Catch ex As Exception
                If Not cn Is Nothing Then cn.Close()
                AddLogEntry("Errors Committing " & sClass & " to PostGIS:" & ex.Message)
                ' When the columns or SRID can't be read, no record is touched.
                Return -1
            End Try
            For Each sLine As String In ReadAllLines(sJFL)
                If Not isRecordToCommit(sLine, sClass) Then Continue For
                sFOID = ExtractJSONfield("_FOID", sLine)
                ' Each record has its own Try, so one failing record is logged and the rest are
                ' still committed. Rows already written are not undone.
                Try
                    cmd = New Npgsql.NpgsqlCommand("SELECT count(*) FROM " & sTable & " WHERE " & sFoidField & "=@foid", cn)
                    AddParam(cmd, "foid", sFOID)
                    ' Ensures a row with this FOID exists, so the UPDATE below always has a
                    ' target.
                    If CInt(cmd.ExecuteScalar) = 0 Then
                        cmd.CommandText = "INSERT INTO " & sTable & " (" & sFoidField & ") VALUES (@foid)"
                        cmd.ExecuteNonQuery()
                    End If
                    ' A fresh command, so parameter numbering restarts for this record.
                    cmd = New Npgsql.NpgsqlCommand("", cn)
                    sSet = ""
                    sGeom = ExtractJSONfield("_GEOM", sLine)
                    If sGeomColumn <> "" And sGeom <> "" Then
                        If Not bIs3d Then sGeom = To2D(sGeom)
                        ' JFL polygons carry one pair of brackets; "POLYGON(1 2,3 4,1 2)" becomes
                        ' "POLYGON((1 2,3 4,1 2))" for ST_GeomFromText.
                        If sGeom.StartsWith("POLYGON") And Not sGeom.Contains("((") Then sGeom = sGeom.Replace("(", "((").Replace(")", "))")
                        ' The SRID is put into the SQL as text; it came from CInt, so it is always
                        ' an integer.
                        sSet = sGeomColumn & "=ST_GeomFromText(@geom," & sSRID & "),"
                        AddParam(cmd, "geom", sGeom)
                    End If
                    For Each fld As String In ExtractJSONFieldNames(sLine)
                        ' the table's own name of the column
                        sColumn = ""
                        For Each sCol As String In sColumns
                            ' Matches case-insensitively but keeps the table's own spelling,
                            ' because the column is quoted in the SET list.
                            If sColumn = "" And sCol.ToUpper = fld.ToUpper Then sColumn = sCol
                        Next
                        If fld.StartsWith("_") Or sColumn = "" Then Continue For
                        If sColumn.ToUpper = sGeomColumn.ToUpper Or sColumn.ToUpper = sFoidField.ToUpper Then Continue For
                        ' Lookups are held as value|description, and only the value is committed.
                        sValue = getCSVField(0, ExtractJSONfield(fld, sLine), "|")
                        ' dd/mm/yyyy dates go in as yyyy-mm-dd
                        If sValue Like "##/##/####*" Then sValue = sValue.Substring(6, 4) & "-" & sValue.Substring(3, 2) & "-" & sValue.Substring(0, 2) & sValue.Substring(10)
                        ' Parameters are named by the current count. With a geometry @geom is
                        ' first, so attributes start at @p1; without one they start at @p0.
                        sSet = sSet & """" & sColumn & """=@p" & cmd.Parameters.Count & ","
                        AddParam(cmd, "p" & cmd.Parameters.Count, sValue)
                    Next
                    ' With nothing to set, no UPDATE runs, and a newly inserted row keeps only its
                    ' FOID.
                    If sSet <> "" Then
                        cmd.CommandText = "UPDATE " & sTable & " SET " & sSet.TrimEnd(","c) & " WHERE " & sFoidField & "=@foid"
                        AddParam(cmd, "foid", sFOID)
                        cmd.ExecuteNonQuery()
                    End If
                    If sLatestInspection <> "" Then
                        ' "inspections,assetid,lastfoid" runs UPDATE inspections SET
                        ' lastfoid=@foid WHERE assetid=@value, with @value taken from this
                        ' record's assetid field.
                        cmd = New Npgsql.NpgsqlCommand("UPDATE " & getCSVField(0, sLatestInspection, ",") & " SET " & getCSVField(2, sLatestInspection, ",") & "=@foid WHERE " & getCSVField(1, sLatestInspection, ",") & "=@value", cn)
                        AddParam(cmd, "foid", sFOID)
                        AddParam(cmd, "value", ExtractJSONfield(getCSVField(1, sLatestInspection, ","), sLine))
                        cmd.ExecuteNonQuery()
                    End If
                    ' Counted only when every statement for the record succeeded.
                    iCommits = iCommits + 1
                Catch ex As Exception
                    AddLogEntry("Errors Proceesing FOID:" & sFOID & ":" & ex.Message)
                    bFailed = True
                End Try
            Next
            cn.Close()
            ' A single failed record makes the whole call return -1, even though the other records
            ' were committed.
            If bFailed Then Return -1
            Return iCommits
        End Function
    End Class
End Namespace
