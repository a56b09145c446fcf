Imports DALLEDEX.APIPlus

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CashPriceEditorPopupForm
    Inherits DALLEDEX.APIPlus.frmThemePopup

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (tsPrices IsNot Nothing) Then
                For Each oItem As ToolStripItem In tsPrices.Items
                    RemoveHandler oItem.MouseDown, AddressOf Me.PriceMouseDown
                    RemoveHandler oItem.MouseUp, AddressOf Me.PriceMouseUp
                Next
            End If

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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Me.tsPrices = New System.Windows.Forms.ToolStrip()
		Me.pnlBottom = New System.Windows.Forms.Panel()
		Me.btnSpecial = New DALLEDEX.APIPlus.BetterButton2()
		Me.bbDown = New DALLEDEX.APIPlus.BetterButton2()
		Me.bbPriceUp = New DALLEDEX.APIPlus.BetterButton2()
		Me.pnlBottom.SuspendLayout()
		Me.SuspendLayout()
		'
		'tsPrices
		'
		Me.tsPrices.Anchor = System.Windows.Forms.AnchorStyles.Top
		Me.tsPrices.AutoSize = False
		Me.tsPrices.BackColor = System.Drawing.Color.Transparent
		Me.tsPrices.Dock = System.Windows.Forms.DockStyle.None
		Me.tsPrices.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsPrices.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsPrices.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
		Me.tsPrices.Location = New System.Drawing.Point(47, 78)
		Me.tsPrices.Name = "tsPrices"
		Me.tsPrices.Padding = New System.Windows.Forms.Padding(0)
		Me.tsPrices.ShowItemToolTips = False
		Me.tsPrices.Size = New System.Drawing.Size(50, 49)
		Me.tsPrices.TabIndex = 0
		'
		'pnlBottom
		'
		Me.pnlBottom.Controls.Add(Me.btnSpecial)
		Me.pnlBottom.Controls.Add(Me.bbDown)
		Me.pnlBottom.Controls.Add(Me.bbPriceUp)
		Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.pnlBottom.Location = New System.Drawing.Point(0, 201)
		Me.pnlBottom.Name = "pnlBottom"
		Me.pnlBottom.Padding = New System.Windows.Forms.Padding(2)
		Me.pnlBottom.Size = New System.Drawing.Size(106, 27)
		Me.pnlBottom.TabIndex = 5
		'
		'btnSpecial
		'
		Me.btnSpecial.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btnSpecial.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.btnSpecial.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.btnSpecial.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnSpecial.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.btnSpecial.FlatAppearance.BorderSize = 0
		Me.btnSpecial.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.btnSpecial.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.btnSpecial.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.btnSpecial.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.btnSpecial.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnSpecial.Location = New System.Drawing.Point(30, 2)
		Me.btnSpecial.Margin = New System.Windows.Forms.Padding(0)
		Me.btnSpecial.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.btnSpecial.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.btnSpecial.Name = "btnSpecial"
		Me.btnSpecial.Size = New System.Drawing.Size(46, 23)
		Me.btnSpecial.TabIndex = 2
		Me.btnSpecial.TabStop = False
		Me.btnSpecial.ToolTipText = Nothing
		Me.btnSpecial.UseVisualStyleBackColor = True
		Me.btnSpecial.Visible = False
		'
		'bbDown
		'
		Me.bbDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bbDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bbDown.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.bbDown.Dock = System.Windows.Forms.DockStyle.Right
		Me.bbDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bbDown.FlatAppearance.BorderSize = 0
		Me.bbDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bbDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bbDown.Location = New System.Drawing.Point(80, 2)
		Me.bbDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbDown.Name = "bbDown"
		Me.bbDown.Size = New System.Drawing.Size(24, 23)
		Me.bbDown.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Down
		Me.bbDown.TabIndex = 4
		Me.bbDown.TabStop = False
		Me.bbDown.ToolTipText = Nothing
		Me.bbDown.UseVisualStyleBackColor = True
		'
		'bbPriceUp
		'
		Me.bbPriceUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bbPriceUp.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bbPriceUp.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.bbPriceUp.Dock = System.Windows.Forms.DockStyle.Left
		Me.bbPriceUp.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bbPriceUp.FlatAppearance.BorderSize = 0
		Me.bbPriceUp.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bbPriceUp.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbPriceUp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbPriceUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bbPriceUp.Location = New System.Drawing.Point(2, 2)
		Me.bbPriceUp.Margin = New System.Windows.Forms.Padding(0)
		Me.bbPriceUp.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbPriceUp.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbPriceUp.Name = "bbPriceUp"
		Me.bbPriceUp.Size = New System.Drawing.Size(24, 23)
		Me.bbPriceUp.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Up
		Me.bbPriceUp.TabIndex = 3
		Me.bbPriceUp.TabStop = False
		Me.bbPriceUp.ToolTipText = Nothing
		Me.bbPriceUp.UseVisualStyleBackColor = True
		'
		'CashPriceEditorPopupForm
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.ClientSize = New System.Drawing.Size(106, 228)
		Me.ControlBox = False
		Me.Controls.Add(Me.tsPrices)
		Me.Controls.Add(Me.pnlBottom)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "CashPriceEditorPopupForm"
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.TopMost = True
		Me.pnlBottom.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

	Friend WithEvents pnlBottom As System.Windows.Forms.Panel
	Friend WithEvents btnSpecial As DALLEDEX.APIPlus.BetterButton2
	Friend WithEvents bbDown As DALLEDEX.APIPlus.BetterButton2
	Friend WithEvents bbPriceUp As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents tsPrices As System.Windows.Forms.ToolStrip
End Class
