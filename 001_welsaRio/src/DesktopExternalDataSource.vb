Imports pelritoUtils

Public Class DesktopExternalDataSource
    ''' <summary>
    ''' Export helper shared across commits: CommitAll loads JPG options into it for each source
    ''' from that source file's folder, and CommitSingleOLEDBRow then uses it to expand attribute
    ''' values ending in ".JPG".
    ''' </summary>
    Private _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Set to True only inside CommitSingleOLEDBRow when a row collects a failure message, and
    ''' nothing in this class resets it, so AnyErrors reports whether any row failed over the whole
    ''' life of the instance.
    ''' </summary>
    Private _bSomeErrors As Boolean = False
    ''' <summary>
    ''' Off unless config SKIPREADONLYFIELDS is "1"; when on, each attribute is checked against the
    ''' class form file before it is written.
    ''' </summary>
    Private _bSkipReadOnlyFields As Boolean = False
    ''' <summary>
    ''' Turned on by config FULLCOMMITLOGGING "1" and handed to every connection opened for a row
    ''' commit.
    ''' </summary>
    Private _bFullLogging As Boolean = False
    ''' <summary>
    ''' Nothing in this class changes this value, so attribute values holding "|" are always cut
    ''' down to their first part before being written.
    ''' </summary>
    Private _bCommitLookups As Boolean = True
    ''' <summary>
    ''' Zone value embedded as the second argument of every generated geometry constructor; the
    ''' constructor replaces it when the SRID setting has a "-" in it.
    ''' </summary>
    Private _sSRIDZone As String = "27700"
    ''' <summary>
    ''' While True, CommitJFLSingleFeatureType commits only lines carrying an _EDITTED or
    ''' CaptureDate value; config COMMITONLYEDITS "0" switches it off.
    ''' </summary>
    Private _bCommitOnlyEdits As Boolean = True
    ''' <summary>
    ''' Screen extent with both corners at the origin until SetScreenParameters is called;
    ''' ReplaceStandardFields reads it to fill the &lt;lx&gt;, &lt;ly&gt;, &lt;ux&gt; and &lt;uy&gt;
    ''' query placeholders.
    ''' </summary>
    Private _rectScreen As New pelritoMaths.dRECT3d(New pelritoMaths.dPT3d(0, 0, 0), New pelritoMaths.dPT3d(0, 0, 0))
    ''' <summary>
    ''' Raised once per source in CommitAll, only for sources that have pending features, just
    ''' before that source is committed.
    ''' </summary>
    Public Event eProgress(sMsg As String)
    ''' <summary>
    ''' Raised in CommitAll for sources flagged SOURCEAUTOPUBLISH after their commit attempt,
    ''' whether or not the commit succeeded.
    ''' </summary>
    Public Event eAutoPublishMe(sDataSource As String)
    '======================================================================================================
    ' Put all transactions with external databases here...
    ' Always make sure that everyting is in terms of the original source and things that are
    '  overwritten get reset in this cache layer
    ' At this level its everything is in terms of E,N,L when passing around pointlists??
    '=======================================================================================================

    Private Class welsaRioSourceDefinition
        ''' <summary>
        ''' Class name that links the definition to JFL lines through their _CLASS value;
        ''' LoadIndividualDataSource matches it exactly and case-sensitively, while the commit
        ''' filter compares it in upper case.
        ''' </summary>
        Public sClass As String
        ''' <summary>
        ''' Selects the path taken: "internal" writes nothing, "ACCESS", "SQL", "ORACLE" and
        ''' "SQLITE" go through pelritoDBaccess, "POSTGIS" uses clsJFLtoPostGIS, and CommitAll sends
        ''' "ESRI" to clsJFLtoMXD.
        ''' </summary>
        Public sSourceType As String
        ''' <summary>
        ''' Connection target handed to pelritoDBaccess or to the converters; when loaded, a
        ''' &lt;DESKTOPDATA&gt; token in it is replaced with the desktop data folder.
        ''' </summary>
        Public sSourceFile As String
        Public sSourceTable As String
        Public sSourceFOID As String
        ''' <summary>
        ''' Either two column names separated by one comma, such as "Easting,Northing", or a single
        ''' column, which may be wrapped in AsText(...), ...STAsText() or
        ''' SDO_UTIL.TO_WKTGEOMETRY(...); the wrapper decides which constructor syntax is written
        ''' back.
        ''' </summary>
        Public sSourceGeometry As String
        Public sHistoryFields As String
        ''' <summary>
        ''' Comma list of table, lookup field and target field, used after each row commit to store
        ''' the row's FOID into a related record.
        ''' </summary>
        Public sLatestInspectionDetails As String
        Public bSSL As Boolean
        Public bAutoPublish As Boolean
        Public bIsAutoQuery As Boolean
        ''' <summary>
        ''' Insert syntax passed to CreateNewRow so the row for a new FOID can be created in the
        ''' source.
        ''' </summary>
        Public sSourceINSERT As String
        Public bIs3d As Boolean
        ''' <summary>
        ''' Flags start False and the insert syntax starts empty; the remaining strings stay Nothing
        ''' until CompileListofCommitableFeatures or SaveConnectionDetails fills them.
        ''' </summary>
        Public Sub New(ByVal sClass As String)
            Me.sClass = sClass
            bSSL = False
            bAutoPublish = False
            bIsAutoQuery = False
            sSourceINSERT = ""
            bIs3d = False
        End Sub
    End Class
    ''' <summary>
    ''' Settings are read once here, so changes to the config need a new instance before commits see
    ''' them.
    ''' </summary>
    Public Sub New()
        Dim sSRID As String
        sSRID = GetConfigSetting("SRID")
        ' For an SRID setting such as "ABC-1234", the zone becomes "1234" (field 1 after splitting
        ' on "-", trimmed); a setting without "-" keeps the default.
        If sSRID.Contains("-") Then
            _sSRIDZone = getCSVField(1, sSRID, "-").Trim
        End If
        ' Only the exact value "0" disables edits-only committing; an empty or any other value
        ' leaves it on.
        If GetConfigSetting("COMMITONLYEDITS") = "0" Then _bCommitOnlyEdits = False
        If GetConfigSetting("SKIPREADONLYFIELDS") = "1" Then _bSkipReadOnlyFields = True
        If GetConfigSetting("FULLCOMMITLOGGING") = "1" Then _bFullLogging = True
    End Sub
    ''' <summary>
    ''' Appends a time-stamped line to a log file in the temp folder whose name holds the current
    ''' day, so each day gets its own file.
    ''' </summary>
    Private Sub AddLogEntry(sMsg As String, Optional bUnderline As Boolean = False)
        Dim sLogFile As String
        Dim sLogEntry As String
        sLogFile = GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log"
        sLogEntry = DateTime.Now.ToString("HH:mm:ss") & " " & sMsg
        AppendToFile(sLogFile, sLogEntry)
        ' The underline is a run of dashes as long as the whole entry, time included, and marks
        ' the end of a commit summary.
        If bUnderline Then
            AppendToFile(sLogFile, New String("-"c, sLogEntry.Length))
        End If
    End Sub
    ''' <summary>
    ''' Scans the class form file line by line, each line read as a JSON object, and returns True on
    ''' the first line whose FieldName equals the field and whose ReadOnly is exactly "True"; both
    ''' comparisons are case-sensitive.
    ''' </summary>
    Private Function isFieldReadonly(ByVal sCLASS As String, sField As String)
        Dim sFORMfile As String
        Dim sFORMLines As List(Of String)
        sFORMfile = GetFormFilePath(sCLASS)
        ' With no form file, every field counts as writable, so skipping read-only fields silently
        ' does nothing for that class.
        If Not System.IO.File.Exists(sFORMfile) Then
            Return False
        End If
        ' The file is reread on every call, and the call is made once per attribute per row when
        ' skipping is on.
        sFORMLines = ReadAllLines(sFORMfile)

        For Each sLine In sFORMLines
            If ExtractJSONfield("FieldName", sLine) = sField Then
                If ExtractJSONfield("ReadOnly", sLine) = "True" Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Writes one attribute into another table instead of the main one when extended setting
    ''' "&lt;field&gt;-AUXFIELD" holds "table,keyfield". For example, "tblAux,SiteFOID" with
    ''' SiteFOID "S1" in the line updates the row of tblAux whose SiteFOID is "S1". A False result
    ''' tells the caller to write the field into the main table instead.
    ''' </summary>
    Private Function UpdateAuxField(ByVal myDB As pelritoDBaccess, ByVal sClass As String, sField As String, ByVal sValue As String, ByVal sJSONLine As String) As Boolean
        Dim sFieldMaps As String
        Dim sAuxTable As String
        Dim sAuxFoidField As String
        Dim sAuxFoidValue As String

        sFieldMaps = GetDataSourceExtentedSetting(sClass, sField & "-AUXFIELD")
        If sFieldMaps = "" Then Return False

        sAuxTable = getCSVField(0, sFieldMaps, ",")
        sAuxFoidField = getCSVField(1, sFieldMaps, ",")
        sAuxFoidValue = ExtractJSONfield(sAuxFoidField, sJSONLine)
        ' The key value comes from the same JSON line, so a line lacking the key field falls back
        ' to the main table rather than updating an unknown aux row.
        If sAuxFoidValue = "" Then Return False

        If Not myDB.UpdateSingleField(sAuxTable, sAuxFoidField, sAuxFoidValue, sField, sValue) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Commits one JFL line to a database source on a single held connection. The steps run in
    ''' order: ensure a row exists for _FOID, write the geometry, write each plain attribute, then
    ''' update the latest-inspection link. Failures after row creation are collected in sMSG rather
    ''' than stopping, so one bad field does not block the others.
    ''' </summary>
    Private Function CommitSingleOLEDBRow(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJSONLine As String) As Boolean
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sFOID As String
        Dim sFieldsToProcess As List(Of String)
        Dim sGeom As String
        Dim sMSG As String
        sFOID = ExtractJSONfield("_FOID", sJSONLine)
        sGeom = ExtractJSONfield("_GEOM", sJSONLine)
        sMSG = ""
        ' Connect and row-creation failures below are logged and return False without setting
        ' _bSomeErrors; only failures collected in sMSG set it.
        AddLogEntry("Start Proceesing FOID:" & sFOID)
        If _bFullLogging Then
            myDB.SetFullLogging(_bFullLogging)
        End If
        ' Holding the connection open lets the many UpdateSingleField calls for this row share it;
        ' every later exit closes it with KeepConnect(False).
        If Not myDB.KeepConnect(True) Then
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":Unable To Connect")
            Return False
        End If
        ' if we dont have a row up unless insertable source
        If Not myDB.CreateNewRow(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceINSERT) Then
            ' Without a row nothing else can be written, so the connection is released and the row
            ' fails at once.
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":Unable To Create Row")
            myDB.KeepConnect(False)
            Return False
        End If
        ' An empty geometry spec means the source stores attributes only, and _GEOM is ignored.
        If myExternalDB.sSourceGeometry <> "" Then
            ' Point WKT is handled separately because only points can be split into X and Y
            ' columns.
            If sGeom.StartsWith("POINT") Then
                Dim pt As dPT3d
                Dim sSourceExpression As String
                pt = WKTtoPT(sGeom)
                ' Exactly one comma means separate X and Y columns; each receives a value with
                ' three decimals, so an X of 123.4567 is written as "123.457".
                If getCharCount(myExternalDB.sSourceGeometry, ",") = 1 Then
                    ' standard X Y
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, getCSVField(0, myExternalDB.sSourceGeometry, ","), pt.X.ToString("0.000")) Then
                        sMSG = sMSG & "Unable To update X,"
                    End If

                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, getCSVField(1, myExternalDB.sSourceGeometry, ","), pt.Y.ToString("0.000")) Then
                        sMSG = sMSG & "Unable To update Y,"
                    End If
                Else
                    ' is spatialLite
                    If myExternalDB.sSourceGeometry.StartsWith("AsText") Then
                        ' "AsText(geom)" becomes the column "geom"; every ")" is removed, so the
                        ' spec must hold no other parentheses. The value written is a GeomFromText
                        ' call built from the WKT and _sSRIDZone.
                        sSourceExpression = myExternalDB.sSourceGeometry.Replace("AsText(", "").Replace(")", "")
                        sGeom = To2D(sGeom)
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sSourceExpression, "GeomFromText('" & sGeom & "'," & _sSRIDZone & ")") Then
                            sMSG = sMSG & "Unable To SpacialLite geom,"
                        End If

                    ElseIf myExternalDB.sSourceGeometry.Contains(".STAsText()") Then
                        ' "geom.STAsText()" becomes "geom", and the value is a
                        ' geometry::STGeomFromText call carrying the WKT and _sSRIDZone.
                        sSourceExpression = myExternalDB.sSourceGeometry.Replace(".STAsText()", "")
                        sGeom = To2D(sGeom)
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sSourceExpression, "geometry::STGeomFromText('" & sGeom & "'," & _sSRIDZone & ")") Then
                            sMSG = sMSG & "Unable To SQL geom,"
                        End If

                    ElseIf myExternalDB.sSourceGeometry.StartsWith("SDO_UTIL.TO_WKTGEOMETRY") Then
                        ' "SDO_UTIL.TO_WKTGEOMETRY(geom)" becomes "geom", and the value is an
                        ' SDO_GEOMETRY call with the WKT and _sSRIDZone.
                        sSourceExpression = myExternalDB.sSourceGeometry.Replace("SDO_UTIL.TO_WKTGEOMETRY(", "").Replace(")", "")
                        sGeom = To2D(sGeom)
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sSourceExpression, "SDO_GEOMETRY('" & sGeom & "'," & _sSRIDZone & ")") Then
                            sMSG = sMSG & "Unable To update Oracle Geom"
                        End If

                    Else
                        ' Any other spec is taken as a single column, which receives the raw WKT
                        ' text.
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry, sGeom) Then
                            sMSG = sMSG & "Unable To update POINT GEOM,"
                        End If
                    End If
                End If
            Else
                ' Non-point geometry follows the same wrapper checks as points, but there is no
                ' X,Y split.
                If myExternalDB.sSourceGeometry.StartsWith("AsText") Then
                    sGeom = To2D(sGeom)
                    ' Only in this branch, POLYGON text has every parenthesis doubled before
                    ' wrapping, so "POLYGON(1 2,3 4,1 2)" becomes "POLYGON((1 2,3 4,1 2))".
                    If sGeom.StartsWith("POLYGON") Then sGeom = sGeom.Replace("(", "((").Replace(")", "))")
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry.Replace("AsText(", "").Replace(")", ""), "GeomFromText('" & sGeom & "'," & _sSRIDZone & ")") Then
                        sMSG = sMSG & "Unable To update X,"
                    End If

                ElseIf myExternalDB.sSourceGeometry.Contains(".STAsText()") Then
                    Dim sSourceExpression As String
                    sSourceExpression = myExternalDB.sSourceGeometry.Replace(".STAsText()", "")
                    sGeom = To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sSourceExpression, "geometry::STGeomFromText('" & sGeom & "'," & _sSRIDZone & ")") Then
                        sMSG = sMSG & "Unable To SQL geom,"
                    End If

                ElseIf myExternalDB.sSourceGeometry.StartsWith("SDO_UTIL.TO_WKTGEOMETRY") Then
                    Dim sSourceExpression As String
                    sSourceExpression = myExternalDB.sSourceGeometry.Replace("SDO_UTIL.TO_WKTGEOMETRY(", "").Replace(")", "")
                    sGeom = To2D(sGeom)
                    If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, sSourceExpression, "SDO_GEOMETRY('" & sGeom & "'," & _sSRIDZone & ")") Then
                        sMSG = sMSG & "Unable To update Oracle Geom"
                    End If
                Else
                    ' just a normal geom in 1 field
                    If getCharCount(myExternalDB.sSourceGeometry, ",") = 0 Then
                        ' A spec containing a comma falls through here with nothing written and no
                        ' message added, so an X,Y source skips non-point geometry without
                        ' reporting it.
                        If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, myExternalDB.sSourceGeometry, sGeom) Then
                            sMSG = sMSG & "Unable To update POINT GEOM,"
                        End If
                    End If
                End If
            End If
        End If
        ' do we update normal attributes
        Dim bIsAuxFieldsEnabled As Boolean
        ' Every key on the line is visited, including ones the source may not have as a column;
        ' such writes fail and are reported per field.
        sFieldsToProcess = ExtractJSONFieldNames(sJSONLine)
        bIsAuxFieldsEnabled = False
        ' The ANYAUXFIELDS gate keeps classes without aux fields from doing a settings lookup for
        ' every attribute.
        If GetDataSourceExtentedSetting(myExternalDB.sClass, "ANYAUXFIELDS") = "1" Then bIsAuxFieldsEnabled = True
        For Each fld In sFieldsToProcess
            fld = fld.Trim
            ' Names starting with "_" (such as _FOID, _GEOM, _CLASS and _EDITTED) are internal
            ' keys and are never written as attributes.
            If fld.StartsWith("_") Then
                ' skip key fields
            Else
                If fld = "" Then
                Else
                    ' AndAlso means the form file is read only when skipping is switched on.
                    If _bSkipReadOnlyFields AndAlso isFieldReadonly(myExternalDB.sClass, fld) Then
                    Else
                        Dim sVal As String
                        sVal = ExtractJSONfield(fld, sJSONLine)
                        ' The test is case-sensitive, so only upper-case ".JPG" values are
                        ' expanded, using the options CommitAll loaded for this source.
                        If sVal.EndsWith(".JPG") Then
                            sVal = _myExportHelper.ExpandPathToJPG(sVal)
                        End If
                        ' some fields have lookups concatenated by | we will ignore these for now
                        If _bCommitLookups Then
                            ' A lookup value such as "A1|Kerb Stone" is written as "A1".
                            If sVal.Contains("|") Then
                                sVal = getCSVField(0, sVal, "|")
                            End If
                        End If
                        Dim bAuxField As Boolean
                        bAuxField = False
                        If bIsAuxFieldsEnabled Then
                            If UpdateAuxField(myDB, myExternalDB.sClass, fld, sVal, sJSONLine) Then
                                bAuxField = True
                            End If
                        End If
                        ' The main table receives the value only when no aux table took it.
                        If (Not bAuxField) Then
                            ' A failed field adds its name and value to sMSG, and the loop moves
                            ' on to the next field.
                            If Not myDB.UpdateSingleField(myExternalDB.sSourceTable, myExternalDB.sSourceFOID, sFOID, fld, sVal) Then
                                sMSG = sMSG & "Unable To update field:" & fld & " with " & sVal & ","
                            End If
                        End If

                    End If
                End If
            End If
        Next
        ' latest inspection update
        If myExternalDB.sLatestInspectionDetails <> "" Then
            Dim sClassLookup As String
            Dim sFieldLookup As String
            Dim sFoidField As String
            Dim sFieldValue As String
            ' Given "tblSite,SiteID,LastInsp", the tblSite row whose SiteID equals this line's
            ' SiteID gets LastInsp set to this FOID.
            sClassLookup = getCSVField(0, myExternalDB.sLatestInspectionDetails, ",")
            sFieldLookup = getCSVField(1, myExternalDB.sLatestInspectionDetails, ",")
            sFoidField = getCSVField(2, myExternalDB.sLatestInspectionDetails, ",")
            sFieldValue = ExtractJSONfield(sFieldLookup, sJSONLine)
            If Not myDB.UpdateSingleField(sClassLookup, sFieldLookup, sFieldValue, sFoidField, sFOID) Then
                sMSG = sMSG & "Unable To update LATESTINSPECTION field:" & sFoidField & " with " & sFOID & ","
            End If
        End If
        ' The connection is closed before the result is decided, so it is released on both
        ' outcomes.
        myDB.KeepConnect(False)
        ' Any collected message fails the whole row even though other fields may already be
        ' written; nothing written earlier is undone.
        If sMSG <> "" Then
            _bSomeErrors = True
            AddLogEntry("Errors Proceesing FOID:" & sFOID & ":" & sMSG)
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The result starts as False, so a source type outside "internal" and the four database types
    ''' is reported as a failed row.
    ''' </summary>
    Private Function GenericCommitSingleRow(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJSONLine As String) As Boolean
        GenericCommitSingleRow = False
        If myExternalDB.sSourceType = "internal" Then
            ' do nothing: the features stay in the store
            GenericCommitSingleRow = True
        Else
            If myExternalDB.sSourceType = "ACCESS" Or myExternalDB.sSourceType = "SQL" Or myExternalDB.sSourceType = "ORACLE" Or myExternalDB.sSourceType = "SQLITE" Then
                GenericCommitSingleRow = CommitSingleOLEDBRow(myExternalDB, sJSONLine)
            Else
                ' SOME error here
            End If
        End If
    End Function
    ''' <summary>
    ''' Rereads the committed JFL. For lines of the given class that have a SiteFOID but no SiteID,
    ''' it looks up the SiteID in tblSite and writes it into the table. It then appends still-open
    ''' Inspection lines to WordExport.JFL in the temp folder.
    ''' </summary>
    Private Function UpdateJoinedSiteIDs(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJFL As String, ByVal sClassToFix As String, sTableToFix As String) As Boolean
        Dim sLine As String
        Dim sListOfChanges As String
        Dim iSiteIDtoUse As Integer
        sListOfChanges = ""
        iSiteIDtoUse = 0
        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sErrs As String
        sErrs = ""
        Dim oREadJFL As System.IO.StreamReader
        Dim sExportJFL As String
        Dim sClass As String
        ' The export file is only ever appended to here, so lines from earlier calls remain unless
        ' something else removes the file.
        sExportJFL = GetTempFolder() & "\WordExport.JFL"
        oREadJFL = New System.IO.StreamReader(sJFL)
        ' The loop ends when ReadLine returns Nothing at end of file.
        While 1
            sLine = oREadJFL.ReadLine
            If sLine Is Nothing Then Exit While
            sClass = ExtractJSONfield("_CLASS", sLine)
            If sClass = sClassToFix Then
                Dim sFOID As String
                Dim sSiteFOID As String
                Dim sSiteID As String
                sFOID = ExtractJSONfield("_FOID", sLine)
                sSiteFOID = ExtractJSONfield("SiteFOID", sLine)
                sSiteID = ExtractJSONfield("SiteID", sLine)
                If sSiteFOID <> "" And sSiteID = "" Then
                    ' find the master sites foid
                    Dim sLookup As String
                    Dim iID As Integer
                    Dim iCnt As Integer
                    Dim sSQL As String
                    ' The result is read as "SiteID:<value>", and the part after ':' is parsed as
                    ' the integer id.
                    sLookup = myDB.Query("SELECT SiteID FROM tblSite WHERE FOID=" & pelritoUtils.sqlTextDelim(sSiteFOID))
                    Console.WriteLine(sLookup)
                    iID = getCSVFieldI(1, sLookup, ":")
                    AddLogEntry("Updating NewSiteFOID IN " & sClassToFix & ":" & sFOID & "to ID " & iID)
                    ' An id of 0 or less means no master site was found, and neither the line nor
                    ' the table is changed.
                    If iID > 0 Then
                        ' Only the in-memory line gets the new SiteID; the JFL file on disk is not
                        ' rewritten.
                        sLine = ReplaceJSONfield("SiteID", iID.ToString, sLine)
                        sSQL = "UPDATE " & sTableToFix & " SET SiteID =" & iID.ToString & " WHERE FOID=" & pelritoUtils.sqlTextDelim(sFOID)
                        iCnt = myDB.SimpleQuery(sSQL)
                    End If

                End If
                ' Now delete all completed inspections
                If sSiteID <> "" And sClassToFix = "Inspection" Then
                    Dim sField As String
                    ' A Completed value that is empty, or that contains "0000" such as a zeroed
                    ' date, counts as not completed and is exported.
                    sField = ExtractJSONfield("Completed", sLine)
                    If sField = "" Or sField.Contains("0000") Then
                        AppendToFile(sExportJFL, sLine)
                    End If
                End If
            End If
        End While
        oREadJFL.Close()
    End Function
    ''' <summary>
    ''' Finds the image row by bare file name, copies the file to
    ''' &lt;folder&gt;\&lt;RangerArea&gt;\&lt;SiteID&gt;-&lt;FOID&gt;.JPG and stores that full path
    ''' in FilePath. For example, SiteID 12, area "North" and FOID "F9" give "...\North\12-F9.JPG".
    ''' Returns False on no match, a bad id or area, a failed copy or a failed update.
    ''' </summary>
    Private Function MoveJPGToNewLocation(ByVal myDB As pelritoDBaccess, ByVal sJPG As String) As Boolean
        Dim iSiteID As Integer
        Dim sFOID As String
        Dim sSQL As String
        Dim sResults As String
        Dim sSiteFolder As String
        Dim sRangerArea As String
        Dim sNewPath As String
        Dim sUpdate As String
        Dim sLIST() As String

        sSQL = "SELECT SiteID,RangerArea,FOID FROM tblImages WHERE FilePath=" & pelritoUtils.sqlTextDelim(System.IO.Path.GetFileName(sJPG))
        sResults = myDB.Query(sSQL)
        If sResults = "" Then Return False

        ' Query results arrive as tab-separated "name:value" pairs in SELECT order: SiteID,
        ' RangerArea, FOID.
        sLIST = sResults.Split(vbTab)
        If sLIST.Length < 2 Then Return False
        iSiteID = getCSVFieldI(1, sLIST(0), ":")
        sRangerArea = getCSVField(1, sLIST(1), ":")
        sFOID = getCSVField(1, sLIST(2), ":")
        If iSiteID <= 0 Or (sRangerArea = "") Then Return False

        sSiteFolder = System.IO.Path.GetDirectoryName(sJPG) & "\" & sRangerArea
        ' CreateDirectory does nothing when the folder already exists, so repeated areas are fine.
        System.IO.Directory.CreateDirectory(sSiteFolder)
        sNewPath = sSiteFolder & "\" & iSiteID.ToString & "-" & sFOID & ".JPG"
        ' The copy is made before the database update; the caller deletes the original only on
        ' True, so a failed update leaves both files in place.
        If CopyFile(sJPG, sNewPath) = False Then Return False

        sUpdate = "UPDATE tblImages SET FilePath=" & pelritoUtils.sqlTextDelim(sNewPath) & " WHERE FOID=" & pelritoUtils.sqlTextDelim(sFOID)
        Try
            myDB.SimpleQuery(sUpdate)
        Catch
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Processes every .JPG in the image library folder over one held connection, removing each
    ''' original only once it has been moved and recorded.
    ''' </summary>
    Private Sub MoveandRenamePhotos(ByVal myExternalDB As welsaRioSourceDefinition)
        Dim sPhotoFolder As String
        Dim sFiles() As String
        sPhotoFolder = GetMyDaldarixDesktopImageLibraryFolder()

        ' get a list of all JPG files to process
        sFiles = System.IO.Directory.GetFiles(sPhotoFolder, "*.JPG")

        Dim myDB As New pelritoDBaccess(myExternalDB.sSourceFile)
        Dim sErrs As String
        sErrs = ""
        If Not myDB.KeepConnect(True) Then
            AddLogEntry("Errors Moving Photos:Unable To Connect")
            Exit Sub
        End If
        For Each fl In sFiles
            If MoveJPGToNewLocation(myDB, fl) Then
                DeleteFile(fl)
            Else
                ' broken or no match - leave it alone
            End If
        Next
        myDB.KeepConnect(False)

    End Sub

    Private Sub LogDeleteResults(ByVal sResults As String)
        Dim sDeletedFile As String
        ' Deleted rows are appended to a DeleteLogs file named from the current date, so deletes
        ' on the same day share one file.
        sDeletedFile = GetMyDaldarixDesktopDataFolder() & "\DeleteLogs\" & ShortReadableDate(System.DateTime.Now) & ".TXT"
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sDeletedFile))
        AppendToFile(sDeletedFile, sResults)

    End Sub
    ''' <summary>
    ''' The rows flagged deleteflag 'yes' are selected and logged before the DELETE runs, so the log
    ''' keeps a copy of what was removed; when the select returns nothing, no delete is issued.
    ''' </summary>
    Public Sub RemoveDeletes(ByVal sClass As String)
        Dim sSelect As String
        Dim sSQL As String
        Dim sResults As String
        sSelect = "SELECT * FROM <TABLE> WHERE deleteflag=" & pelritoUtils.sqlTextDelim("yes")
        sSQL = "DELETE FROM <TABLE> WHERE deleteflag=" & pelritoUtils.sqlTextDelim("yes")
        sResults = SimpleQueryWithResults(sClass, sSelect)
        If sResults <> "" Then
            LogDeleteResults(sResults)
            SimpleQueryWithResults(sClass, sSQL)
        End If
    End Sub
    ''' <summary>
    ''' Streams the JFL line by line and commits each line of this source's class that passes the
    ''' edit filter, counting failures without stopping. Some classes then get extra post-steps, and
    ''' an underlined summary is logged. Returns False if any row failed or the read threw.
    ''' </summary>
    Private Function CommitJFLSingleFeatureType(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJFL As String) As Boolean
        Dim bSuccess As Boolean
        Dim iErrs As Integer
        Dim iCommits As Integer
        bSuccess = True
        iCommits = 0
        Dim oReadJFL As System.IO.StreamReader = Nothing
        Dim sErrs As String
        sErrs = ""
        iErrs = 0
        Try
            oReadJFL = New System.IO.StreamReader(sJFL)
            Dim sLine As String
            While 1
                sLine = oReadJFL.ReadLine
                Dim sClass As String
                If sLine Is Nothing Then Exit While
                sClass = ExtractJSONfield("_CLASS", sLine)
                Dim bToProcess As Boolean
                bToProcess = False
                ' With edits-only off, every line of the class is committed; with it on, a line
                ' needs _EDITTED or, failing that, CaptureDate.
                If Not _bCommitOnlyEdits Then bToProcess = True
                If Not bToProcess Then
                    Dim sEdited As String
                    sEdited = ExtractJSONfield("_EDITTED", sLine)
                    If sEdited = "" Then sEdited = ExtractJSONfield("CaptureDate", sLine)
                    If sEdited <> "" Then
                        bToProcess = True
                    End If
                End If
                ' The class comparison ignores case, so "gullies" in the JFL matches a "Gullies"
                ' source.
                If (sClass.ToUpper = myExternalDB.sClass.ToUpper) And bToProcess Then
                    If Not GenericCommitSingleRow(myExternalDB, sLine) Then
                        iErrs = iErrs + 1
                        bSuccess = False
                    End If
                End If
                ' DoEvents runs for every line, including skipped ones, keeping the UI responsive
                ' through long files.
                System.Windows.Forms.Application.DoEvents()
            End While
            oReadJFL.Close()
        Catch ex As Exception
            oReadJFL.Close()
            ' An exception ends the whole commit: it is logged, shown to the user and returned as
            ' False without running the post-steps.
            AddLogEntry("Major Commit Error:" & ex.Message)
            ShowError("Major Commit Error:" & ex.Message)
            Return (False)
        End Try
        ' The site-id and photo post-steps run only for one COMPANY config value and only for the
        ' classes "Inspection" and "Photos"; they run even when some rows failed.
        If GetConfigSetting("COMPANY") = "PRITETOR" Then
            If myExternalDB.sClass = "Inspection" Then
                UpdateJoinedSiteIDs(myExternalDB, sJFL, myExternalDB.sClass, myExternalDB.sSourceTable)
            End If
            If myExternalDB.sClass = "Photos" Then
                UpdateJoinedSiteIDs(myExternalDB, sJFL, myExternalDB.sClass, myExternalDB.sSourceTable)
                ' PRITETOR - move and rename photos
                MoveandRenamePhotos(myExternalDB)
            End If
        End If
        If iErrs = 0 Then
            AddLogEntry("SUMMARY:Commit Completed OK", True)
        Else
            AddLogEntry("SUMMARY:Commit Completed with:" & iErrs & " errors", True)

        End If
        Return (bSuccess)
    End Function
    ''' <summary>
    ''' Parses K-Sources.TXT from the desktop data folder into definitions, returning an empty list
    ''' when the file is missing. It is reread on every call with no caching, so each lookup sees
    ''' the file as it is now.
    ''' </summary>
    Private Function CompileListofCommitableFeatures() As List(Of welsaRioSourceDefinition)
        CompileListofCommitableFeatures = New List(Of welsaRioSourceDefinition)
        Dim sListOfFeatures As String
        Dim sFile As String
        sFile = GetMyDaldarixDesktopDataFolder() & "\K-Sources.TXT"
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If
        sListOfFeatures = ReadCompleteFile(sFile)
        ' Newlines are removed and "}," becomes "}" so that splitting on "}" gives one chunk per
        ' definition; values therefore cannot contain "}" or line breaks.
        sListOfFeatures = sListOfFeatures.Replace(System.Environment.NewLine, "").Replace("},", "}")

        Dim aList() As String
        aList = sListOfFeatures.Split("}")
        For Each sLine In aList
            Dim sClass As String
            Dim sConnection As welsaRioSourceDefinition
            sClass = ExtractJSONfield("CLASS", sLine)
            ' Chunks without a CLASS, such as the empty piece after the final "}", are dropped.
            If sClass <> "" Then
                sConnection = New welsaRioSourceDefinition(sClass)
                sConnection.sSourceType = ExtractJSONfield("SOURCETYPE", sLine)
                sConnection.sSourceFile = ExtractJSONfield("SOURCEFILE", sLine)
                ' added to support file path independence
                If sConnection.sSourceFile.Contains("<DESKTOPDATA>") Then
                    sConnection.sSourceFile = sConnection.sSourceFile.Replace("<DESKTOPDATA>", GetMyDaldarixDesktopDataFolder)
                End If
                sConnection.sSourceTable = ExtractJSONfield("SOURCETABLE", sLine)
                sConnection.sSourceFOID = ExtractJSONfield("SOURCEFOID", sLine)
                sConnection.sSourceGeometry = ExtractJSONfield("SOURCEGEOMETRY", sLine)
                sConnection.sHistoryFields = ExtractJSONfield("SOURCEHISTORY", sLine)
                sConnection.sLatestInspectionDetails = ExtractJSONfield("SOURCEINSPECTION", sLine)
                sConnection.sSourceINSERT = ExtractJSONfield("SOURCEINSERT", sLine)
                ' Flags become True only for the exact value "1"; anything else leaves the
                ' constructor's False.
                If ExtractJSONfield("IS3D", sLine) = "1" Then sConnection.bIs3d = True
                If ExtractJSONfield("SOURCESSL", sLine) = "1" Then sConnection.bSSL = True
                If ExtractJSONfield("SOURCEAUTOPUBLISH", sLine) = "1" Then sConnection.bAutoPublish = True
                If ExtractJSONfield("SOURCEISAUTOQUERY", sLine) = "1" Then sConnection.bIsAutoQuery = True

                CompileListofCommitableFeatures.Add(sConnection)
            End If
        Next
        Return CompileListofCommitableFeatures
    End Function
    ''' <summary>
    ''' Returns the first definition whose class matches exactly and case-sensitively, or Nothing
    ''' when none matches or the file is empty or missing.
    ''' </summary>
    Private Function LoadIndividualDataSource(ByVal sClass As String) As welsaRioSourceDefinition
        Dim lisDefs As List(Of welsaRioSourceDefinition)
        lisDefs = CompileListofCommitableFeatures()
        If lisDefs.Count <= 0 Then
            Return Nothing
        End If
        ' need to find the reel in the list
        For Each src In lisDefs
            If sClass = src.sClass Then
                Return src
            End If
        Next
        Return Nothing

    End Function
    ''' <summary>
    ''' Hands the whole JFL to the map-document converter; any result of 0 or more counts as
    ''' success.
    ''' </summary>
    Private Function CommitJFLSingleFeatureTypeToEsri(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJFL As String) As Boolean
        Dim myClsEsri As New pelrito.clsJFLtoMXD
        Return myClsEsri.ConvertJFLtoMXD(sJFL, myExternalDB.sSourceFile, myExternalDB.sClass, myExternalDB.sSourceTable) >= 0
    End Function
    ''' <summary>
    ''' The PostGIS converter also gets the key field, geometry spec, 3D flag and inspection
    ''' details, and any result of 0 or more counts as success.
    ''' </summary>
    Private Function CommitJFLSingleFeatureTypeToPostGIS(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sJFL As String) As Boolean
        Dim myClsPostGIS As New pelrito.clsJFLtoPostGIS
        Return myClsPostGIS.clsJFLtoPOSTGIS(sJFL, myExternalDB.sSourceFile, myExternalDB.sClass, myExternalDB.sSourceTable, myExternalDB.sSourceFOID, myExternalDB.sSourceGeometry, myExternalDB.bIs3d, myExternalDB.sLatestInspectionDetails) >= 0
    End Function
    ''' <summary>
    ''' For each source, RebuildJFLfromDB writes the class's pending features into CommitQuery.JFL,
    ''' and the commit runs on the source type. Features are marked exported only when the commit
    ''' succeeds. The return value is the total number of pending features found, not the number
    ''' committed.
    ''' </summary>
    Public Function CommitAll() As Integer
        Dim iTotal As Integer
        Dim iHowManyInTDB As Integer
        Dim dtContractStart As Date
        Dim dtContractEnd As Date
        ' Both date bounds are set to the same fixed value and passed unchanged to every rebuild
        ' call.
        dtContractStart = DateSerial(1970, 1, 1)
        dtContractEnd = DateSerial(1970, 1, 1)
        Dim myDB As pelritoDBaccess
        Dim sJFL As String
        Dim bCommitted As Boolean
        Dim lstSites As List(Of welsaRioSourceDefinition)
        lstSites = CompileListofCommitableFeatures()
        If lstSites.Count <= 0 Then
            Return 0
        End If
        iTotal = 0

        sJFL = ""
        ' This instance, built with an empty source path, is used only to rebuild the commit JFL
        ' and to mark features exported.
        myDB = New pelritoDBaccess("")
        For Each mySite In lstSites
            AddLogEntry("Checking:" & mySite.sClass)
            ' The same temp path is reused for every source, so each source's commit reads
            ' whatever the rebuild for that source wrote there.
            sJFL = GetTempFolder() & "\CommitQuery.JFL"
            iHowManyInTDB = myDB.RebuildJFLfromDB(sJFL, mySite.sClass, dtContractStart, dtContractEnd, "", "", True)
            If iHowManyInTDB > 0 Then
                iTotal = iTotal + iHowManyInTDB
                ' JPG options must be loaded before the commit, because row commits expand .JPG
                ' values with them.
                _myExportHelper.ReadJPGOptions(System.IO.Path.GetDirectoryName(mySite.sSourceFile))

                RaiseEvent eProgress("Committing " & mySite.sClass)
                AddLogEntry("COMMITING:" & iHowManyInTDB & " " & mySite.sClass & " updates")
                Select Case mySite.sSourceType
                    Case "ESRI"

                        bCommitted = CommitJFLSingleFeatureTypeToEsri(mySite, sJFL)

                    Case "POSTGIS"
                        ' OK - find my connection
                        bCommitted = CommitJFLSingleFeatureTypeToPostGIS(mySite, sJFL)
                    Case Else
                        bCommitted = CommitJFLSingleFeatureType(mySite, sJFL)
                End Select
                ' Auto-publish is raised even when the commit failed.
                If mySite.bAutoPublish Then
                    RaiseEvent eAutoPublishMe(mySite.sClass)
                End If
                ' failed edits stay not exported, to go again on the next commit
                If bCommitted Then
                    ' A single failed row fails the whole source, so every feature in that batch,
                    ' including rows that did write, stays pending and is sent again on the next
                    ' commit.
                    myDB.MarkAllExportedFeaturesAsExported(sJFL)
                End If

            End If

        Next
        Return iTotal
    End Function
    ''' <summary>
    ''' Maps a class name, ignoring case, to the subtype field that replaces &lt;SUBTYPE&gt; in
    ''' multi-source SQL; for example "Street Lighting" gives "LightingType". Unknown classes give
    ''' "", and the placeholder is then left in place.
    ''' </summary>
    Private Function GuessSubType(ByVal sClass As String)
        Select Case sClass.ToUpper
            Case "BUILDING LINES"
                Return "StructureType"
            Case "BUILDING POINTS"
                Return "StructureType"
            Case "CARRIAGEWAY LINES"
                Return "CarriagewayLineType"

            Case "CARRIAGEWAY POINTS"
                Return "CarriagewayPointType"

            Case "GULLIES"
                ' This value includes its own double quotes, so the substituted SQL holds the
                ' quoted text "Gully" rather than a bare field name.
                Return """Gully"""
            Case "HERITAGE"
                Return "HeritageType"
            Case "MARKINGS LINES"
                Return "MarkingLineType"
            Case "MARKINGS POINTS"
                Return "MarkingType"

            Case "MARKINGS POLYGONS"
                Return "MarkingType"

            Case "MISC EQUIPMENT"
                Return "EquipmentType"
            Case "PARKING POLYGONS"
                Return "ParkingType"
            Case "PARKING SIGNS"
                Return "ParkingSignType"
            Case "PLANTING"
                Return "PlantType"
            Case "REFUSE"
                Return "RefuseType"
            Case "REGULATORY SIGNS"
                Return "RegulatoryType"
            Case "STREET FURNITURE LINES"
                Return "FurnitureType"
            Case "STREET FURNITURE"
                Return "FurnitureType"
            Case "STREET FURNITURE POLYGONS"
                Return "FurnitureType"
            Case "STREET LIGHTING"
                Return "LightingType"
            Case "UTILITIES"
                Return "UtilityType"
            Case "WARNING SIGNS"
                Return "WarningType"
            Case "TRANSPORT POINTS"
                Return "TransportPointType"
            Case "TRANSPORT LINES"
                Return "TransportLineType"
            Case "TRANSPORT POLYGONS"
                Return "TransportPolygonType"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' For rows of one subtype that have an empty UniqueID and a FOID without '-', derives the
    ''' UniqueID from the FOID. Each result record's first tab field is read as "FOID:value".
    ''' </summary>
    Private Sub ApplyFixedIDs(ByVal sClass As String, ByVal sSubtypeField As String, sSubClass As String)
        Dim sLookup As String
        Dim sMASTERS As String
        Dim aMasters() As String
        Dim iCounter As Integer
        Dim sFOID As String
        Dim sNewID As String
        Dim sUpdate As String
        sMASTERS = "SELECT FOID FROM <DATASOURCE> WHERE " & sSubtypeField & "='" & sSubClass & "' AND UniqueID ='' AND foid NOT LIKE '%-%'"
        sLookup = SimpleQueryWithResults(sClass, sMASTERS)
        If sLookup = "" Then Exit Sub
        aMasters = sLookup.Split(System.Environment.NewLine)
        For Each sRecord In aMasters
            Dim sLine As String
            sLine = getCSVField(0, sRecord, vbTab)
            If sLine = "" Then Continue For

            sFOID = getCSVField(1, sLine, ":")
            ' FOIDs shorter than 7 characters cannot supply a 6-digit tail plus prefix and are
            ' skipped.
            If sFOID.Length >= 7 Then
                iCounter = ToInt(sFOID.Substring(sFOID.Length - 6))
                ' For FOID "00AB1234567", the last six digits "234567" become 234567, the first
                ' five characters "00AB1" trimmed of zeros give "AB1", and the new id is
                ' "AB10234567".
                sNewID = sFOID.Substring(0, 5).Trim("0"c) & iCounter.ToString("0000000")
                sUpdate = "UPDATE <DATASOURCE> SET UniqueID = '" & sNewID & "' WHERE FOID='" & sFOID & "'"
                SimpleQueryWithResults(sClass, sUpdate)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Reads AsignUniqueIDsubfields.txt from the temp folder. A line containing ':' starts a
    ''' section named by the text before the ':', and later lines containing ',' belong to that
    ''' section. For example, "Gullies:" followed by "Gully,GL" returns "Gully,GL" for class
    ''' "Gullies". Lines with neither character are ignored.
    ''' </summary>
    Private Function ReadAllSubClassDefs(ByVal sClass As String) As List(Of String)
        ReadAllSubClassDefs = New List(Of String)
        Dim aLines As List(Of String)
        Dim sIDdefsfile As String
        Dim bReadingDefs As Boolean
        Dim sSubTypes As String
        sIDdefsfile = GetTempFolder() & "\AsignUniqueIDsubfields.txt"
        aLines = ReadAllLines(sIDdefsfile)
        bReadingDefs = False
        For Each sLine In aLines
            If sLine.Contains(":") Then
                bReadingDefs = False
                sSubTypes = getCSVField(0, sLine, ":")
                If sSubTypes = sClass Then
                    bReadingDefs = True
                End If
            Else
                If sLine.Contains(",") Then
                    If bReadingDefs Then
                        ReadAllSubClassDefs.Add(sLine)
                    End If
                End If
            End If
        Next
        ' return all defs
    End Function
    ''' <summary>
    ''' For each "subclass,prefix" definition of the class, finds the highest existing UniqueID with
    ''' that prefix and numbers the rows without an id upward from it, writing prefix plus a
    ''' seven-digit counter.
    ''' </summary>
    Private Sub CreateNewIDs(ByVal sClass As String, ByVal sSubtypeField As String)
        Dim aDefLines As List(Of String)
        aDefLines = ReadAllSubClassDefs(sClass)
        Dim sLookup As String
        Dim aMasters() As String
        Dim sSQL As String
        Dim iCounter As Integer
        Dim sFOID As String
        Dim sNewID As String
        Dim sUpdate As String
        For Each sSplitLine In aDefLines
            Dim sSubClass As String
            Dim sPrefix As String
            Dim sTest As String
            Dim sMax As String
            Dim sMaxLine As String
            Dim sTest2 As String

            Console.WriteLine(sSplitLine)
            sSubClass = getCSVField(0, sSplitLine, ",")
            sPrefix = getCSVField(1, sSplitLine, ",")
            ' A prefix of "???" or an empty prefix marks a subclass with no numbering, and that
            ' subclass is skipped.
            If sPrefix = "???" Or sPrefix = "" Then Continue For
            ' The highest id is found by text ordering, which matches numeric order only because
            ' every id carries a zero-padded counter of the same width.
            sTest = "SELECT TOP 1 UniqueID FROM <DATASOURCE> WHERE UniqueID<>''  AND " & sSubtypeField & "='" & sSubClass & "' AND UniqueID LIKE '" & sPrefix & "%' ORDER BY UniqueID DESC"
            sMax = SimpleQueryWithResults(sClass, sTest)
            iCounter = 0
            If (sMax <> "") Then
                sMaxLine = getCSVField(0, sMax, vbTab)
                sTest2 = getCSVField(1, sMaxLine, ":")
                ' The counter resumes from the last six characters of the highest id, so
                ' "GL0000042" gives 42 and the next id assigned is "GL0000043".
                iCounter = ToInt(sTest2.Substring(sTest2.Length - 6))

            End If
            Console.WriteLine("Start at " & iCounter)

            sSQL = "SELECT FOID FROM <DATASOURCE> WHERE (UniqueID is null or UniqueID='') AND " & sSubtypeField & "='" & sSubClass & "'"
            sLookup = SimpleQueryWithResults(sClass, sSQL)
            If sLookup = "" Then Continue For
            aMasters = sLookup.Split(System.Environment.NewLine)
            For Each sRecord In aMasters
                Dim sLine As String
                If sRecord = "" Then Continue For ' skip blanks
                ' The counter advances once per non-empty record, so ids are consecutive in the
                ' order the query returns rows.
                iCounter = iCounter + 1
                sLine = getCSVField(0, sRecord, vbTab)
                If sLine = "" Then Continue For
                sFOID = getCSVField(1, sLine, ":")
                sNewID = sPrefix & iCounter.ToString("0000000")
                sUpdate = "UPDATE <DATASOURCE> SET UniqueID = '" & sNewID & "' WHERE FOID='" & sFOID & "'"
                SimpleQueryWithResults(sClass, sUpdate)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds a cross reference as the text before its first '0' plus the last six digits padded
    ''' to seven. For example, "AB00012345" gives prefix "AB" and tail "012345", which becomes 12345
    ''' and yields "AB0012345". Refs shorter than six characters return "".
    ''' </summary>
    Private Function FixSingleCrossRef(ByVal sWrongRef As String) As String
        Dim sPref As String
        Dim sSuf As String
        Dim iSuf As Integer
        Dim sFixedRef As String
        If sWrongRef.Length < 6 Then Return ""
        sPref = getCSVField(0, sWrongRef, "0")
        sSuf = sWrongRef.Substring(sWrongRef.Length - 6)
        ' A reference starting with '0' has an empty prefix; it raises a message box and is
        ' dropped by returning "".
        If (sPref = "") Or (sSuf = "") Then
            MsgBox("Realy Wrong")
            Return ""
        End If
        iSuf = ToInt(sSuf)
        sFixedRef = sPref & iSuf.ToString("0000000")
        Return sFixedRef

    End Function
    ''' <summary>
    ''' Turns query results into fix records and does not touch the database. Rows are split on LF,
    ''' fields on tab, and the FOID and CROSSREF fields are found by prefix, ignoring case. Each
    ''' ';'-separated ref is fixed, and "SFU" records are appended to the report file.
    ''' </summary>
    Private Sub WriteBrilatecFix(ByVal sClass As String, sMultiSQLReport As String, ByRef sResuls As String)
        Dim aLines() As String
        Dim sLine As String
        Dim sFOID As String
        Dim sCRoss As String
        Dim aRefs() As String
        Dim sNewCrossRef As String
        Dim sSingleRef As String
        Dim sNewSingleRef As String
        Dim sOutRecord As String
        aLines = sResuls.Split(vbLf)
        For Each sLine In aLines
            Dim aParams() As String
            Dim i As Integer
            sFOID = ""
            sCRoss = ""
            aParams = sLine.Split(vbTab)
            For i = 0 To aParams.Length - 1
                If aParams(i).ToUpper.StartsWith("FOID:") Then
                    sFOID = getCSVField(1, aParams(i), ":")
                ElseIf aParams(i).ToUpper.StartsWith("CROSSREF:") Then
                    sCRoss = getCSVField(1, aParams(i), ":")
                End If
            Next
            ' Rows lacking either a FOID or a cross reference produce no record.
            If sFOID = "" Then Continue For
            If sCRoss = "" Then Continue For
            ' fix the xref
            sNewCrossRef = ""
            aRefs = sCRoss.Split(";")
            For Each sSingleRef In aRefs
                If sSingleRef <> "" Then
                    sNewSingleRef = FixSingleCrossRef(sSingleRef)
                    ' Refs that cannot be fixed are left out, so "AB00012345;X1" becomes just
                    ' "AB0012345".
                    If sNewSingleRef <> "" Then
                        sNewCrossRef = sNewCrossRef & sNewSingleRef & ";"
                    End If
                End If
            Next
            ' Trim removes the separator left after the last kept ref.
            sNewCrossRef = sNewCrossRef.Trim(";"c)
            sOutRecord = "SFU" & vbTab & sClass & vbTab & sFOID & vbTab & "CrossRef" & vbTab & sNewCrossRef
            AppendToFile(sMultiSQLReport, sOutRecord)
        Next
    End Sub
    ''' <summary>
    ''' Runs one SQL template against every configured source after replacing &lt;TABLE&gt; and,
    ''' when known, &lt;SUBTYPE&gt;. sFunc chooses the mode: "" executes, "REPORT" appends results
    ''' to the report, "FIXLINKS" writes cross-reference fixes, "UNQAEDLIST" runs once per listed
    ''' site, and "ADDUID" assigns ids. The return value is the count from the last executed
    ''' statement, not a sum.
    ''' </summary>
    Public Function MultiSourceSelect(ByVal sMultiSQL As String, sFunc As String) As Integer
        ' loop through each defined query and apply the sql
        ' dont use return value here
        Dim iAmount As Integer
        Dim sLines As List(Of String) = Nothing
        ' A template containing <UNQAEDLIST> switches to that mode whatever sFunc was passed, and
        ' the site names are read from the cache file.
        If sFunc = "UNQAEDLIST" Or sMultiSQL.Contains("<UNQAEDLIST>") Then
            sLines = ReadAllLines(GetMyDaldarixFolder() & "\Cache\Sites Not QAd.txt")
            sFunc = "UNQAEDLIST"
        End If

        Dim lisSites As List(Of welsaRioSourceDefinition)
        lisSites = CompileListofCommitableFeatures()
        If lisSites.Count <= 0 Then
            Return 0
        End If
        iAmount = 0
        Dim sReportFile As String
        sReportFile = GetTempFolder() & "\MultiSQLReport.txt"
        ' The report file is deleted first, so REPORT and FIXLINKS output covers only this run.
        DeleteFile(sReportFile)
        For Each mySite In lisSites
            AddLogEntry("Updating:" & mySite.sClass)
            Dim myDB As pelritoDBaccess = New pelritoDBaccess(mySite.sSourceFile)
            Dim sSQL As String
            Dim sSubTypeField As String
            sSQL = sMultiSQL.Replace("<TABLE>", mySite.sSourceTable)
            sSubTypeField = GuessSubType(mySite.sClass)
            If sSubTypeField <> "" Then
                sSQL = sSQL.Replace("<SUBTYPE>", sSubTypeField)
            End If
            If sFunc = "" Then
                iAmount = myDB.SimpleQuery(sSQL)
            ElseIf sFunc = "REPORT" Then
                Dim sResults As String
                ' The template already has its table substituted; SimpleQueryWithResults looks the
                ' source up again by class and runs through the source-type dispatch.
                sResults = SimpleQueryWithResults(mySite.sClass, sSQL)
                AppendToFile(sReportFile, sResults)
            ElseIf sFunc = "FIXLINKS" Then
                ' fix all tables in list
                Dim sResults As String
                sResults = SimpleQueryWithResults(mySite.sClass, sSQL)
                If sResults <> "" Then
                    WriteBrilatecFix(mySite.sClass, sReportFile, sResults)
                End If
            ElseIf sFunc = "UNQAEDLIST" Then
                For Each sSiteName In sLines
                    Dim sNewSQL As String
                    ' The unqualified call binds to this class's own sqlTextDelim, so "St John's"
                    ' is substituted as 'St John''s'.
                    sNewSQL = sSQL.Replace("<UNQAEDLIST>", sqlTextDelim(sSiteName))
                    iAmount = myDB.SimpleQuery(sNewSQL)
                Next
            ElseIf sFunc = "ADDUID" Then
                ' Now UniqueIDs
                CreateNewIDs(mySite.sClass, sSubTypeField)
            Else
                ' someother prefix
            End If
            ' One beep per source gives audible progress through long runs.
            Beep()
        Next
        Return iAmount

    End Function

    ''' <summary>
    ''' A named query from K-Queries.TXT; each sParams entry is held as "paramname:list".
    ''' </summary>
    Private Class welsaRioSourceQueries
        Public sName As String
        Public sQuery As String
        Public sDataSource As String
        Public sParams As List(Of String)
        Public Sub New(ByVal sName As String)
            Me.sName = sName
            sQuery = ""
            sDataSource = ""
            sParams = New List(Of String)
        End Sub
    End Class
    ''' <summary>
    ''' Parses K-Queries.TXT from the main folder, not the desktop data folder, using the same
    ''' "}"-chunking as the sources file. Parameters are read as PARAM1NAME, PARAM2NAME and so on
    ''' until the first missing number, so a gap hides later ones. For example, PARAM1NAME "Area"
    ''' with PARAM1LIST "N;S" becomes "Area:N;S".
    ''' </summary>
    Private Function CompileListofQueries() As List(Of welsaRioSourceQueries)
        CompileListofQueries = New List(Of welsaRioSourceQueries)
        Dim sListOfFeatures As String
        Dim sFile As String
        sFile = GetMyDaldarixFolder() & "\K-Queries.TXT"
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If
        sListOfFeatures = ReadCompleteFile(sFile)
        sListOfFeatures = sListOfFeatures.Replace(System.Environment.NewLine, "").Replace("},", "}")

        Dim aList() As String
        Dim sLine As String
        aList = sListOfFeatures.Split("}")
        For Each sLine In aList
            Dim sConn As welsaRioSourceQueries
            Dim sName As String
            Dim sParam As String
            Dim sList As String
            sLine = sLine.Trim
            sName = ExtractJSONfield("NAME", sLine)
            If sName <> "" Then
                sConn = New welsaRioSourceQueries(sName)
                sConn.sQuery = ExtractJSONfield("QUERY", sLine)
                sConn.sDataSource = ExtractJSONfield("DATASOURCE", sLine)
                Dim iCounter As Integer
                iCounter = 1
                Do While True
                    sParam = ExtractJSONfield("PARAM" & iCounter & "NAME", sLine)
                    If sParam = "" Then Exit Do
                    sList = ExtractJSONfield("PARAM" & iCounter & "LIST", sLine)
                    sConn.sParams.Add(sParam & ":" & sList)
                    iCounter = iCounter + 1
                Loop

                CompileListofQueries.Add(sConn)
            End If

        Next
    End Function
    ''' <summary>
    ''' Names are returned in file order, and an empty list comes back when the file is missing.
    ''' </summary>
    Public Function GetListOfExternalQueries() As List(Of String)
        Dim sReturnList As List(Of String)
        Dim lisList As List(Of welsaRioSourceQueries)
        sReturnList = New List(Of String)
        lisList = CompileListofQueries()
        If lisList.Count <= 0 Then
            Return sReturnList
        End If
        For Each mySite In lisList
            sReturnList.Add(mySite.sName)
        Next
        Return sReturnList

    End Function
    ''' <summary>
    ''' Class names are returned in file order, including classes whose source type is "internal".
    ''' </summary>
    Public Function GetListOfExternalSources() As List(Of String)
        Dim sReturnList As List(Of String)
        Dim lisFeats As List(Of welsaRioSourceDefinition)
        sReturnList = New List(Of String)
        lisFeats = CompileListofCommitableFeatures()
        If lisFeats.Count <= 0 Then
            Return sReturnList
        End If
        For Each mySite In lisFeats
            sReturnList.Add(mySite.sClass)
        Next
        Return sReturnList

    End Function
    ''' <summary>
    ''' On False the ByRef outputs are left as the caller passed them.
    ''' </summary>
    Public Function GetIndividualSourceDetails(ByVal sName As String, ByRef sType As String, ByRef sFile As String, _
                                               ByRef sTable As String, ByRef sFoidField As String, _
                                               ByRef sGeomFields As String, ByRef bAutoPublish As Boolean, ByRef bIsAutoQuery As Boolean, ByRef bIs3D As Boolean) As Boolean
        Dim myDS As welsaRioSourceDefinition
        myDS = LoadIndividualDataSource(sName)
        If myDS Is Nothing Then Return False
        sType = myDS.sSourceType
        sFile = myDS.sSourceFile
        sTable = myDS.sSourceTable
        sFoidField = myDS.sSourceFOID
        sGeomFields = myDS.sSourceGeometry
        bAutoPublish = myDS.bAutoPublish
        bIsAutoQuery = myDS.bIsAutoQuery
        bIs3D = myDS.bIs3d
        Return True
    End Function

    Public Function GetDataSourceType(ByVal sDataSourceName As String, ByRef sDataSourceType As String) As Boolean
        Dim myDS As welsaRioSourceDefinition
        myDS = LoadIndividualDataSource(sDataSourceName)
        If myDS Is Nothing Then Return False
        sDataSourceType = myDS.sSourceType
        Return True
    End Function
    ''' <summary>
    ''' Returns the history, inspection and insert settings of the named source; on False the
    ''' outputs are untouched.
    ''' </summary>
    Public Function GetIndividualSourceHistoryDetails(ByVal sName As String, ByRef sHistoryFields As String, ByRef sInspectionDetails As String, ByRef sINSERTSyntax As String) As Boolean
        Dim myDS As welsaRioSourceDefinition
        myDS = LoadIndividualDataSource(sName)
        If myDS Is Nothing Then Return False
        sHistoryFields = myDS.sHistoryFields
        sInspectionDetails = myDS.sLatestInspectionDetails
        sINSERTSyntax = myDS.sSourceINSERT
        Return True
    End Function

    ''' <summary>
    ''' Returns the first query whose name matches, or Nothing; the file is reparsed on every call.
    ''' </summary>
    Private Function LoadIndividualQuery(ByVal sName) As welsaRioSourceQueries
        Dim lisDefs As List(Of welsaRioSourceQueries)
        lisDefs = CompileListofQueries()
        ' need to find the reel in the list
        For Each src In lisDefs
            If sName = src.sName Then
                Return src
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The caller's list is cleared and then replaced by the query's own freshly parsed list; the
    ''' return value is its count, or 0 when the name is unknown.
    ''' </summary>
    Public Function GetQueryParamaters(ByVal sName As String, ByRef sParams As List(Of String)) As Integer
        Dim myQ As welsaRioSourceQueries
        sParams.Clear()
        myQ = LoadIndividualQuery(sName)
        If myQ Is Nothing Then Return 0
        sParams = myQ.sParams
        Return sParams.Count
    End Function
    ''' <summary>
    ''' Cuts one query block out of the file text. The block must start exactly with "{", a newline
    ''' and NAME:"name"; it runs up to the next "{". When the pattern is not found, the text comes
    ''' back unchanged.
    ''' </summary>
    Private Function RemoveExistingDefintion(ByVal sContents As String, ByVal sName As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim sStartPattern As String
        sStartPattern = "{" & System.Environment.NewLine & "NAME:" & Chr(34) & sName & Chr(34)
        iStart = sContents.IndexOf(sStartPattern)
        If iStart < 0 Then Return sContents

        ' When the block is the last one, no later "{" exists, iEnd is -1 and everything after the
        ' block start is dropped.
        iEnd = sContents.IndexOf("{", iStart + 1)
        RemoveExistingDefintion = ""

        If iStart > 0 Then RemoveExistingDefintion = sContents.Substring(0, iStart - 1)
        If iEnd > 0 Then RemoveExistingDefintion = RemoveExistingDefintion & sContents.Substring(iEnd)

    End Function
    ''' <summary>
    ''' Replaces a query definition by removing the old block and appending the new text; an empty
    ''' definition just deletes. If the old block was not found by its exact pattern, a duplicate is
    ''' appended, and lookups then return the first one.
    ''' </summary>
    Public Function SaveUpdatedQuery(ByVal sName As String, ByVal sDefinition As String) As Boolean
        Dim sDefFile As String
        Dim sDefinitionsAsText As String
        sDefFile = GetMyDaldarixFolder() & "\K-Queries.TXT"
        sDefinitionsAsText = ReadCompleteFile(sDefFile)
        sDefinitionsAsText = RemoveExistingDefintion(sDefinitionsAsText, sName)

        ' Surrounding newline characters are trimmed so the appended definition starts on a fresh
        ' line without blank lines building up.
        sDefinitionsAsText = sDefinitionsAsText.Trim(System.Environment.NewLine)
        If sDefinition <> "" Then
            sDefinitionsAsText = sDefinitionsAsText & System.Environment.NewLine & sDefinition
        End If
        WriteCompleteFile(sDefFile, sDefinitionsAsText)
        Return True
    End Function
    ''' <summary>
    ''' Returns "" for an unknown query name.
    ''' </summary>
    Public Function GetQueryDataSource(ByVal sName As String) As String
        Dim myQ As welsaRioSourceQueries
        myQ = LoadIndividualQuery(sName)
        If myQ Is Nothing Then Return ""
        Return myQ.sDataSource
    End Function
    Public Function GetQueryDefinition(ByVal sName As String) As String
        Dim myQ As welsaRioSourceQueries
        myQ = LoadIndividualQuery(sName)
        If myQ Is Nothing Then Return ""
        Return myQ.sQuery
    End Function
    ''' <summary>
    ''' With no JFL path, the SQL is executed and its count returned; otherwise the rows are written
    ''' to the JFL. The geometry type follows the spec: "Easting,Northing" gives "E,N", "Lat,Lng"
    ''' gives "LAT,LNG", and a spec without a comma gives "WKT".
    ''' </summary>
    Private Function PerformOLEDBQuery(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String, ByVal sJFL As String) As Integer
        Dim myDB As pelritoDBaccess
        Dim iRows As Integer
        iRows = 0
        myDB = New pelritoDBaccess(myExternalDB.sSourceFile)
        If sJFL = "" Then
            ' simple execture and move along
            iRows = myDB.SimpleQuery(sQuery)
        Else
            Dim sGeomType As String
            sGeomType = "WKT"
            If myExternalDB.sSourceGeometry.Contains(",") Then
                If myExternalDB.sSourceGeometry.Contains("Lat") Then
                    sGeomType = "LAT,LNG"
                Else
                    sGeomType = "E,N"
                End If
            End If
            iRows = myDB.RebuildJFLfromDBquery(sJFL, sQuery, myExternalDB.sClass, sGeomType)
        End If
        Return iRows
    End Function
    ''' <summary>
    ''' Same split as the OLEDB version, but the PostGIS class also receives the source table.
    ''' </summary>
    Private Function PerformPostGISQuery(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String, ByVal sJFL As String) As Integer
        Dim myDB As pelrito.clsJFLtoPostGIS
        Dim iRows As Integer
        iRows = 0
        myDB = New pelrito.clsJFLtoPostGIS
        If sJFL = "" Then
            iRows = myDB.SimpleQuery(myExternalDB.sSourceFile, myExternalDB.sSourceTable, sQuery) ' execute something ad hoc just as text, function or import

        Else
            iRows = myDB.RebuildJFLfromPostGISDBquery(myExternalDB.sSourceFile, myExternalDB.sSourceTable, myExternalDB.sClass, sQuery, sJFL)
        End If
        Return iRows
    End Function

    ''' <summary>
    ''' Runs the query's stored SQL unchanged, with no parameter or placeholder expansion, against
    ''' its data source and writes the rows to the JFL, returning the row count.
    ''' </summary>
    Private Function FetchNextAssignment(ByVal clsQuery As welsaRioSourceQueries, ByVal sJFL As String) As Integer
        Dim clsDB As welsaRioSourceDefinition
        Dim clsSQLite As pelritoDBaccess
        Dim sSQL As String
        Dim sGeomType As String
        Dim iNos As Integer
        iNos = 0
        clsDB = LoadIndividualDataSource(clsQuery.sDataSource)
        clsSQLite = New pelritoDBaccess(clsDB.sSourceFile)
        sSQL = clsQuery.sQuery
        sGeomType = "WKT"
        If clsDB.sSourceGeometry.Contains(",") Then
            If clsDB.sSourceGeometry.Contains("Lat") Then
                sGeomType = "LAT,LNG"
            Else
                sGeomType = "E,N"
            End If
        End If
        iNos = clsSQLite.RebuildJFLfromDBquery(sJFL, sSQL, clsDB.sClass, sGeomType)
        Return iNos
    End Function
    ''' <summary>
    ''' Sets Sent to "Y" on the row whose key equals the given value; BuildNextAssignment passes the
    ''' fetched _FOID here.
    ''' </summary>
    Private Function SetJobIDasSent(ByVal sDataSource As String, ByVal sJobID As String) As Boolean
        Dim clsDB As welsaRioSourceDefinition
        Dim clsSQLite As pelritoDBaccess
        Dim bOK As Boolean
        clsDB = LoadIndividualDataSource(sDataSource)
        clsSQLite = New pelritoDBaccess(clsDB.sSourceFile)
        bOK = clsSQLite.UpdateSingleField(clsDB.sSourceTable, clsDB.sSourceFOID, sJobID, "Sent", "Y", True)
        Return bOK
    End Function
    ''' <summary>
    ''' Builds a job file from the next row of an assignment query. Steps: fetch into
    ''' NextAssignment.JFL, return "" if nothing came back, and take Inspector and _FOID from the
    ''' result. The file is then written to Outbox\&lt;Inspector&gt;\&lt;job id&gt;.JFL and the row
    ''' is marked sent. For data source "Gullies" and FOID "123", the job id is "Gullies-123".
    ''' </summary>
    Public Function BuildNextAssignment(ByVal sAssignmentQuery As String) As String
        Dim clsQuery As welsaRioSourceQueries
        clsQuery = LoadIndividualQuery(sAssignmentQuery)
        Dim sTempFile As String
        Dim sTempContents As String
        Dim sTempRegion As String
        Dim sJobID As String
        Dim sJOBTokenTemplate As String
        Dim sJobFile As String
        Dim sJobFOID As String
        Dim sJobFolder As String
        Dim sList As String
        sTempFile = GetTempFolder() & "\NextAssignment.JFL"
        If FetchNextAssignment(clsQuery, sTempFile) < 1 Then Return ""
        sTempContents = ReadCompleteFile(sTempFile)
        sTempRegion = ExtractJSONfield("Inspector", sTempContents)
        ' now setup a jobfile - work on the default region
        ' Make sure the user has a folder to send it into
        sJobFOID = ExtractJSONfield("_FOID", sTempContents)
        sJobFolder = GetMyDaldarixDesktopDataFolder() & "\Outbox\" & sTempRegion
        sJobID = clsQuery.sDataSource & "-" & sJobFOID
        ' create the folder if it does not exist
        sList = GetConfigSetting("AUTOASSIGNFEATURELIST")
        ' The inspector's outbox folder is created if missing, so the job file can always be
        ' written.
        System.IO.Directory.CreateDirectory(sJobFolder)
        sJOBTokenTemplate = ExportHelper.mkJobHeader(sJobID, sTempRegion)

        ' if there is a feature list add it to the header
        If sList <> "" Then
            ' The header is expected to end with "},"; dropping those two characters and
            ' re-closing turns '{...X:"1"},' into '{...X:"1",FeatureList:"A;B"},'.
            sJOBTokenTemplate = sJOBTokenTemplate.Substring(0, sJOBTokenTemplate.Length - 2) & ",FeatureList:" & Chr(34) & sList & Chr(34) & "},"
        End If
        sJobFile = sJobFolder & "\" & sJobID & ".JFL"
        WriteCompleteFile(sJobFile, sJOBTokenTemplate & System.Environment.NewLine & sTempContents)
        ' The row is marked sent only after the job file is written, so an exception while writing
        ' leaves it available for the next call.
        SetJobIDasSent(clsQuery.sDataSource, sJobFOID)
        Return sJobID
    End Function
    ''' <summary>
    ''' A query containing "||" is run as several statements on one held connection, and only the
    ''' last statement's result is returned. Any exception is shown with the failing SQL and gives
    ''' "".
    ''' </summary>
    Private Function PerformOLEDBQueryWithResults(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String) As String
        PerformOLEDBQueryWithResults = ""
        Try
            Dim myDB As pelritoDBaccess
            myDB = New pelritoDBaccess(myExternalDB.sSourceFile)
            If sQuery.Contains("||") Then
                sQuery = sQuery.Replace("||", vbTab)
                Dim sSQLs() As String
                sSQLs = sQuery.Split(vbTab)
                myDB.KeepConnect(True)

                For Each sSQL As String In sSQLs
                    If sSQL = "" Then Continue For
                    ' Each statement overwrites the result, so earlier statements in a batch are
                    ' useful only for their side effects.
                    PerformOLEDBQueryWithResults = myDB.Query(sSQL)
                Next
                myDB.KeepConnect(False)
            Else
                PerformOLEDBQueryWithResults = myDB.Query(sQuery)
            End If
        Catch ex As Exception
            ShowError("Query Errored:" & ex.Message & System.Environment.NewLine & sQuery)
            PerformOLEDBQueryWithResults = ""

        End Try

    End Function

    ''' <summary>
    ''' Splits "||" batches the same way and returns the last result; there is no Try, so exceptions
    ''' reach the caller.
    ''' </summary>
    Private Function PerformPostGISQueryWithResults(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String) As String
        Dim sReturn As String
        Dim myDB As pelritoDBaccess
        Dim myClsPostGIS As pelrito.clsJFLtoPostGIS

        sReturn = ""
        myDB = New pelritoDBaccess(myExternalDB.sSourceFile)
        myClsPostGIS = New pelrito.clsJFLtoPostGIS
        If sQuery.Contains("||") Then
            sQuery = sQuery.Replace("||", vbTab)
            Dim sSQLs() As String
            sSQLs = sQuery.Split(vbTab)
            For Each sSQL As String In sSQLs
                If sSQL = "" Then Continue For
                sReturn = myClsPostGIS.Query(myExternalDB.sSourceFile, myExternalDB.sSourceTable, sSQL)
            Next

        Else
            sReturn = myClsPostGIS.Query(myExternalDB.sSourceFile, myExternalDB.sSourceTable, sQuery)
        End If

        Return sReturn
    End Function
    ''' <summary>
    ''' Maps a date to a "Y&lt;n&gt;Q&lt;n&gt;" label from its year offset and month. October of
    ''' 2016 gives "Y2Q1", December gives "Y2Q2", and January to August fall back one year, so
    ''' January of 2016 gives "Y1Q2". Years whose offset is 0 or less give "UNK".
    ''' </summary>
    Private Function CalcPeriod(ByVal dtVisted As Date)
        Dim iYear As Integer
        Dim iMonth As Integer
        Dim sReturnPeriod As String
        sReturnPeriod = "UNK"
        iYear = dtVisted.Year - 2014
        iMonth = dtVisted.Month
        If iYear > 0 Then
            If iMonth = 9 Or iMonth = 10 Or iMonth = 11 Then
                sReturnPeriod = "Y" & iYear & "Q1"
            End If
            If iMonth = 12 Then
                sReturnPeriod = "Y" & iYear & "Q2"
            End If
            If iMonth = 1 Or iMonth = 2 Then
                sReturnPeriod = "Y" & iYear - 1 & "Q2"
            End If
            If iMonth = 3 Or iMonth = 4 Or iMonth = 5 Then
                sReturnPeriod = "Y" & iYear - 1 & "Q3"
            End If
            If iMonth = 6 Or iMonth = 7 Or iMonth = 8 Then
                sReturnPeriod = "Y" & iYear - 1 & "Q4"
            End If
        End If
        Return sReturnPeriod

    End Function
    ''' <summary>
    ''' Rewrites the JFL in place with derived fields. All lines are read into memory before the
    ''' writer opens, because opening the writer truncates the file. "AnyDefect" sets AnyDefect to
    ''' True when Gully_Trapped is "YES" or any defect field is not empty, "NONE" or "NA".
    ''' "CalcAge,&lt;field&gt;" adds Age in days and Period.
    ''' </summary>
    Private Sub InsertComboFieldIntoData(ByVal sJFL As String, ByVal sComboFunction As String)
        Dim sCase As String
        Dim sFields() As String
        Dim sCalcfield As String
        If sComboFunction = "AnyDefect" Then
            sCase = ""
            sCase = "Gully_Trapped,Gully_Defect_Lid,Gully_Defect_Pot,Gully_Defect_Blockage"
            sFields = sCase.Split(",")
            Dim sJFLData() As String
            Dim oInFile As System.IO.StreamWriter
            sJFLData = System.IO.File.ReadAllLines(sJFL)
            oInFile = New System.IO.StreamWriter(sJFL)
            For Each sJSON In sJFLData
                Dim sValue As String
                Dim sCheck As String
                sValue = ""
                For Each ssFLD In sFields
                    sCheck = ExtractJSONfield(ssFLD, sJSON)
                    If ssFLD = "Gully_Trapped" Then
                        If sCheck = "YES" Then sValue = "True"
                    Else
                        If sCheck <> "" And sCheck <> "NONE" And sCheck <> "NA" Then
                            sValue = "True"
                        End If
                    End If
                Next
                ' When no defect is found, the line is left as it was rather than getting a False
                ' value.
                If sValue <> "" Then
                    sJSON = ReplaceJSONfield("AnyDefect", sValue, sJSON)
                End If
                oInFile.WriteLine(sJSON)
            Next
            oInFile.Close()
        ElseIf sComboFunction.StartsWith("CalcAge") Then
            ' The date field name is the part after the comma, so "CalcAge,VisitDate" reads
            ' VisitDate.
            sCalcfield = getCSVField(1, sComboFunction, ",")
            Dim sJFLData() As String
            Dim oInFile As System.IO.StreamWriter
            sJFLData = System.IO.File.ReadAllLines(sJFL)
            oInFile = New System.IO.StreamWriter(sJFL)
            For Each sJSON In sJFLData
                Dim sDate As String
                Dim dtDate As Date
                Dim sAge As Integer
                Dim sPERIOD As String
                sDate = ExtractJSONfield(sCalcfield, sJSON)
                ' A missing date falls back to a fixed default date, so such lines still get an
                ' Age and a Period.
                If sDate = "" Then sDate = "01/01/2000"
                dtDate = ToDate(sDate)
                ' CInt rounds the elapsed days to the nearest whole number, with ties going to the
                ' even number.
                sAge = CInt(System.DateTime.Today.Subtract(dtDate).TotalDays)
                sJSON = ReplaceJSONfield("Age", sAge.ToString, sJSON)
                sPERIOD = CalcPeriod(dtDate)
                sJSON = ReplaceJSONfield("Period", sPERIOD, sJSON)
                oInFile.WriteLine(sJSON)
            Next
            oInFile.Close()
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on source type and returns -1 for "internal" or unknown types. When a JFL is
    ''' produced and the class has CALCULATIONFIELD set, derived fields are added to that file
    ''' afterwards; that post-processing does not change the returned count.
    ''' </summary>
    Private Function GenericPerformSourceQuery(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String, ByVal sJFL As String) As Integer
        ' this performs a generic query on any defined source
        ' used for reports and assignmenting, joining etc
        ' for OLEDB, all queryies are available
        ' for POSTGIS - we import from shapefile the folder name in the datasource path???
        ' SpatialLite - create new tables
        GenericPerformSourceQuery = -1
        If myExternalDB.sSourceType = "internal" Then
            ' do nothing
        Else
            If myExternalDB.sSourceType = "ACCESS" Then
                GenericPerformSourceQuery = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)
            Else
                If myExternalDB.sSourceType = "SQL" Then
                    GenericPerformSourceQuery = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)
                Else
                    If myExternalDB.sSourceType = "ORACLE" Then
                        GenericPerformSourceQuery = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)

                    Else
                        If myExternalDB.sSourceType = "SQLITE" Then
                            GenericPerformSourceQuery = PerformOLEDBQuery(myExternalDB, sQuery, sJFL)

                        Else
                            If myExternalDB.sSourceType = "POSTGIS" Then
                                GenericPerformSourceQuery = PerformPostGISQuery(myExternalDB, sQuery, sJFL)

                            End If
                        End If
                    End If
                End If
            End If
        End If
        Dim sComboField As String
        sComboField = GetDataSourceExtentedSetting(myExternalDB.sClass, "CALCULATIONFIELD")
        If sComboField <> "" And sJFL <> "" Then
            InsertComboFieldIntoData(sJFL, sComboField)
            Return GenericPerformSourceQuery

        End If

    End Function
    ''' <summary>
    ''' Returns the result text from the type-specific runner, or "" for "internal" and unknown
    ''' types.
    ''' </summary>
    Private Function GenericPerformQueryWithResults(ByVal myExternalDB As welsaRioSourceDefinition, ByVal sQuery As String) As String
        GenericPerformQueryWithResults = ""
        If myExternalDB.sSourceType = "ACCESS" Then
            GenericPerformQueryWithResults = PerformOLEDBQueryWithResults(myExternalDB, sQuery)
        Else
            If myExternalDB.sSourceType = "SQL" Then
                GenericPerformQueryWithResults = PerformOLEDBQueryWithResults(myExternalDB, sQuery)
            Else
                If myExternalDB.sSourceType = "ORACLE" Then
                    GenericPerformQueryWithResults = PerformOLEDBQueryWithResults(myExternalDB, sQuery)

                Else
                    If myExternalDB.sSourceType = "SQLITE" Then
                        GenericPerformQueryWithResults = PerformOLEDBQueryWithResults(myExternalDB, sQuery)

                    Else
                        If myExternalDB.sSourceType = "POSTGIS" Then
                            GenericPerformQueryWithResults = PerformPostGISQueryWithResults(myExternalDB, sQuery)

                        End If
                    End If
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Fills the screen-extent placeholders with one decimal, so an lx of 1234.56 becomes "1234.6".
    ''' </summary>
    Private Function ReplaceStandardFields(ByVal sExpandedQuery As String) As String
        sExpandedQuery = sExpandedQuery.Replace("<lx>", _rectScreen.pLL.X.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<ly>", _rectScreen.pLL.Y.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<ux>", _rectScreen.pUR.X.ToString("0.0"))
        sExpandedQuery = sExpandedQuery.Replace("<uy>", _rectScreen.pUR.Y.ToString("0.0"))
        Return sExpandedQuery
    End Function
    ''' <summary>
    ''' Doubles embedded single quotes and wraps the text in quotes, so O'Hare becomes 'O''Hare'.
    ''' </summary>
    Private Function sqlTextDelim(ByVal sText As String) As String
        Return "'" & sText.Replace("'", "''") & "'"
    End Function
    ''' <summary>
    ''' Counts rows with a NULL key and, if any exist, sets all of them to the VALIDATEFOIDFIELD
    ''' config value. That value is inserted into the SQL as it stands, so it must already be a
    ''' valid SQL literal; when the setting is empty, nothing happens.
    ''' </summary>
    Private Sub ValidateFOIDs(ByVal sSourceName As String, ByVal sSourceTable As String, ByVal sFOIDField As String)
        ' foid cant be null - linked records - must have a dummy parent and a child-offset guid
        ' for all other sources if a fixed terminator is defined in the registry setting VALIDATEFOIDFIELD
        ' all blank foids will be updated with that terminator  - normally '00'
        Dim sResults As String
        Dim iNewFOIDs As Integer
        Dim sUniqueGUID As String
        Dim sFOIDwithNoGUIDSql As String
        sUniqueGUID = GetConfigSetting("VALIDATEFOIDFIELD")
        If sUniqueGUID = "" Then
            Exit Sub
        End If
        sFOIDwithNoGUIDSql = "SELECT Count(*) FROM " & sSourceTable & " WHERE " & sFOIDField & " IS NULL"
        sResults = SimpleQueryWithResults(sSourceName, sFOIDwithNoGUIDSql)
        ' The count result is read as "name:value", and the part after ':' is parsed.
        iNewFOIDs = getCSVFieldI(1, sResults, ":")
        If iNewFOIDs > 0 Then
            Dim sUpdate As String
            sUpdate = "UPDATE " & sSourceTable & " SET " & sFOIDField & "=" & sUniqueGUID & " WHERE " & sFOIDField & " IS NULL"
            SimpleQueryWithResults(sSourceName, sUpdate)
        End If

    End Sub
    ''' <summary>
    ''' Expands a named query and runs it on its data source. &lt;FORMFIELDS&gt; becomes
    ''' "foid,geometry,*" and &lt;DATASOURCE&gt; becomes the table. Parameters either fill
    ''' &lt;name&gt; placeholders or build a WHERE clause, then the screen placeholders are filled
    ''' and FOIDs are validated. Returns -1 when the query or source is missing.
    ''' </summary>
    Public Function PerformQuery(ByVal sName As String, ByVal sParams As List(Of String), sJFL As String) As Integer
        Dim myDS As welsaRioSourceDefinition
        Dim mySQL As welsaRioSourceQueries
        Dim iPerformed As Integer
        Dim sSelectStatement As String
        Dim sTotalQuery As String

        mySQL = LoadIndividualQuery(sName)
        If mySQL Is Nothing Then Return (-1)
        If mySQL.sDataSource = "" Then
            MsgBox("No DataSource in Query")
            Return (-1)
        End If
        myDS = LoadIndividualDataSource(mySQL.sDataSource)
        If myDS Is Nothing Then
            MsgBox("No Such DataSource:" & mySQL.sDataSource)
            Return (-1)
        End If

        ' OK get the basic Query from the File
        ' Now we need to expand it based on the parameters chosen - this is either a where clause or a simple parameter
        sTotalQuery = mySQL.sQuery
        sSelectStatement = myDS.sSourceFOID & "," & myDS.sSourceGeometry & ",*"
        sTotalQuery = sTotalQuery.Replace("<FORMFIELDS>", sSelectStatement)
        ' change this to a common table name defined in the KSource file???
        sTotalQuery = sTotalQuery.Replace("<DATASOURCE>", myDS.sSourceTable)
        ' now fill the parameters
        If sParams.Count > 0 Then
            ' The WHERE test ignores case and matches anywhere in the text, including inside a
            ' column name or string.
            If sTotalQuery.ToUpper.Contains("WHERE") Then
                For Each sParam In sParams
                    ' In this branch values are substituted raw with no quoting, so a placeholder
                    ' inside quotes in the stored SQL must supply its own.
                    sTotalQuery = sTotalQuery.Replace("<" & getCSVField(0, sParam, ":") & ">", getCSVField(1, sParam, ":"))
                Next
            Else
                sTotalQuery = sTotalQuery & " WHERE "
                Dim iCnt As Integer
                Dim sPar As String
                iCnt = 0
                For Each sParam In sParams
                    sPar = getCSVField(1, sParam, ":")
                    ' Operator values are split at the first space, so "Age:> 30" gives Age>'30';
                    ' other values give name='value'. Conditions are joined with AND, so
                    ' ["Area:North","Age:> 30"] becomes " WHERE Area='North' AND Age>'30'".
                    If sPar.StartsWith(">") Or sPar.StartsWith("<") Then
                        ' assume for now a single part operator that takes from :
                        sTotalQuery = sTotalQuery & getCSVField(0, sParam, ":") & getCSVField(0, sPar, " ") & sqlTextDelim(getCSVField(1, sPar, " "))

                    Else
                        sTotalQuery = sTotalQuery & getCSVField(0, sParam, ":") & "=" & sqlTextDelim(getCSVField(1, sParam, ":"))

                    End If
                    If iCnt < (sParams.Count - 1) Then
                        sTotalQuery = sTotalQuery & " AND "
                    End If
                    iCnt = iCnt + 1
                Next
            End If

        End If
        ' is there any standard replacement needed
        If sTotalQuery.Contains("<lx>") Then
            sTotalQuery = ReplaceStandardFields(sTotalQuery)

        End If
        ' NULL keys are filled before every named query, so results never include rows with a
        ' missing FOID once VALIDATEFOIDFIELD is set.
        ValidateFOIDs(myDS.sClass, myDS.sSourceTable, myDS.sSourceFOID)
        iPerformed = GenericPerformSourceQuery(myDS, sTotalQuery, sJFL)
        ' now export the details into a JFL file
        Return iPerformed

    End Function
    ''' <summary>
    ''' Runs SQL on a named source exactly as given, with none of PerformQuery's placeholder
    ''' expansion or FOID validation.
    ''' </summary>
    Public Function PerformQueryOnDataSource(ByVal sDataSource As String, sSQL As String, sJFL As String) As Integer
        Dim myDS As welsaRioSourceDefinition
        Dim iPerformed As Integer
        myDS = LoadIndividualDataSource(sDataSource)
        ' now export the details into a JFL file
        iPerformed = GenericPerformSourceQuery(myDS, sSQL, sJFL)
        Return iPerformed
    End Function
    ''' <summary>
    ''' Runs a row count with no JFL output; an exception, including the one raised when the source
    ''' name is unknown, is returned as -1 with its message.
    ''' </summary>
    Public Function PerformConnectionTest(ByVal sSourceName As String, ByRef sErrorMsg As String) As Integer
        Try
            Dim myDS As welsaRioSourceDefinition
            Dim sQuery As String
            Dim iOutcome As Integer
            myDS = LoadIndividualDataSource(sSourceName)
            sQuery = "SELECT count(*) from " & myDS.sSourceTable
            iOutcome = GenericPerformSourceQuery(myDS, sQuery, "")
            Return iOutcome
        Catch ex As Exception
            sErrorMsg = ex.Message
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Rewrites the whole sources file from the list, using the key order and "}," block endings
    ''' that CompileListofCommitableFeatures parses, with flags stored as "1" or "0".
    ''' </summary>
    Private Function SaveAllSources(ByVal sListOfSources As List(Of welsaRioSourceDefinition)) As Boolean
        Dim sDefFile As String
        Dim sDefinitionsAsText As String
        Dim sSingleDefinition As String

        sDefFile = GetMyDaldarixDesktopDataFolder() & "\K-Sources.TXT"
        sDefinitionsAsText = ""
        For Each mySource In sListOfSources
            sSingleDefinition = "{" & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "CLASS:" & Chr(34) & mySource.sClass & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCETYPE:" & Chr(34) & mySource.sSourceType & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEFILE:" & Chr(34) & mySource.sSourceFile & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCETABLE:" & Chr(34) & mySource.sSourceTable & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEFOID:" & Chr(34) & mySource.sSourceFOID & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEGEOMETRY:" & Chr(34) & mySource.sSourceGeometry & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEHISTORY:" & Chr(34) & mySource.sHistoryFields & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEINSPECTION:" & Chr(34) & mySource.sLatestInspectionDetails & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition + "SOURCEAUTOPUBLISH:" & Chr(34) & IIf(mySource.bAutoPublish, "1", "0") & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition + "SOURCEISAUTOQUERY:" & Chr(34) & IIf(mySource.bIsAutoQuery, "1", "0") & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "SOURCEINSERT:" & Chr(34) & mySource.sSourceINSERT & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition + "IS3D:" & Chr(34) & IIf(mySource.bIs3d, "1", "0") & Chr(34) & "," & System.Environment.NewLine
            sSingleDefinition = sSingleDefinition & "}," & System.Environment.NewLine & System.Environment.NewLine
            sDefinitionsAsText = sDefinitionsAsText & sSingleDefinition
        Next
        WriteCompleteFile(sDefFile, sDefinitionsAsText)
        Return True
    End Function
    ''' <summary>
    ''' Loads all definitions, overwrites every one whose class matches exactly or appends a new
    ''' definition, then rewrites the file, so saving one source keeps the others.
    ''' </summary>
    Public Function SaveConnectionDetails(ByVal sClass As String, ByVal sType As String, ByVal sFile As String, ByVal sTable As String, _
                ByVal sFoidField As String, ByVal sGeomFields As String, ByVal sHistoryFields As String, _
                ByVal sLatestInspectionDetails As String, bAutoPublish As Boolean, bIsAutoQuery As Boolean, sINSERTSyntax As String, b3D As Boolean) As Boolean
        ' put all transactions with external databases here...
        ' always make sure that everyting is in terms of the original source and things that are overwritten get reset in this cache layer
        ' at this level its everything is in terms of E,N,L when passing around pointlists??
        Dim bAmending As Boolean
        Dim lisDefs As List(Of welsaRioSourceDefinition)
        Dim myConnRec As welsaRioSourceDefinition
        SaveConnectionDetails = False
        bAmending = False
        lisDefs = CompileListofCommitableFeatures()
        For Each SRC In lisDefs
            If SRC.sClass = sClass Then
                SRC.sSourceType = sType
                SRC.sSourceFile = sFile
                SRC.sSourceTable = sTable
                SRC.sSourceFOID = sFoidField
                SRC.sSourceGeometry = sGeomFields
                SRC.sHistoryFields = sHistoryFields
                SRC.sLatestInspectionDetails = sLatestInspectionDetails
                SRC.bAutoPublish = bAutoPublish
                SRC.bIsAutoQuery = bIsAutoQuery
                SRC.sSourceINSERT = sINSERTSyntax
                SRC.bIs3d = b3D
                bAmending = True
            End If
        Next
        If Not bAmending Then
            myConnRec = New welsaRioSourceDefinition(sClass)
            myConnRec.sSourceType = sType
            myConnRec.sSourceFile = sFile
            myConnRec.sSourceTable = sTable
            myConnRec.sSourceFOID = sFoidField
            myConnRec.sSourceGeometry = sGeomFields
            myConnRec.sHistoryFields = sHistoryFields
            myConnRec.sSourceINSERT = sINSERTSyntax
            myConnRec.sLatestInspectionDetails = sLatestInspectionDetails
            myConnRec.bAutoPublish = bAutoPublish
            myConnRec.bIsAutoQuery = bIsAutoQuery
            myConnRec.bIs3d = b3D
            lisDefs.Add(myConnRec)
        End If
        If Not SaveAllSources(lisDefs) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Replaces &lt;TABLE&gt; and &lt;DATASOURCE&gt; with the source table and &lt;FOIDFIELD&gt;
    ''' with its key field, then runs the SQL; an unknown source returns "".
    ''' </summary>
    Public Function SimpleQueryWithResults(ByVal sSourceName As String, ByVal sSQL As String) As String
        Dim myDS As welsaRioSourceDefinition
        Dim sResults As String
        myDS = LoadIndividualDataSource(sSourceName)
        If myDS Is Nothing Then Return ""
        sSQL = sSQL.Replace("<TABLE>", myDS.sSourceTable)
        sSQL = sSQL.Replace("<DATASOURCE>", myDS.sSourceTable)
        sSQL = sSQL.Replace("<FOIDFIELD>", myDS.sSourceFOID)
        sResults = GenericPerformQueryWithResults(myDS, sSQL)
        Return sResults
    End Function
    ''' <summary>
    ''' Must be called before running queries that use the screen placeholders; otherwise they
    ''' expand to "0.0".
    ''' </summary>
    Public Sub SetScreenParameters(ByVal lx As Double, ByVal ly As Double, ByVal ux As Double, ByVal uy As Double)
        ' setup defaut screen parameters as used in expansion of queries
        _rectScreen.pLL.X = lx
        _rectScreen.pLL.Y = ly
        _rectScreen.pUR.X = ux
        _rectScreen.pUR.Y = uy
    End Sub
    ''' <summary>
    ''' True once any row commit has failed with field-level errors since this instance was created.
    ''' </summary>
    Public Function AnyErrors() As Boolean
        Return _bSomeErrors
    End Function
End Class
