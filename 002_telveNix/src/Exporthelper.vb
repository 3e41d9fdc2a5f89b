' Collects helpers used when exporting job data to files. The photo part keeps folder and flag
' fields that ReadJPGOptions or SetKMLJPGOptions fill in, and ExpandPathToJPG then reads them to
' copy each photo and build its reference, so one of those setup calls has to come first.
' ExtractClassList counts the records in a line-per-record file by class, and LoadFormDefinition
' turns a form file's field lines into typed field definitions. The shared members build JSON
' text, choose the export folder, and look up map styling from a class's form file.
Imports System.IO
Imports pelritoUtils

Public Class ExportHelper

#Region "JPG Management"
    ''' <summary>
    ''' Until a setup call runs, both flags are False and ExpandPathToJPG returns the name
    ''' unchanged.
    ''' </summary>
    Private _sJPGTargetFolder As String = ""
    Private _sJPGSourceFolder As String = ""
    Private _bCopyJPGs As Boolean = False
    Private _bIncludePath As Boolean = False
    ''' <summary>
    ''' The returned reference and the copy are decided separately: _bIncludePath only adds the
    ''' folder prefix, and _bCopyJPGs only copies the file. For example, "a.jpg" with target
    ''' "C:\Out" and the path flag set gives "C:\Out\a.jpg".
    ''' </summary>
    Public Function ExpandPathToJPG(sJPGName As String) As String
        'if necessary, copy JPG to target folder
        Dim sJPGPathed As String = sJPGName
        If _bIncludePath Then sJPGPathed = _sJPGTargetFolder + "\" + sJPGName
        If _bCopyJPGs Then
            Dim sSourcePath As String = _sJPGSourceFolder + "\" + sJPGName
            ' A source photo that is missing is skipped without an error, and the reference is
            ' still returned.
            If System.IO.File.Exists(sSourcePath) Then
                ' Overwrite is True, so exporting again replaces a copy made earlier.
                System.IO.File.Copy(sSourcePath, _sJPGTargetFolder + "\" + sJPGName, True)
            End If
        End If
        Return sJPGPathed
    End Function
    Public Sub ReadJPGOptions(sTargetFolder As String)
        'read jpg options
        Dim sPhotoExportOption As String
        sPhotoExportOption = pelritoUtils.GetConfigSetting("EXPORTPHOTO")
        _sJPGSourceFolder = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder

        ' An empty setting counts as LIBRARY, so references point at the library images where they
        ' are and nothing is copied. Any value that is not listed leaves the copy flag and target
        ' folder as an earlier call set them.
        If sPhotoExportOption = "LIBRARY" Or sPhotoExportOption = "" Then
            _bCopyJPGs = False
            _sJPGTargetFolder = _sJPGSourceFolder
        ElseIf sPhotoExportOption = "WITHJOB" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = sTargetFolder
        ElseIf sPhotoExportOption = "SPECIFIC" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = pelritoUtils.GetConfigSetting("EXPORTPHOTOSPECIFIC")
            ' When no specific folder is configured, this falls back to PhotoStore under the data
            ' folder.
            If _sJPGTargetFolder = "" Then _sJPGTargetFolder = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\PhotoStore"
            System.IO.Directory.CreateDirectory(_sJPGTargetFolder)
        End If

        ' Only the exact value "1" turns on path prefixes, and any other value turns them off.
        If pelritoUtils.GetConfigSetting("EXPORTPHOTOPATH") = "1" Then
            _bIncludePath = True
        Else
            _bIncludePath = False
        End If
    End Sub
    ''' <summary>
    ''' For KML, every photo is copied into an "images" subfolder of the target, and bare file names
    ''' are returned.
    ''' </summary>
    Public Sub SetKMLJPGOptions(sTargetFolder As String)
        _sJPGSourceFolder = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder
        _bCopyJPGs = True
        _sJPGTargetFolder = sTargetFolder & "\images"
        System.IO.Directory.CreateDirectory(_sJPGTargetFolder)
        _bIncludePath = False
    End Sub
#End Region

#Region "Class List"
    ''' <summary>
    ''' Holds one class name with its record count. iDelCount is set to 0 here and is never changed
    ''' in this class.
    ''' </summary>
    Public Structure ClassSummaryType
        Public sClass As String
        Public iCount As Integer
        Public iDelCount As Integer
    End Structure

    Public Function ExtractClassList(sJFL As String) As List(Of ClassSummaryType)
        ExtractClassList = New List(Of ClassSummaryType)
        Dim bFlag As Boolean
        Dim cstSummary As New ClassSummaryType
        Dim sJFLLine As String
        Dim sClass As String
        Dim ix As Integer
        Dim cstWork As ClassSummaryType
        Dim sr As New StreamReader(sJFL)

        Do
            sJFLLine = sr.ReadLine
            If sJFLLine Is Nothing Then Exit Do
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sJFLLine)
            ' Lines that yield no _CLASS value are not counted.
            If sClass <> "" Then
                bFlag = False
                ' The match ignores case, and the spelling seen first is kept. For example, the
                ' sequence Pole, POLE, Tree gives [Pole 2, Tree 1], listed in order of first
                ' appearance.
                For ix = 0 To ExtractClassList.Count - 1
                    cstSummary = ExtractClassList.Item(ix)
                    If cstSummary.sClass.ToUpper = sClass.ToUpper Then
                        cstSummary.iCount += 1
                        ' ClassSummaryType is a structure, so Item returns a copy, and the new
                        ' count has to be written back.
                        ExtractClassList.Item(ix) = cstSummary
                        bFlag = True
                    End If
                Next
                If Not bFlag Then
                    cstWork = New ClassSummaryType
                    cstWork.sClass = sClass
                    cstWork.iCount = 1
                    cstWork.iDelCount = 0
                    ExtractClassList.Add(cstWork)
                End If
            End If
        Loop

        sr.Close()

    End Function
#End Region
#Region "Field List"

    Public Class FieldDefEntry
        Public Sub New(sFieldName As String, sFieldType As String, iFieldLength As Integer, iFieldDecs As Integer)
            Me.sFieldName = sFieldName
            Me.sFieldType = sFieldType
            Me.iFieldLength = iFieldLength
            Me.iFieldDecs = iFieldDecs
        End Sub
        Public sFieldName As String
        Public sFieldType As String
        Public iFieldLength As Integer
        Public iFieldDecs As Integer
    End Class

    ''' <summary>
    ''' Gives a fixed 32 whatever the line contains.
    ''' </summary>
    Private Function EstimateFieldLength(sLine As String) As Integer
        Return 32
    End Function

    ''' <summary>
    ''' The list is cleared and always starts with _FOID and _EDITTED, even when the form file does
    ''' not exist.
    ''' </summary>
    Public Sub LoadFormDefinition(sClass As String, myATP As List(Of FieldDefEntry))
        Dim sFORFilePath As String = pelritoUtils.GetFormFilePath(sClass)
        myATP.Clear()
        myATP.Add(New FieldDefEntry("_FOID", "C", 32, 0))
        myATP.Add(New FieldDefEntry("_EDITTED", "C", 20, 0))
        If System.IO.File.Exists(sFORFilePath) Then
            Dim sFieldName As String
            Dim sFieldType As String
            Dim iFieldLength As Integer
            Dim iFieldDecs As Integer
            Dim sLine As String = ""
            Dim sr As New StreamReader(sFORFilePath)
            sFieldName = ""
            iFieldDecs = 0
            Do
                sLine = sr.ReadLine
                If sLine Is Nothing Then Exit Do
                sFieldName = ExtractJSONfield("FieldName", sLine)
                If sFieldName <> "" Then
                    iFieldDecs = 0
                    sFieldType = ExtractJSONfield("FieldType", sLine)
                    iFieldLength = ToInt(ExtractJSONfield("FieldLength", sLine))
                    ' Photo and Sketch become C 99, and Numeric becomes N with its decimals.
                    ' Date/Time becomes C 20, or D 10 when its default is !DE or !D. Any other
                    ' type text is kept as it stands.
                    If (sFieldType = "Photo" Or sFieldType = "Sketch") Then
                        sFieldType = "C"
                        iFieldLength = 99
                    ElseIf sFieldType = "Numeric" Then
                        sFieldType = "N"
                        iFieldDecs = ToInt(ExtractJSONfield("FieldDecimals", sLine))
                    ElseIf sFieldType = "Date/Time" Then
                        sFieldType = "C"
                        iFieldLength = 20
                        If ExtractJSONfield("Default", sLine) = "!DE" Or ExtractJSONfield("Default", sLine) = "!D" Then
                            sFieldType = "D"
                            iFieldLength = 10
                        End If
                    End If
                    ' A length of zero, such as a Numeric field with no FieldLength, is replaced
                    ' by the estimate of 32.
                    If iFieldLength = 0 Then iFieldLength = EstimateFieldLength(sLine)
                    myATP.Add(New FieldDefEntry(sFieldName, sFieldType, iFieldLength, iFieldDecs))
                End If
            Loop
            sr.Close()
        End If
    End Sub

