Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

    'NOTE: The following procedure is required by Windows Forms Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTradeMarket = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuMarketProfile = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuMarketHistory = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuDDESeperator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCopyDDELink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.pnlOrderControls = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblLVol = New System.Windows.Forms.Label()
        Me.numLeftVolume = New DALLEDEX.T4Screen2.NumPicker2()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.TabPicker1 = New DALLEDEX.T4Controls.Controls.TabPicker()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.wsbNew = New DALLEDEX.T4Screen2.WindowSplitButton2()
        Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.tsbDDE = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.bbSubmit = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbTicket = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlTicket = New System.Windows.Forms.Panel()
        Me.pnlTicketControl = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblTktCallPut = New DALLEDEX.APIPlus.BetterLabel2()
        Me.cboCallPut = New DALLEDEX.APIPlus.BetterCombo2()
        Me.lblTktVolume = New DALLEDEX.APIPlus.BetterLabel2()
        Me.numVol = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblTktLimitPrice = New DALLEDEX.APIPlus.BetterLabel2()
        Me.numPrice = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblTktAccount = New DALLEDEX.APIPlus.BetterLabel2()
        Me.cboAccount = New DALLEDEX.APIPlus.BetterCombo2()
        Me.acctSearch = New DALLEDEX.APIPlus.ListSearch()
        Me.cbkGTC = New System.Windows.Forms.CheckBox()
        Me.pnlTicketControl2 = New System.Windows.Forms.Panel()
        Me.lblMarket = New DALLEDEX.APIPlus.BetterLabel2()
        Me.pgMarkets = New DALLEDEX.T4Screen2.PerfGrid()
        Me.mobSummary = New DALLEDEX.T4Screen2.OptionBoard2.OBSummary()
        Me.mnuContext.SuspendLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOrderControls.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.pnlTicket.SuspendLayout()
        Me.pnlTicketControl.SuspendLayout()
        Me.pnlTicketControl2.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuContext
        '
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeMarket, Me.mnuChart, Me.mnuMarketProfile, Me.mnuMarketHistory, Me.mnuDDESeperator, Me.mnuCopyDDELink})
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(181, 142)
        '
        'mnuTradeMarket
        '
        Me.mnuTradeMarket.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeMarket.Name = "mnuTradeMarket"
        Me.mnuTradeMarket.Size = New System.Drawing.Size(180, 22)
        Me.mnuTradeMarket.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.mnuTradeMarket.Text = "Trade Contract..."
        '
        'mnuChart
        '
        Me.mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuChart.Name = "mnuChart"
        Me.mnuChart.Size = New System.Drawing.Size(180, 22)
        Me.mnuChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.mnuChart.Text = "Chart..."
        '
        'mnuMarketProfile
        '
        Me.mnuMarketProfile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuMarketProfile.Name = "mnuMarketProfile"
        Me.mnuMarketProfile.Size = New System.Drawing.Size(180, 22)
        Me.mnuMarketProfile.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.mnuMarketProfile.Text = "Market Profile..."
        '
        'mnuMarketHistory
        '
        Me.mnuMarketHistory.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuMarketHistory.Name = "mnuMarketHistory"
        Me.mnuMarketHistory.Size = New System.Drawing.Size(180, 22)
        Me.mnuMarketHistory.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.mnuMarketHistory.Text = "Market History..."
        '
        'mnuDDESeperator
        '
        Me.mnuDDESeperator.Name = "mnuDDESeperator"
        Me.mnuDDESeperator.Size = New System.Drawing.Size(177, 6)
        '
        'mnuCopyDDELink
        '
        Me.mnuCopyDDELink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuCopyDDELink.Name = "mnuCopyDDELink"
        Me.mnuCopyDDELink.Size = New System.Drawing.Size(180, 22)
        Me.mnuCopyDDELink.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        Me.mnuCopyDDELink.Text = "Copy DDE Link"
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(0, 0)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(12, 20)
        Me.picFocus.TabIndex = 14
        Me.picFocus.TabStop = False
        '
        'pnlOrderControls
        '
        Me.pnlOrderControls.Controls.Add(Me.lblLVol)
        Me.pnlOrderControls.Controls.Add(Me.numLeftVolume)
        Me.pnlOrderControls.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlOrderControls.Location = New System.Drawing.Point(0, 20)
        Me.pnlOrderControls.Name = "pnlOrderControls"
        Me.pnlOrderControls.Size = New System.Drawing.Size(970, 24)
        Me.pnlOrderControls.TabIndex = 45
        '
        'lblLVol
        '
        Me.lblLVol.AutoSize = True
        Me.lblLVol.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLVol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLVol.Location = New System.Drawing.Point(0, 4)
        Me.lblLVol.Margin = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.lblLVol.Name = "lblLVol"
        Me.lblLVol.Size = New System.Drawing.Size(25, 13)
        Me.lblLVol.TabIndex = 25
        Me.lblLVol.Text = "Vol:"
        Me.lblLVol.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ttTips.SetToolTip(Me.lblLVol, "Left Click Volume")
        '
        'numLeftVolume
        '
        Me.numLeftVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numLeftVolume.BackColorDynamic = System.Drawing.Color.Empty
        Me.numLeftVolume.BorderColor = System.Drawing.Color.Black
        Me.numLeftVolume.BorderWidth = 1
        Me.numLeftVolume.Dock = System.Windows.Forms.DockStyle.Left
        Me.numLeftVolume.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numLeftVolume.DropDownForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.EditorBackColor = System.Drawing.Color.White
        Me.numLeftVolume.EditorForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.EnableDropDown = True
        Me.numLeftVolume.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLeftVolume.ForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.HighlightOnFocus = False
        Me.numLeftVolume.InitializeEditor = Nothing
        Me.numLeftVolume.Location = New System.Drawing.Point(25, 3)
        Me.numLeftVolume.Margin = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.numLeftVolume.Market = Nothing
        Me.numLeftVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numLeftVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numLeftVolume.Multiline = False
        Me.numLeftVolume.Name = "numLeftVolume"
        Me.numLeftVolume.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numLeftVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numLeftVolume.PadFixedSizeIndex = 0
        Me.numLeftVolume.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numLeftVolume.ReadOnly = False
        Me.numLeftVolume.Size = New System.Drawing.Size(96, 17)
        Me.numLeftVolume.TabIndex = 0
        Me.numLeftVolume.TabStop = False
        Me.numLeftVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLeftVolume.TextFieldWidth = 58
        Me.ttTips.SetToolTip(Me.numLeftVolume, "Left Click Volume")
        Me.numLeftVolume.UnroundedPrice = False
        Me.numLeftVolume.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'pnlHeader
        '
        Me.pnlHeader.BackColor = System.Drawing.SystemColors.Control
        Me.pnlHeader.Controls.Add(Me.TabPicker1)
        Me.pnlHeader.Controls.Add(Me.tsTools)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(970, 20)
        Me.pnlHeader.TabIndex = 42
        '
        'TabPicker1
        '
        Me.TabPicker1.AutoSizeMinHeight = 20
        Me.TabPicker1.AutoSizeMinWidth = 20
        Me.TabPicker1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabPicker1.Location = New System.Drawing.Point(152, 0)
        Me.TabPicker1.MaxDropDownItems = 20
        Me.TabPicker1.Name = "TabPicker1"
        Me.TabPicker1.Size = New System.Drawing.Size(818, 20)
        Me.TabPicker1.TabIndex = 48
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.EnablementSuffix = ""
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.wsbNew, Me.tssbTools, Me.tsbDDE})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.Size = New System.Drawing.Size(152, 20)
        Me.tsTools.TabIndex = 46
        '
        'tsbProperties
        '
        Me.tsbProperties.AutoPopDelay = 2000
        Me.tsbProperties.AutoSize = False
        Me.tsbProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbProperties.Margin = New System.Windows.Forms.Padding(0)
        Me.tsbProperties.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbProperties.Name = "tsbProperties"
        Me.tsbProperties.Size = New System.Drawing.Size(23, 20)
        '
        'wsbNew
        '
        Me.wsbNew.AllowSubMenus = False
        Me.wsbNew.AutoSize = False
        Me.wsbNew.DefaultWindowMenu = T4ClientWindow.Undefined
        Me.wsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.wsbNew.DropDownImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.wsbNew.DropDownPadding = New System.Windows.Forms.Padding(0)
        Me.wsbNew.Enabled = False
        Me.wsbNew.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.wsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.wsbNew.Margin = New System.Windows.Forms.Padding(0)
        Me.wsbNew.Name = "wsbNew"
        Me.wsbNew.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.wsbNew.Size = New System.Drawing.Size(32, 20)
        Me.wsbNew.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        '
        'tssbTools
        '
        Me.tssbTools.AutoSize = False
        Me.tssbTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tssbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tssbTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tssbTools.Margin = New System.Windows.Forms.Padding(0)
        Me.tssbTools.Name = "tssbTools"
        Me.tssbTools.Size = New System.Drawing.Size(32, 20)
        Me.tssbTools.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Undefined
        '
        'tsbDDE
        '
        Me.tsbDDE.AutoPopDelay = 2000
        Me.tsbDDE.AutoSize = False
        Me.tsbDDE.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsbDDE.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbDDE.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbDDE.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.tsbDDE.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbDDE.Name = "tsbDDE"
        Me.tsbDDE.Size = New System.Drawing.Size(55, 20)
        Me.tsbDDE.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'bbSubmit
        '
        Me.bbSubmit.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbSubmit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbSubmit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbSubmit.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbSubmit.CheckedForeColor = System.Drawing.Color.Black
        Me.bbSubmit.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbSubmit.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbSubmit.FlatAppearance.BorderSize = 0
        Me.bbSubmit.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbSubmit.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbSubmit.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbSubmit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbSubmit.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbSubmit.ImageIndex = 0
        Me.bbSubmit.Location = New System.Drawing.Point(858, 2)
        Me.bbSubmit.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.bbSubmit.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbSubmit.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbSubmit.Name = "bbSubmit"
        Me.bbSubmit.OverrideGlobalFlatStyle = True
        Me.bbSubmit.Size = New System.Drawing.Size(80, 29)
        Me.bbSubmit.TabIndex = 5
        Me.bbSubmit.TargetReplaceColor = False
        Me.bbSubmit.Text = "Submit"
        Me.bbSubmit.ToolTipText = Nothing
        '
        'bbCancel
        '
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(946, 2)
        Me.bbCancel.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.OverrideGlobalFlatStyle = True
        Me.bbCancel.Size = New System.Drawing.Size(80, 29)
        Me.bbCancel.TabIndex = 6
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        '
        'bbTicket
        '
        Me.bbTicket.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbTicket.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbTicket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbTicket.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbTicket.CheckedForeColor = System.Drawing.Color.Black
        Me.bbTicket.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbTicket.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbTicket.FlatAppearance.BorderSize = 0
        Me.bbTicket.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbTicket.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTicket.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTicket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbTicket.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbTicket.ImageIndex = 0
        Me.bbTicket.Location = New System.Drawing.Point(4, 2)
        Me.bbTicket.Margin = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.bbTicket.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTicket.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTicket.Name = "bbTicket"
        Me.bbTicket.OverrideGlobalFlatStyle = True
        Me.bbTicket.Size = New System.Drawing.Size(48, 29)
        Me.bbTicket.TabIndex = 7
        Me.bbTicket.TargetReplaceColor = False
        Me.bbTicket.Text = "TKT"
        Me.bbTicket.ToolTipText = Nothing
        '
        'pnlTicket
        '
        Me.pnlTicket.BackColor = System.Drawing.SystemColors.Control
        Me.pnlTicket.Controls.Add(Me.pnlTicketControl)
        Me.pnlTicket.Controls.Add(Me.pnlTicketControl2)
        Me.pnlTicket.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlTicket.Enabled = False
        Me.pnlTicket.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlTicket.Location = New System.Drawing.Point(0, 374)
        Me.pnlTicket.Name = "pnlTicket"
        Me.pnlTicket.Size = New System.Drawing.Size(970, 65)
        Me.pnlTicket.TabIndex = 18
        Me.pnlTicket.Visible = False
        '
        'pnlTicketControl
        '
        Me.pnlTicketControl.AutoSize = True
        Me.pnlTicketControl.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pnlTicketControl.Controls.Add(Me.bbTicket)
        Me.pnlTicketControl.Controls.Add(Me.lblTktCallPut)
        Me.pnlTicketControl.Controls.Add(Me.cboCallPut)
        Me.pnlTicketControl.Controls.Add(Me.lblTktVolume)
        Me.pnlTicketControl.Controls.Add(Me.numVol)
        Me.pnlTicketControl.Controls.Add(Me.lblTktLimitPrice)
        Me.pnlTicketControl.Controls.Add(Me.numPrice)
        Me.pnlTicketControl.Controls.Add(Me.lblTktAccount)
        Me.pnlTicketControl.Controls.Add(Me.cboAccount)
        Me.pnlTicketControl.Controls.Add(Me.acctSearch)
        Me.pnlTicketControl.Controls.Add(Me.cbkGTC)
        Me.pnlTicketControl.Controls.Add(Me.bbSubmit)
        Me.pnlTicketControl.Controls.Add(Me.bbCancel)
        Me.pnlTicketControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTicketControl.Location = New System.Drawing.Point(0, 33)
        Me.pnlTicketControl.Name = "pnlTicketControl"
        Me.pnlTicketControl.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.pnlTicketControl.Size = New System.Drawing.Size(970, 32)
        Me.pnlTicketControl.TabIndex = 11
        Me.pnlTicketControl.WrapContents = False
        '
        'lblTktCallPut
        '
        Me.lblTktCallPut.AutoSize = True
        Me.lblTktCallPut.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTktCallPut.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTktCallPut.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTktCallPut.Location = New System.Drawing.Point(54, 2)
        Me.lblTktCallPut.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTktCallPut.Name = "lblTktCallPut"
        Me.lblTktCallPut.Size = New System.Drawing.Size(44, 29)
        Me.lblTktCallPut.TabIndex = 8
        Me.lblTktCallPut.Text = "C/P:"
        Me.lblTktCallPut.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboCallPut
        '
        Me.cboCallPut.BorderColor = System.Drawing.Color.Black
        Me.cboCallPut.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboCallPut.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboCallPut.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboCallPut.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboCallPut.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboCallPut.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCallPut.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboCallPut.Font = New System.Drawing.Font("Arial", 13.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboCallPut.IntegralHeight = False
        Me.cboCallPut.ItemHeight = 21
        Me.cboCallPut.Location = New System.Drawing.Point(100, 2)
        Me.cboCallPut.Margin = New System.Windows.Forms.Padding(0)
        Me.cboCallPut.MaxDropDownItems = 10
        Me.cboCallPut.MaxLength = 20
        Me.cboCallPut.Name = "cboCallPut"
        Me.cboCallPut.OverrideGlobalFlatStyle = True
        Me.cboCallPut.Size = New System.Drawing.Size(75, 29)
        Me.cboCallPut.TabIndex = 11
        '
        'lblTktVolume
        '
        Me.lblTktVolume.AutoSize = True
        Me.lblTktVolume.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTktVolume.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTktVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTktVolume.Location = New System.Drawing.Point(177, 2)
        Me.lblTktVolume.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTktVolume.Name = "lblTktVolume"
        Me.lblTktVolume.OverrideGlobalFlatStyle = True
        Me.lblTktVolume.Size = New System.Drawing.Size(40, 29)
        Me.lblTktVolume.TabIndex = 0
        Me.lblTktVolume.Text = "Vol:"
        Me.lblTktVolume.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numVol
        '
        Me.numVol.BackColor = System.Drawing.SystemColors.Control
        Me.numVol.BackColorDynamic = System.Drawing.Color.Empty
        Me.numVol.BorderColor = System.Drawing.Color.Black
        Me.numVol.BorderWidth = 1
        Me.numVol.Dock = System.Windows.Forms.DockStyle.Left
        Me.numVol.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numVol.DropDownForeColor = System.Drawing.Color.Black
        Me.numVol.EditorBackColor = System.Drawing.Color.White
        Me.numVol.EditorForeColor = System.Drawing.Color.Black
        Me.numVol.EnableDropDown = True
        Me.numVol.ForeColor = System.Drawing.Color.Black
        Me.numVol.HighlightOnFocus = False
        Me.numVol.InitializeEditor = Nothing
        Me.numVol.Location = New System.Drawing.Point(222, 5)
        Me.numVol.Market = Nothing
        Me.numVol.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numVol.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numVol.Multiline = False
        Me.numVol.Name = "numVol"
        Me.numVol.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numVol.Padding = New System.Windows.Forms.Padding(1)
        Me.numVol.PadFixedSizeIndex = 0
        Me.numVol.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numVol.ReadOnly = False
        Me.numVol.Size = New System.Drawing.Size(127, 24)
        Me.numVol.TabIndex = 0
        Me.numVol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numVol.TextFieldWidth = 89
        Me.numVol.UnroundedPrice = False
        Me.numVol.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblTktLimitPrice
        '
        Me.lblTktLimitPrice.AutoSize = True
        Me.lblTktLimitPrice.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTktLimitPrice.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTktLimitPrice.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTktLimitPrice.Location = New System.Drawing.Point(354, 2)
        Me.lblTktLimitPrice.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTktLimitPrice.Name = "lblTktLimitPrice"
        Me.lblTktLimitPrice.OverrideGlobalFlatStyle = True
        Me.lblTktLimitPrice.Size = New System.Drawing.Size(53, 29)
        Me.lblTktLimitPrice.TabIndex = 1
        Me.lblTktLimitPrice.Text = "Limit:"
        Me.lblTktLimitPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numPrice
        '
        Me.numPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numPrice.BackColorDynamic = System.Drawing.Color.Empty
        Me.numPrice.BorderColor = System.Drawing.Color.Black
        Me.numPrice.BorderWidth = 1
        Me.numPrice.Dock = System.Windows.Forms.DockStyle.Left
        Me.numPrice.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numPrice.DropDownForeColor = System.Drawing.Color.Black
        Me.numPrice.EditorBackColor = System.Drawing.Color.White
        Me.numPrice.EditorForeColor = System.Drawing.Color.Black
        Me.numPrice.EnableDropDown = True
        Me.numPrice.ForeColor = System.Drawing.Color.Black
        Me.numPrice.HighlightOnFocus = False
        Me.numPrice.InitializeEditor = Nothing
        Me.numPrice.Location = New System.Drawing.Point(412, 5)
        Me.numPrice.Market = Nothing
        Me.numPrice.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.numPrice.Minimum = New Decimal(New Integer() {1410065407, 2, 0, -2147483648})
        Me.numPrice.Multiline = False
        Me.numPrice.Name = "numPrice"
        Me.numPrice.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numPrice.PadFixedSizeIndex = 0
        Me.numPrice.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numPrice.ReadOnly = False
        Me.numPrice.Size = New System.Drawing.Size(127, 24)
        Me.numPrice.TabIndex = 1
        Me.numPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numPrice.TextFieldWidth = 89
        Me.numPrice.UnroundedPrice = False
        Me.numPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblTktAccount
        '
        Me.lblTktAccount.AutoSize = True
        Me.lblTktAccount.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTktAccount.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTktAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTktAccount.Location = New System.Drawing.Point(544, 2)
        Me.lblTktAccount.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblTktAccount.Name = "lblTktAccount"
        Me.lblTktAccount.OverrideGlobalFlatStyle = True
        Me.lblTktAccount.Size = New System.Drawing.Size(50, 29)
        Me.lblTktAccount.TabIndex = 2
        Me.lblTktAccount.Text = "Acct:"
        Me.lblTktAccount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboAccount
        '
        Me.cboAccount.BorderColor = System.Drawing.Color.Black
        Me.cboAccount.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboAccount.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAccount.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAccount.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboAccount.Font = New System.Drawing.Font("Arial", 13.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboAccount.IntegralHeight = False
        Me.cboAccount.ItemHeight = 21
        Me.cboAccount.Location = New System.Drawing.Point(596, 2)
        Me.cboAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.cboAccount.MaxDropDownItems = 10
        Me.cboAccount.MaxLength = 20
        Me.cboAccount.MinimumSize = New System.Drawing.Size(157, 0)
        Me.cboAccount.Name = "cboAccount"
        Me.cboAccount.OverrideGlobalFlatStyle = True
        Me.cboAccount.Size = New System.Drawing.Size(157, 29)
        Me.cboAccount.TabIndex = 3
        '
        'acctSearch
        '
        Me.acctSearch.BackColorDynamic = System.Drawing.Color.Empty
        Me.acctSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.acctSearch.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.acctSearch.CheckedForeColor = System.Drawing.Color.Black
        Me.acctSearch.Config = Nothing
        Me.acctSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.acctSearch.FlatAppearance.BorderSize = 0
        Me.acctSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.acctSearch.ItemGroupDescription = "All"
        Me.acctSearch.Location = New System.Drawing.Point(753, 2)
        Me.acctSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.acctSearch.MinimumSize = New System.Drawing.Size(18, 29)
        Me.acctSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.acctSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.acctSearch.Name = "acctSearch"
        Me.acctSearch.Size = New System.Drawing.Size(18, 29)
        Me.acctSearch.TabIndex = 10
        Me.acctSearch.TargetReplaceColor = False
        Me.acctSearch.ToolTipText = Nothing
        Me.acctSearch.UseVisualStyleBackColor = True
        '
        'cbkGTC
        '
        Me.cbkGTC.AutoSize = True
        Me.cbkGTC.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbkGTC.Dock = System.Windows.Forms.DockStyle.Left
        Me.cbkGTC.Location = New System.Drawing.Point(773, 2)
        Me.cbkGTC.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.cbkGTC.Name = "cbkGTC"
        Me.cbkGTC.Size = New System.Drawing.Size(75, 29)
        Me.cbkGTC.TabIndex = 4
        Me.cbkGTC.Text = "GTC:"
        '
        'pnlTicketControl2
        '
        Me.pnlTicketControl2.Controls.Add(Me.lblMarket)
        Me.pnlTicketControl2.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTicketControl2.Location = New System.Drawing.Point(0, 0)
        Me.pnlTicketControl2.Name = "pnlTicketControl2"
        Me.pnlTicketControl2.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlTicketControl2.Size = New System.Drawing.Size(970, 33)
        Me.pnlTicketControl2.TabIndex = 14
        '
        'lblMarket
        '
        Me.lblMarket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMarket.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMarket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblMarket.Location = New System.Drawing.Point(2, 2)
        Me.lblMarket.Name = "lblMarket"
        Me.lblMarket.Size = New System.Drawing.Size(966, 29)
        Me.lblMarket.TabIndex = 10
        Me.lblMarket.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pgMarkets
        '
        Me.pgMarkets.ActiveCursor = Nothing
        Me.pgMarkets.AdvancedAsyncQueueing = True
        Me.pgMarkets.AllColumnsSameWidth = False
        Me.pgMarkets.AllowUserSorting = True
        Me.pgMarkets.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Disabled
        Me.pgMarkets.AsyncQueueingInterval = 100
        Me.pgMarkets.AutoOpenComboEditors = False
        Me.pgMarkets.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgMarkets.AutoSizeRowHeights = False
        Me.pgMarkets.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgMarkets.BestFitMaxRows = 0
        Me.pgMarkets.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgMarkets.ColumnHeaderHeight = 17
        Me.pgMarkets.ColumnHeaderVisisble = True
        Me.pgMarkets.DefaultRowHeight = 17
        Me.pgMarkets.DisplaySortGlyphs = True
        Me.pgMarkets.EditMode = DALLEDEX.T4Grid.EditMode.OneClick
        Me.pgMarkets.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus
        Me.pgMarkets.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgMarkets.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgMarkets.GridLines = DALLEDEX.T4Grid.GridLines.vertical_only
        Me.pgMarkets.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Mouse_And_Keys
        Me.pgMarkets.GroupMode = DALLEDEX.T4Grid.GroupMode.GroupPerWorksheet
        Me.pgMarkets.GroupRowHeight = 17
        Me.pgMarkets.GroupRowPrefix = "%cap%: "
        Me.pgMarkets.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.pgMarkets.IndentGroups = True
        Me.pgMarkets.LimitRows = False
        Me.pgMarkets.Location = New System.Drawing.Point(28, 100)
        Me.pgMarkets.ManualSort = False
        Me.pgMarkets.Name = "pgMarkets"
        Me.pgMarkets.PruneMethod = DALLEDEX.T4Grid.PruneMethod.WorksheetFiltered_and_Group
        Me.pgMarkets.RowHeaderVisisble = False
        Me.pgMarkets.RowHeaderWidth = 14
        Me.pgMarkets.RowIDDataIndex = -1
        Me.pgMarkets.RowLimit = 0
        Me.pgMarkets.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Screen
        Me.pgMarkets.SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
        Me.pgMarkets.SelectOnRightButton = True
        Me.pgMarkets.ShowColumnHeaderTips = False
        Me.pgMarkets.Size = New System.Drawing.Size(261, 137)
        Me.pgMarkets.TabIndex = 19
        Me.pgMarkets.TabStop = False
        Me.pgMarkets.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlus_ClearTypeGridFit
        Me.pgMarkets.VisibleRowLimit = -1
        Me.pgMarkets.WheelScrollRows = 3
        Me.pgMarkets.WrapColumnFocus = True
        Me.pgMarkets.WrapRowFocus = False
        '
        'mobSummary
        '
        Me.mobSummary.BestBidPrice = "Best Bid"
        Me.mobSummary.BestOfferPrice = "Best Offer"
        Me.mobSummary.Dock = System.Windows.Forms.DockStyle.Top
        Me.mobSummary.LastTradePrice = "LTP"
        Me.mobSummary.LastTradeVolume = "LTV"
        Me.mobSummary.Location = New System.Drawing.Point(0, 44)
        Me.mobSummary.MarketDescription = "Market Desc"
        Me.mobSummary.MinimumSize = New System.Drawing.Size(253, 38)
        Me.mobSummary.Name = "mobSummary"
        Me.mobSummary.Padding = New System.Windows.Forms.Padding(2)
        Me.mobSummary.Size = New System.Drawing.Size(970, 38)
        Me.mobSummary.TabIndex = 47
        Me.mobSummary.TabStop = False
        '
        'OptionBoardGrid2
        '
        Me.Controls.Add(Me.mobSummary)
        Me.Controls.Add(Me.pgMarkets)
        Me.Controls.Add(Me.pnlOrderControls)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.picFocus)
        Me.Controls.Add(Me.pnlTicket)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "OptionBoardGrid2"
        Me.Size = New System.Drawing.Size(970, 439)
        Me.mnuContext.ResumeLayout(False)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOrderControls.ResumeLayout(False)
        Me.pnlOrderControls.PerformLayout()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.pnlTicket.ResumeLayout(False)
        Me.pnlTicket.PerformLayout()
        Me.pnlTicketControl.ResumeLayout(False)
        Me.pnlTicketControl.PerformLayout()
        Me.pnlTicketControl2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
