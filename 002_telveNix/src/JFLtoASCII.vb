' Converts job files, which hold one JSON feature record per line with _CLASS, _FOID, _GEOM and
' usually _STYLE plus attribute pairs, to and from CSV, MID/MIF, DXF, KML/KMZ, HTML, a
' fixed-column survey CSV and form-definition files. It also imports GPS logs, GPX tracks and a
' line-based XML export. Exporters read the job file with a StreamReader, mostly take the class
' list from ExportHelper.ExtractClassList and rewind the stream once per class, so each class
' forms its own block or file; each line then goes to a per-record helper that builds the output
' text. Importers write ExportHelper.mkJobHeader first and number records from
' GenerateStartingFOID when the source gives no FOID. Instance fields carry state between calls:
' the delimiter and hyperlink flag set by CSV export, the DXF layering mode, text height and
' linewalking flag, and the default class, FOID field and warning used by imports.
Imports System.IO

Public Class JFLtoASCII

    ''' <summary>
    ''' Raised through AddProgress when the CSV, MID/MIF or DXF import fails inside its Try block;
    ''' the message text names the source file as locked.
    ''' </summary>
    Public Event eProgress(sMSG As String)

    ''' <summary>
    ''' Holds the JPG path options that ReadJPGOptions or SetKMLJPGOptions load before an export, so
    ''' ExpandPathToJPG in the per-record helpers depends on that call having run first for the
    ''' current output folder.
    ''' </summary>
    Dim _myExportHelper As ExportHelper = New ExportHelper
    ''' <summary>
    ''' Switched on only by ConvertJFLtoCSV when bExcel is set, and nothing in this class switches
    ''' it off, so it stays True for this instance and turns JPG values in later CSV exports into
    ''' hyperlink formulas.
    ''' </summary>
    Dim _bEportHyperLinks As Boolean = False
    ''' <summary>
    ''' Separator for CSV and MID output and for deciding which values need quoting. ConvertJFLtoCSV
    ''' sets it to Tab for Excel output and ConvertJFLtoMIDMIF sets it back to a comma; no other
    ''' method changes it.
    ''' </summary>
    Dim _sDelimiter As String = ","
    ''' <summary>
    ''' Loaded from IMPORTCSVFOIDFIELD by ConvertCSVtoJFL and ConvertMIDMIFtoJFL; a column with this
    ''' name supplies the record FOID in place of the generated number.
    ''' </summary>
    Dim _FoidField As String 'This is the field name containing the FOID as defined for the configured project

    ''' <summary>
    ''' Class given to imported CSV records that have no _CLASS or Feature column, loaded from
    ''' IMPORTCSVFEATURE by the CSV and MID/MIF imports.
    ''' </summary>
    Dim _sDefaultClass As String
    ''' <summary>
    ''' Set by ConvertJFLtoDXF: 1 puts annotation on three shared text layers, 2 puts it on the
    ''' feature's own layer, and 3 gives three text layers per class; mkLayerName and
    ''' BuildLayersSection both read it.
    ''' </summary>
    Dim _iDXFLayeringMode As Integer

    ''' <summary>
    ''' Height of DXF annotation text and scale of point symbol blocks; ConvertJFLtoDXF reads it
    ''' from DXFTEXTHEIGHT and uses 1 when that parses as 0.
    ''' </summary>
    Dim _dDXFTextHeight As Double
    ''' <summary>
    ''' Reset at the start of each ConvertCSVtoJFL. ConvertSingleLineCSVtoJSON counts the records
    ''' left at POINT(0 0), and a non-zero total becomes the text returned by
    ''' GetAnyConversionWarning.
    ''' </summary>
    Dim _sConversionWarning As String = ""
    Dim _iNullCoordPointsEncountered As Integer = 0
    ''' <summary>
    ''' Linewalking mode for DXF export, set from DXFLINEWALKING. It changes layers and colours,
    ''' shortens FOID and class annotation, and skips data text for classes with no -DISABLED
    ''' setting. Only ConvertJFLtoDXF sets it, and only to True.
    ''' </summary>
    Dim _gLineWalking As Boolean = False

    Private Sub AddProgress(ByVal sMsg As String)
        RaiseEvent eProgress(sMsg)
    End Sub

    ''' <summary>
    ''' Builds one job-file JSON record from a CSV line, taking field names from the header. Special
    ''' columns fill the fixed keys (_FOID or the configured FOID field, _GEOM, _CLASS or Feature),
    ''' an Easting or X column takes the next column as northing, and every other named column
    ''' becomes a quoted attribute. For example, header Feature,Easting,Northing,Depth with line
    ''' Pole,100,200,1.5 gives class Pole, _GEOM POINT(100 200) and attribute Depth:"1.5". The
    ''' generated FOID and _sDefaultClass apply when no column overrides them.
    ''' </summary>
    Private Function ConvertSingleLineCSVtoJSON(ByVal sHeader() As String, ByVal iNextFOID As Long, ByVal sCSV As String) ' Helper function to parse a CSV record for JSON output
        Dim sJSON As String 'Output string
        Dim sGeom As String
        Dim sClass As String
        Dim sAttribs As String
        Dim sFoid As String
        Dim sFieldName As String
        Dim sFieldValue As String
        Dim sFields() As String
        Dim I As Integer
        Dim sLineStyle As String
        sFoid = iNextFOID.ToString
        sGeom = "POINT(0 0)"
        sClass = _sDefaultClass
        sAttribs = ""
        ' The line is split on every comma with no quote handling, because RemoveQuotes already
        ' stripped the quotes, so values must not contain commas.
        sFields = sCSV.Split(",")
        For I = 0 To sHeader.Count - 1
            sFieldName = sHeader(I)
            sFieldValue = ""
            ' A short line gives the trailing header columns empty values instead of failing.
            If I < sFields.Length Then sFieldValue = sFields(I)
            ' Columns with a blank header name, such as the empty cell after a trailing comma, are
            ' dropped.
            If sFieldName = "" Then GoTo skipfield
            If sFieldName = "_FOID" Or sFieldName = _FoidField Then
                sFoid = sFieldValue
            ElseIf sFieldName = "_GEOM" Then
                sGeom = sFieldValue
            ElseIf sFieldName = "_CLASS" Or sFieldName = "Feature" Then
                sClass = sFieldValue
            ElseIf sFieldName = "Easting" Or sFieldName = "X" Then
                sGeom = "POINT(" & sFieldValue & " " & getCSVField(I + 1, sCSV, ",") & ")" 'add the northing & skip the next record
                I += 1
            Else
                ' A photo path is cut to its file name, so a value ending \photos\P1.JPG keeps
                ' only P1.JPG; the extension test ignores case.
                If sFieldValue.ToUpper.EndsWith(".JPG") Then
                    sFieldValue = IO.Path.GetFileName(sFieldValue)
                End If
                sAttribs = sAttribs & sFieldName & ":" & """" & sFieldValue & """" & ","
            End If
