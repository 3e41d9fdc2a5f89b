Namespace Global.pelrito
    ''' <summary>
    ''' Commits a JFL's records of one class into a table of an ESRI map document (through the
    ''' map document stand-in of stubs/ArcGIS): the row with the record's FOID is updated, or a
    ''' row added when there is none. Only the fields that the table has are written; the
    ''' geometry goes into its SHAPE field as 2D WKT.
    ''' </summary>
    Public Class clsJFLtoMXD
        Public Function ConvertJFLtoMXD(ByVal sJFL As String, ByVal sMXDFile As String, ByVal sClass As String, ByVal sTable As String) As Integer
            Dim myTable As MapStandIn.MapTable
            Dim myRow As MapStandIn.MapRow
            Dim sFOIDField As String
            Dim sShapeField As String
            Dim sFOID As String
            Dim sField As String
            Dim iCommits As Integer = 0
            Try
                myTable = New MapStandIn.MapDocument(sMXDFile).OpenTable(sTable)
                If myTable Is Nothing Then
                    clsJFLtoPostGIS.AddLogEntry("Errors Committing " & sClass & ":No table " & sTable & " in " & sMXDFile)
                    Return -1
                End If
                sFOIDField = myTable.FindField("FOID")
                sShapeField = myTable.FindField("SHAPE")
                For Each sLine As String In ReadAllLines(sJFL)
                    If Not clsJFLtoPostGIS.isRecordToCommit(sLine, sClass) Then Continue For
                    sFOID = ExtractJSONfield("_FOID", sLine)
                    myRow = myTable.FindRow(sFOIDField, sFOID)
                    If myRow Is Nothing Then
                        myRow = myTable.AddRow()
                        myRow.Value(sFOIDField) = sFOID
                    End If
                    If sShapeField <> "" And ExtractJSONfield("_GEOM", sLine) <> "" Then
                        myRow.Value(sShapeField) = To2D(ExtractJSONfield("_GEOM", sLine))
                    End If
                    For Each fld As String In ExtractJSONFieldNames(sLine)
                        sField = myTable.FindField(fld)
                        If fld.StartsWith("_") Or sField = "" Or sField = sFOIDField Or sField = sShapeField Then Continue For
                        ' lookups are held as value|description: the value is committed
                        myRow.Value(sField) = getCSVField(0, ExtractJSONfield(fld, sLine), "|")
                    Next
                    iCommits = iCommits + 1
                Next
                myTable.Save()
            Catch ex As Exception
                clsJFLtoPostGIS.AddLogEntry("Errors Committing " & sClass & " to " & sMXDFile & ":" & ex.Message)
                Return -1
            End Try
            Return iCommits
        End Function
    End Class
End Namespace
