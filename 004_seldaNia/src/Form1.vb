' Works as a launcher that reads the command line once after loading, sends it to one of three
' dialogs, then closes itself. Load only starts TimerStart, and its first tick does the dispatch.
' A command starting with BING goes to the Bing selection, one starting with "GO|" runs an
' unattended conversion, and anything else is treated as a file path for the interactive
' converter.
Imports System.IO
Public Class Form1
    Private Function SelectFile(d As FileDialog, sTitle As String, sInitFolder As String, sDefault As String, sFilter As String) As String
        d.FileName = sDefault
        d.Filter = sFilter
        d.InitialDirectory = sInitFolder
        d.Title = sTitle
        d.ShowDialog()
        ' The result of ShowDialog is ignored, so a cancelled dialog returns the FileName set
        ' beforehand, which is sDefault.
        Return d.FileName
    End Function
    '------------------------------------------------------
    Private Sub OpenBackgroundMapConvert(sFile As String)
        '----------------------------------------------------
        If Not File.Exists(sFile) Then sFile = ""
        ' A path that doesn't exist is blanked first, so the user is asked to pick a file instead.
        If sFile = "" Then
            sFile = SelectFile(myOpenFileDialog, "Select OS Opendata file", "", "", "Raster Files(*.tif,*.jpg,*.bmp)|*.tif;*.jpg;*.bmp|Vector Files(*.shp,*.dxf,*.mid/mif,*.jfl)|*.shp;*.dxf;*.mid;*.jfl")
            If sFile = "" Then Exit Sub
        End If
        Dim d As New frmBkgndConvert
        Dim sAltFolder As String = pelritoUtils.GetMyDaldarixFolder & "\OS Data"
        ' When the OS Data folder is absent, the ALTERNATIVEFOLDER setting read from K-Overlay.txt
        ' is used instead.
        If Not Directory.Exists(sAltFolder) Then _
            sAltFolder = pelritoUtils.GetSetting("ALTERNATIVEFOLDER", pelritoUtils.GetMyDaldarixFolder & "\K-Overlay.txt", -1)

        d.SetSourceFolder(sFile, sAltFolder)
        d.ShowDialog()
    End Sub
    Private Sub AutoBackgroundMapConvert(sSource As String, sTarget As String)
        '----------------------------------------------------------------------
        'enter straight into Target library folder
        Dim d As New frmBkgndConvert
        d.AutoConvertNow(sSource, sTarget)
    End Sub
    Private Sub BingSelection(soptions As Object)
        '----------------------------------------------------
        '*** pass a csv passage (Q,TL,BR,ObjectName)
        Dim d As New frmBing
        frmBing.myConfigure(pelritoUtils.getCSVFieldN(1, soptions, ","), _
                            pelritoUtils.getCSVFieldN(2, soptions, ","), _
                            pelritoUtils.getCSVField(3, soptions, ","))
        frmBing.ShowDialog()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TimerStart.Enabled = True
    End Sub

    Private Sub TimerStart_Tick(sender As Object, e As EventArgs) Handles TimerStart.Tick
        ' The timer is stopped first so the dispatch below runs only once.
        TimerStart.Enabled = False
        '------------------------------------------
        Dim sCMD = Command().Trim(Chr(34))
        If sCMD.StartsWith("BING") Then
            BingSelection(sCMD)

        ElseIf sCMD.StartsWith("GO|") Then
            AutoBackgroundMapConvert(pelritoUtils.getCSVField(1, sCMD, "|"), pelritoUtils.getCSVField(2, sCMD, "|"))
        Else
            OpenBackgroundMapConvert(sCMD)
        End If
        ' The form closes after whichever dialog returns, so each launch handles exactly one
        ' command.
        Me.Close()
    End Sub


End Class
