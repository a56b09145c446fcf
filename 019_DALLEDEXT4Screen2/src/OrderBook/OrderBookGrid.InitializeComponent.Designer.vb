Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Imports T4.Definitions

Namespace OrderBook
    Partial Public Class OrderBookGrid
        Inherits ctlCoreBase
        Implements APIPlus.ISettings

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            components = New System.ComponentModel.Container()
            ttTips = New DALLEDEX.APIPlus.BetterTip()
            sfdSave = New System.Windows.Forms.SaveFileDialog()
            tmrHighlight = New System.Windows.Forms.Timer(components)
            ofdFile = New System.Windows.Forms.OpenFileDialog()
            mnuContext = New System.Windows.Forms.ContextMenuStrip(components)
            mnuDetails = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuRevise = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuReviseToMarket = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuRequestStatus = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator1 = New System.Windows.Forms.ToolStripSeparator()
            mnuPull = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator2 = New System.Windows.Forms.ToolStripSeparator()
            mnuSwitchAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator3 = New System.Windows.Forms.ToolStripSeparator()
            mnuActivateQueuedOrder = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuManageQueuedOrder = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuWorkingToQueued = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuBustFilledQueued = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator4 = New System.Windows.Forms.ToolStripSeparator()
            mnuShowOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuShowFills = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator5 = New System.Windows.Forms.ToolStripSeparator()
            mnuAcctActivity = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuAccountReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuAccountContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeperator6 = New System.Windows.Forms.ToolStripSeparator()
            mnuContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuQuoteBoardFromOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuQuoteBoardFromAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuSeparator7 = New System.Windows.Forms.ToolStripSeparator()
            mnuCheck1All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuUncheck1All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuCheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            mnuUncheck2All = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            pgOrders = New DALLEDEX.T4Screen2.PerfGrid()
            picFocus = New System.Windows.Forms.PictureBox()
            pnlFilterBar = New System.Windows.Forms.Panel()
            bbEditContracts = New DALLEDEX.APIPlus.BetterButton2()
            bcbContracts = New DALLEDEX.APIPlus.BetterCheckboxButton2()
            bldlContract = New DALLEDEX.APIPlus.BetterLeftDocLabel()
            bbEditExchanges = New DALLEDEX.APIPlus.BetterButton2()
            bcbExchanges = New DALLEDEX.APIPlus.BetterCheckboxButton2()
            bldlExchange = New DALLEDEX.APIPlus.BetterLeftDocLabel()
            ddcbChk = New DALLEDEX.T4Screen2.DropDownCheckBox()
            bldlChk = New DALLEDEX.APIPlus.BetterLeftDocLabel()
            ddcbFirms = New DALLEDEX.T4Screen2.DropDownCheckBox()
            bldlFirm = New DALLEDEX.APIPlus.BetterLeftDocLabel()
            chkSelectedAccount = New DALLEDEX.APIPlus.BetterCheckboxButton2()
            pnlHeader = New System.Windows.Forms.Panel()
            pnlTabs = New System.Windows.Forms.Panel()
            ddTabs = New DropDownTabStrip2()
            tsTools = New DALLEDEX.APIPlus.ToolStripEX()
            tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
            tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
            tsbQuickSort = New DALLEDEX.APIPlus.ToolStripBetterButton()
            tsbFilter = New DALLEDEX.APIPlus.ToolStripBetterButton()
            tsbExpand = New DALLEDEX.APIPlus.ToolStripBetterButton()
            tscbLock = New DALLEDEX.APIPlus.ToolStripCheckButton()
            tsbCollapse = New DALLEDEX.APIPlus.ToolStripBetterButton()
            tsbPull = New DALLEDEX.APIPlus.ToolStripBetterButton()
            lblCount = New DALLEDEX.APIPlus.BetterLabel2()
            pnlTicket = New System.Windows.Forms.Panel()
            pnlTicketControl = New System.Windows.Forms.Panel()
            bbCancel = New DALLEDEX.APIPlus.BetterButton2()
            pnlCancelSpace = New System.Windows.Forms.Panel()
            bbTicketPull = New DALLEDEX.APIPlus.BetterButton2()
            pnlTicketPullSpace = New System.Windows.Forms.Panel()
            bbRevise = New DALLEDEX.APIPlus.BetterButton2()
            pnlReviseSpace = New System.Windows.Forms.Panel()
            numPrice = New DALLEDEX.T4Screen2.NumPicker2()
            lblLimit = New DALLEDEX.APIPlus.BetterLabel2()
            numVol = New DALLEDEX.T4Screen2.NumPicker2()
            lblVol = New DALLEDEX.APIPlus.BetterLabel2()
            bbTicket = New DALLEDEX.APIPlus.BetterButton2()
            lblMarket = New DALLEDEX.APIPlus.BetterLabel2()
            mnuContext.SuspendLayout()
            CType(picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
            pnlFilterBar.SuspendLayout()
            pnlHeader.SuspendLayout()
            pnlTabs.SuspendLayout()
            tsTools.SuspendLayout()
            pnlTicket.SuspendLayout()
            pnlTicketControl.SuspendLayout()
            SuspendLayout()
            ' 
            ' ttTips
            ' 
            ttTips.AutoPopDelay = 2000
            ttTips.BackColor = System.Drawing.Color.FromArgb(CByte(255), CByte(255), CByte(225))
            ttTips.InitialDelay = 500
            ttTips.ReshowDelay = 4000
            ' 
            ' sfdSave
            ' 
            ' 
            ' tmrHighlight
            ' 
            tmrHighlight.Interval = 250
            ' 
            ' ofdFile
            ' 
            ' 
            ' mnuContext
            ' 
            mnuContext.ImageScalingSize = New System.Drawing.Size(20, 20)
            mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {mnuDetails, mnuRevise, mnuReviseToMarket, mnuRequestStatus, mnuSeperator1, mnuPull, mnuSeperator2, mnuSwitchAccount, mnuSeperator3, mnuActivateQueuedOrder, mnuManageQueuedOrder, mnuWorkingToQueued, mnuBustFilledQueued, mnuSeperator4, mnuShowOrders, mnuShowFills, mnuSeperator5, mnuAcctActivity, mnuAccountReport, mnuAccountContract, mnuSeperator6, mnuContract, mnuChart, mnuQuoteBoardFromOrders, mnuQuoteBoardFromAccount, mnuSeparator7, mnuCheck1All, mnuUncheck1All, mnuCheck2All, mnuUncheck2All})
            mnuContext.Name = "ContextMenuStrip1"
            mnuContext.Size = New System.Drawing.Size(221, 574)
            ' 
            ' mnuDetails
            ' 
            mnuDetails.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuDetails.Name = "mnuDetails"
            mnuDetails.Size = New System.Drawing.Size(220, 22)
            mnuDetails.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuDetails.Text = "Details"
            mnuDetails.Visible = False
            ' 
            ' mnuRevise
            ' 
            mnuRevise.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuRevise.Name = "mnuRevise"
            mnuRevise.Size = New System.Drawing.Size(220, 22)
            mnuRevise.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuRevise.Text = "Revise"
            mnuRevise.Visible = False
            ' 
            ' mnuReviseToMarket
            ' 
            mnuReviseToMarket.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuReviseToMarket.Name = "mnuReviseToMarket"
            mnuReviseToMarket.Size = New System.Drawing.Size(220, 22)
            mnuReviseToMarket.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuReviseToMarket.Text = "Revise To Market"
            mnuReviseToMarket.Visible = False
            ' 
            ' mnuRequestStatus
            ' 
            mnuRequestStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuRequestStatus.Name = "mnuRequestStatus"
            mnuRequestStatus.Size = New System.Drawing.Size(220, 22)
            mnuRequestStatus.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuRequestStatus.Text = "Request Status"
            mnuRequestStatus.Visible = False
            ' 
            ' mnuSeperator1
            ' 
            mnuSeperator1.Name = "mnuSeperator1"
            mnuSeperator1.Size = New System.Drawing.Size(217, 6)
            mnuSeperator1.Visible = False
            ' 
            ' mnuPull
            ' 
            mnuPull.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuPull.Name = "mnuPull"
            mnuPull.Size = New System.Drawing.Size(220, 22)
            mnuPull.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuPull.Text = "Pull"
            mnuPull.Visible = False
            ' 
            ' mnuSeperator2
            ' 
            mnuSeperator2.Name = "mnuSeperator2"
            mnuSeperator2.Size = New System.Drawing.Size(217, 6)
            mnuSeperator2.Visible = False
            ' 
            ' mnuSwitchAccount
            ' 
            mnuSwitchAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuSwitchAccount.Name = "mnuSwitchAccount"
            mnuSwitchAccount.Size = New System.Drawing.Size(220, 22)
            mnuSwitchAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuSwitchAccount.Text = "Switch Account"
            ' 
            ' mnuSeperator3
            ' 
            mnuSeperator3.Name = "mnuSeperator3"
            mnuSeperator3.Size = New System.Drawing.Size(217, 6)
            mnuSeperator3.Visible = False
            ' 
            ' mnuActivateQueuedOrder
            ' 
            mnuActivateQueuedOrder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuActivateQueuedOrder.Name = "mnuActivateQueuedOrder"
            mnuActivateQueuedOrder.Size = New System.Drawing.Size(220, 22)
            mnuActivateQueuedOrder.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuActivateQueuedOrder.Text = "Activate Queued Orders"
            mnuActivateQueuedOrder.Visible = False
            ' 
            ' mnuManageQueuedOrder
            ' 
            mnuManageQueuedOrder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuManageQueuedOrder.Name = "mnuManageQueuedOrder"
            mnuManageQueuedOrder.Size = New System.Drawing.Size(220, 22)
            mnuManageQueuedOrder.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuManageQueuedOrder.Text = "Manage Queued Order"
            mnuManageQueuedOrder.Visible = False
            ' 
            ' mnuWorkingToQueued
            ' 
            mnuWorkingToQueued.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuWorkingToQueued.Name = "mnuWorkingToQueued"
            mnuWorkingToQueued.Size = New System.Drawing.Size(220, 22)
            mnuWorkingToQueued.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuWorkingToQueued.Text = "Working to Queued"
            mnuWorkingToQueued.Visible = False
            ' 
            ' mnuBustFilledQueued
            ' 
            mnuBustFilledQueued.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuBustFilledQueued.Name = "mnuBustFilledQueued"
            mnuBustFilledQueued.Size = New System.Drawing.Size(220, 22)
            mnuBustFilledQueued.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuBustFilledQueued.Text = "Bust Filled Queued"
            mnuBustFilledQueued.Visible = False
            ' 
            ' mnuSeperator4
            ' 
            mnuSeperator4.Name = "mnuSeperator4"
            mnuSeperator4.Size = New System.Drawing.Size(217, 6)
            mnuSeperator4.Visible = False
            ' 
            ' mnuShowOrders
            ' 
            mnuShowOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuShowOrders.Name = "mnuShowOrders"
            mnuShowOrders.Size = New System.Drawing.Size(220, 22)
            mnuShowOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuShowOrders.Text = "Show Orders"
            ' 
            ' mnuShowFills
            ' 
            mnuShowFills.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuShowFills.Name = "mnuShowFills"
            mnuShowFills.Size = New System.Drawing.Size(220, 22)
            mnuShowFills.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuShowFills.Text = "Show Fills"
            ' 
            ' mnuSeperator5
            ' 
            mnuSeperator5.Name = "mnuSeperator5"
            mnuSeperator5.Size = New System.Drawing.Size(217, 6)
            mnuSeperator5.Visible = False
            ' 
            ' mnuAcctActivity
            ' 
            mnuAcctActivity.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuAcctActivity.Name = "mnuAcctActivity"
            mnuAcctActivity.Size = New System.Drawing.Size(220, 22)
            mnuAcctActivity.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuAcctActivity.Text = "Show Account Activty"
            ' 
            ' mnuAccountReport
            ' 
            mnuAccountReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuAccountReport.Name = "mnuAccountReport"
            mnuAccountReport.Size = New System.Drawing.Size(220, 22)
            mnuAccountReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuAccountReport.Text = "Show Account Report"
            ' 
            ' mnuAccountContract
            ' 
            mnuAccountContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuAccountContract.Name = "mnuAccountContract"
            mnuAccountContract.Size = New System.Drawing.Size(220, 22)
            mnuAccountContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuAccountContract.Text = "Show Account Contract"
            ' 
            ' mnuSeperator6
            ' 
            mnuSeperator6.Name = "mnuSeperator6"
            mnuSeperator6.Size = New System.Drawing.Size(217, 6)
            mnuSeperator6.Visible = False
            ' 
            ' mnuContract
            ' 
            mnuContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuContract.Name = "mnuContract"
            mnuContract.Size = New System.Drawing.Size(220, 22)
            mnuContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuContract.Text = "Trade Contract"
            mnuContract.Visible = False
            ' 
            ' mnuChart
            ' 
            mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuChart.Name = "mnuChart"
            mnuChart.Size = New System.Drawing.Size(220, 22)
            mnuChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuChart.Text = "Chart"
            ' 
            ' mnuQuoteBoardFromOrders
            ' 
            mnuQuoteBoardFromOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuQuoteBoardFromOrders.Name = "mnuQuoteBoardFromOrders"
            mnuQuoteBoardFromOrders.Size = New System.Drawing.Size(220, 22)
            mnuQuoteBoardFromOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuQuoteBoardFromOrders.Text = "Quote Board From Orders"
            ' 
            ' mnuQuoteBoardFromAccount
            ' 
            mnuQuoteBoardFromAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuQuoteBoardFromAccount.Name = "mnuQuoteBoardFromAccount"
            mnuQuoteBoardFromAccount.Size = New System.Drawing.Size(220, 22)
            mnuQuoteBoardFromAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuQuoteBoardFromAccount.Text = "Quote Board From Account"
            ' 
            ' mnuSeparator7
            ' 
            mnuSeparator7.Name = "mnuSeparator7"
            mnuSeparator7.Size = New System.Drawing.Size(217, 6)
            mnuSeparator7.Visible = False
            ' 
            ' mnuCheck1All
            ' 
            mnuCheck1All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuCheck1All.Name = "mnuCheck1All"
            mnuCheck1All.Size = New System.Drawing.Size(220, 22)
            mnuCheck1All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuCheck1All.Text = "Check 1 All"
            ' 
            ' mnuUncheck1All
            ' 
            mnuUncheck1All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuUncheck1All.Name = "mnuUncheck1All"
            mnuUncheck1All.Size = New System.Drawing.Size(220, 22)
            mnuUncheck1All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuUncheck1All.Text = "Uncheck 1 All"
            ' 
            ' mnuCheck2All
            ' 
            mnuCheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuCheck2All.Name = "mnuCheck2All"
            mnuCheck2All.Size = New System.Drawing.Size(220, 22)
            mnuCheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuCheck2All.Text = "Check 2 All"
            ' 
            ' mnuUncheck2All
            ' 
            mnuUncheck2All.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            mnuUncheck2All.Name = "mnuUncheck2All"
            mnuUncheck2All.Size = New System.Drawing.Size(220, 22)
            mnuUncheck2All.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            mnuUncheck2All.Text = "Uncheck 2 All"
            ' 
            ' pgOrders
            ' 
            pgOrders.ActiveCursor = Nothing
            pgOrders.AdvancedAsyncQueueing = True
            pgOrders.AllColumnsSameWidth = False
            pgOrders.AllowUserSorting = True
            pgOrders.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
            pgOrders.AsyncQueueingInterval = 100
            pgOrders.AutoOpenComboEditors = False
            pgOrders.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
            pgOrders.AutoSizeRowHeights = False
            pgOrders.BackColor = System.Drawing.SystemColors.AppWorkspace
            pgOrders.BestFitMaxRows = 0
            pgOrders.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
            pgOrders.ColumnHeaderHeight = 17
            pgOrders.ColumnHeaderVisisble = True
            pgOrders.ContextMenuStrip = mnuContext
            pgOrders.DefaultRowHeight = 17
            pgOrders.DisplaySortGlyphs = True
            pgOrders.Dock = System.Windows.Forms.DockStyle.Fill
            pgOrders.EditMode = DALLEDEX.T4Grid.EditMode.None
            pgOrders.FocusMode = DALLEDEX.T4Grid.FocusMode.Row
            pgOrders.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
            pgOrders.GridlineColor = System.Drawing.Color.DarkGray
            pgOrders.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
            pgOrders.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
            pgOrders.GroupMode = DALLEDEX.T4Grid.GroupMode.None
            pgOrders.GroupRowHeight = 17
            pgOrders.GroupRowPrefix = "%cap%: "
            pgOrders.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
            pgOrders.IndentGroups = True
            pgOrders.LimitRows = False
            pgOrders.Location = New System.Drawing.Point(0, 40)
            pgOrders.ManualSort = False
            pgOrders.Name = "pgOrders"
            pgOrders.PruneMethod = DALLEDEX.T4Grid.PruneMethod.HitCount
            pgOrders.RowHeaderVisisble = False
            pgOrders.RowHeaderWidth = 14
            pgOrders.RowIDDataIndex = -1
            pgOrders.RowLimit = 0
            pgOrders.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Direct
            pgOrders.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Cell
            pgOrders.SelectOnRightButton = True
            pgOrders.ShowColumnHeaderTips = False
            pgOrders.Size = New System.Drawing.Size(884, 236)
            pgOrders.TabIndex = 3
            pgOrders.TabStop = False
            pgOrders.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Framework
            pgOrders.VisibleRowLimit = -1
            pgOrders.WheelScrollRows = 3
            pgOrders.WrapColumnFocus = True
            pgOrders.WrapRowFocus = False
            ' 
            ' picFocus
            ' 
            picFocus.Location = New System.Drawing.Point(-100, -100)
            picFocus.Name = "picFocus"
            picFocus.Size = New System.Drawing.Size(24, 26)
            picFocus.TabIndex = 14
            picFocus.TabStop = False
            ' 
            ' pnlFilterBar
            ' 
            pnlFilterBar.Controls.Add(bbEditContracts)
            pnlFilterBar.Controls.Add(bcbContracts)
            pnlFilterBar.Controls.Add(bldlContract)
            pnlFilterBar.Controls.Add(bbEditExchanges)
            pnlFilterBar.Controls.Add(bcbExchanges)
            pnlFilterBar.Controls.Add(bldlExchange)
            pnlFilterBar.Controls.Add(ddcbChk)
            pnlFilterBar.Controls.Add(bldlChk)
            pnlFilterBar.Controls.Add(ddcbFirms)
            pnlFilterBar.Controls.Add(bldlFirm)
            pnlFilterBar.Controls.Add(chkSelectedAccount)
            pnlFilterBar.Dock = System.Windows.Forms.DockStyle.Top
            pnlFilterBar.Location = New System.Drawing.Point(0, 20)
            pnlFilterBar.Name = "pnlFilterBar"
            pnlFilterBar.Padding = New System.Windows.Forms.Padding(0, 1, 0, 1)
            pnlFilterBar.Size = New System.Drawing.Size(884, 20)
            pnlFilterBar.TabIndex = 20
            ' 
            ' bbEditContracts
            ' 
            bbEditContracts.BackColorDynamic = System.Drawing.Color.Empty
            bbEditContracts.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbEditContracts.CheckedBackColor = System.Drawing.SystemColors.Control
            bbEditContracts.CheckedForeColor = System.Drawing.Color.Black
            bbEditContracts.Dock = System.Windows.Forms.DockStyle.Left
            bbEditContracts.FlatAppearance.BorderSize = 0
            bbEditContracts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbEditContracts.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbEditContracts.Location = New System.Drawing.Point(550, 1)
            bbEditContracts.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbEditContracts.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbEditContracts.Name = "bbEditContracts"
            bbEditContracts.Size = New System.Drawing.Size(16, 18)
            bbEditContracts.TabIndex = 66
            bbEditContracts.TargetReplaceColor = False
            bbEditContracts.Text = "..."
            bbEditContracts.ToolTipText = Nothing
            bbEditContracts.UseVisualStyleBackColor = True
            ' 
            ' bcbContracts
            ' 
            bcbContracts.Appearance = System.Windows.Forms.Appearance.Button
            bcbContracts.AutoSize = True
            bcbContracts.AutoSizeIncludeCheckedText = True
            bcbContracts.BackColorDynamic = System.Drawing.Color.Empty
            bcbContracts.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bcbContracts.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bcbContracts.CheckedForeColor = System.Drawing.SystemColors.ControlText
            bcbContracts.Dock = System.Windows.Forms.DockStyle.Left
            bcbContracts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bcbContracts.Location = New System.Drawing.Point(474, 1)
            bcbContracts.MinimumSize = New System.Drawing.Size(76, 18)
            bcbContracts.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bcbContracts.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bcbContracts.Name = "bcbContracts"
            bcbContracts.Size = New System.Drawing.Size(76, 18)
            bcbContracts.TabIndex = 68
            bcbContracts.TargetReplaceColor = False
            bcbContracts.Text = "All"
            bcbContracts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            bcbContracts.TextChecked = Nothing
            bcbContracts.UseVisualStyleBackColor = True
            ' 
            ' bldlContract
            ' 
            bldlContract.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bldlContract.Dock = System.Windows.Forms.DockStyle.Left
            bldlContract.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bldlContract.Location = New System.Drawing.Point(444, 1)
            bldlContract.Name = "bldlContract"
            bldlContract.Size = New System.Drawing.Size(30, 18)
            bldlContract.TabIndex = 74
            bldlContract.Text = "     C:"
            bldlContract.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            bldlContract.TextPadding = New System.Windows.Forms.Padding(0)
            ' 
            ' bbEditExchanges
            ' 
            bbEditExchanges.BackColorDynamic = System.Drawing.Color.Empty
            bbEditExchanges.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbEditExchanges.CheckedBackColor = System.Drawing.SystemColors.Control
            bbEditExchanges.CheckedForeColor = System.Drawing.Color.Black
            bbEditExchanges.Dock = System.Windows.Forms.DockStyle.Left
            bbEditExchanges.FlatAppearance.BorderSize = 0
            bbEditExchanges.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbEditExchanges.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbEditExchanges.Location = New System.Drawing.Point(428, 1)
            bbEditExchanges.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbEditExchanges.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbEditExchanges.Name = "bbEditExchanges"
            bbEditExchanges.Size = New System.Drawing.Size(16, 18)
            bbEditExchanges.TabIndex = 65
            bbEditExchanges.TargetReplaceColor = False
            bbEditExchanges.Text = "..."
            bbEditExchanges.ToolTipText = Nothing
            bbEditExchanges.UseVisualStyleBackColor = True
            ' 
            ' bcbExchanges
            ' 
            bcbExchanges.Appearance = System.Windows.Forms.Appearance.Button
            bcbExchanges.AutoSize = True
            bcbExchanges.AutoSizeIncludeCheckedText = True
            bcbExchanges.BackColorDynamic = System.Drawing.Color.Empty
            bcbExchanges.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bcbExchanges.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bcbExchanges.CheckedForeColor = System.Drawing.SystemColors.ControlText
            bcbExchanges.Dock = System.Windows.Forms.DockStyle.Left
            bcbExchanges.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bcbExchanges.Location = New System.Drawing.Point(344, 1)
            bcbExchanges.MinimumSize = New System.Drawing.Size(84, 18)
            bcbExchanges.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bcbExchanges.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bcbExchanges.Name = "bcbExchanges"
            bcbExchanges.Size = New System.Drawing.Size(84, 18)
            bcbExchanges.TabIndex = 67
            bcbExchanges.TargetReplaceColor = False
            bcbExchanges.Text = "All"
            bcbExchanges.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            bcbExchanges.TextChecked = Nothing
            bcbExchanges.UseVisualStyleBackColor = True
            ' 
            ' bldlExchange
            ' 
            bldlExchange.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bldlExchange.Dock = System.Windows.Forms.DockStyle.Left
            bldlExchange.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bldlExchange.Location = New System.Drawing.Point(309, 1)
            bldlExchange.Name = "bldlExchange"
            bldlExchange.Size = New System.Drawing.Size(35, 18)
            bldlExchange.TabIndex = 73
            bldlExchange.Text = "     Ex:"
            bldlExchange.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            bldlExchange.TextPadding = New System.Windows.Forms.Padding(0)
            ' 
            ' ddcbChk
            ' 
            ddcbChk.AutoSize = True
            ddcbChk.BackColor = System.Drawing.SystemColors.Control
            ddcbChk.Checked = False
            ddcbChk.DisplayCount = 8
            ddcbChk.Dock = System.Windows.Forms.DockStyle.Left
            ddcbChk.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            ddcbChk.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F)
            ddcbChk.FontMaxSize = 20F
            ddcbChk.FontMinSize = 6F
            ddcbChk.Index = 0
            ddcbChk.Location = New System.Drawing.Point(231, 1)
            ddcbChk.Name = "ddcbChk"
            ddcbChk.Size = New System.Drawing.Size(78, 18)
            ddcbChk.TabIndex = 64
            ddcbChk.TabStop = False
            ddcbChk.TextChecked = ""
            ddcbChk.UncheckItem = True
            ddcbChk.UncheckItemText = "(All)"
            ' 
            ' bldlChk
            ' 
            bldlChk.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bldlChk.Dock = System.Windows.Forms.DockStyle.Left
            bldlChk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bldlChk.Location = New System.Drawing.Point(175, 1)
            bldlChk.Name = "bldlChk"
            bldlChk.Size = New System.Drawing.Size(56, 18)
            bldlChk.TabIndex = 71
            bldlChk.Text = "     Orders:"
            bldlChk.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            bldlChk.TextPadding = New System.Windows.Forms.Padding(0)
            ' 
            ' ddcbFirms
            ' 
            ddcbFirms.AutoSize = True
            ddcbFirms.Checked = False
            ddcbFirms.DisplayCount = 8
            ddcbFirms.Dock = System.Windows.Forms.DockStyle.Left
            ddcbFirms.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleCenter
            ddcbFirms.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25F)
            ddcbFirms.FontMaxSize = 20F
            ddcbFirms.FontMinSize = 6F
            ddcbFirms.Index = 0
            ddcbFirms.Location = New System.Drawing.Point(97, 1)
            ddcbFirms.Name = "ddcbFirms"
            ddcbFirms.Size = New System.Drawing.Size(78, 18)
            ddcbFirms.TabIndex = 61
            ddcbFirms.TabStop = False
            ddcbFirms.TextChecked = ""
            ddcbFirms.UncheckItem = True
            ddcbFirms.UncheckItemText = "(All)"
            ' 
            ' bldlFirm
            ' 
            bldlFirm.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bldlFirm.Dock = System.Windows.Forms.DockStyle.Left
            bldlFirm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bldlFirm.Location = New System.Drawing.Point(52, 1)
            bldlFirm.Name = "bldlFirm"
            bldlFirm.Size = New System.Drawing.Size(45, 18)
            bldlFirm.TabIndex = 21
            bldlFirm.Text = "     Firm:"
            bldlFirm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            bldlFirm.TextPadding = New System.Windows.Forms.Padding(0)
            ' 
            ' chkSelectedAccount
            ' 
            chkSelectedAccount.Appearance = System.Windows.Forms.Appearance.Button
            chkSelectedAccount.AutoSizeIncludeCheckedText = False
            chkSelectedAccount.BackColorDynamic = System.Drawing.Color.Empty
            chkSelectedAccount.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            chkSelectedAccount.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            chkSelectedAccount.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            chkSelectedAccount.CheckedForeColor = System.Drawing.SystemColors.ControlText
            chkSelectedAccount.Dock = System.Windows.Forms.DockStyle.Left
            chkSelectedAccount.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            chkSelectedAccount.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            chkSelectedAccount.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            chkSelectedAccount.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            chkSelectedAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            chkSelectedAccount.Location = New System.Drawing.Point(0, 1)
            chkSelectedAccount.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            chkSelectedAccount.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            chkSelectedAccount.Name = "chkSelectedAccount"
            chkSelectedAccount.Size = New System.Drawing.Size(52, 18)
            chkSelectedAccount.TabIndex = 28
            chkSelectedAccount.TabStop = False
            chkSelectedAccount.TargetReplaceColor = False
            chkSelectedAccount.Text = "All Acts"
            chkSelectedAccount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            chkSelectedAccount.TextChecked = "My Act"
            ' 
            ' pnlHeader
            ' 
            pnlHeader.Controls.Add(pnlTabs)
            pnlHeader.Controls.Add(tsTools)
            pnlHeader.Controls.Add(lblCount)
            pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
            pnlHeader.Location = New System.Drawing.Point(0, 0)
            pnlHeader.Name = "pnlHeader"
            pnlHeader.Size = New System.Drawing.Size(884, 20)
            pnlHeader.TabIndex = 16
            ' 
            ' pnlTabs
            ' 
            pnlTabs.Controls.Add(ddTabs)
            pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
            pnlTabs.Location = New System.Drawing.Point(209, 0)
            pnlTabs.Name = "pnlTabs"
            pnlTabs.Size = New System.Drawing.Size(611, 20)
            pnlTabs.TabIndex = 51
            ' 
            ' ddTabs
            ' 
            ddTabs.AllowNoActiveTab = False
            ddTabs.AutoSize = True
            ddTabs.Dock = System.Windows.Forms.DockStyle.Top
            ddTabs.DockPaddingAll = 0
            ddTabs.FontMaxSize = 20F
            ddTabs.FontMinSize = 6F
            ddTabs.HideScroll = False
            ddTabs.Location = New System.Drawing.Point(0, 0)
            ddTabs.MinimumSize = New System.Drawing.Size(20, 20)
            ddTabs.Name = "ddTabs"
            ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.None
            ddTabs.Size = New System.Drawing.Size(611, 20)
            ddTabs.TabIndex = 34
            ddTabs.TabStop = False
            ' 
            ' tsTools
            ' 
            tsTools.ClickThrough = True
            tsTools.Dock = System.Windows.Forms.DockStyle.Left
            tsTools.EnablementSuffix = ""
            tsTools.GripMargin = New System.Windows.Forms.Padding(0)
            tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
            tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
            tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {tsbProperties, tssbTools, tsbQuickSort, tsbFilter, tsbExpand, tscbLock, tsbCollapse, tsbPull})
            tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
            tsTools.Location = New System.Drawing.Point(0, 0)
            tsTools.Name = "tsTools"
            tsTools.Padding = New System.Windows.Forms.Padding(0)
            tsTools.ShowItemToolTips = False
            tsTools.Size = New System.Drawing.Size(209, 20)
            tsTools.TabIndex = 52
            ' 
            ' tsbProperties
            ' 
            tsbProperties.AutoPopDelay = 2000
            tsbProperties.AutoSize = False
            tsbProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbProperties.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbProperties.Margin = New System.Windows.Forms.Padding(0)
            tsbProperties.MinSize = New System.Drawing.Size(0, 0)
            tsbProperties.Name = "tsbProperties"
            tsbProperties.Size = New System.Drawing.Size(23, 20)
            ' 
            ' tssbTools
            ' 
            tssbTools.AutoSize = False
            tssbTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tssbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tssbTools.ImageTransparentColor = System.Drawing.Color.Magenta
            tssbTools.Margin = New System.Windows.Forms.Padding(0)
            tssbTools.Name = "tssbTools"
            tssbTools.Size = New System.Drawing.Size(32, 20)
            tssbTools.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            ' 
            ' tsbQuickSort
            ' 
            tsbQuickSort.AutoPopDelay = 2000
            tsbQuickSort.AutoSize = False
            tsbQuickSort.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbQuickSort.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbQuickSort.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbQuickSort.Margin = New System.Windows.Forms.Padding(0)
            tsbQuickSort.MinSize = New System.Drawing.Size(0, 0)
            tsbQuickSort.Name = "tsbQuickSort"
            tsbQuickSort.Size = New System.Drawing.Size(23, 20)
            ' 
            ' tsbFilter
            ' 
            tsbFilter.AutoPopDelay = 2000
            tsbFilter.AutoSize = False
            tsbFilter.CheckOnClick = True
            tsbFilter.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbFilter.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbFilter.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbFilter.Margin = New System.Windows.Forms.Padding(0)
            tsbFilter.MinSize = New System.Drawing.Size(0, 0)
            tsbFilter.Name = "tsbFilter"
            tsbFilter.Size = New System.Drawing.Size(23, 20)
            ' 
            ' tsbExpand
            ' 
            tsbExpand.AutoPopDelay = 2000
            tsbExpand.AutoSize = False
            tsbExpand.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbExpand.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbExpand.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbExpand.Margin = New System.Windows.Forms.Padding(0)
            tsbExpand.MinSize = New System.Drawing.Size(0, 0)
            tsbExpand.Name = "tsbExpand"
            tsbExpand.Size = New System.Drawing.Size(23, 20)
            ' 
            ' tscbLock
            ' 
            tscbLock.AutoSize = False
            tscbLock.CheckOnClick = True
            tscbLock.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tscbLock.ImageTransparentColor = System.Drawing.Color.Magenta
            tscbLock.Margin = New System.Windows.Forms.Padding(0)
            tscbLock.Name = "tscbLock"
            tscbLock.Size = New System.Drawing.Size(23, 20)
            tscbLock.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
            ' 
            ' tsbCollapse
            ' 
            tsbCollapse.AutoPopDelay = 2000
            tsbCollapse.AutoSize = False
            tsbCollapse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbCollapse.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbCollapse.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbCollapse.Margin = New System.Windows.Forms.Padding(0)
            tsbCollapse.MinSize = New System.Drawing.Size(0, 0)
            tsbCollapse.Name = "tsbCollapse"
            tsbCollapse.Size = New System.Drawing.Size(23, 4)
            tsbCollapse.Text = "ToolStripButton3"
            ' 
            ' tsbPull
            ' 
            tsbPull.AutoPopDelay = 2000
            tsbPull.AutoSize = False
            tsbPull.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            tsbPull.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            tsbPull.ImageTransparentColor = System.Drawing.Color.Magenta
            tsbPull.Margin = New System.Windows.Forms.Padding(8, 0, 8, 0)
            tsbPull.MinSize = New System.Drawing.Size(0, 0)
            tsbPull.Name = "tsbPull"
            tsbPull.Size = New System.Drawing.Size(23, 20)
            tsbPull.Text = "ToolStripButton1"
            ' 
            ' lblCount
            ' 
            lblCount.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            lblCount.Dock = System.Windows.Forms.DockStyle.Right
            lblCount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            lblCount.Location = New System.Drawing.Point(820, 0)
            lblCount.Name = "lblCount"
            lblCount.Size = New System.Drawing.Size(64, 20)
            lblCount.TabIndex = 0
            lblCount.Text = "0"
            lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            ' 
            ' pnlTicket
            ' 
            pnlTicket.Controls.Add(pnlTicketControl)
            pnlTicket.Controls.Add(lblMarket)
            pnlTicket.Dock = System.Windows.Forms.DockStyle.Bottom
            pnlTicket.Enabled = False
            pnlTicket.Font = New System.Drawing.Font("Arial", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            pnlTicket.Location = New System.Drawing.Point(0, 276)
            pnlTicket.Name = "pnlTicket"
            pnlTicket.Padding = New System.Windows.Forms.Padding(4, 0, 0, 4)
            pnlTicket.Size = New System.Drawing.Size(884, 60)
            pnlTicket.TabIndex = 19
            pnlTicket.Visible = False
            ' 
            ' pnlTicketControl
            ' 
            pnlTicketControl.Controls.Add(bbCancel)
            pnlTicketControl.Controls.Add(pnlCancelSpace)
            pnlTicketControl.Controls.Add(bbTicketPull)
            pnlTicketControl.Controls.Add(pnlTicketPullSpace)
            pnlTicketControl.Controls.Add(bbRevise)
            pnlTicketControl.Controls.Add(pnlReviseSpace)
            pnlTicketControl.Controls.Add(numPrice)
            pnlTicketControl.Controls.Add(lblLimit)
            pnlTicketControl.Controls.Add(numVol)
            pnlTicketControl.Controls.Add(lblVol)
            pnlTicketControl.Controls.Add(bbTicket)
            pnlTicketControl.Dock = System.Windows.Forms.DockStyle.Fill
            pnlTicketControl.Location = New System.Drawing.Point(4, 32)
            pnlTicketControl.Name = "pnlTicketControl"
            pnlTicketControl.Size = New System.Drawing.Size(880, 24)
            pnlTicketControl.TabIndex = 11
            ' 
            ' bbCancel
            ' 
            bbCancel.BackColorDynamic = System.Drawing.Color.Empty
            bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            bbCancel.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
            bbCancel.CheckedForeColor = System.Drawing.Color.Black
            bbCancel.Dock = System.Windows.Forms.DockStyle.Left
            bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            bbCancel.FlatAppearance.BorderSize = 0
            bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbCancel.ImageIndex = 0
            bbCancel.Location = New System.Drawing.Point(598, 0)
            bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbCancel.Name = "bbCancel"
            bbCancel.OverrideGlobalFlatStyle = True
            bbCancel.Size = New System.Drawing.Size(80, 24)
            bbCancel.TabIndex = 4
            bbCancel.TargetReplaceColor = False
            bbCancel.Text = "Cancel"
            bbCancel.ToolTipText = Nothing
            ' 
            ' pnlCancelSpace
            ' 
            pnlCancelSpace.Dock = System.Windows.Forms.DockStyle.Left
            pnlCancelSpace.Location = New System.Drawing.Point(586, 0)
            pnlCancelSpace.Name = "pnlCancelSpace"
            pnlCancelSpace.Size = New System.Drawing.Size(12, 24)
            pnlCancelSpace.TabIndex = 4
            ' 
            ' bbTicketPull
            ' 
            bbTicketPull.BackColorDynamic = System.Drawing.Color.Empty
            bbTicketPull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            bbTicketPull.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbTicketPull.CheckedBackColor = System.Drawing.SystemColors.Control
            bbTicketPull.CheckedForeColor = System.Drawing.Color.Black
            bbTicketPull.Dock = System.Windows.Forms.DockStyle.Left
            bbTicketPull.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            bbTicketPull.FlatAppearance.BorderSize = 0
            bbTicketPull.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bbTicketPull.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbTicketPull.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbTicketPull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbTicketPull.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbTicketPull.ImageIndex = 0
            bbTicketPull.Location = New System.Drawing.Point(506, 0)
            bbTicketPull.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbTicketPull.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbTicketPull.Name = "bbTicketPull"
            bbTicketPull.OverrideGlobalFlatStyle = True
            bbTicketPull.Size = New System.Drawing.Size(80, 24)
            bbTicketPull.TabIndex = 3
            bbTicketPull.TargetReplaceColor = False
            bbTicketPull.Text = "Pull"
            bbTicketPull.ToolTipText = Nothing
            ' 
            ' pnlTicketPullSpace
            ' 
            pnlTicketPullSpace.Dock = System.Windows.Forms.DockStyle.Left
            pnlTicketPullSpace.Location = New System.Drawing.Point(494, 0)
            pnlTicketPullSpace.Name = "pnlTicketPullSpace"
            pnlTicketPullSpace.Size = New System.Drawing.Size(12, 24)
            pnlTicketPullSpace.TabIndex = 3
            ' 
            ' bbRevise
            ' 
            bbRevise.BackColorDynamic = System.Drawing.Color.Empty
            bbRevise.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            bbRevise.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbRevise.CheckedBackColor = System.Drawing.SystemColors.Control
            bbRevise.CheckedForeColor = System.Drawing.Color.Black
            bbRevise.Dock = System.Windows.Forms.DockStyle.Left
            bbRevise.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            bbRevise.FlatAppearance.BorderSize = 0
            bbRevise.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bbRevise.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbRevise.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbRevise.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbRevise.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbRevise.ImageIndex = 0
            bbRevise.Location = New System.Drawing.Point(414, 0)
            bbRevise.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbRevise.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbRevise.Name = "bbRevise"
            bbRevise.OverrideGlobalFlatStyle = True
            bbRevise.Size = New System.Drawing.Size(80, 24)
            bbRevise.TabIndex = 2
            bbRevise.TargetReplaceColor = False
            bbRevise.Text = "Revise"
            bbRevise.ToolTipText = Nothing
            ' 
            ' pnlReviseSpace
            ' 
            pnlReviseSpace.Dock = System.Windows.Forms.DockStyle.Left
            pnlReviseSpace.Location = New System.Drawing.Point(402, 0)
            pnlReviseSpace.Name = "pnlReviseSpace"
            pnlReviseSpace.Size = New System.Drawing.Size(12, 24)
            pnlReviseSpace.TabIndex = 2
            ' 
            ' numPrice
            ' 
            numPrice.BackColor = System.Drawing.SystemColors.Control
            numPrice.BackColorDynamic = System.Drawing.Color.Empty
            numPrice.BorderColor = System.Drawing.Color.Black
            numPrice.BorderWidth = 1
            numPrice.Dock = System.Windows.Forms.DockStyle.Left
            numPrice.DropDownBackColor = System.Drawing.SystemColors.Control
            numPrice.DropDownForeColor = System.Drawing.Color.Black
            numPrice.EditorBackColor = System.Drawing.Color.White
            numPrice.EditorForeColor = System.Drawing.Color.Black
            numPrice.EnableDropDown = True
            numPrice.ForeColor = System.Drawing.Color.Black
            numPrice.HighlightOnFocus = False
            numPrice.InitializeEditor = Nothing
            numPrice.Location = New System.Drawing.Point(275, 0)
            numPrice.Market = Nothing
            numPrice.Maximum = New Decimal(New Integer() {1410065407, 2, 0, 0})
            numPrice.Minimum = New Decimal(New Integer() {1410065407, 2, 0, -2147483648})
            numPrice.Multiline = False
            numPrice.Name = "numPrice"
            numPrice.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
            numPrice.Padding = New System.Windows.Forms.Padding(1)
            numPrice.PadFixedSizeIndex = 0
            numPrice.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
            numPrice.ReadOnly = False
            numPrice.Size = New System.Drawing.Size(127, 24)
            numPrice.TabIndex = 1
            numPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            numPrice.TextFieldWidth = 89
            numPrice.UnroundedPrice = False
            numPrice.Value = CType(New Decimal(New Integer() {0, 0, 0, 0}), System.Nullable(Of Decimal))
            ' 
            ' lblLimit
            ' 
            lblLimit.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            lblLimit.Dock = System.Windows.Forms.DockStyle.Left
            lblLimit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            lblLimit.Location = New System.Drawing.Point(219, 0)
            lblLimit.Name = "lblLimit"
            lblLimit.OverrideGlobalFlatStyle = True
            lblLimit.Size = New System.Drawing.Size(56, 24)
            lblLimit.TabIndex = 1
            lblLimit.Text = "Limit:"
            lblLimit.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            ' 
            ' numVol
            ' 
            numVol.BackColor = System.Drawing.SystemColors.Control
            numVol.BackColorDynamic = System.Drawing.Color.Empty
            numVol.BorderColor = System.Drawing.Color.Black
            numVol.BorderWidth = 1
            numVol.Dock = System.Windows.Forms.DockStyle.Left
            numVol.DropDownBackColor = System.Drawing.SystemColors.Control
            numVol.DropDownForeColor = System.Drawing.Color.Black
            numVol.EditorBackColor = System.Drawing.Color.White
            numVol.EditorForeColor = System.Drawing.Color.Black
            numVol.EnableDropDown = True
            numVol.ForeColor = System.Drawing.Color.Black
            numVol.HighlightOnFocus = False
            numVol.InitializeEditor = Nothing
            numVol.Location = New System.Drawing.Point(92, 0)
            numVol.Market = Nothing
            numVol.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
            numVol.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
            numVol.Multiline = False
            numVol.Name = "numVol"
            numVol.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
            numVol.Padding = New System.Windows.Forms.Padding(1)
            numVol.PadFixedSizeIndex = 0
            numVol.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
            numVol.ReadOnly = False
            numVol.Size = New System.Drawing.Size(127, 24)
            numVol.TabIndex = 0
            numVol.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
            numVol.TextFieldWidth = 89
            numVol.UnroundedPrice = False
            numVol.Value = CType(New Decimal(New Integer() {0, 0, 0, 0}), System.Nullable(Of Decimal))
            ' 
            ' lblVol
            ' 
            lblVol.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            lblVol.Dock = System.Windows.Forms.DockStyle.Left
            lblVol.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            lblVol.Location = New System.Drawing.Point(48, 0)
            lblVol.Name = "lblVol"
            lblVol.OverrideGlobalFlatStyle = True
            lblVol.Size = New System.Drawing.Size(44, 24)
            lblVol.TabIndex = 0
            lblVol.Text = "Vol:"
            lblVol.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            ' 
            ' bbTicket
            ' 
            bbTicket.BackColorDynamic = System.Drawing.Color.Empty
            bbTicket.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            bbTicket.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            bbTicket.CheckedBackColor = System.Drawing.SystemColors.Control
            bbTicket.CheckedForeColor = System.Drawing.Color.Black
            bbTicket.Dock = System.Windows.Forms.DockStyle.Left
            bbTicket.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            bbTicket.FlatAppearance.BorderSize = 0
            bbTicket.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CByte(221), CByte(221), CByte(248))
            bbTicket.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbTicket.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbTicket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            bbTicket.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
            bbTicket.ImageIndex = 0
            bbTicket.Location = New System.Drawing.Point(0, 0)
            bbTicket.MouseDownBackcolor = System.Drawing.Color.FromArgb(CByte(133), CByte(146), CByte(181))
            bbTicket.MouseOverBackcolor = System.Drawing.Color.FromArgb(CByte(182), CByte(189), CByte(210))
            bbTicket.Name = "bbTicket"
            bbTicket.OverrideGlobalFlatStyle = True
            bbTicket.Size = New System.Drawing.Size(48, 24)
            bbTicket.TabIndex = 5
            bbTicket.TargetReplaceColor = False
            bbTicket.Text = "TKT"
            bbTicket.ToolTipText = Nothing
            ' 
            ' lblMarket
            ' 
            lblMarket.BorderColor = System.Drawing.Color.FromArgb(CByte(128), CByte(128), CByte(128))
            lblMarket.Dock = System.Windows.Forms.DockStyle.Top
            lblMarket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            lblMarket.Location = New System.Drawing.Point(4, 0)
            lblMarket.Name = "lblMarket"
            lblMarket.OverrideGlobalFlatStyle = True
            lblMarket.Size = New System.Drawing.Size(880, 32)
            lblMarket.TabIndex = 10
            lblMarket.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            ' 
            ' OrderBookGrid
            ' 
            Controls.Add(pgOrders)
            Controls.Add(picFocus)
            Controls.Add(pnlFilterBar)
            Controls.Add(pnlHeader)
            Controls.Add(pnlTicket)
            ForeColor = System.Drawing.Color.Black
            Name = "OrderBookGrid"
            Size = New System.Drawing.Size(884, 336)
            mnuContext.ResumeLayout(False)
            CType(picFocus, System.ComponentModel.ISupportInitialize).EndInit()
            pnlFilterBar.ResumeLayout(False)
            pnlFilterBar.PerformLayout()
            pnlHeader.ResumeLayout(False)
            pnlHeader.PerformLayout()
            pnlTabs.ResumeLayout(False)
            pnlTabs.PerformLayout()
            tsTools.ResumeLayout(False)
            tsTools.PerformLayout()
            pnlTicket.ResumeLayout(False)
            pnlTicketControl.ResumeLayout(False)
            ResumeLayout(False)
        End Sub
    End Class

End Namespace
