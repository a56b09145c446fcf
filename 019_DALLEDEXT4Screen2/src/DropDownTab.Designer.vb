Partial Class DropDownTab
	Inherits System.Windows.Forms.UserControl

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then
			Clear()
			moDropDownItem = Nothing
			If (components IsNot Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'''<summary>
	'''     Required method for Designer support - do not modify
	'''     the contents of this method with the code editor.
	'''</summary>
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		Me.brbRadio = New DALLEDEX.APIPlus.BetterRadioButton2
		Me.bbDropDown = New DALLEDEX.APIPlus.BetterButton2
		Me.SuspendLayout()
		'
		'brbRadio
		'
		Me.brbRadio.Appearance = System.Windows.Forms.Appearance.Button
		Me.brbRadio.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.brbRadio.Dock = System.Windows.Forms.DockStyle.Fill
		Me.brbRadio.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.brbRadio.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.brbRadio.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.brbRadio.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.brbRadio.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.brbRadio.Image = Nothing
		Me.brbRadio.ImageIndex = 0
		Me.brbRadio.Location = New System.Drawing.Point(0, 0)
		Me.brbRadio.Name = "brbRadio"
		Me.brbRadio.Size = New System.Drawing.Size(68, 20)
		Me.brbRadio.TabIndex = 0
		Me.brbRadio.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.brbRadio.TextChecked = Nothing
		'
		'bbDropDown
		'
		Me.bbDropDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bbDropDown.Dock = System.Windows.Forms.DockStyle.Right
		Me.bbDropDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bbDropDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bbDropDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbDropDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbDropDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bbDropDown.Font = New System.Drawing.Font("Marlett", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
		Me.bbDropDown.ImageIndex = 0
		Me.bbDropDown.Location = New System.Drawing.Point(68, 0)
		Me.bbDropDown.Name = "bbDropDown"
		Me.bbDropDown.Size = New System.Drawing.Size(12, 20)
		Me.bbDropDown.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.PulldownArrow
		Me.bbDropDown.TabIndex = 1
		Me.bbDropDown.Visible = False
		'
		'DropDownRadioButton
		'
		Me.Controls.Add(Me.brbRadio)
		Me.Controls.Add(Me.bbDropDown)
		Me.Name = "DropDownRadioButton"
		Me.Size = New System.Drawing.Size(80, 20)
		Me.ResumeLayout(False)

	End Sub

	Friend WithEvents brbRadio As DALLEDEX.APIPlus.BetterRadioButton2
	Friend WithEvents bbDropDown As DALLEDEX.APIPlus.BetterButton2
End Class
