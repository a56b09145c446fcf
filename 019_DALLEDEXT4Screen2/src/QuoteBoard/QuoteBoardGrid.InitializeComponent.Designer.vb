Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Configuration
Imports DALLEDEX.T4Screen2.Configuration.Settings
Imports DALLEDEX.APIPlus.Keys

Namespace QuoteBoard
Partial Public Class QuoteBoardGrid
	Inherits ctlCoreBase
	Implements IConfigHost, ISettings

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuTradeMarket = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuMarketProfile = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuSpreadMatrix = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuMarketHistory = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuOptionBoard = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuOptionBoard2 = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuAddRemoveSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuAdd = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRemove = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRemoveDups = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuGroupingSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuSendToSolver = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRFQ = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuOptionsSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuCreateGroup = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuGroupThisRow = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuGroupExchange = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuGroupContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuGroupExpiry = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRenameGroup = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRemoveGroups = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuDDERTDSeperator = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuCopyDDERTDLink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuCopyMarketDepthRTDLink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuPositionSeperator = New System.Windows.Forms.ToolStripSeparator()
		Me.mnuFlatten = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuReversePosition = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuPullOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRelatedSeparator = New System.Windows.Forms.ToolStripSeparator()
		Me.cmsTabs = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.mnuRename = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.mnuRemoveTab = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
		Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
		Me.tmrUpdateSubscriptions = New System.Windows.Forms.Timer(Me.components)
		Me.msStrategySpreadMatrixMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.pnlGrid = New System.Windows.Forms.Panel()
		Me.pgMarkets = New DALLEDEX.T4Screen2.PerfGrid()
		Me.pnlTicket = New System.Windows.Forms.Panel()
		Me.pnlTicketControl = New System.Windows.Forms.Panel()
		Me.numVol = New DALLEDEX.T4Screen2.NumPicker2()
		Me.numPrice = New DALLEDEX.T4Screen2.NumPicker2()
		Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
		Me.bbSubmit = New DALLEDEX.APIPlus.BetterButton2()
		Me.acctSearch = New DALLEDEX.APIPlus.ListSearch()
		Me.cboAccount = New DALLEDEX.APIPlus.BetterCombo2()
		Me.lblAccount = New DALLEDEX.APIPlus.BetterLabel2()
		Me.lblLimit = New DALLEDEX.APIPlus.BetterLabel2()
		Me.lblVol = New DALLEDEX.APIPlus.BetterLabel2()
		Me.bbTicket = New DALLEDEX.APIPlus.BetterButton2()
		Me.lblMarket = New DALLEDEX.APIPlus.BetterLabel2()
		Me.picFocus = New System.Windows.Forms.PictureBox()
		Me.aaAltAccountPicker = New DALLEDEX.T4Screen2.AltAccount()
		Me.bcbGTC = New DALLEDEX.APIPlus.BetterCheckboxButton2()
		Me.bcbQueued = New DALLEDEX.APIPlus.BetterCheckboxButton2()
		Me.pnlHeader = New System.Windows.Forms.Panel()
		Me.tsTabs = New DALLEDEX.APIPlus.ToolStripEX()
		Me.tsbAddTab = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
		Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.tsbWindowInfoShare = New DALLEDEX.T4Screen2.ToolStripWindowInfoShareButton()
		Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
		Me.tsbNew = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.tsmfMarketFilter = New DALLEDEX.T4Screen2.ToolStripMarketFilterButton()
		Me.tscbLock = New DALLEDEX.APIPlus.ToolStripCheckButton()
		Me.tsbDDERTD = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.tsbComparisonChart = New DALLEDEX.APIPlus.ToolStripBetterButton()
		Me.Splitter1 = New DALLEDEX.APIPlus.ThemeSplitter()
		Me.pnlChart = New System.Windows.Forms.Panel()
		Me.QuoteBoardChart1 = New DALLEDEX.T4Screen2.QuoteBoardChart()
		Me.mnuContext.SuspendLayout()
		Me.cmsTabs.SuspendLayout()
		Me.pnlGrid.SuspendLayout()
		Me.pnlTicket.SuspendLayout()
		Me.pnlTicketControl.SuspendLayout()
		CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.pnlHeader.SuspendLayout()
		Me.tsTabs.SuspendLayout()
		Me.tsTools.SuspendLayout()
		Me.pnlChart.SuspendLayout()
		Me.SuspendLayout()
		'
		'mnuContext
		'
		Me.mnuContext.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeMarket, Me.mnuChart, Me.mnuMarketProfile, Me.mnuSpreadMatrix, Me.mnuMarketHistory, Me.mnuOptionBoard, Me.mnuOptionBoard2, Me.mnuAddRemoveSeparator, Me.mnuAdd, Me.mnuRemove, Me.mnuRemoveDups, Me.mnuGroupingSeparator, Me.mnuSendToSolver, Me.mnuRFQ, Me.mnuOptionsSeparator, Me.mnuCreateGroup, Me.mnuRenameGroup, Me.mnuRemoveGroups, Me.mnuDDERTDSeperator, Me.mnuCopyDDERTDLink, Me.mnuCopyMarketDepthRTDLink, Me.mnuPositionSeperator, Me.mnuFlatten, Me.mnuReversePosition, Me.mnuPullOrders, Me.mnuRelatedSeparator})
		Me.mnuContext.Name = "mnuContext"
		Me.mnuContext.ShowImageMargin = False
		Me.mnuContext.Size = New System.Drawing.Size(289, 640)
		'
		'mnuTradeMarket
		'
		Me.mnuTradeMarket.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuTradeMarket.Name = "mnuTradeMarket"
		Me.mnuTradeMarket.Size = New System.Drawing.Size(288, 30)
		Me.mnuTradeMarket.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuTradeMarket.Text = "Trade Contract..."
		'
		'mnuChart
		'
		Me.mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuChart.Name = "mnuChart"
		Me.mnuChart.Size = New System.Drawing.Size(288, 30)
		Me.mnuChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuChart.Text = "Chart..."
		'
		'mnuMarketProfile
		'
		Me.mnuMarketProfile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuMarketProfile.Name = "mnuMarketProfile"
		Me.mnuMarketProfile.Size = New System.Drawing.Size(288, 30)
		Me.mnuMarketProfile.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuMarketProfile.Text = "Market Profile..."
		'
		'mnuSpreadMatrix
		'
		Me.mnuSpreadMatrix.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuSpreadMatrix.Name = "mnuSpreadMatrix"
		Me.mnuSpreadMatrix.Size = New System.Drawing.Size(288, 30)
		Me.mnuSpreadMatrix.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuSpreadMatrix.Text = "Spread Matrix..."
		'
		'mnuMarketHistory
		'
		Me.mnuMarketHistory.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuMarketHistory.Name = "mnuMarketHistory"
		Me.mnuMarketHistory.Size = New System.Drawing.Size(288, 30)
		Me.mnuMarketHistory.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuMarketHistory.Text = "Market History..."
		'
		'mnuOptionBoard
		'
		Me.mnuOptionBoard.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuOptionBoard.Name = "mnuOptionBoard"
		Me.mnuOptionBoard.Size = New System.Drawing.Size(288, 30)
		Me.mnuOptionBoard.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuOptionBoard.Text = "Option Strategy Board..."
		'
		'mnuOptionBoard2
		'
		Me.mnuOptionBoard2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuOptionBoard2.Name = "mnuOptionBoard2"
		Me.mnuOptionBoard2.Size = New System.Drawing.Size(288, 30)
		Me.mnuOptionBoard2.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuOptionBoard2.Text = "Option Board..."
		'
		'mnuAddRemoveSeparator
		'
		Me.mnuAddRemoveSeparator.Name = "mnuAddRemoveSeparator"
		Me.mnuAddRemoveSeparator.Size = New System.Drawing.Size(285, 6)
		'
		'mnuAdd
		'
		Me.mnuAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuAdd.Name = "mnuAdd"
		Me.mnuAdd.Size = New System.Drawing.Size(288, 30)
		Me.mnuAdd.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuAdd.Text = "Add Next..."
		'
		'mnuRemove
		'
		Me.mnuRemove.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRemove.Name = "mnuRemove"
		Me.mnuRemove.Size = New System.Drawing.Size(288, 30)
		Me.mnuRemove.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRemove.Text = "Remove..."
		'
		'mnuRemoveDups
		'
		Me.mnuRemoveDups.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRemoveDups.Name = "mnuRemoveDups"
		Me.mnuRemoveDups.Size = New System.Drawing.Size(288, 30)
		Me.mnuRemoveDups.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRemoveDups.Text = "Remove Duplicates..."
		'
		'mnuGroupingSeparator
		'
		Me.mnuGroupingSeparator.Name = "mnuGroupingSeparator"
		Me.mnuGroupingSeparator.Size = New System.Drawing.Size(285, 6)
		'
		'mnuSendToSolver
		'
		Me.mnuSendToSolver.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuSendToSolver.Name = "mnuSendToSolver"
		Me.mnuSendToSolver.Size = New System.Drawing.Size(288, 30)
		Me.mnuSendToSolver.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuSendToSolver.Text = "Send to Solver"
		'
		'mnuRFQ
		'
		Me.mnuRFQ.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRFQ.Name = "mnuRFQ"
		Me.mnuRFQ.Size = New System.Drawing.Size(288, 30)
		Me.mnuRFQ.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRFQ.Text = "RFQ"
		'
		'mnuOptionsSeparator
		'
		Me.mnuOptionsSeparator.Name = "mnuOptionsSeparator"
		Me.mnuOptionsSeparator.Size = New System.Drawing.Size(285, 6)
		'
		'mnuCreateGroup
		'
		Me.mnuCreateGroup.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGroupThisRow, Me.mnuGroupExchange, Me.mnuGroupContract, Me.mnuGroupExpiry})
		Me.mnuCreateGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuCreateGroup.Name = "mnuCreateGroup"
		Me.mnuCreateGroup.Size = New System.Drawing.Size(288, 30)
		Me.mnuCreateGroup.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuCreateGroup.Text = "Create Group(s)"
		'
		'mnuGroupThisRow
		'
		Me.mnuGroupThisRow.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuGroupThisRow.Name = "mnuGroupThisRow"
		Me.mnuGroupThisRow.Size = New System.Drawing.Size(197, 30)
		Me.mnuGroupThisRow.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuGroupThisRow.Text = "For This Row"
		'
		'mnuGroupExchange
		'
		Me.mnuGroupExchange.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuGroupExchange.Name = "mnuGroupExchange"
		Me.mnuGroupExchange.Size = New System.Drawing.Size(197, 30)
		Me.mnuGroupExchange.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuGroupExchange.Text = "By Exchange"
		'
		'mnuGroupContract
		'
		Me.mnuGroupContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuGroupContract.Name = "mnuGroupContract"
		Me.mnuGroupContract.Size = New System.Drawing.Size(197, 30)
		Me.mnuGroupContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuGroupContract.Text = "By Contract"
		'
		'mnuGroupExpiry
		'
		Me.mnuGroupExpiry.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuGroupExpiry.Name = "mnuGroupExpiry"
		Me.mnuGroupExpiry.Size = New System.Drawing.Size(197, 30)
		Me.mnuGroupExpiry.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuGroupExpiry.Text = "By Expiry"
		'
		'mnuRenameGroup
		'
		Me.mnuRenameGroup.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRenameGroup.Name = "mnuRenameGroup"
		Me.mnuRenameGroup.Size = New System.Drawing.Size(288, 30)
		Me.mnuRenameGroup.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRenameGroup.Text = "Edit Group"
		'
		'mnuRemoveGroups
		'
		Me.mnuRemoveGroups.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRemoveGroups.Name = "mnuRemoveGroups"
		Me.mnuRemoveGroups.Size = New System.Drawing.Size(288, 30)
		Me.mnuRemoveGroups.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRemoveGroups.Text = "Clear Groups"
		'
		'mnuDDERTDSeperator
		'
		Me.mnuDDERTDSeperator.Name = "mnuDDERTDSeperator"
		Me.mnuDDERTDSeperator.Size = New System.Drawing.Size(285, 6)
		'
		'mnuCopyDDERTDLink
		'
		Me.mnuCopyDDERTDLink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuCopyDDERTDLink.Name = "mnuCopyDDERTDLink"
		Me.mnuCopyDDERTDLink.Size = New System.Drawing.Size(288, 30)
		Me.mnuCopyDDERTDLink.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuCopyDDERTDLink.Text = "Copy DDE Link"
		'
		'mnuCopyMarketDepthRTDLink
		'
		Me.mnuCopyMarketDepthRTDLink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuCopyMarketDepthRTDLink.Name = "mnuCopyMarketDepthRTDLink"
		Me.mnuCopyMarketDepthRTDLink.Size = New System.Drawing.Size(288, 30)
		Me.mnuCopyMarketDepthRTDLink.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuCopyMarketDepthRTDLink.Text = "Copy Market Depth RTD Link"
		'
		'mnuPositionSeperator
		'
		Me.mnuPositionSeperator.Name = "mnuPositionSeperator"
		Me.mnuPositionSeperator.Size = New System.Drawing.Size(285, 6)
		'
		'mnuFlatten
		'
		Me.mnuFlatten.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuFlatten.Name = "mnuFlatten"
		Me.mnuFlatten.Size = New System.Drawing.Size(288, 30)
		Me.mnuFlatten.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuFlatten.Text = "Flatten Position"
		'
		'mnuReversePosition
		'
		Me.mnuReversePosition.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuReversePosition.Name = "mnuReversePosition"
		Me.mnuReversePosition.Size = New System.Drawing.Size(288, 30)
		Me.mnuReversePosition.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuReversePosition.Text = "Reverse Position"
		'
		'mnuPullOrders
		'
		Me.mnuPullOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuPullOrders.Name = "mnuPullOrders"
		Me.mnuPullOrders.Size = New System.Drawing.Size(288, 30)
		Me.mnuPullOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuPullOrders.Text = "Pull Orders"
		'
		'mnuRelatedSeparator
		'
		Me.mnuRelatedSeparator.Name = "mnuRelatedSeparator"
		Me.mnuRelatedSeparator.Size = New System.Drawing.Size(285, 6)
		'
		'cmsTabs
		'
		Me.cmsTabs.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.cmsTabs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRename, Me.mnuRemoveTab})
		Me.cmsTabs.Name = "cmsTabs"
		Me.cmsTabs.ShowImageMargin = False
		Me.cmsTabs.Size = New System.Drawing.Size(124, 64)
		'
		'mnuRename
		'
		Me.mnuRename.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuRename.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRename.Name = "mnuRename"
		Me.mnuRename.Size = New System.Drawing.Size(123, 30)
		Me.mnuRename.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRename.Text = "Rename"
		Me.mnuRename.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'mnuRemoveTab
		'
		Me.mnuRemoveTab.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
		Me.mnuRemoveTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.mnuRemoveTab.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.mnuRemoveTab.Name = "mnuRemoveTab"
		Me.mnuRemoveTab.Size = New System.Drawing.Size(123, 30)
		Me.mnuRemoveTab.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.mnuRemoveTab.Text = "Remove"
		Me.mnuRemoveTab.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'ttTips
		'
		Me.ttTips.AutoPopDelay = 2000
		Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
		Me.ttTips.InitialDelay = 500
		Me.ttTips.ReshowDelay = 4000
		'
		'tmrUpdateSubscriptions
		'
		'
		'msStrategySpreadMatrixMenuStrip
		'
		Me.msStrategySpreadMatrixMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.msStrategySpreadMatrixMenuStrip.Name = "msStrategySpreadMatrixMenuStrip"
		Me.msStrategySpreadMatrixMenuStrip.ShowImageMargin = False
		Me.msStrategySpreadMatrixMenuStrip.Size = New System.Drawing.Size(36, 4)
		'
		'pnlGrid
		'
		Me.pnlGrid.Controls.Add(Me.pgMarkets)
		Me.pnlGrid.Controls.Add(Me.pnlTicket)
		Me.pnlGrid.Controls.Add(Me.picFocus)
		Me.pnlGrid.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlGrid.Location = New System.Drawing.Point(0, 20)
		Me.pnlGrid.Name = "pnlGrid"
		Me.pnlGrid.Size = New System.Drawing.Size(1026, 361)
		Me.pnlGrid.TabIndex = 21
		'
		'pgMarkets
		'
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
		Me.pgMarkets.DefaultRowHeight = 17
		Me.pgMarkets.DisplaySortGlyphs = True
		Me.pgMarkets.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pgMarkets.EditMode = DALLEDEX.T4Grid.EditMode.None
		Me.pgMarkets.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus
		Me.pgMarkets.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
		Me.pgMarkets.GridlineColor = System.Drawing.Color.DarkGray
		Me.pgMarkets.GridLines = DALLEDEX.T4Grid.GridLines.Both
		Me.pgMarkets.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
		Me.pgMarkets.GroupMode = DALLEDEX.T4Grid.GroupMode.ExplorerMode
		Me.pgMarkets.GroupRowHeight = 17
		Me.pgMarkets.GroupRowPrefix = ""
		Me.pgMarkets.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.All
		Me.pgMarkets.IndentGroups = True
		Me.pgMarkets.LimitRows = False
		Me.pgMarkets.Location = New System.Drawing.Point(0, 0)
		Me.pgMarkets.ManualSort = False
		Me.pgMarkets.Name = "pgMarkets"
		Me.pgMarkets.PruneMethod = DALLEDEX.T4Grid.PruneMethod.RemoveIfEmpty
		Me.pgMarkets.RowHeaderVisisble = False
		Me.pgMarkets.RowHeaderWidth = 14
		Me.pgMarkets.RowIDDataIndex = -1
		Me.pgMarkets.RowLimit = 0
		Me.pgMarkets.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Classic
		Me.pgMarkets.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleCell
		Me.pgMarkets.SelectOnRightButton = True
		Me.pgMarkets.ShowColumnHeaderTips = False
		Me.pgMarkets.Size = New System.Drawing.Size(1026, 296)
		Me.pgMarkets.TabIndex = 20
		Me.pgMarkets.TabStop = False
		Me.pgMarkets.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlus
		Me.pgMarkets.VisibleRowLimit = -1
		Me.pgMarkets.WheelScrollRows = 3
		Me.pgMarkets.WrapColumnFocus = True
		Me.pgMarkets.WrapRowFocus = False
		'
		'pnlTicket
		'
		Me.pnlTicket.Controls.Add(Me.pnlTicketControl)
		Me.pnlTicket.Controls.Add(Me.lblMarket)
		Me.pnlTicket.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.pnlTicket.Enabled = False
		Me.pnlTicket.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.pnlTicket.Location = New System.Drawing.Point(0, 296)
		Me.pnlTicket.Name = "pnlTicket"
		Me.pnlTicket.Size = New System.Drawing.Size(1026, 65)
		Me.pnlTicket.TabIndex = 19
		Me.pnlTicket.Visible = False
		'
		'pnlTicketControl
		'
		Me.pnlTicketControl.Controls.Add(Me.numVol)
		Me.pnlTicketControl.Controls.Add(Me.numPrice)
		Me.pnlTicketControl.Controls.Add(Me.bbCancel)
		Me.pnlTicketControl.Controls.Add(Me.bbSubmit)
		Me.pnlTicketControl.Controls.Add(Me.acctSearch)
		Me.pnlTicketControl.Controls.Add(Me.cboAccount)
		Me.pnlTicketControl.Controls.Add(Me.lblAccount)
		Me.pnlTicketControl.Controls.Add(Me.lblLimit)
		Me.pnlTicketControl.Controls.Add(Me.lblVol)
		Me.pnlTicketControl.Controls.Add(Me.bbTicket)
		Me.pnlTicketControl.Dock = System.Windows.Forms.DockStyle.Fill
		Me.pnlTicketControl.Location = New System.Drawing.Point(0, 32)
		Me.pnlTicketControl.Name = "pnlTicketControl"
		Me.pnlTicketControl.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
		Me.pnlTicketControl.Size = New System.Drawing.Size(1026, 33)
		Me.pnlTicketControl.TabIndex = 0
		'
		'numVol
		'
		Me.numVol.BackColor = System.Drawing.SystemColors.Control
		Me.numVol.BackColorDynamic = System.Drawing.Color.Empty
		Me.numVol.BorderColor = System.Drawing.Color.Black
		Me.numVol.BorderWidth = 1
		Me.numVol.DropDownBackColor = System.Drawing.SystemColors.Control
		Me.numVol.DropDownForeColor = System.Drawing.Color.Black
		Me.numVol.EditorBackColor = System.Drawing.Color.White
		Me.numVol.EditorForeColor = System.Drawing.Color.Black
		Me.numVol.EnableDropDown = True
		Me.numVol.ForeColor = System.Drawing.Color.Black
		Me.numVol.HighlightOnFocus = False
		Me.numVol.Location = New System.Drawing.Point(102, 5)
		Me.numVol.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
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
		Me.numVol.Size = New System.Drawing.Size(127, 35)
		Me.numVol.TabIndex = 0
		Me.numVol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.numVol.TextFieldWidth = 89
		Me.numVol.UnroundedPrice = False
		Me.numVol.Value = New Decimal(New Integer() {0, 0, 0, 0})
		'
		'numPrice
		'
		Me.numPrice.BackColor = System.Drawing.SystemColors.Control
		Me.numPrice.BackColorDynamic = System.Drawing.Color.Empty
		Me.numPrice.BorderColor = System.Drawing.Color.Black
		Me.numPrice.BorderWidth = 1
		Me.numPrice.DropDownBackColor = System.Drawing.SystemColors.Control
		Me.numPrice.DropDownForeColor = System.Drawing.Color.Black
		Me.numPrice.EditorBackColor = System.Drawing.Color.White
		Me.numPrice.EditorForeColor = System.Drawing.Color.Black
		Me.numPrice.EnableDropDown = True
		Me.numPrice.ForeColor = System.Drawing.Color.Black
		Me.numPrice.HighlightOnFocus = False
		Me.numPrice.Location = New System.Drawing.Point(295, 5)
		Me.numPrice.Margin = New System.Windows.Forms.Padding(3, 0, 3, 3)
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
		Me.numPrice.Size = New System.Drawing.Size(127, 35)
		Me.numPrice.TabIndex = 1
		Me.numPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.numPrice.TextFieldWidth = 89
		Me.numPrice.UnroundedPrice = False
		Me.numPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
		'
		'bbCancel
		'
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
		Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.bbCancel.ImageIndex = 0
		Me.bbCancel.Location = New System.Drawing.Point(757, 3)
		Me.bbCancel.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
		Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbCancel.Name = "bbCancel"
		Me.bbCancel.OverrideGlobalFlatStyle = True
		Me.bbCancel.Size = New System.Drawing.Size(80, 29)
		Me.bbCancel.TabIndex = 5
		Me.bbCancel.TabStop = False
		Me.bbCancel.TargetReplaceColor = False
		Me.bbCancel.Text = "Cancel"
		Me.bbCancel.ToolTipText = Nothing
		'
		'bbSubmit
		'
		Me.bbSubmit.BackColorDynamic = System.Drawing.Color.Empty
		Me.bbSubmit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bbSubmit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bbSubmit.CheckedBackColor = System.Drawing.SystemColors.Control
		Me.bbSubmit.CheckedForeColor = System.Drawing.Color.Black
		Me.bbSubmit.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bbSubmit.FlatAppearance.BorderSize = 0
		Me.bbSubmit.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bbSubmit.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbSubmit.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbSubmit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bbSubmit.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.bbSubmit.ImageIndex = 0
		Me.bbSubmit.Location = New System.Drawing.Point(671, 3)
		Me.bbSubmit.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
		Me.bbSubmit.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbSubmit.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbSubmit.Name = "bbSubmit"
		Me.bbSubmit.OverrideGlobalFlatStyle = True
		Me.bbSubmit.Size = New System.Drawing.Size(80, 29)
		Me.bbSubmit.TabIndex = 4
		Me.bbSubmit.TabStop = False
		Me.bbSubmit.TargetReplaceColor = False
		Me.bbSubmit.Text = "Submit"
		Me.bbSubmit.ToolTipText = Nothing
		'
		'acctSearch
		'
		Me.acctSearch.BackColorDynamic = System.Drawing.Color.Empty
		Me.acctSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.acctSearch.CheckedBackColor = System.Drawing.SystemColors.Control
		Me.acctSearch.CheckedForeColor = System.Drawing.Color.Black
		Me.acctSearch.Config = Nothing
		Me.acctSearch.FlatAppearance.BorderSize = 0
		Me.acctSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.acctSearch.ItemGroupDescription = "All"
		Me.acctSearch.Location = New System.Drawing.Point(637, 3)
		Me.acctSearch.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
		Me.acctSearch.MinimumSize = New System.Drawing.Size(18, 29)
		Me.acctSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.acctSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.acctSearch.Name = "acctSearch"
		Me.acctSearch.OverrideGlobalFlatStyle = True
		Me.acctSearch.Size = New System.Drawing.Size(18, 29)
		Me.acctSearch.TabIndex = 11
		Me.acctSearch.TargetReplaceColor = False
		Me.acctSearch.ToolTipText = Nothing
		Me.acctSearch.UseVisualStyleBackColor = True
		'
		'cboAccount
		'
		Me.cboAccount.BorderColor = System.Drawing.Color.Gray
		Me.cboAccount.DropDownBackColor = System.Drawing.SystemColors.Window
		Me.cboAccount.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
		Me.cboAccount.DropDownDownBackColor = System.Drawing.SystemColors.Window
		Me.cboAccount.DropDownForeColor = System.Drawing.SystemColors.WindowText
		Me.cboAccount.DropDownOverBackColor = System.Drawing.SystemColors.Window
		Me.cboAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.cboAccount.Font = New System.Drawing.Font("Arial", 13.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cboAccount.ForeColor = System.Drawing.Color.Black
		Me.cboAccount.ItemHeight = 31
		Me.cboAccount.Location = New System.Drawing.Point(486, 3)
		Me.cboAccount.Margin = New System.Windows.Forms.Padding(0)
		Me.cboAccount.MaxDropDownItems = 10
		Me.cboAccount.MaxLength = 20
		Me.cboAccount.Name = "cboAccount"
		Me.cboAccount.OverrideGlobalFlatStyle = True
		Me.cboAccount.Size = New System.Drawing.Size(151, 39)
		Me.cboAccount.TabIndex = 2
		'
		'lblAccount
		'
		Me.lblAccount.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.lblAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.lblAccount.Location = New System.Drawing.Point(430, 3)
		Me.lblAccount.Margin = New System.Windows.Forms.Padding(0)
		Me.lblAccount.Name = "lblAccount"
		Me.lblAccount.OverrideGlobalFlatStyle = True
		Me.lblAccount.Size = New System.Drawing.Size(51, 29)
		Me.lblAccount.TabIndex = 2
		Me.lblAccount.Text = "Acct:"
		Me.lblAccount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'lblLimit
		'
		Me.lblLimit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.lblLimit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.lblLimit.Location = New System.Drawing.Point(240, 3)
		Me.lblLimit.Margin = New System.Windows.Forms.Padding(0)
		Me.lblLimit.Name = "lblLimit"
		Me.lblLimit.OverrideGlobalFlatStyle = True
		Me.lblLimit.Size = New System.Drawing.Size(56, 29)
		Me.lblLimit.TabIndex = 1
		Me.lblLimit.Text = "Limit:"
		Me.lblLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'lblVol
		'
		Me.lblVol.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.lblVol.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.lblVol.Location = New System.Drawing.Point(60, 3)
		Me.lblVol.Margin = New System.Windows.Forms.Padding(0)
		Me.lblVol.Name = "lblVol"
		Me.lblVol.OverrideGlobalFlatStyle = True
		Me.lblVol.Size = New System.Drawing.Size(44, 29)
		Me.lblVol.TabIndex = 0
		Me.lblVol.Text = "Vol:"
		Me.lblVol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'bbTicket
		'
		Me.bbTicket.BackColorDynamic = System.Drawing.Color.Empty
		Me.bbTicket.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bbTicket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bbTicket.CheckedBackColor = System.Drawing.SystemColors.Control
		Me.bbTicket.CheckedForeColor = System.Drawing.Color.Black
		Me.bbTicket.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bbTicket.FlatAppearance.BorderSize = 0
		Me.bbTicket.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bbTicket.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbTicket.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbTicket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bbTicket.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.bbTicket.ImageIndex = 0
		Me.bbTicket.Location = New System.Drawing.Point(2, 2)
		Me.bbTicket.Margin = New System.Windows.Forms.Padding(4, 0, 0, 0)
		Me.bbTicket.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bbTicket.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bbTicket.Name = "bbTicket"
		Me.bbTicket.OverrideGlobalFlatStyle = True
		Me.bbTicket.Size = New System.Drawing.Size(48, 29)
		Me.bbTicket.TabIndex = 6
		Me.bbTicket.TabStop = False
		Me.bbTicket.TargetReplaceColor = False
		Me.bbTicket.Text = "TKT"
		Me.bbTicket.ToolTipText = Nothing
		'
		'lblMarket
		'
		Me.lblMarket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.lblMarket.Dock = System.Windows.Forms.DockStyle.Top
		Me.lblMarket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.lblMarket.Location = New System.Drawing.Point(0, 0)
		Me.lblMarket.Margin = New System.Windows.Forms.Padding(0)
		Me.lblMarket.Name = "lblMarket"
		Me.lblMarket.OverrideGlobalFlatStyle = True
		Me.lblMarket.Size = New System.Drawing.Size(1026, 32)
		Me.lblMarket.TabIndex = 10
		Me.lblMarket.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'picFocus
		'
		Me.picFocus.Location = New System.Drawing.Point(0, 0)
		Me.picFocus.Name = "picFocus"
		Me.picFocus.Size = New System.Drawing.Size(12, 20)
		Me.picFocus.TabIndex = 15
		Me.picFocus.TabStop = False
		'
		'aaAltAccountPicker
		'
		Me.aaAltAccountPicker.BackColor = System.Drawing.SystemColors.Control
		Me.aaAltAccountPicker.Dock = System.Windows.Forms.DockStyle.Left
		Me.aaAltAccountPicker.ForeColor = System.Drawing.Color.Black
		Me.aaAltAccountPicker.Location = New System.Drawing.Point(287, 0)
		Me.aaAltAccountPicker.Margin = New System.Windows.Forms.Padding(0)
		Me.aaAltAccountPicker.Name = "aaAltAccountPicker"
		Me.aaAltAccountPicker.Size = New System.Drawing.Size(225, 20)
		Me.aaAltAccountPicker.TabIndex = 45
		Me.aaAltAccountPicker.TabStop = False
		Me.aaAltAccountPicker.TradingEnabled = False
		Me.aaAltAccountPicker.Visible = False
		'
		'bcbGTC
		'
		Me.bcbGTC.Appearance = System.Windows.Forms.Appearance.Button
		Me.bcbGTC.BackColorDynamic = System.Drawing.Color.Empty
		Me.bcbGTC.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bcbGTC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bcbGTC.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bcbGTC.CheckedForeColor = System.Drawing.SystemColors.ControlText
		Me.bcbGTC.DynamicImageMode = DALLEDEX.APIPlus.DynamicImageMode.None
		Me.bcbGTC.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bcbGTC.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bcbGTC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bcbGTC.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bcbGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bcbGTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.bcbGTC.Location = New System.Drawing.Point(624, -16)
		Me.bcbGTC.Margin = New System.Windows.Forms.Padding(0)
		Me.bcbGTC.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bcbGTC.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bcbGTC.Name = "bcbGTC"
		Me.bcbGTC.OverrideGlobalFlatStyle = True
		Me.bcbGTC.Size = New System.Drawing.Size(24, 29)
		Me.bcbGTC.TabIndex = 33
		Me.bcbGTC.TabStop = False
		Me.bcbGTC.TargetReplaceColor = False
		Me.bcbGTC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.bcbGTC.TextChecked = Nothing
		'
		'bcbQueued
		'
		Me.bcbQueued.Appearance = System.Windows.Forms.Appearance.Button
		Me.bcbQueued.BackColorDynamic = System.Drawing.Color.Empty
		Me.bcbQueued.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bcbQueued.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		Me.bcbQueued.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		Me.bcbQueued.CheckedForeColor = System.Drawing.SystemColors.ControlText
		Me.bcbQueued.DynamicImageMode = DALLEDEX.APIPlus.DynamicImageMode.None
		Me.bcbQueued.FlatAppearance.BorderColor = System.Drawing.Color.Gray
		Me.bcbQueued.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		Me.bcbQueued.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bcbQueued.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bcbQueued.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.bcbQueued.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.bcbQueued.Location = New System.Drawing.Point(600, -16)
		Me.bcbQueued.Margin = New System.Windows.Forms.Padding(0)
		Me.bcbQueued.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		Me.bcbQueued.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		Me.bcbQueued.Name = "bcbQueued"
		Me.bcbQueued.OverrideGlobalFlatStyle = True
		Me.bcbQueued.Size = New System.Drawing.Size(24, 29)
		Me.bcbQueued.TabIndex = 34
		Me.bcbQueued.TabStop = False
		Me.bcbQueued.TargetReplaceColor = False
		Me.bcbQueued.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.bcbQueued.TextChecked = Nothing
		'
		'pnlHeader
		'
		Me.pnlHeader.Controls.Add(Me.tsTabs)
		Me.pnlHeader.Controls.Add(Me.aaAltAccountPicker)
		Me.pnlHeader.Controls.Add(Me.tsTools)
		Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
		Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
		Me.pnlHeader.Margin = New System.Windows.Forms.Padding(0)
		Me.pnlHeader.Name = "pnlHeader"
		Me.pnlHeader.Size = New System.Drawing.Size(1026, 20)
		Me.pnlHeader.TabIndex = 17
		'
		'tsTabs
		'
		Me.tsTabs.BackColor = System.Drawing.SystemColors.Control
		Me.tsTabs.CanOverflow = False
		Me.tsTabs.ClickThrough = True
		Me.tsTabs.ContextMenuStrip = Me.cmsTabs
		Me.tsTabs.EnablementSuffix = ""
		Me.tsTabs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!)
		Me.tsTabs.GripMargin = New System.Windows.Forms.Padding(0)
		Me.tsTabs.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsTabs.ImageScalingSize = New System.Drawing.Size(24, 24)
		Me.tsTabs.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbAddTab})
		Me.tsTabs.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsTabs.Location = New System.Drawing.Point(512, 0)
		Me.tsTabs.Name = "tsTabs"
		Me.tsTabs.Padding = New System.Windows.Forms.Padding(0)
		Me.tsTabs.Size = New System.Drawing.Size(514, 25)
		Me.tsTabs.TabIndex = 41
		'
		'tsbAddTab
		'
		Me.tsbAddTab.AutoPopDelay = 2000
		Me.tsbAddTab.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.tsbAddTab.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
		Me.tsbAddTab.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsbAddTab.Margin = New System.Windows.Forms.Padding(10, 0, 0, 0)
		Me.tsbAddTab.MinSize = New System.Drawing.Size(0, 0)
		Me.tsbAddTab.Name = "tsbAddTab"
		Me.tsbAddTab.Size = New System.Drawing.Size(36, 25)
		Me.tsbAddTab.Text = "Add"
		'
		'tsTools
		'
		Me.tsTools.ClickThrough = True
		Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
		Me.tsTools.EnablementSuffix = ""
		Me.tsTools.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
		Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
		Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tsbWindowInfoShare, Me.tssbTools, Me.tsbNew, Me.tsmfMarketFilter, Me.tscbLock, Me.tsbDDERTD, Me.tsbComparisonChart})
		Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
		Me.tsTools.Location = New System.Drawing.Point(0, 0)
		Me.tsTools.Name = "tsTools"
		Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
		Me.tsTools.Size = New System.Drawing.Size(287, 20)
		Me.tsTools.TabIndex = 43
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
		'tsbWindowInfoShare
		'
		Me.tsbWindowInfoShare.AutoPopDelay = 2000
		Me.tsbWindowInfoShare.AutoSize = False
		Me.tsbWindowInfoShare.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.tsbWindowInfoShare.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tsbWindowInfoShare.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsbWindowInfoShare.Margin = New System.Windows.Forms.Padding(0)
		Me.tsbWindowInfoShare.MinSize = New System.Drawing.Size(0, 0)
		Me.tsbWindowInfoShare.Name = "tsbWindowInfoShare"
		Me.tsbWindowInfoShare.Size = New System.Drawing.Size(20, 20)
		'
		'tssbTools
		'
		Me.tssbTools.AutoSize = False
		Me.tssbTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.tssbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tssbTools.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tssbTools.Margin = New System.Windows.Forms.Padding(0)
		Me.tssbTools.Name = "tssbTools"
		Me.tssbTools.Size = New System.Drawing.Size(36, 20)
		Me.tssbTools.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		'
		'tsbNew
		'
		Me.tsbNew.AutoPopDelay = 2000
		Me.tsbNew.AutoSize = False
		Me.tsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.tsbNew.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsbNew.Margin = New System.Windows.Forms.Padding(0)
		Me.tsbNew.MinSize = New System.Drawing.Size(0, 0)
		Me.tsbNew.Name = "tsbNew"
		Me.tsbNew.Size = New System.Drawing.Size(23, 20)
		'
		'tsmfMarketFilter
		'
		Me.tsmfMarketFilter.AutoSize = False
		Me.tsmfMarketFilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
		Me.tsmfMarketFilter.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tsmfMarketFilter.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsmfMarketFilter.Margin = New System.Windows.Forms.Padding(0)
		Me.tsmfMarketFilter.Name = "tsmfMarketFilter"
		Me.tsmfMarketFilter.Size = New System.Drawing.Size(36, 20)
		Me.tsmfMarketFilter.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		Me.tsmfMarketFilter.Text = "SP"
		'
		'tscbLock
		'
		Me.tscbLock.AutoSize = False
		Me.tscbLock.CheckOnClick = True
		Me.tscbLock.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.tscbLock.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tscbLock.Name = "tscbLock"
		Me.tscbLock.Size = New System.Drawing.Size(23, 20)
		Me.tscbLock.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
		'
		'tsbDDERTD
		'
		Me.tsbDDERTD.AutoPopDelay = 2000
		Me.tsbDDERTD.AutoSize = False
		Me.tsbDDERTD.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.tsbDDERTD.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tsbDDERTD.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsbDDERTD.Margin = New System.Windows.Forms.Padding(0)
		Me.tsbDDERTD.MinSize = New System.Drawing.Size(0, 0)
		Me.tsbDDERTD.Name = "tsbDDERTD"
		Me.tsbDDERTD.Size = New System.Drawing.Size(55, 20)
		Me.tsbDDERTD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'tsbComparisonChart
		'
		Me.tsbComparisonChart.AutoPopDelay = 2000
		Me.tsbComparisonChart.AutoSize = False
		Me.tsbComparisonChart.CheckOnClick = True
		Me.tsbComparisonChart.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
		Me.tsbComparisonChart.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
		Me.tsbComparisonChart.ImageTransparentColor = System.Drawing.Color.Magenta
		Me.tsbComparisonChart.MinSize = New System.Drawing.Size(0, 0)
		Me.tsbComparisonChart.Name = "tsbComparisonChart"
		Me.tsbComparisonChart.Size = New System.Drawing.Size(23, 20)
		'
		'Splitter1
		'
		Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.Splitter1.Location = New System.Drawing.Point(0, 381)
		Me.Splitter1.Name = "Splitter1"
		Me.Splitter1.Size = New System.Drawing.Size(1026, 3)
		Me.Splitter1.TabIndex = 23
		Me.Splitter1.TabStop = False
		'
		'pnlChart
		'
		Me.pnlChart.Controls.Add(Me.QuoteBoardChart1)
		Me.pnlChart.Controls.Add(Me.bcbQueued)
		Me.pnlChart.Controls.Add(Me.bcbGTC)
		Me.pnlChart.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.pnlChart.Location = New System.Drawing.Point(0, 384)
		Me.pnlChart.Name = "pnlChart"
		Me.pnlChart.Size = New System.Drawing.Size(1026, 223)
		Me.pnlChart.TabIndex = 22
		'
		'QuoteBoardChart1
		'
		Me.QuoteBoardChart1.Dock = System.Windows.Forms.DockStyle.Fill
		Me.QuoteBoardChart1.Location = New System.Drawing.Point(0, 0)
		Me.QuoteBoardChart1.Name = "QuoteBoardChart1"
		Me.QuoteBoardChart1.OverrideGlobalFlatStyle = True
		Me.QuoteBoardChart1.Size = New System.Drawing.Size(1026, 223)
		Me.QuoteBoardChart1.TabIndex = 2
		Me.QuoteBoardChart1.TabStop = False
		'
		'QuoteBoardGrid
		'
		Me.Controls.Add(Me.pnlGrid)
		Me.Controls.Add(Me.pnlHeader)
		Me.Controls.Add(Me.Splitter1)
		Me.Controls.Add(Me.pnlChart)
		Me.ForeColor = System.Drawing.Color.Black
		Me.Name = "QuoteBoardGrid"
		Me.Size = New System.Drawing.Size(1026, 607)
		Me.mnuContext.ResumeLayout(False)
		Me.cmsTabs.ResumeLayout(False)
		Me.pnlGrid.ResumeLayout(False)
		Me.pnlTicket.ResumeLayout(False)
		Me.pnlTicketControl.ResumeLayout(False)
		CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
		Me.pnlHeader.ResumeLayout(False)
		Me.pnlHeader.PerformLayout()
		Me.tsTabs.ResumeLayout(False)
		Me.tsTabs.PerformLayout()
		Me.tsTools.ResumeLayout(False)
		Me.tsTools.PerformLayout()
		Me.pnlChart.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

End Class
End Namespace
