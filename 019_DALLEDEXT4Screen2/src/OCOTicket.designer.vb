Partial Class OCOOrderTicket
    Inherits ctlCoreBase

#Region " Component Designer Generated Code "

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.numVolume = New NumPicker2()
        Me.lblVolume = New System.Windows.Forms.Label()
        Me.pnlLimitLimitPrice = New System.Windows.Forms.Panel()
        Me.numLimitPrice = New NumPicker2()
        Me.lblLimitPrice = New System.Windows.Forms.Label()
        Me.lblLimitDollars = New System.Windows.Forms.Label()
        Me.pnlLimitTop = New System.Windows.Forms.Panel()
        Me.bcbMIT = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.lblLimit = New System.Windows.Forms.Label()
        Me.pnlStopBottom = New System.Windows.Forms.Panel()
        Me.pnlStopTrailingPrice = New System.Windows.Forms.Panel()
        Me.numStopTrailPrice = New NumPicker2()
        Me.lblLossTrailPrice = New System.Windows.Forms.Label()
        Me.lblLossTrailDollars = New System.Windows.Forms.Label()
        Me.pnlStopLimitPrice = New System.Windows.Forms.Panel()
        Me.numStopLimitPrice = New NumPicker2()
        Me.lblStopPrice = New System.Windows.Forms.Label()
        Me.lblStopDollars = New System.Windows.Forms.Label()
        Me.pnlStopStopPrice = New System.Windows.Forms.Panel()
        Me.numStopStopPrice = New NumPicker2()
        Me.lblLossStopPrice = New System.Windows.Forms.Label()
        Me.pnlStopTop = New System.Windows.Forms.Panel()
        Me.bcbStopTrailing = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddStopPriceType = New DropDownTabStrip2()
        Me.lblStop = New System.Windows.Forms.Label()
        Me.c1cBuySell = New DALLEDEX.APIPlus.BetterCombo2()
        Me.c1cOpenClose = New DALLEDEX.APIPlus.BetterCombo2()
        Me.lblOpenClose = New System.Windows.Forms.Label()
        Me.lblBuySell = New System.Windows.Forms.Label()
        Me.pnlTriggerTrail = New System.Windows.Forms.Panel()
        Me.numTriggerTrailPrice = New NumPicker2()
        Me.lblTriggerTrailPrice = New System.Windows.Forms.Label()
        Me.pnlTriggerLimit = New System.Windows.Forms.Panel()
        Me.numTriggerLimitPrice = New NumPicker2()
        Me.lblTriggerLimitPrice = New System.Windows.Forms.Label()
        Me.pnlTriggerStop = New System.Windows.Forms.Panel()
        Me.numTriggerStopPrice = New NumPicker2()
        Me.lblTriggerStopPrice = New System.Windows.Forms.Label()
        Me.pnlSharedTop = New System.Windows.Forms.Panel()
        Me.bcbTriggerActivation = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bcbTriggerTrailing = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddTriggerPriceType = New DropDownTabStrip2()
        Me.lblTrigger = New System.Windows.Forms.Label()
        Me.pnlTriggerBottom = New System.Windows.Forms.Panel()
        Me.pnlTriggerActivation = New System.Windows.Forms.Panel()
        Me.pnlActivationBorder = New DALLEDEX.APIPlus.BetterPanel()
        Me.txtActivation = New System.Windows.Forms.TextBox()
        Me.lblActivation = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.bcbGTC = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.pnlTrigger = New DALLEDEX.APIPlus.BetterPanel()
        Me.lblTriggerSummary = New System.Windows.Forms.Label()
        Me.pnlTriggerSummarySpacer = New System.Windows.Forms.Panel()
        Me.pnlLimit = New DALLEDEX.APIPlus.BetterPanel()
        Me.lblLimitSummary = New System.Windows.Forms.Label()
        Me.pnlLimitSummarySpacer = New System.Windows.Forms.Panel()
        Me.pnlStop = New DALLEDEX.APIPlus.BetterPanel()
        Me.lblStopSummary = New System.Windows.Forms.Label()
        Me.pnlStopSummarySpacer = New System.Windows.Forms.Panel()
        Me.pnlRight = New System.Windows.Forms.Panel()
        Me.pnlTriggerActivation1 = New System.Windows.Forms.Panel()
        Me.pnlLimitLimitPrice.SuspendLayout()
        Me.pnlLimitTop.SuspendLayout()
        Me.pnlStopTrailingPrice.SuspendLayout()
        Me.pnlStopLimitPrice.SuspendLayout()
        Me.pnlStopStopPrice.SuspendLayout()
        Me.pnlStopTop.SuspendLayout()
        Me.pnlTriggerTrail.SuspendLayout()
        Me.pnlTriggerLimit.SuspendLayout()
        Me.pnlTriggerStop.SuspendLayout()
        Me.pnlSharedTop.SuspendLayout()
        Me.pnlTriggerActivation.SuspendLayout()
        Me.pnlActivationBorder.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.pnlTrigger.SuspendLayout()
        Me.pnlLimit.SuspendLayout()
        Me.pnlStop.SuspendLayout()
        Me.SuspendLayout()
        '
        'numVolume
        '
        Me.numVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numVolume.BorderWidth = 1
        Me.numVolume.EnableDropDown = True
        Me.numVolume.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numVolume.ForeColor = System.Drawing.Color.Black
        Me.numVolume.Location = New System.Drawing.Point(53, 6)
        Me.numVolume.Market = Nothing
        Me.numVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numVolume.Multiline = False
        Me.numVolume.Name = "numVolume"
        Me.numVolume.Pad = PadType.First_Tab_Values
        Me.numVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numVolume.PadFixedSizeIndex = 0
        Me.numVolume.PadOrientation = PadOrientationType.Left
        Me.numVolume.ReadOnly = False
        Me.numVolume.Size = New System.Drawing.Size(94, 19)
        Me.numVolume.TabIndex = 0
        Me.numVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numVolume.TextFieldWidth = 56
        Me.numVolume.UnroundedPrice = False
        Me.numVolume.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblVolume
        '
        Me.lblVolume.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVolume.ForeColor = System.Drawing.Color.Black
        Me.lblVolume.Location = New System.Drawing.Point(3, 4)
        Me.lblVolume.Name = "lblVolume"
        Me.lblVolume.Size = New System.Drawing.Size(52, 22)
        Me.lblVolume.TabIndex = 7
        Me.lblVolume.Text = "Volume:"
        Me.lblVolume.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlLimitLimitPrice
        '
        Me.pnlLimitLimitPrice.Controls.Add(Me.lblLimitDollars)
        Me.pnlLimitLimitPrice.Controls.Add(Me.numLimitPrice)
        Me.pnlLimitLimitPrice.Controls.Add(Me.lblLimitPrice)
        Me.pnlLimitLimitPrice.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLimitLimitPrice.Location = New System.Drawing.Point(6, 48)
        Me.pnlLimitLimitPrice.Name = "pnlLimitLimitPrice"
        Me.pnlLimitLimitPrice.Size = New System.Drawing.Size(129, 24)
        Me.pnlLimitLimitPrice.TabIndex = 37
        '
        'numLimitPrice
        '
        Me.numLimitPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numLimitPrice.BorderWidth = 1
        Me.numLimitPrice.EnableDropDown = False
        Me.numLimitPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLimitPrice.ForeColor = System.Drawing.Color.Black
        Me.numLimitPrice.Location = New System.Drawing.Point(34, 4)
        Me.numLimitPrice.Market = Nothing
        Me.numLimitPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numLimitPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numLimitPrice.Multiline = False
        Me.numLimitPrice.Name = "numLimitPrice"
        Me.numLimitPrice.Pad = PadType.First_Tab_Values
        Me.numLimitPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numLimitPrice.PadFixedSizeIndex = 0
        Me.numLimitPrice.PadOrientation = PadOrientationType.Left
        Me.numLimitPrice.ReadOnly = True
        Me.numLimitPrice.Size = New System.Drawing.Size(94, 19)
        Me.numLimitPrice.TabIndex = 3
        Me.numLimitPrice.TabStop = False
        Me.numLimitPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLimitPrice.TextFieldWidth = 74
        Me.numLimitPrice.UnroundedPrice = False
        Me.numLimitPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblLimitPrice
        '
        Me.lblLimitPrice.ForeColor = System.Drawing.Color.Black
        Me.lblLimitPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblLimitPrice.Name = "lblLimitPrice"
        Me.lblLimitPrice.Size = New System.Drawing.Size(36, 22)
        Me.lblLimitPrice.TabIndex = 15
        Me.lblLimitPrice.Text = "Price:"
        Me.lblLimitPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLimitDollars
        '
        Me.lblLimitDollars.ForeColor = System.Drawing.Color.Black
        Me.lblLimitDollars.Location = New System.Drawing.Point(132, 2)
        Me.lblLimitDollars.Name = "lblLimitDollars"
        Me.lblLimitDollars.Size = New System.Drawing.Size(80, 22)
        Me.lblLimitDollars.TabIndex = 15
        Me.lblLimitDollars.Text = ""
        Me.lblLimitDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlLimitTop
        '
        Me.pnlLimitTop.Controls.Add(Me.bcbMIT)
        Me.pnlLimitTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLimitTop.Location = New System.Drawing.Point(6, 22)
        Me.pnlLimitTop.Name = "pnlLimitTop"
        Me.pnlLimitTop.Padding = New System.Windows.Forms.Padding(0, 0, 3, 2)
        Me.pnlLimitTop.Size = New System.Drawing.Size(129, 26)
        Me.pnlLimitTop.TabIndex = 36
        '
        'bcbMIT
        '
        Me.bcbMIT.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbMIT.BackColor = System.Drawing.SystemColors.Control
        Me.bcbMIT.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbMIT.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbMIT.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbMIT.Dock = System.Windows.Forms.DockStyle.Right
        Me.bcbMIT.DynamicImageMode = DynamicImageMode.ImageChecked
        Me.bcbMIT.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbMIT.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbMIT.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMIT.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMIT.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbMIT.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbMIT.ForeColor = System.Drawing.Color.Black
        Me.bcbMIT.ImageCheckedResource = CType(0, PngResource)
        Me.bcbMIT.ImageResource = CType(0, PngResource)
        Me.bcbMIT.Location = New System.Drawing.Point(102, 0)
        Me.bcbMIT.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMIT.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMIT.Name = "bcbMIT"
        Me.bcbMIT.Size = New System.Drawing.Size(24, 24)
        Me.bcbMIT.TabIndex = 35
        Me.bcbMIT.TabStop = False
        Me.bcbMIT.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbMIT.TextChecked = Nothing
        Me.bcbMIT.UseVisualStyleBackColor = False
        '
        'lblLimit
        '
        Me.lblLimit.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblLimit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLimit.Location = New System.Drawing.Point(6, 6)
        Me.lblLimit.Name = "lblLimit"
        Me.lblLimit.Size = New System.Drawing.Size(129, 16)
        Me.lblLimit.TabIndex = 38
        '
        'pnlStopBottom
        '
        Me.pnlStopBottom.BackColor = System.Drawing.Color.Red
        Me.pnlStopBottom.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopBottom.Location = New System.Drawing.Point(6, 124)
        Me.pnlStopBottom.Name = "pnlStopBottom"
        Me.pnlStopBottom.Size = New System.Drawing.Size(156, 4)
        Me.pnlStopBottom.TabIndex = 38
        '
        'pnlStopTrailingPrice
        '
        Me.pnlStopTrailingPrice.Controls.Add(Me.lblLossTrailDollars)
        Me.pnlStopTrailingPrice.Controls.Add(Me.numStopTrailPrice)
        Me.pnlStopTrailingPrice.Controls.Add(Me.lblLossTrailPrice)
        Me.pnlStopTrailingPrice.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopTrailingPrice.Location = New System.Drawing.Point(6, 96)
        Me.pnlStopTrailingPrice.Name = "pnlStopTrailingPrice"
        Me.pnlStopTrailingPrice.Size = New System.Drawing.Size(156, 24)
        Me.pnlStopTrailingPrice.TabIndex = 22
        '
        'numStopTrailPrice
        '
        Me.numStopTrailPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numStopTrailPrice.BorderWidth = 1
        Me.numStopTrailPrice.EnableDropDown = False
        Me.numStopTrailPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numStopTrailPrice.ForeColor = System.Drawing.Color.Black
        Me.numStopTrailPrice.Location = New System.Drawing.Point(61, 4)
        Me.numStopTrailPrice.Market = Nothing
        Me.numStopTrailPrice.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numStopTrailPrice.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numStopTrailPrice.Multiline = False
        Me.numStopTrailPrice.Name = "numStopTrailPrice"
        Me.numStopTrailPrice.Pad = PadType.First_Tab_Values
        Me.numStopTrailPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numStopTrailPrice.PadFixedSizeIndex = 0
        Me.numStopTrailPrice.PadOrientation = PadOrientationType.Left
        Me.numStopTrailPrice.ReadOnly = True
        Me.numStopTrailPrice.Size = New System.Drawing.Size(94, 19)
        Me.numStopTrailPrice.TabIndex = 6
        Me.numStopTrailPrice.TabStop = False
        Me.numStopTrailPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numStopTrailPrice.TextFieldWidth = 74
        Me.numStopTrailPrice.UnroundedPrice = False
        Me.numStopTrailPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblLossTrailPrice
        '
        Me.lblLossTrailPrice.ForeColor = System.Drawing.Color.Black
        Me.lblLossTrailPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblLossTrailPrice.Name = "lblLossTrailPrice"
        Me.lblLossTrailPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblLossTrailPrice.TabIndex = 21
        Me.lblLossTrailPrice.Text = "Trail Dist:"
        Me.lblLossTrailPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLossTrailDollars
        '
        Me.lblLossTrailDollars.ForeColor = System.Drawing.Color.Black
        Me.lblLossTrailDollars.Location = New System.Drawing.Point(166, 2)
        Me.lblLossTrailDollars.Name = "lblLossTrailDollars"
        Me.lblLossTrailDollars.Size = New System.Drawing.Size(80, 22)
        Me.lblLossTrailDollars.TabIndex = 15
        Me.lblLossTrailDollars.Text = ""
        Me.lblLossTrailDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlStopLimitPrice
        '
        Me.pnlStopLimitPrice.Controls.Add(Me.numStopLimitPrice)
        Me.pnlStopLimitPrice.Controls.Add(Me.lblStopPrice)
        Me.pnlStopLimitPrice.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopLimitPrice.Location = New System.Drawing.Point(6, 48)
        Me.pnlStopLimitPrice.Name = "pnlStopLimitPrice"
        Me.pnlStopLimitPrice.Size = New System.Drawing.Size(156, 24)
        Me.pnlStopLimitPrice.TabIndex = 23
        '
        'numStopLimitPrice
        '
        Me.numStopLimitPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numStopLimitPrice.BorderWidth = 1
        Me.numStopLimitPrice.EnableDropDown = False
        Me.numStopLimitPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numStopLimitPrice.ForeColor = System.Drawing.Color.Black
        Me.numStopLimitPrice.Location = New System.Drawing.Point(61, 4)
        Me.numStopLimitPrice.Market = Nothing
        Me.numStopLimitPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numStopLimitPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numStopLimitPrice.Multiline = False
        Me.numStopLimitPrice.Name = "numStopLimitPrice"
        Me.numStopLimitPrice.Pad = PadType.First_Tab_Values
        Me.numStopLimitPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numStopLimitPrice.PadFixedSizeIndex = 0
        Me.numStopLimitPrice.PadOrientation = PadOrientationType.Left
        Me.numStopLimitPrice.ReadOnly = True
        Me.numStopLimitPrice.Size = New System.Drawing.Size(94, 19)
        Me.numStopLimitPrice.TabIndex = 5
        Me.numStopLimitPrice.TabStop = False
        Me.numStopLimitPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numStopLimitPrice.TextFieldWidth = 74
        Me.numStopLimitPrice.UnroundedPrice = False
        Me.numStopLimitPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblStopPrice
        '
        Me.lblStopPrice.ForeColor = System.Drawing.Color.Black
        Me.lblStopPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblStopPrice.Name = "lblStopPrice"
        Me.lblStopPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblStopPrice.TabIndex = 19
        Me.lblStopPrice.Text = "Limit Price:"
        Me.lblStopPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStopDollars
        '
        Me.lblStopDollars.ForeColor = System.Drawing.Color.Black
        Me.lblStopDollars.Location = New System.Drawing.Point(166, 2)
        Me.lblStopDollars.Name = "lblStopDollars"
        Me.lblStopDollars.Size = New System.Drawing.Size(80, 22)
        Me.lblStopDollars.TabIndex = 19
        Me.lblStopDollars.Text = ""
        Me.lblStopDollars.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlStopStopPrice
        '
        Me.pnlStopStopPrice.Controls.Add(Me.lblStopDollars)
        Me.pnlStopStopPrice.Controls.Add(Me.numStopStopPrice)
        Me.pnlStopStopPrice.Controls.Add(Me.lblLossStopPrice)
        Me.pnlStopStopPrice.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopStopPrice.Location = New System.Drawing.Point(6, 72)
        Me.pnlStopStopPrice.Name = "pnlStopStopPrice"
        Me.pnlStopStopPrice.Size = New System.Drawing.Size(156, 24)
        Me.pnlStopStopPrice.TabIndex = 15
        '
        'numStopStopPrice
        '
        Me.numStopStopPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numStopStopPrice.BorderWidth = 1
        Me.numStopStopPrice.EnableDropDown = False
        Me.numStopStopPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numStopStopPrice.ForeColor = System.Drawing.Color.Black
        Me.numStopStopPrice.Location = New System.Drawing.Point(61, 4)
        Me.numStopStopPrice.Market = Nothing
        Me.numStopStopPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numStopStopPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numStopStopPrice.Multiline = False
        Me.numStopStopPrice.Name = "numStopStopPrice"
        Me.numStopStopPrice.Pad = PadType.First_Tab_Values
        Me.numStopStopPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numStopStopPrice.PadFixedSizeIndex = 0
        Me.numStopStopPrice.PadOrientation = PadOrientationType.Left
        Me.numStopStopPrice.ReadOnly = True
        Me.numStopStopPrice.Size = New System.Drawing.Size(94, 19)
        Me.numStopStopPrice.TabIndex = 4
        Me.numStopStopPrice.TabStop = False
        Me.numStopStopPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numStopStopPrice.TextFieldWidth = 74
        Me.numStopStopPrice.UnroundedPrice = False
        Me.numStopStopPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblLossStopPrice
        '
        Me.lblLossStopPrice.ForeColor = System.Drawing.Color.Black
        Me.lblLossStopPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblLossStopPrice.Name = "lblLossStopPrice"
        Me.lblLossStopPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblLossStopPrice.TabIndex = 17
        Me.lblLossStopPrice.Text = "Stop Price:"
        Me.lblLossStopPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlStopTop
        '
        Me.pnlStopTop.Controls.Add(Me.bcbStopTrailing)
        Me.pnlStopTop.Controls.Add(Me.ddStopPriceType)
        Me.pnlStopTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopTop.Location = New System.Drawing.Point(6, 22)
        Me.pnlStopTop.Name = "pnlStopTop"
        Me.pnlStopTop.Padding = New System.Windows.Forms.Padding(0, 0, 3, 2)
        Me.pnlStopTop.Size = New System.Drawing.Size(156, 26)
        Me.pnlStopTop.TabIndex = 37
        '
        'bcbStopTrailing
        '
        Me.bcbStopTrailing.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbStopTrailing.BackColor = System.Drawing.SystemColors.Control
        Me.bcbStopTrailing.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbStopTrailing.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbStopTrailing.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbStopTrailing.Dock = System.Windows.Forms.DockStyle.Right
        Me.bcbStopTrailing.DynamicImageMode = DynamicImageMode.ImageChecked
        Me.bcbStopTrailing.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbStopTrailing.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbStopTrailing.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbStopTrailing.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbStopTrailing.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbStopTrailing.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbStopTrailing.ForeColor = System.Drawing.Color.Black
        Me.bcbStopTrailing.ImageCheckedResource = CType(0, PngResource)
        Me.bcbStopTrailing.ImageResource = CType(0, PngResource)
        Me.bcbStopTrailing.Location = New System.Drawing.Point(93, 0)
        Me.bcbStopTrailing.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbStopTrailing.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbStopTrailing.Name = "bcbStopTrailing"
        Me.bcbStopTrailing.Size = New System.Drawing.Size(24, 24)
        Me.bcbStopTrailing.TabIndex = 36
        Me.bcbStopTrailing.TabStop = False
        Me.bcbStopTrailing.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbStopTrailing.TextChecked = Nothing
        Me.bcbStopTrailing.UseVisualStyleBackColor = False
        '
        'ddStopPriceType
        '
        Me.ddStopPriceType.AllowNoActiveTab = False
        Me.ddStopPriceType.BackColor = System.Drawing.SystemColors.Control
        Me.ddStopPriceType.Dock = System.Windows.Forms.DockStyle.Right
        Me.ddStopPriceType.DockPaddingAll = 0
        Me.ddStopPriceType.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddStopPriceType.FontMaxSize = 20.0!
        Me.ddStopPriceType.FontMinSize = 6.0!
        Me.ddStopPriceType.ForeColor = System.Drawing.Color.Black
        Me.ddStopPriceType.HideScroll = True
        Me.ddStopPriceType.Location = New System.Drawing.Point(117, 0)
        Me.ddStopPriceType.Name = "ddStopPriceType"
        Me.ddStopPriceType.Size = New System.Drawing.Size(36, 24)
        Me.ddStopPriceType.TabIndex = 34
        Me.ddStopPriceType.TabStop = False
        '
        'lblStop
        '
        Me.lblStop.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblStop.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStop.Location = New System.Drawing.Point(6, 6)
        Me.lblStop.Name = "lblStop"
        Me.lblStop.Size = New System.Drawing.Size(156, 16)
        Me.lblStop.TabIndex = 37
        '
        'c1cBuySell
        '
        Me.c1cBuySell.DropDownWidth = 60
        Me.c1cBuySell.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.c1cBuySell.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c1cBuySell.ItemHeight = 16
        Me.c1cBuySell.Location = New System.Drawing.Point(218, 2)
        Me.c1cBuySell.MaxDropDownItems = 5
        Me.c1cBuySell.MaxLength = 32767
        Me.c1cBuySell.Name = "c1cBuySell"
        Me.c1cBuySell.Size = New System.Drawing.Size(63, 24)
        Me.c1cBuySell.TabIndex = 1
        Me.c1cBuySell.TabStop = False
        '
        'c1cOpenClose
        '
        Me.c1cOpenClose.DropDownWidth = 50
        Me.c1cOpenClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.c1cOpenClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c1cOpenClose.ItemHeight = 16
        Me.c1cOpenClose.Location = New System.Drawing.Point(426, 2)
        Me.c1cOpenClose.MaxDropDownItems = 5
        Me.c1cOpenClose.MaxLength = 32767
        Me.c1cOpenClose.Name = "c1cOpenClose"
        Me.c1cOpenClose.Size = New System.Drawing.Size(66, 24)
        Me.c1cOpenClose.TabIndex = 2
        Me.c1cOpenClose.TabStop = False
        Me.c1cOpenClose.Visible = False
        '
        'lblOpenClose
        '
        Me.lblOpenClose.ForeColor = System.Drawing.Color.Black
        Me.lblOpenClose.Location = New System.Drawing.Point(350, 2)
        Me.lblOpenClose.Name = "lblOpenClose"
        Me.lblOpenClose.Size = New System.Drawing.Size(84, 22)
        Me.lblOpenClose.TabIndex = 42
        Me.lblOpenClose.Text = "Open / Close:"
        Me.lblOpenClose.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblOpenClose.Visible = False
        '
        'lblBuySell
        '
        Me.lblBuySell.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBuySell.ForeColor = System.Drawing.Color.Black
        Me.lblBuySell.Location = New System.Drawing.Point(147, 4)
        Me.lblBuySell.Name = "lblBuySell"
        Me.lblBuySell.Size = New System.Drawing.Size(70, 22)
        Me.lblBuySell.TabIndex = 39
        Me.lblBuySell.Text = "Buy / Sell:"
        Me.lblBuySell.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTriggerTrail
        '
        Me.pnlTriggerTrail.Controls.Add(Me.numTriggerTrailPrice)
        Me.pnlTriggerTrail.Controls.Add(Me.lblTriggerTrailPrice)
        Me.pnlTriggerTrail.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerTrail.Location = New System.Drawing.Point(6, 96)
        Me.pnlTriggerTrail.Name = "pnlTriggerTrail"
        Me.pnlTriggerTrail.Size = New System.Drawing.Size(171, 24)
        Me.pnlTriggerTrail.TabIndex = 38
        '
        'numTriggerTrailPrice
        '
        Me.numTriggerTrailPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numTriggerTrailPrice.BorderWidth = 1
        Me.numTriggerTrailPrice.EnableDropDown = False
        Me.numTriggerTrailPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numTriggerTrailPrice.ForeColor = System.Drawing.Color.Black
        Me.numTriggerTrailPrice.Location = New System.Drawing.Point(76, 4)
        Me.numTriggerTrailPrice.Market = Nothing
        Me.numTriggerTrailPrice.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.numTriggerTrailPrice.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numTriggerTrailPrice.Multiline = False
        Me.numTriggerTrailPrice.Name = "numTriggerTrailPrice"
        Me.numTriggerTrailPrice.Pad = PadType.First_Tab_Values
        Me.numTriggerTrailPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numTriggerTrailPrice.PadFixedSizeIndex = 0
        Me.numTriggerTrailPrice.PadOrientation = PadOrientationType.Left
        Me.numTriggerTrailPrice.ReadOnly = True
        Me.numTriggerTrailPrice.Size = New System.Drawing.Size(94, 19)
        Me.numTriggerTrailPrice.TabIndex = 6
        Me.numTriggerTrailPrice.TabStop = False
        Me.numTriggerTrailPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numTriggerTrailPrice.TextFieldWidth = 74
        Me.numTriggerTrailPrice.UnroundedPrice = False
        Me.numTriggerTrailPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblTriggerTrailPrice
        '
        Me.lblTriggerTrailPrice.ForeColor = System.Drawing.Color.Black
        Me.lblTriggerTrailPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblTriggerTrailPrice.Name = "lblTriggerTrailPrice"
        Me.lblTriggerTrailPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblTriggerTrailPrice.TabIndex = 21
        Me.lblTriggerTrailPrice.Text = "Trail Price:"
        Me.lblTriggerTrailPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTriggerLimit
        '
        Me.pnlTriggerLimit.Controls.Add(Me.numTriggerLimitPrice)
        Me.pnlTriggerLimit.Controls.Add(Me.lblTriggerLimitPrice)
        Me.pnlTriggerLimit.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerLimit.Location = New System.Drawing.Point(6, 72)
        Me.pnlTriggerLimit.Name = "pnlTriggerLimit"
        Me.pnlTriggerLimit.Size = New System.Drawing.Size(171, 24)
        Me.pnlTriggerLimit.TabIndex = 39
        '
        'numTriggerLimitPrice
        '
        Me.numTriggerLimitPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numTriggerLimitPrice.BorderWidth = 1
        Me.numTriggerLimitPrice.EnableDropDown = False
        Me.numTriggerLimitPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numTriggerLimitPrice.ForeColor = System.Drawing.Color.Black
        Me.numTriggerLimitPrice.Location = New System.Drawing.Point(76, 4)
        Me.numTriggerLimitPrice.Market = Nothing
        Me.numTriggerLimitPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numTriggerLimitPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numTriggerLimitPrice.Multiline = False
        Me.numTriggerLimitPrice.Name = "numTriggerLimitPrice"
        Me.numTriggerLimitPrice.Pad = PadType.First_Tab_Values
        Me.numTriggerLimitPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numTriggerLimitPrice.PadFixedSizeIndex = 0
        Me.numTriggerLimitPrice.PadOrientation = PadOrientationType.Left
        Me.numTriggerLimitPrice.ReadOnly = True
        Me.numTriggerLimitPrice.Size = New System.Drawing.Size(94, 19)
        Me.numTriggerLimitPrice.TabIndex = 5
        Me.numTriggerLimitPrice.TabStop = False
        Me.numTriggerLimitPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numTriggerLimitPrice.TextFieldWidth = 74
        Me.numTriggerLimitPrice.UnroundedPrice = False
        Me.numTriggerLimitPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblTriggerLimitPrice
        '
        Me.lblTriggerLimitPrice.ForeColor = System.Drawing.Color.Black
        Me.lblTriggerLimitPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblTriggerLimitPrice.Name = "lblTriggerLimitPrice"
        Me.lblTriggerLimitPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblTriggerLimitPrice.TabIndex = 19
        Me.lblTriggerLimitPrice.Text = "Limit Price:"
        Me.lblTriggerLimitPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTriggerStop
        '
        Me.pnlTriggerStop.Controls.Add(Me.numTriggerStopPrice)
        Me.pnlTriggerStop.Controls.Add(Me.lblTriggerStopPrice)
        Me.pnlTriggerStop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerStop.Location = New System.Drawing.Point(6, 48)
        Me.pnlTriggerStop.Name = "pnlTriggerStop"
        Me.pnlTriggerStop.Size = New System.Drawing.Size(171, 24)
        Me.pnlTriggerStop.TabIndex = 37
        '
        'numTriggerStopPrice
        '
        Me.numTriggerStopPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numTriggerStopPrice.BorderWidth = 1
        Me.numTriggerStopPrice.EnableDropDown = False
        Me.numTriggerStopPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numTriggerStopPrice.ForeColor = System.Drawing.Color.Black
        Me.numTriggerStopPrice.Location = New System.Drawing.Point(76, 4)
        Me.numTriggerStopPrice.Market = Nothing
        Me.numTriggerStopPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numTriggerStopPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numTriggerStopPrice.Multiline = False
        Me.numTriggerStopPrice.Name = "numTriggerStopPrice"
        Me.numTriggerStopPrice.Pad = PadType.First_Tab_Values
        Me.numTriggerStopPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numTriggerStopPrice.PadFixedSizeIndex = 0
        Me.numTriggerStopPrice.PadOrientation = PadOrientationType.Left
        Me.numTriggerStopPrice.ReadOnly = True
        Me.numTriggerStopPrice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numTriggerStopPrice.Size = New System.Drawing.Size(94, 19)
        Me.numTriggerStopPrice.TabIndex = 4
        Me.numTriggerStopPrice.TabStop = False
        Me.numTriggerStopPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numTriggerStopPrice.TextFieldWidth = 74
        Me.numTriggerStopPrice.UnroundedPrice = False
        Me.numTriggerStopPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblTriggerStopPrice
        '
        Me.lblTriggerStopPrice.ForeColor = System.Drawing.Color.Black
        Me.lblTriggerStopPrice.Location = New System.Drawing.Point(2, 2)
        Me.lblTriggerStopPrice.Name = "lblTriggerStopPrice"
        Me.lblTriggerStopPrice.Size = New System.Drawing.Size(70, 22)
        Me.lblTriggerStopPrice.TabIndex = 17
        Me.lblTriggerStopPrice.Text = "Stop Price:"
        Me.lblTriggerStopPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlSharedTop
        '
        Me.pnlSharedTop.Controls.Add(Me.bcbTriggerActivation)
        Me.pnlSharedTop.Controls.Add(Me.bcbTriggerTrailing)
        Me.pnlSharedTop.Controls.Add(Me.ddTriggerPriceType)
        Me.pnlSharedTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSharedTop.Location = New System.Drawing.Point(6, 22)
        Me.pnlSharedTop.Name = "pnlSharedTop"
        Me.pnlSharedTop.Padding = New System.Windows.Forms.Padding(0, 0, 3, 2)
        Me.pnlSharedTop.Size = New System.Drawing.Size(171, 26)
        Me.pnlSharedTop.TabIndex = 45
        '
        'bcbTriggerActivation
        '
        Me.bcbTriggerActivation.BackColor = System.Drawing.SystemColors.Control
        Me.bcbTriggerActivation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbTriggerActivation.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbTriggerActivation.Checked = False
        Me.bcbTriggerActivation.Dock = System.Windows.Forms.DockStyle.Right
        Me.bcbTriggerActivation.DynamicImageMode = DynamicImageMode.None
        Me.bcbTriggerActivation.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbTriggerActivation.FlatAppearance.BorderSize = 0
        Me.bcbTriggerActivation.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbTriggerActivation.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTriggerActivation.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTriggerActivation.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbTriggerActivation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbTriggerActivation.ImageCheckedResource = CType(0, PngResource)
        Me.bcbTriggerActivation.ImageIndex = 0
        Me.bcbTriggerActivation.ImageResource = CType(0, PngResource)
        Me.bcbTriggerActivation.Location = New System.Drawing.Point(84, 0)
        Me.bcbTriggerActivation.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTriggerActivation.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTriggerActivation.Name = "bbTriggerActivation"
        Me.bcbTriggerActivation.Size = New System.Drawing.Size(24, 24)
        Me.bcbTriggerActivation.TabIndex = 40
        Me.bcbTriggerActivation.TabStop = False
        Me.bcbTriggerActivation.UseVisualStyleBackColor = False
        '
        'bcbTriggerTrailing
        '
        Me.bcbTriggerTrailing.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbTriggerTrailing.BackColor = System.Drawing.SystemColors.Control
        Me.bcbTriggerTrailing.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbTriggerTrailing.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbTriggerTrailing.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbTriggerTrailing.Dock = System.Windows.Forms.DockStyle.Right
        Me.bcbTriggerTrailing.DynamicImageMode = DynamicImageMode.ImageChecked
        Me.bcbTriggerTrailing.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbTriggerTrailing.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbTriggerTrailing.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTriggerTrailing.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTriggerTrailing.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbTriggerTrailing.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbTriggerTrailing.ImageCheckedResource = CType(0, PngResource)
        Me.bcbTriggerTrailing.ImageResource = CType(0, PngResource)
        Me.bcbTriggerTrailing.Location = New System.Drawing.Point(108, 0)
        Me.bcbTriggerTrailing.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTriggerTrailing.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTriggerTrailing.Name = "bcbTriggerTrailing"
        Me.bcbTriggerTrailing.Size = New System.Drawing.Size(24, 24)
        Me.bcbTriggerTrailing.TabIndex = 38
        Me.bcbTriggerTrailing.TabStop = False
        Me.bcbTriggerTrailing.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbTriggerTrailing.TextChecked = Nothing
        Me.bcbTriggerTrailing.UseVisualStyleBackColor = False
        '
        'ddTriggerPriceType
        '
        Me.ddTriggerPriceType.AllowNoActiveTab = True
        Me.ddTriggerPriceType.BackColor = System.Drawing.SystemColors.Control
        Me.ddTriggerPriceType.Dock = System.Windows.Forms.DockStyle.Right
        Me.ddTriggerPriceType.DockPaddingAll = 0
        Me.ddTriggerPriceType.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddTriggerPriceType.FontMaxSize = 20.0!
        Me.ddTriggerPriceType.FontMinSize = 6.0!
        Me.ddTriggerPriceType.ForeColor = System.Drawing.Color.Black
        Me.ddTriggerPriceType.HideScroll = True
        Me.ddTriggerPriceType.Location = New System.Drawing.Point(132, 0)
        Me.ddTriggerPriceType.Name = "ddTriggerPriceType"
        Me.ddTriggerPriceType.Size = New System.Drawing.Size(36, 24)
        Me.ddTriggerPriceType.TabIndex = 37
        Me.ddTriggerPriceType.TabStop = False
        '
        'lblTrigger
        '
        Me.lblTrigger.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblTrigger.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTrigger.Location = New System.Drawing.Point(6, 6)
        Me.lblTrigger.Name = "lblTrigger"
        Me.lblTrigger.Size = New System.Drawing.Size(171, 16)
        Me.lblTrigger.TabIndex = 41
        Me.lblTrigger.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTriggerBottom
        '
        Me.pnlTriggerBottom.BackColor = System.Drawing.Color.Red
        Me.pnlTriggerBottom.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerBottom.Location = New System.Drawing.Point(6, 174)
        Me.pnlTriggerBottom.Name = "pnlTriggerBottom"
        Me.pnlTriggerBottom.Size = New System.Drawing.Size(171, 4)
        Me.pnlTriggerBottom.TabIndex = 47
        '
        'pnlTriggerActivation
        '
        Me.pnlTriggerActivation.Controls.Add(Me.pnlActivationBorder)
        Me.pnlTriggerActivation.Controls.Add(Me.lblActivation)
        Me.pnlTriggerActivation.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerActivation.Location = New System.Drawing.Point(6, 120)
        Me.pnlTriggerActivation.Name = "pnlTriggerActivation"
        Me.pnlTriggerActivation.Size = New System.Drawing.Size(171, 50)
        Me.pnlTriggerActivation.TabIndex = 48
        '
        'pnlActivationBorder
        '
        Me.pnlActivationBorder.AllowActiveMode = False
        Me.pnlActivationBorder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlActivationBorder.BackColor = System.Drawing.Color.White
        Me.pnlActivationBorder.BackColor_Over = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pnlActivationBorder.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.pnlActivationBorder.BorderColor_Active = System.Drawing.Color.DarkBlue
        Me.pnlActivationBorder.BorderPadding = 1
        Me.pnlActivationBorder.Controls.Add(Me.txtActivation)
        Me.pnlActivationBorder.Location = New System.Drawing.Point(4, 20)
        Me.pnlActivationBorder.Name = "pnlActivationBorder"
        Me.pnlActivationBorder.Padding = New System.Windows.Forms.Padding(3)
        Me.pnlActivationBorder.Size = New System.Drawing.Size(163, 28)
        Me.pnlActivationBorder.TabIndex = 42
        '
        'txtActivation
        '
        Me.txtActivation.BackColor = System.Drawing.Color.White
        Me.txtActivation.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtActivation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtActivation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtActivation.ForeColor = System.Drawing.Color.Black
        Me.txtActivation.Location = New System.Drawing.Point(3, 3)
        Me.txtActivation.Multiline = True
        Me.txtActivation.Name = "txtActivation"
        Me.txtActivation.ReadOnly = True
        Me.txtActivation.Size = New System.Drawing.Size(157, 22)
        Me.txtActivation.TabIndex = 24
        Me.txtActivation.TabStop = False
        Me.txtActivation.WordWrap = False
        '
        'lblActivation
        '
        Me.lblActivation.ForeColor = System.Drawing.Color.Black
        Me.lblActivation.Location = New System.Drawing.Point(2, 2)
        Me.lblActivation.Name = "lblActivation"
        Me.lblActivation.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblActivation.Size = New System.Drawing.Size(70, 22)
        Me.lblActivation.TabIndex = 43
        Me.lblActivation.Text = "Activation:"
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.c1cOpenClose)
        Me.pnlTop.Controls.Add(Me.c1cBuySell)
        Me.pnlTop.Controls.Add(Me.lblBuySell)
        Me.pnlTop.Controls.Add(Me.numVolume)
        Me.pnlTop.Controls.Add(Me.bcbGTC)
        Me.pnlTop.Controls.Add(Me.lblVolume)
        Me.pnlTop.Controls.Add(Me.lblOpenClose)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(544, 26)
        Me.pnlTop.TabIndex = 48
        '
        'bcbGTC
        '
        Me.bcbGTC.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbGTC.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbGTC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbGTC.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbGTC.DynamicImageMode = DynamicImageMode.ImageChecked
        Me.bcbGTC.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbGTC.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlLimitWidthAOCO, Byte), Integer), CType(CType(pnlStopWidthAOCO, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbGTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbGTC.ImageCheckedResource = CType(0, PngResource)
        Me.bcbGTC.ImageResource = CType(0, PngResource)
        Me.bcbGTC.Location = New System.Drawing.Point(285, 2)
        Me.bcbGTC.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.Name = "bcbGTC"
        Me.bcbGTC.Size = New System.Drawing.Size(24, 24)
        Me.bcbGTC.TabIndex = 43
        Me.bcbGTC.TabStop = False
        Me.bcbGTC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbGTC.TextChecked = Nothing
        '
        'pnlTrigger
        '
        Me.pnlTrigger.AllowActiveMode = False
        Me.pnlTrigger.BackColor_Over = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pnlTrigger.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.pnlTrigger.BorderColor_Active = System.Drawing.Color.DarkBlue
        Me.pnlTrigger.BorderPadding = 4
        Me.pnlTrigger.Controls.Add(Me.lblTriggerSummary)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerBottom)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerSummarySpacer)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerActivation)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerTrail)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerLimit)
        Me.pnlTrigger.Controls.Add(Me.pnlTriggerStop)
        Me.pnlTrigger.Controls.Add(Me.pnlSharedTop)
        Me.pnlTrigger.Controls.Add(Me.lblTrigger)
        Me.pnlTrigger.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTrigger.Location = New System.Drawing.Point(0, 26)
        Me.pnlTrigger.Name = "pnlTrigger"
        Me.pnlTrigger.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlTrigger.Size = New System.Drawing.Size(183, DEF_AOCORevisePullHeight)
        Me.pnlTrigger.TabIndex = 49
        '
        'lblTriggerSummary
        '
        Me.lblTriggerSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTriggerSummary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTriggerSummary.Location = New System.Drawing.Point(6, 178)
        Me.lblTriggerSummary.Name = "lblTriggerSummary"
        Me.lblTriggerSummary.Size = New System.Drawing.Size(171, 16)
        Me.lblTriggerSummary.TabIndex = 49
        Me.lblTriggerSummary.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'pnlTriggerSummarySpacer
        '
        Me.pnlTriggerSummarySpacer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTriggerSummarySpacer.Location = New System.Drawing.Point(6, 170)
        Me.pnlTriggerSummarySpacer.Name = "pnlTriggerSummarySpacer"
        Me.pnlTriggerSummarySpacer.Size = New System.Drawing.Size(171, 4)
        Me.pnlTriggerSummarySpacer.TabIndex = 50
        '
        'pnlLimit
        '
        Me.pnlLimit.AllowActiveMode = False
        Me.pnlLimit.BackColor_Over = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pnlLimit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.pnlLimit.BorderColor_Active = System.Drawing.Color.DarkBlue
        Me.pnlLimit.BorderPadding = 4
        Me.pnlLimit.Controls.Add(Me.lblLimitSummary)
        Me.pnlLimit.Controls.Add(Me.pnlLimitSummarySpacer)
        Me.pnlLimit.Controls.Add(Me.pnlLimitLimitPrice)
        Me.pnlLimit.Controls.Add(Me.pnlLimitTop)
        Me.pnlLimit.Controls.Add(Me.lblLimit)
        Me.pnlLimit.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLimit.Location = New System.Drawing.Point(183, 26)
        Me.pnlLimit.Name = "pnlLimit"
        Me.pnlLimit.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlLimit.Size = New System.Drawing.Size(pnlLimitWidthOCO, DEF_AOCORevisePullHeight)
        Me.pnlLimit.TabIndex = 50
        '
        'lblLimitSummary
        '
        Me.lblLimitSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLimitSummary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLimitSummary.Location = New System.Drawing.Point(6, 76)
        Me.lblLimitSummary.Name = "lblLimitSummary"
        Me.lblLimitSummary.Size = New System.Drawing.Size(129, 118)
        Me.lblLimitSummary.TabIndex = 50
        Me.lblLimitSummary.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'pnlLimitSummarySpacer
        '
        Me.pnlLimitSummarySpacer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLimitSummarySpacer.Location = New System.Drawing.Point(6, 72)
        Me.pnlLimitSummarySpacer.Name = "pnlLimitSummarySpacer"
        Me.pnlLimitSummarySpacer.Size = New System.Drawing.Size(129, 4)
        Me.pnlLimitSummarySpacer.TabIndex = 51
        '
        'pnlStop
        '
        Me.pnlStop.AllowActiveMode = False
        Me.pnlStop.BackColor_Over = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pnlStop.BorderColor = System.Drawing.Color.Gray
        Me.pnlStop.BorderColor_Active = System.Drawing.Color.DarkBlue
        Me.pnlStop.BorderPadding = 4
        Me.pnlStop.Controls.Add(Me.lblStopSummary)
        Me.pnlStop.Controls.Add(Me.pnlStopBottom)
        Me.pnlStop.Controls.Add(Me.pnlStopSummarySpacer)
        Me.pnlStop.Controls.Add(Me.pnlStopTrailingPrice)
        Me.pnlStop.Controls.Add(Me.pnlStopStopPrice)
        Me.pnlStop.Controls.Add(Me.pnlStopLimitPrice)
        Me.pnlStop.Controls.Add(Me.pnlStopTop)
        Me.pnlStop.Controls.Add(Me.lblStop)
        Me.pnlStop.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlStop.Location = New System.Drawing.Point(324, 26)
        Me.pnlStop.Name = "pnlStop"
        Me.pnlStop.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlStop.Size = New System.Drawing.Size(pnlStopWidthOCO, DEF_AOCORevisePullHeight)
        Me.pnlStop.TabIndex = 51
        '
        'lblStopSummary
        '
        Me.lblStopSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStopSummary.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStopSummary.Location = New System.Drawing.Point(6, 128)
        Me.lblStopSummary.Name = "lblStopSummary"
        Me.lblStopSummary.Size = New System.Drawing.Size(156, 66)
        Me.lblStopSummary.TabIndex = 50
        Me.lblStopSummary.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'pnlStopSummarySpacer
        '
        Me.pnlStopSummarySpacer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStopSummarySpacer.Location = New System.Drawing.Point(6, 120)
        Me.pnlStopSummarySpacer.Name = "pnlStopSummarySpacer"
        Me.pnlStopSummarySpacer.Size = New System.Drawing.Size(156, 4)
        Me.pnlStopSummarySpacer.TabIndex = 51
        '
        'pnlRight
        '
        Me.pnlRight.BackColor = System.Drawing.Color.Red
        Me.pnlRight.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlRight.Location = New System.Drawing.Point(492, 26)
        Me.pnlRight.Name = "pnlRight"
        Me.pnlRight.Size = New System.Drawing.Size(3, DEF_AOCORevisePullHeight)
        Me.pnlRight.TabIndex = 52
        '
        'pnlTriggerActivation1
        '
        Me.pnlTriggerActivation1.Location = New System.Drawing.Point(18, 296)
        Me.pnlTriggerActivation1.Name = "pnlTriggerActivation1"
        Me.pnlTriggerActivation1.Size = New System.Drawing.Size(90, 34)
        Me.pnlTriggerActivation1.TabIndex = 50
        '
        'OCOTicket
        '
        Me.Controls.Add(Me.pnlRight)
        Me.Controls.Add(Me.pnlStop)
        Me.Controls.Add(Me.pnlLimit)
        Me.Controls.Add(Me.pnlTrigger)
        Me.Controls.Add(Me.pnlTop)
        Me.Enabled = False
        Me.Name = "OCOTicket"
        Me.Size = New System.Drawing.Size(544, 226)
        Me.pnlLimitLimitPrice.ResumeLayout(False)
        Me.pnlLimitTop.ResumeLayout(False)
        Me.pnlStopTrailingPrice.ResumeLayout(False)
        Me.pnlStopLimitPrice.ResumeLayout(False)
        Me.pnlStopStopPrice.ResumeLayout(False)
        Me.pnlStopTop.ResumeLayout(False)
        Me.pnlTriggerTrail.ResumeLayout(False)
        Me.pnlTriggerLimit.ResumeLayout(False)
        Me.pnlTriggerStop.ResumeLayout(False)
        Me.pnlSharedTop.ResumeLayout(False)
        Me.pnlTriggerActivation.ResumeLayout(False)
        Me.pnlActivationBorder.ResumeLayout(False)
        Me.pnlActivationBorder.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTrigger.ResumeLayout(False)
        Me.pnlLimit.ResumeLayout(False)
        Me.pnlStop.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub


#End Region


End Class
