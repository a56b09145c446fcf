Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel
Namespace AccountBoard
Partial Public Class AccountBoardGrid2

    Inherits DALLEDEX.T4Screen2.ctlCoreBase
    Implements IConfigHost, DALLEDEX.APIPlus.ISettings
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuAcctDDESeperator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPosContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuPosDDESeperator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPosExtreamsSeperator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAcctContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.pgAccounts = New DALLEDEX.T4Screen2.StackedPerfGrid()
        Me.gridGridPerf = New DALLEDEX.T4Grid.T4Grid()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblSearchStatus = New DALLEDEX.APIPlus.BetterLabel2()
        Me.pnlSearchMiddle = New System.Windows.Forms.Panel()
        Me.bbClearSearch = New DALLEDEX.APIPlus.BetterButton2()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.bcbCase = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.lblSearch = New DALLEDEX.APIPlus.BetterLabel2()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.ddcbFirms = New DALLEDEX.T4Screen2.DropDownCheckBox()
        Me.bldlFirm = New DALLEDEX.APIPlus.BetterLeftDocLabel()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.tsbDDERTD = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsbFavorites = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsbSearch = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.mnuAcctSwitchAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctShowOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctAccountReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctAnalyzer = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctQuoteBoardFromPositions = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctCopyDDERTDLink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctActivity = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.mnuPosAccountContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosCopyDDELink = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosExtreamsReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosResetExtremes = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAcctShowFills = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuExpandAll = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuCollapseAll = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuPosContext.SuspendLayout()
        Me.mnuAcctContext.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnlSearchMiddle.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.tsTools.SuspendLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuAcctDDESeperator
        '
        Me.mnuAcctDDESeperator.Name = "mnuAcctDDESeperator"
        Me.mnuAcctDDESeperator.Size = New System.Drawing.Size(195, 6)
        '
        'mnuPosContext
        '
        Me.mnuPosContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuPosContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPosAccountContract, Me.mnuPosContract, Me.mnuPosChart, Me.mnuPosDDESeperator, Me.mnuPosCopyDDELink, Me.mnuPosExtreamsSeperator, Me.mnuPosExtreamsReport, Me.mnuPosResetExtremes})
        Me.mnuPosContext.Name = "cmnuPosContext"
        Me.mnuPosContext.ShowImageMargin = False
        Me.mnuPosContext.Size = New System.Drawing.Size(176, 148)
        '
        'mnuPosDDESeperator
        '
        Me.mnuPosDDESeperator.Name = "mnuPosDDESeperator"
        Me.mnuPosDDESeperator.Size = New System.Drawing.Size(172, 6)
        '
        'mnuPosExtreamsSeperator
        '
        Me.mnuPosExtreamsSeperator.Name = "mnuPosExtreamsSeperator"
        Me.mnuPosExtreamsSeperator.Size = New System.Drawing.Size(172, 6)
        Me.mnuPosExtreamsSeperator.Visible = False
        '
        'mnuAcctContext
        '
        Me.mnuAcctContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuAcctContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAcctSwitchAccount, Me.mnuAcctShowOrders, Me.mnuAcctShowFills, Me.mnuAcctAccountReport, Me.mnuAcctAnalyzer, Me.mnuAcctActivity, Me.mnuAcctQuoteBoardFromPositions, Me.mnuAcctDDESeperator, Me.mnuAcctCopyDDERTDLink, Me.ToolStripSeparator1, Me.mnuExpandAll, Me.mnuCollapseAll})
        Me.mnuAcctContext.Name = "cmnuPosContext"
        Me.mnuAcctContext.ShowImageMargin = False
        Me.mnuAcctContext.Size = New System.Drawing.Size(199, 236)
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(195, 6)
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 44)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.pgAccounts)
        Me.SplitContainer1.Panel1.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.gridGridPerf)
        Me.SplitContainer1.Panel2Collapsed = True
        Me.SplitContainer1.Size = New System.Drawing.Size(1245, 819)
        Me.SplitContainer1.SplitterDistance = 908
        Me.SplitContainer1.TabIndex = 21
        '
        'pgAccounts
        '
        Me.pgAccounts.AutoOpenComboEditors = False
        Me.pgAccounts.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgAccounts.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgAccounts.BestFitMaxRows = 0
        Me.pgAccounts.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgAccounts.DisplaySortGlyphs = True
        Me.pgAccounts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgAccounts.FocusMode = DALLEDEX.T4Grid.FocusMode.Block
        Me.pgAccounts.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgAccounts.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgAccounts.GridLines = DALLEDEX.T4Grid.GridLines.All
        Me.pgAccounts.Location = New System.Drawing.Point(0, 1)
        Me.pgAccounts.Name = "pgAccounts"
        Me.pgAccounts.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Block
        Me.pgAccounts.SelectOnRightButton = True
        Me.pgAccounts.Size = New System.Drawing.Size(1245, 818)
        Me.pgAccounts.TabIndex = 20
        Me.pgAccounts.TabStop = False
        Me.pgAccounts.WheelScrollRows = 3
        '
        'gridGridPerf
        '
        Me.gridGridPerf.ActiveCursor = Nothing
        Me.gridGridPerf.AdvancedAsyncQueueing = True
        Me.gridGridPerf.AllColumnsSameWidth = False
        Me.gridGridPerf.AllowUserSorting = True
        Me.gridGridPerf.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.gridGridPerf.AsyncQueueingInterval = 100
        Me.gridGridPerf.AutoOpenComboEditors = False
        Me.gridGridPerf.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.gridGridPerf.AutoSizeRowHeights = False
        Me.gridGridPerf.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.gridGridPerf.BestFitMaxRows = 0
        Me.gridGridPerf.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.gridGridPerf.ColumnHeaderHeight = 23
        Me.gridGridPerf.ColumnHeaderVisisble = True
        Me.gridGridPerf.DefaultRowHeight = 23
        Me.gridGridPerf.DisplaySortGlyphs = True
        Me.gridGridPerf.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridGridPerf.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.gridGridPerf.FocusMode = DALLEDEX.T4Grid.FocusMode.Grid
        Me.gridGridPerf.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.gridGridPerf.GridlineColor = System.Drawing.Color.DarkGray
        Me.gridGridPerf.GridLines = DALLEDEX.T4Grid.GridLines.All
        Me.gridGridPerf.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.gridGridPerf.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.gridGridPerf.GroupRowHeight = 17
        Me.gridGridPerf.GroupRowPrefix = "%cap%: "
        Me.gridGridPerf.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Disabled
        Me.gridGridPerf.IndentGroups = True
        Me.gridGridPerf.LimitRows = False
        Me.gridGridPerf.Location = New System.Drawing.Point(0, 0)
        Me.gridGridPerf.ManualSort = False
        Me.gridGridPerf.Name = "gridGridPerf"
        Me.gridGridPerf.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Both
        Me.gridGridPerf.RowHeaderVisisble = False
        Me.gridGridPerf.RowHeaderWidth = 14
        Me.gridGridPerf.RowIDDataIndex = -1
        Me.gridGridPerf.RowLimit = 0
        Me.gridGridPerf.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Smooth
        Me.gridGridPerf.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Block
        Me.gridGridPerf.SelectOnRightButton = True
        Me.gridGridPerf.Size = New System.Drawing.Size(96, 100)
        Me.gridGridPerf.TabIndex = 0
        Me.gridGridPerf.Text = "T4Grid1"
        Me.gridGridPerf.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.RegularGDI
        Me.gridGridPerf.VisibleRowLimit = -1
        Me.gridGridPerf.WheelScrollRows = 3
        Me.gridGridPerf.WrapColumnFocus = True
        Me.gridGridPerf.WrapRowFocus = False
        '
        'pnlSearch
        '
        Me.pnlSearch.Controls.Add(Me.lblSearchStatus)
        Me.pnlSearch.Controls.Add(Me.pnlSearchMiddle)
        Me.pnlSearch.Controls.Add(Me.lblSearch)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearch.Location = New System.Drawing.Point(0, 20)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Size = New System.Drawing.Size(1245, 24)
        Me.pnlSearch.TabIndex = 17
        Me.pnlSearch.Visible = False
        '
        'lblSearchStatus
        '
        Me.lblSearchStatus.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblSearchStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSearchStatus.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblSearchStatus.Location = New System.Drawing.Point(663, 0)
        Me.lblSearchStatus.Name = "lblSearchStatus"
        Me.lblSearchStatus.OverrideGlobalFlatStyle = True
        Me.lblSearchStatus.Size = New System.Drawing.Size(582, 24)
        Me.lblSearchStatus.TabIndex = 6
        Me.lblSearchStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblSearchStatus.Visible = False
        '
        'pnlSearchMiddle
        '
        Me.pnlSearchMiddle.Controls.Add(Me.bbClearSearch)
        Me.pnlSearchMiddle.Controls.Add(Me.txtSearch)
        Me.pnlSearchMiddle.Controls.Add(Me.bcbCase)
        Me.pnlSearchMiddle.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSearchMiddle.Location = New System.Drawing.Point(247, 0)
        Me.pnlSearchMiddle.Name = "pnlSearchMiddle"
        Me.pnlSearchMiddle.Size = New System.Drawing.Size(416, 24)
        Me.pnlSearchMiddle.TabIndex = 4
        '
        'bbClearSearch
        '
        Me.bbClearSearch.BackColor = System.Drawing.SystemColors.Control
        Me.bbClearSearch.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbClearSearch.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbClearSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbClearSearch.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbClearSearch.CheckedForeColor = System.Drawing.Color.Black
        Me.bbClearSearch.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbClearSearch.FlatAppearance.BorderSize = 0
        Me.bbClearSearch.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbClearSearch.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClearSearch.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClearSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbClearSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbClearSearch.Location = New System.Drawing.Point(169, 2)
        Me.bbClearSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClearSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClearSearch.Name = "bbClearSearch"
        Me.bbClearSearch.Size = New System.Drawing.Size(20, 20)
        Me.bbClearSearch.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Close
        Me.bbClearSearch.TabIndex = 4
        Me.bbClearSearch.TabStop = False
        Me.bbClearSearch.TargetReplaceColor = False
        Me.bbClearSearch.ToolTipText = Nothing
        Me.bbClearSearch.UseVisualStyleBackColor = False
        '
        'txtSearch
        '
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearch.Location = New System.Drawing.Point(6, 2)
        Me.txtSearch.MaxLength = 30
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(165, 20)
        Me.txtSearch.TabIndex = 1
        Me.txtSearch.WordWrap = False
        '
        'bcbCase
        '
        Me.bcbCase.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbCase.AutoSizeIncludeCheckedText = False
        Me.bcbCase.BackColor = System.Drawing.SystemColors.Control
        Me.bcbCase.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbCase.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbCase.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbCase.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbCase.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbCase.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbCase.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbCase.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCase.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbCase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbCase.Location = New System.Drawing.Point(197, 2)
        Me.bcbCase.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCase.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCase.Name = "bcbCase"
        Me.bcbCase.Size = New System.Drawing.Size(76, 20)
        Me.bcbCase.TabIndex = 3
        Me.bcbCase.TabStop = False
        Me.bcbCase.TargetReplaceColor = False
        Me.bcbCase.Text = "Ignore Case"
        Me.bcbCase.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbCase.TextChecked = "Match Case"
        Me.bcbCase.UseVisualStyleBackColor = False
        '
        'lblSearch
        '
        Me.lblSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearch.Location = New System.Drawing.Point(0, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.OverrideGlobalFlatStyle = True
        Me.lblSearch.Size = New System.Drawing.Size(247, 24)
        Me.lblSearch.TabIndex = 2
        Me.lblSearch.Text = "Enter part of the account name or account code:"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.pnlTabs)
        Me.pnlHeader.Controls.Add(Me.ddcbFirms)
        Me.pnlHeader.Controls.Add(Me.bldlFirm)
        Me.pnlHeader.Controls.Add(Me.tsTools)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(1245, 20)
        Me.pnlHeader.TabIndex = 16
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.ddTabs)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTabs.Location = New System.Drawing.Point(251, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.pnlTabs.Size = New System.Drawing.Size(994, 20)
        Me.pnlTabs.TabIndex = 63
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = False
        Me.ddTabs.AutoSize = True
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20!
        Me.ddTabs.FontMinSize = 6!
        Me.ddTabs.HideScroll = False
        Me.ddTabs.Location = New System.Drawing.Point(8, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.None
        Me.ddTabs.Size = New System.Drawing.Size(986, 20)
        Me.ddTabs.TabIndex = 49
        Me.ddTabs.TabStop = False
        '
        'ddcbFirms
        '
        Me.ddcbFirms.AutoSize = True
        Me.ddcbFirms.Checked = False
        Me.ddcbFirms.DisplayCount = 8
        Me.ddcbFirms.Dock = System.Windows.Forms.DockStyle.Left
        Me.ddcbFirms.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ddcbFirms.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.ddcbFirms.FontMaxSize = 20!
        Me.ddcbFirms.FontMinSize = 6!
        Me.ddcbFirms.Index = 0
        Me.ddcbFirms.Location = New System.Drawing.Point(173, 0)
        Me.ddcbFirms.Name = "ddcbFirms"
        Me.ddcbFirms.Size = New System.Drawing.Size(78, 20)
        Me.ddcbFirms.TabIndex = 62
        Me.ddcbFirms.TabStop = False
        Me.ddcbFirms.TextChecked = ""
        Me.ddcbFirms.UncheckItem = True
        Me.ddcbFirms.UncheckItemText = "(All)"
        '
        'bldlFirm
        '
        Me.bldlFirm.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bldlFirm.Dock = System.Windows.Forms.DockStyle.Left
        Me.bldlFirm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bldlFirm.Location = New System.Drawing.Point(128, 0)
        Me.bldlFirm.Name = "bldlFirm"
        Me.bldlFirm.Size = New System.Drawing.Size(45, 20)
        Me.bldlFirm.TabIndex = 71
        Me.bldlFirm.Text = "     Firm:"
        Me.bldlFirm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bldlFirm.TextPadding = New System.Windows.Forms.Padding(0)
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.EnablementSuffix = ""
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbTools, Me.tsbDDERTD, Me.tsbFavorites, Me.tsbSearch})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(128, 20)
        Me.tsTools.TabIndex = 64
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
        Me.tssbTools.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Reduce
        Me.tssbTools.Size = New System.Drawing.Size(32, 20)
        Me.tssbTools.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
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
        Me.tsbDDERTD.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Reduce
        Me.tsbDDERTD.Size = New System.Drawing.Size(45, 20)
        Me.tsbDDERTD.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsbFavorites
        '
        Me.tsbFavorites.AutoPopDelay = 2000
        Me.tsbFavorites.AutoSize = False
        Me.tsbFavorites.CheckOnClick = True
        Me.tsbFavorites.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbFavorites.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbFavorites.Margin = New System.Windows.Forms.Padding(8, 0, 0, 2)
        Me.tsbFavorites.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbFavorites.Name = "tsbFavorites"
        Me.tsbFavorites.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Reduce
        Me.tsbFavorites.Size = New System.Drawing.Size(20, 20)
        Me.tsbFavorites.Text = "ToolStripButton1"
        Me.tsbFavorites.Visible = False
        '
        'tsbSearch
        '
        Me.tsbSearch.AutoPopDelay = 2000
        Me.tsbSearch.AutoSize = False
        Me.tsbSearch.CheckOnClick = True
        Me.tsbSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbSearch.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSearch.Margin = New System.Windows.Forms.Padding(8, 0, 0, 2)
        Me.tsbSearch.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbSearch.Name = "tsbSearch"
        Me.tsbSearch.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Reduce
        Me.tsbSearch.Size = New System.Drawing.Size(20, 20)
        Me.tsbSearch.Text = "Search for an account"
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(0, 0)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(12, 20)
        Me.picFocus.TabIndex = 14
        Me.picFocus.TabStop = False
        '
        'mnuAcctSwitchAccount
        '
        Me.mnuAcctSwitchAccount.Enabled = False
        Me.mnuAcctSwitchAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctSwitchAccount.Name = "mnuAcctSwitchAccount"
        Me.mnuAcctSwitchAccount.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctSwitchAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctSwitchAccount.Text = "Switch Account"
        '
        'mnuAcctShowOrders
        '
        Me.mnuAcctShowOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctShowOrders.Name = "mnuAcctShowOrders"
        Me.mnuAcctShowOrders.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctShowOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctShowOrders.Text = "Show Orders"
        '
        'mnuAcctAccountReport
        '
        Me.mnuAcctAccountReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctAccountReport.Name = "mnuAcctAccountReport"
        Me.mnuAcctAccountReport.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctAccountReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctAccountReport.Text = "Show Account Report"
        '
        'mnuAcctAnalyzer
        '
        Me.mnuAcctAnalyzer.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctAnalyzer.Name = "mnuAcctAnalyzer"
        Me.mnuAcctAnalyzer.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctAnalyzer.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctAnalyzer.Text = "Show Portfolio Analysis"
        '
        'mnuAcctQuoteBoardFromPositions
        '
        Me.mnuAcctQuoteBoardFromPositions.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctQuoteBoardFromPositions.Name = "mnuAcctQuoteBoardFromPositions"
        Me.mnuAcctQuoteBoardFromPositions.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctQuoteBoardFromPositions.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctQuoteBoardFromPositions.Text = "Quote Board From Positions"
        '
        'mnuAcctCopyDDERTDLink
        '
        Me.mnuAcctCopyDDERTDLink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctCopyDDERTDLink.Name = "mnuAcctCopyDDERTDLink"
        Me.mnuAcctCopyDDERTDLink.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctCopyDDERTDLink.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctCopyDDERTDLink.Text = "Copy DDE Link"
        '
        'mnuAcctActivity
        '
        Me.mnuAcctActivity.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctActivity.Name = "mnuAcctActivity"
        Me.mnuAcctActivity.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctActivity.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctActivity.Text = "Show Account Activity..."
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'mnuPosAccountContract
        '
        Me.mnuPosAccountContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosAccountContract.Name = "mnuPosAccountContract"
        Me.mnuPosAccountContract.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosAccountContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosAccountContract.Text = "Show Account Contract"
        '
        'mnuPosContract
        '
        Me.mnuPosContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosContract.Name = "mnuPosContract"
        Me.mnuPosContract.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosContract.Text = "Trade Contract"
        '
        'mnuPosChart
        '
        Me.mnuPosChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosChart.Name = "mnuPosChart"
        Me.mnuPosChart.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosChart.Text = "Chart"
        '
        'mnuPosCopyDDELink
        '
        Me.mnuPosCopyDDELink.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosCopyDDELink.Name = "mnuPosCopyDDELink"
        Me.mnuPosCopyDDELink.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosCopyDDELink.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosCopyDDELink.Text = "Copy DDE Link"
        '
        'mnuPosExtreamsReport
        '
        Me.mnuPosExtreamsReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosExtreamsReport.Name = "mnuPosExtreamsReport"
        Me.mnuPosExtreamsReport.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosExtreamsReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosExtreamsReport.Text = "Extremes Report"
        Me.mnuPosExtreamsReport.Visible = False
        '
        'mnuPosResetExtremes
        '
        Me.mnuPosResetExtremes.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPosResetExtremes.Name = "mnuPosResetExtremes"
        Me.mnuPosResetExtremes.Size = New System.Drawing.Size(175, 22)
        Me.mnuPosResetExtremes.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPosResetExtremes.Text = "Reset Extremes"
        Me.mnuPosResetExtremes.Visible = False
        '
        'mnuAcctShowFills
        '
        Me.mnuAcctShowFills.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctShowFills.Name = "mnuAcctShowFills"
        Me.mnuAcctShowFills.Size = New System.Drawing.Size(198, 22)
        Me.mnuAcctShowFills.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctShowFills.Text = "Show Fills"
        '
        'mnuExpandAll
        '
        Me.mnuExpandAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuExpandAll.Name = "mnuExpandAll"
        Me.mnuExpandAll.Size = New System.Drawing.Size(198, 22)
        Me.mnuExpandAll.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuExpandAll.Text = "Expand All"
        '
        'mnuCollapseAll
        '
        Me.mnuCollapseAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuCollapseAll.Name = "mnuCollapseAll"
        Me.mnuCollapseAll.Size = New System.Drawing.Size(198, 22)
        Me.mnuCollapseAll.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuCollapseAll.Text = "Collapse All"
        '
        'AccountBoardGrid2
        '
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.pnlSearch)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.picFocus)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "AccountBoardGrid2"
        Me.Size = New System.Drawing.Size(1245, 863)
        Me.mnuPosContext.ResumeLayout(False)
        Me.mnuAcctContext.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearchMiddle.ResumeLayout(False)
        Me.pnlSearchMiddle.PerformLayout()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
