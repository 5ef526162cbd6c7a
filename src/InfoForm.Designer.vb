<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class InfoForm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents DataSourceCombo As System.Windows.Forms.ComboBox
	Public WithEvents CancelButton_Renamed As System.Windows.Forms.Button
	Public WithEvents OKButton As System.Windows.Forms.Button
	Public WithEvents HeightSourceCombo As System.Windows.Forms.ComboBox
	Public WithEvents Label6 As System.Windows.Forms.Label
	Public WithEvents VersionLabel As System.Windows.Forms.Label
	Public WithEvents Label5 As System.Windows.Forms.Label
	Public WithEvents Label4 As System.Windows.Forms.Label
	Public WithEvents StatusLabel As System.Windows.Forms.Label
	Public WithEvents Label3 As System.Windows.Forms.Label
	Public WithEvents UserLabel As System.Windows.Forms.Label
	Public WithEvents Label2 As System.Windows.Forms.Label
	Public WithEvents Label1 As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InfoForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.DataSourceCombo = New System.Windows.Forms.ComboBox()
        Me.CancelButton_Renamed = New System.Windows.Forms.Button()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.HeightSourceCombo = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.UserLabel = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.IDInfo = New System.Windows.Forms.Label()
        Me.Manuaal = New System.Windows.Forms.PictureBox()
        Me.ConfB = New System.Windows.Forms.Button()
        Me.ABKontroll = New System.Windows.Forms.CheckBox()
        CType(Me.Manuaal, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'DataSourceCombo
        '
        Me.DataSourceCombo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataSourceCombo.BackColor = System.Drawing.SystemColors.Window
        Me.DataSourceCombo.Cursor = System.Windows.Forms.Cursors.Default
        Me.DataSourceCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DataSourceCombo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.DataSourceCombo.Location = New System.Drawing.Point(96, 147)
        Me.DataSourceCombo.Name = "DataSourceCombo"
        Me.DataSourceCombo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.DataSourceCombo.Size = New System.Drawing.Size(212, 21)
        Me.DataSourceCombo.Sorted = True
        Me.DataSourceCombo.TabIndex = 11
        '
        'CancelButton_Renamed
        '
        Me.CancelButton_Renamed.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CancelButton_Renamed.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton_Renamed.Cursor = System.Windows.Forms.Cursors.Default
        Me.CancelButton_Renamed.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton_Renamed.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CancelButton_Renamed.Location = New System.Drawing.Point(111, 229)
        Me.CancelButton_Renamed.Name = "CancelButton_Renamed"
        Me.CancelButton_Renamed.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CancelButton_Renamed.Size = New System.Drawing.Size(90, 33)
        Me.CancelButton_Renamed.TabIndex = 92
        Me.CancelButton_Renamed.Text = "Sulge"
        Me.CancelButton_Renamed.UseVisualStyleBackColor = False
        '
        'OKButton
        '
        Me.OKButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.OKButton.BackColor = System.Drawing.SystemColors.Control
        Me.OKButton.Cursor = System.Windows.Forms.Cursors.Default
        Me.OKButton.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OKButton.Location = New System.Drawing.Point(13, 229)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OKButton.Size = New System.Drawing.Size(92, 33)
        Me.OKButton.TabIndex = 91
        Me.OKButton.Text = "Rakenda"
        Me.OKButton.UseVisualStyleBackColor = False
        '
        'HeightSourceCombo
        '
        Me.HeightSourceCombo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HeightSourceCombo.BackColor = System.Drawing.SystemColors.Window
        Me.HeightSourceCombo.Cursor = System.Windows.Forms.Cursors.Default
        Me.HeightSourceCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.HeightSourceCombo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.HeightSourceCombo.Location = New System.Drawing.Point(96, 171)
        Me.HeightSourceCombo.Name = "HeightSourceCombo"
        Me.HeightSourceCombo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.HeightSourceCombo.Size = New System.Drawing.Size(212, 21)
        Me.HeightSourceCombo.Sorted = True
        Me.HeightSourceCombo.TabIndex = 12
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(93, 274)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(123, 17)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Quadaza 2005-2019"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'VersionLabel
        '
        Me.VersionLabel.BackColor = System.Drawing.SystemColors.Control
        Me.VersionLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.VersionLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.VersionLabel.Location = New System.Drawing.Point(86, 57)
        Me.VersionLabel.Name = "VersionLabel"
        Me.VersionLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.VersionLabel.Size = New System.Drawing.Size(129, 36)
        Me.VersionLabel.TabIndex = 10
        Me.VersionLabel.Text = "Label6"
        Me.VersionLabel.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(16, 173)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(73, 17)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Kõrgusallikas"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(16, 149)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(73, 17)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Andmeallikas"
        '
        'StatusLabel
        '
        Me.StatusLabel.BackColor = System.Drawing.SystemColors.Control
        Me.StatusLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.StatusLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.StatusLabel.Location = New System.Drawing.Point(96, 93)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StatusLabel.Size = New System.Drawing.Size(78, 17)
        Me.StatusLabel.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(16, 93)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(73, 17)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Staatus"
        '
        'UserLabel
        '
        Me.UserLabel.BackColor = System.Drawing.SystemColors.Control
        Me.UserLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.UserLabel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.UserLabel.Location = New System.Drawing.Point(96, 117)
        Me.UserLabel.Name = "UserLabel"
        Me.UserLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.UserLabel.Size = New System.Drawing.Size(209, 17)
        Me.UserLabel.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(16, 117)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(73, 17)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Kasutaja"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial Black", 17.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(186, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(12, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(286, 33)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "ETAK EditorID"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'IDInfo
        '
        Me.IDInfo.AutoSize = True
        Me.IDInfo.ForeColor = System.Drawing.Color.Black
        Me.IDInfo.Location = New System.Drawing.Point(155, 93)
        Me.IDInfo.Name = "IDInfo"
        Me.IDInfo.Size = New System.Drawing.Size(10, 13)
        Me.IDInfo.TabIndex = 16
        Me.IDInfo.Text = " "
        '
        'Manuaal
        '
        Me.Manuaal.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Manuaal.Image = CType(resources.GetObject("Manuaal.Image"), System.Drawing.Image)
        Me.Manuaal.Location = New System.Drawing.Point(214, 269)
        Me.Manuaal.Name = "Manuaal"
        Me.Manuaal.Size = New System.Drawing.Size(24, 24)
        Me.Manuaal.TabIndex = 15
        Me.Manuaal.TabStop = False
        '
        'ConfB
        '
        Me.ConfB.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ConfB.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ConfB.Image = CType(resources.GetObject("ConfB.Image"), System.Drawing.Image)
        Me.ConfB.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ConfB.Location = New System.Drawing.Point(209, 229)
        Me.ConfB.Name = "ConfB"
        Me.ConfB.Size = New System.Drawing.Size(89, 33)
        Me.ConfB.TabIndex = 93
        Me.ConfB.Text = "Seaded"
        Me.ConfB.UseVisualStyleBackColor = True
        '
        'ABKontroll
        '
        Me.ABKontroll.AutoSize = True
        Me.ABKontroll.Checked = Global.My.MySettings.Default.Use_ABKontroll
        Me.ABKontroll.DataBindings.Add(New System.Windows.Forms.Binding("Checked", Global.My.MySettings.Default, "Use_ABKontroll", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.ABKontroll.Location = New System.Drawing.Point(19, 198)
        Me.ABKontroll.Name = "ABKontroll"
        Me.ABKontroll.Size = New System.Drawing.Size(239, 17)
        Me.ABKontroll.TabIndex = 94
        Me.ABKontroll.Text = "Kasuta automaatset ABKontrolli salvestamisel"
        Me.ABKontroll.UseVisualStyleBackColor = True
        '
        'InfoForm
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.CancelButton_Renamed
        Me.ClientSize = New System.Drawing.Size(311, 296)
        Me.Controls.Add(Me.ABKontroll)
        Me.Controls.Add(Me.IDInfo)
        Me.Controls.Add(Me.Manuaal)
        Me.Controls.Add(Me.ConfB)
        Me.Controls.Add(Me.DataSourceCombo)
        Me.Controls.Add(Me.CancelButton_Renamed)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.HeightSourceCombo)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.VersionLabel)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.UserLabel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "InfoForm"
        Me.Text = "ETAK EditorID"
        CType(Me.Manuaal, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ConfB As System.Windows.Forms.Button
    Friend WithEvents Manuaal As System.Windows.Forms.PictureBox
    Friend WithEvents IDInfo As System.Windows.Forms.Label
    Friend WithEvents ABKontroll As System.Windows.Forms.CheckBox
#End Region
End Class