#End Region
#Region "JSON Helpers"
    ''' <summary>
    ''' The placeholders in the template are replaced with the job name, the user and the current
    ''' date and time. The result ends with a comma so the caller can append it ahead of further
    ''' entries.
    ''' </summary>
    Public Shared Function mkJobHeader(ByVal sJobName As String, ByVal sUser As String) As String
        mkJobHeader = "{Name:""!JOB"",User:""!USER"",DateCreated:""!DATE"",TimeCreated:""!TIME""},"
        mkJobHeader = mkJobHeader.Replace("!JOB", sJobName)
        mkJobHeader = mkJobHeader.Replace("!USER", sUser)
        mkJobHeader = mkJobHeader.Replace("!DATE", pelritoUtils.StandardDate(Now, False))
        mkJobHeader = mkJobHeader.Replace("!TIME", Now.ToString("HH:mm"))
    End Function
    ''' <summary>
    ''' The configured folder is used, or Exports under the data folder when none is set. The folder
    ''' is created before it is returned.
    ''' </summary>
    Public Shared Function GetExportFolder() As String
        GetExportFolder = pelritoUtils.GetConfigSetting("EXPORTSPECIFIEDFOLDER")
        If GetExportFolder = "" Then GetExportFolder = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\Exports"
        System.IO.Directory.CreateDirectory(GetExportFolder)
    End Function
    Public Shared Function FindAppropiateStyle(ByVal sClass As String) As String
        ' These static locals are shared by every caller. The form file is read again only when
        ' the class differs from the previous call, so alternating between classes rereads it each
        ' time.
        Static sFRMContent As String = ""
        Static sClassPreviouslyChecked As String = ""
        If sClassPreviouslyChecked <> sClass Then
            Dim sFRMFilePath As String = GetFormFilePath(sClass)
            If Not System.IO.File.Exists(sFRMFilePath) Then
                sClassPreviouslyChecked = sClass
                sFRMContent = ""
                Return "Yellow,1"
            End If
            sFRMContent = pelritoUtils.ReadCompleteFile(sFRMFilePath)
            sClassPreviouslyChecked = sClass
        End If
        FindAppropiateStyle = pelritoUtils.ExtractJSONfield("FeatureStyling", sFRMContent)
        If FindAppropiateStyle = "" Then FindAppropiateStyle = "Yellow,1"
        Dim AnnoValue As String = pelritoUtils.ExtractJSONfield("MapAnno", sFRMContent)
        ' A positive MapAnno value is appended. For example, styling "Red,2" with MapAnno "3"
        ' gives "Red,2,3".
        If ToInt(AnnoValue) > 0 Then FindAppropiateStyle = FindAppropiateStyle & "," & AnnoValue
    End Function
    Public Shared Function FindAppropiateStyle(ByVal sClass As String, ByRef sStyleIncExc As String) As String
        ' The class's style; sStyleIncExc stays as the caller set it.
        FindAppropiateStyle = FindAppropiateStyle(sClass)
    End Function
    Public Shared Sub RestyleOnAttribute(ByRef sJSON As String, ByVal sStyleIncExc As String, ByVal sClass As String)
        ' sStyleIncExc "Field;VALUE=Style;...": a feature whose field holds one of the listed
        ' values takes that value's style in place of the class style.
        Dim sValue As String = pelritoUtils.ExtractJSONfield(getCSVField(0, sStyleIncExc, ";"), sJSON)
        Dim sRules() As String = sStyleIncExc.Split(";"c)
        For i As Integer = 1 To sRules.Length - 1
            ' The comparison is exact and case-sensitive. When several rules match, the last one
            ' wins, and when none match, sJSON is left unchanged.
            If getCSVField(0, sRules(i), "=") = sValue Then sJSON = pelritoUtils.ReplaceJSONfield("_STYLE", getCSVField(1, sRules(i), "="), sJSON)
        Next
    End Sub
    ''' <summary>
    ''' The field name is left unquoted and the value is quoted exactly as given. For example,
    ''' ("Name","A") gives Name:"A".
    ''' </summary>
    Public Shared Function mkJSONpair(ByVal sField As String, ByVal sValue As String) As String
        mkJSONpair = sField & ":""" & sValue & """"
    End Function
#End Region
End Class
