Public Class frmSQLconnectionDetails
    Private _sFile As String = ""

    ''' <summary>
    ''' Shows the parts of a .sqlconnection file, one line "server;database;user;password" as
    ''' pelritoDBaccess reads it. A missing file shows empty boxes and is written on Save.
    ''' </summary>
    Public Sub LoadConfig(ByVal sFile As String)
        Dim sSrc As String

        _sFile = sFile
        sSrc = pelritoUtils.ReadCompleteFile(sFile).Trim

        txtServer.Text = getCSVField(0, sSrc, ";")
        txtDatabase.Text = getCSVField(1, sSrc, ";")
        txtUser.Text = getCSVField(2, sSrc, ";")
        txtPassword.Text = getCSVField(3, sSrc, ";")
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The same order as pelritoDBaccess.Connect reads the parts
        If pelritoUtils.WriteCompleteFile(_sFile, txtServer.Text & ";" & txtDatabase.Text & ";" & txtUser.Text & ";" & txtPassword.Text) = False Then
            MsgBox("Could not save " & _sFile)
            Exit Sub
        End If
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