skipfield:
        Next
        If sAttribs.Length > 0 Then
            ' Drops the comma left after the last attribute.
            sAttribs = sAttribs.Substring(0, sAttribs.Length - 1)
        End If
        ' The _STYLE value is looked up from the class name through ExportHelper.
        sLineStyle = ExportHelper.FindAppropiateStyle(sClass)
        'send data into JSON export definition
        sJSON = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFoid) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sLineStyle) & "," & sAttribs & "},"
        'count the records where the POINT coords cannot be parsed
        If sGeom = "POINT(0 0)" Then
            _iNullCoordPointsEncountered += 1
        End If
        Return sJSON
    End Function

    Private Function RemoveQuotes(ByVal sLine As String) As String
        Return sLine.Replace(ControlChars.Quote, "")
    End Function

    ''' <summary>
    ''' Imports a CSV file into a new job file: the job header goes first, then each data line
    ''' becomes one JSON record through ConvertSingleLineCSVtoJSON. The first line is taken as the
    ''' header, and so is the line after any line starting with four commas. FOIDs come from
    ''' GenerateStartingFOID and advance once for every line read. Returns True only when the whole
    ''' file was read and written; a warning about POINT(0 0) records is left for
    ''' GetAnyConversionWarning.
    ''' </summary>
    Public Function ConvertCSVtoJFL(sCSV As String, sJFL As String, sUser As String) As Boolean
        Dim bReturn As Boolean
        Dim iNextFOID As Long
        Dim srIn As IO.StreamReader = Nothing
        Dim swOut As IO.StreamWriter = Nothing
        Dim sLIne As String
        Dim sOutJson As String
        Dim iMode As Integer = 0
        Dim sHeader() As String

        ' Both are reset so that a warning from an earlier import on this instance does not carry
        ' over.
        _sConversionWarning = ""
        _iNullCoordPointsEncountered = 0
        _sDefaultClass = getConfigSetting("IMPORTCSVFEATURE") 'the Feature name for the imported data
        _FoidField = getConfigSetting("IMPORTCSVFOIDFIELD") 'the field containing the FOID for the imported data

        iNextFOID = GenerateStartingFOID()
        Try
            ' iMode records how far setup got: 1 while the input is being opened, 2 once it is
            ' open. The Catch reports a locked file only when the failure happened at stage 1.
            iMode = 1
            srIn = New StreamReader(sCSV)
            iMode = 2
            swOut = New StreamWriter(sJFL)
            swOut.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sUser))
            sHeader = Nothing
            Do
                sLIne = srIn.ReadLine
                If sLIne Is Nothing Then Exit Do
                ' Quotes are stripped from the whole line, header lines included, before it is
                ' split.
                sLIne = RemoveQuotes(sLIne)
                If (sHeader Is Nothing) Then
                    sHeader = sLIne.Split(",")
                Else
                    ' A line that begins with four commas is treated as the separator before a
                    ' repeated header. It clears sHeader, so the next line is read as a new header
                    ' and is not written as data.
                    If sLIne.StartsWith(",,,,") Then
                        sHeader = Nothing 'Strip out repeated header lines
                    Else
                        sOutJson = ConvertSingleLineCSVtoJSON(sHeader, iNextFOID, sLIne)
                        swOut.WriteLine(sOutJson)
                    End If
                End If
                ' The counter also advances for header and separator lines, so the generated FOIDs
                ' need not be consecutive.
                iNextFOID += 1
            Loop
            srIn.Close()
            swOut.Close()
            If _iNullCoordPointsEncountered > 0 Then
                _sConversionWarning = _iNullCoordPointsEncountered & " null coorindate records imported"
            End If
            bReturn = True
        Catch
            If iMode = 1 Then AddProgress(sCSV & " is Locked, unable to convert at this time")
            If Not srIn Is Nothing Then srIn.Close()
            If Not swOut Is Nothing Then swOut.Close()
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Empty unless the last ConvertCSVtoJFL met POINT(0 0) records; for example three such records
    ''' give "3 null coorindate records imported".
    ''' </summary>
    Public Function GetAnyConversionWarning() As String 'retrieve the read/write msg after a transfer
        Return _sConversionWarning
    End Function

    ''' <summary>
    ''' Joins the field names of one JSON record, in the order ExtractJSONFieldNames returns them,
    ''' with the current delimiter. For example, _CLASS, _FOID and Depth give "_CLASS,_FOID,Depth"
    ''' in CSV mode and tab-separated text in Excel mode.
    ''' </summary>
    Private Function OutputCSVheaderFromJSON(ByVal sJSON As String) ' Helper function to build the CSV header from the first line of JSON output
        Dim sCSVLine As String
        Dim JSONlist As List(Of String)
        JSONlist = ExtractJSONFieldNames(sJSON)

        sCSVLine = ""
        For Each JSONfield In JSONlist
            sCSVLine = sCSVLine & JSONfield & _sDelimiter
        Next
        If sCSVLine.Length > 0 Then
            sCSVLine = sCSVLine.Substring(0, sCSVLine.Length - 1)
        End If
        Return sCSVLine
    End Function

    ''' <summary>
    ''' Looks for &lt;forms folder&gt;\Templates\&lt;class&gt;.CSV. When the file exists, its first
    ''' line replaces the CSV header and its second line becomes the list of fields to output; if
    ''' there is no second line, the header is used again. It then returns True. When the file is
    ''' missing, both ByRef values keep what the caller set and False is returned, and
    ''' ConvertJFLtoCSV relies on that by presetting them.
    ''' </summary>
    Private Function CheckForWellDefinedTemplate(ByVal sClass As String, ByRef sCSVHeaderLine As String, ByRef sCSVDefined As String) As Boolean
        'check for a decoder ring for the class
        Dim sDoc As String
        Dim JSONlist As List(Of String)
        'return the header line 
        'return the decoder ring 
        sDoc = getMyDaldarixFormsFolder() & "\Templates\" & sClass & ".CSV"
        If Not IO.File.Exists(sDoc) Then Return False
        JSONlist = ReadAllLines(sDoc)
        ' An empty template file leaves the header as passed in and copies it into the field list.
        If JSONlist.Count > 0 Then
            sCSVHeaderLine = JSONlist.Item(0)
        End If
        If JSONlist.Count > 1 Then
            sCSVDefined = JSONlist.Item(1)
        Else
            sCSVDefined = sCSVHeaderLine
        End If
        Return True
    End Function

    ''' <summary>
    ''' Produces one output row by walking the export definition rather than the record, so columns
    ''' follow the header or template. Pseudo-fields are worked out from _GEOM: Easting/X,
    ''' Northing/Y and Level/Z come from the point as 0.000 text, and Geometry names the shape type.
    ''' A value containing the delimiter is wrapped in quotes.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoCSV(ByVal sJSON As String, ByVal sCSVexportdefintion As String) As String
        ' Helper function to parse a CSV record for JSON output
        'output the fields selected in the export defintion 
        Dim sWorkExportDefinition As String = sCSVexportdefintion
        Dim sCSVLine As String
        Dim JSONlist As List(Of String)
        Dim sResultField As String
        ' Split with the current delimiter, the same one the header was joined with, so in Excel
        ' mode this is a Tab.
        JSONlist = (sWorkExportDefinition.Split(_sDelimiter)).ToList
        sCSVLine = ""
        For Each JSONfield In JSONlist
            sResultField = ExtractJSONfield(JSONfield, sJSON)
            ' IndexOf > 0 requires at least one character before .JPG; such a value is expanded to
            ' a full path using the JPG options read earlier.
            If sResultField.ToUpper.IndexOf(".JPG") > 0 Then
                sResultField = _myExportHelper.ExpandPathToJPG(sResultField)
                If _bEportHyperLinks Then
                    ' In Excel mode the path becomes a spreadsheet hyperlink formula that shows
                    ' the file name without its extension, so a path ending P1.jpg displays as P1.
                    sResultField = "=hyperlink(" & Chr(34) & sResultField & Chr(34) & "," & Chr(34) & (Path.GetFileNameWithoutExtension(sResultField)) & Chr(34) & ")"
                End If
            ElseIf JSONfield = "_GEOM" Then
                'Geom is rendered as separate table elements
            ElseIf (JSONfield = "Easting") Or (JSONfield = "Northing") Or (JSONfield = "Level") Or (JSONfield = "X") Or (JSONfield = "Y") Or (JSONfield = "Z") Then
                ' Each coordinate pseudo-field parses the point again; for POINT(100 200 5),
                ' Easting gives 100.000 and Level gives 5.000.
                Dim dPT As pelritoMaths.dPT3d
                dPT = pelritoMaths.WKTtoPT(ExtractJSONfield("_GEOM", sJSON))
                If (JSONfield = "Easting") Or (JSONfield = "X") Then sResultField = dPT.X.ToString("0.000")
                If (JSONfield = "Northing") Or (JSONfield = "Y") Then sResultField = dPT.Y.ToString("0.000")
                If (JSONfield = "Level") Or (JSONfield = "Z") Then sResultField = dPT.Z.ToString("0.000")
            ElseIf JSONfield = "Geometry" Then 'the geometry type as a single field
                Dim sGeomType As String
                sGeomType = ExtractJSONfield("_GEOM", sJSON)
                ' Shapes other than POINT, LINESTRING and POLYGON leave the looked-up Geometry
                ' value unchanged.
                If sGeomType.StartsWith("POINT") Then sResultField = "Point"
                If sGeomType.StartsWith("LINESTRING") Then sResultField = "Linear"
                If sGeomType.StartsWith("POLYGON") Then sResultField = "Area"
            End If
            ' Only the delimiter triggers quoting. A raw _GEOM value such as a LINESTRING contains
            ' commas, so it is quoted in CSV mode but not in tab mode.
            If sResultField.Contains(_sDelimiter) Then sResultField = ControlChars.Quote & sResultField & ControlChars.Quote
            sCSVLine = sCSVLine & sResultField & _sDelimiter
        Next
        If sCSVLine.Length > 0 Then
            sCSVLine = sCSVLine.Substring(0, sCSVLine.Length - 1)
        End If
        Return sCSVLine
    End Function

    ''' <summary>
    ''' Exports a job file to CSV, or to tab-separated text for Excel, one class block at a time.
    ''' For each class from ExtractClassList the input is rewound, and every record of that class is
    ''' written under a header taken from the first such record or from a class template. With
    ''' SEPARATECSV=1 each class goes to its own file in a folder named after the output file;
    ''' otherwise the blocks share one file, separated by blank lines. bAsXYZ suppresses headers and
    ''' forces a fixed column list, and bIncludeSpecialFields keeps _CLASS and _GEOM.
    ''' </summary>
    Public Function ConvertJFLtoCSV(sJFL As String, sCSV As String, bExcel As Boolean, bAsXYZ As Boolean, bIncludeSpecialFields As Boolean, ByRef sErrorMsg As String) As Boolean
        Dim bReturn As Boolean
        Dim srIn As IO.StreamReader = Nothing
        Dim swOut As IO.StreamWriter = Nothing
        Dim sLineIn As String
        Dim sLineout As String
        Dim iMode As Integer = 0
        Dim sClass As String
        Dim sGeom As String
        Dim sCSVHeader As String
        Dim bFirst As Boolean
        Dim CSVclasses As List(Of ExportHelper.ClassSummaryType)
        Dim CurrentClass As ExportHelper.ClassSummaryType
        Dim bProcessingBlock As Boolean = False 'set to true is we are writing out a location true block
        Dim sWorkingFolder As String = Path.GetDirectoryName(sCSV)
        Dim bHeaderAllowed As Boolean = True

        Dim bSeperateOutputFiles As Boolean = False
        Dim sCSVDecoder As String

        ' XYZ output has no header line in any block.
        If bAsXYZ Then bHeaderAllowed = False

        'find out if separate output files are needed
        If getConfigSetting("SEPARATECSV") = "1" Then
            bSeperateOutputFiles = True
            ' For example, output out\job.csv with SEPARATECSV=1 gives files such as
            ' out\job\Pole.csv, one per class; the folder is created if needed.
            sWorkingFolder = System.IO.Path.GetDirectoryName(sCSV) & "\" & System.IO.Path.GetFileNameWithoutExtension(sCSV)
            System.IO.Directory.CreateDirectory(sWorkingFolder)
        End If
        ' JPG options are read from the folder the CSV output will sit in, so ExpandPathToJPG
        ' resolves photo paths for that location.
        _myExportHelper.ReadJPGOptions(sWorkingFolder)

        If bExcel Then
            _bEportHyperLinks = True  'switch on hyperlinks
            ' Excel output is tab-separated and turns photo values into hyperlinks.
            _sDelimiter = ControlChars.Tab
        End If

        ' Each class in this list drives one full pass over the job file below.
        CSVclasses = _myExportHelper.ExtractClassList(sJFL)
        Try
            iMode = 1
            srIn = New StreamReader(sJFL)
            iMode = 2
            If Not bSeperateOutputFiles Then
                swOut = New StreamWriter(sCSV)
            End If
            bFirst = True
            iMode = 3
            For Each CurrentClass In CSVclasses
                bProcessingBlock = False
                If bSeperateOutputFiles Then
                    'if separate output files are being written, make a new CSV for each class      
                    sCSV = sWorkingFolder & "\" & CurrentClass.sClass & Path.GetExtension(sCSV)
                    swOut = New StreamWriter(sCSV)
                    bFirst = True
                End If
                ' Each class needs its own full pass, so the input stream is moved back to the
                ' start before reading.
                srIn.BaseStream.Seek(0, SeekOrigin.Begin)
                sCSVDecoder = ""
                sCSVHeader = ""
                Do
                    sLineIn = srIn.ReadLine
                    If sLineIn Is Nothing Then Exit Do
                    ' Class and geometry are read from every line of every pass; a line whose
                    ' _CLASS differs from the current class is skipped in this pass.
                    sClass = ExtractJSONfield("_CLASS", sLineIn)
                    sGeom = ExtractJSONfield("_GEOM", sLineIn)
                    If sClass = CurrentClass.sClass Then
                        'need to decide on the type of output)
                        If Not bProcessingBlock Then
                            sCSVHeader = OutputCSVheaderFromJSON(sLineIn)
                            ' For point classes the single _GEOM column becomes X, Y and Z, which
                            ' ConvertSingleLineJSONtoCSV fills from the point; for example
                            ' "_CLASS,_FOID,_GEOM,Depth" becomes "_CLASS,_FOID,X,Y,Z,Depth".
                            If sGeom.StartsWith("POINT") Then sCSVHeader = sCSVHeader.Replace("_GEOM", "X" & _sDelimiter & "Y" & _sDelimiter & "Z")
                            If Not bIncludeSpecialFields Then
                                ' Without special fields, "_CLASS,_FOID,X,Y,Z,Depth" becomes
                                ' "_FOID,X,Y,Z,Depth"; for points _GEOM has already been replaced,
                                ' so only _CLASS goes.
                                sCSVHeader = sCSVHeader.Replace("_CLASS,", "").Replace("_GEOM,", "") 'remove special fields if not required
                            End If
                            ' The field list starts as the header, so columns and values line up
                            ' unless a template supplies a separate definition.
                            sCSVDecoder = sCSVHeader
                            ' The return value is not needed: without a template, the header and
                            ' field list simply keep the values built above.
                            CheckForWellDefinedTemplate(sClass, sCSVHeader, sCSVDecoder)
                            ' XYZ mode replaces both header and template for the field list; Point
                            ' Number and Attribute are not pseudo-fields, so they are looked up as
                            ' ordinary JSON names.
                            If bAsXYZ Then sCSVDecoder = "Point Number,X,Y,Z,Attribute"
                            ' In a shared file every block after the first is preceded by an empty
                            ' line. In separate files bFirst was reset, so no file starts with
                            ' one.
                            If bFirst Then
                                bFirst = False
                            Else
                                swOut.WriteLine("")
                            End If

                            If bHeaderAllowed Then swOut.WriteLine(sCSVHeader)
                            bProcessingBlock = True
                        End If
                        sLineout = ConvertSingleLineJSONtoCSV(sLineIn, sCSVDecoder)
                        swOut.WriteLine(sLineout)
                    End If
                Loop
                ' Each per-class file is closed after its pass; the shared file stays open until
                ' every class has been written.
                If bSeperateOutputFiles Then swOut.Close()
            Next
            srIn.Close()
            If Not bSeperateOutputFiles Then swOut.Close()
            bReturn = True
        Catch
            If iMode = 1 Then sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            If iMode = 2 Then sErrorMsg = "Output " & sCSV & " is Locked, unable to convert at this time"
            If Not srIn Is Nothing Then srIn.Close()
            If Not swOut Is Nothing Then swOut.Close()
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Turns the header line of a CSV file into a form definition with one Text field of length 32
    ''' per column, skipping columns whose names start with an underscore, and ends the file with a
    ''' "]" line. Only the first line is read, and an empty CSV returns False before the form file
    ''' is created. Header names are split on commas without removing quotes.
    ''' </summary>
    Public Function ConvertCSVtoFormDefinition(sCSVFile As String, sForm As String) As Boolean
        Dim sr As StreamReader
        Dim sLIne As String
        Dim sHeader() As String
        Dim sField As String
        Dim sFormdesigner As String
        Dim sw As StreamWriter
        sr = New StreamReader(sCSVFile)
        sLIne = sr.ReadLine
        sr.Close()
        If sLIne Is Nothing Then Return False
        sw = New StreamWriter(sForm)
        sHeader = sLIne.Split(",")
        For Each sField In sHeader
            If sField.StartsWith("_") Then GoTo skipfield
            sFormdesigner = "{FieldName:""" & sField & """,FieldType:""Text"",FieldLength:""32""},"
            sw.WriteLine(sFormdesigner)
skipfield:
        Next
        sw.WriteLine("]")
        sw.Close()
        Return True
    End Function

    ''' <summary>
    ''' Reads a text form description in which an unindented line names a field, indented lines give
    ''' its type (Date, List: entries, Text, Numeric) or otherwise a hint, and a blank line ends the
    ''' field. At each blank line the pending field is written as one JSON entry, and the name, hint
    ''' and type are reset. For example "Cable Type", then "  List: A,B", then a blank line give
    ''' {FieldName:"Cable Type",FieldType:"List",ListEntries:"A,B"},. A field is written only when a
    ''' blank line follows it.
    ''' </summary>
    Public Function ConvertTXTtoFormDefinition(sTXTFile As String, sForm As String) As Boolean
        'create CSV template form deinitions from text fotm definitions
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim sName As String
        Dim sLIne As String
        Dim sOutline As String
        Dim sType As String
        Dim sHint As String
        Dim sList As String
        sr = New IO.StreamReader(sTXTFile)
        sw = New IO.StreamWriter(sForm)
        sName = ""
        sType = ""
        sHint = ""
        sList = ""
        Do
            sLIne = sr.ReadLine
            If sLIne Is Nothing Then Exit Do
            ' Only trailing whitespace is removed here, so leading spaces or tabs still mark a
            ' property line.
            sLIne = sLIne.TrimEnd
            If sLIne = "" Then
                If sName <> "" Then
                    sOutline = "{FieldName:" & Chr(34) & sName & Chr(34) & ","
                    If sHint <> "" Then
                        sOutline = sOutline & "FieldDesc:" & Chr(34) & sHint & Chr(34) & ","
                    End If

                    If sType = "Text" Then
                        sOutline = sOutline & "FieldType:""Text"","
                        sOutline = sOutline & "FieldLength:""32"","
                    End If
                    If sType = "List" Then
                        sOutline = sOutline & "FieldType:""List"","
                        sOutline = sOutline & "ListEntries:" & Chr(34) & sList & Chr(34) & ","
                    End If
                    If sType = "Date/Time" Then
                        sOutline = sOutline & "FieldType:""Date/Time"","
                    End If
                    If sType = "Numeric" Then
                        sOutline = sOutline & "FieldType:""Numeric"","
                    End If
                    ' Trim(",") removes the comma left after the last pair before the entry is
                    ' closed.
                    sOutline = sOutline.Trim(",") & "},"
                    sw.WriteLine(sOutline)
                End If
                sName = ""
                ' Text is the type for each later field unless an indented line changes it.
                sType = "Text"
                sHint = ""
            ElseIf sLIne.StartsWith(" ") Or sLIne.StartsWith(vbTab) Then
                sLIne = sLIne.Trim(" ", vbTab)
                ' Matching is by prefix on the trimmed line. An indented line matching none of the
                ' four type words becomes the hint, and a later hint line replaces an earlier one.
                If sLIne.StartsWith("Date") Then
                    sType = "Date/Time"
                ElseIf sLIne.StartsWith("List") Then
                    sType = "List"
                    ' The entries are the text after the first ':', as getCSVField index 1 returns
                    ' it, trimmed.
                    sList = getCSVField(1, sLIne, ":").Trim
                ElseIf sLIne.StartsWith("Text") Then
                    sType = "Text"
                ElseIf sLIne.StartsWith("Numeric") Then
                    sType = "Numeric"
                Else
                    sHint = sLIne
                End If
            Else
                sName = sLIne
            End If
        Loop

        sr.Close()
        sw.WriteLine("]")
        sw.Close()
        Return True
    End Function

    ''' <summary>
    ''' Turns a braced list default into comma-separated JSON pairs named "&lt;child&gt; List". The
    ''' text is cut at each '}'. For each piece, the part before ':' becomes the child name with '{'
    ''' and ',' removed, and the part after ':' becomes its quoted value. Pieces with no name are
    ''' dropped, and no trailing comma is left, because ConvertATPtoFormDefinition appends the
    ''' result directly into a field entry.
    ''' </summary>
    Private Function ProcessNesting(ByVal sList As String) As String
        Dim sNestedList As String
        Dim ListParts() As String
        Dim ListPart As String
        Dim sDefault As String
        Dim sChildName As String
        'expecting List={Fault Code: {""INTERRUPTED"" AC Power fault},{""FUSE"" DC Battery circuit},{""GFCI"" Ground fault},{""RCD"" Residual current fault},",
        ListParts = sList.Split("}")
        sNestedList = ""
        For Each ListPart In ListParts
            sChildName = getCSVField(0, ListPart, ":")
            sDefault = getCSVField(1, ListPart, ":")
            If (sChildName <> "") Then
                sChildName = sChildName.Replace("{", "").Replace(",", "")
                sNestedList = sNestedList & sChildName & " List:" & Chr(34) & sDefault & Chr(34) & ","
            End If
        Next
        If sNestedList <> "" Then sNestedList = sNestedList.Substring(0, sNestedList.Length - 1)
        Return sNestedList
    End Function

    ''' <summary>
    ''' Builds form field definitions from a definitions export, one JSON entry for each line that
    ''' starts with '[' and is longer than 10 characters. After the first 7 characters are dropped,
    ''' the text before the first comma is the field name. The next comma field is a code: its first
    ''' letter is the type, the next two digits the length, and the following two digits the
    ''' decimals when the code is at least 6 long. The text after '=' is the default. L gives a
    ''' List, N a Numeric field, and anything else Text unless the default marks a photo or sketch
    ''' field.
    ''' </summary>
    Public Function ConvertATPtoFormDefinition(sATPFile As String, sForm As String) As Boolean
        'create feature service field definitions from entries in export of a K-Defs
        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim ATPentry As String
        Dim FieldName As String
        Dim FieldDef As String
        Dim sFieldInstance As String
        Dim iNewLen As Integer
        Dim iNewDecimalPlaces As Integer
        Dim sLCsection As String
        Dim sDefault As String
        Dim bSkipRecord As Boolean
        Dim bMandatory As Boolean
        Dim iSlashPos As Integer
        Dim sListEntries As String
        Dim sNestedField As String
        Dim sNestedList As String

        sr = New StreamReader(sATPFile)
        sw = New StreamWriter(sForm)

        sLCsection = ""
        Do
            ATPentry = sr.ReadLine()
            If ATPentry Is Nothing Then
                Exit Do
            End If
            If ATPentry.StartsWith("[") And ATPentry.Length > 10 Then
                ATPentry = ATPentry.Substring(7) ' remove the leading [ fields
                FieldName = getCSVField(0, ATPentry, ",").Trim
                FieldDef = getCSVField(1, ATPentry, ",")
                bSkipRecord = False
                If FieldDef = "" Then
                    bSkipRecord = True
                Else
                    sFieldInstance = FieldDef.Substring(0, 1)
                    ' For example, code N06020 gives type N, length 6 and 2 decimals; N0602 is
                    ' shorter than 6 characters, so it keeps 0 decimals.
                    iNewLen = ToInt(FieldDef.Substring(1, 2))
                    iNewDecimalPlaces = 0
                    If FieldDef.Length >= 6 Then iNewDecimalPlaces = ToInt(FieldDef.Substring(3, 2))
                    sDefault = getCSVField(1, ATPentry, "=")
                    ' A default of exactly !K suppresses the entry, but its name still becomes
                    ' sLCsection further down.
                    If sDefault = "!K" Then bSkipRecord = True 'exception
                    If Not bSkipRecord Then
                        bMandatory = False
                        ' A leading * marks the field mandatory and is removed, so *A,B becomes
                        ' default A,B with Mandatory set to True.
                        If sDefault.StartsWith("*") Then
                            bMandatory = True
                            sDefault = sDefault.Substring(1)
                        End If
                        '{FieldName:"Fault Code",FieldType:"List",NestedField:"Fault Code",,ListEntries:"","Mandatory":"True"}
                        Dim sJSON As String = "{" & ExportHelper.mkJSONpair("FieldName", FieldName) & ","
                        sListEntries = ""
                        sNestedField = ""
                        sNestedList = ""
                        Select Case FieldDef.Substring(0, 1)
                            Case "L" 'List
                                ' A default starting with ! names a list source before the first
                                ' comma: "!CABLES.AEF,A,B" gives sListEntries "!CABLES.AEF" and
                                ' default "A,B". The remaining text becomes ListEntries, and the
                                ' source later becomes the Default pair.
                                If sDefault.StartsWith("!") Then
                                    sListEntries = getCSVField(0, sDefault, ",")
                                    iSlashPos = sDefault.IndexOf(",")
                                    If iSlashPos > 0 Then sDefault = sDefault.Substring(iSlashPos + 1)
                                End If
                                If sDefault.StartsWith(" ,") Then sDefault = sDefault.Substring(2)
                                ' A braced default makes this a nested list. The previous
                                ' definition line's name is recorded as NestedField, the braces
                                ' are expanded by ProcessNesting, and ListEntries is left empty.
                                If sDefault.StartsWith("{") Then
                                    sNestedField = sLCsection
                                    sNestedList = ProcessNesting(sDefault)
                                    sDefault = ""
                                End If
                                sJSON = sJSON & ExportHelper.mkJSONpair("FieldType", "List") & ","
                                If sNestedField <> "" Then
                                    sJSON = sJSON & ExportHelper.mkJSONpair("NestedField", sNestedField) & ","
                                    sJSON = sJSON & sNestedList & ","
                                End If
                                sJSON = sJSON & ExportHelper.mkJSONpair("ListEntries", sDefault)
                            Case "N" 'Number
                                sJSON = sJSON & ExportHelper.mkJSONpair("FieldType", "Numeric") & ","
                                sJSON = sJSON & ExportHelper.mkJSONpair("FieldLength", iNewLen.ToString) & ","
                                sJSON = sJSON & ExportHelper.mkJSONpair("FieldDecimals", iNewDecimalPlaces.ToString) 'plus length and decimal places
                                ' For numeric and text fields the default itself is emitted as the
                                ' Default pair.
                                sListEntries = sDefault
                            Case Else
                                If sDefault = "!HOT" Then 'exception - photo field
                                    sJSON = sJSON & ExportHelper.mkJSONpair("FieldType", "Photo") & ","
                                    sDefault = ""
                                ElseIf sDefault = "!HOTBMP" Then 'exception - sketch field
                                    sJSON = sJSON & ExportHelper.mkJSONpair("FieldType", "Sketch") & ","
                                    sDefault = ""
                                Else
                                    sJSON = sJSON & ExportHelper.mkJSONpair("FieldType", "Text") & ","
                                    sJSON = sJSON & ExportHelper.mkJSONpair("FieldLength", iNewLen.ToString)
                                End If
                                sListEntries = sDefault
                        End Select
                        If sListEntries <> "" Then
                            ' A list source naming an .AEF file is rewritten with .TXT and without
                            ' '!', so !CABLES.AEF becomes CABLES.TXT; the test ignores case.
                            If sListEntries.ToUpper.Contains(".AEF") Then sListEntries = getCSVField(0, sListEntries.Replace("!", ""), ".") & ".TXT"
                            sJSON = sJSON & "," & ExportHelper.mkJSONpair("Default", sListEntries)
                        End If
                        If bMandatory Then sJSON = sJSON & "," & ExportHelper.mkJSONpair("Mandatory", "True")
                        sJSON = sJSON & "},"
                        sw.WriteLine(sJSON)
                    End If
                    ' Remembered for the next line, so a following nested list can point back at
                    ' this field; it is updated even for entries skipped as !K.
                    sLCsection = FieldName
                End If
            End If
        Loop
        sw.Close()
        sr.Close()
        Return True
    End Function

    ''' <summary>
    ''' Fills the Station.html template from a job file and writes the result next to the job with
    ''' an .HTML extension. Each record with a class replaces {field} placeholders with its values.
    ''' Pole records instead fill numbered placeholders {field_1}, {field_2} and so on, in file
    ''' order. String.Replace changes every occurrence, so once a placeholder is filled, later
    ''' records with the same field name find nothing to replace, and the first value stays.
    ''' </summary>
    Public Function ConvertJFLtoHTML(sJFL As String, ByRef sErrorMsg As String) As Boolean
        ' read template
        'read jfl
        'walk template for class def
        'if found apply & output
        ' run through count of records processed 
        'if =1 all complete
        'if multipole, reiterate the section until all are done.
        Dim iField As Integer
        Dim iMode As Integer = 0
        Dim JSONList As List(Of String)
        Dim srJFL As StreamReader = Nothing
        Dim sTemplate As String
        Dim sOutHTML As String
        ' The template is read before the Try, so a missing Station.html raises an exception to
        ' the caller instead of returning False.
        sTemplate = System.IO.File.ReadAllText(getMyDaldarixFolder() & "\Resources\Station.html")
        ' ChangeExtension replaces the job file's extension, so job.jfl becomes job.HTML in the
        ' same folder.
        sOutHTML = Path.ChangeExtension(sJFL, ".HTML")
        JSONList = Nothing
        iField = 0
        Try
            Dim sBlockClass As String
            Dim sJFLline As String
            Dim sFieldName As String
            Dim sFieldValue As String
            Dim sFieldTemplate As String
            Dim sPlaceOrderHolders As String
            ' Highest pole slot that the clean-up below clears.
            Const iMaxPole As Integer = 9
            iMode = 1
            srJFL = New StreamReader(sJFL)
            Do
                sJFLline = srJFL.ReadLine
                If sJFLline Is Nothing Then Exit Do
                'check for class defined record & get associated list of field names
                sBlockClass = ExtractJSONfield("_CLASS", sJFLline)

                If sBlockClass <> "" Then
                    JSONList = ExtractJSONFieldNames(sJFLline)
                    ' iField counts Pole records, so the third Pole fills {Depth_3} with its Depth
                    ' value.
                    If sBlockClass = "Pole" Then iField += 1  'increment the pole number For arrayed fields
                    For Each sFieldName In JSONList
                        sFieldTemplate = "{" & sFieldName & "}" 'JSON template as {_CLASS}
                        If sBlockClass = "Pole" Then
                            sFieldTemplate = "{" & sFieldName & "_" & iField & "}" 'for array entries {field_1}
                        End If
                        sFieldValue = ExtractJSONfield(sFieldName, sJFLline)
                        sTemplate = sTemplate.Replace(sFieldTemplate, sFieldValue)
                    Next
                End If
            Loop
            srJFL.Close()


            ' Clean out all the arrayed fields in poles not met as array entries ( e.g. only 1 pole present, but array of up to 9 in template)
            If iField > 0 And Not JSONList Is Nothing Then
                ' This runs when at least one pole was seen. It clears slots up to 9 using the
                ' field names of the last record that has a class.
                While iField < iMaxPole
                    iField += 1
                    For Each sFieldName In JSONList
                        sPlaceOrderHolders = "{" & sFieldName & "_" & iField & "}"
                        sTemplate = sTemplate.Replace(sPlaceOrderHolders, "")
                    Next
                End While
            End If


            ' The output is written in one call, only after the whole job has been read.
            System.IO.File.WriteAllText(sOutHTML, sTemplate)
            Return True
        Catch
            If iMode = 1 Then sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reorders a date string by position: characters 6-9, then 3-4, then 0-1. The input therefore
    ''' needs two-digit parts at those positions; values shorter than 10 characters become empty.
    ''' </summary>
    Private Function ConverttoYYYYMMDD(ByVal sFieldVal As String) As String
        'field is given as MM/dd/yyyy converted to yyyyMMdd 
        If sFieldVal.Length < 10 Then Return ""
        Return sFieldVal.Substring(6, 4) & sFieldVal.Substring(3, 2) & sFieldVal.Substring(0, 2)
    End Function

    ''' <summary>
    ''' Builds one MID data line with one value per form-definition field, in definition order, so
    ''' it lines up with the Columns list that OutputMIFheaderFromJSON writes from the same list.
    ''' Date fields (type D) are reordered by ConverttoYYYYMMDD, photo values are expanded to full
    ''' paths, and values containing the delimiter are quoted.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMID(ByVal sJSON As String, ByVal myATP As List(Of ExportHelper.FieldDefEntry)) As String ' Helper function to parse a CSV record for JSON output
        Dim JSONlist As List(Of String)
        Dim sResultField As String
        Dim sMIDline As String
        Dim MidField As ExportHelper.FieldDefEntry


        JSONlist = ExtractJSONFieldNames(sJSON)
        sMIDline = ""
        For Each MidField In myATP
            sResultField = ExtractJSONfield(MidField.sFieldName, sJSON)
            If sResultField.ToUpper.IndexOf(".JPG") > 0 Then
                sResultField = _myExportHelper.ExpandPathToJPG(sResultField)
            End If
            If MidField.sFieldType = "D" Then 'exceptions - convert date format
                sResultField = ConverttoYYYYMMDD(sResultField)
            End If
            If sResultField.Contains(_sDelimiter) Then sResultField = ControlChars.Quote & sResultField & ControlChars.Quote
            sMIDline = sMIDline & sResultField & _sDelimiter
        Next
        If sMIDline.Length > 0 Then
            sMIDline = sMIDline.Substring(0, sMIDline.Length - 1)
        End If
        Return sMIDline
    End Function

    ''' <summary>
    ''' Writes the MIF graphic for one WKT geometry. A POINT becomes a Point line and a symbol
    ''' clause. A LINESTRING becomes "Pline n" followed by n coordinate lines, so three vertices
    ''' give "Pline 3" and three lines of X Y at three decimals. A POLYGON becomes "Region 1" with
    ''' the point count on its own line, followed by the coordinates and pen and brush clauses. Any
    ''' other geometry gives an empty string, which the caller still writes as a blank line.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoMIF(ByVal sGEOM As String)
        Dim dPT As pelritoMaths.dPT3d
        Dim dPTsArray As List(Of pelritoMaths.dPT3d)
        Dim iPTScount As Integer
        Dim sMIFline As String
        Dim bRegion As Boolean
        Dim bPline As Boolean
        Dim mypt As pelritoMaths.dPT3d
        sMIFline = ""
        bRegion = False
        bPline = False
        If sGEOM.StartsWith("POLYGON") Then bRegion = True
        If sGEOM.StartsWith("LINESTRING") Then bPline = True
        If sGEOM.StartsWith("POINT") Then 'output appropiate point structure
            dPT = pelritoMaths.WKTtoPT(sGEOM)
            ' Point coordinates use default Double formatting, while Pline and Region coordinates
            ' use 0.000.
            sMIFline = "Point " & dPT.X & " " & dPT.Y & Environment.NewLine
            sMIFline = sMIFline & "    Symbol (35,255,12)"
        ElseIf bRegion Or bPline Then
            dPTsArray = New List(Of pelritoMaths.dPT3d)
            ' The count written in the header is the value WKTtoPTS returns, and the loop below
            ' writes every point in the list.
            iPTScount = pelritoMaths.WKTtoPTS(sGEOM, dPTsArray)
            If bRegion Then sMIFline = "Region 1" & Environment.NewLine & "  " & iPTScount & Environment.NewLine
            If bPline Then sMIFline = "Pline " & iPTScount & Environment.NewLine
            For Each mypt In dPTsArray
                sMIFline = sMIFline & mypt.X.ToString("0.000") & " " & mypt.Y.ToString("0.000") & Environment.NewLine
            Next
            If sGEOM.StartsWith("LINESTRING") Then
                sMIFline = sMIFline & "    Pen (1,2,12550144)"
            Else
                sMIFline = sMIFline & "    Pen(1, 1, 16576)" & Environment.NewLine & "    Brush (2,8388607,16777215)"
            End If

        End If
        Return sMIFline
    End Function

    ''' <summary>
    ''' Maps a form field to a MIF column definition by its type letter: F gives Float, D gives
    ''' Date, N gives Integer or Decimal(length,decimals) when there are decimals, and anything else
    ''' gives Char(length). Spaces in the name become underscores, so "Cable Location" of type N,
    ''' length 10 and 2 decimals gives "Cable_Location Decimal(10,2)".
    ''' </summary>
    Private Function MIFcolumdDef(ByVal myATPentry As ExportHelper.FieldDefEntry) As String
        'sample data
        '    OrganisationID Char(
        'Val2 Integer
        'Val3 Decimal (10, 2)

        '        fieldnames with spaces (e.g. Cable Location) not allowed.
        Dim sColumndDef As String
        Dim sFieldType As String
        sColumndDef = myATPentry.sFieldName.Replace(" ", "_") & " "
        sFieldType = myATPentry.sFieldType
        If sFieldType = "F" Then
            sColumndDef = sColumndDef & "Float"
        ElseIf sFieldType = "D" Then
            sColumndDef = sColumndDef & "Date"
        ElseIf sFieldType = "N" Then
            If myATPentry.iFieldDecs = 0 Then
                sColumndDef = sColumndDef & "Integer"
            Else
                sColumndDef = sColumndDef & "Decimal(" & Format(myATPentry.iFieldLength) & "," & myATPentry.iFieldDecs & ")"
            End If
        Else
            sColumndDef = sColumndDef & "Char(" & myATPentry.iFieldLength & ")"
        End If
        Return sColumndDef
    End Function

    ''' <summary>
    ''' Builds the MIF header: fixed version, charset, comma delimiter and index lines, a CoordSys
    ''' line, then Columns with the field count and one definition per form field, and finally Data.
    ''' The CoordSys line comes from the MIDMIFHEADER setting and falls back to the built-in one
    ''' when that setting is empty. The delimiter line is a comma, matching the _sDelimiter reset in
    ''' ConvertJFLtoMIDMIF.
    ''' </summary>
    Private Function OutputMIFheaderFromJSON(ByVal myATP As List(Of ExportHelper.FieldDefEntry)) As String
        ' Helper function to build the MIF header from the form definition
        Dim sMIFheader As String
        'sample data
        '            Version 300
        'Charset "WindowsLatin1"
        'Delimiter ","
        'CoordSys Earth Projection 8, 79, "m", -2, 49, 0.9996012717, 400000, -100000
        'Columns 12
        'NOTIFICATIONID Integer
        ', ORGANISATIONID Char(255)

        Dim MidField As ExportHelper.FieldDefEntry
        Dim sCoordsys As String

        sMIFheader = "Version 450" & Environment.NewLine
        sMIFheader = sMIFheader & "Charset " & Chr(34) & "WindowsLatin1" & Chr(34) & Environment.NewLine
        sMIFheader = sMIFheader & "Delimiter " & Chr(34) & "," & Chr(34) & Environment.NewLine
        sMIFheader = sMIFheader & "Index 1" & Environment.NewLine
        sCoordsys = getConfigSetting("MIDMIFHEADER")
        If sCoordsys = "" Then sCoordsys = "CoordSys Earth Projection 8, 79, " & Chr(34) & "m" & Chr(34) & ", -2, 49, 0.9996012717, 400000, -100000 Bounds (-7845061.1011, -15524202.1641) (8645061.1011, 4470074.53373)"

        sMIFheader = sMIFheader & sCoordsys & Environment.NewLine

        sMIFheader = sMIFheader & "Columns " & myATP.Count & Environment.NewLine
        For Each MidField In myATP
            sMIFheader = sMIFheader & "  " & MIFcolumdDef(MidField) & Environment.NewLine
        Next

        sMIFheader = sMIFheader & "Data" & Environment.NewLine
        Return sMIFheader
    End Function

    ''' <summary>
    ''' Exports each class of a job file to a MID/MIF pair named after the class, in sFolder. For
    ''' each class the input is rewound. On the first matching record the class form definition is
    ''' loaded and the MIF header is written; every matching record then adds one MID line and one
    ''' MIF graphic. Any exception closes the streams and returns False without setting sErrorMsg.
    ''' </summary>
    Public Function ConvertJFLtoMIDMIF(sJFL As String, sFolder As String, ByRef sErrorMsg As String) As Boolean
        Dim JFLClasses As List(Of ExportHelper.ClassSummaryType)
        Dim JFLclass As ExportHelper.ClassSummaryType
        Dim srJFL As StreamReader = Nothing
        Dim ClassFields As List(Of ExportHelper.FieldDefEntry)
        Dim bHeaderRead As Boolean
        Dim sLine As String
        Dim srMID As StreamWriter = Nothing
        Dim srMIF As StreamWriter = Nothing
        Dim sClass As String
        Dim sOutMID As String
        Dim sOutMIF As String
        Dim sOutHeader As String
        'sourceclass,midname,miftemplate,mon\data
        'Encrypted Text,encryptedtextlines.mid,encryptedtextlines.mif, MIF

        _sDelimiter = ","
        _myExportHelper.ReadJPGOptions(sFolder)
        JFLClasses = _myExportHelper.ExtractClassList(sJFL)
        Try
            srJFL = New StreamReader(sJFL)
            For Each JFLclass In JFLClasses
                ' Each class gets a fresh field list. LoadFormDefinition fills it, and it fixes
                ' both the Columns block and the order of the MID values.
                ClassFields = New List(Of ExportHelper.FieldDefEntry)
                bHeaderRead = False
                srJFL.BaseStream.Seek(0, SeekOrigin.Begin)
                srMIF = New StreamWriter(sFolder & "\" & JFLclass.sClass & ".MIF")
                srMID = New StreamWriter(sFolder & "\" & JFLclass.sClass & ".MID")
                Do
                    sLine = srJFL.ReadLine
                    If sLine Is Nothing Then Exit Do
                    sClass = ExtractJSONfield("_CLASS", sLine)
                    If sClass = JFLclass.sClass Then
                        If bHeaderRead = False Then
                            _myExportHelper.LoadFormDefinition(sClass, ClassFields)
                            sOutHeader = OutputMIFheaderFromJSON(ClassFields)
                            srMIF.WriteLine(sOutHeader)
                            bHeaderRead = True
                        End If
                        sOutMID = ConvertSingleLineJSONtoMID(sLine, ClassFields)
                        srMID.WriteLine(sOutMID)
                        sOutMIF = ConvertSingleLineJSONtoMIF(ExtractJSONfield("_GEOM", sLine))
                        srMIF.WriteLine(sOutMIF)
                    End If
                Loop
                srMID.Close()
                srMIF.Close()
            Next
            srJFL.Close()
            Return True
        Catch
            If Not srJFL Is Nothing Then srJFL.Close()
            If Not srMIF Is Nothing Then srMIF.Close()
            If Not srMID Is Nothing Then srMID.Close()
            Return False 'script fail
        End Try
    End Function

    ''' <summary>
    ''' Turns one MID line into JSON attribute pairs by position: the Nth comma field goes with the
    ''' Nth column name read from the MIF header. Quotes are removed, and photo paths are reduced to
    ''' file names. A column named _FOID, or matching _FoidField ignoring case, is returned through
    ''' sFOID instead of as a pair. The result has no braces and no trailing comma, so the caller
    ''' can append it after its fixed keys. A Nothing line returns an empty string.
    ''' </summary>
    Private Function ConvertSingleLineMIDtoJSON(ByVal myMIDATP As List(Of ExportHelper.FieldDefEntry), ByVal sCSV As String, ByRef sFOID As String) ' Helper function to parse a CSV record for JSON output
        ' reads a MID line alongside it's MIF counterpart & converts it to JSON
        Dim sOutJson As String
        Dim sSplitChar As String
        Dim I As Integer
        Dim myAtpEntry As ExportHelper.FieldDefEntry
        Dim sFieldName As String
        Dim sFieldValue As String
        If sCSV Is Nothing Then Return ""
        sSplitChar = ","
        sFOID = ""
        sOutJson = ""

        For I = 0 To myMIDATP.Count - 1
            myAtpEntry = myMIDATP(I)
            sFieldName = myAtpEntry.sFieldName
            sFieldValue = getCSVField(I, sCSV, sSplitChar)
            sFieldValue = sFieldValue.Replace(ControlChars.Quote, "") 'remove leading & trailing quotes
            If sFieldValue.ToUpper.Contains(".JPG") Then
                sFieldValue = System.IO.Path.GetFileName(sFieldValue)
            End If
            If sFieldName = "_FOID" Or sFieldName.ToLower = _FoidField.ToLower Then
                sFOID = sFieldValue
            Else
                sOutJson = sOutJson & ExportHelper.mkJSONpair(sFieldName, sFieldValue) & ","
            End If
        Next
        If sOutJson.Length > 0 Then
            sOutJson = sOutJson.Substring(0, sOutJson.Length - 1)
        End If
        Return sOutJson
    End Function

    ''' <summary>
    ''' Reads one MIF graphic starting at sLine and returns it as WKT, pulling the coordinate lines
    ''' it needs from srMIF, so the caller's next read starts after them. Region reads, for each of
    ''' its polygons, a count line and then that many X Y lines, all into one closed list. Pline
    ''' reads the number of lines given on its own line. Point takes X and Y from the same line. Any
    ''' other line, including pen, brush and symbol clauses, returns an empty string.
    ''' </summary>
    Private Function ReadMIFgeom(ByVal sLine As String, ByVal srMIF As StreamReader)
        Dim sWKT As String
        Dim iPoints As Integer
        sWKT = ""
        sLine = sLine.Trim.ToLower
        Dim iCount As Integer
        Dim regionPoints As List(Of pelritoMaths.dPT3d)
        If sLine.StartsWith("region") Then
            'Region (4,5,10)
            '1000 2000
            '2000 2200
            '1100 2300
            '1000 2000
            '    Pen (1,2,255)
            '    Brush (3,8388607,16777215, 0, 0)
            regionPoints = New List(Of pelritoMaths.dPT3d)
            iCount = pelritoUtils.getCSVFieldI(1, sLine, " ")
            ' A Region line without a usable count is read as one polygon.
            If iCount < 1 Then iCount = 1
            For I = 0 To iCount - 1
                sLine = srMIF.ReadLine()
                iPoints = pelritoUtils.ToInt(sLine.Trim())
                ' For example "Region 1", then "  4", then four coordinate lines give a closed
                ' polygon through those four points.
                For J = 0 To iPoints - 1
                    sLine = srMIF.ReadLine().Trim()
                    regionPoints.Add(New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, sLine, " "), pelritoUtils.getCSVFieldN(1, sLine, " "), 0))
                Next
            Next
            sWKT = pelritoMaths.PolyLinetoWKT(regionPoints, True)
        ElseIf sLine.StartsWith("pline") Then
            'Pline (4,5,1)
            '1000 2000
            '2000 2200
            '1100 2300
            '1000 2000
            '    Pen (1,2,255)
            Dim plinePoints As List(Of pelritoMaths.dPT3d)
            plinePoints = New List(Of pelritoMaths.dPT3d)
            iCount = pelritoUtils.getCSVFieldI(1, sLine, " ")

            For J = 0 To iCount - 1
                sLine = srMIF.ReadLine().Trim()
                plinePoints.Add(New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(0, sLine, " "), pelritoUtils.getCSVFieldN(1, sLine, " "), 0))
            Next

            sWKT = pelritoMaths.PolyLinetoWKT(plinePoints, False)
        ElseIf sLine.StartsWith("point") Then
            'Point 1000 2000
            Dim mypt As New pelritoMaths.dPT3d(pelritoUtils.getCSVFieldN(1, sLine, " "), pelritoUtils.getCSVFieldN(2, sLine, " "), 0)
            sWKT = pelritoMaths.PTtoWKT(mypt)
        Else
            'skip this record
        End If
        Return sWKT
    End Function

    ''' <summary>
    ''' Imports a MID/MIF pair into a new job file. The MIF is scanned line by line: the lines
    ''' between Columns and Data give the column names, then each graphic read by ReadMIFgeom is
    ''' paired with the next MID line, so both files must list records in the same order. Each
    ''' record gets class PC, a style looked up from the MID file name, a FOID from the data or the
    ''' next generated number, and the MID values as attributes. Returns False when either file is
    ''' missing or any step throws.
    ''' </summary>
    Public Function ConvertMIDMIFtoJFL(sMID As String, sJFL As String, sUser As String) As Boolean
        Dim bReturn As Boolean
        Dim iFOID As Long
        Dim srMID As StreamReader
        Dim srMIF As StreamReader
        Dim swJFL As StreamWriter
        Dim sLIneMID As String
        Dim sLineMIF As String
        Dim sOutJson As String
        Dim sGEOM As String
        Dim sFilename As String
        Dim sFOID As String
        Dim sStyle As String
        Dim bReadingHeader, bReadingData As Boolean
        Dim MIDheader As List(Of ExportHelper.FieldDefEntry)
        Dim sResult As String
        _sDefaultClass = getConfigSetting("IMPORTCSVFEATURE") 'the Feature name for the imported data
        _FoidField = getConfigSetting("IMPORTCSVFOIDFIELD") 'the field containing the FOID for the imported data

        iFOID = GenerateStartingFOID()
        ' The MIF must sit beside the MID under the same name, so roads.mid needs roads.MIF.
        Dim sMIF As String = System.IO.Path.ChangeExtension(sMID, ".MIF")
        If Not IO.File.Exists(sMID) Or Not IO.File.Exists(sMIF) Then Return False 'no files for conversions
        Try
            srMID = New StreamReader(sMID)
            srMIF = New StreamReader(sMIF)
            swJFL = New StreamWriter(sJFL)
            sFilename = System.IO.Path.GetFileNameWithoutExtension(sMID)
            swJFL.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sUser))
            sGEOM = ""
            bReadingHeader = False
            bReadingData = False
            MIDheader = New List(Of ExportHelper.FieldDefEntry)
            Do
                'Build Header
                'Columns 12*
                '  NOTIFICATIONID Integer
                '  EMERGENCYNUTLI Char(255)
                'Data

                sLineMIF = srMIF.ReadLine

                If sLineMIF Is Nothing Then
                    Exit Do 'end of file
                End If
                ' These keyword tests are case-sensitive, unlike ReadMIFgeom, which lowercases its
                ' line.
                If sLineMIF.StartsWith("Columns") Then
                    bReadingHeader = True
                ElseIf sLineMIF.StartsWith("Data") Then
                    bReadingHeader = False
                    bReadingData = True
                ElseIf bReadingHeader = True Then
                    'Build Header 
                    sResult = getCSVField(0, Trim(sLineMIF), " ")
                    ' Only the name, the first space-separated token, is kept; types and sizes are
                    ' not needed for the import.
                    MIDheader.Add(New ExportHelper.FieldDefEntry(sResult, "", 0, 0)) ' fieldname, fieldtype, length and decimals
                ElseIf bReadingData Then
                    'Read MIF - Now convert to JSON
                    sFOID = ""
                    Dim oGeom As Object = ReadMIFgeom(sLineMIF, srMIF)
                    ' A MID line is consumed only when a graphic was read, so pen, brush and other
                    ' non-geometry lines do not shift the pairing.
                    If oGeom <> "" Then
                        sLIneMID = srMID.ReadLine
                        If sLIneMID IsNot Nothing Then
                            sOutJson = ConvertSingleLineMIDtoJSON(MIDheader, sLIneMID, sFOID)
                            sStyle = ExportHelper.FindAppropiateStyle(sFilename)

                            ' Generated numbers are used only for records without their own FOID,
                            ' so the counter advances only then.
                            If sFOID = "" Then
                                sFOID = iFOID.ToString
                                iFOID += 1
                            End If
                            ' The class is always "PC", and ".000" is removed from the geometry.
                            ' Example: POINT(1000.000 2000.000) becomes POINT(1000 2000). The style
                            ' and the MID values follow.
                            swJFL.WriteLine("{" & ExportHelper.mkJSONpair("_CLASS", "PC") & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", oGeom.Replace(".000", "")) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & IIf(sOutJson = "", "", "," & sOutJson) & "},")
                        End If
                    End If
                End If
            Loop
            srMIF.Close()
            srMID.Close()
            swJFL.Close()
            bReturn = True
        Catch
            ' The same locked-file message is raised for any exception inside the Try.
            AddProgress(sMID & " is Locked, unable to convert at this time")
            bReturn = False  'script fail
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds a KML Placemark for one JSON record. The name is the class and FOID, the description
    ''' is an HTML table of every field except _GEOM, and the geometry is converted from grid
    ''' coordinates to longitude,latitude pairs through myCoordSys. Photo values become img tags
    ''' pointing into an images folder. The style URL is the first field of _STYLE, lowercased, plus
    ''' Pin, so "Red,3" gives #redPin; with no style it is yellowPin.
    ''' </summary>
    Private Function ConvertSingleLineJSONtoKMLplacemark(ByRef myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter, ByVal sJSON As String) As String
        Dim JSONlist As List(Of String)
        Dim sResultField As String
        Dim sGeom As String = ""
        Dim sKML As String
        Dim sStartOuterBoundary As String
        Dim sEndOuterBoundary As String
        Dim sTopField As String
        Dim sJobClassName As String
        Dim bJPGadded As Boolean
        Dim sGeomType As String
        Dim sLineStyle As String

        'create the basic Xml placemark
        JSONlist = ExtractJSONFieldNames(sJSON)
        sJobClassName = ExtractJSONfield("_CLASS", sJSON)
        Dim sFoid As String = ExtractJSONfield("_FOID", sJSON)
        sLineStyle = ExtractJSONfield("_STYLE", sJSON)
        sGeomType = ""
        sStartOuterBoundary = ""
        sEndOuterBoundary = ""
        sKML = "<Placemark>" & Environment.NewLine & "<name>" & sJobClassName & " " & sFoid & "</name>" & Environment.NewLine & "<description>" & Environment.NewLine & "<![CDATA[<table border=""0"" width=480>" & Environment.NewLine
        For Each JSONfield In JSONlist
            sResultField = ExtractJSONfield(JSONfield, sJSON)
            bJPGadded = False
            ' Photo values are shown as images in the balloon, using the lowercased expanded path
            ' under images\; IndexOf > 0 needs text before .JPG.
            If sResultField.ToUpper.IndexOf(".JPG") > 0 Then
                sResultField = _myExportHelper.ExpandPathToJPG(sResultField)
                sResultField = "<img src = " & Chr(34) & "images\" & sResultField.ToLower & Chr(34) & " width=""240""></img>"
            ElseIf JSONfield = "_GEOM" Then 'special handling fro kml types (point, & line with trailing 0 coordinate)
                Dim dPT As pelritoMaths.dPT3d
                Dim dX As Double = 0
                Dim dY As Double = 0
                Dim dALT As Double
                If sResultField.StartsWith("POINT") Then
                    dPT = pelritoMaths.WKTtoPT(sResultField)
                    dX = 0
                    dY = 0
                    ' ENZtoLatLngAlt returns latitude into dY and longitude into dX. KML wants
                    ' longitude first, so the pair is written as dX,dY with altitude fixed at 0.
                    myCoordSys.ENZtoLatLngAlt(dPT.X, dPT.Y, dPT.Z, dY, dX, dALT)
                    sGeom = dX.ToString("0.000000") & "," & dY.ToString("0.000000") & ",0"
                    sGeomType = "Point"
                ElseIf sResultField.StartsWith("LINESTRING") Then
                    Dim dLINEpoints As List(Of pelritoMaths.dPT3d)
                    Dim dresult As Double
                    Dim dLNGresult As Double
                    Dim dLATresult As Double
                    Dim count As Integer

                    dLINEpoints = New List(Of pelritoMaths.dPT3d)
                    count = pelritoMaths.WKTtoPTS(sResultField, dLINEpoints)
                    sGeom = ""
                    For Each dPT In dLINEpoints
                        dLATresult = 0
                        dLNGresult = 0
                        myCoordSys.ENZtoLatLngAlt(dPT.X, dPT.Y, dPT.Z, dLATresult, dLNGresult, dresult)
                        ' Each vertex is written as lon,lat,0 at six decimals on its own line.
                        sGeom = sGeom & dLNGresult.ToString("0.000000") & "," & dLATresult.ToString("0.000000") & ",0 " & Environment.NewLine
                    Next
                    sGeomType = "LineString"
                ElseIf sResultField.StartsWith("POLYGON") Then
                    Dim dLineSpoints As List(Of pelritoMaths.dPT3d)
                    Dim dresult As Double
                    Dim dLNGresult As Double
                    Dim dLATresult As Double
                    Dim count As Integer

                    dLineSpoints = New List(Of pelritoMaths.dPT3d)
                    count = pelritoMaths.WKTtoPTS(sResultField, dLineSpoints)
                    ' Polygons need the outerBoundaryIs/LinearRing wrapper around their
                    ' coordinates; points and lines leave these strings empty.
                    sStartOuterBoundary = "<outerBoundaryIs>" & Environment.NewLine & "<LinearRing>" & Environment.NewLine
                    sEndOuterBoundary = "</LinearRing>" & Environment.NewLine & "</outerBoundaryIs>" & Environment.NewLine
                    sGeom = ""
                    For Each dPT In dLineSpoints
                        dLATresult = 0
                        dLNGresult = 0
                        myCoordSys.ENZtoLatLngAlt(dPT.X, dPT.Y, dPT.Z, dLATresult, dLNGresult, dresult)
                        sGeom = sGeom & dLNGresult.ToString("0.000000") & "," & dLATresult.ToString("0.000000") & ",0 " & Environment.NewLine
                    Next
                    sGeomType = "Polygon"
                End If
                ' Setting bJPGadded here keeps the geometry out of the attribute table, so the
                ' coordinates appear only in the geometry element.
                bJPGadded = True
            End If
            If bJPGadded = False Then
                sKML = sKML & "<tr><td>" & JSONfield & "</td><td><b>" & sResultField & "</td></tr>" & Environment.NewLine
            End If
        Next

        sTopField = getCSVField(0, sLineStyle, ",").ToLower
        If sTopField = "" Then sTopField = "yellow"

        sKML = sKML & "</table>" & Environment.NewLine & "]]>" & Environment.NewLine & "</description>"
        sKML = sKML & "<styleUrl>#" & sTopField & "Pin</styleUrl>" & Environment.NewLine & "<" + sGeomType & ">" & Environment.NewLine & sStartOuterBoundary & "<coordinates>" + sGeom + "</coordinates>" & Environment.NewLine & sEndOuterBoundary + "</" + sGeomType + ">" & Environment.NewLine + "</Placemark>" + Environment.NewLine
        Return sKML
    End Function

    ''' <summary>
    ''' Extracts a KMZ into &lt;temp&gt;\KMZ, overwriting files left there earlier, and returns the
    ''' path of tmp\tmp_google.kml inside it, which is the layout mkKMZ creates. Returns an empty
    ''' string when the archive cannot be opened or extracted.
    ''' </summary>
    Private Function UnpackKMZ(ByVal sKMZ As String) As String
        Dim sTmp As String = getTempFolder() & "\KMZ"
        System.IO.Directory.CreateDirectory(sTmp)
        Dim zipper As Ionic.Zip.ZipFile
        Try
            zipper = New Ionic.Zip.ZipFile(sKMZ)
            zipper.ExtractAll(sTmp, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
            zipper.Dispose()
        Catch
            Return ""
        End Try
        Return sTmp & "\tmp\tmp_google.kml"

    End Function

    ''' <summary>
    ''' Turns a KML already written at sKMZ into a KMZ at the same path. The text is copied to the
    ''' temp folder as tmp_google.kml and the original is deleted. A zip is then created holding
    ''' that copy under tmp and every file from an Icons folder beside the output. Returns False if
    ''' any step inside the Try throws.
    ''' </summary>
    Private Function mkKMZ(ByVal sKMZ As String) As Boolean
        Dim sKMZCopy As String
        Dim sIconsFolder As String
        sIconsFolder = IO.Path.GetDirectoryName(sKMZ) & "\Icons"
        sKMZCopy = getTempFolder() & "\tmp_google.kml"
        CopyFile(sKMZ, sKMZCopy)
        Try
            DeleteFile(sKMZ)
            Dim zipme As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(sKMZ)
            zipme.AddFile(sKMZCopy, "\tmp")
            ' Every file in an Icons folder beside the output is packed. A missing folder is
            ' created empty first.
            System.IO.Directory.CreateDirectory(sIconsFolder)
            zipme.AddFiles(System.IO.Directory.GetFiles(sIconsFolder), "\Icons")
            zipme.Save()
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds a reflectivity survey for the job through the REFLECTKML setting in the job's .info
    ''' file, unpacks that KMZ and returns the text from its first &lt;Folder&gt; to the end of its
    ''' last &lt;/Folder&gt;, ready to paste into the KML template. For example, with &lt;Folder&gt;
    ''' at 100 and the last &lt;/Folder&gt; at 500, Substring(100, 409) ends at index 508, the last
    ''' character of the 9-character closing tag. Returns an empty string when the .info file, the
    ''' setting or either tag is missing.
    ''' </summary>
    Private Function GetReflectivitySurveySection(ByVal sJFL As String) As String
        'look for associated reflectivity survey, then extract relevent section from it & json it


        Dim sINFO As String
        Dim sKMZ As String
        Dim sKML As String
        Dim iStart As Integer
        Dim istop As Integer

        sINFO = System.IO.Path.ChangeExtension(sJFL, "info")
        If Not IO.File.Exists(sINFO) Then Return ""
        sKMZ = pelritoUtils.GetSetting("REFLECTKML", sINFO, -1)
        If sKMZ = "" Then Return ""
        sKML = UnpackKMZ(sKMZ)
        sKML = ReadCompleteFile(sKML)
        iStart = sKML.IndexOf("<Folder>")
        istop = sKML.LastIndexOf("</Folder>")
        If iStart <= 0 Or istop <= 0 Then Return ""
        sKML = sKML.Substring(iStart, (istop - iStart) + 9)
        Return sKML
    End Function

    ''' <summary>
    ''' Collects the positions from the $GPGGA lines of a log into one LINESTRING record of class
    ''' GPStrack, whose FOID is GPS followed by field 1 of the first such line. Lines without a '*'
    ''' are skipped. With no usable lines the geometry stays "LINESTRING(", 11 characters, which the
    ''' length check below rejects, so an empty string is returned.
    ''' </summary>
    Private Function LoadLOGasJSON(ByVal sLOG As String) As String
        'read the lat & long points from the LOG file in a GPRS unit
        Dim sr As StreamReader
        Dim sLine As String
        Dim sNodeNme As String
        Dim dLat As Double
        Dim dLng As Double
        Dim sStartLine As String
        Dim sRecord As String
        Dim sJSONNode As String
        Dim iPos As Integer

        If Not IO.File.Exists(sLOG) Then Return ""
        sr = New StreamReader(sLOG)
        sLine = ""
        sNodeNme = ""
        sStartLine = ""
        sJSONNode = ""
        sStartLine = "LINESTRING("
        Do
            sLine = sr.ReadLine
            'expecting $GPGGA,001149.022,5022.7336,N,00043.0999,E,1,11,1.03,240.942,M,47.335,M,,*4C
            If sLine Is Nothing Then Exit Do
            If sLine.StartsWith("$GPGGA") Then
                iPos = sLine.IndexOf("*")
                If iPos > 0 Then
                    'extract the line & checksum from this record
                    sRecord = sLine.Substring(iPos)
                    dLat = getCSVFieldN(1, sRecord, ",")
                    dLng = getCSVFieldN(2, sRecord, ",")
                    sStartLine = sStartLine & dLat.ToString("0.000") & " " & dLng.ToString("0.000") & ","
                    If sNodeNme = "" Then sNodeNme = "GPS" & getCSVFieldN(1, sLine, ",")
                End If
            End If
        Loop

        sr.Close()

        ' At least one point is needed; one point such as "0.000 0.000," already brings the text
        ' to 23 characters.
        If sStartLine.Length < 20 Then Return ""
        sStartLine = sStartLine.Substring(0, sStartLine.Length - 1) & ")"
        sJSONNode = "{" & ExportHelper.mkJSONpair("_CLASS", "GPStrack") & "," & ExportHelper.mkJSONpair("_FOID", sNodeNme) & "," & ExportHelper.mkJSONpair("_GEOM", sStartLine) & "},"
        Return sJSONNode
    End Function

    ''' <summary>
    ''' Looks for a .log file beside the job. When it yields a track, the track is wrapped as a
    ''' single placemark inside a GPSTracks folder for the {GPSTRACK} slot of the KML template;
    ''' otherwise an empty string is returned.
    ''' </summary>
    Private Function GetGPSVideoTrack(ByVal sJFL As String, ByVal myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter) As String
        Dim sLOG As String
        Dim sJSON As String
        Dim sResult As String
        Dim sKML As String
        sLOG = System.IO.Path.ChangeExtension(sJFL, "log")
        If Not IO.File.Exists(sLOG) Then Return ""
        sKML = ""
        sKML = sKML & "<Folder>" & Environment.NewLine
        sKML = sKML & "  <name>GPSTracks</name>" & Environment.NewLine
        sKML = sKML & "<open>0</open>" & Environment.NewLine
        sKML = sKML & "  <visibility>1</visibility>" & Environment.NewLine

        sJSON = LoadLOGasJSON(sLOG)
        If sJSON = "" Then Return ""
        sResult = ConvertSingleLineJSONtoKMLplacemark(myCoordSys, sJSON)
        sKML = sKML & sResult

        sKML = sKML & "</Folder>" & Environment.NewLine
        Return sKML
    End Function

    ''' <summary>
    ''' Writes a KML or KMZ view of a job file. It needs a coordinate system file named by
    ''' GPSCOORDSYS in the Resources folder and the KMLdefinition.KML template. Each class becomes a
    ''' folder of placemarks, and the template's {JOBNAME}, {REFLECTIVITYLAYER}, {GPSTRACK} and
    ''' {JOBDATALAYERS} slots are filled before writing. When the output name ends in .KMZ, the
    ''' written KML is then packed by mkKMZ. Configuration problems and a locked input return False
    ''' with sErrorMsg set.
    ''' </summary>
    Public Function ConvertJFLtoKML(sJFL As String, sKML As String, ByRef sErrorMsg As String) As Boolean
        Dim bReturn As Boolean
        Dim iMode As Integer = 0
        Dim srIn As StreamReader
        Dim sLineIn As String
        Dim srOut As StreamWriter
        Dim sClass As String
        Dim sWorkFolder As String
        Dim sOutKML As String
        Dim sLocalCoordSysfile As String
        Dim sTemplate As String
        Dim CurrentClass As ExportHelper.ClassSummaryType
        Dim sResult As String

        bReturn = False
        sWorkFolder = System.IO.Path.GetDirectoryName(sKML)
        'find projection definition file
        sLocalCoordSysfile = getConfigSetting("GPSCOORDSYS")
        If sLocalCoordSysfile = "" Then
            sErrorMsg = "No CoordSys Defined"
            Return False
        End If
        sLocalCoordSysfile = getMyDaldarixFolder() & "\Resources\" & sLocalCoordSysfile & ".DAT"
        If Not System.IO.File.Exists(sLocalCoordSysfile) Then
            sErrorMsg = "CoordSys Not Found:" & sLocalCoordSysfile
            Return False
        End If
        'find template definition file
        sTemplate = getMyDaldarixFolder() & "\Resources\KMLdefinition.KML"
        If Not System.IO.File.Exists(sTemplate) Then
            sErrorMsg = "KML definition Not Found:" & sTemplate
            Return False
        End If
        'load both
        sOutKML = ReadCompleteFile(sTemplate)

        'load the coord sys
        Dim myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter
        myCoordSys = New pelritoDesktopCoordSys.DesktopCoordSysConverter(sLocalCoordSysfile)
        If myCoordSys Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Coord Sys Failed")
            Return False
        End If

        Dim myClasses As List(Of ExportHelper.ClassSummaryType)
        Dim mylayerlist As String = ""
        ' JPG options are set for the output folder before any placemark expands a photo path.
        _myExportHelper.SetKMLJPGOptions(sWorkFolder)
        myClasses = _myExportHelper.ExtractClassList(sJFL)

        Try
            iMode = 1
            srIn = New StreamReader(sJFL)
            iMode = 3
            For Each CurrentClass In myClasses
                Dim bStartedLayer As Boolean = False
                ' Each class needs its own pass over the file, so the stream is moved back to the
                ' start.
                srIn.BaseStream.Seek(0, SeekOrigin.Begin)
                mylayerlist = mylayerlist & "<Folder>" & Environment.NewLine & "  <name>" & CurrentClass.sClass & "</name>" & Environment.NewLine & "<open>0</open>" & Environment.NewLine & "  <visibility>1</visibility>" & Environment.NewLine
                Do
                    sLineIn = srIn.ReadLine
                    If sLineIn Is Nothing Then Exit Do
                    sClass = ExtractJSONfield("_CLASS", sLineIn)
                    If sClass = CurrentClass.sClass Then
                        sResult = ConvertSingleLineJSONtoKMLplacemark(myCoordSys, sLineIn)
                        mylayerlist = mylayerlist & sResult
                    End If
                Loop
                mylayerlist = mylayerlist & "</Folder>" + Environment.NewLine
            Next
            srIn.Close()
        Catch
            If iMode = 1 Then sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            If iMode = 2 Then sErrorMsg = "Output " & sKML & " is Locked, unable to convert at this time"
            Return False
        End Try
        ' assemble the reflectivity surveys by extracting the relevent parts of the KMZ
        Dim sREFLECTIVITYKMZ As String = GetReflectivitySurveySection(sJFL)
        Dim sGPSVIDEOtrack As String = GetGPSVideoTrack(sJFL, myCoordSys)
        ' The output is opened outside the Try, so a locked output file raises an exception to the
        ' caller.
        srOut = New StreamWriter(sKML)
        'insert the layers * header section
        sOutKML = sOutKML.Replace("{JOBNAME}", System.IO.Path.GetFileNameWithoutExtension(sKML))
        sOutKML = sOutKML.Replace("{REFLECTIVITYLAYER}", sREFLECTIVITYKMZ)
        sOutKML = sOutKML.Replace("{GPSTRACK}", sGPSVIDEOtrack)
        sOutKML = sOutKML.Replace("{JOBDATALAYERS}", mylayerlist)
        'write out the KML
        srOut.Write(sOutKML)
        srOut.Close()
        ' The extension test ignores case; for .KMZ the KML text was first written under that
        ' name, and mkKMZ then replaces it with the archive.
        If System.IO.Path.GetExtension(sKML).ToUpper = ".KMZ" Then
            mkKMZ(sKML)
        End If
        bReturn = True
        Return bReturn
    End Function

    'Job data from Site Inspection (SI) form
    '""Locator Mode"" = 1
    ''IndexFile" = 2
    ''Locate Depth" = 3
    ''Locator Current"=  4
    ''Locator phase"=    5
    ''Find Signal"=  6
    ''Signal Strength"= 7
    ''Gain"=  8

    'GPS file to JOB FILE data FieldDefEntry names (1.3.3 def file)

    'UTC Time
    'Latitude = Northing
    'Latitude Hemisphere - "North"= 1, South = 2
    'Longitude.Easting
    'Longitude Hemispher East= 1, West = 2
    'Fix Quality
    'Number of Satellites
    'Horizontal Dilution of Precision
    'Antenna Altitude
    'Antenna  Altitude Units
    'Datum Height
    'Datum Height Units
    'Time Since Last Update
    'ID, e.g. 0000+U0000
    ' “173800.00”= UTC time;  “4953.70935”= latitude; “1” = north latitude hemisphere;
    '”00647.68431”= longitude; “2” = West longitude hemisphere; “1” = fix quality;
    '“06” = # satellites visible; “01.1” = horizontal dilution of precision;
    '“185.21” = antenna altitude; “M” = meters; “45.930” = constant -- geoid height in metters below ellipsoid;
    ' “M” = meters; “[empty]” = seconds since last update/DGPS stations; “[empty]” = DGPS reference station ID.

    Private Function ConvertSingleLineSurveyCert(ByRef myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter, sJSON As String) As String
        ' Builds one survey CSV row whose cells follow the header in ConvertJFLtoSurveyCert.
        ' Locator readings come from named JSON fields, and the file index is the part of _FOID
        ' after the first '-'. Latitude and longitude follow as absolute values with direction
        ' codes, then fixed values for the columns the job does not hold, then QA, altitude and
        ' the point's Z. Every cell, including the last, is followed by a comma.
        Dim dHt As Double
        Dim sRow As String = ""
        Dim pt As pelritoMaths.dPT3d
        Dim dX As Double = 0
        Dim dY As Double = 0
        Dim sFOID As String
        Dim sJSONgeom As String
        Dim sGeom As String
        Dim sTimeStamp As String
        sFOID = ExtractJSONfield("_FOID", sJSON)
        sJSONgeom = ExtractJSONfield("_GEOM", sJSON)
        pt = pelritoMaths.WKTtoPT(sJSONgeom)
        dX = 0
        dY = 0
        myCoordSys.ENZtoLatLngAlt(pt.X, pt.Y, pt.Z, dY, dX, dHt)
        sGeom = dX.ToString("0.000000") & "," & dY.ToString("0.000000") & ",0"
        sTimeStamp = ExtractJSONfield("CapturedDate", sJSON)

        sRow = sRow & ExtractJSONfield("Mode", sJSON) & ","
        sRow = sRow & getCSVField(1, sFOID, "-") & ","
        sRow = sRow & ExtractJSONfield("Depth", sJSON) & ","
        sRow = sRow & ExtractJSONfield("Current", sJSON) & ","
        sRow = sRow & ExtractJSONfield("Phase", sJSON) & ","
        sRow = sRow & ExtractJSONfield("FaultFindSignal", sJSON) & ","
        sRow = sRow & ExtractJSONfield("SignalStrength", sJSON) & ","
        sRow = sRow & ExtractJSONfield("Gain", sJSON) & ","
        sRow = sRow & sTimeStamp & ","
        ' For latitude -33.5 this writes 33.500000 and then direction 2; zero also gets 2.
        ' Longitude likewise gets 4 when positive and 3 otherwise.
        sRow = sRow & Math.Abs(dY).ToString("0.000000") & ","
        sRow += IIf(dY > 0, "1", "2") & ","
        sRow = sRow & Math.Abs(dX).ToString("0.000000") & ","
        sRow += IIf(dX > 0, "4", "3") & ","
        sRow = sRow & "2" & ","
        sRow = sRow & "9" & ","
        sRow = sRow & ExtractJSONfield("QA", sJSON) & ","
        sRow = sRow & dHt.ToString("0.000") & ","
        sRow = sRow & "1" & ","
        sRow = sRow & pt.Z.ToString("0.000") & ","
        sRow = sRow & "1" & ","
        sRow = sRow & "0" & ","
        sRow = sRow & "1024" & ","
        sRow = sRow & "1" & ","
        ' Only timestamps longer than 10 characters add the last three cells, from characters 0-1,
        ' 3-4 and 6-9; shorter ones leave the row three cells short of the header.
        If sTimeStamp.Length > 10 Then
            'MM/dd/yyyy
            sRow = sRow & sTimeStamp.Substring(0, 2) & ","
            sRow = sRow & sTimeStamp.Substring(3, 2) & ","
            sRow = sRow & sTimeStamp.Substring(6, 4) & ","
        End If
        Return sRow
    End Function

    ''' <summary>
    ''' Writes a survey certificate CSV: a fixed header, then one row for each job record with a
    ''' non-empty _CLASS, in file order, built by ConvertSingleLineSurveyCert. It needs the
    ''' coordinate system named by GPSCOORDSYS to turn each point into latitude and longitude.
    ''' Missing configuration and locked files return False with sErrorMsg set.
    ''' </summary>
    Public Function ConvertJFLtoSurveyCert(sJFL As String, sCSV As String, ByRef sErrorMsg As String) As Boolean
        Dim bReturn As Boolean
        Dim iMode As Integer = 0
        Dim srIn As StreamReader
        Dim srOut As StreamWriter
        Dim sLine As String
        Dim sClass As String
        Dim sOut As String
        Dim sLocalCoordSysfile As String
        Dim sHeader As String
        Dim myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter

        bReturn = False
        'find projection definition file
        sLocalCoordSysfile = getConfigSetting("GPSCOORDSYS")
        If sLocalCoordSysfile = "" Then
            sErrorMsg = "No CoordSys Defined"
            Return False
        End If
        sLocalCoordSysfile = getMyDaldarixFolder() & "\Resources\" & sLocalCoordSysfile & ".DAT"
        If Not System.IO.File.Exists(sLocalCoordSysfile) Then
            sErrorMsg = "CoordSys Not Found:" & sLocalCoordSysfile
            Return False
        End If

        sHeader = "Locator mode,File Index,Locate Depth,Locate Current,Phase,Signal,Signal strength,Gain,GPS UTC,GPS Latitude,GPS Latitude Direction,GPS Longitude,GPS Longitude Direction,GPS Fix Quality,Number of Satellites,Horizontal Dilution,GPS Altitude,GPS Altitude Units,GEO ID Height,GEO ID Units,DGPS Time since Update,DGPS Station ID,Time,Day,Month,Year"
        myCoordSys = New pelritoDesktopCoordSys.DesktopCoordSysConverter(sLocalCoordSysfile)
        If myCoordSys Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Coord Sys Failed")
            Return False
        End If

        Try
            iMode = 1
            srIn = New StreamReader(sJFL)
            iMode = 2
            srOut = New StreamWriter(sCSV)
            iMode = 3
            srOut.WriteLine(sHeader)
            Do
                sLine = srIn.ReadLine
                If sLine Is Nothing Then Exit Do
                sClass = ExtractJSONfield("_CLASS", sLine)
                If sClass <> "" Then
                    sOut = ConvertSingleLineSurveyCert(myCoordSys, sLine)
                    srOut.WriteLine(sOut)
                End If
            Loop
            srIn.Close()
            srOut.Close()
        Catch
            If iMode = 1 Then sErrorMsg = "Input " & sJFL & " is Locked, unable to convert at this time"
            If iMode = 2 Then sErrorMsg = "Output " & sCSV & " is Locked, unable to convert at this time"
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Fills one copy of the TEXT.DXF template with position, height, text, layer, colour and the
    ''' current entity handle in hex, then advances the handle so each entity in the file gets its
    ''' own; handle 620, for example, is written as 26C.
    ''' </summary>
    Private Function WriteDXFText(ByRef sDXFTextDef As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, y As Double, dHgt As Double, sTxt As String, ByVal sLayer As String, ByVal iEntityColor As Integer) As String
        Dim sDXFtext As String
        sDXFtext = sDXFTextDef
        sDXFtext = sDXFtext.Replace("{X}", X.ToString("0.000"))
        sDXFtext = sDXFtext.Replace("{Y}", y.ToString("0.000"))
        sDXFtext = sDXFtext.Replace("{HGT}", dHgt.ToString("0.000"))
        sDXFtext = sDXFtext.Replace("{TEXT}", sTxt)
        sDXFtext = sDXFtext.Replace("{LAYER}", sLayer)
        sDXFtext = sDXFtext.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
        sDXFtext = sDXFtext.Replace("{COLOR}", iEntityColor)
        iDBEntitiyNumber += 1
        Return sDXFtext
    End Function


    ''' <summary>
    ''' Fields starting with '_' are never annotated. The disabled list arrives wrapped in commas,
    ''' so only whole names match: ",Depth,Gain," blocks Depth but not Dep. Pseudo-fields such as
    ''' &lt;FOID&gt; pass unless they are listed.
    ''' </summary>
    Private Function isFieldRequiredinDXF(ByVal sField As String, ByVal sDisabledFields As String) As Boolean
        If sField.StartsWith("_") Then Return False

        If sDisabledFields.Contains("," & sField & ",") Then Return False
        Return True
    End Function

    Private Function SafeLayerName(ByVal sLayer As String) As String
        'make the layer name upper case without spaces, at most 30 characters long
        sLayer = sLayer.ToUpper.Replace(" ", "_")
        ' For example "Cable Location_TEXT_TOP" gives "CABLE_LOCATION_TEXT_TOP".
        If sLayer.Length > 30 Then sLayer = sLayer.Substring(0, 30)
        Return sLayer
    End Function

    ''' <summary>
    ''' Chooses the annotation layer from _iDXFLayeringMode. Mode 1 uses the shared text layer name,
    ''' mode 2 the feature layer passed in, and any other mode a per-feature text layer such as
    ''' CABLE_LOCATION_TEXT_TOP built through SafeLayerName. BuildLayersSection declares the
    ''' matching layers for modes 1 and 3.
    ''' </summary>
    Private Function mkLayerName(ByVal sTextType As String, ByVal sFeatureCode As String) As String
        If _iDXFLayeringMode = 1 Then Return sTextType
        If _iDXFLayeringMode = 2 Then Return sFeatureCode
        Return SafeLayerName(sFeatureCode & "_" & sTextType)
    End Function

    ''' <summary>
    ''' Writes one text line for each field to be annotated, starting at (X, y) and stepping down
    ''' 1.2 text heights each time, so with height 1 the lines sit at y, y-1.2 and y-2.4. Real
    ''' fields are written as name:value, pseudo-fields as the value alone. The class's -DISABLED
    ''' setting in K-DXFannotation.txt lists the fields to leave out. With bExtraAttribs, the FOID
    ''' and feature are added first and Z last.
    ''' </summary>
    Private Function WriteDXFMultipleText(ByRef sDXFTextDef As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, y As Double, ByVal z As Double, dHgt As Double, ByVal sJSON As String, ByVal sClass As String, sLayer As String, bExtraAttribs As Boolean, ByVal iEntityColor As Integer) As String
        Dim sDXFtext As String = ""
        Dim JSONList As List(Of String)
        Dim sField As String
        Dim sDXFentry As String
        Dim sDisabledFields As String
        JSONList = ExtractJSONFieldNames(sJSON)
        sDisabledFields = "," & pelritoUtils.GetSetting(sClass & "-DISABLED", getMyDaldarixFolder() & "\K-DXFannotation.txt", -1) & ","
        If sDisabledFields = ",," And _gLineWalking Then Return "" ' Linewalking only export ( no disabled section.
        If bExtraAttribs Then
            ' Inserting at the front puts FOID and feature above the data lines, and Z goes at the
            ' bottom; these names start with '<', so they are written without a name prefix.
            JSONList.Insert(0, "<FOID>")
            JSONList.Insert(1, "<FEATURE>")
            JSONList.Add("<Z>")
        End If
        For Each sField In JSONList
            sDXFentry = sDXFTextDef
            If isFieldRequiredinDXF(sField, sDisabledFields) Then
                sDXFentry = sDXFentry.Replace("{X}", X.ToString("0.000"))
                sDXFentry = sDXFentry.Replace("{Y}", y.ToString("0.000"))
                sDXFentry = sDXFentry.Replace("{HGT}", dHgt.ToString("0.000"))
                If sField.StartsWith("<") Then
                    sDXFentry = sDXFentry.Replace("{TEXT}", GetExtenedAttribData(sField, sJSON, z))
                Else
                    sDXFentry = sDXFentry.Replace("{TEXT}", sField & ":" & GetExtenedAttribData(sField, sJSON, z))
                End If
                sDXFentry = sDXFentry.Replace("{LAYER}", sLayer)
                sDXFentry = sDXFentry.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
                sDXFentry = sDXFentry.Replace("{COLOR}", iEntityColor)
                iDBEntitiyNumber += 1
                sDXFtext = sDXFtext & sDXFentry
                y = y - (dHgt * 1.2)
            End If
        Next
        Return sDXFtext
    End Function

    ''' <summary>
    ''' Resolves the pseudo-fields &lt;NONE&gt;, &lt;FOID&gt;, &lt;FEATURE&gt; and &lt;Z&gt; used in
    ''' the DXF annotation settings, and looks up any other name as a JSON field. In linewalking
    ''' mode the FOID is cut to its third '-' part, and MarkerPost is removed from the class, so
    ''' class MarkerPostA gives A.
    ''' </summary>
    Private Function GetExtenedAttribData(ByVal sField As String, ByVal sJSON As String, ByVal z As Double) As String
        Dim sAttrib As String = ""
        If sField = "<NONE>" Then Return ""
        If sField = "<FOID>" Then
            sAttrib = ExtractJSONfield("_FOID", sJSON)
            If _gLineWalking Then sAttrib = getCSVField(2, sAttrib, "-")
            Return sAttrib
        End If

        If sField = "<FEATURE>" Then
            sAttrib = ExtractJSONfield("_CLASS", sJSON)
            If _gLineWalking Then sAttrib = sAttrib.Replace("MarkerPost", "")
            Return sAttrib
        End If

        If sField = "<Z>" Then
            Return z.ToString("0.000")
        End If
        Return ExtractJSONfield(sField, sJSON)
    End Function

    ''' <summary>
    ''' In linewalking mode, sets the colour and, for RD8K, the layer. The colour starts from the
    ''' record's _STYLE. An RD8K record moves to the DepthOfCover layer and, when it has a Depth, is
    ''' coloured by Depth/100: 120 gives 1.2 and green, 75 gives 0.75 and orange, 50 gives 0.5 and
    ''' red. Other records turn blue when the JSON holds "Good" anywhere and red when it holds
    ''' "Poor"; red wins when both appear.
    ''' </summary>
    Private Sub LineWalkingRelayerAndColor(ByVal sJSON As String, ByRef iEntityColor As Integer, ByRef sLayer As String)
        Dim sAttrib As String
        iEntityColor = GetACADColor(ExtractJSONfield("_STYLE", sJSON))
        If sLayer = "RD8K" Then
            sLayer = "DepthOfCover"
            sAttrib = ExtractJSONfield("Depth", sJSON)
            If sAttrib <> "" Then
                Dim iDepth As Double = ToDouble(sAttrib) / 100
                iEntityColor = GetACADColor("Green")
                If iDepth < 0.9 Then iEntityColor = GetACADColor("Orange")
                If iDepth < 0.6 Then iEntityColor = GetACADColor("Red")
            End If
        Else
            If sJSON.Contains("""Good""") Then iEntityColor = GetACADColor("Blue")

            If sJSON.Contains("""Poor""") Then iEntityColor = GetACADColor("Red")

        End If
    End Sub

    ''' <summary>
    ''' Fills the POINT.DXF insert template for one point. The block is Symbol&lt;n&gt;, with n
    ''' taken from the second field of _STYLE, so "Red,12" gives Symbol12; n is 1 when there is no
    ''' style or the number is above 99. The block is scaled by the text height and placed on the
    ''' class layer from SafeLayerName. The colour stays 256 unless linewalking supplies one. Uses
    ''' one entity handle.
    ''' </summary>
    Private Function WriteDXFPoint(ByVal sDXFPOINTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, y As Double, ByVal z As Double, ByVal strID As String, ByVal sClass As String, ByVal sJSON As String) As String
        'creates an insert entity for the point symbol
        Dim sDXFPoint As String

        Dim sLayer As String = sClass
        Dim iEntityColor As Integer
        Dim iSymbol As Integer
        Dim sStyle As String
        sDXFPoint = sDXFPOINTtemplate
        sLayer = SafeLayerName(sClass)
        sStyle = ExtractJSONfield("_STYLE", sJSON)
        iSymbol = 1
        iEntityColor = 256
        If sStyle <> "" Then
            iSymbol = pelritoUtils.ToInt(getCSVField(1, sStyle, ","))
        End If
        If iSymbol > 99 Then iSymbol = 1
        If _gLineWalking = True Then
            LineWalkingRelayerAndColor(sJSON, iEntityColor, sLayer)
        End If
        sDXFPoint = sDXFPoint.Replace("{X}", X.ToString("0.000"))
        sDXFPoint = sDXFPoint.Replace("{Y}", y.ToString("0.000"))
        sDXFPoint = sDXFPoint.Replace("{Z}", z.ToString("0.000"))
        sDXFPoint = sDXFPoint.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
        sDXFPoint = sDXFPoint.Replace("{LAYER}", sLayer)
        sDXFPoint = sDXFPoint.Replace("{BLOCKNAME}", "Symbol" & iSymbol)
        sDXFPoint = sDXFPoint.Replace("{SCALE}", _dDXFTextHeight.ToString("0.00"))
        sDXFPoint = sDXFPoint.Replace("{COLOR}", iEntityColor)
        iDBEntitiyNumber += 1
        Return sDXFPoint

    End Function

    ''' <summary>
    ''' Writes the annotation around a point: a top text above and a bottom text below, both two
    ''' text heights to the left, and the field list to the right. Top and bottom come from the
    ''' class's -TOP and -BOTTOM settings and default to the FOID and the feature name; when -TOP is
    ''' missing, the field list also loses its extra FOID, feature and Z lines. With height 1 the
    ''' top text sits at (X-2, y+0.8) and the bottom at (X-2, y-1.8).
    ''' </summary>
    Private Function WriteDXFAnnotatePoint(ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal X As Double, y As Double, ByVal z As Double, ByVal strID As String, ByVal sClass As String, ByVal sJSON As String) As String
        'creates the annotation text for a point, plus attribs for FOID & Class name.
        Dim sDXFTextInsert As String = ""
        Dim iTextHgt As Double
        Dim iDeltaHorz As Double
        Dim bBoxTopRight As Boolean
        Dim iOffset As Double
        Dim sDisabledFieldsString As String
        Dim sSettingsFile As String
        Dim sTopValue As String
        Dim sBottomValue As String
        Dim sDataLayer As String
        Dim iDXF_ColourNumber As Integer

        iTextHgt = _dDXFTextHeight
        iDeltaHorz = iTextHgt * 0.8
        bBoxTopRight = True
        sDataLayer = sClass.Replace(" ", "_")

        'decide on layer  (e.g. RD4 - Syphon Unit)
        iDXF_ColourNumber = 256

        ' Linewalking can change both the colour and the layer base used for the three text layers
        ' below.
        If _gLineWalking = True Then LineWalkingRelayerAndColor(sJSON, iDXF_ColourNumber, sDataLayer)

        sSettingsFile = getMyDaldarixFolder() & "\K-DXFannotation.txt"

        sDisabledFieldsString = pelritoUtils.GetSetting(sClass & "-DISABLED", sSettingsFile, -1)
        sTopValue = pelritoUtils.GetSetting(sClass & "-TOP", sSettingsFile, -1)
        If sTopValue = "" Then
            sTopValue = "<FOID>"
            bBoxTopRight = False ' place text on left
        End If
        sBottomValue = pelritoUtils.GetSetting(sClass & "-BOTTOM", sSettingsFile, -1)
        If sBottomValue = "" Then
            sBottomValue = "<FEATURE>"
        End If
        'build the attrib databox - "-TOP" & "BOTTOM" in settings file

        Dim sTopText As String = ""
        Dim sBottonmText As String = ""

        ' A -TOP or -BOTTOM setting of <NONE> gives empty text, which suppresses that line.
        sTopText = GetExtenedAttribData(sTopValue, sJSON, z)
        sBottonmText = GetExtenedAttribData(sBottomValue, sJSON, z)


        If sTopText <> "" Then
            sDXFTextInsert = sDXFTextInsert & WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, X - (iTextHgt * 2), y + iDeltaHorz, iTextHgt, sTopText, (mkLayerName("TEXT_TOP", sDataLayer)), iDXF_ColourNumber)
        End If

        If sBottonmText <> "" Then
            sDXFTextInsert = sDXFTextInsert & WriteDXFText(sDXFTEXTtemplate, iDBEntitiyNumber, X - (iTextHgt * 2), y - (iTextHgt + iDeltaHorz), iTextHgt, sBottonmText, (mkLayerName("TEXT_BOTTOM", sDataLayer)), iDXF_ColourNumber)
        End If
        'create the text data at the correct relative posistion 
        'calculate next Y position from 
        iOffset = Math.Max(sTopText.Length, sBottonmText.Length) * (iTextHgt * 0.7)
        ' The data column starts 0.7 text heights to the right of X for each character of the
        ' longer of the top and bottom texts; two 4-character texts at height 1 put it at X+2.8.
        If sJSON <> "" Then
            sDXFTextInsert = sDXFTextInsert & WriteDXFMultipleText(sDXFTEXTtemplate, iDBEntitiyNumber, X + iOffset, y + iDeltaHorz, z, iTextHgt, sJSON, sClass, (mkLayerName("TEXT_DATA", sDataLayer)), bBoxTopRight, iDXF_ColourNumber)
        End If
        Return sDXFTextInsert


    End Function

    ''' <summary>
    ''' Fills the POLYLINE.DXF template for a line or polygon. It uses one handle for the polyline,
    ''' one per vertex and one for the closing {DBEND}, so three vertices starting at 26C use
    ''' handles 26C to 270. The joined vertex text loses its last two characters before insertion,
    ''' and the closed flag is 1 for polygons. Needs at least one point; ProcessSingleRecord2 calls
    ''' it only for two or more.
    ''' </summary>
    Private Function WriteDXFPoly(ByRef sDXFPolyLineDef As String, ByRef sDXFPolyLineVertexDef As String, ByRef sDXFTEXTtemplate As String, ByRef iDBEntitiyNumber As Integer, ByVal pts As List(Of pelritoMaths.dPT3d), ByVal strID As String, ByVal sClass As String, ByVal strDB As String, ByVal bClosed As Boolean) As String
        Dim sDXFpolyline As String
        Dim sDXFVertexes As String
        Dim mypt As pelritoMaths.dPT3d
        Dim sVertex As String
        Dim dHeight As Double
        Dim iHalfHeight As Double
        Dim sLayer As String
        sDXFpolyline = sDXFPolyLineDef
        sDXFVertexes = ""
        dHeight = 2
        iHalfHeight = dHeight / 2
        sLayer = SafeLayerName(sClass)
        sDXFpolyline = sDXFpolyline.Replace("{LAYER}", sLayer)
        sDXFpolyline = sDXFpolyline.Replace("{CLOSEDFLAG}", IIf(bClosed, "1", "0"))
        sDXFpolyline = sDXFpolyline.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
        iDBEntitiyNumber += 1
        For Each mypt In pts
            sVertex = sDXFPolyLineVertexDef
            sVertex = sVertex.Replace("{X}", mypt.X.ToString("0.000"))
            sVertex = sVertex.Replace("{Y}", mypt.Y.ToString("0.000"))
            sVertex = sVertex.Replace("{Z}", mypt.Z.ToString("0.000"))
            sVertex = sVertex.Replace("{LAYER}", sLayer)
            sVertex = sVertex.Replace("{DB}", iDBEntitiyNumber.ToString("X"))
            iDBEntitiyNumber += 1
            sDXFVertexes = sDXFVertexes & sVertex
        Next

        sDXFVertexes = sDXFVertexes.Substring(0, sDXFVertexes.Length - 2)
        sDXFpolyline = sDXFpolyline.Replace("{VERTEXLIST}", sDXFVertexes)
        sDXFpolyline = sDXFpolyline.Replace("{DBEND}", iDBEntitiyNumber.ToString("X"))
        iDBEntitiyNumber += 1
        Return sDXFpolyline

    End Function

    ''' <summary>
    ''' Fills one layer.DXF entry with a name and a colour number. Only spaces are replaced, so
    ''' callers pass names that have already been through SafeLayerName, apart from the fixed CAD
    ''' layer.
    ''' </summary>
    Private Function BuildLayerDef(ByVal sLayerTemplate As String, ByVal sClass As String, ByVal iColor As Integer) As String
        Dim sLayerDef As String
        sLayerDef = sLayerTemplate
        sLayerDef = sLayerDef.Replace("{LAYER}", sClass.Replace(" ", "_"))
        sLayerDef = sLayerDef.Replace("{COLOR}", iColor.ToString)
        Return sLayerDef
    End Function

    ''' <summary>
    ''' Maps the colour name in the first comma field of a style to a DXF colour number, so
    ''' "Orange,5" gives 30. Names match case-sensitively, and anything unrecognised, including an
    ''' empty style, gives 1, the same as Red.
    ''' </summary>
    Private Function GetACADColor(ByVal sStyle As String) As Integer
        Dim sColor As String
        sColor = getCSVField(0, sStyle, ",")
        If sColor = "Red" Then Return 1
        If sColor = "Yellow" Then Return 2
        If sColor = "Green" Then Return 3
        If sColor = "Cyan" Then Return 4
        If sColor = "Blue" Then Return 5
        If sColor = "Purple" Then Return 6
        If sColor = "Black" Then Return 7
        If sColor = "White" Then Return 10
        If sColor = "Orange" Then Return 30
        If sColor = "Gray" Then Return 8
        Return 1

    End Function

    ''' <summary>
    ''' Builds the LAYER table: a CAD layer, the shared text layers in mode 1, then one layer per
    ''' class, plus three text layers per class in mode 3. Class colours come from the class style
    ''' when it has one; otherwise they cycle from 1 to 6. The counter continues from a style
    ''' colour, so after a class styled Orange (30) the next unstyled class wraps to 1.
    ''' </summary>
    Private Function BuildLayersSection(ByVal sJFL As String) As String
        Dim sLayersDef As String
        Dim sLayerDefs As String
        Dim sLayerFile As String
        Dim iColor As Integer
        Dim CLassDetails As List(Of ExportHelper.ClassSummaryType)
        Dim CurrentClass As ExportHelper.ClassSummaryType
        Dim sLayerRootName As String
        Dim sColorInstructions As String
        sLayersDef = ""
        sLayerFile = getMyDaldarixFolder() & "\Resources\layer.DXF"
        sLayerDefs = ReadCompleteFile(sLayerFile)
        sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, "CAD", 7)
        If _iDXFLayeringMode = 1 Then
            sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName("TEXT_TOP"), 7)
            sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName("TEXT_BOTTOM"), 7)
            sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName("TEXT_DATA"), 7)
        End If

        CLassDetails = _myExportHelper.ExtractClassList(sJFL)
        iColor = 1
        For Each CurrentClass In CLassDetails
            sColorInstructions = ExportHelper.FindAppropiateStyle(CurrentClass.sClass)
            If sColorInstructions <> "" Then
                iColor = GetACADColor(sColorInstructions)
            End If

            sLayerRootName = CurrentClass.sClass
            sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName(sLayerRootName), iColor)
            If _iDXFLayeringMode = 3 Then 'separated text layers
                sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName(sLayerRootName & "_TEXT_TOP"), iColor)
                sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName(sLayerRootName & "_TEXT_BOTTOM"), iColor)
                sLayersDef = sLayersDef & BuildLayerDef(sLayerDefs, SafeLayerName(sLayerRootName & "_TEXT_DATA"), iColor)
            End If
            iColor = iColor + 1
            If iColor >= 7 Then iColor = 1
        Next
        ' Only CR is trimmed, as the CRLF string did where it was written, so the last two
        ' characters dropped below are the final CRLF of the layer.DXF fragments.
        sLayersDef = sLayersDef.Trim(vbCr)
        sLayersDef = sLayersDef.Substring(0, sLayersDef.Length - 2)
        Return sLayersDef
    End Function

    ''' <summary>
    ''' Writes the DXF entities for one record. A point gets a symbol insert and its annotation. A
    ''' line or polygon with at least two vertices gets a polyline and the same annotation, placed
    ''' at the middle of a middle segment. The four templates are read from Resources on the first
    ''' call and kept in Static variables for this instance, so later records reuse them.
    ''' </summary>
    Private Function ProcessSingleRecord2(ByVal sClass As String, ByVal sGEOM As String, ByVal sJSON As String, ByRef iDBEntitiyNumber As Integer) As String
        Dim dPt1 As pelritoMaths.dPT3d
        Dim iMid As Integer
        Static sPointInsert As String = ""
        Static sPolyLineDef As String = ""
        Static sVertexDef As String = ""
        Static sTextInsert As String = ""
        Dim sDXFEntity As String = ""
        'Fill the Static string variables with the DXF templates if they are blank  ( i.e. 1st time)
        If sPolyLineDef = "" Then
            sPointInsert = ReadCompleteFile(getMyDaldarixFolder() & "\Resources\POINT.DXF")
            sPolyLineDef = ReadCompleteFile(getMyDaldarixFolder() & "\Resources\POLYLINE.DXF")
            sVertexDef = ReadCompleteFile(getMyDaldarixFolder() & "\Resources\VERTEX.DXF")
            sTextInsert = ReadCompleteFile(getMyDaldarixFolder() & "\Resources\TEXT.DXF")
        End If

        'start ents
        'get class templates & write record
        Dim strID As String
        strID = ExtractJSONfield("_FOID", sJSON)
        If sGEOM.StartsWith("POINT") Then
            Dim dPT As pelritoMaths.dPT3d
            dPT = pelritoMaths.WKTtoPT(sGEOM)
            sDXFEntity = sDXFEntity & WriteDXFPoint(sPointInsert, iDBEntitiyNumber, dPT.X, dPT.Y, dPT.Z, strID, sClass, sJSON)
            sDXFEntity = sDXFEntity & WriteDXFAnnotatePoint(sTextInsert, iDBEntitiyNumber, dPT.X, dPT.Y, dPT.Z, strID, sClass, sJSON)
        ElseIf sGEOM.StartsWith("LINESTRING") Or sGEOM.StartsWith("POLYGON") Then
            Dim bClosed As Boolean = False
            Dim iPTcount As Integer
            Dim pts1 As List(Of pelritoMaths.dPT3d)
            pts1 = New List(Of pelritoMaths.dPT3d)
            iPTcount = pelritoMaths.WKTtoPTS(sGEOM, pts1)
            If iPTcount > 1 Then
                If sGEOM.StartsWith("POLYGON") Then bClosed = True
                sDXFEntity = sDXFEntity & WriteDXFPoly(sPolyLineDef, sVertexDef, sTextInsert, iDBEntitiyNumber, pts1, strID, sClass, sJSON, bClosed)
                'calculate annotate location of midpoint
                iMid = Int(pts1.Count / 2)
                ' The annotation goes halfway along the segment from iMid to iMid+1. Five vertices
                ' give iMid 2 and segment 2-3. Two vertices give 1, which is the last index, so it
                ' steps back to segment 0-1. The Z of the first vertex is used.
                If iMid = pts1.Count - 1 Then iMid = iMid - 1
                dPt1 = New pelritoMaths.dPT3d((pts1.Item(iMid).X + pts1.Item(iMid + 1).X) / 2, (pts1.Item(iMid).Y + pts1.Item(iMid + 1).Y) / 2, pts1.First.Z)
                sDXFEntity = sDXFEntity & WriteDXFAnnotatePoint(sTextInsert, iDBEntitiyNumber, dPt1.X, dPt1.Y, dPt1.Z, strID, sClass, sJSON)
            End If
        End If

        Return sDXFEntity
    End Function

    ''' <summary>
    ''' Concatenates the entities of every job record that has both a class and a geometry, in file
    ''' order, advancing the shared handle counter through ProcessSingleRecord2. When the result is
    ''' longer than two characters, its last two are removed before it goes into the {ENTITIES}
    ''' slot.
    ''' </summary>
    Private Function BuildEntitiesSection(ByVal sJFL As String, ByRef iDBEntitiyNumber As Integer) As String
        Dim sEntities As String = ""
        Dim srJFL As StreamReader
        Dim sJFLline As String
        Dim sClass As String
        Dim sGEOM As String
        srJFL = New StreamReader(sJFL)
        sJFLline = ""
        Do
            sJFLline = srJFL.ReadLine
            If sJFLline Is Nothing Then Exit Do
            sClass = ExtractJSONfield("_CLASS", sJFLline)
            sGEOM = ExtractJSONfield("_GEOM", sJFLline)
            If Not sClass = "" And Not sGEOM = "" Then
                sEntities = sEntities & ProcessSingleRecord2(sClass, sGEOM, sJFLline, iDBEntitiyNumber)
            End If
        Loop
        srJFL.Close()
        If sEntities.Length > 2 Then
            sEntities = sEntities.Substring(0, sEntities.Length - 2)
        End If
        Return sEntities
    End Function

    ''' <summary>
    ''' Exports a job file to DXF by filling Template.DXF: the layer table from BuildLayersSection,
    ''' the entities from BuildEntitiesSection, and {NEXTSEED} with the handle counter after all
    ''' entities. Layering mode, text height and linewalking are read from the configuration first,
    ''' because the builders read them from instance fields. Returns False only when the job file
    ''' does not exist; other failures raise an exception to the caller.
    ''' </summary>
    Public Function ConvertJFLtoDXF(ByVal sJFL As String, sDXFFile As String, ByRef sErrorMsg As String) As Boolean
        Dim sDXF As String 'output string
        Dim sDXFTemplate As String
        Dim iMode As Integer
        Dim iDBEntitiyNumber As Integer
        Dim sLayers As String
        Dim sEntities As String

        sDXFTemplate = getMyDaldarixFolder() & "\Resources\Template.DXF"
        iMode = 0

        sDXF = ReadCompleteFile(sDXFTemplate)

        If Not IO.File.Exists(sJFL) Then Return False

        If getConfigSetting("DXFLINEWALKING") = "1" Then
            _gLineWalking = True
        End If


        ' DXFLAYERINGMODE is stored one higher: setting 0 gives mode 1, 1 gives 2 and 2 gives 3; a
        ' result of 0, from setting -1, falls back to mode 2.
        _iDXFLayeringMode = ToInt(getConfigSetting("DXFLAYERINGMODE")) + 1
        If _iDXFLayeringMode = 0 Then _iDXFLayeringMode = 2 'first layered mode is 1
        _dDXFTextHeight = ToDouble(getConfigSetting("DXFTEXTHEIGHT"))
        If _dDXFTextHeight = 0 Then _dDXFTextHeight = 1
        ' Entity handles start at 620, written in hex as 26C, and every writer advances this
        ' counter.
        iDBEntitiyNumber = 620
        sLayers = BuildLayersSection(sJFL)
        sEntities = BuildEntitiesSection(sJFL, iDBEntitiyNumber)


        ' Replaced only after the entities are built, so the seed is one past the last handle
        ' used.
        sDXF = sDXF.Replace("{NEXTSEED}", iDBEntitiyNumber.ToString("X"))
        sDXF = sDXF.Replace("{LAYERS}", sLayers)
        sDXF = sDXF.Replace("{ENTITIES}", sEntities)
        pelritoUtils.WriteCompleteFile(sDXFFile, sDXF)

        Return True
    End Function

    ''' <summary>
    ''' Reads the group-code/value pairs of a POINT or INSERT entity until a code 0 line. The class
    ''' comes from code 8 unless that is 0, and the position from codes 10, 20 and 30. The value
    ''' after that 0 is left unread, so ConvertDXFtoJFL's next ReadLine gets the next entity's type
    ''' name. Points with X or Y at or below 0 give an empty string; otherwise the result is a
    ''' record with class, FOID, a 3D POINT and the class style.
    ''' </summary>
    Private Function ConvertSingleDXFPoint(ByVal lFOID As Long, sr As StreamReader)
        Dim sJson As String = ""
        Dim sClass As String
        Dim sFOID As String
        Dim sGeom As String
        Dim xcoord As Double = 0
        Dim ycoord As Double = 0
        Dim elev As Double = 0
        Dim sStyle As String
        sClass = "PNT"
        sFOID = lFOID.ToString
        Dim sDXFcode As String
        Dim sDXFvalue As String


        Do
            ' At the end of the file ReadLine returns Nothing and Trim then throws;
            ' ConvertDXFtoJFL catches that and reports the file as locked.
            sDXFcode = sr.ReadLine.Trim
            If sDXFcode.Trim = "0" Then Exit Do 'start of next segment
            sDXFvalue = sr.ReadLine.Trim
            If sDXFcode = "8" Then
                If sDXFvalue <> "0" Then sClass = sDXFvalue
            End If
            If sDXFcode = "10" Then xcoord = ToDouble(sDXFvalue)
            If sDXFcode = "20" Then ycoord = ToDouble(sDXFvalue)
            If sDXFcode = "30" Then elev = ToDouble(sDXFvalue)
        Loop
        If xcoord <= 0 Or ycoord <= 0 Then Return ""
        sGeom = "POINT(" & xcoord.ToString("0.000") & " " & ycoord.ToString("0.000") & " " & elev.ToString("0.000") & ")"
        sStyle = ExportHelper.FindAppropiateStyle(sClass)

        sJson = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "},"

        Return sJson

    End Function


    ''' <summary>
    ''' Reads an LWPOLYLINE's pairs up to the next code 0. A vertex is added each time code 20
    ''' arrives, using the last code 10 value as X, so each 10/20 pair gives one point with Z 0.
    ''' Code 70 with value 1 marks the line closed; the first point is then appended again, and
    ''' PolyLinetoWKT receives an explicitly closed list with the flag cleared. Returns an empty
    ''' string when no vertex was read.
    ''' </summary>
    Private Function ConvertSingleDXFLWPolyLine(ByVal lFOID As Long, sr As StreamReader)
        Dim sJson As String = ""
        Dim sClass As String
        Dim sFOID As String
        Dim sGeom As String
        Dim sStyle As String
        Dim xcoord As Double = 0
        Dim ycoord As Double = 0
        Dim sDXFcode As String
        Dim sDXFvalue As String
        Dim GeomPts As List(Of pelritoMaths.dPT3d)
        Dim bReadSecondCoords As Boolean = False
        Dim bClosed As Boolean = False

        sClass = "LINE"
        sFOID = lFOID.ToString
        GeomPts = New List(Of pelritoMaths.dPT3d)

        bReadSecondCoords = False
        bClosed = False
        Do
            sDXFcode = sr.ReadLine.Trim
            If sDXFcode.Trim = "0" Then Exit Do 'start of next segment
            sDXFvalue = sr.ReadLine.Trim
            If sDXFcode = "8" Then
                If sDXFvalue <> "0" Then sClass = sDXFvalue
            End If
            If sDXFcode = "10" Then xcoord = ToDouble(sDXFvalue)
            If sDXFcode = "20" Then
                ycoord = ToDouble(sDXFvalue)
                bReadSecondCoords = True
            End If
            If sDXFcode = "70" Then
                If sDXFvalue = "1" Then bClosed = True
            End If
            If bReadSecondCoords = True Then 'both coords of the vertex are read = add them to the list
                GeomPts.Add(New pelritoMaths.dPT3d(xcoord, ycoord, 0))
                bReadSecondCoords = False
            End If
        Loop
        If GeomPts.Count = 0 Then Return ""
        If bClosed Then
            GeomPts.Add(GeomPts.First)
            bClosed = False 'as no longer needed to mark as closed
        End If
        sGeom = pelritoMaths.PolyLinetoWKT(GeomPts, bClosed)
        sStyle = ExportHelper.FindAppropiateStyle(sClass)
        sJson = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "},"
        Return sJson

    End Function


    ''' <summary>
    ''' Reads an old-style POLYLINE with its VERTEX entities up to SEQEND. Unlike the other readers,
    ''' it reads the value together with each code, so a code 0 marks the start of the next
    ''' sub-entity. At that point the X and Y gathered so far are saved as a point when both are
    ''' non-zero, and the loop stops if the sub-entity is SEQEND. Non-zero coordinates of the
    ''' POLYLINE header itself are included. The Z values read are not kept in the points.
    ''' </summary>
    Private Function ConvertSingleDXFPolyLine(ByVal lFOID As Long, sr As StreamReader)
        Dim sJson As String = ""
        Dim sClass As String
        Dim sFOID As String
        Dim sGeom As String
        Dim xcoord As Double = 0
        Dim ycoord As Double = 0
        Dim sStyle As String
        Dim layer As String
        Dim sDXFcode As String
        Dim sDXFvalue As String
        Dim GeomPts As List(Of pelritoMaths.dPT3d)
        Dim bReadSecondCoords As Boolean = False
        Dim bClosed As Boolean = False
        Dim Zcoord As Double

        sClass = "LINE"
        sFOID = lFOID.ToString
        GeomPts = New List(Of pelritoMaths.dPT3d)

        bReadSecondCoords = False
        bClosed = False
        layer = ""
        Do
            sDXFcode = sr.ReadLine.Trim
            sDXFvalue = sr.ReadLine.Trim
            If sDXFcode.Trim = "0" Then
                If (xcoord <> 0 And ycoord <> 0) Then 'save out last point
                    GeomPts.Add(New pelritoMaths.dPT3d(xcoord, ycoord, 0))
                    xcoord = 0
                    ycoord = 0
                    Zcoord = 0
                End If
                ' The SEQEND line is consumed here, so the lines after it are scanned by
                ' ConvertDXFtoJFL as ordinary lines until one names an entity or ENDSEC.
                If sDXFvalue = "SEQEND" Then Exit Do 'start of next segment
            End If
            If sDXFcode = "8" Then 'layer name
                If sDXFvalue <> "0" Then sClass = sDXFvalue
            End If
            If sDXFcode = "10" Then xcoord = ToDouble(sDXFvalue)
            If sDXFcode = "20" Then ycoord = ToDouble(sDXFvalue)
            If sDXFcode = "30" Then Zcoord = ToDouble(sDXFvalue)
            If sDXFcode = "70" Then
                If sDXFvalue = "1" Then bClosed = True
            End If
            If sDXFcode = "5" And layer = "" Then layer = sDXFvalue
        Loop
        If GeomPts.Count = 0 Then Return ""
        If bClosed Then
            GeomPts.Add(GeomPts.First)
            bClosed = False 'as no longer needed to mark as closed
        End If
        sGeom = pelritoMaths.PolyLinetoWKT(GeomPts, bClosed)
        sStyle = ExportHelper.FindAppropiateStyle(sClass)
        sJson = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "},"
        Return sJson
    End Function

    ''' <summary>
    ''' Reads a LINE entity: codes 10/20 give the start and 11/21 the end. A record is written only
    ''' when code 21 was seen, as a two-point LINESTRING with Z 0. The class comes from the layer
    ''' unless that is 0.
    ''' </summary>
    Private Function ConvertSingleDXFLine(ByVal lFOID As Long, sr As StreamReader)
        Dim sJson As String = ""
        Dim sClass As String
        Dim sFOID As String
        Dim sGeom As String
        Dim xcoord As Double = 0
        Dim ycoord As Double = 0
        Dim Zcoord As Double = 0
        Dim Xcoord2 As Double = 0
        Dim ycoord2 As Double = 0
        Dim Zcoord2 As Double = 0
        Dim sStyle As String
        Dim layer As String
        Dim sDXFcode As String
        Dim sDXFvalue As String
        Dim GeomPts As List(Of pelritoMaths.dPT3d)
        Dim bReadSecondCoords As Boolean = False
        Dim bClosed As Boolean = False

        sClass = "LINE"
        sFOID = lFOID.ToString
        GeomPts = New List(Of pelritoMaths.dPT3d)

        bReadSecondCoords = False
        bClosed = False
        layer = ""
        Do
            sDXFcode = sr.ReadLine.Trim
            If sDXFcode.Trim = "0" Then
                Exit Do 'start of next segment
            End If
            sDXFvalue = sr.ReadLine.Trim

            If sDXFcode = "8" Then 'layer name
                If sDXFvalue <> "0" Then sClass = sDXFvalue
            End If
            If sDXFcode = "10" Then xcoord = ToDouble(sDXFvalue)
            If sDXFcode = "20" Then ycoord = ToDouble(sDXFvalue)
            If sDXFcode = "30" Then Zcoord = ToDouble(sDXFvalue)
            If sDXFcode = "11" Then Xcoord2 = ToDouble(sDXFvalue)
            If sDXFcode = "21" Then
                ycoord2 = ToDouble(sDXFvalue)
                bReadSecondCoords = True
            End If
            If sDXFcode = "31" Then Zcoord2 = ToDouble(sDXFvalue)

            If sDXFcode = "5" And layer = "" Then layer = sDXFvalue
        Loop
        If bReadSecondCoords Then
            GeomPts.Add(New pelritoMaths.dPT3d(xcoord, ycoord, 0))
            GeomPts.Add(New pelritoMaths.dPT3d(Xcoord2, ycoord2, 0))

        End If
        If GeomPts.Count = 0 Then Return ""
        sGeom = pelritoMaths.PolyLinetoWKT(GeomPts, bClosed)
        sStyle = ExportHelper.FindAppropiateStyle(sClass)
        sJson = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "},"
        Return sJson
    End Function

    ''' <summary>
    ''' Reads a TEXT entity into a TEXT-class point record with the string (code 1) as TEXTSTR, the
    ''' height (code 40, default 1) as TEXTHGT and the rotation (code 50, default 0) as TEXTROT,
    ''' each to one decimal. Records without text or without a code 20 are dropped. The layer is not
    ''' read, so every text lands in class TEXT, and no _STYLE is written.
    ''' </summary>
    Private Function ConvertSingleDXFText(ByVal lFOID As Long, sr As StreamReader)
        Dim sJson As String = ""
        Dim sClass As String
        Dim sFOID As String
        Dim sGeom As String
        Dim xcoord As Double = 0
        Dim ycoord As Double = 0
        Dim zcoord As Double = 0
        Dim sDXFcode As String
        Dim sDXFvalue As String
        Dim bReadCoords As Boolean = False
        Dim layer As String
        Dim txtHgt As Double
        Dim txtLabel As String
        Dim txtRot As Double

        sClass = "TEXT"
        sFOID = lFOID.ToString

        bReadCoords = False
        layer = ""
        txtHgt = 1
        txtRot = 0
        txtLabel = ""
        Do
            sDXFcode = sr.ReadLine.Trim

            If sDXFcode.Trim = "0" Then
                Exit Do
            End If
            sDXFvalue = sr.ReadLine.Trim

            If sDXFcode = "10" Then xcoord = ToDouble(sDXFvalue)
            If sDXFcode = "20" Then
                ycoord = ToDouble(sDXFvalue)
                bReadCoords = True

            End If
            If sDXFcode = "30" Then zcoord = ToDouble(sDXFvalue)

            If sDXFcode = "40" Then txtHgt = ToDouble(sDXFvalue)
            If sDXFcode = "1" Then txtLabel = sDXFvalue
            If sDXFcode = "50" Then txtRot = ToDouble(sDXFvalue)

            If sDXFcode = "5" And layer = "" Then layer = sDXFvalue
        Loop
        If txtLabel = "" Or bReadCoords = False Then Return ""
        sGeom = pelritoMaths.PTtoWKT(New pelritoMaths.dPT3d(xcoord, ycoord, zcoord))
        sJson = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & ExportHelper.mkJSONpair("_FOID", sFOID) & "," & ExportHelper.mkJSONpair("_GEOM", sGeom) & "," & ExportHelper.mkJSONpair("TEXTSTR", txtLabel) & "," & ExportHelper.mkJSONpair("TEXTHGT", txtHgt.ToString("0.0")) & "," & ExportHelper.mkJSONpair("TEXTROT", txtRot.ToString("0.0")) & "},"

        Return sJson

    End Function

    ''' <summary>
    ''' Imports a DXF into a new job file. Lines are skipped until one reads ENTITIES. After that, a
    ''' line naming POINT, INSERT, LWPOLYLINE, POLYLINE, LINE or TEXT hands the reader to the
    ''' matching helper, which consumes that entity's pairs, and ENDSEC stops entity reading. FOIDs
    ''' start from GenerateStartingFOID and advance only for records actually written. Any
    ''' exception, including one from a truncated file, is reported through eProgress as a locked
    ''' file and returns False.
    ''' </summary>
    Public Function ConvertDXFtoJFL(ByVal sDXF As String, sJFL As String, ByVal sUser As String) As Boolean
        Dim iMode As Integer
        Dim iFOID As Long
        Dim srDXF As StreamReader
        Dim swJFL As StreamWriter
        Dim sLineDXF As String
        Dim sOutJson As String
        Dim bReadingEntities As Boolean
        iFOID = GenerateStartingFOID()


        iMode = 0
        Try
            srDXF = New StreamReader(sDXF)
            swJFL = New StreamWriter(sJFL)
            swJFL.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), sUser))
            sOutJson = ""
            bReadingEntities = False

            Do
                sLineDXF = srDXF.ReadLine
                If sLineDXF Is Nothing Then Exit Do 'end of file
                If bReadingEntities = False Then
                    'scroll forward until reaching a entities section
                    If sLineDXF.Trim.ToUpper = "ENTITIES" Then
                        bReadingEntities = True
                    End If
                Else
                    'Scan & turn into JSON - stop reading at ENDSEC
                    sOutJson = ""
                    ' Matching is on whole trimmed lines and ignores case; the helpers return an
                    ' empty string for entities they reject, and nothing is written for those.
                    If sLineDXF.Trim.ToUpper = "POINT" Then
                        sOutJson = ConvertSingleDXFPoint(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "INSERT" Then
                        sOutJson = ConvertSingleDXFPoint(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "LWPOLYLINE" Then
                        sOutJson = ConvertSingleDXFLWPolyLine(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "POLYLINE" Then
                        sOutJson = ConvertSingleDXFPolyLine(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "LINE" Then
                        sOutJson = ConvertSingleDXFLine(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "TEXT" Then
                        sOutJson = ConvertSingleDXFText(iFOID, srDXF)
                    ElseIf sLineDXF.Trim.ToUpper = "ENDSEC" Then
                        ' Later lines are ignored unless another ENTITIES line appears, which
                        ' starts entity reading again.
                        bReadingEntities = False
                    End If
                    If sOutJson <> "" Then
                        swJFL.WriteLine(sOutJson)
                        iFOID += 1
                    End If
                End If
            Loop
            srDXF.Close()
            swJFL.Close()
            Return True
        Catch
            AddProgress(sDXF & " is Locked, unable to convert at this time")
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Converts a comma-separated GPS log into a job file. Field 0 is a timestamp and fields 2 and
    ''' 3 are latitude and longitude. Rows inside the latitude 50-60 and longitude -2 to 4 window
    ''' are projected through the GPSCOORDSYS coordinate system and written as NODE points with a
    ''' TIMESTAMP. All accepted positions are also collected into one LINESTRING record, written
    ''' last, whose class is the log's file name and whose FOID is the next number. Latitude 51.5
    ''' passes, while a value such as 5130.1 is skipped.
    ''' </summary>
    Public Function ConvertLOGtoJFL(sLOG As String, sJFL As String, ByRef sErrorMsg As String) As Boolean
        'Named log file format is "GSMNNNN.LOG where NNNN is the 2 digit serial number  (GSM2502.LOG)

        'node format  is 

        'zero
        'ZDB/SEQ  {_class:"NODE",_foid:"1", _geom: "POINT", ....}, "_class":"NODE",_foid:"1", _geom: "POINT", ....},


        'Overwhelmed node
        'no preceeding node record & therefore no line. preceeding node.


        'one or more
        'Multiple nodes connected to the same preceeding node (the previous preceeding node (last node having line)

        'point records
        'not in LOG records


        'logging interval is at 5 seconds (200m at 80kph (At least one) observation per spacing interval.

        'additional observations triggered by button  like a point feature - any format.

        Dim sOutLine As String
        Dim bReturn As Boolean
        Dim iFOID As Long
        Dim iMode As Integer = 0
        Dim srLOG As IO.StreamReader
        Dim sLIneLOG As String
        Dim sLOGfilename As String
        Dim dLatitude, dLongitude As Double

        Dim sNodeGeom As String
        Dim sTimeStamp As String
        Dim sTrackGeom As String
        Dim myCoordsys As pelritoDesktopCoordSys.DesktopCoordSysConverter
        Dim sLocalCoordSysfile As String

        sOutLine = ""

        'load the coord sys
        sLocalCoordSysfile = getConfigSetting("GPSCOORDSYS")
        sLocalCoordSysfile = getMyDaldarixFolder() & "\Resources\" & sLocalCoordSysfile & ".DAT"
        If Not System.IO.File.Exists(sLocalCoordSysfile) Then
            sErrorMsg = "CoordSys Not Found:" & sLocalCoordSysfile
            Return False
        End If
        myCoordsys = New pelritoDesktopCoordSys.DesktopCoordSysConverter(sLocalCoordSysfile)
        If myCoordsys Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Coord Sys Failed")
            Return False
        End If

        sLOGfilename = Path.GetFileNameWithoutExtension(sLOG)
        iFOID = GenerateStartingFOID()
        Try
            srLOG = New StreamReader(sLOG)
            Dim swJFL As StreamWriter = New StreamWriter(sJFL)

            ' The header's user value is _sDefaultClass, which only the CSV and MID/MIF imports
            ' load; it is unset if neither has run on this instance.
            swJFL.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), _sDefaultClass))

            sTrackGeom = ""
            sNodeGeom = "LINESTRING("


            Do
                sLIneLOG = srLOG.ReadLine

                If sLIneLOG Is Nothing Then Exit Do
                sTimeStamp = getCSVField(0, sLIneLOG, ",")
                dLatitude = getCSVFieldN(2, sLIneLOG, ",")
                dLongitude = getCSVFieldN(3, sLIneLOG, ",")
                Dim Easting, Northing, Elevation As Double
                Easting = 0
                Northing = 0
                Elevation = 0
                ' The bounds are exclusive, so latitude exactly 50 or longitude exactly 4 is
                ' skipped.
                If (dLatitude > 50 And dLatitude < 60) And (dLongitude < 4 And dLongitude > -2) Then 'only process UK locations (need to cope with decimal point positioning systems)
                    ' Altitude 50 is passed as a fixed input; only easting and northing are used
                    ' from the result.
                    myCoordsys.LatLngAlttoENZ(dLatitude, dLongitude, 50, Easting, Northing, Elevation)
                    sNodeGeom = sNodeGeom & Easting.ToString("0.000") & " " & Northing.ToString("0.000") & ","
                    sTrackGeom = "POINT(" & Easting.ToString("0.000") & " " & Northing.ToString("0.000") & ")"
                    sOutLine = "{_CLASS:""NODE"",_FOID:""" & iFOID & """,_GEOM:""" & sTrackGeom & """,TIMESTAMP:""" & sTimeStamp & """},"
                    swJFL.WriteLine(sOutLine)
                    iFOID += 1
                End If
            Loop
            ' now stich the end of line code on, output it and close it all down.
            sNodeGeom = sNodeGeom.Trim(",") & ")"
            ' With two accepted points the geometry is LINESTRING(e1 n1,e2 n2), and with none it
            ' is LINESTRING(); Trim drops the trailing comma.
            sOutLine = "{_CLASS:""" & sLOGfilename & """,_FOID:""" & iFOID & """,_GEOM:""" & sNodeGeom & """},"
            swJFL.WriteLine(sOutLine)
            srLOG.Close()
            swJFL.Close()
            bReturn = True
            Return bReturn
        Catch
            Return False  'script fail
        End Try


    End Function

    ''' <summary>
    ''' Imports a line-oriented XML export into a job file and relies on its indentation. A line
    ''' starting with one space and '&lt;' opens a record whose element name is the class, a line
    ''' starting with " &lt;/" closes and writes it, and the lines in between are fields. The first
    ''' field gives the FOID, the second the easting, the third the northing, and the rest become
    ''' attributes; &lt;GEOM lines are skipped without being counted. Each record is written as a
    ''' POINT with its class style.
    ''' </summary>
    Public Function ConvertXMLtoJFL(sXML As String, sJFL As String, ByRef sErrorMsg As String) As Boolean
        'node format  is 
        'zero
        'Overwheled node
        'one or more
        'point records

        Dim sOutLine As String
        Dim bReturn As Boolean
        Dim iFOID As Long
        Dim iMode As Integer = 0
        Dim bReadingFields As Boolean

        Dim dEasting As Double
        Dim dNorthing As Double
        Dim dLevel As Integer
        Dim sAttribs As String
        Dim sXMLclass As String
        Dim sXMLfoid As String

        iFOID = GenerateStartingFOID()
        Try
            Dim srXML As IO.StreamReader = New StreamReader(sXML)
            Dim swJFL As StreamWriter = New StreamWriter(sJFL)
            swJFL.WriteLine(ExportHelper.mkJobHeader(System.IO.Path.GetFileNameWithoutExtension(sJFL), "FastMap Office"))
            bReadingFields = False
            sXMLfoid = ""
            sAttribs = ""
            sXMLclass = ""
            Do
                Dim sLine As String
                sLine = srXML.ReadLine
                If sLine Is Nothing Then Exit Do

                ' The closing test must come first, because " </" also starts with " <".
                If sLine.StartsWith(" </") Then

                    bReadingFields = False
                    sAttribs = sAttribs.Trim(",")
                    Dim sGEOM As String
                    sGEOM = "POINT(" & dEasting.ToString("0.000") & " " & dNorthing.ToString("0.000") & ")"

                    Dim sStyle As String
                    sStyle = ExportHelper.FindAppropiateStyle(sXMLclass)

                    sOutLine = "{_CLASS:""" & sXMLclass & """,_FOID:""" & sXMLfoid & """,_GEOM:""" & sGEOM & """," & ExportHelper.mkJSONpair("_STYLE", sStyle) & "," & sAttribs & "},"

                    swJFL.WriteLine(sOutLine)
                    ' iFOID only seeds sXMLfoid at the next opening line; the record's first field
                    ' normally overrides it.
                    iFOID += 1
                ElseIf sLine.StartsWith(" <") Then
                    bReadingFields = True
                    sXMLfoid = iFOID.ToString
                    sAttribs = ""
                    dEasting = 0
                    dNorthing = 0
                    dLevel = 0
                    sAttribs = ""
                    ' Turning '>' into '<' lets getCSVField split on one character: " <Pole>"
                    ' trims and becomes "<Pole<", whose field 1 is Pole.
                    sLine = sLine.Trim.Replace(">", "<")
                    sXMLclass = getCSVField(1, sLine, "<")

                ElseIf bReadingFields Then
                    ' For example "<Depth>1.2</Depth>" becomes "<Depth<1.2</Depth<", giving the
                    ' name Depth as field 1 and the value 1.2 as field 2.
                    sLine = sLine.Trim.Replace(">", "<")
                    If sLine.StartsWith("<GEOM") Then
                        Continue Do
                    End If
                    ' dLevel counts field lines within the record, so the mapping depends only on
                    ' their order in the file.
                    If dLevel = 0 Then sXMLfoid = getCSVField(2, sLine, "<") 'foid is same as file name in this process
                    If dLevel = 1 Then dEasting = ToDouble(getCSVField(2, sLine, "<"))
                    If dLevel = 2 Then dNorthing = ToDouble(getCSVField(2, sLine, "<"))
                    If dLevel > 2 Then sAttribs = sAttribs & ExportHelper.mkJSONpair(getCSVField(1, sLine, "<"), getCSVField(2, sLine, "<")) & ","
                    dLevel += 1
                End If
            Loop
            srXML.Close()
            swJFL.Close()
            bReturn = True
            Return bReturn
        Catch
            Return False  'script fail
        End Try


    End Function

    'GPX format
    '<?xml version="1.0"?>
    '- <gpx version="1.0" creator="ExpertGPS 1.1 - http://www.topografix.com">
    '- <trk>
    '  <name>Example gpx</name> 
    '- <trkseg>
    '- <trkpt lat="47.644548" lon="-122.326897">
    '  <ele>4.46</ele> 
    '  <time>2009-10-17T18:37:26Z</time> 
    '  </trkpt>
    '  <trkpt lat="47.644548" lon="-122.326897">
    '  <ele>4.94</ele> 
    '  <time>2009-10-17T18:37:31Z</time> 
    '  </trkpt>
    '  </trkseg>
    '  </trk>
    '  </gpx>
    Private Sub ExportLogPoint(ByVal sw As StreamWriter, ByRef myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter, ByVal slat As String, ByVal slon As String, ByVal stime As String)


        ' Writes one GPX track point as a $GPGGA-style log line. The time is the part after 'T'
        ' with Z and colons removed, so T12:34:56Z gives 123456. Latitude and longitude are
        ' written in decimal degrees without a sign, each followed by an N/S or E/W letter. A
        ' fixed block of constants follows, and the projected easting, northing and elevation are
        ' appended at the end.
        Dim dEasting As Double
        Dim dNorthing As Double
        Dim dElev As Double
        Dim sresult As String
        myCoordSys.LatLngAlttoENZ(ToDouble(slat), ToDouble(slon), 50, dEasting, dNorthing, dElev)
        stime = getCSVField(1, stime, "T").Replace("Z", "").Replace(":", "")
        Dim sNS As String = "N"
        Dim sEW As String = "E"
        If slat.StartsWith("-") Then
            sNS = "S"
            slat = slat.Replace("-", "")
        End If
        If slon.StartsWith("-") Then
            sEW = "W"
            slon = slon.Replace("-", "")
        End If

        '$GPGGA,001244.036,5003.2290,N,00545.3010,W,1,10,1.07,75.5,M,47.7,M,,*7E
        sresult = "$GPGGA,"
        sresult = sresult & stime & "," & slat & "," & sNS & "," & slon & "," & sEW
        sresult = sresult & ",1,99,5.5,50,M,56.05,M,,*7E" 'check sums ar4 not correct, but output is consistent with that expected by the M10

        sresult = sresult & "," & dEasting.ToString("0.000") & "," & dNorthing.ToString("0.000") & "," & dElev.ToString("0.000")

        sw.WriteLine(sresult)

    End Sub


    ''' <summary>
    ''' Streams a GPX file and writes one log line per trkpt through ExportLogPoint. A trkpt start
    ''' clears the held values and reads its lat and lon attributes; text met inside a time element
    ''' becomes the time; the trkpt end writes the point. XmlResolver is set to Nothing so that
    ''' external resources referenced by the file are not fetched.
    ''' </summary>
    Public Sub GPXtoLOG(ByVal sGPX As String, ByVal sLOG As String)

        Dim xmlr As System.Xml.XmlTextReader = New System.Xml.XmlTextReader(sGPX)
        xmlr.XmlResolver = Nothing
        Dim bInPoint As Boolean = False
        Dim bInTime As Boolean
        Dim sLastLat As String
        Dim sLastLng As String
        Dim sLastTime As String
        Dim sLocalCoordSysfile As String
        Dim sw As StreamWriter = New StreamWriter(sLOG)
        bInPoint = False
        bInTime = False
        sLastLat = ""
        sLastLng = ""
        sLastTime = ""
        sLocalCoordSysfile = getConfigSetting("GPSCOORDSYS")
        sLocalCoordSysfile = getMyDaldarixFolder() & "\Resources\" & sLocalCoordSysfile & ".DAT"

        Dim myCoordSys As pelritoDesktopCoordSys.DesktopCoordSysConverter
        myCoordSys = New pelritoDesktopCoordSys.DesktopCoordSysConverter(sLocalCoordSysfile)
        If myCoordSys Is Nothing Then
            System.Windows.Forms.MessageBox.Show("Coord Sys Failed")
            Return
        End If

        Do While xmlr.Read
            Select Case xmlr.NodeType
                Case System.Xml.XmlNodeType.Element
                    If xmlr.Name = "trkpt" Then
                        bInPoint = True
                        sLastLat = ""
                        sLastLng = ""
                        sLastTime = ""
                    End If
                    If xmlr.Name = "time" Then
                        bInTime = True
                    End If
                    ' Attributes are checked on every element, but lat and lon are kept only while
                    ' inside a trkpt.
                    If xmlr.HasAttributes Then
                        While xmlr.MoveToNextAttribute()
                            If bInPoint And xmlr.Name = "lat" Then
                                sLastLat = xmlr.Value
                            End If
                            If bInPoint And xmlr.Name = "lon" Then
                                sLastLng = xmlr.Value
                            End If
                        End While
                    End If
                Case System.Xml.XmlNodeType.Text
                    If bInTime Then
                        sLastTime = xmlr.Value
                    End If
                Case System.Xml.XmlNodeType.EndElement
                    If xmlr.Name = "time" Then
                        bInTime = False
                    End If
                    If xmlr.Name = "trkpt" Then
                        ' A trkpt without its own time passes an empty time, because the start of
                        ' each trkpt cleared the held values.
                        ExportLogPoint(sw, myCoordSys, sLastLat, sLastLng, sLastTime)
                        bInPoint = False
                    End If
            End Select
        Loop
        sw.Close()
        xmlr.Close()
    End Sub
End Class
