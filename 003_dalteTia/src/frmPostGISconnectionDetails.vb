Public Class frmPostGISconnectionDetails
    Private _sFile As String = ""

    ''' <summary>
    ''' Shows the parts of a .postgisconnection file, one line "host;port;database;user;password"
    ''' as pelrito.clsJFLtoPostGIS reads it. A missing file shows empty boxes and is written on Save.
    ''' </summary>
    Public Sub LoadConfig(ByVal sFile As String)
        Dim sSrc As String

        _sFile = sFile
        sSrc = pelritoUtils.ReadCompleteFile(sFile).Trim

        txtHost.Text = getCSVField(0, sSrc, ";")
        txtPort.Text = getCSVField(1, sSrc, ";")
        txtDatabase.Text = getCSVField(2, sSrc, ";")
        txtUser.Text = getCSVField(3, sSrc, ";")
        txtPassword.Text = getCSVField(4, sSrc, ";")
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The same order as pelrito.clsJFLtoPostGIS reads the parts
        If pelritoUtils.WriteCompleteFile(_sFile, txtHost.Text & ";" & txtPort.Text & ";" & txtDatabase.Text & ";" & txtUser.Text & ";" & txtPassword.Text) = False Then
            MsgBox("Could not save " & _sFile)
            Exit Sub
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
