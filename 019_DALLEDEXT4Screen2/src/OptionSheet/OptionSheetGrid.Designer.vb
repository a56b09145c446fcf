Option Strict Off
Option Explicit On

Namespace OptionSheet
Partial Class OptionSheetGrid
	Inherits ctlCoreBase
	Implements APIPlus.iSettings
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.OptionsGrid = New DALLEDEX.T4Grid.T4Grid()
		Me.flpToolstripPanel = New System.Windows.Forms.FlowLayoutPanel()
		Me.lblFailed = New System.Windows.Forms.Label()
		Me.tsControls = New DALLEDEX.APIPlus.ToolStripEX()
		Me.btnRemoveSheet = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnMoveSheetUp = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnMoveSheetDown = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.lblShortDescription = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.btnModelManagement = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.wsbNew = New WindowSplitButton2()
		Me.lblSeries = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.btnCenterSheet = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.tsMonths = New DALLEDEX.APIPlus.ToolStripEX()
		Me.tsFutures = New DALLEDEX.APIPlus.ToolStripEX()
		Me.lblFutMode = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.btnFutMonth = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnFutBestBidSize = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
		Me.btnFutBestBidPrice = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
		Me.btnFutBestOfferPrice = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
		Me.btnFutBestOfferSize = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
		Me.lblFutNetChange = New DALLEDEX.APIPlus.MinWidthToolStripLabel()
		Me.lblFutSettle = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.tsOptionSheetControls = New DALLEDEX.APIPlus.ToolStripEX()
		Me.btnSheetFuturesDataType = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnIncreaseSheetFutures = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnSheetPrice = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnDecreaseSheetFutures = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnVolByIncrTickUp = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnCruxVolatility = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnVolByIncrTickDown = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.btnATMStraddlePrice = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.lblDTE = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.lblRealExpiryDate = New DALLEDEX.APIPlus.ToolStripBetterLabel()
		Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
		Me.flpToolstripPanel.SuspendLayout()
		Me.tsControls.SuspendLayout()
		Me.tsFutures.SuspendLayout()
		Me.tsOptionSheetControls.SuspendLayout()
		Me.SuspendLayout()
		'
		'OptionsGrid
		'
		Me.OptionsGrid.AdvancedAsyncQueueing = True
		Me.OptionsGrid.AllColumnsSameWidth = False
		Me.OptionsGrid.AllowUserSorting = True
		Me.OptionsGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Synchronous
		Me.OptionsGrid.AsyncQueueingInterval = 100
		Me.OptionsGrid.AutoOpenComboEditors = False
		Me.OptionsGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
		Me.OptionsGrid.AutoSizeRowHeights = False
		Me.OptionsGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
		Me.OptionsGrid.BestFitMaxRows = 0
		Me.OptionsGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
		Me.OptionsGrid.ColumnHeaderHeight = 17
		Me.OptionsGrid.ColumnHeaderVisisble = True
		Me.OptionsGrid.DefaultRowHeight = 17
		Me.OptionsGrid.DisplaySortGlyphs = False
		Me.OptionsGrid.Dock = System.Windows.Forms.DockStyle.Fill
		Me.OptionsGrid.EditMode = DALLEDEX.T4Grid.EditMode.ConfirmOnLostFocus
		Me.OptionsGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.CellSelect
		Me.OptionsGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
		Me.OptionsGrid.GridlineColor = System.Drawing.Color.DarkGray
		Me.OptionsGrid.GridLines = DALLEDEX.T4Grid.GridLines.All
		Me.OptionsGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.UserCollapse
		Me.OptionsGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.NoGrouping
		Me.OptionsGrid.GroupRowHeight = 17
		Me.OptionsGrid.GroupRowPrefix = "%cap%: "
		Me.OptionsGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Custom
		Me.OptionsGrid.IndentGroups = True
		Me.OptionsGrid.LimitRows = False
		Me.OptionsGrid.Location = New System.Drawing.Point(0, 69)
		Me.OptionsGrid.ManualSort = False
		Me.OptionsGrid.Name = "OptionsGrid"
		Me.OptionsGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Wrap
		Me.OptionsGrid.RowHeaderVisisble = False
		Me.OptionsGrid.RowHeaderWidth = 14
		Me.OptionsGrid.RowIDDataIndex = -1
		Me.OptionsGrid.RowLimit = 0
		Me.OptionsGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.PixelBased
		Me.OptionsGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.RowRange
		Me.OptionsGrid.SelectOnRightButton = True
		Me.OptionsGrid.Size = New System.Drawing.Size(684, 233)
		Me.OptionsGrid.TabIndex = 0
		Me.OptionsGrid.Text = "T4Grid1"
		Me.OptionsGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Optimized
		Me.OptionsGrid.Visible = False
		Me.OptionsGrid.VisibleRowLimit = -1
		Me.OptionsGrid.WheelScrollRows = 3
		Me.OptionsGrid.WrapColumnFocus = True
		Me.OptionsGrid.WrapRowFocus = False
		'
		'flpToolstripPanel
		'
		Me.flpToolstripPanel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
		Me.flpToolstripPanel.Controls.Add(Me.lblFailed)
		Me.flpToolstripPanel.Controls.Add(Me.tsControls)
		Me.flpToolstripPanel.Controls.Add(Me.tsMonths)
		Me.flpToolstripPanel.Controls.Add(Me.tsFutures)
		Me.flpToolstripPanel.Controls.Add(Me.tsOptionSheetControls)
		Me.flpToolstripPanel.Dock = System.Windows.Forms.DockStyle.Top
		Me.flpToolstripPanel.Location = New System.Drawing.Point(0, 0)
		Me.flpToolstripPanel.Margin = New System.Windows.Forms.Padding(0)
		Me.flpToolstripPanel.Name = "flpToolstripPanel"
		Me.flpToolstripPanel.Size = New System.Drawing.Size(684, 69)
		Me.flpToolstripPanel.TabIndex = 5
		'
		'lblFailed
		'
		Me.lblFailed.AutoSize = True
		Me.lblFailed.Dock = System.Windows.Forms.DockStyle.Left
		Me.lblFailed.Location = New System.Drawing.Point(0, 2)
		Me.lblFailed.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblFailed.Name = "lblFailed"
		Me.lblFailed.Size = New System.Drawing.Size(CharactersPerLine, 21)
		Me.lblFailed.TabIndex = 7
		Me.lblFailed.Text = "Failed"
		Me.lblFailed.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.lblFailed.Visible = False
		'
		'tsControls
		'
		Me.tsControls.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.tsControls.ClickThrough = True
		Me.tsControls.Dock = System.Windows.Forms.DockStyle.None
		Me.tsControls.EnablementSuffix = ""
		Me.tsControls.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRemoveSheet, Me.btnMoveSheetUp, Me.btnMoveSheetDown, Me.lblShortDescription, Me.btnModelManagement, Me.wsbNew, Me.lblSeries, Me.btnCenterSheet})
		Me.tsControls.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsControls.Location = New System.Drawing.Point(CharactersPerLine, 0)
		Me.tsControls.Name = "tsControls"
		Me.tsControls.Padding = New System.Windows.Forms.Padding(0)
		Me.tsControls.Size = New System.Drawing.Size(236, 25)
		Me.tsControls.TabIndex = 6
		'
		'btnRemoveSheet
		'
		Me.btnRemoveSheet.AutoPopDelay = 2000
		Me.btnRemoveSheet.AutoToolTip = False
		Me.btnRemoveSheet.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnRemoveSheet.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnRemoveSheet.MinSize = New System.Drawing.Size(0, 0)
		Me.btnRemoveSheet.Name = "btnRemoveSheet"
		Me.btnRemoveSheet.Size = New System.Drawing.Size(21, 21)
		Me.btnRemoveSheet.Text = "Remove Sheet"
		'
		'btnMoveSheetUp
		'
		Me.btnMoveSheetUp.AutoPopDelay = 2000
		Me.btnMoveSheetUp.AutoToolTip = False
		Me.btnMoveSheetUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnMoveSheetUp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.btnMoveSheetUp.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnMoveSheetUp.MinSize = New System.Drawing.Size(0, 0)
		Me.btnMoveSheetUp.Name = "btnMoveSheetUp"
		Me.btnMoveSheetUp.Size = New System.Drawing.Size(21, 21)
		Me.btnMoveSheetUp.Text = "U"
		'
		'btnMoveSheetDown
		'
		Me.btnMoveSheetDown.AutoPopDelay = 2000
		Me.btnMoveSheetDown.AutoToolTip = False
		Me.btnMoveSheetDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnMoveSheetDown.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.btnMoveSheetDown.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnMoveSheetDown.MinSize = New System.Drawing.Size(0, 0)
		Me.btnMoveSheetDown.Name = "btnMoveSheetDown"
		Me.btnMoveSheetDown.Size = New System.Drawing.Size(21, 21)
		Me.btnMoveSheetDown.Text = "d"
		'
		'lblShortDescription
		'
		Me.lblShortDescription.AutoPopDelay = 2000
		Me.lblShortDescription.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblShortDescription.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblShortDescription.Name = "lblShortDescription"
		Me.lblShortDescription.Size = New System.Drawing.Size(23, 21)
		Me.lblShortDescription.Text = "SD"
		Me.lblShortDescription.TextWidthPaddingFactor = CType(1, Decimal)
		'
		'btnModelManagement
		'
		Me.btnModelManagement.AutoPopDelay = 2000
		Me.btnModelManagement.AutoToolTip = False
		Me.btnModelManagement.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnModelManagement.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnModelManagement.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnModelManagement.MinSize = New System.Drawing.Size(0, 0)
		Me.btnModelManagement.Name = "btnModelManagement"
		Me.btnModelManagement.Size = New System.Drawing.Size(21, 21)
		Me.btnModelManagement.Text = "SettingToolStripButton"
		'
		'wsbNew
		'
		Me.wsbNew.AllowSubMenus = False
		Me.wsbNew.DefaultWindowMenu = T4ClientWindow.Undefined
		Me.wsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.wsbNew.DropDownImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.wsbNew.DropDownPadding = New System.Windows.Forms.Padding(0)
		Me.wsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.wsbNew.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.wsbNew.Name = "wsbNew"
		Me.wsbNew.Size = New System.Drawing.Size(32, 21)
		Me.wsbNew.SpecialButton = SpecialButtonType.Undefined
		Me.wsbNew.Visible = False
		'
		'lblSeries
		'
		Me.lblSeries.AutoPopDelay = 2000
		Me.lblSeries.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.lblSeries.ForeColor = System.Drawing.SystemColors.ControlDark
		Me.lblSeries.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.lblSeries.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblSeries.Name = "lblSeries"
		Me.lblSeries.Size = New System.Drawing.Size(37, 21)
		Me.lblSeries.Text = "Series"
		Me.lblSeries.TextWidthPaddingFactor = CType(1, Decimal)
		Me.lblSeries.Visible = False
		'
		'btnCenterSheet
		'
		Me.btnCenterSheet.AutoPopDelay = 2000
		Me.btnCenterSheet.AutoToolTip = False
		Me.btnCenterSheet.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnCenterSheet.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.btnCenterSheet.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnCenterSheet.MinSize = New System.Drawing.Size(0, 0)
		Me.btnCenterSheet.Name = "btnCenterSheet"
		Me.btnCenterSheet.Size = New System.Drawing.Size(21, 21)
		Me.btnCenterSheet.Text = "Remove Sheet"
		'
		'tsMonths
		'
		Me.tsMonths.ClickThrough = True
		Me.tsMonths.Dock = System.Windows.Forms.DockStyle.None
		Me.tsMonths.EnablementSuffix = ""
		Me.tsMonths.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsMonths.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsMonths.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsMonths.Location = New System.Drawing.Point(271, 0)
		Me.tsMonths.Name = "tsMonths"
		Me.tsMonths.Padding = New System.Windows.Forms.Padding(0)
		Me.tsMonths.ShowItemToolTips = False
		Me.tsMonths.Size = New System.Drawing.Size(102, 25)
		Me.tsMonths.TabIndex = 9
		'
		'tsFutures
		'
		Me.tsFutures.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.tsFutures.ClickThrough = True
		Me.tsFutures.Dock = System.Windows.Forms.DockStyle.None
		Me.tsFutures.EnablementSuffix = ""
		Me.tsFutures.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsFutures.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsFutures.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblFutMode, Me.btnFutMonth, Me.btnFutBestBidSize, Me.btnFutBestBidPrice, Me.btnFutBestOfferPrice, Me.btnFutBestOfferSize, Me.lblFutNetChange, Me.lblFutSettle})
		Me.tsFutures.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsFutures.Location = New System.Drawing.Point(0, 25)
		Me.tsFutures.Name = "tsFutures"
		Me.tsFutures.Padding = New System.Windows.Forms.Padding(0)
		Me.tsFutures.Size = New System.Drawing.Size(390, 25)
		Me.tsFutures.TabIndex = 4
		'
		'lblFutMode
		'
		Me.lblFutMode.AutoPopDelay = 2000
		Me.lblFutMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.lblFutMode.Font = New System.Drawing.Font("Segoe UI", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblFutMode.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblFutMode.Name = "lblFutMode"
		Me.lblFutMode.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
		Me.lblFutMode.Size = New System.Drawing.Size(20, 21)
		Me.lblFutMode.Text = "Mode"
		Me.lblFutMode.TextWidthPaddingFactor = CType(1, Decimal)
		'
		'btnFutMonth
		'
		Me.btnFutMonth.AutoPopDelay = 2000
		Me.btnFutMonth.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnFutMonth.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnFutMonth.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnFutMonth.MinSize = New System.Drawing.Size(0, 0)
		Me.btnFutMonth.Name = "btnFutMonth"
		Me.btnFutMonth.Size = New System.Drawing.Size(41, 21)
		Me.btnFutMonth.Text = "Month"
		'
		'btnFutBestBidSize
		'
		Me.btnFutBestBidSize.AutoPopDelay = 2000
		Me.btnFutBestBidSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnFutBestBidSize.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnFutBestBidSize.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnFutBestBidSize.MinimumWidth = 42
		Me.btnFutBestBidSize.MinSize = New System.Drawing.Size(0, 0)
		Me.btnFutBestBidSize.Name = "btnFutBestBidSize"
		Me.btnFutBestBidSize.Size = New System.Drawing.Size(42, 21)
		Me.btnFutBestBidSize.Text = "B Size"
		'
		'btnFutBestBidPrice
		'
		Me.btnFutBestBidPrice.AutoPopDelay = 2000
		Me.btnFutBestBidPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnFutBestBidPrice.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnFutBestBidPrice.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnFutBestBidPrice.MinimumWidth = 58
		Me.btnFutBestBidPrice.MinSize = New System.Drawing.Size(0, 0)
		Me.btnFutBestBidPrice.Name = "btnFutBestBidPrice"
		Me.btnFutBestBidPrice.Size = New System.Drawing.Size(58, 21)
		Me.btnFutBestBidPrice.Text = "Bid Price"
		'
		'btnFutBestOfferPrice
		'
		Me.btnFutBestOfferPrice.AutoPopDelay = 2000
		Me.btnFutBestOfferPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnFutBestOfferPrice.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnFutBestOfferPrice.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnFutBestOfferPrice.MinimumWidth = 68
		Me.btnFutBestOfferPrice.MinSize = New System.Drawing.Size(0, 0)
		Me.btnFutBestOfferPrice.Name = "btnFutBestOfferPrice"
		Me.btnFutBestOfferPrice.Size = New System.Drawing.Size(68, 21)
		Me.btnFutBestOfferPrice.Text = "Offer Price"
		'
		'btnFutBestOfferSize
		'
		Me.btnFutBestOfferSize.AutoPopDelay = 2000
		Me.btnFutBestOfferSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnFutBestOfferSize.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnFutBestOfferSize.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnFutBestOfferSize.MinimumWidth = 44
		Me.btnFutBestOfferSize.MinSize = New System.Drawing.Size(0, 0)
		Me.btnFutBestOfferSize.Name = "btnFutBestOfferSize"
		Me.btnFutBestOfferSize.Size = New System.Drawing.Size(44, 21)
		Me.btnFutBestOfferSize.Text = "O Size"
		'
		'lblFutNetChange
		'
		Me.lblFutNetChange.AutoPopDelay = 2000
		Me.lblFutNetChange.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblFutNetChange.MinimumWidth = 53
		Me.lblFutNetChange.Name = "lblFutNetChange"
		Me.lblFutNetChange.Size = New System.Drawing.Size(53, 21)
		Me.lblFutNetChange.Text = "Net Chg"
		Me.lblFutNetChange.TextWidthPaddingFactor = CType(1, Decimal)
		'
		'lblFutSettle
		'
		Me.lblFutSettle.AutoPopDelay = 2000
		Me.lblFutSettle.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.lblFutSettle.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.lblFutSettle.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblFutSettle.Name = "lblFutSettle"
		Me.lblFutSettle.Size = New System.Drawing.Size(56, 21)
		Me.lblFutSettle.Text = "Fut Settle"
		Me.lblFutSettle.TextWidthPaddingFactor = CType(1, Decimal)
		'
		'tsOptionSheetControls
		'
		Me.tsOptionSheetControls.Anchor = System.Windows.Forms.AnchorStyles.None
		Me.tsOptionSheetControls.ClickThrough = True
		Me.tsOptionSheetControls.Dock = System.Windows.Forms.DockStyle.None
		Me.tsOptionSheetControls.EnablementSuffix = ""
		Me.tsOptionSheetControls.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsOptionSheetControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsOptionSheetControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSheetFuturesDataType, Me.btnIncreaseSheetFutures, Me.btnSheetPrice, Me.btnDecreaseSheetFutures, Me.btnVolByIncrTickUp, Me.btnCruxVolatility, Me.btnVolByIncrTickDown, Me.btnATMStraddlePrice, Me.lblDTE, Me.lblRealExpiryDate})
		Me.tsOptionSheetControls.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsOptionSheetControls.Location = New System.Drawing.Point(390, 25)
		Me.tsOptionSheetControls.Name = "tsOptionSheetControls"
		Me.tsOptionSheetControls.Padding = New System.Windows.Forms.Padding(0)
		Me.tsOptionSheetControls.Size = New System.Drawing.Size(190, 25)
		Me.tsOptionSheetControls.TabIndex = 3
		'
		'btnSheetFuturesDataType
		'
		Me.btnSheetFuturesDataType.AutoPopDelay = 2000
		Me.btnSheetFuturesDataType.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnSheetFuturesDataType.ForeColor = System.Drawing.SystemColors.ControlDark
		Me.btnSheetFuturesDataType.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnSheetFuturesDataType.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnSheetFuturesDataType.MinSize = New System.Drawing.Size(0, 0)
		Me.btnSheetFuturesDataType.Name = "btnSheetFuturesDataType"
		Me.btnSheetFuturesDataType.Size = New System.Drawing.Size(15, 21)
		Me.btnSheetFuturesDataType.Text = "TYPE"
		Me.btnSheetFuturesDataType.Visible = False
		'
		'btnIncreaseSheetFutures
		'
		Me.btnIncreaseSheetFutures.AutoPopDelay = 2000
		Me.btnIncreaseSheetFutures.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnIncreaseSheetFutures.ForeColor = System.Drawing.Color.Green
		Me.btnIncreaseSheetFutures.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnIncreaseSheetFutures.MinSize = New System.Drawing.Size(0, 0)
		Me.btnIncreaseSheetFutures.Name = "btnIncreaseSheetFutures"
		Me.btnIncreaseSheetFutures.Size = New System.Drawing.Size(21, 21)
		Me.btnIncreaseSheetFutures.Text = "r"
		Me.btnIncreaseSheetFutures.Visible = False
		'
		'btnSheetPrice
		'
		Me.btnSheetPrice.AutoPopDelay = 2000
		Me.btnSheetPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnSheetPrice.ForeColor = System.Drawing.Color.Black
		Me.btnSheetPrice.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnSheetPrice.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnSheetPrice.MinSize = New System.Drawing.Size(0, 0)
		Me.btnSheetPrice.Name = "btnSheetPrice"
		Me.btnSheetPrice.Size = New System.Drawing.Size(64, 21)
		Me.btnSheetPrice.Text = "Sheet Price"
		'
		'btnDecreaseSheetFutures
		'
		Me.btnDecreaseSheetFutures.AutoPopDelay = 2000
		Me.btnDecreaseSheetFutures.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnDecreaseSheetFutures.ForeColor = System.Drawing.Color.Red
		Me.btnDecreaseSheetFutures.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnDecreaseSheetFutures.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnDecreaseSheetFutures.MinSize = New System.Drawing.Size(0, 0)
		Me.btnDecreaseSheetFutures.Name = "btnDecreaseSheetFutures"
		Me.btnDecreaseSheetFutures.Size = New System.Drawing.Size(21, 21)
		Me.btnDecreaseSheetFutures.Text = "s"
		Me.btnDecreaseSheetFutures.Visible = False
		'
		'btnVolByIncrTickUp
		'
		Me.btnVolByIncrTickUp.AutoPopDelay = 2000
		Me.btnVolByIncrTickUp.BackColor = System.Drawing.SystemColors.Control
		Me.btnVolByIncrTickUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnVolByIncrTickUp.ForeColor = System.Drawing.Color.Green
		Me.btnVolByIncrTickUp.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnVolByIncrTickUp.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnVolByIncrTickUp.MinSize = New System.Drawing.Size(0, 0)
		Me.btnVolByIncrTickUp.Name = "btnVolByIncrTickUp"
		Me.btnVolByIncrTickUp.Size = New System.Drawing.Size(21, 21)
		Me.btnVolByIncrTickUp.Text = "U"
		'
		'btnCruxVolatility
		'
		Me.btnCruxVolatility.AutoPopDelay = 2000
		Me.btnCruxVolatility.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnCruxVolatility.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnCruxVolatility.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.btnCruxVolatility.MinSize = New System.Drawing.Size(0, 0)
		Me.btnCruxVolatility.Name = "btnCruxVolatility"
		Me.btnCruxVolatility.Size = New System.Drawing.Size(50, 21)
		Me.btnCruxVolatility.Text = "Crux Vol"
		Me.btnCruxVolatility.ToolTipText = "Press to Configure"
		'
		'btnVolByIncrTickDown
		'
		Me.btnVolByIncrTickDown.AutoPopDelay = 2000
		Me.btnVolByIncrTickDown.BackColor = System.Drawing.SystemColors.Control
		Me.btnVolByIncrTickDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.btnVolByIncrTickDown.ForeColor = System.Drawing.Color.Red
		Me.btnVolByIncrTickDown.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnVolByIncrTickDown.MinSize = New System.Drawing.Size(0, 0)
		Me.btnVolByIncrTickDown.Name = "btnVolByIncrTickDown"
		Me.btnVolByIncrTickDown.Size = New System.Drawing.Size(21, 21)
		Me.btnVolByIncrTickDown.Text = "D"
		'
		'btnATMStraddlePrice
		'
		Me.btnATMStraddlePrice.AutoPopDelay = 2000
		Me.btnATMStraddlePrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.btnATMStraddlePrice.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.btnATMStraddlePrice.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.btnATMStraddlePrice.MinSize = New System.Drawing.Size(0, 0)
		Me.btnATMStraddlePrice.Name = "btnATMStraddlePrice"
		Me.btnATMStraddlePrice.Size = New System.Drawing.Size(49, 21)
		Me.btnATMStraddlePrice.Text = "Straddle"
		Me.btnATMStraddlePrice.Visible = False
		'
		'lblDTE
		'
		Me.lblDTE.AutoPopDelay = 2000
		Me.lblDTE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.lblDTE.Enabled = False
		Me.lblDTE.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.lblDTE.Margin = New System.Windows.Forms.Padding(0, 2, 3, 2)
		Me.lblDTE.Name = "lblDTE"
		Me.lblDTE.Size = New System.Drawing.Size(26, 21)
		Me.lblDTE.Text = "DTE"
		Me.lblDTE.TextWidthPaddingFactor = CType(1, Decimal)
		'
		'lblRealExpiryDate
		'
		Me.lblRealExpiryDate.AutoPopDelay = 2000
		Me.lblRealExpiryDate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.lblRealExpiryDate.ForeColor = System.Drawing.SystemColors.ControlDark
		Me.lblRealExpiryDate.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.lblRealExpiryDate.Margin = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.lblRealExpiryDate.Name = "lblRealExpiryDate"
		Me.lblRealExpiryDate.Size = New System.Drawing.Size(42, 21)
		Me.lblRealExpiryDate.Text = "Orders"
		Me.lblRealExpiryDate.TextWidthPaddingFactor = CType(1, Decimal)
		Me.lblRealExpiryDate.Visible = False
		'
		'ttTips
		'
		Me.ttTips.AutoPopDelay = 2000
		Me.ttTips.BackColor = System.Drawing.Color.Red
		Me.ttTips.ForeColor = System.Drawing.Color.White
		Me.ttTips.InitialDelay = 500
		Me.ttTips.OwnerDraw = True
		Me.ttTips.ReshowDelay = 4000
		'
		'OptionSheetGrid
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.OptionsGrid)
		Me.Controls.Add(Me.flpToolstripPanel)
		Me.ForeColor = System.Drawing.Color.Black
		Me.Name = "OptionSheetGrid"
		Me.Size = New System.Drawing.Size(684, 302)
		Me.flpToolstripPanel.ResumeLayout(False)
		Me.flpToolstripPanel.PerformLayout()
		Me.tsControls.ResumeLayout(False)
		Me.tsControls.PerformLayout()
		Me.tsFutures.ResumeLayout(False)
		Me.tsFutures.PerformLayout()
		Me.tsOptionSheetControls.ResumeLayout(False)
		Me.tsOptionSheetControls.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
#End Region
End Class
End Namespace
