<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMOC
    Inherits DALLEDEX.APIPlus.frmThemePopup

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
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlBorder = New System.Windows.Forms.Panel()
        Me.txtValidationMessages = New System.Windows.Forms.TextBox()
        Me.grpMOC = New System.Windows.Forms.GroupBox()
        Me.lblNextClose = New System.Windows.Forms.Label()
        Me.numNumberOfOrders = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblNumberOfOrders = New System.Windows.Forms.Label()
        Me.numEndSeconds = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblEndSeconds = New System.Windows.Forms.Label()
        Me.numStartSeconds = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblStartSeconds = New System.Windows.Forms.Label()
        Me.lblNextCloseTime = New System.Windows.Forms.Label()
        Me.pnlBottom.SuspendLayout()
        Me.pnlBorder.SuspendLayout()
        Me.grpMOC.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbOK)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Controls.Add(Me.pnlBorder)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 162)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(300, 30)
        Me.pnlBottom.TabIndex = 21
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOK.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOK.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOK.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(186, 3)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(54, 24)
        Me.bbOK.TabIndex = 3
        Me.bbOK.TabStop = False
        Me.bbOK.TargetReplaceColor = False
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(242, 3)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(54, 24)
        Me.bbCancel.TabIndex = 4
        Me.bbCancel.TabStop = False
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'pnlBorder
        '
        Me.pnlBorder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBorder.AutoScroll = True
        Me.pnlBorder.BackColor = System.Drawing.SystemColors.Control
        Me.pnlBorder.Controls.Add(Me.txtValidationMessages)
        Me.pnlBorder.Location = New System.Drawing.Point(3, 3)
        Me.pnlBorder.Name = "pnlBorder"
        Me.pnlBorder.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlBorder.Size = New System.Drawing.Size(181, 24)
        Me.pnlBorder.TabIndex = 37
        '
        'txtValidationMessages
        '
        Me.txtValidationMessages.BackColor = System.Drawing.Color.FromArgb(CType(CType(253, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(168, Byte), Integer))
        Me.txtValidationMessages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtValidationMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtValidationMessages.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtValidationMessages.Location = New System.Drawing.Point(1, 1)
        Me.txtValidationMessages.Multiline = True
        Me.txtValidationMessages.Name = "txtValidationMessages"
        Me.txtValidationMessages.ReadOnly = True
        Me.txtValidationMessages.Size = New System.Drawing.Size(179, 22)
        Me.txtValidationMessages.TabIndex = 38
        Me.txtValidationMessages.Visible = False
        Me.txtValidationMessages.WordWrap = False
        '
        'grpMOC
        '
        Me.grpMOC.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpMOC.Controls.Add(Me.lblNextClose)
        Me.grpMOC.Controls.Add(Me.numNumberOfOrders)
        Me.grpMOC.Controls.Add(Me.lblNumberOfOrders)
        Me.grpMOC.Controls.Add(Me.numEndSeconds)
        Me.grpMOC.Controls.Add(Me.lblEndSeconds)
        Me.grpMOC.Controls.Add(Me.numStartSeconds)
        Me.grpMOC.Controls.Add(Me.lblStartSeconds)
        Me.grpMOC.Controls.Add(Me.lblNextCloseTime)
        Me.grpMOC.Location = New System.Drawing.Point(6, 6)
        Me.grpMOC.Name = "grpMOC"
        Me.grpMOC.Size = New System.Drawing.Size(287, 152)
        Me.grpMOC.TabIndex = 22
        Me.grpMOC.TabStop = False
        '
        'lblNextClose
        '
        Me.lblNextClose.Location = New System.Drawing.Point(12, 28)
        Me.lblNextClose.Name = "lblNextClose"
        Me.lblNextClose.Size = New System.Drawing.Size(130, 17)
        Me.lblNextClose.TabIndex = 23
        Me.lblNextClose.Text = "Next Close is at"
        Me.lblNextClose.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'numNumberOfOrders
        '
        Me.numNumberOfOrders.BackColor = System.Drawing.SystemColors.Control
        Me.numNumberOfOrders.BackColorDynamic = System.Drawing.Color.Empty
        Me.numNumberOfOrders.BorderColor = System.Drawing.Color.Black
        Me.numNumberOfOrders.BorderWidth = 1
        Me.numNumberOfOrders.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numNumberOfOrders.DropDownForeColor = System.Drawing.Color.Black
        Me.numNumberOfOrders.EditorBackColor = System.Drawing.Color.White
        Me.numNumberOfOrders.EditorForeColor = System.Drawing.Color.Black
        Me.numNumberOfOrders.EnableDropDown = False
        Me.numNumberOfOrders.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numNumberOfOrders.ForeColor = System.Drawing.Color.Black
        Me.numNumberOfOrders.HighlightOnFocus = False
        Me.numNumberOfOrders.Location = New System.Drawing.Point(169, 125)
        Me.numNumberOfOrders.Market = Nothing
        Me.numNumberOfOrders.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.numNumberOfOrders.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numNumberOfOrders.Multiline = False
        Me.numNumberOfOrders.Name = "numNumberOfOrders"
        Me.numNumberOfOrders.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numNumberOfOrders.Padding = New System.Windows.Forms.Padding(1)
        Me.numNumberOfOrders.PadFixedSizeIndex = 0
        Me.numNumberOfOrders.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numNumberOfOrders.ReadOnly = False
        Me.numNumberOfOrders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numNumberOfOrders.Size = New System.Drawing.Size(81, 19)
        Me.numNumberOfOrders.TabIndex = 2
        Me.numNumberOfOrders.TabStop = False
        Me.numNumberOfOrders.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numNumberOfOrders.TextFieldWidth = 61
        Me.numNumberOfOrders.UnroundedPrice = False
        Me.numNumberOfOrders.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblNumberOfOrders
        '
        Me.lblNumberOfOrders.Location = New System.Drawing.Point(6, 127)
        Me.lblNumberOfOrders.Name = "lblNumberOfOrders"
        Me.lblNumberOfOrders.Size = New System.Drawing.Size(156, 17)
        Me.lblNumberOfOrders.TabIndex = 22
        Me.lblNumberOfOrders.Text = "Number of orders to submit:"
        Me.lblNumberOfOrders.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'numEndSeconds
        '
        Me.numEndSeconds.BackColor = System.Drawing.SystemColors.Control
        Me.numEndSeconds.BackColorDynamic = System.Drawing.Color.Empty
        Me.numEndSeconds.BorderColor = System.Drawing.Color.Black
        Me.numEndSeconds.BorderWidth = 1
        Me.numEndSeconds.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numEndSeconds.DropDownForeColor = System.Drawing.Color.Black
        Me.numEndSeconds.EditorBackColor = System.Drawing.Color.White
        Me.numEndSeconds.EditorForeColor = System.Drawing.Color.Black
        Me.numEndSeconds.EnableDropDown = False
        Me.numEndSeconds.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numEndSeconds.ForeColor = System.Drawing.Color.Black
        Me.numEndSeconds.HighlightOnFocus = False
        Me.numEndSeconds.Location = New System.Drawing.Point(169, 93)
        Me.numEndSeconds.Market = Nothing
        Me.numEndSeconds.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.numEndSeconds.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numEndSeconds.Multiline = False
        Me.numEndSeconds.Name = "numEndSeconds"
        Me.numEndSeconds.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numEndSeconds.Padding = New System.Windows.Forms.Padding(1)
        Me.numEndSeconds.PadFixedSizeIndex = 0
        Me.numEndSeconds.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numEndSeconds.ReadOnly = False
        Me.numEndSeconds.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numEndSeconds.Size = New System.Drawing.Size(81, 19)
        Me.numEndSeconds.TabIndex = 1
        Me.numEndSeconds.TabStop = False
        Me.numEndSeconds.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numEndSeconds.TextFieldWidth = 61
        Me.numEndSeconds.UnroundedPrice = False
        Me.numEndSeconds.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblEndSeconds
        '
        Me.lblEndSeconds.Location = New System.Drawing.Point(7, 88)
        Me.lblEndSeconds.Name = "lblEndSeconds"
        Me.lblEndSeconds.Size = New System.Drawing.Size(155, 36)
        Me.lblEndSeconds.TabIndex = 20
        Me.lblEndSeconds.Text = "Number of seconds before the Close to submit the last order:"
        Me.lblEndSeconds.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'numStartSeconds
        '
        Me.numStartSeconds.BackColor = System.Drawing.SystemColors.Control
        Me.numStartSeconds.BackColorDynamic = System.Drawing.Color.Empty
        Me.numStartSeconds.BorderColor = System.Drawing.Color.Black
        Me.numStartSeconds.BorderWidth = 1
        Me.numStartSeconds.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numStartSeconds.DropDownForeColor = System.Drawing.Color.Black
        Me.numStartSeconds.EditorBackColor = System.Drawing.Color.White
        Me.numStartSeconds.EditorForeColor = System.Drawing.Color.Black
        Me.numStartSeconds.EnableDropDown = False
        Me.numStartSeconds.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numStartSeconds.ForeColor = System.Drawing.Color.Black
        Me.numStartSeconds.HighlightOnFocus = False
        Me.numStartSeconds.Location = New System.Drawing.Point(169, 60)
        Me.numStartSeconds.Market = Nothing
        Me.numStartSeconds.Maximum = New Decimal(New Integer() {86400, 0, 0, 0})
        Me.numStartSeconds.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numStartSeconds.Multiline = False
        Me.numStartSeconds.Name = "numStartSeconds"
        Me.numStartSeconds.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numStartSeconds.Padding = New System.Windows.Forms.Padding(1)
        Me.numStartSeconds.PadFixedSizeIndex = 0
        Me.numStartSeconds.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numStartSeconds.ReadOnly = False
        Me.numStartSeconds.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numStartSeconds.Size = New System.Drawing.Size(81, 19)
        Me.numStartSeconds.TabIndex = 0
        Me.numStartSeconds.TabStop = False
        Me.numStartSeconds.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numStartSeconds.TextFieldWidth = 61
        Me.numStartSeconds.UnroundedPrice = False
        Me.numStartSeconds.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblStartSeconds
        '
        Me.lblStartSeconds.Location = New System.Drawing.Point(7, 54)
        Me.lblStartSeconds.Name = "lblStartSeconds"
        Me.lblStartSeconds.Size = New System.Drawing.Size(155, 29)
        Me.lblStartSeconds.TabIndex = 17
        Me.lblStartSeconds.Text = "Number of seconds before the Close to submit the first order:"
        Me.lblStartSeconds.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblNextCloseTime
        '
        Me.lblNextCloseTime.Location = New System.Drawing.Point(148, 28)
        Me.lblNextCloseTime.Name = "lblNextCloseTime"
        Me.lblNextCloseTime.Size = New System.Drawing.Size(123, 17)
        Me.lblNextCloseTime.TabIndex = 24
        Me.lblNextCloseTime.Text = "CloseTime"
        '
        'frmMOC
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 192)
        Me.Controls.Add(Me.grpMOC)
        Me.Controls.Add(Me.pnlBottom)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMOC"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBorder.ResumeLayout(False)
        Me.pnlBorder.PerformLayout()
        Me.grpMOC.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents txtValidationMessages As System.Windows.Forms.TextBox
    Friend WithEvents pnlBorder As System.Windows.Forms.Panel
    Friend WithEvents grpMOC As System.Windows.Forms.GroupBox
    Friend WithEvents numNumberOfOrders As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblNumberOfOrders As System.Windows.Forms.Label
    Friend WithEvents numEndSeconds As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblEndSeconds As System.Windows.Forms.Label
    Friend WithEvents numStartSeconds As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblStartSeconds As System.Windows.Forms.Label
    Friend WithEvents lblNextCloseTime As System.Windows.Forms.Label
    Friend WithEvents lblNextClose As System.Windows.Forms.Label
End Class
