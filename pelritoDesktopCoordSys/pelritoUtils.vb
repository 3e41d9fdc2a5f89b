''' <summary>
''' Shared helpers: files, the user's Daldarix folders and settings files, the one-line JSON
''' records of job files (JFL) and the delimited fields used throughout the suite.
''' </summary>
Public Module pelritoUtils

#Region "Files"
    ''' <summary>Appends sText and a new line; the file is created if missing.</summary>
    Public Function AppendToFile(ByVal sFile As String, ByVal sText As String) As Boolean
        Try
            IO.File.AppendAllText(sFile, sText & Environment.NewLine)
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("AppendToFile " & sFile & ":" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Copies over any existing target; False when the copy fails.</summary>
    Public Function CopyFile(ByVal sSource As String, ByVal sTarget As String) As Boolean
        Try
            IO.File.Copy(sSource, sTarget, True)
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("CopyFile " & sSource & ":" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A file that is already absent counts as deleted. Delete errors are swallowed, and success is
    ''' judged by whether the file still exists.
    ''' </summary>
    Public Function DeleteFile(ByVal sTarget As String) As Boolean
        If Not IO.File.Exists(sTarget) Then Return True
        Try
            IO.File.Delete(sTarget)
        Catch
        End Try
        Return Not IO.File.Exists(sTarget)
    End Function

    ''' <summary>
    ''' Deletes the files of sFolder that fit sWild. A missing folder counts as success; the loop
    ''' goes on after a failure and returns False if any delete failed.
    ''' </summary>
    Public Function DeleteFiles(ByVal sFolder As String, ByVal sWild As String) As Boolean
        Dim bOK As Boolean = True
        If Not IO.Directory.Exists(sFolder) Then Return True
        For Each sFile As String In IO.Directory.GetFiles(sFolder, sWild)
            If Not DeleteFile(sFile) Then bOK = False
        Next
        Return bOK
    End Function

    ''' <summary>The lines of a file; an empty list when the file is missing.</summary>
    Public Function ReadAllLines(ByVal sFile As String) As List(Of String)
        If Not IO.File.Exists(sFile) Then Return New List(Of String)
        Return New List(Of String)(IO.File.ReadAllLines(sFile))
    End Function

    ''' <summary>The whole text of a file; "" when the file is missing or unreadable.</summary>
    Public Function ReadCompleteFile(ByVal sFile As String) As String
        Try
            If Not IO.File.Exists(sFile) Then Return ""
            Return IO.File.ReadAllText(sFile)
        Catch ex As Exception
            Console.Error.WriteLine("ReadCompleteFile " & sFile & ":" & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>Writes sText as the whole file (replacing it).</summary>
    Public Function WriteCompleteFile(ByVal sFile As String, ByVal sText As String) As Boolean
        Try
            IO.File.WriteAllText(sFile, sText)
            Return True
        Catch ex As Exception
            Console.Error.WriteLine("WriteCompleteFile " & sFile & ":" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Size in bytes; 0 when the file is missing.</summary>
    Public Function GetFileLength(ByVal sFile As String) As Long
        If Not IO.File.Exists(sFile) Then Return 0
        Return New IO.FileInfo(sFile).Length
    End Function

    ''' <summary>Loads a picture into memory so that the file stays free to be overwritten.</summary>
    Public Function LoadImageFromFileNoLocking(ByVal sFile As String) As Drawing.Bitmap
        Dim ms As IO.MemoryStream
        Dim bmp As Drawing.Bitmap
        Dim bmpCopy As Drawing.Bitmap
        ms = New IO.MemoryStream(IO.File.ReadAllBytes(sFile))
        bmp = New Drawing.Bitmap(ms)
        bmpCopy = New Drawing.Bitmap(bmp)
        bmp.Dispose()
        ms.Close()
        Return bmpCopy
    End Function
#End Region

