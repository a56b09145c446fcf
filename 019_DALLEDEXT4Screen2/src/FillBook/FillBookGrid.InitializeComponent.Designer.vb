Imports System.Windows.Forms
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.PerfGrid

Namespace FillBook
    Partial Public Class FillBookGrid
        Inherits ctlCoreBase
        Implements DALLEDEX.APIPlus.ISettings

#Region "WindowsFormsDesignerCode"

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
            Me.sfdSave = New System.Windows.Forms.SaveFileDialog()
            Me.tmrHighlight = New System.Windows.Forms.Timer(components)
            Me.ofdFile = New System.Windows.Forms.OpenFileDialog()
            Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(components)
            Me.mnuSeparator1 = New System.Windows.Forms.ToolStripSeparator()
            Me.mnuSeparator2 = New System.Windows.Forms.ToolStripSeparator()
            Me.mnuSeparator3 = New System.Windows.Forms.ToolStripSeparator()
            Me.mnuSeperator4 = New System.Windows.Forms.ToolStripSeparator()
            Me.mnuSeparator5 = New System.Windows.Forms.ToolStripSeparator()
            Me.pgFills = New DALLEDEX.T4Screen2.PerfGrid()
            Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
            Me.chkSelectedAccount = New DALLEDEX.APIPlus.BetterCheckboxButton3()
            Me.ddcbDay = New DALLEDEX.T4Screen2.DropDownLabelCheckBox()
            Me.ddcbFirms = New DALLEDEX.T4Screen2.DropDownLabelCheckBox()
            Me.ddcbExchanges = New DALLEDEX.T4Screen2.DropDownLabelCheckBox()
            Me.ddcbChk = New DALLEDEX.T4Screen2.DropDownLabelCheckBox()
            Me.ddcbTradeChk = New DALLEDEX.T4Screen2.DropDownLabelCheckBox()
            Me.pnlHeader = New System.Windows.Forms.Panel()
            Me.pnlTabs = New System.Windows.Forms.Panel()
            Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
            Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
            Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
            Me.tsbQuickSort = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.tscbLock = New DALLEDEX.APIPlus.ToolStripCheckButton()
            Me.tsbExpand = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.tsbCollapse = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.lblCount = New DALLEDEX.APIPlus.BetterLabel2()
            Me.picFocus = New System.Windows.Forms.PictureBox()
            Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
            Me.mnuDetails = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuCopySelected = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuCreateReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuSwitchAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuShowOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuShowFills = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuAcctActivity = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuAccountReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuAccountContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuQuoteBoardFromFills = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuQuoteBoardFromAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuCheck1All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuCheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuUncheck1All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuUncheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuTradesCheck1ALL = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuTradesCheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuTradesUncheck1All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuTradesUncheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuContext.SuspendLayout()
            Me.FlowLayoutPanel1.SuspendLayout()
            Me.pnlHeader.SuspendLayout()
            Me.pnlTabs.SuspendLayout()
            Me.tsTools.SuspendLayout()
            CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'tmrHighlight
            '
            Me.tmrHighlight.Interval = 250
            '
            'mnuContext
            '
            Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDetails, Me.mnuCopySelected, Me.mnuCreateReport, Me.mnuSeparator1, Me.mnuSwitchAccount, Me.mnuSeparator2, Me.mnuShowOrders, Me.mnuShowFills, Me.mnuSeparator3, Me.mnuAcctActivity, Me.mnuAccountReport, Me.mnuAccountContract, Me.mnuSeperator4, Me.mnuContract, Me.mnuChart, Me.mnuQuoteBoardFromFills, Me.mnuQuoteBoardFromAccount, Me.mnuSeparator5, Me.mnuCheck1All, Me.mnuCheck2All, Me.mnuUncheck1All, Me.mnuUncheck2All, Me.mnuTradesCheck1ALL, Me.mnuTradesCheck2All, Me.mnuTradesUncheck1All, Me.mnuTradesUncheck2All})
            Me.mnuContext.Name = "ContextMenuStrip1"
            Me.mnuContext.Size = New System.Drawing.Size(221, 496)
            '
            'mnuSeparator1
            '
            Me.mnuSeparator1.Name = "mnuSeparator1"
            Me.mnuSeparator1.Size = New System.Drawing.Size(217, 6)
            Me.mnuSeparator1.Visible = False
            '
            'mnuSeparator2
            '
            Me.mnuSeparator2.Name = "mnuSeparator2"
            Me.mnuSeparator2.Size = New System.Drawing.Size(217, 6)
            Me.mnuSeparator2.Visible = False
            '
            'mnuSeparator3
            '
            Me.mnuSeparator3.Name = "mnuSeparator3"
            Me.mnuSeparator3.Size = New System.Drawing.Size(217, 6)
            Me.mnuSeparator3.Visible = False
            '
            'mnuSeperator4
            '
            Me.mnuSeperator4.Name = "mnuSeperator4"
            Me.mnuSeperator4.Size = New System.Drawing.Size(217, 6)
            Me.mnuSeperator4.Visible = False
            '
            'mnuSeparator5
            '
            Me.mnuSeparator5.Name = "mnuSeparator5"
            Me.mnuSeparator5.Size = New System.Drawing.Size(217, 6)
            Me.mnuSeparator5.Visible = False
            '
            'pgFills
            '
            Me.pgFills.ActiveCursor = Nothing
            Me.pgFills.AdvancedAsyncQueueing = True
            Me.pgFills.AllColumnsSameWidth = False
            Me.pgFills.AllowUserSorting = True
            Me.pgFills.AsyncMode = DALLEDEX.T4Grid.AsyncMode.NoCalcCells
            Me.pgFills.AsyncQueueingInterval = 100
            Me.pgFills.AutoOpenComboEditors = False
            Me.pgFills.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
            Me.pgFills.AutoSizeRowHeights = False
            Me.pgFills.BackColor = System.Drawing.SystemColors.AppWorkspace
            Me.pgFills.BestFitMaxRows = 0
            Me.pgFills.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
            Me.pgFills.ColumnHeaderHeight = 17
            Me.pgFills.ColumnHeaderVisisble = True
            Me.pgFills.ContextMenuStrip = Me.mnuContext
            Me.pgFills.DefaultRowHeight = 17
            Me.pgFills.DisplaySortGlyphs = True
            Me.pgFills.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pgFills.EditMode = DALLEDEX.T4Grid.EditMode.None
            Me.pgFills.FocusMode = DALLEDEX.T4Grid.FocusMode.Row
            Me.pgFills.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
            Me.pgFills.GridlineColor = System.Drawing.Color.DarkGray
            Me.pgFills.GridLines = DALLEDEX.T4Grid.GridLines.Both
            Me.pgFills.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Toggle
            Me.pgFills.GroupMode = DALLEDEX.T4Grid.GroupMode.NoGrouping
            Me.pgFills.GroupRowHeight = 17
            Me.pgFills.GroupRowPrefix = "%cap%: "
            Me.pgFills.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
            Me.pgFills.IndentGroups = True
            Me.pgFills.LimitRows = False
            Me.pgFills.Location = New System.Drawing.Point(0, 45)
            Me.pgFills.ManualSort = False
            Me.pgFills.Name = "pgFills"
            Me.pgFills.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Immediate
            Me.pgFills.RowHeaderVisisble = False
            Me.pgFills.RowHeaderWidth = 14
            Me.pgFills.RowIDDataIndex = -1
            Me.pgFills.RowLimit = 0
            Me.pgFills.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
            Me.pgFills.SelectionMode = DALLEDEX.T4Grid.SelectionMode.[Single]
            Me.pgFills.SelectOnRightButton = True
            Me.pgFills.ShowColumnHeaderTips = False
            Me.pgFills.Size = New System.Drawing.Size(884, 291)
            Me.pgFills.TabIndex = 3
            Me.pgFills.TabStop = False
            Me.pgFills.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.ClearTypeGridFit
            Me.pgFills.VisibleRowLimit = -1
            Me.pgFills.WheelScrollRows = 3
            Me.pgFills.WrapColumnFocus = True
            Me.pgFills.WrapRowFocus = False
            '
            'FlowLayoutPanel1
            '
            Me.FlowLayoutPanel1.AutoSize = True
            Me.FlowLayoutPanel1.Controls.Add(Me.chkSelectedAccount)
            Me.FlowLayoutPanel1.Controls.Add(Me.ddcbDay)
            Me.FlowLayoutPanel1.Controls.Add(Me.ddcbFirms)
            Me.FlowLayoutPanel1.Controls.Add(Me.ddcbExchanges)
            Me.FlowLayoutPanel1.Controls.Add(Me.ddcbChk)
            Me.FlowLayoutPanel1.Controls.Add(Me.ddcbTradeChk)
            Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
            Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 20)
            Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
            Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
            Me.FlowLayoutPanel1.Size = New System.Drawing.Size(884, 25)
            Me.FlowLayoutPanel1.TabIndex = 21
            '
            'chkSelectedAccount
            '
            Me.chkSelectedAccount.Appearance = System.Windows.Forms.Appearance.Button
            Me.chkSelectedAccount.AutoSize = True
            Me.chkSelectedAccount.BackColorDynamic = System.Drawing.Color.Empty
            Me.chkSelectedAccount.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
            Me.chkSelectedAccount.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            Me.chkSelectedAccount.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
            Me.chkSelectedAccount.CheckedForeColor = System.Drawing.SystemColors.ControlText
            Me.chkSelectedAccount.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            Me.chkSelectedAccount.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
            Me.chkSelectedAccount.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.chkSelectedAccount.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.chkSelectedAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.chkSelectedAccount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.chkSelectedAccount.Location = New System.Drawing.Point(0, 1)
            Me.chkSelectedAccount.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
            Me.chkSelectedAccount.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.chkSelectedAccount.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.chkSelectedAccount.Name = "chkSelectedAccount"
            Me.chkSelectedAccount.Size = New System.Drawing.Size(52, 23)
            Me.chkSelectedAccount.TabIndex = 0
            Me.chkSelectedAccount.TabStop = False
            Me.chkSelectedAccount.TargetReplaceColor = False
            Me.chkSelectedAccount.Text = "All Acts"
            Me.chkSelectedAccount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.chkSelectedAccount.TextChecked = "My Act"
            '
            'ddcbDay
            '
            Me.ddcbDay.AutoSize = True
            Me.ddcbDay.BackColor = System.Drawing.SystemColors.Control
            Me.ddcbDay.Checked = False
            Me.ddcbDay.DisplayCount = 8
            Me.ddcbDay.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.ddcbDay.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
            Me.ddcbDay.FontMaxSize = 20!
            Me.ddcbDay.FontMinSize = 6.0!
            Me.ddcbDay.Index = 0
            Me.ddcbDay.Label = "Day:"
            Me.ddcbDay.Location = New System.Drawing.Point(57, 1)
            Me.ddcbDay.Margin = New System.Windows.Forms.Padding(5, 1, 0, 1)
            Me.ddcbDay.Name = "ddcbDay"
            Me.ddcbDay.Size = New System.Drawing.Size(122, 18)
            Me.ddcbDay.TabIndex = 4
            Me.ddcbDay.TabStop = False
            Me.ddcbDay.TextChecked = ""
            Me.ddcbDay.UncheckItem = True
            Me.ddcbDay.UncheckItemText = "(All)"
            '
            'ddcbFirms
            '
            Me.ddcbFirms.AutoSize = True
            Me.ddcbFirms.Checked = False
            Me.ddcbFirms.DisplayCount = 8
            Me.ddcbFirms.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.ddcbFirms.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
            Me.ddcbFirms.FontMaxSize = 20!
            Me.ddcbFirms.FontMinSize = 6.0!
            Me.ddcbFirms.Index = 0
            Me.ddcbFirms.Label = "Firm:"
            Me.ddcbFirms.Location = New System.Drawing.Point(184, 1)
            Me.ddcbFirms.Margin = New System.Windows.Forms.Padding(5, 1, 0, 1)
            Me.ddcbFirms.Name = "ddcbFirms"
            Me.ddcbFirms.Size = New System.Drawing.Size(112, 18)
            Me.ddcbFirms.TabIndex = 6
            Me.ddcbFirms.TabStop = False
            Me.ddcbFirms.TextChecked = ""
            Me.ddcbFirms.UncheckItem = True
            Me.ddcbFirms.UncheckItemText = "(All)"
            '
            'ddcbExchanges
            '
            Me.ddcbExchanges.AutoSize = True
            Me.ddcbExchanges.BackColor = System.Drawing.SystemColors.Control
            Me.ddcbExchanges.Checked = False
            Me.ddcbExchanges.DisplayCount = 8
            Me.ddcbExchanges.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.ddcbExchanges.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
            Me.ddcbExchanges.FontMaxSize = 20!
            Me.ddcbExchanges.FontMinSize = 6.0!
            Me.ddcbExchanges.Index = 0
            Me.ddcbExchanges.Label = "Ex:"
            Me.ddcbExchanges.Location = New System.Drawing.Point(301, 1)
            Me.ddcbExchanges.Margin = New System.Windows.Forms.Padding(5, 1, 0, 1)
            Me.ddcbExchanges.Name = "ddcbExchanges"
            Me.ddcbExchanges.Size = New System.Drawing.Size(112, 18)
            Me.ddcbExchanges.TabIndex = 11
            Me.ddcbExchanges.TabStop = False
            Me.ddcbExchanges.TextChecked = ""
            Me.ddcbExchanges.UncheckItem = True
            Me.ddcbExchanges.UncheckItemText = "(All)"
            '
            'ddcbChk
            '
            Me.ddcbChk.AutoSize = True
            Me.ddcbChk.BackColor = System.Drawing.SystemColors.Control
            Me.ddcbChk.Checked = False
            Me.ddcbChk.DisplayCount = 8
            Me.ddcbChk.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.ddcbChk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
            Me.ddcbChk.FontMaxSize = 20!
            Me.ddcbChk.FontMinSize = 6.0!
            Me.ddcbChk.Index = 0
            Me.ddcbChk.Label = "Orders:"
            Me.ddcbChk.Location = New System.Drawing.Point(418, 1)
            Me.ddcbChk.Margin = New System.Windows.Forms.Padding(5, 1, 0, 1)
            Me.ddcbChk.Name = "ddcbChk"
            Me.ddcbChk.Size = New System.Drawing.Size(133, 18)
            Me.ddcbChk.TabIndex = 8
            Me.ddcbChk.TabStop = False
            Me.ddcbChk.TextChecked = ""
            Me.ddcbChk.UncheckItem = True
            Me.ddcbChk.UncheckItemText = "(All)"
            '
            'ddcbTradeChk
            '
            Me.ddcbTradeChk.AutoSize = True
            Me.ddcbTradeChk.BackColor = System.Drawing.SystemColors.Control
            Me.ddcbTradeChk.Checked = False
            Me.ddcbTradeChk.DisplayCount = 8
            Me.ddcbTradeChk.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            Me.ddcbTradeChk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
            Me.ddcbTradeChk.FontMaxSize = 20!
            Me.ddcbTradeChk.FontMinSize = 6.0!
            Me.ddcbTradeChk.Index = 0
            Me.ddcbTradeChk.Label = "Fills:"
            Me.ddcbTradeChk.Location = New System.Drawing.Point(556, 1)
            Me.ddcbTradeChk.Margin = New System.Windows.Forms.Padding(5, 1, 0, 1)
            Me.ddcbTradeChk.Name = "ddcbTradeChk"
            Me.ddcbTradeChk.Size = New System.Drawing.Size(118, 18)
            Me.ddcbTradeChk.TabIndex = 8
            Me.ddcbTradeChk.TabStop = False
            Me.ddcbTradeChk.TextChecked = ""
            Me.ddcbTradeChk.UncheckItem = True
            Me.ddcbTradeChk.UncheckItemText = "(All)"
            '
            'pnlHeader
            '
            Me.pnlHeader.Controls.Add(Me.pnlTabs)
            Me.pnlHeader.Controls.Add(Me.tsTools)
            Me.pnlHeader.Controls.Add(Me.lblCount)
            Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
            Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
            Me.pnlHeader.Name = "pnlHeader"
            Me.pnlHeader.Size = New System.Drawing.Size(884, 20)
            Me.pnlHeader.TabIndex = 16
            '
            'pnlTabs
            '
            Me.pnlTabs.Controls.Add(Me.ddTabs)
            Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pnlTabs.Location = New System.Drawing.Point(149, 0)
            Me.pnlTabs.Name = "pnlTabs"
            Me.pnlTabs.Size = New System.Drawing.Size(671, 20)
            Me.pnlTabs.TabIndex = 51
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
            Me.ddTabs.Size = New System.Drawing.Size(671, 20)
            Me.ddTabs.TabIndex = 34
            Me.ddTabs.TabStop = False
            '
            'tsTools
            '
            Me.tsTools.ClickThrough = True
            Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
            Me.tsTools.EnablementSuffix = ""
            Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
            Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
            Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
            Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbTools, Me.tsbQuickSort, Me.tscbLock, Me.tsbExpand, Me.tsbCollapse})
            Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
            Me.tsTools.Location = New System.Drawing.Point(0, 0)
            Me.tsTools.Name = "tsTools"
            Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
            Me.tsTools.ShowItemToolTips = False
            Me.tsTools.Size = New System.Drawing.Size(149, 20)
            Me.tsTools.TabIndex = 52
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
            Me.tssbTools.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            '
            'tsbQuickSort
            '
            Me.tsbQuickSort.AutoPopDelay = 2000
            Me.tsbQuickSort.AutoSize = False
            Me.tsbQuickSort.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tsbQuickSort.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.tsbQuickSort.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tsbQuickSort.Margin = New System.Windows.Forms.Padding(0)
            Me.tsbQuickSort.MinSize = New System.Drawing.Size(0, 0)
            Me.tsbQuickSort.Name = "tsbQuickSort"
            Me.tsbQuickSort.Size = New System.Drawing.Size(23, 20)
            '
            'tscbLock
            '
            Me.tscbLock.AutoSize = False
            Me.tscbLock.CheckOnClick = True
            Me.tscbLock.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tscbLock.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tscbLock.Margin = New System.Windows.Forms.Padding(0)
            Me.tscbLock.Name = "tscbLock"
            Me.tscbLock.Size = New System.Drawing.Size(23, 20)
            Me.tscbLock.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            '
            'tsbExpand
            '
            Me.tsbExpand.AutoPopDelay = 2000
            Me.tsbExpand.AutoSize = False
            Me.tsbExpand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tsbExpand.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.tsbExpand.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tsbExpand.Margin = New System.Windows.Forms.Padding(0)
            Me.tsbExpand.MinSize = New System.Drawing.Size(0, 0)
            Me.tsbExpand.Name = "tsbExpand"
            Me.tsbExpand.Size = New System.Drawing.Size(23, 20)
            '
            'tsbCollapse
            '
            Me.tsbCollapse.AutoPopDelay = 2000
            Me.tsbCollapse.AutoSize = False
            Me.tsbCollapse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tsbCollapse.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.tsbCollapse.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tsbCollapse.Margin = New System.Windows.Forms.Padding(0)
            Me.tsbCollapse.MinSize = New System.Drawing.Size(0, 0)
            Me.tsbCollapse.Name = "tsbCollapse"
            Me.tsbCollapse.Size = New System.Drawing.Size(23, 20)
            Me.tsbCollapse.Text = "ToolStripButton3"
            '
            'lblCount
            '
            Me.lblCount.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
            Me.lblCount.Dock = System.Windows.Forms.DockStyle.Right
            Me.lblCount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.lblCount.Location = New System.Drawing.Point(820, 0)
            Me.lblCount.Name = "lblCount"
            Me.lblCount.OverrideGlobalFlatStyle = True
            Me.lblCount.Size = New System.Drawing.Size(64, 20)
            Me.lblCount.TabIndex = 0
            Me.lblCount.Text = "0"
            Me.lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            '
            'picFocus
            '
            Me.picFocus.Location = New System.Drawing.Point(0, 0)
            Me.picFocus.Name = "picFocus"
            Me.picFocus.Size = New System.Drawing.Size(12, 20)
            Me.picFocus.TabIndex = 14
            Me.picFocus.TabStop = False
            '
            'ttTips
            '
            Me.ttTips.AutoPopDelay = 2000
            Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
            Me.ttTips.InitialDelay = 500
            Me.ttTips.ReshowDelay = 4000
            '
            'mnuDetails
            '
            Me.mnuDetails.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuDetails.Name = "mnuDetails"
            Me.mnuDetails.Size = New System.Drawing.Size(220, 22)
            Me.mnuDetails.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuDetails.Text = "Order Details"
            Me.mnuDetails.Visible = False
            '
            'mnuCopySelected
            '
            Me.mnuCopySelected.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuCopySelected.Name = "mnuCopySelected"
            Me.mnuCopySelected.Size = New System.Drawing.Size(220, 22)
            Me.mnuCopySelected.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuCopySelected.Text = "Copy Selected Rows"
            Me.mnuCopySelected.Visible = False
            '
            'mnuCreateReport
            '
            Me.mnuCreateReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuCreateReport.Name = "mnuCreateReport"
            Me.mnuCreateReport.Size = New System.Drawing.Size(220, 22)
            Me.mnuCreateReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuCreateReport.Text = "Email Report"
            '
            'mnuSwitchAccount
            '
            Me.mnuSwitchAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuSwitchAccount.Name = "mnuSwitchAccount"
            Me.mnuSwitchAccount.Size = New System.Drawing.Size(220, 22)
            Me.mnuSwitchAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuSwitchAccount.Text = "Switch Account"
            '
            'mnuShowOrders
            '
            Me.mnuShowOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuShowOrders.Name = "mnuShowOrders"
            Me.mnuShowOrders.Size = New System.Drawing.Size(220, 22)
            Me.mnuShowOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuShowOrders.Text = "Show Orders"
            '
            'mnuShowFills
            '
            Me.mnuShowFills.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuShowFills.Name = "mnuShowFills"
            Me.mnuShowFills.Size = New System.Drawing.Size(220, 22)
            Me.mnuShowFills.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuShowFills.Text = "Show Fills"
            '
            'mnuAcctActivity
            '
            Me.mnuAcctActivity.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuAcctActivity.Name = "mnuAcctActivity"
            Me.mnuAcctActivity.Size = New System.Drawing.Size(220, 22)
            Me.mnuAcctActivity.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuAcctActivity.Text = "Show Account Activity"
            '
            'mnuAccountReport
            '
            Me.mnuAccountReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuAccountReport.Name = "mnuAccountReport"
            Me.mnuAccountReport.Size = New System.Drawing.Size(220, 22)
            Me.mnuAccountReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuAccountReport.Text = "Show Account Report"
            '
            'mnuAccountContract
            '
            Me.mnuAccountContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuAccountContract.Name = "mnuAccountContract"
            Me.mnuAccountContract.Size = New System.Drawing.Size(220, 22)
            Me.mnuAccountContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuAccountContract.Text = "Show Account Contract"
            '
            'mnuContract
            '
            Me.mnuContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuContract.Name = "mnuContract"
            Me.mnuContract.Size = New System.Drawing.Size(220, 22)
            Me.mnuContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuContract.Text = "Trade Contract"
            Me.mnuContract.Visible = False
            '
            'mnuChart
            '
            Me.mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuChart.Name = "mnuChart"
            Me.mnuChart.Size = New System.Drawing.Size(220, 22)
            Me.mnuChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuChart.Text = "Chart"
            '
            'mnuQuoteBoardFromFills
            '
            Me.mnuQuoteBoardFromFills.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuQuoteBoardFromFills.Name = "mnuQuoteBoardFromFills"
            Me.mnuQuoteBoardFromFills.Size = New System.Drawing.Size(220, 22)
            Me.mnuQuoteBoardFromFills.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuQuoteBoardFromFills.Text = "Quote Board From Fills"
            Me.mnuQuoteBoardFromFills.Visible = False
            '
            'mnuQuoteBoardFromAccount
            '
            Me.mnuQuoteBoardFromAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuQuoteBoardFromAccount.Name = "mnuQuoteBoardFromAccount"
            Me.mnuQuoteBoardFromAccount.Size = New System.Drawing.Size(220, 22)
            Me.mnuQuoteBoardFromAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuQuoteBoardFromAccount.Text = "Quote Board From Account"
            '
            'mnuCheck1All
            '
            Me.mnuCheck1All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuCheck1All.Name = "mnuCheck1All"
            Me.mnuCheck1All.Size = New System.Drawing.Size(220, 22)
            Me.mnuCheck1All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuCheck1All.Text = "Orders Check 1 All"
            '
            'mnuCheck2All
            '
            Me.mnuCheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuCheck2All.Name = "mnuCheck2All"
            Me.mnuCheck2All.Size = New System.Drawing.Size(220, 22)
            Me.mnuCheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuCheck2All.Text = "Orders Check 2 All"
            '
            'mnuUncheck1All
            '
            Me.mnuUncheck1All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuUncheck1All.Name = "mnuUncheck1All"
            Me.mnuUncheck1All.Size = New System.Drawing.Size(220, 22)
            Me.mnuUncheck1All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuUncheck1All.Text = "Orders Uncheck 1 All"
            '
            'mnuUncheck2All
            '
            Me.mnuUncheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuUncheck2All.Name = "mnuUncheck2All"
            Me.mnuUncheck2All.Size = New System.Drawing.Size(220, 22)
            Me.mnuUncheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuUncheck2All.Text = "Orders Uncheck 2 All"
            '
            'mnuTradesCheck1ALL
            '
            Me.mnuTradesCheck1ALL.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuTradesCheck1ALL.Name = "mnuTradesCheck1ALL"
            Me.mnuTradesCheck1ALL.Size = New System.Drawing.Size(220, 22)
            Me.mnuTradesCheck1ALL.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuTradesCheck1ALL.Text = "Fills Check 1 All"
            '
            'mnuTradesCheck2All
            '
            Me.mnuTradesCheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuTradesCheck2All.Name = "mnuTradesCheck2All"
            Me.mnuTradesCheck2All.Size = New System.Drawing.Size(220, 22)
            Me.mnuTradesCheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuTradesCheck2All.Text = "Fills Check 2 All"
            '
            'mnuTradesUncheck1All
            '
            Me.mnuTradesUncheck1All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuTradesUncheck1All.Name = "mnuTradesUncheck1All"
            Me.mnuTradesUncheck1All.Size = New System.Drawing.Size(220, 22)
            Me.mnuTradesUncheck1All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuTradesUncheck1All.Text = "Fills Uncheck 1 All"
            '
            'mnuTradesUncheck2All
            '
            Me.mnuTradesUncheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.mnuTradesUncheck2All.Name = "mnuTradesUncheck2All"
            Me.mnuTradesUncheck2All.Size = New System.Drawing.Size(220, 22)
            Me.mnuTradesUncheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            Me.mnuTradesUncheck2All.Text = "Fills Uncheck 2 All"
            '
            'FillBookGrid
            '
            Me.Controls.Add(Me.pgFills)
            Me.Controls.Add(Me.FlowLayoutPanel1)
            Me.Controls.Add(Me.pnlHeader)
            Me.Controls.Add(Me.picFocus)
            Me.ForeColor = System.Drawing.Color.Black
            Me.Name = "FillBookGrid"
            Me.Size = New System.Drawing.Size(884, 336)
            Me.mnuContext.ResumeLayout(False)
            Me.FlowLayoutPanel1.ResumeLayout(False)
            Me.FlowLayoutPanel1.PerformLayout()
            Me.pnlHeader.ResumeLayout(False)
            Me.pnlHeader.PerformLayout()
            Me.pnlTabs.ResumeLayout(False)
            Me.pnlTabs.PerformLayout()
            Me.tsTools.ResumeLayout(False)
            Me.tsTools.PerformLayout()
            CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

#End Region

    End Class

End Namespace
