Imports DALLEDEX.APIPlus
Imports DALLEDEX.Plugin

Partial Public Class StopLimitParam
	Inherits UserControl

#Region " Windows Form Designer generated code "

	Friend WithEvents numLimit As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblLimit As System.Windows.Forms.Label

	'UserControl overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.numLimit = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblLimit = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'numLimit
        '
        Me.numLimit.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numLimit.BackColor = System.Drawing.SystemColors.Control
        Me.numLimit.BorderWidth = 1
        Me.numLimit.EnableDropDown = False
        Me.numLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLimit.Location = New System.Drawing.Point(27, 0)
        Me.numLimit.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numLimit.Minimum = New Decimal(New Integer() {999, 0, 0, -2147483648})
        Me.numLimit.Multiline = False
        Me.numLimit.Name = "numLimit"
        Me.numLimit.Pad = PadType.First_Tab_Values
        Me.numLimit.Padding = New System.Windows.Forms.Padding(1)
        Me.numLimit.PadFixedSizeIndex = 0
        Me.numLimit.PadOrientation = PadOrientationType.Left
        Me.numLimit.ReadOnly = True
        Me.numLimit.Size = New System.Drawing.Size(47, 19)
        Me.numLimit.TabIndex = 14
        Me.numLimit.TabStop = False
        Me.numLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLimit.TextFieldWidth = 27
        Me.numLimit.UnroundedPrice = False
        Me.numLimit.OverrideGlobalFlatStyle = True
        Me.numLimit.Value = New System.Nullable(Of Decimal)(New Decimal(New Integer() {0, 0, 0, 65536}))
        '
        'lblLimit
        '
        Me.lblLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLimit.Location = New System.Drawing.Point(0, 0)
        Me.lblLimit.Name = "lblLimit"
        Me.lblLimit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLimit.Size = New System.Drawing.Size(26, 20)
        Me.lblLimit.TabIndex = 18
        Me.lblLimit.Text = "SL:"
        Me.lblLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StopLimitParam
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.numLimit)
        Me.Controls.Add(Me.lblLimit)
        Me.Name = "StopLimitParam"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(75, 20)
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
