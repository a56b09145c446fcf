Imports DALLEDEX.APIPlus

Namespace OptionBoard
Partial Class OptionBoardGrid
    Inherits DALLEDEX.T4Screen2.ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not mbIsDisposed Then
                mbIsDisposed = True

                If Not moContract Is Nothing Then
                    RemoveHandler moContract.ContractQuote, AddressOf OnContractQuote
                    RemoveHandler moContract.ContractTrade, AddressOf OnContractTrade
                    RemoveHandler moContract.ContractSubscriptionNeeded, AddressOf OnContractSubscriptionNeeded

                    moContract.Unsubscribe()
                End If

                If Not tssbTools Is Nothing AndAlso Not tssbTools.IsDisposed Then
                    RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
                End If

                If Not moAccountComboController Is Nothing Then
                    moAccountComboController.Dispose()
                    moAccountComboController = Nothing
                End If

                'Dispose of the market list
                moMarkets = Nothing
            End If


            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTradeMarket = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuMarketProfile = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuMarketHistory = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSendToSolver = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSaveStrategy = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuRFQ = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDDESeperator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCopyDDELink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.pnlOrderControls = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblLVol = New System.Windows.Forms.Label()
        Me.numLeftVolume = New NumPicker2()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.TabPicker1 = New DALLEDEX.T4Controls.Controls.TabPicker()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.tsbDDE = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tscbExpired = New DALLEDEX.APIPlus.ToolStripBetterCheckButton()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.bbSubmit = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbTicket = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlTicket = New System.Windows.Forms.Panel()
        Me.pnlTicketControl = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblTktVolume = New DALLEDEX.APIPlus.BetterLabel2()
        Me.numVol = New NumPicker2()
        Me.lblTktLimitPrice = New DALLEDEX.APIPlus.BetterLabel2()
        Me.numPrice = New NumPicker2()
        Me.lblTktAccount = New DALLEDEX.APIPlus.BetterLabel2()
        Me.cboAccount = New DALLEDEX.APIPlus.BetterCombo2()
        Me.acctSearch = New DALLEDEX.APIPlus.ListSearch()
        Me.cbkGTC = New System.Windows.Forms.CheckBox()
        Me.lblMarket = New DALLEDEX.APIPlus.BetterLabel2()
        Me.pgMarkets = New PerfGrid()
        Me.mnuContext.SuspendLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlOrderControls.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.pnlTicket.SuspendLayout()
        Me.pnlTicketControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuContext
        '
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeMarket, Me.mnuChart, Me.mnuMarketProfile, Me.mnuMarketHistory, Me.mnuSendToSolver, Me.mnuSaveStrategy, Me.mnuRFQ, Me.mnuDDESeperator, Me.mnuCopyDDELink})
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(162, 186)
        '
        'mnuTradeMarket
        '
        Me.mnuTradeMarket.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeMarket.Name = "mnuTradeMarket"
        Me.mnuTradeMarket.Size = New System.Drawing.Size(161, 22)
        Me.mnuTradeMarket.SpecialButtonType = SpecialButtonType.None
        Me.mnuTradeMarket.Text = "Trade Contract..."
        '
        'mnuChart
        '
        Me.mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuChart.Name = "mnuChart"
        Me.mnuChart.Size = New System.Drawing.Size(161, 22)
        Me.mnuChart.SpecialButtonType = SpecialButtonType.None
        Me.mnuChart.Text = "Chart..."
        '
        'mnuMarketProfile
        '
        Me.mnuMarketProfile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuMarketProfile.Name = "mnuMarketProfile"
        Me.mnuMarketProfile.Size = New System.Drawing.Size(161, 22)
        Me.mnuMarketProfile.SpecialButtonType = SpecialButtonType.None
        Me.mnuMarketProfile.Text = "Market Profile..."
        '
        'mnuMarketHistory
        '
        Me.mnuMarketHistory.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuMarketHistory.Name = "mnuMarketHistory"
        Me.mnuMarketHistory.Size = New System.Drawing.Size(161, 22)
        Me.mnuMarketHistory.SpecialButtonType = SpecialButtonType.None
        Me.mnuMarketHistory.Text = "Market History..."
        '
        'mnuSendToSolver
        '
        Me.mnuSendToSolver.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuSendToSolver.Name = "mnuSendToSolver"
        Me.mnuSendToSolver.Size = New System.Drawing.Size(161, 22)
        Me.mnuSendToSolver.SpecialButtonType = SpecialButtonType.None
        Me.mnuSendToSolver.Text = "Send To Solver"
        '
        'mnuSaveStrategy
        '
        Me.mnuSaveStrategy.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuSaveStrategy.Name = "mnuSaveStrategy"
        Me.mnuSaveStrategy.Size = New System.Drawing.Size(161, 22)
        Me.mnuSaveStrategy.SpecialButtonType = SpecialButtonType.None
        Me.mnuSaveStrategy.Text = "Save Strategy"
        '
        'mnuRFQ
        '
        Me.mnuRFQ.Name = "mnuRFQ"
        Me.mnuRFQ.Size = New System.Drawing.Size(161, 22)
        Me.mnuRFQ.Text = "RFQ"
        '
        'mnuDDESeperator
        '
        Me.mnuDDESeperator.Name = "mnuDDESeperator"
        Me.mnuDDESeperator.Size = New System.Drawing.Size(158, 6)
        '
        'mnuCopyDDELink
        '
        Me.mnuCopyDDELink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuCopyDDELink.Name = "mnuCopyDDELink"
        Me.mnuCopyDDELink.Size = New System.Drawing.Size(161, 22)
        Me.mnuCopyDDELink.SpecialButtonType = SpecialButtonType.None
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
        Me.pnlOrderControls.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.pnlOrderControls.Size = New System.Drawing.Size(886, 24)
        Me.pnlOrderControls.TabIndex = 45
        '
        'lblLVol
        '
        Me.lblLVol.AutoSize = True
        Me.lblLVol.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLVol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLVol.Location = New System.Drawing.Point(0, 6)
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
        Me.numLeftVolume.Location = New System.Drawing.Point(25, 4)
        Me.numLeftVolume.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.numLeftVolume.Market = Nothing
        Me.numLeftVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numLeftVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numLeftVolume.Multiline = False
        Me.numLeftVolume.Name = "numLeftVolume"
        Me.numLeftVolume.Pad = PadType.First_Tab_Values
        Me.numLeftVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numLeftVolume.PadFixedSizeIndex = 0
        Me.numLeftVolume.PadOrientation = PadOrientationType.Left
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
        Me.pnlHeader.Controls.Add(Me.TabPicker1)
        Me.pnlHeader.Controls.Add(Me.tsTools)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(886, 20)
        Me.pnlHeader.TabIndex = 42
        '
        'TabPicker1
        '
        Me.TabPicker1.AutoSizeMinHeight = 20
        Me.TabPicker1.AutoSizeMinWidth = 20
        Me.TabPicker1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabPicker1.Location = New System.Drawing.Point(172, 0)
        Me.TabPicker1.MaxDropDownItems = 20
        Me.TabPicker1.Name = "TabPicker1"
        Me.TabPicker1.Size = New System.Drawing.Size(714, 20)
        Me.TabPicker1.TabIndex = 47
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.EnablementSuffix = ""
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbTools, Me.tsbDDE, Me.tscbExpired})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.Size = New System.Drawing.Size(172, 20)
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
        'tssbTools
        '
        Me.tssbTools.AutoSize = False
        Me.tssbTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tssbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tssbTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tssbTools.Margin = New System.Windows.Forms.Padding(0)
        Me.tssbTools.Name = "tssbTools"
        Me.tssbTools.Size = New System.Drawing.Size(32, 20)
        Me.tssbTools.SpecialButtonType = SpecialButtonType.None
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
        'tscbExpired
        '
        Me.tscbExpired.AutoSize = False
        Me.tscbExpired.CheckOnClick = True
        Me.tscbExpired.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tscbExpired.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbExpired.Margin = New System.Windows.Forms.Padding(0, 1, 8, 2)
        Me.tscbExpired.Name = "tscbExpired"
        Me.tscbExpired.Size = New System.Drawing.Size(44, 20)
        Me.tscbExpired.SpecialButtonType = SpecialButtonType.None
        Me.tscbExpired.Text = "Expired"
        Me.tscbExpired.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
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
        Me.bbSubmit.Location = New System.Drawing.Point(759, 2)
        Me.bbSubmit.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.bbSubmit.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbSubmit.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbSubmit.Name = "bbSubmit"
        Me.bbSubmit.OverrideGlobalFlatStyle = True
        Me.bbSubmit.Size = New System.Drawing.Size(80, 29)
        Me.bbSubmit.TabIndex = 4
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
        Me.bbCancel.Location = New System.Drawing.Point(847, 2)
        Me.bbCancel.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.OverrideGlobalFlatStyle = True
        Me.bbCancel.Size = New System.Drawing.Size(80, 29)
        Me.bbCancel.TabIndex = 5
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
        Me.bbTicket.TabIndex = 6
        Me.bbTicket.TargetReplaceColor = False
        Me.bbTicket.Text = "TKT"
        Me.bbTicket.ToolTipText = Nothing
        '
        'pnlTicket
        '
        Me.pnlTicket.BackColor = System.Drawing.SystemColors.Control
        Me.pnlTicket.Controls.Add(Me.pnlTicketControl)
        Me.pnlTicket.Controls.Add(Me.lblMarket)
        Me.pnlTicket.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlTicket.Enabled = False
        Me.pnlTicket.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlTicket.Location = New System.Drawing.Point(0, 321)
        Me.pnlTicket.Name = "pnlTicket"
        Me.pnlTicket.Size = New System.Drawing.Size(886, 65)
        Me.pnlTicket.TabIndex = 18
        Me.pnlTicket.Visible = False
        '
        'pnlTicketControl
        '
        Me.pnlTicketControl.Controls.Add(Me.bbTicket)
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
        Me.pnlTicketControl.Location = New System.Drawing.Point(0, 32)
        Me.pnlTicketControl.Name = "pnlTicketControl"
        Me.pnlTicketControl.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        Me.pnlTicketControl.Size = New System.Drawing.Size(886, 33)
        Me.pnlTicketControl.TabIndex = 11
        Me.pnlTicketControl.WrapContents = False
        '
        'lblTktVolume
        '
        Me.lblTktVolume.AutoSize = True
        Me.lblTktVolume.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTktVolume.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTktVolume.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTktVolume.Location = New System.Drawing.Point(54, 2)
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
        Me.numVol.Location = New System.Drawing.Point(99, 5)
        Me.numVol.Market = Nothing
        Me.numVol.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numVol.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numVol.Multiline = False
        Me.numVol.Name = "numVol"
        Me.numVol.Pad = PadType.First_Tab_Values
        Me.numVol.Padding = New System.Windows.Forms.Padding(1)
        Me.numVol.PadFixedSizeIndex = 0
        Me.numVol.PadOrientation = PadOrientationType.Left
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
        Me.lblTktLimitPrice.Location = New System.Drawing.Point(231, 2)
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
        Me.numPrice.Location = New System.Drawing.Point(289, 5)
        Me.numPrice.Market = Nothing
        Me.numPrice.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
        Me.numPrice.Minimum = New Decimal(New Integer() {1410065407, 2, 0, -2147483648})
        Me.numPrice.Multiline = False
        Me.numPrice.Name = "numPrice"
        Me.numPrice.Pad = PadType.First_Tab_Values
        Me.numPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numPrice.PadFixedSizeIndex = 0
        Me.numPrice.PadOrientation = PadOrientationType.Left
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
        Me.lblTktAccount.Location = New System.Drawing.Point(421, 2)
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
        Me.cboAccount.Location = New System.Drawing.Point(473, 2)
        Me.cboAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.cboAccount.MaxDropDownItems = 10
        Me.cboAccount.MaxLength = 20
        Me.cboAccount.Name = "cboAccount"
        Me.cboAccount.Size = New System.Drawing.Size(184, 29)
        Me.cboAccount.TabIndex = 2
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
        Me.acctSearch.Location = New System.Drawing.Point(657, 2)
        Me.acctSearch.Margin = New System.Windows.Forms.Padding(0)
        Me.acctSearch.MinimumSize = New System.Drawing.Size(18, 29)
        Me.acctSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.acctSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.acctSearch.Name = "acctSearch"
        Me.acctSearch.Size = New System.Drawing.Size(18, 29)
        Me.acctSearch.TabIndex = 11
        Me.acctSearch.TargetReplaceColor = False
        Me.acctSearch.ToolTipText = Nothing
        Me.acctSearch.UseVisualStyleBackColor = True
        '
        'cbkGTC
        '
        Me.cbkGTC.AutoSize = True
        Me.cbkGTC.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cbkGTC.Dock = System.Windows.Forms.DockStyle.Left
        Me.cbkGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbkGTC.Location = New System.Drawing.Point(677, 2)
        Me.cbkGTC.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.cbkGTC.Name = "cbkGTC"
        Me.cbkGTC.Size = New System.Drawing.Size(72, 29)
        Me.cbkGTC.TabIndex = 3
        Me.cbkGTC.Text = "GTC:"
        '
        'lblMarket
        '
        Me.lblMarket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMarket.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblMarket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblMarket.Location = New System.Drawing.Point(0, 0)
        Me.lblMarket.Name = "lblMarket"
        Me.lblMarket.Size = New System.Drawing.Size(886, 32)
        Me.lblMarket.TabIndex = 10
        Me.lblMarket.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pgMarkets
        '
        Me.pgMarkets.ActiveCursor = Nothing
        Me.pgMarkets.AdvancedAsyncQueueing = True
        Me.pgMarkets.AllColumnsSameWidth = False
        Me.pgMarkets.AllowUserSorting = True
        Me.pgMarkets.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.pgMarkets.AsyncQueueingInterval = 100
        Me.pgMarkets.AutoOpenComboEditors = False
        Me.pgMarkets.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgMarkets.AutoSizeRowHeights = False
        Me.pgMarkets.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgMarkets.BestFitMaxRows = 0
        Me.pgMarkets.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgMarkets.ColumnHeaderHeight = 17
        Me.pgMarkets.ColumnHeaderVisisble = True
        Me.pgMarkets.ContextMenuStrip = Me.mnuContext
        Me.pgMarkets.DefaultRowHeight = 17
        Me.pgMarkets.DisplaySortGlyphs = True
        Me.pgMarkets.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.pgMarkets.FocusMode = DALLEDEX.T4Grid.FocusMode.FocusRow
        Me.pgMarkets.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgMarkets.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgMarkets.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.pgMarkets.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.pgMarkets.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.pgMarkets.GroupRowHeight = 17
        Me.pgMarkets.GroupRowPrefix = ""
        Me.pgMarkets.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Standard
        Me.pgMarkets.IndentGroups = True
        Me.pgMarkets.LimitRows = False
        Me.pgMarkets.Location = New System.Drawing.Point(28, 100)
        Me.pgMarkets.ManualSort = False
        Me.pgMarkets.Name = "pgMarkets"
        Me.pgMarkets.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Automatic
        Me.pgMarkets.RowHeaderVisisble = False
        Me.pgMarkets.RowHeaderWidth = 14
        Me.pgMarkets.RowIDDataIndex = -1
        Me.pgMarkets.RowLimit = 0
        Me.pgMarkets.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Standard
        Me.pgMarkets.SelectionMode = DALLEDEX.T4Grid.SelectionMode.FocusRow
        Me.pgMarkets.SelectOnRightButton = True
        Me.pgMarkets.ShowColumnHeaderTips = False
        Me.pgMarkets.Size = New System.Drawing.Size(500, 181)
        Me.pgMarkets.TabIndex = 19
        Me.pgMarkets.TabStop = False
        Me.pgMarkets.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlus
        Me.pgMarkets.VisibleRowLimit = -1
        Me.pgMarkets.WheelScrollRows = 3
        Me.pgMarkets.WrapColumnFocus = True
        Me.pgMarkets.WrapRowFocus = False
        '
        'OptionBoardGrid
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pgMarkets)
        Me.Controls.Add(Me.pnlOrderControls)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.picFocus)
        Me.Controls.Add(Me.pnlTicket)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "OptionBoardGrid"
        Me.Size = New System.Drawing.Size(886, 386)
        Me.mnuContext.ResumeLayout(False)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlOrderControls.ResumeLayout(False)
        Me.pnlOrderControls.PerformLayout()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.pnlTicket.ResumeLayout(False)
        Me.pnlTicketControl.ResumeLayout(False)
        Me.pnlTicketControl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTradeMarket As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents mnuMarketHistory As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuDDESeperator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCopyDDELink As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents pnlTicket As System.Windows.Forms.Panel
    Friend WithEvents pnlTicketControl As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents cbkGTC As System.Windows.Forms.CheckBox
    Friend WithEvents lblTktAccount As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblTktLimitPrice As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblTktVolume As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblMarket As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents bbSubmit As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbTicket As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pgMarkets As PerfGrid
    Friend WithEvents mnuMarketProfile As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents pnlOrderControls As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents numLeftVolume As NumPicker2
    Friend WithEvents lblLVol As System.Windows.Forms.Label
    Friend WithEvents tsTools As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents tsbProperties As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tssbTools As DALLEDEX.APIPlus.ToolStripBetterSplitButton
    Friend WithEvents tsbDDE As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents cboAccount As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents mnuRFQ As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabPicker1 As DALLEDEX.T4Controls.Controls.TabPicker
    Friend WithEvents mnuSendToSolver As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSaveStrategy As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents acctSearch As DALLEDEX.APIPlus.ListSearch
    Friend WithEvents numPrice As NumPicker2
    Friend WithEvents numVol As NumPicker2
    Friend WithEvents tscbExpired As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents mnuChart As DALLEDEX.APIPlus.ToolStripBetterMenuItem
End Class
End Namespace
