Namespace Portfolio
Partial Class frmOptionsAnalyzer
    Inherits frmCore

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.grdReport = New DALLEDEX.T4Grid.T4Grid()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTradeContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuTradeUnderlying = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuModelManagement = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAddToSolver = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAccountRiskSettings = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuResizeColumns = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.btnProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnExpandAllToolstrips = New DALLEDEX.APIPlus.ToolStripCheckButton()
        Me.wsbNew = New WindowSplitButton2()
        Me.tssbPrint = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.tsViewTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.ddbViews = New DALLEDEX.APIPlus.ToolStripBetterDropDownButton()
        Me.miView1ToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.miView2ToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.tssSeperator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.miAddViewToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.lblAccount = New System.Windows.Forms.ToolStripLabel()
        Me.tsacAccounts = New DALLEDEX.APIPlus.ToolStripAccountComboHost()
        Me.btnExpand = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnCollapse = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnShiftLower = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnCenterAnalyzer = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnShiftHigher = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnSlideUnitsIncrease = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnSlideUnitsDecrease = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsMessages = New DALLEDEX.APIPlus.ToolStripEX()
        Me.lblWarningDisableLive = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.lblWarningAnalyzerMode = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.lblWarningStepIntervalMode = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.lblWarningInventoryType = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.lblWarningWhatIf = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.lblWarningWeighted = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.ToolStripTextBox2 = New System.Windows.Forms.ToolStripTextBox()
        Me.grdExclusions = New DALLEDEX.T4Grid.T4Grid()
        Me.splSplit = New System.Windows.Forms.SplitContainer()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.mnuContextEx = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuTradeContractEx = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuTradeUnderlyingEx = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuModelManagementEx = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.mnuContext.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.tsViewTools.SuspendLayout()
        Me.tsMessages.SuspendLayout()
        CType(Me.splSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splSplit.Panel1.SuspendLayout()
        Me.splSplit.Panel2.SuspendLayout()
        Me.splSplit.SuspendLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuContextEx.SuspendLayout()
        Me.SuspendLayout()
        '
        'grdReport
        '
        Me.grdReport.AdvancedAsyncQueueing = True
        Me.grdReport.AllColumnsSameWidth = False
        Me.grdReport.AllowUserSorting = True
        Me.grdReport.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.grdReport.AsyncQueueingInterval = 100
        Me.grdReport.AutoOpenComboEditors = False
        Me.grdReport.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.grdReport.AutoSizeRowHeights = False
        Me.grdReport.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.grdReport.BestFitMaxRows = 0
        Me.grdReport.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.grdReport.ColumnHeaderHeight = 17
        Me.grdReport.ColumnHeaderVisisble = True
        Me.grdReport.DefaultRowHeight = 17
        Me.grdReport.DisplaySortGlyphs = True
        Me.grdReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdReport.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.grdReport.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.grdReport.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.grdReport.GridlineColor = System.Drawing.Color.DarkGray
        Me.grdReport.GridLines = DALLEDEX.T4Grid.GridLines.Rows
        Me.grdReport.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.grdReport.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.grdReport.GroupRowHeight = 17
        Me.grdReport.GroupRowPrefix = "%cap%: "
        Me.grdReport.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.grdReport.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
        Me.grdReport.IndentGroups = True
        Me.grdReport.LimitRows = False
        Me.grdReport.Location = New System.Drawing.Point(0, 0)
        Me.grdReport.ManualSort = False
        Me.grdReport.Name = "grdReport"
        Me.grdReport.PruneMethod = DALLEDEX.T4Grid.PruneMethod.RemoveSelected
        Me.grdReport.RowHeaderVisisble = False
        Me.grdReport.RowHeaderWidth = 14
        Me.grdReport.RowIDDataIndex = CType(-1, Short)
        Me.grdReport.RowLimit = 0
        Me.grdReport.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.VirtualScrollbarsWithoutPhantomRows
        Me.grdReport.SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
        Me.grdReport.SelectOnRightButton = True
        Me.grdReport.Size = New System.Drawing.Size(669, 162)
        Me.grdReport.TabIndex = 0
        Me.grdReport.Text = "T4Grid1"
        Me.grdReport.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.RichText
        Me.grdReport.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
        Me.grdReport.VisibleRowLimit = -1
        Me.grdReport.WheelScrollRows = 3
        Me.grdReport.WrapColumnFocus = True
        Me.grdReport.WrapRowFocus = False
        '
        'mnuContext
        '
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeContract, Me.mnuTradeUnderlying, Me.mnuModelManagement, Me.mnuAddToSolver, Me.mnuAccountRiskSettings, Me.mnuResizeColumns})
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(189, 136)
        '
        'mnuTradeContract
        '
        Me.mnuTradeContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeContract.Name = "mnuTradeContract"
        Me.mnuTradeContract.Size = New System.Drawing.Size(188, 22)
        Me.mnuTradeContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuTradeContract.Text = "Trade Contract"
        '
        'mnuTradeUnderlying
        '
        Me.mnuTradeUnderlying.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeUnderlying.Name = "mnuTradeUnderlying"
        Me.mnuTradeUnderlying.Size = New System.Drawing.Size(188, 22)
        Me.mnuTradeUnderlying.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuTradeUnderlying.Text = "Trade Underlying"
        '
        'mnuModelManagement
        '
        Me.mnuModelManagement.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuModelManagement.Name = "mnuModelManagement"
        Me.mnuModelManagement.Size = New System.Drawing.Size(188, 22)
        Me.mnuModelManagement.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuModelManagement.Text = "Model Management"
        '
        'mnuAddToSolver
        '
        Me.mnuAddToSolver.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAddToSolver.Name = "mnuAddToSolver"
        Me.mnuAddToSolver.Size = New System.Drawing.Size(188, 22)
        Me.mnuAddToSolver.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAddToSolver.Text = "Add Leg to Solver"
        '
        'mnuAccountRiskSettings
        '
        Me.mnuAccountRiskSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAccountRiskSettings.Name = "mnuAccountRiskSettings"
        Me.mnuAccountRiskSettings.Size = New System.Drawing.Size(188, 22)
        Me.mnuAccountRiskSettings.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAccountRiskSettings.Text = "Account Risk Settings"
        '
        'mnuResizeColumns
        '
        Me.mnuResizeColumns.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuResizeColumns.Name = "mnuResizeColumns"
        Me.mnuResizeColumns.Size = New System.Drawing.Size(188, 22)
        Me.mnuResizeColumns.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuResizeColumns.Text = "Resize Columns"
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.pnlTabs)
        Me.pnlHeader.Controls.Add(Me.tsTools)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(669, 20)
        Me.pnlHeader.TabIndex = 52
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.ddTabs)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTabs.Location = New System.Drawing.Point(89, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(580, 20)
        Me.pnlTabs.TabIndex = 105
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = False
        Me.ddTabs.AutoSize = True
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20.0!
        Me.ddTabs.FontMinSize = 6.0!
        Me.ddTabs.HideScroll = False
        Me.ddTabs.Location = New System.Drawing.Point(0, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.None
        Me.ddTabs.Size = New System.Drawing.Size(580, 20)
        Me.ddTabs.TabIndex = 34
        Me.ddTabs.TabStop = False
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnProperties, Me.btnExpandAllToolstrips, Me.wsbNew, Me.tssbPrint})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(89, 20)
        Me.tsTools.TabIndex = 104
        '
        'btnProperties
        '
        Me.btnProperties.AutoPopDelay = 2000
        Me.btnProperties.AutoSize = False
        Me.btnProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnProperties.Margin = New System.Windows.Forms.Padding(0)
        Me.btnProperties.MinSize = New System.Drawing.Size(0, 0)
        Me.btnProperties.Name = "btnProperties"
        Me.btnProperties.Size = New System.Drawing.Size(23, 20)
        Me.btnProperties.Text = "ToolStripButton1"
        '
        'btnExpandAllToolstrips
        '
        Me.btnExpandAllToolstrips.AutoSize = False
        Me.btnExpandAllToolstrips.CheckOnClick = True
        Me.btnExpandAllToolstrips.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnExpandAllToolstrips.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnExpandAllToolstrips.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnExpandAllToolstrips.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.btnExpandAllToolstrips.Name = "btnExpandAllToolstrips"
        Me.btnExpandAllToolstrips.Size = New System.Drawing.Size(23, 20)
        Me.btnExpandAllToolstrips.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.btnExpandAllToolstrips.Text = ">"
        Me.btnExpandAllToolstrips.ToolTipText = "TEST this"
        '
        'wsbNew
        '
        Me.wsbNew.AllowSubMenus = False
        Me.wsbNew.AutoSize = False
        Me.wsbNew.DefaultWindowMenu = T4ClientWindow.Undefined
        Me.wsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.wsbNew.DropDownImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.wsbNew.DropDownPadding = New System.Windows.Forms.Padding(0)
        Me.wsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.wsbNew.Margin = New System.Windows.Forms.Padding(2, 0, 4, 0)
        Me.wsbNew.Name = "wsbNew"
        Me.wsbNew.Size = New System.Drawing.Size(32, 20)
        Me.wsbNew.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.wsbNew.Visible = False
        '
        'tssbPrint
        '
        Me.tssbPrint.AutoSize = False
        Me.tssbPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tssbPrint.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tssbPrint.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tssbPrint.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.tssbPrint.Name = "tssbPrint"
        Me.tssbPrint.Size = New System.Drawing.Size(32, 20)
        Me.tssbPrint.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.tssbPrint.Text = "ToolStripSplitButton1"
        '
        'tsViewTools
        '
        Me.tsViewTools.ClickThrough = True
        Me.tsViewTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsViewTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsViewTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ddbViews, Me.lblAccount, Me.tsacAccounts, Me.btnExpand, Me.btnCollapse, Me.btnShiftLower, Me.btnCenterAnalyzer, Me.btnShiftHigher, Me.btnSlideUnitsIncrease, Me.btnSlideUnitsDecrease})
        Me.tsViewTools.Location = New System.Drawing.Point(0, 20)
        Me.tsViewTools.Name = "tsViewTools"
        Me.tsViewTools.Padding = New System.Windows.Forms.Padding(0, 2, 1, 2)
        Me.tsViewTools.ShowItemToolTips = False
        Me.tsViewTools.Size = New System.Drawing.Size(669, 28)
        Me.tsViewTools.TabIndex = 99
        '
        'ddbViews
        '
        Me.ddbViews.AutoToolTip = False
        Me.ddbViews.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ddbViews.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.miView1ToolStripMenuItem, Me.miView2ToolStripMenuItem, Me.tssSeperator1, Me.miAddViewToolStripMenuItem})
        Me.ddbViews.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ddbViews.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.ddbViews.Name = "ddbViews"
        Me.ddbViews.Size = New System.Drawing.Size(50, 24)
        Me.ddbViews.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.ddbViews.Text = "Views"
        '
        'miView1ToolStripMenuItem
        '
        Me.miView1ToolStripMenuItem.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.miView1ToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.miView1ToolStripMenuItem.Name = "miView1ToolStripMenuItem"
        Me.miView1ToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.miView1ToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.miView1ToolStripMenuItem.Text = "View 1"
        '
        'miView2ToolStripMenuItem
        '
        Me.miView2ToolStripMenuItem.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.miView2ToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.miView2ToolStripMenuItem.Name = "miView2ToolStripMenuItem"
        Me.miView2ToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.miView2ToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.miView2ToolStripMenuItem.Text = "View 2"
        '
        'tssSeperator1
        '
        Me.tssSeperator1.Name = "tssSeperator1"
        Me.tssSeperator1.Size = New System.Drawing.Size(130, 6)
        '
        'miAddViewToolStripMenuItem
        '
        Me.miAddViewToolStripMenuItem.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.miAddViewToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.miAddViewToolStripMenuItem.Name = "miAddViewToolStripMenuItem"
        Me.miAddViewToolStripMenuItem.Size = New System.Drawing.Size(133, 22)
        Me.miAddViewToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.miAddViewToolStripMenuItem.Text = "Add View"
        '
        'lblAccount
        '
        Me.lblAccount.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.lblAccount.Name = "lblAccount"
        Me.lblAccount.Size = New System.Drawing.Size(55, 24)
        Me.lblAccount.Text = "Account:"
        '
        'tsacAccounts
        '
        Me.tsacAccounts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.tsacAccounts.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.tsacAccounts.MaxDropDownItems = 8
        Me.tsacAccounts.Name = "tsacAccounts"
        Me.tsacAccounts.SelectedItem = Nothing
        Me.tsacAccounts.Size = New System.Drawing.Size(120, 24)
        '
        'btnExpand
        '
        Me.btnExpand.AutoPopDelay = 2000
        Me.btnExpand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnExpand.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.btnExpand.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnExpand.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnExpand.Margin = New System.Windows.Forms.Padding(0)
        Me.btnExpand.MinSize = New System.Drawing.Size(0, 0)
        Me.btnExpand.Name = "btnExpand"
        Me.btnExpand.Size = New System.Drawing.Size(24, 24)
        Me.btnExpand.Text = "Expand"
        Me.btnExpand.ToolTipText = "Expand Groups"
        '
        'btnCollapse
        '
        Me.btnCollapse.AutoPopDelay = 2000
        Me.btnCollapse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCollapse.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.btnCollapse.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnCollapse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCollapse.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.btnCollapse.MinSize = New System.Drawing.Size(0, 0)
        Me.btnCollapse.Name = "btnCollapse"
        Me.btnCollapse.Size = New System.Drawing.Size(24, 24)
        Me.btnCollapse.Text = "Collapse"
        Me.btnCollapse.ToolTipText = "Collapse Groups"
        '
        'btnShiftLower
        '
        Me.btnShiftLower.AutoPopDelay = 2000
        Me.btnShiftLower.BackColor = System.Drawing.SystemColors.Control
        Me.btnShiftLower.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnShiftLower.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnShiftLower.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnShiftLower.Margin = New System.Windows.Forms.Padding(0)
        Me.btnShiftLower.MinSize = New System.Drawing.Size(24, 24)
        Me.btnShiftLower.Name = "btnShiftLower"
        Me.btnShiftLower.Size = New System.Drawing.Size(24, 24)
        Me.btnShiftLower.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Decrement
        '
        'btnCenterAnalyzer
        '
        Me.btnCenterAnalyzer.AutoPopDelay = 2000
        Me.btnCenterAnalyzer.AutoToolTip = False
        Me.btnCenterAnalyzer.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnCenterAnalyzer.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnCenterAnalyzer.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnCenterAnalyzer.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCenterAnalyzer.MinSize = New System.Drawing.Size(0, 0)
        Me.btnCenterAnalyzer.Name = "btnCenterAnalyzer"
        Me.btnCenterAnalyzer.Size = New System.Drawing.Size(24, 24)
        Me.btnCenterAnalyzer.Text = "CenterToolStripButton"
        '
        'btnShiftHigher
        '
        Me.btnShiftHigher.AutoPopDelay = 2000
        Me.btnShiftHigher.BackColor = System.Drawing.SystemColors.Control
        Me.btnShiftHigher.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnShiftHigher.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnShiftHigher.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnShiftHigher.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.btnShiftHigher.MinSize = New System.Drawing.Size(24, 24)
        Me.btnShiftHigher.Name = "btnShiftHigher"
        Me.btnShiftHigher.Size = New System.Drawing.Size(24, 24)
        Me.btnShiftHigher.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.Increment
        '
        'btnSlideUnitsIncrease
        '
        Me.btnSlideUnitsIncrease.AutoPopDelay = 2000
        Me.btnSlideUnitsIncrease.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSlideUnitsIncrease.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnSlideUnitsIncrease.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSlideUnitsIncrease.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSlideUnitsIncrease.MinSize = New System.Drawing.Size(0, 0)
        Me.btnSlideUnitsIncrease.Name = "btnSlideUnitsIncrease"
        Me.btnSlideUnitsIncrease.Size = New System.Drawing.Size(24, 24)
        Me.btnSlideUnitsIncrease.Text = "ToolStripButton1"
        '
        'btnSlideUnitsDecrease
        '
        Me.btnSlideUnitsDecrease.AutoPopDelay = 2000
        Me.btnSlideUnitsDecrease.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSlideUnitsDecrease.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnSlideUnitsDecrease.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSlideUnitsDecrease.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.btnSlideUnitsDecrease.MinSize = New System.Drawing.Size(0, 0)
        Me.btnSlideUnitsDecrease.Name = "btnSlideUnitsDecrease"
        Me.btnSlideUnitsDecrease.Size = New System.Drawing.Size(24, 24)
        Me.btnSlideUnitsDecrease.Text = "ToolStripButton2"
        '
        'tsMessages
        '
        Me.tsMessages.BackColor = System.Drawing.Color.Yellow
        Me.tsMessages.ClickThrough = True
        Me.tsMessages.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMessages.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblWarningDisableLive, Me.lblWarningAnalyzerMode, Me.lblWarningStepIntervalMode, Me.lblWarningInventoryType, Me.lblWarningWhatIf, Me.lblWarningWeighted})
        Me.tsMessages.Location = New System.Drawing.Point(0, 48)
        Me.tsMessages.Name = "tsMessages"
        Me.tsMessages.ShowItemToolTips = False
        Me.tsMessages.Size = New System.Drawing.Size(669, 25)
        Me.tsMessages.TabIndex = 100
        '
        'lblWarningDisableLive
        '
        Me.lblWarningDisableLive.AutoPopDelay = 2000
        Me.lblWarningDisableLive.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningDisableLive.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningDisableLive.Name = "lblWarningDisableLive"
        Me.lblWarningDisableLive.Size = New System.Drawing.Size(69, 22)
        Me.lblWarningDisableLive.Text = "Disable Live"
        '
        'lblWarningAnalyzerMode
        '
        Me.lblWarningAnalyzerMode.AutoPopDelay = 2000
        Me.lblWarningAnalyzerMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningAnalyzerMode.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningAnalyzerMode.Name = "lblWarningAnalyzerMode"
        Me.lblWarningAnalyzerMode.Size = New System.Drawing.Size(65, 22)
        Me.lblWarningAnalyzerMode.Text = "Anal Mode"
        '
        'lblWarningStepIntervalMode
        '
        Me.lblWarningStepIntervalMode.AutoPopDelay = 2000
        Me.lblWarningStepIntervalMode.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningStepIntervalMode.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningStepIntervalMode.Name = "lblWarningStepIntervalMode"
        Me.lblWarningStepIntervalMode.Size = New System.Drawing.Size(30, 22)
        Me.lblWarningStepIntervalMode.Text = "Step"
        '
        'lblWarningInventoryType
        '
        Me.lblWarningInventoryType.AutoPopDelay = 2000
        Me.lblWarningInventoryType.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningInventoryType.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningInventoryType.Name = "lblWarningInventoryType"
        Me.lblWarningInventoryType.Size = New System.Drawing.Size(85, 22)
        Me.lblWarningInventoryType.Text = "Inventory Type"
        '
        'lblWarningWhatIf
        '
        Me.lblWarningWhatIf.AutoPopDelay = 2000
        Me.lblWarningWhatIf.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningWhatIf.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningWhatIf.Name = "lblWarningWhatIf"
        Me.lblWarningWhatIf.Size = New System.Drawing.Size(45, 22)
        Me.lblWarningWhatIf.Text = "What If"
        '
        'lblWarningWeighted
        '
        Me.lblWarningWeighted.AutoPopDelay = 2000
        Me.lblWarningWeighted.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblWarningWeighted.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
        Me.lblWarningWeighted.Name = "lblWarningWeighted"
        Me.lblWarningWeighted.Size = New System.Drawing.Size(58, 22)
        Me.lblWarningWeighted.Text = "Weighted"
        '
        'ToolStripTextBox2
        '
        Me.ToolStripTextBox2.Name = "ToolStripTextBox2"
        Me.ToolStripTextBox2.Size = New System.Drawing.Size(0, 23)
        '
        'grdExclusions
        '
        Me.grdExclusions.AdvancedAsyncQueueing = True
        Me.grdExclusions.AllColumnsSameWidth = False
        Me.grdExclusions.AllowUserSorting = True
        Me.grdExclusions.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.grdExclusions.AsyncQueueingInterval = 100
        Me.grdExclusions.AutoOpenComboEditors = False
        Me.grdExclusions.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.grdExclusions.AutoSizeRowHeights = False
        Me.grdExclusions.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.grdExclusions.BestFitMaxRows = 0
        Me.grdExclusions.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.grdExclusions.ColumnHeaderHeight = 17
        Me.grdExclusions.ColumnHeaderVisisble = True
        Me.grdExclusions.DefaultRowHeight = 17
        Me.grdExclusions.DisplaySortGlyphs = True
        Me.grdExclusions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdExclusions.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.grdExclusions.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.grdExclusions.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.grdExclusions.GridlineColor = System.Drawing.Color.DarkGray
        Me.grdExclusions.GridLines = DALLEDEX.T4Grid.GridLines.Rows
        Me.grdExclusions.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.grdExclusions.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.grdExclusions.GroupRowHeight = 17
        Me.grdExclusions.GroupRowPrefix = "%cap%: "
        Me.grdExclusions.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.grdExclusions.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
        Me.grdExclusions.IndentGroups = True
        Me.grdExclusions.LimitRows = False
        Me.grdExclusions.Location = New System.Drawing.Point(0, 0)
        Me.grdExclusions.ManualSort = False
        Me.grdExclusions.Name = "grdExclusions"
        Me.grdExclusions.PruneMethod = DALLEDEX.T4Grid.PruneMethod.RemoveSelected
        Me.grdExclusions.RowHeaderVisisble = False
        Me.grdExclusions.RowHeaderWidth = 14
        Me.grdExclusions.RowIDDataIndex = CType(-1, Short)
        Me.grdExclusions.RowLimit = 0
        Me.grdExclusions.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.VirtualScrollbarsWithoutPhantomRows
        Me.grdExclusions.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Extended
        Me.grdExclusions.SelectOnRightButton = True
        Me.grdExclusions.Size = New System.Drawing.Size(669, 100)
        Me.grdExclusions.TabIndex = 102
        Me.grdExclusions.Text = "T4Grid2"
        Me.grdExclusions.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.RichText
        Me.grdExclusions.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
        Me.grdExclusions.VisibleRowLimit = -1
        Me.grdExclusions.WheelScrollRows = 3
        Me.grdExclusions.WrapColumnFocus = True
        Me.grdExclusions.WrapRowFocus = False
        '
        'splSplit
        '
        Me.splSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splSplit.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.splSplit.Location = New System.Drawing.Point(0, 73)
        Me.splSplit.Name = "splSplit"
        Me.splSplit.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splSplit.Panel1
        '
        Me.splSplit.Panel1.Controls.Add(Me.grdReport)
        '
        'splSplit.Panel2
        '
        Me.splSplit.Panel2.Controls.Add(Me.grdExclusions)
        Me.splSplit.Panel2.Controls.Add(Me.picFocus)
        Me.splSplit.Panel2MinSize = 100
        Me.splSplit.Size = New System.Drawing.Size(669, 266)
        Me.splSplit.SplitterDistance = 162
        Me.splSplit.TabIndex = 103
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(570, 64)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(39, 33)
        Me.picFocus.TabIndex = 1
        Me.picFocus.TabStop = False
        '
        'mnuContextEx
        '
        Me.mnuContextEx.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTradeContractEx, Me.mnuTradeUnderlyingEx, Me.mnuModelManagementEx})
        Me.mnuContextEx.Name = "mnuContextEx"
        Me.mnuContextEx.Size = New System.Drawing.Size(183, 70)
        '
        'mnuTradeContractEx
        '
        Me.mnuTradeContractEx.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeContractEx.Name = "mnuTradeContractEx"
        Me.mnuTradeContractEx.Size = New System.Drawing.Size(182, 22)
        Me.mnuTradeContractEx.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuTradeContractEx.Text = "Trade Contract"
        '
        'mnuTradeUnderlyingEx
        '
        Me.mnuTradeUnderlyingEx.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuTradeUnderlyingEx.Name = "mnuTradeUnderlyingEx"
        Me.mnuTradeUnderlyingEx.Size = New System.Drawing.Size(182, 22)
        Me.mnuTradeUnderlyingEx.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuTradeUnderlyingEx.Text = "Trade Underlying"
        '
        'mnuModelManagementEx
        '
        Me.mnuModelManagementEx.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuModelManagementEx.Name = "mnuModelManagementEx"
        Me.mnuModelManagementEx.Size = New System.Drawing.Size(182, 22)
        Me.mnuModelManagementEx.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuModelManagementEx.Text = "Model Management"
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'frmOptionsAnalyzer
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(669, 339)
        Me.Controls.Add(Me.splSplit)
        Me.Controls.Add(Me.tsMessages)
        Me.Controls.Add(Me.tsViewTools)
        Me.Controls.Add(Me.pnlHeader)
        Me.CustomTitleBar = True
        Me.Name = "frmOptionsAnalyzer"
        Me.Text = "Portfolio Analysis"
        Me.mnuContext.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.tsViewTools.ResumeLayout(False)
        Me.tsViewTools.PerformLayout()
        Me.tsMessages.ResumeLayout(False)
        Me.tsMessages.PerformLayout()
        Me.splSplit.Panel1.ResumeLayout(False)
        Me.splSplit.Panel2.ResumeLayout(False)
        CType(Me.splSplit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splSplit.ResumeLayout(False)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuContextEx.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub


End Class
End Namespace
