Partial Class AutoOCOBar
    Inherits DALLEDEX.T4Screen2.ctlCoreBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            DeregisterContractPositionEvents()
            If moContractPosition IsNot Nothing Then
                moContractPosition.Dispose()
            End If
            moContractPosition = Nothing
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip
        Me.lblStop = New System.Windows.Forms.Label
        Me.lblStopDollars = New System.Windows.Forms.Label
        Me.numLimit = New DALLEDEX.T4Screen2.NumPicker2
        Me.lblLimit = New System.Windows.Forms.Label
        Me.lblLimitDollars = New System.Windows.Forms.Label
        Me.bbTrail = New DALLEDEX.APIPlus.BetterCheckboxButton2
        Me.numStop = New DALLEDEX.T4Screen2.NumPicker2
        Me.pnlStop = New System.Windows.Forms.Panel
        Me.pnlLimit = New System.Windows.Forms.Panel
        Me.pnlStop.SuspendLayout()
        Me.pnlLimit.SuspendLayout()
        Me.SuspendLayout()
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'lblStop
        '
        Me.lblStop.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStop.Location = New System.Drawing.Point(0, 0)
        Me.lblStop.Name = "lblStop"
        Me.lblStop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStop.Size = New System.Drawing.Size(16, 19)
        Me.lblStop.TabIndex = 17
        Me.lblStop.Text = "S:"
        Me.lblStop.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ttTips.SetToolTip(Me.lblStop, "Stop")
        '
        'lblStopDollars
        '
        Me.lblStopDollars.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblStopDollars.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStopDollars.Location = New System.Drawing.Point(110, 0)
        Me.lblStopDollars.Name = "lblStopDollars"
        Me.lblStopDollars.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStopDollars.Size = New System.Drawing.Size(80, 19)
        Me.lblStopDollars.TabIndex = 17
        Me.lblStopDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ttTips.SetToolTip(Me.lblStopDollars, "Stop Dollar Amount")
        '
        'numLimit
        '
        Me.numLimit.BackColor = System.Drawing.SystemColors.Control
        Me.numLimit.BackColorDynamic = System.Drawing.Color.Empty
        Me.numLimit.BorderColor = System.Drawing.Color.Black
        Me.numLimit.BorderWidth = 1
        Me.numLimit.Dock = System.Windows.Forms.DockStyle.Left
        Me.numLimit.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numLimit.DropDownForeColor = System.Drawing.Color.Black
        Me.numLimit.EditorBackColor = System.Drawing.Color.White
        Me.numLimit.EditorForeColor = System.Drawing.Color.Black
        Me.numLimit.EnableDropDown = False
        Me.numLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLimit.ForeColor = System.Drawing.Color.Black
        Me.numLimit.HighlightOnFocus = False
        Me.numLimit.InitializeEditor = Nothing
        Me.numLimit.Location = New System.Drawing.Point(16, 0)
        Me.numLimit.Market = Nothing
        Me.numLimit.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.numLimit.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numLimit.Multiline = False
        Me.numLimit.Name = "numLimit"
        Me.numLimit.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numLimit.Padding = New System.Windows.Forms.Padding(1)
        Me.numLimit.PadFixedSizeIndex = 0
        Me.numLimit.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numLimit.ReadOnly = True
        Me.numLimit.Size = New System.Drawing.Size(72, 19)
        Me.numLimit.TabIndex = 14
        Me.numLimit.TabStop = False
        Me.numLimit.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLimit.TextFieldWidth = 52
        Me.ttTips.SetToolTip(Me.numLimit, "Limit Distance")
        Me.numLimit.UnroundedPrice = False
        Me.numLimit.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblLimit
        '
        Me.lblLimit.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLimit.Location = New System.Drawing.Point(0, 0)
        Me.lblLimit.Name = "lblLimit"
        Me.lblLimit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLimit.Size = New System.Drawing.Size(16, 20)
        Me.lblLimit.TabIndex = 18
        Me.lblLimit.Text = "L:"
        Me.lblLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ttTips.SetToolTip(Me.lblLimit, "Limit")
        '
        'lblLimitDollars
        '
        Me.lblLimitDollars.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLimitDollars.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLimitDollars.Location = New System.Drawing.Point(88, 0)
        Me.lblLimitDollars.Name = "lblLimitDollars"
        Me.lblLimitDollars.Padding = New System.Windows.Forms.Padding(20, 0, 0, 0)
        Me.lblLimitDollars.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLimitDollars.Size = New System.Drawing.Size(100, 19)
        Me.lblLimitDollars.TabIndex = 17
        Me.lblLimitDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ttTips.SetToolTip(Me.lblLimitDollars, "Limit Dollar Amount")
        '
        'bbTrail
        '
        Me.bbTrail.Appearance = System.Windows.Forms.Appearance.Button
        Me.bbTrail.AutoSizeIncludeCheckedText = False
        Me.bbTrail.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbTrail.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbTrail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbTrail.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbTrail.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbTrail.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbTrail.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbTrail.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbTrail.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTrail.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTrail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbTrail.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbTrail.Location = New System.Drawing.Point(88, 0)
        Me.bbTrail.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTrail.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTrail.Name = "bbTrail"
        Me.bbTrail.Size = New System.Drawing.Size(19, 19)
        Me.bbTrail.TabIndex = 19
        Me.bbTrail.TabStop = False
        Me.bbTrail.TargetReplaceColor = False
        Me.bbTrail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bbTrail.TextChecked = Nothing
        Me.ttTips.SetToolTip(Me.bbTrail, "Trailing Order")
        '
        'numStop
        '
        Me.numStop.BackColor = System.Drawing.SystemColors.Control
        Me.numStop.BackColorDynamic = System.Drawing.Color.Empty
        Me.numStop.BorderColor = System.Drawing.Color.Black
        Me.numStop.BorderWidth = 1
        Me.numStop.Dock = System.Windows.Forms.DockStyle.Left
        Me.numStop.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numStop.DropDownForeColor = System.Drawing.Color.Black
        Me.numStop.EditorBackColor = System.Drawing.Color.White
        Me.numStop.EditorForeColor = System.Drawing.Color.Black
        Me.numStop.EnableDropDown = False
        Me.numStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numStop.ForeColor = System.Drawing.Color.Black
        Me.numStop.HighlightOnFocus = False
        Me.numStop.InitializeEditor = Nothing
        Me.numStop.Location = New System.Drawing.Point(16, 0)
        Me.numStop.Market = Nothing
        Me.numStop.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        Me.numStop.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numStop.Multiline = False
        Me.numStop.Name = "numStop"
        Me.numStop.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numStop.Padding = New System.Windows.Forms.Padding(1)
        Me.numStop.PadFixedSizeIndex = 0
        Me.numStop.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numStop.ReadOnly = True
        Me.numStop.Size = New System.Drawing.Size(72, 19)
        Me.numStop.TabIndex = 13
        Me.numStop.TabStop = False
        Me.numStop.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numStop.TextFieldWidth = 52
        Me.numStop.UnroundedPrice = False
        Me.numStop.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'pnlStop
        '
        Me.pnlStop.Controls.Add(Me.lblStopDollars)
        Me.pnlStop.Controls.Add(Me.bbTrail)
        Me.pnlStop.Controls.Add(Me.numStop)
        Me.pnlStop.Controls.Add(Me.lblStop)
        Me.pnlStop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStop.Location = New System.Drawing.Point(0, 22)
        Me.pnlStop.Name = "pnlStop"
        Me.pnlStop.Size = New System.Drawing.Size(188, 19)
        Me.pnlStop.TabIndex = 20
        '
        'pnlLimit
        '
        Me.pnlLimit.Controls.Add(Me.lblLimitDollars)
        Me.pnlLimit.Controls.Add(Me.numLimit)
        Me.pnlLimit.Controls.Add(Me.lblLimit)
        Me.pnlLimit.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLimit.Location = New System.Drawing.Point(0, 0)
        Me.pnlLimit.Name = "pnlLimit"
        Me.pnlLimit.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.pnlLimit.Size = New System.Drawing.Size(188, 22)
        Me.pnlLimit.TabIndex = 21
        '
        'AutoOCOBar
        '
        Me.Controls.Add(Me.pnlStop)
        Me.Controls.Add(Me.pnlLimit)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "AutoOCOBar"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Size = New System.Drawing.Size(188, 60)
        Me.pnlStop.ResumeLayout(False)
        Me.pnlLimit.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents numStop As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents numLimit As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents lblStop As System.Windows.Forms.Label
    Friend WithEvents lblStopDollars As System.Windows.Forms.Label
    Friend WithEvents lblLimit As System.Windows.Forms.Label
    Friend WithEvents lblLimitDollars As System.Windows.Forms.Label
    Friend WithEvents bbTrail As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents pnlStop As System.Windows.Forms.Panel
    Friend WithEvents pnlLimit As System.Windows.Forms.Panel

End Class
