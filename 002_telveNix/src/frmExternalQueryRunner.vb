' Runs an external query or fetches an earlier result set, and shows each step in a status label.
' On load, a "query|recipient" argument or the saved AUTOQUERY settings fill the two text boxes
' and start a timer. The timer tick or the Run button saves those values and calls RunQueryScript.
' That method either downloads a named zip over FTP and unzips it, or runs the query into a JFL
' file (converted to CSV when asked for), then zips it and uploads it to the recipient folder. All
' work files live in the LiveView subfolder of the data folder.
Imports System.IO
Imports pelritoDesktopCoordSys
Imports pelritoDesktopCoordSys.pelritoUtils
Imports welsaRio
Imports Ionic.Zip

Public Class frmExternalQueryRunner

    Private Sub SetStatusCaption(ByVal sText As String)
        ' Refresh repaints the label at once, because the work runs on the UI thread between
        ' updates and would otherwise hide every message but the last.
        lblStatus.Text = sText
        lblStatus.Refresh()
        pauseForSecs(1.0)
    End Sub
    Private Sub FTPProgrss(ByVal sMsg As String)
        ' Shared handler for both FTP progress and error events, so either kind of message
        ' replaces the current status text.
        lblStatus.Text = sMsg
        lblStatus.Refresh()
    End Sub
    Private Function ConvertToFinalFormat(ByVal sJFL As String, ByVal sRESULTS As String) As Boolean
        Dim bRet As Boolean = False
        Dim JFLAscii As New JFLtoASCII
        ' Only a .CSV target is converted; any other extension leaves bRet False and writes
        ' nothing.
        If Path.GetExtension(sRESULTS).ToUpper = ".CSV" Then
            bRet = JFLAscii.ConvertJFLtoCSV(sJFL, sRESULTS, False, False, False, "")
        End If
        JFLAscii = Nothing
        Return bRet
    End Function
    Private Function RunQuery(ByVal sQueryname As String, ByVal sRESULTS As String) As Integer
        Dim dataSource As New DesktopExternalDataSource
        Dim sResultsJFL As String
        ' The query always writes JFL first; for example "Out.CSV" makes the query write
        ' "Out.JFL", which is then converted into "Out.CSV".
        sResultsJFL = Path.ChangeExtension(sRESULTS, ".JFL")
        Dim nReturn As Integer = dataSource.PerformQuery(sQueryname, New List(Of String), sResultsJFL)
        If Path.GetExtension(sRESULTS).ToUpper <> ".JFL" Then
            ConvertToFinalFormat(sResultsJFL, sRESULTS)
        End If
        ' The caller treats a negative value as failure and otherwise shows the value as the
        ' number of results.
        Return nReturn
    End Function
    Private Function ZipFile(ByVal sJFL As String, ByVal sZIP As String) As Boolean
        Dim ZippyFile As Ionic.Zip.ZipFile = Nothing
        Try
            ZippyFile = New Ionic.Zip.ZipFile(sZIP)
            ' Adds the file at the root of the archive, so UnZipFile extracts it straight into the
            ' zip's own folder.
            ZippyFile.AddFile(sJFL, "\")
            ZippyFile.Save()
            Return True
        Catch
            Return False
        Finally
            If Not ZippyFile Is Nothing Then ZippyFile.Dispose()
        End Try
    End Function
    Private Function UnZipFile(ByVal sZIP As String) As Boolean
        Dim ZippyFile As Ionic.Zip.ZipFile = Nothing
        Try
            ZippyFile = New Ionic.Zip.ZipFile(sZIP)
            ' sBase ends with a separator so that a sibling folder whose name starts the same way
            ' cannot pass the StartsWith check below.
            Dim sBase As String = Path.GetFullPath(Path.GetDirectoryName(sZIP))
            If Not sBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then sBase &= Path.DirectorySeparatorChar
            ' Every entry is checked before anything is extracted, so one entry that resolves
            ' outside the zip's folder makes the method return False with no files written.
            For Each zEntry As ZipEntry In ZippyFile
                Dim sEntryName As String = zEntry.FileName.TrimStart("/"c, "\"c)
                Dim sTarget As String = Path.GetFullPath(Path.Combine(sBase, sEntryName))
                If Not sTarget.StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            ' Existing files with the same names are overwritten without prompting.
            ZippyFile.ExtractAll(Path.GetDirectoryName(sZIP), ExtractExistingFileAction.OverwriteSilently)
            Return True
        Catch
            Return False
        Finally
            If Not ZippyFile Is Nothing Then ZippyFile.Dispose()
        End Try
    End Function
    Private Function FTPsend(ByVal sZIP As String, ByVal sRecipient As String) As Boolean
        Dim pelritoFTP As pelritoFTP
        Dim sTarget As String
        pelritoFTP = New pelritoFTP
        pelritoFTP.ReadConfigFromSettings()
        AddHandler pelritoFTP.eProgressMessage, AddressOf FTPProgrss
        AddHandler pelritoFTP.eErrorMessage, AddressOf FTPProgrss

        If pelritoFTP.connect(True) = False Then Return False
        ' The remote path is the recipient folder plus the zip's file name, for example
        ' "Inbox\ExternalQuery.ZIP".
        sTarget = sRecipient & "\" & Path.GetFileName(sZIP)
        If pelritoFTP.SendToFTP(sZIP, sTarget, False) = False Then Return False
        RemoveHandler pelritoFTP.eProgressMessage, AddressOf FTPProgrss
        RemoveHandler pelritoFTP.eErrorMessage, AddressOf FTPProgrss
        Return True
    End Function
    Private Sub ConvertToJFL(ByVal sCSV As String, ByVal sJFL As String)
        Dim JFLAscii As New JFLtoASCII
        If Path.GetExtension(sCSV).ToUpper = ".CSV" Then
            JFLAscii.ConvertCSVtoJFL(sCSV, sJFL, "Remote")
        End If
        DeleteFile(sCSV)
    End Sub
    Private Function FTPdownload(ByVal sZIP As String, ByVal sRecipient As String) As Boolean
        Dim pelritoFTP As pelritoFTP
        Dim sSource As String
        pelritoFTP = New pelritoFTP
        pelritoFTP.ReadConfigFromSettings()
        AddHandler pelritoFTP.eProgressMessage, AddressOf FTPProgrss
        AddHandler pelritoFTP.eErrorMessage, AddressOf FTPProgrss

        If pelritoFTP.connect(True) = False Then Return False
        ' Uses the same recipient-folder-plus-file-name path that FTPsend uploads to, so a
        ' retrieval can fetch a zip that an earlier query run uploaded.
        sSource = sRecipient & "\" & Path.GetFileName(sZIP)
        If pelritoFTP.RetrieveFromFTP(sSource, sZIP, False) = False Then Return False
        RemoveHandler pelritoFTP.eProgressMessage, AddressOf FTPProgrss
        RemoveHandler pelritoFTP.eErrorMessage, AddressOf FTPProgrss
        Return True
    End Function
    Private Function RunQueryScript() As Boolean

        Dim sLiveViewFolder As String = GetMyDaldarixDesktopDataFolder() & "\LiveView"
        Dim sQueryResults As String
        Dim sQueryResultsZip As String
        Dim bOK As Boolean
        Dim sNewQueryName As String
        Dim sExistingQueryName As String

        Directory.CreateDirectory(sLiveViewFolder)

        ' Default names, used unless the query text names another file.
        sQueryResults = sLiveViewFolder & "\ExternalQuery.JFL"
        sQueryResultsZip = sLiveViewFolder & "\ExternalQuery.ZIP"
        ' Hides the abort link once work starts, because the link only stops the start timer.
        lnkAbort.Visible = False

        ' A query text such as "Retrieve A.ZIP" means download and unpack a result zip instead of
        ' running a query.
        If txtQueryName.Text.StartsWith("Retrieve") Then
            'A Retrieval
            If txtQueryName.Text.Length > 10 Then
                ' Substring(9) skips "Retrieve " (nine characters), so "Retrieve A.ZIP" gives
                ' "A.ZIP" and results "A.JFL". Text of ten characters or fewer keeps the
                ' ExternalQuery defaults.
                sQueryResultsZip = sLiveViewFolder & "\" & txtQueryName.Text.Substring(9)
                sQueryResults = Path.ChangeExtension(sQueryResultsZip, ".JFL")
            End If
            ' Old files are cleared first, so they cannot be mistaken for the output of this run.
            bOK = DeleteFile(sQueryResultsZip)
            If bOK = False Then
                SetStatusCaption("Unable to clear results zip file")
                Return False
            End If
            bOK = DeleteFile(sQueryResults)
            If bOK = False Then
                SetStatusCaption("Unable to clear results file")
                Return False
            End If
            SetStatusCaption("Starting Download...")
            bOK = FTPdownload(sQueryResultsZip, txtRecipient.Text)
            If bOK = False Then
                SetStatusCaption("Failed to download")
                Return False
            End If
            SetStatusCaption("Downloaded OK")
            SetStatusCaption("Unzipping...")

            bOK = UnZipFile(sQueryResultsZip)
            If bOK = False Then
                SetStatusCaption("Failed to unzip")
                Return False
            End If
            SetStatusCaption("Unzipped OK")

            btnRun.Visible = False
            SetStatusCaption("Retrival sucessful")
            ' The CSV name comes from the zip name, so "A.ZIP" looks for "A.CSV" in LiveView and
            ' copies it into the data folder, overwriting any earlier copy.
            Dim sCSV As String = Path.ChangeExtension(sQueryResultsZip, ".CSV")
            If File.Exists(sCSV) Then
                SetStatusCaption("Moving CSV")
                File.Copy(sCSV, GetMyDaldarixDesktopDataFolder() & "\" & Path.GetFileName(sCSV), True)
            End If

            SetStatusCaption("Procedure Complete")
            Return True

        Else

            sExistingQueryName = txtQueryName.Text
            ' "Q1,Out.CSV" runs Q1 and writes its results as Out.CSV, zipped as Out.ZIP. Field 0
            ' is the query and field 1 is the new file name.
            If getCharCount(sExistingQueryName, ",") > 0 Then
                'Flag means we have to rename the results
                sNewQueryName = getCSVField(1, sExistingQueryName, ",")
                sExistingQueryName = getCSVField(0, sExistingQueryName, ",")
                sQueryResults = sLiveViewFolder & "\" & sNewQueryName
                sQueryResultsZip = Path.ChangeExtension(sQueryResults, ".ZIP")
            End If

            bOK = DeleteFile(sQueryResultsZip)
            If bOK = False Then
                SetStatusCaption("Unable to clear results zip file")
                Return False
            End If
            bOK = DeleteFile(sQueryResults)
            If bOK = False Then
                SetStatusCaption("Unable to clear results file")
                Return False
            End If
            SetStatusCaption("Starting Query...")
            Dim nQueryStatus As Integer = RunQuery(sExistingQueryName, sQueryResults)
            If nQueryStatus < 0 Then
                SetStatusCaption("Query Failed")
                Return False
            End If
            SetStatusCaption(nQueryStatus & " results OK")
            ' With no recipient, the results stay in LiveView and the run still counts as a
            ' success. No zip is made and nothing is uploaded.
            If txtRecipient.Text <> "" Then
                SetStatusCaption("Zipping...")
                bOK = ZipFile(sQueryResults, sQueryResultsZip)
                If bOK = False Then
                    SetStatusCaption("Failed to Zip")
                    Return False
                End If
                SetStatusCaption("Zipped OK")
                SetStatusCaption("Uploading To " & txtRecipient.Text & "...")
                bOK = FTPsend(sQueryResultsZip, txtRecipient.Text)
                If bOK = False Then
                    SetStatusCaption("Failed to upload")
                    Return False
                End If

                btnRun.Visible = False
                SetStatusCaption("Query uploaded sucessfully")

            End If
            Return True
        End If

    End Function
    Private Sub SaveQueryState()
        ' Saving here lets a later launch with no arguments reload and auto-run the same query and
        ' recipient.
        SetConfigSetting("AUTOQUERY", txtQueryName.Text)
        SetConfigSetting("AUTOQUERYRECIP", txtRecipient.Text)
    End Sub
    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        ' The timer is turned off so that a pending tick cannot start a second run after a manual
        ' click.
        btnRun.Enabled = False
        TimerStart.Enabled = False
        SaveQueryState()
        RunQueryScript()
        btnRun.Enabled = True
    End Sub
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Mono quotes an argument that holds a space ("Retrieve X.ZIP|Inbox"), so the quotes are trimmed.
        Dim sCommand As String = Command().Trim(Chr(34))
        If sCommand <> "" Then
            txtQueryName.Text = getCSVField(0, sCommand, "|")
            txtRecipient.Text = getCSVField(1, sCommand, "|")
        Else
            txtQueryName.Text = GetConfigSetting("AUTOQUERY")
            txtRecipient.Text = GetConfigSetting("AUTOQUERYRECIP")
        End If
        ' Any query text arms the timer, so the run starts unattended unless the abort link is
        ' clicked first.
        If txtQueryName.Text <> "" Then
            TimerStart.Enabled = True
            lblStatus.Text = "5secs to Launch"
        End If
    End Sub

    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' Turned off before the run so the tick fires only once.
        TimerStart.Enabled = False
        btnRun_Click(Nothing, Nothing)

    End Sub

    Private Sub lnkAbort_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAbort.LinkClicked
        lnkAbort.Visible = False
        lblStatus.Text = "Aborted"
        TimerStart.Enabled = False
    End Sub

    Private Sub lblStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStatus.Click

    End Sub
End Class