#Region "Folders"
    Private Function GetFolder(ByVal sFolder As String) As String
        If Not IO.Directory.Exists(sFolder) Then IO.Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function

    ''' <summary>
    ''' (home)\Daldarix, where home is the user profile ($HOME under Mono): Resources\, K-Config.TXT,
    ''' K-Queries.TXT, K-Overlay.txt, K-DXFannotation.txt. Created when missing.
    ''' </summary>
    Public Function GetMyDaldarixFolder() As String
        Return GetFolder(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Daldarix"))
    End Function

    ''' <summary>(home)\Daldarix\DesktopData: K-Sources.TXT, K-DB.sqlite, LiveView\ ...</summary>
    Public Function GetMyDaldarixDesktopDataFolder() As String
        Return GetFolder(GetMyDaldarixFolder() & "\DesktopData")
    End Function

    Public Function GetMyDaldarixDesktopImageLibraryFolder() As String
        Return GetFolder(GetMyDaldarixFolder() & "\ImageLibrary")
    End Function

    Public Function getMyDaldarixFormsFolder() As String
        Return GetFolder(GetMyDaldarixFolder() & "\Forms")
    End Function

    Public Function GetTempFolder() As String
        Return GetFolder(GetMyDaldarixFolder() & "\Temp")
    End Function

    ''' <summary>
    ''' The form definition of a class: Forms\(class).FRM, one {FieldName:"..",FieldType:".."},
    ''' line per field (as ConvertCSVtoFormDefinition writes them).
    ''' </summary>
    Public Function GetFormFilePath(ByVal sClass As String) As String
        Return getMyDaldarixFormsFolder() & "\" & sClass & ".FRM"
    End Function
#End Region

#Region "Settings"
    Private Function ConfigFile() As String
        Return GetMyDaldarixFolder() & "\K-Config.TXT"
    End Function

    ''' <summary>
    ''' The value of a KEY=VALUE line of sFile (keys match ignoring case; the first line wins).
    ''' iField -1 gives the whole value, 0 or more gives that comma-separated part of it.
    ''' A missing file, key or part gives "".
    ''' </summary>
    Public Function GetSetting(ByVal sKey As String, ByVal sFile As String, ByVal iField As Integer) As String
        Dim sValue As String
        For Each sLine As String In ReadAllLines(sFile)
            If isSettingLine(sLine, sKey) Then
                sValue = sLine.Substring(sLine.IndexOf("=") + 1).Trim
                If iField < 0 Then Return sValue
                Return getCSVField(iField, sValue, ",").Trim
            End If
        Next
        Return ""
    End Function

    ' True when sLine is the KEY=VALUE line of sKey (keys match ignoring case)
    Private Function isSettingLine(ByVal sLine As String, ByVal sKey As String) As Boolean
        Dim iPos As Integer = sLine.IndexOf("=")
        If iPos < 1 Then Return False
        Return sLine.Substring(0, iPos).Trim.ToUpper = sKey.Trim.ToUpper
    End Function

    ''' <summary>A setting of K-Config.TXT (in the Daldarix folder); "" when not set.</summary>
    Public Function GetConfigSetting(ByVal sKey As String) As String
        Return GetSetting(sKey, ConfigFile(), -1)
    End Function

    ''' <summary>Sets KEY=VALUE in K-Config.TXT, replacing the key's line or adding one.</summary>
    Public Function SetConfigSetting(ByVal sKey As String, ByVal sValue As String) As Boolean
        Dim sLines As List(Of String)
        Dim bFound As Boolean = False
        sLines = ReadAllLines(ConfigFile())
        For i As Integer = 0 To sLines.Count - 1
            If isSettingLine(sLines(i), sKey) Then
                sLines(i) = sKey & "=" & sValue
                bFound = True
                Exit For
            End If
        Next
        If Not bFound Then sLines.Add(sKey & "=" & sValue)
        Return WriteCompleteFile(ConfigFile(), String.Join(Environment.NewLine, sLines) & Environment.NewLine)
    End Function

    ''' <summary>
    ''' A per-class setting of the data sources: the line (class)-(key)=VALUE of
    ''' DesktopData\K-SourceSettings.TXT, e.g. Trees-ANYAUXFIELDS=1 or Trees-Height-AUXFIELD=tblAux,FOID.
    ''' </summary>
    Public Function GetDataSourceExtentedSetting(ByVal sClass As String, ByVal sKey As String) As String
        Return GetSetting(sClass & "-" & sKey, GetMyDaldarixDesktopDataFolder() & "\K-SourceSettings.TXT", -1)
    End Function
#End Region

#Region "JSON records"
    ' The position just after name:" in sJSON, or -1. The name must start the record or follow
    ' "{", "," or white space, so Name does not match inside SiteName.
    Private Function FindJSONvalue(ByVal sName As String, ByVal sJSON As String) As Integer
        Dim sTag As String = sName & ":"""
        Dim iPos As Integer = sJSON.IndexOf(sTag)
        Do While iPos >= 0
            If iPos = 0 Then Return iPos + sTag.Length
            If ("{, " & ControlChars.Tab & ControlChars.Cr & ControlChars.Lf).IndexOf(sJSON(iPos - 1)) >= 0 Then
                Return iPos + sTag.Length
            End If
            iPos = sJSON.IndexOf(sTag, iPos + 1)
        Loop
        Return -1
    End Function

    ' The closing quote of a value starting at iStart: the first quote followed by ",", "}",
    ' a line end or the end of the text.
    Private Function FindJSONvalueEnd(ByVal sJSON As String, ByVal iStart As Integer) As Integer
        Dim iPos As Integer = sJSON.IndexOf("""", iStart)
        Do While iPos >= 0
            If iPos = sJSON.Length - 1 Then Return iPos
            If (",}" & ControlChars.Cr & ControlChars.Lf).IndexOf(sJSON(iPos + 1)) >= 0 Then Return iPos
            iPos = sJSON.IndexOf("""", iPos + 1)
        Loop
        Return sJSON.Length
    End Function

    ''' <summary>
    ''' The value of name:"value" in a record such as {_CLASS:"Pole",_FOID:"123",_GEOM:"POINT(1 2)"},
    ''' (names match case-sensitively; the first match wins, also in a multi-line text).
    ''' A missing field gives "".
    ''' </summary>
    Public Function ExtractJSONfield(ByVal sName As String, ByVal sJSON As String) As String
        Dim iStart As Integer
        If sJSON Is Nothing Or sName = "" Then Return ""
        iStart = FindJSONvalue(sName, sJSON)
        If iStart < 0 Then Return ""
        Return sJSON.Substring(iStart, FindJSONvalueEnd(sJSON, iStart) - iStart)
    End Function

    ''' <summary>The field names of a record, in order.</summary>
    Public Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Dim lNames As New List(Of String)
        Dim iPos As Integer = 0
        Dim iColon As Integer
        Dim sName As String
        If sJSON Is Nothing Then Return lNames
        Do
            iColon = sJSON.IndexOf(":""", iPos)
            If iColon < 0 Then Exit Do
            sName = sJSON.Substring(iPos, iColon - iPos).Trim(" "c, "{"c, ","c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
            If sName <> "" Then lNames.Add(sName)
            iPos = FindJSONvalueEnd(sJSON, iColon + 2) + 1
        Loop While iPos < sJSON.Length
        Return lNames
    End Function

    ''' <summary>
    ''' Sets the value of a field; a missing field is added at the end of the record (before the
    ''' closing "}").
    ''' </summary>
    Public Function ReplaceJSONfield(ByVal sName As String, ByVal sValue As String, ByVal sJSON As String) As String
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim sSep As String
        iStart = FindJSONvalue(sName, sJSON)
        If iStart >= 0 Then
            iEnd = FindJSONvalueEnd(sJSON, iStart)
            Return sJSON.Substring(0, iStart) & sValue & sJSON.Substring(iEnd)
        End If
        iEnd = sJSON.LastIndexOf("}")
        If iEnd < 0 Then Return sJSON & "," & mkJSONpair(sName, sValue)
        'a record ending ",}" has its comma already
        sSep = IIf(sJSON.Substring(0, iEnd).EndsWith(","), "", ",")
        Return sJSON.Substring(0, iEnd) & sSep & mkJSONpair(sName, sValue) & sJSON.Substring(iEnd)
    End Function

    ''' <summary>mkJSONpair("Name","x") gives Name:"x".</summary>
    Public Function mkJSONpair(ByVal sField As String, ByVal sValue As String) As String
        Return sField & ":""" & sValue & """"
    End Function
#End Region

#Region "Fields and values"
    ''' <summary>
    ''' Field iField (0 based) of sLine split at sDelim, e.g. getCSVField(1,"E,N",",") gives "N".
    ''' No quote handling; a field past the end gives "".
    ''' </summary>
    Public Function getCSVField(ByVal iField As Integer, ByVal sLine As String, ByVal sDelim As String) As String
        Dim sFields() As String
        If sLine Is Nothing Or iField < 0 Then Return ""
        sFields = sLine.Split(New String() {sDelim}, StringSplitOptions.None)
        If iField >= sFields.Length Then Return ""
        Return sFields(iField)
    End Function

    ''' <summary>getCSVField as an Integer (0 when not a number).</summary>
    Public Function getCSVFieldI(ByVal iField As Integer, ByVal sLine As String, ByVal sDelim As String) As Integer
        Return ToInt(getCSVField(iField, sLine, sDelim))
    End Function

    ''' <summary>getCSVField as a Double (0 when not a number).</summary>
    Public Function getCSVFieldN(ByVal iField As Integer, ByVal sLine As String, ByVal sDelim As String) As Double
        Return ToDouble(getCSVField(iField, sLine, sDelim))
    End Function

    ''' <summary>How many times sChar occurs in sText.</summary>
    Public Function getCharCount(ByVal sText As String, ByVal sChar As String) As Integer
        If sText Is Nothing Or sChar = "" Then Return 0
        Return (sText.Length - sText.Replace(sChar, "").Length) \ sChar.Length
    End Function

    ''' <summary>A whole number from text; a decimal is cut to its whole part; bad text gives 0.</summary>
    Public Function ToInt(ByVal sValue As String) As Integer
        Dim iValue As Integer
        Dim dValue As Double
        If sValue Is Nothing Then Return 0
        If Integer.TryParse(sValue.Trim, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, iValue) Then Return iValue
        dValue = ToDouble(sValue)
        If dValue > Integer.MaxValue Or dValue < Integer.MinValue Then Return 0
        Return CInt(Math.Truncate(dValue))
    End Function

    ''' <summary>A number from text with a dot for decimals; bad text gives 0.</summary>
    Public Function ToDouble(ByVal sValue As String) As Double
        Dim dValue As Double
        If sValue Is Nothing Then Return 0
        If Double.TryParse(sValue.Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then Return dValue
        Return 0
    End Function

    ''' <summary>
    ''' A date from "dd/MM/yyyy" (optionally with " HH:mm:ss") or "yyyy-MM-dd"; bad text gives
    ''' Date.MinValue.
    ''' </summary>
    Public Function ToDate(ByVal sValue As String) As Date
        Dim dtValue As Date
        Dim sFormats() As String = {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy", "d/M/yyyy", "d/M/yyyy H:mm:ss", "d/M/yyyy H:mm", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"}
        If sValue Is Nothing Then Return Date.MinValue
        If Date.TryParseExact(sValue.Trim, sFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtValue) Then Return dtValue
        Return Date.MinValue
    End Function

    ''' <summary>"dd/MM/yyyy", or "dd/MM/yyyy HH:mm:ss" with the time.</summary>
    Public Function StandardDate(ByVal dtDate As Date, ByVal bWithTime As Boolean) As String
        If bWithTime Then Return dtDate.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Return dtDate.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date fit for a file name, e.g. 15Dec2026.</summary>
    Public Function ShortReadableDate(ByVal dtDate As Date) As String
        Return dtDate.ToString("ddMMMyyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Text as an SQL string literal: quotes are doubled, O'Neil gives 'O''Neil'.</summary>
    Public Function sqlTextDelim(ByVal sText As String) As String
        If sText Is Nothing Then sText = ""
        Return "'" & sText.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' The first FOID for the records of one import: the time as yyMMddHHmmss followed by five
    ''' digits, so each record of the import (counting up from here) gets its own FOID.
    ''' </summary>
    Public Function GenerateStartingFOID() As Long
        Return CLng(Date.Now.ToString("yyMMddHHmmss")) * 100000
    End Function

    ''' <summary>A colour from its name ("Red", "Yellow"); an unknown name gives black.</summary>
    Public Function GetColorFromName(ByVal sName As String) As Drawing.Color
        Dim cColor As Drawing.Color
        If sName Is Nothing Then Return Drawing.Color.Black
        cColor = Drawing.Color.FromName(sName.Trim)
        If Not cColor.IsKnownColor Then Return Drawing.Color.Black
        Return cColor
    End Function
#End Region

#Region "User interface"
    ''' <summary>
    ''' Writes the error to the console and shows it in a message box when the program has a form
    ''' open (so unattended runs and tests are not stopped by a dialog).
    ''' </summary>
    Public Sub ShowError(ByVal sMsg As String)
        Console.Error.WriteLine("ERROR:" & sMsg)
        If Environment.UserInteractive And Application.OpenForms.Count > 0 Then
            MsgBox(sMsg, MsgBoxStyle.Exclamation, "Error")
        End If
    End Sub

    ''' <summary>Waits, keeping the forms responsive.</summary>
    Public Sub pauseForSecs(ByVal dSecs As Double)
        Dim dtEnd As Date = Date.Now.AddSeconds(dSecs)
        Do While Date.Now < dtEnd
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' True when the console is ELTAREL's: COMPANY=ELTAREL in K-Config.TXT (the same COMPANY
    ''' setting the commit code reads for its company-specific steps).
    ''' </summary>
    Public Function isELTARELConsole() As Boolean
        Return GetConfigSetting("COMPANY").ToUpper = "ELTAREL"
    End Function

    ''' <summary>The highlight colour of the company's buttons.</summary>
    Public Function GetHeroColor() As Drawing.Color
        Return Drawing.Color.Orange
    End Function
#End Region
End Module
