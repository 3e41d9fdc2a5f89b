' STAND-IN for the ArcGIS host program (not rebuilt here): a plain map document whose tables
' are text files, with only the members that pelrito.clsJFLtoMXD calls.
' A map document (.mxd) is a text file naming its tables, one a line ("#" starts a comment).
' Table T is the file T.txt beside the .mxd: a first line of tab-separated field names, then one
' tab-separated row a line. The geometry of a row is WKT text in its SHAPE field.
Public Class MapDocument
    Private _sFile As String
    Private _sTables As New List(Of String)

    ''' <summary>Opens the map document; a missing file throws.</summary>
    Public Sub New(ByVal sFile As String)
        _sFile = sFile
        For Each sLine As String In IO.File.ReadAllLines(sFile)
            If sLine.Trim <> "" And Not sLine.Trim.StartsWith("#") Then _sTables.Add(sLine.Trim)
        Next
    End Sub

    ''' <summary>The named table of the document (name ignoring case); Nothing when it has none.</summary>
    Public Function OpenTable(ByVal sName As String) As MapTable
        For Each sTable As String In _sTables
            If sTable.ToUpper = sName.ToUpper Then
                Return New MapTable(IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(_sFile)), sTable & ".txt"))
            End If
        Next
        Return Nothing
    End Function
End Class

Public Class MapTable
    Private _sFile As String
    Private _sFields As New List(Of String)
    Private _lRows As New List(Of MapRow)

    Friend Sub New(ByVal sFile As String)
        Dim sLines() As String
        _sFile = sFile
        sLines = IO.File.ReadAllLines(sFile)
        If sLines.Length > 0 Then _sFields.AddRange(sLines(0).Split(ControlChars.Tab))
        For i As Integer = 1 To sLines.Length - 1
            If sLines(i) <> "" Then _lRows.Add(New MapRow(Me, sLines(i).Split(ControlChars.Tab)))
        Next
    End Sub

    ''' <summary>The table's own name of a field (matched ignoring case); "" when it has no such field.</summary>
    Public Function FindField(ByVal sName As String) As String
        For Each sField As String In _sFields
            If sField.ToUpper = sName.ToUpper Then Return sField
        Next
        Return ""
    End Function

    ''' <summary>The first row whose field holds the value; Nothing when none does.</summary>
    Public Function FindRow(ByVal sField As String, ByVal sValue As String) As MapRow
        For Each myRow As MapRow In _lRows
            If myRow.Value(sField) = sValue Then Return myRow
        Next
        Return Nothing
    End Function

    ''' <summary>A new empty row at the end of the table.</summary>
    Public Function AddRow() As MapRow
        Dim myRow As New MapRow(Me, New String() {})
        _lRows.Add(myRow)
        Return myRow
    End Function

    ''' <summary>Writes the table back to its file.</summary>
    Public Sub Save()
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine(String.Join(ControlChars.Tab, _sFields))
        For Each myRow As MapRow In _lRows
            sb.AppendLine(String.Join(ControlChars.Tab, myRow.sValues))
        Next
        IO.File.WriteAllText(_sFile, sb.ToString)
    End Sub

    Friend Function FieldIndex(ByVal sName As String) As Integer
        Return _sFields.IndexOf(FindField(sName))
    End Function

    Friend ReadOnly Property FieldCount As Integer
        Get
            Return _sFields.Count
        End Get
    End Property
End Class

Public Class MapRow
    Private _myTable As MapTable
    Friend sValues() As String

    Friend Sub New(ByVal myTable As MapTable, ByVal sRowValues() As String)
        _myTable = myTable
        sValues = sRowValues
        ReDim Preserve sValues(myTable.FieldCount - 1)
        For i As Integer = 0 To sValues.Length - 1
            If sValues(i) Is Nothing Then sValues(i) = ""
        Next
    End Sub

    ''' <summary>A field's value; setting a field the table lacks fails at the index. Tabs and line ends become spaces.</summary>
    Public Property Value(ByVal sField As String) As String
        Get
            Dim i As Integer = _myTable.FieldIndex(sField)
            If i < 0 Then Return ""
            Return sValues(i)
        End Get
        Set(ByVal sNewValue As String)
            Dim i As Integer = _myTable.FieldIndex(sField)
            sValues(i) = sNewValue.Replace(ControlChars.Tab, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ")
        End Set
    End Property
End Class
