Imports DALLEDEX.APIPlus

Partial Class frmUserSettings
    Inherits DALLEDEX.APIPlus.frmTheme

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub
	Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
	Friend WithEvents brbPrimary As DALLEDEX.APIPlus.BetterRadioButton2
	Friend WithEvents brbSecondary As DALLEDEX.APIPlus.BetterRadioButton2
	Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
	Friend WithEvents pnlBottom As System.Windows.Forms.Panel
	Friend WithEvents txtPrimary As DALLEDEX.APIPlus.ThemeEditorTextbox
	Friend WithEvents txtSecondary As DALLEDEX.APIPlus.ThemeEditorTextbox
	Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents cboLocalFiles As BetterCombo2
    Friend WithEvents brbLocalFileLoad As BetterRadioButton2
    Friend WithEvents txtLocalFile As ThemeEditorTextbox
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents lblSecondary As System.Windows.Forms.Label
    Friend WithEvents lblPrimary As System.Windows.Forms.Label
    Friend WithEvents pnlBody As Panel
    Friend WithEvents brbLocalFileSave As BetterRadioButton2

    'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserSettings))
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.txtPrimary = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.txtSecondary = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.cboLocalFiles = New DALLEDEX.APIPlus.BetterCombo2()
        Me.lblSecondary = New System.Windows.Forms.Label()
        Me.lblPrimary = New System.Windows.Forms.Label()
        Me.txtLocalFile = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.brbPrimary = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.brbSecondary = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.brbLocalFileLoad = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.brbLocalFileSave = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.pnlBody = New System.Windows.Forms.Panel()
        Me.pnlBottom.SuspendLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBody.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.picFocus)
        Me.pnlBottom.Controls.Add(Me.bbOK)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(1, 117)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(223, 32)
        Me.pnlBottom.TabIndex = 32
        Me.pnlBottom.Visible = False
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(209, 19)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(10, 12)
        Me.picFocus.TabIndex = 10
        Me.picFocus.TabStop = False
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOK.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(33, 4)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(75, 24)
        Me.bbOK.TabIndex = 8
        Me.bbOK.TabStop = False
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(113, 4)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 24)
        Me.bbCancel.TabIndex = 9
        Me.bbCancel.TabStop = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'txtPrimary
        '
        Me.txtPrimary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPrimary.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrimary.Location = New System.Drawing.Point(84, 29)
        Me.txtPrimary.MaxLength = 30
        Me.txtPrimary.Name = "txtPrimary"
        Me.txtPrimary.Size = New System.Drawing.Size(142, 22)
        Me.txtPrimary.TabIndex = 1
        Me.txtPrimary.TabStop = False
        '
        'txtSecondary
        '
        Me.txtSecondary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSecondary.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSecondary.Location = New System.Drawing.Point(84, 60)
        Me.txtSecondary.MaxLength = 30
        Me.txtSecondary.Name = "txtSecondary"
        Me.txtSecondary.Size = New System.Drawing.Size(142, 22)
        Me.txtSecondary.TabIndex = 3
        Me.txtSecondary.TabStop = False
        '
        'lblDescription
        '
        Me.lblDescription.Location = New System.Drawing.Point(82, 9)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(142, 17)
        Me.lblDescription.TabIndex = 35
        Me.lblDescription.Text = "Description:"
        '
        'cboLocalFiles
        '
        Me.cboLocalFiles.BackColor = System.Drawing.SystemColors.Window
        Me.cboLocalFiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLocalFiles.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboLocalFiles.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboLocalFiles.FormattingEnabled = True
        Me.cboLocalFiles.Location = New System.Drawing.Point(84, 90)
        Me.cboLocalFiles.Name = "cboLocalFiles"
        Me.cboLocalFiles.Size = New System.Drawing.Size(142, 24)
        Me.cboLocalFiles.Sorted = True
        Me.cboLocalFiles.TabIndex = 7
        Me.cboLocalFiles.TabStop = False
        Me.cboLocalFiles.Visible = False
        '
        'lblSecondary
        '
        Me.lblSecondary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSecondary.Location = New System.Drawing.Point(84, 61)
        Me.lblSecondary.Name = "lblSecondary"
        Me.lblSecondary.Size = New System.Drawing.Size(142, 20)
        Me.lblSecondary.TabIndex = 37
        Me.lblSecondary.Text = "Secondary"
        Me.lblSecondary.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSecondary.Visible = False
        '
        'lblPrimary
        '
        Me.lblPrimary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblPrimary.Location = New System.Drawing.Point(84, 30)
        Me.lblPrimary.Name = "lblPrimary"
        Me.lblPrimary.Size = New System.Drawing.Size(142, 20)
        Me.lblPrimary.TabIndex = 36
        Me.lblPrimary.Text = "Primary"
        Me.lblPrimary.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPrimary.Visible = False
        '
        'txtLocalFile
        '
        Me.txtLocalFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLocalFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocalFile.Location = New System.Drawing.Point(84, 91)
        Me.txtLocalFile.MaxLength = 30
        Me.txtLocalFile.Name = "txtLocalFile"
        Me.txtLocalFile.Size = New System.Drawing.Size(140, 22)
        Me.txtLocalFile.TabIndex = 5
        Me.txtLocalFile.TabStop = False
        Me.txtLocalFile.Visible = False
        '
        'brbPrimary
        '
        Me.brbPrimary.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbPrimary.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbPrimary.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbPrimary.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.brbPrimary.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbPrimary.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbPrimary.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbPrimary.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbPrimary.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbPrimary.Location = New System.Drawing.Point(12, 26)
        Me.brbPrimary.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbPrimary.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbPrimary.Name = "brbPrimary"
        Me.brbPrimary.Size = New System.Drawing.Size(63, 28)
        Me.brbPrimary.TabIndex = 0
        Me.brbPrimary.Text = "Primary"
        Me.brbPrimary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbPrimary.TextChecked = Nothing
        '
        'brbSecondary
        '
        Me.brbSecondary.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbSecondary.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbSecondary.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbSecondary.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.brbSecondary.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbSecondary.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbSecondary.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbSecondary.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbSecondary.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbSecondary.Location = New System.Drawing.Point(12, 57)
        Me.brbSecondary.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbSecondary.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbSecondary.Name = "brbSecondary"
        Me.brbSecondary.Size = New System.Drawing.Size(63, 28)
        Me.brbSecondary.TabIndex = 2
        Me.brbSecondary.Text = "Secondary"
        Me.brbSecondary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbSecondary.TextChecked = Nothing
        '
        'brbLocalFileLoad
        '
        Me.brbLocalFileLoad.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbLocalFileLoad.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbLocalFileLoad.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbLocalFileLoad.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.brbLocalFileLoad.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbLocalFileLoad.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbLocalFileLoad.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbLocalFileLoad.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbLocalFileLoad.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbLocalFileLoad.Location = New System.Drawing.Point(12, 88)
        Me.brbLocalFileLoad.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbLocalFileLoad.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbLocalFileLoad.Name = "brbLocalFileLoad"
        Me.brbLocalFileLoad.Size = New System.Drawing.Size(63, 28)
        Me.brbLocalFileLoad.TabIndex = 4
        Me.brbLocalFileLoad.Text = "Local"
        Me.brbLocalFileLoad.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbLocalFileLoad.TextChecked = Nothing
        Me.brbLocalFileLoad.OverrideGlobalFlatStyle = True
        Me.brbLocalFileLoad.Visible = False
        '
        'brbLocalFileSave
        '
        Me.brbLocalFileSave.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbLocalFileSave.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbLocalFileSave.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbLocalFileSave.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.brbLocalFileSave.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbLocalFileSave.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.brbLocalFileSave.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbLocalFileSave.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbLocalFileSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbLocalFileSave.Location = New System.Drawing.Point(12, 88)
        Me.brbLocalFileSave.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.brbLocalFileSave.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.brbLocalFileSave.Name = "brbLocalFileSave"
        Me.brbLocalFileSave.Size = New System.Drawing.Size(63, 28)
        Me.brbLocalFileSave.TabIndex = 6
        Me.brbLocalFileSave.Text = "Local"
        Me.brbLocalFileSave.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbLocalFileSave.TextChecked = Nothing
        Me.brbLocalFileSave.Visible = False
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.brbPrimary)
        Me.pnlBody.Controls.Add(Me.lblSecondary)
        Me.pnlBody.Controls.Add(Me.brbLocalFileLoad)
        Me.pnlBody.Controls.Add(Me.lblPrimary)
        Me.pnlBody.Controls.Add(Me.txtLocalFile)
        Me.pnlBody.Controls.Add(Me.brbSecondary)
        Me.pnlBody.Controls.Add(Me.txtPrimary)
        Me.pnlBody.Controls.Add(Me.brbLocalFileSave)
        Me.pnlBody.Controls.Add(Me.txtSecondary)
        Me.pnlBody.Controls.Add(Me.cboLocalFiles)
        Me.pnlBody.Controls.Add(Me.lblDescription)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(1, 1)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(223, 116)
        Me.pnlBody.TabIndex = 38
        '
        'frmUserSettings
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(225, 150)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlBody)
        Me.Controls.Add(Me.pnlBottom)
        Me.CustomTitleBar = True
        Me.ForceCustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUserSettings"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "T4 - Save User Settings"
        Me.TopMost = True
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBody.ResumeLayout(False)
        Me.pnlBody.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
