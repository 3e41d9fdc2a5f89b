<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBing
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
        Me.components = New System.ComponentModel.Container()
        Me.txtCells = New System.Windows.Forms.TextBox()
        Me.btnGrabAll = New System.Windows.Forms.Button()
        Me.lnkAbort = New System.Windows.Forms.LinkLabel()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.picCanvas = New System.Windows.Forms.PictureBox()
        Me.TimerStartNextDraw = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.txtLevel = New System.Windows.Forms.TextBox()
        Me.txtLL = New System.Windows.Forms.TextBox()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.TimerStartGrab = New System.Windows.Forms.Timer(Me.components)
        Me.myProgressBar = New System.Windows.Forms.ProgressBar()
        Me.btnSaveAll = New System.Windows.Forms.Button()
        Me.txtMapName = New System.Windows.Forms.TextBox()
        Me.cboExtents = New System.Windows.Forms.ComboBox()
        Me.chkGreyScale = New System.Windows.Forms.CheckBox()
        CType(Me.picCanvas, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtCells
        '
        Me.txtCells.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtCells.Location = New System.Drawing.Point(46, 21)
        Me.txtCells.Name = "txtCells"
        Me.txtCells.Size = New System.Drawing.Size(55, 20)
        Me.txtCells.TabIndex = 19
        Me.txtCells.Text = "20"
        Me.txtCells.Visible = False
        '
        'btnGrabAll
        '
        Me.btnGrabAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnGrabAll.Location = New System.Drawing.Point(107, 16)
        Me.btnGrabAll.Name = "btnGrabAll"
        Me.btnGrabAll.Size = New System.Drawing.Size(68, 29)
        Me.btnGrabAll.TabIndex = 18
        Me.btnGrabAll.Text = "Grab All"
        Me.btnGrabAll.UseVisualStyleBackColor = True
        Me.btnGrabAll.Visible = False
        '
        'lnkAbort
        '
        Me.lnkAbort.AutoSize = True
        Me.lnkAbort.Location = New System.Drawing.Point(57, 80)
        Me.lnkAbort.Name = "lnkAbort"
        Me.lnkAbort.Size = New System.Drawing.Size(32, 13)
        Me.lnkAbort.TabIndex = 17
        Me.lnkAbort.TabStop = True
        Me.lnkAbort.Text = "Abort"
        Me.lnkAbort.Visible = False
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Location = New System.Drawing.Point(57, 47)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(44, 29)
        Me.btnSave.TabIndex = 16
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        Me.btnSave.Visible = False
        '
        'picCanvas
        '
        Me.picCanvas.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.picCanvas.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picCanvas.Location = New System.Drawing.Point(24, 6)
        Me.picCanvas.Name = "picCanvas"
        Me.picCanvas.Size = New System.Drawing.Size(985, 277)
        Me.picCanvas.TabIndex = 11
        Me.picCanvas.TabStop = False
        '
        'TimerStartNextDraw
        '
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(831, 495)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Cells"
        '
        'btnGo
        '
        Me.btnGo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGo.BackColor = System.Drawing.Color.DarkOrange
        Me.btnGo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGo.ForeColor = System.Drawing.Color.White
        Me.btnGo.Location = New System.Drawing.Point(845, 289)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(77, 37)
        Me.btnGo.TabIndex = 14
        Me.btnGo.Text = "Redraw"
        Me.btnGo.UseVisualStyleBackColor = False
        '
        'txtLevel
        '
        Me.txtLevel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtLevel.Location = New System.Drawing.Point(338, 289)
        Me.txtLevel.Name = "txtLevel"
        Me.txtLevel.Size = New System.Drawing.Size(55, 20)
        Me.txtLevel.TabIndex = 13
        Me.txtLevel.Text = "11"
        '
        'txtLL
        '
        Me.txtLL.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtLL.Location = New System.Drawing.Point(181, 289)
        Me.txtLL.Name = "txtLL"
        Me.txtLL.Size = New System.Drawing.Size(151, 20)
        Me.txtLL.TabIndex = 12
        Me.txtLL.Text = "53,-2.5"
        '
        'TrackBar1
        '
        Me.TrackBar1.LargeChange = 1
        Me.TrackBar1.Location = New System.Drawing.Point(2, 16)
        Me.TrackBar1.Maximum = 18
        Me.TrackBar1.Minimum = 2
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.TrackBar1.Size = New System.Drawing.Size(45, 127)
        Me.TrackBar1.TabIndex = 15
        Me.TrackBar1.TickStyle = System.Windows.Forms.TickStyle.None
        Me.TrackBar1.Value = 18
        '
        'TimerStartGrab
        '
        '
        'myProgressBar
        '
        Me.myProgressBar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.myProgressBar.Location = New System.Drawing.Point(571, 289)
        Me.myProgressBar.Name = "myProgressBar"
        Me.myProgressBar.Size = New System.Drawing.Size(268, 37)
        Me.myProgressBar.TabIndex = 21
        Me.myProgressBar.Visible = False
        '
        'btnSaveAll
        '
        Me.btnSaveAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveAll.BackColor = System.Drawing.Color.DarkOrange
        Me.btnSaveAll.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSaveAll.ForeColor = System.Drawing.Color.White
        Me.btnSaveAll.Location = New System.Drawing.Point(928, 289)
        Me.btnSaveAll.Name = "btnSaveAll"
        Me.btnSaveAll.Size = New System.Drawing.Size(77, 37)
        Me.btnSaveAll.TabIndex = 22
        Me.btnSaveAll.Text = "Save"
        Me.btnSaveAll.UseVisualStyleBackColor = False
        '
        'txtMapName
        '
        Me.txtMapName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtMapName.Location = New System.Drawing.Point(24, 289)
        Me.txtMapName.Name = "txtMapName"
        Me.txtMapName.Size = New System.Drawing.Size(151, 20)
        Me.txtMapName.TabIndex = 23
        Me.txtMapName.Text = "53,-2.5"
        '
        'cboExtents
        '
        Me.cboExtents.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cboExtents.AutoCompleteCustomSource.AddRange(New String() {"Screen", "1 Km", "2 Km", "3 Km", "4 Km", "5 Km"})
        Me.cboExtents.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboExtents.FormattingEnabled = True
        Me.cboExtents.Items.AddRange(New Object() {"Screen", "1 Km", "2 Km", "3 Km", "4 Km", "5 Km"})
        Me.cboExtents.Location = New System.Drawing.Point(399, 289)
        Me.cboExtents.Name = "cboExtents"
        Me.cboExtents.Size = New System.Drawing.Size(85, 21)
        Me.cboExtents.TabIndex = 24
        '
        'chkGreyScale
        '
        Me.chkGreyScale.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkGreyScale.AutoSize = True
        Me.chkGreyScale.ForeColor = System.Drawing.Color.White
        Me.chkGreyScale.Location = New System.Drawing.Point(491, 291)
        Me.chkGreyScale.Name = "chkGreyScale"
        Me.chkGreyScale.Size = New System.Drawing.Size(75, 17)
        Me.chkGreyScale.TabIndex = 25
        Me.chkGreyScale.Text = "GreyScale"
        Me.chkGreyScale.UseVisualStyleBackColor = True
        '
        'frmBing
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(1024, 338)
        Me.Controls.Add(Me.chkGreyScale)
        Me.Controls.Add(Me.cboExtents)
        Me.Controls.Add(Me.txtMapName)
        Me.Controls.Add(Me.btnSaveAll)
        Me.Controls.Add(Me.myProgressBar)
        Me.Controls.Add(Me.txtCells)
        Me.Controls.Add(Me.btnGrabAll)
        Me.Controls.Add(Me.lnkAbort)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.picCanvas)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnGo)
        Me.Controls.Add(Me.txtLevel)
        Me.Controls.Add(Me.txtLL)
        Me.Controls.Add(Me.TrackBar1)
        Me.Name = "frmBing"
        Me.Text = "Bing Tile Selector"
        CType(Me.picCanvas, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtCells As System.Windows.Forms.TextBox
    Friend WithEvents btnGrabAll As System.Windows.Forms.Button
    Friend WithEvents lnkAbort As System.Windows.Forms.LinkLabel
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents picCanvas As System.Windows.Forms.PictureBox
    Friend WithEvents TimerStartNextDraw As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents txtLevel As System.Windows.Forms.TextBox
    Friend WithEvents txtLL As System.Windows.Forms.TextBox
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar
    Friend WithEvents TimerStartGrab As System.Windows.Forms.Timer
    Friend WithEvents myProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnSaveAll As System.Windows.Forms.Button
    Friend WithEvents txtMapName As System.Windows.Forms.TextBox
    Friend WithEvents cboExtents As System.Windows.Forms.ComboBox
    Friend WithEvents chkGreyScale As System.Windows.Forms.CheckBox
End Class
