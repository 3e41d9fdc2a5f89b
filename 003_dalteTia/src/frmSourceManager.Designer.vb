<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSourceManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtTable = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.cboSourceType = New System.Windows.Forms.ComboBox
        Me.cboDataSources = New System.Windows.Forms.ComboBox
        Me.lnkTest = New System.Windows.Forms.LinkLabel
        Me.groupAccess = New System.Windows.Forms.GroupBox
        Me.btnSelect = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.txtMDB = New System.Windows.Forms.TextBox
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.Label9 = New System.Windows.Forms.Label
        Me.groupSQLconnection = New System.Windows.Forms.GroupBox
        Me.btnSQLedit = New System.Windows.Forms.Button
        Me.btnSelectSQL = New System.Windows.Forms.Button
        Me.Label10 = New System.Windows.Forms.Label
        Me.txtSQLconnection = New System.Windows.Forms.TextBox
        Me.txtNewSource = New System.Windows.Forms.TextBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtFOIDfield = New System.Windows.Forms.TextBox
        Me.txtGEOMfields = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.groupESRI = New System.Windows.Forms.GroupBox
        Me.btnMXDsearch = New System.Windows.Forms.Button
        Me.Label11 = New System.Windows.Forms.Label
        Me.txtMXD = New System.Windows.Forms.TextBox
        Me.groupPostGIS = New System.Windows.Forms.GroupBox
        Me.btnPostGISEdit = New System.Windows.Forms.Button
        Me.btnPostGiSBrowse = New System.Windows.Forms.Button
        Me.Label12 = New System.Windows.Forms.Label
        Me.txtPostGISconnection = New System.Windows.Forms.TextBox
        Me.groupAccess.SuspendLayout()
        Me.groupSQLconnection.SuspendLayout()
        Me.groupESRI.SuspendLayout()
        Me.groupPostGIS.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtTable
        '
        Me.txtTable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtTable.Location = New System.Drawing.Point(127, 138)
        Me.txtTable.Name = "txtTable"
        Me.txtTable.Size = New System.Drawing.Size(127, 20)
        Me.txtTable.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 141)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(97, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Data Source Table"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(399, 303)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(95, 28)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 12)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(43, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Feature"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 37)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(94, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Data Source Type"
        '
        'cboSourceType
        '
        Me.cboSourceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceType.FormattingEnabled = True
        Me.cboSourceType.Items.AddRange(New Object() {"Microsoft Access", "Microsoft SQL", "Esri GeoDatabase", "Quantum / PostGIS"})
        Me.cboSourceType.Location = New System.Drawing.Point(127, 37)
        Me.cboSourceType.Name = "cboSourceType"
        Me.cboSourceType.Size = New System.Drawing.Size(138, 21)
        Me.cboSourceType.TabIndex = 16
        '
        'cboDataSources
        '
        Me.cboDataSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDataSources.FormattingEnabled = True
        Me.cboDataSources.Location = New System.Drawing.Point(127, 9)
        Me.cboDataSources.Name = "cboDataSources"
        Me.cboDataSources.Size = New System.Drawing.Size(138, 21)
        Me.cboDataSources.TabIndex = 17
        '
        'lnkTest
        '
        Me.lnkTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkTest.AutoSize = True
        Me.lnkTest.Location = New System.Drawing.Point(423, 141)
        Me.lnkTest.Name = "lnkTest"
        Me.lnkTest.Size = New System.Drawing.Size(85, 13)
        Me.lnkTest.TabIndex = 11
        Me.lnkTest.TabStop = True
        Me.lnkTest.Text = "Test Connection"
        '
        'groupAccess
        '
        Me.groupAccess.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupAccess.Controls.Add(Me.btnSelect)
        Me.groupAccess.Controls.Add(Me.Label8)
        Me.groupAccess.Controls.Add(Me.txtMDB)
        Me.groupAccess.Location = New System.Drawing.Point(127, 64)
        Me.groupAccess.Name = "groupAccess"
        Me.groupAccess.Size = New System.Drawing.Size(381, 68)
        Me.groupAccess.TabIndex = 18
        Me.groupAccess.TabStop = False
        Me.groupAccess.Text = "Microsoft Access Connection Details"
        Me.groupAccess.Visible = False
        '
        'btnSelect
        '
        Me.btnSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelect.Location = New System.Drawing.Point(338, 32)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(37, 25)
        Me.btnSelect.TabIndex = 11
        Me.btnSelect.Text = ".."
        Me.btnSelect.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(7, 19)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(61, 13)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "Access File"
        '
        'txtMDB
        '
        Me.txtMDB.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMDB.Location = New System.Drawing.Point(10, 35)
        Me.txtMDB.Name = "txtMDB"
        Me.txtMDB.Size = New System.Drawing.Size(322, 20)
        Me.txtMDB.TabIndex = 3
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.FileName = "OpenFileDialog1"
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.Enabled = False
        Me.Label9.Location = New System.Drawing.Point(258, 141)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(55, 13)
        Me.Label9.TabIndex = 19
        Me.Label9.Text = "(eg Trees)"
        '
        'groupSQLconnection
        '
        Me.groupSQLconnection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupSQLconnection.Controls.Add(Me.btnSQLedit)
        Me.groupSQLconnection.Controls.Add(Me.btnSelectSQL)
        Me.groupSQLconnection.Controls.Add(Me.Label10)
        Me.groupSQLconnection.Controls.Add(Me.txtSQLconnection)
        Me.groupSQLconnection.Location = New System.Drawing.Point(28, 248)
        Me.groupSQLconnection.Name = "groupSQLconnection"
        Me.groupSQLconnection.Size = New System.Drawing.Size(381, 68)
        Me.groupSQLconnection.TabIndex = 20
        Me.groupSQLconnection.TabStop = False
        Me.groupSQLconnection.Text = "Microsoft SQL Connection Details"
        Me.groupSQLconnection.Visible = False
        '
        'btnSQLedit
        '
        Me.btnSQLedit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSQLedit.Location = New System.Drawing.Point(338, 29)
        Me.btnSQLedit.Name = "btnSQLedit"
        Me.btnSQLedit.Size = New System.Drawing.Size(37, 25)
        Me.btnSQLedit.TabIndex = 12
        Me.btnSQLedit.Text = "Edit"
        Me.btnSQLedit.UseVisualStyleBackColor = True
        '
        'btnSelectSQL
        '
        Me.btnSelectSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelectSQL.Location = New System.Drawing.Point(296, 29)
        Me.btnSelectSQL.Name = "btnSelectSQL"
        Me.btnSelectSQL.Size = New System.Drawing.Size(37, 25)
        Me.btnSelectSQL.TabIndex = 11
        Me.btnSelectSQL.Text = ".."
        Me.btnSelectSQL.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(7, 19)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(80, 13)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "Connection File"
        '
        'txtSQLconnection
        '
        Me.txtSQLconnection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSQLconnection.Location = New System.Drawing.Point(10, 32)
        Me.txtSQLconnection.Name = "txtSQLconnection"
        Me.txtSQLconnection.Size = New System.Drawing.Size(283, 20)
        Me.txtSQLconnection.TabIndex = 3
        '
        'txtNewSource
        '
        Me.txtNewSource.Location = New System.Drawing.Point(271, 12)
        Me.txtNewSource.Name = "txtNewSource"
        Me.txtNewSource.Size = New System.Drawing.Size(138, 20)
        Me.txtNewSource.TabIndex = 21
        Me.txtNewSource.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.Location = New System.Drawing.Point(298, 303)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(95, 28)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        Me.btnCancel.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 167)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "UniqueID Field"
        '
        'txtFOIDfield
        '
        Me.txtFOIDfield.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFOIDfield.Location = New System.Drawing.Point(127, 164)
        Me.txtFOIDfield.Name = "txtFOIDfield"
        Me.txtFOIDfield.Size = New System.Drawing.Size(127, 20)
        Me.txtFOIDfield.TabIndex = 24
        '
        'txtGEOMfields
        '
        Me.txtGEOMfields.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGEOMfields.Location = New System.Drawing.Point(127, 190)
        Me.txtGEOMfields.Name = "txtGEOMfields"
        Me.txtGEOMfields.Size = New System.Drawing.Size(127, 20)
        Me.txtGEOMfields.TabIndex = 26
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 193)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(88, 13)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Geometry Field(s)"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Enabled = False
        Me.Label3.Location = New System.Drawing.Point(258, 193)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 13)
        Me.Label3.TabIndex = 27
        Me.Label3.Text = "(eg Easting,Northing)"
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Enabled = False
        Me.Label4.Location = New System.Drawing.Point(258, 167)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 28
        Me.Label4.Text = "(eg uID)"
        '
        'groupESRI
        '
        Me.groupESRI.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupESRI.Controls.Add(Me.btnMXDsearch)
        Me.groupESRI.Controls.Add(Me.Label11)
        Me.groupESRI.Controls.Add(Me.txtMXD)
        Me.groupESRI.Location = New System.Drawing.Point(78, 229)
        Me.groupESRI.Name = "groupESRI"
        Me.groupESRI.Size = New System.Drawing.Size(381, 68)
        Me.groupESRI.TabIndex = 29
        Me.groupESRI.TabStop = False
        Me.groupESRI.Text = "ESRI ArcGIS Connection Details"
        Me.groupESRI.Visible = False
        '
        'btnMXDsearch
        '
        Me.btnMXDsearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMXDsearch.Location = New System.Drawing.Point(338, 29)
        Me.btnMXDsearch.Name = "btnMXDsearch"
        Me.btnMXDsearch.Size = New System.Drawing.Size(37, 25)
        Me.btnMXDsearch.TabIndex = 11
        Me.btnMXDsearch.Text = ".."
        Me.btnMXDsearch.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(7, 19)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(121, 13)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "ESRI drawing file (MXD)"
        '
        'txtMXD
        '
        Me.txtMXD.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMXD.Location = New System.Drawing.Point(10, 32)
        Me.txtMXD.Name = "txtMXD"
        Me.txtMXD.Size = New System.Drawing.Size(321, 20)
        Me.txtMXD.TabIndex = 3
        '
        'groupPostGIS
        '
        Me.groupPostGIS.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.groupPostGIS.Controls.Add(Me.btnPostGISEdit)
        Me.groupPostGIS.Controls.Add(Me.btnPostGiSBrowse)
        Me.groupPostGIS.Controls.Add(Me.Label12)
        Me.groupPostGIS.Controls.Add(Me.txtPostGISconnection)
        Me.groupPostGIS.Location = New System.Drawing.Point(127, 216)
        Me.groupPostGIS.Name = "groupPostGIS"
        Me.groupPostGIS.Size = New System.Drawing.Size(381, 68)
        Me.groupPostGIS.TabIndex = 30
        Me.groupPostGIS.TabStop = False
        Me.groupPostGIS.Text = "Quantum / PostGIS Connection Details"
        Me.groupPostGIS.Visible = False
        '
        'btnPostGISEdit
        '
        Me.btnPostGISEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPostGISEdit.Location = New System.Drawing.Point(338, 29)
        Me.btnPostGISEdit.Name = "btnPostGISEdit"
        Me.btnPostGISEdit.Size = New System.Drawing.Size(37, 25)
        Me.btnPostGISEdit.TabIndex = 12
        Me.btnPostGISEdit.Text = "Edit"
        Me.btnPostGISEdit.UseVisualStyleBackColor = True
        '
        'btnPostGiSBrowse
        '
        Me.btnPostGiSBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPostGiSBrowse.Location = New System.Drawing.Point(296, 29)
        Me.btnPostGiSBrowse.Name = "btnPostGiSBrowse"
        Me.btnPostGiSBrowse.Size = New System.Drawing.Size(37, 25)
        Me.btnPostGiSBrowse.TabIndex = 11
        Me.btnPostGiSBrowse.Text = ".."
        Me.btnPostGiSBrowse.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(7, 19)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(80, 13)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "Connection File"
        '
        'txtPostGISconnection
        '
        Me.txtPostGISconnection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPostGISconnection.Location = New System.Drawing.Point(10, 32)
        Me.txtPostGISconnection.Name = "txtPostGISconnection"
        Me.txtPostGISconnection.Size = New System.Drawing.Size(283, 20)
        Me.txtPostGISconnection.TabIndex = 3
        '
        'frmSourceManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(520, 343)
        Me.Controls.Add(Me.groupSQLconnection)
        Me.Controls.Add(Me.groupPostGIS)
        Me.Controls.Add(Me.groupESRI)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtGEOMfields)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtFOIDfield)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtNewSource)
        Me.Controls.Add(Me.groupAccess)
        Me.Controls.Add(Me.cboDataSources)
        Me.Controls.Add(Me.lnkTest)
        Me.Controls.Add(Me.cboSourceType)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtTable)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label9)
        Me.Name = "frmSourceManager"
        Me.Text = "K-CalteNor"
        Me.groupAccess.ResumeLayout(False)
        Me.groupAccess.PerformLayout()
        Me.groupSQLconnection.ResumeLayout(False)
        Me.groupSQLconnection.PerformLayout()
        Me.groupESRI.ResumeLayout(False)
        Me.groupESRI.PerformLayout()
        Me.groupPostGIS.ResumeLayout(False)
        Me.groupPostGIS.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtTable As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cboSourceType As System.Windows.Forms.ComboBox
    Friend WithEvents cboDataSources As System.Windows.Forms.ComboBox
    Friend WithEvents lnkTest As System.Windows.Forms.LinkLabel
    Friend WithEvents groupAccess As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtMDB As System.Windows.Forms.TextBox
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents groupSQLconnection As System.Windows.Forms.GroupBox
    Friend WithEvents btnSelectSQL As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtSQLconnection As System.Windows.Forms.TextBox
    Friend WithEvents btnSQLedit As System.Windows.Forms.Button
    Friend WithEvents txtNewSource As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtFOIDfield As System.Windows.Forms.TextBox
    Friend WithEvents txtGEOMfields As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents groupESRI As System.Windows.Forms.GroupBox
    Friend WithEvents btnMXDsearch As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtMXD As System.Windows.Forms.TextBox
    Friend WithEvents groupPostGIS As System.Windows.Forms.GroupBox
    Friend WithEvents btnPostGISEdit As System.Windows.Forms.Button
    Friend WithEvents btnPostGiSBrowse As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtPostGISconnection As System.Windows.Forms.TextBox
End Class
