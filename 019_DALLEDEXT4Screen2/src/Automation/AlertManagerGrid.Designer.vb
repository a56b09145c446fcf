Namespace Automation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AlertManagerGrid
    Inherits DALLEDEX.T4Screen2.ctlCoreBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing Then
                If moFlashTimer IsNot Nothing Then
                    moFlashTimer.Dispose()
                    moFlashTimer = Nothing
                End If
                moAlertData = Nothing
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the control designer
    'It can be modified using the control designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuDetails = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuRevise = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuReviseToMarket = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuRequestStatus = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPull = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSwitchAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuActivateQueuedOrder = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuManageQueuedOrder = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuWorkingToQueued = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuBustFilledQueued = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShowOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuShowFills = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAcctActivity = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAccountReport = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuAccountContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuSeperator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuContract = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuChart = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuQuoteBoardFromOrders = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.mnuQuoteBoardFromAccount = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.pgTasks = New DALLEDEX.T4Screen2.PerfGrid()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.mnuContext.SuspendLayout()
        Me.pnlHeader.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuContext
        '
        Me.mnuContext.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDetails, Me.mnuRevise, Me.mnuReviseToMarket, Me.mnuRequestStatus, Me.mnuSeperator1, Me.mnuPull, Me.mnuSeperator2, Me.mnuSwitchAccount, Me.mnuSeperator3, Me.mnuActivateQueuedOrder, Me.mnuManageQueuedOrder, Me.mnuWorkingToQueued, Me.mnuBustFilledQueued, Me.mnuSeperator4, Me.mnuShowOrders, Me.mnuShowFills, Me.mnuSeperator5, Me.mnuAcctActivity, Me.mnuAccountReport, Me.mnuAccountContract, Me.mnuSeperator6, Me.mnuContract, Me.mnuChart, Me.mnuQuoteBoardFromOrders, Me.mnuQuoteBoardFromAccount})
        Me.mnuContext.Name = "ContextMenuStrip1"
        Me.mnuContext.Size = New System.Drawing.Size(260, 496)
        '
        'mnuDetails
        '
        Me.mnuDetails.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuDetails.Name = "mnuDetails"
        Me.mnuDetails.Size = New System.Drawing.Size(259, 24)
        Me.mnuDetails.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuDetails.Text = "Details"
        Me.mnuDetails.Visible = False
        '
        'mnuRevise
        '
        Me.mnuRevise.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuRevise.Name = "mnuRevise"
        Me.mnuRevise.Size = New System.Drawing.Size(259, 24)
        Me.mnuRevise.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuRevise.Text = "Revise"
        Me.mnuRevise.Visible = False
        '
        'mnuReviseToMarket
        '
        Me.mnuReviseToMarket.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuReviseToMarket.Name = "mnuReviseToMarket"
        Me.mnuReviseToMarket.Size = New System.Drawing.Size(259, 24)
        Me.mnuReviseToMarket.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuReviseToMarket.Text = "Revise To Market"
        Me.mnuReviseToMarket.Visible = False
        '
        'mnuRequestStatus
        '
        Me.mnuRequestStatus.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuRequestStatus.Name = "mnuRequestStatus"
        Me.mnuRequestStatus.Size = New System.Drawing.Size(259, 24)
        Me.mnuRequestStatus.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuRequestStatus.Text = "Request Status"
        Me.mnuRequestStatus.Visible = False
        '
        'mnuSeperator1
        '
        Me.mnuSeperator1.Name = "mnuSeperator1"
        Me.mnuSeperator1.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator1.Visible = False
        '
        'mnuPull
        '
        Me.mnuPull.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuPull.Name = "mnuPull"
        Me.mnuPull.Size = New System.Drawing.Size(259, 24)
        Me.mnuPull.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuPull.Text = "Pull"
        Me.mnuPull.Visible = False
        '
        'mnuSeperator2
        '
        Me.mnuSeperator2.Name = "mnuSeperator2"
        Me.mnuSeperator2.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator2.Visible = False
        '
        'mnuSwitchAccount
        '
        Me.mnuSwitchAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuSwitchAccount.Name = "mnuSwitchAccount"
        Me.mnuSwitchAccount.Size = New System.Drawing.Size(259, 24)
        Me.mnuSwitchAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuSwitchAccount.Text = "Switch Account"
        '
        'mnuSeperator3
        '
        Me.mnuSeperator3.Name = "mnuSeperator3"
        Me.mnuSeperator3.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator3.Visible = False
        '
        'mnuActivateQueuedOrder
        '
        Me.mnuActivateQueuedOrder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuActivateQueuedOrder.Name = "mnuActivateQueuedOrder"
        Me.mnuActivateQueuedOrder.Size = New System.Drawing.Size(259, 24)
        Me.mnuActivateQueuedOrder.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuActivateQueuedOrder.Text = "Activate Queued Orders"
        Me.mnuActivateQueuedOrder.Visible = False
        '
        'mnuManageQueuedOrder
        '
        Me.mnuManageQueuedOrder.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuManageQueuedOrder.Name = "mnuManageQueuedOrder"
        Me.mnuManageQueuedOrder.Size = New System.Drawing.Size(259, 24)
        Me.mnuManageQueuedOrder.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuManageQueuedOrder.Text = "Manage Queued Order"
        Me.mnuManageQueuedOrder.Visible = False
        '
        'mnuWorkingToQueued
        '
        Me.mnuWorkingToQueued.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuWorkingToQueued.Name = "mnuWorkingToQueued"
        Me.mnuWorkingToQueued.Size = New System.Drawing.Size(259, 24)
        Me.mnuWorkingToQueued.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuWorkingToQueued.Text = "Working to Queued"
        Me.mnuWorkingToQueued.Visible = False
        '
        'mnuBustFilledQueued
        '
        Me.mnuBustFilledQueued.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuBustFilledQueued.Name = "mnuBustFilledQueued"
        Me.mnuBustFilledQueued.Size = New System.Drawing.Size(259, 24)
        Me.mnuBustFilledQueued.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuBustFilledQueued.Text = "Bust Filled Queued"
        Me.mnuBustFilledQueued.Visible = False
        '
        'mnuSeperator4
        '
        Me.mnuSeperator4.Name = "mnuSeperator4"
        Me.mnuSeperator4.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator4.Visible = False
        '
        'mnuShowOrders
        '
        Me.mnuShowOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuShowOrders.Name = "mnuShowOrders"
        Me.mnuShowOrders.Size = New System.Drawing.Size(259, 24)
        Me.mnuShowOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuShowOrders.Text = "Show Orders"
        '
        'mnuShowFills
        '
        Me.mnuShowFills.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuShowFills.Name = "mnuShowFills"
        Me.mnuShowFills.Size = New System.Drawing.Size(259, 24)
        Me.mnuShowFills.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuShowFills.Text = "Show Fills"
        '
        'mnuSeperator5
        '
        Me.mnuSeperator5.Name = "mnuSeperator5"
        Me.mnuSeperator5.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator5.Visible = False
        '
        'mnuAcctActivity
        '
        Me.mnuAcctActivity.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAcctActivity.Name = "mnuAcctActivity"
        Me.mnuAcctActivity.Size = New System.Drawing.Size(259, 24)
        Me.mnuAcctActivity.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAcctActivity.Text = "Show Account Activty"
        '
        'mnuAccountReport
        '
        Me.mnuAccountReport.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAccountReport.Name = "mnuAccountReport"
        Me.mnuAccountReport.Size = New System.Drawing.Size(259, 24)
        Me.mnuAccountReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAccountReport.Text = "Show Account Report"
        '
        'mnuAccountContract
        '
        Me.mnuAccountContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuAccountContract.Name = "mnuAccountContract"
        Me.mnuAccountContract.Size = New System.Drawing.Size(259, 24)
        Me.mnuAccountContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuAccountContract.Text = "Show Account Contract"
        '
        'mnuSeperator6
        '
        Me.mnuSeperator6.Name = "mnuSeperator6"
        Me.mnuSeperator6.Size = New System.Drawing.Size(256, 6)
        Me.mnuSeperator6.Visible = False
        '
        'mnuContract
        '
        Me.mnuContract.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuContract.Name = "mnuContract"
        Me.mnuContract.Size = New System.Drawing.Size(259, 24)
        Me.mnuContract.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuContract.Text = "Trade Contract"
        Me.mnuContract.Visible = False
        '
        'mnuChart
        '
        Me.mnuChart.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuChart.Name = "mnuChart"
        Me.mnuChart.Size = New System.Drawing.Size(259, 24)
        Me.mnuChart.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuChart.Text = "Chart"
        '
        'mnuQuoteBoardFromOrders
        '
        Me.mnuQuoteBoardFromOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuQuoteBoardFromOrders.Name = "mnuQuoteBoardFromOrders"
        Me.mnuQuoteBoardFromOrders.Size = New System.Drawing.Size(259, 24)
        Me.mnuQuoteBoardFromOrders.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuQuoteBoardFromOrders.Text = "Quote Board From Orders"
        '
        'mnuQuoteBoardFromAccount
        '
        Me.mnuQuoteBoardFromAccount.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuQuoteBoardFromAccount.Name = "mnuQuoteBoardFromAccount"
        Me.mnuQuoteBoardFromAccount.Size = New System.Drawing.Size(259, 24)
        Me.mnuQuoteBoardFromAccount.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.mnuQuoteBoardFromAccount.Text = "Quote Board From Account"
        '
        'pgTasks
        '
        Me.pgTasks.AdvancedAsyncQueueing = True
        Me.pgTasks.AllColumnsSameWidth = False
        Me.pgTasks.AllowUserSorting = True
        Me.pgTasks.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Sync
        Me.pgTasks.AsyncQueueingInterval = 100
        Me.pgTasks.AutoOpenComboEditors = False
        Me.pgTasks.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgTasks.AutoSizeRowHeights = False
        Me.pgTasks.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgTasks.BestFitMaxRows = 0
        Me.pgTasks.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgTasks.ColumnHeaderHeight = 19
        Me.pgTasks.ColumnHeaderVisisble = True
        Me.pgTasks.DefaultRowHeight = 19
        Me.pgTasks.DisplaySortGlyphs = True
        Me.pgTasks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgTasks.EditMode = DALLEDEX.T4Grid.EditMode.Standard
        Me.pgTasks.FocusMode = DALLEDEX.T4Grid.FocusMode.Columns
        Me.pgTasks.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgTasks.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgTasks.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
        Me.pgTasks.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Auto
        Me.pgTasks.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.pgTasks.GroupRowHeight = 17
        Me.pgTasks.GroupRowPrefix = "%cap%: "
        Me.pgTasks.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.pgTasks.IndentGroups = True
        Me.pgTasks.LimitRows = False
        Me.pgTasks.Location = New System.Drawing.Point(0, 20)
        Me.pgTasks.ManualSort = False
        Me.pgTasks.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.pgTasks.Name = "pgTasks"
        Me.pgTasks.PruneMethod = DALLEDEX.T4Grid.PruneMethod.All
        Me.pgTasks.RowHeaderVisisble = False
        Me.pgTasks.RowHeaderWidth = 14
        Me.pgTasks.RowIDDataIndex = -1
        Me.pgTasks.RowLimit = 0
        Me.pgTasks.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Grids
        Me.pgTasks.SelectionMode = DALLEDEX.T4Grid.SelectionMode.MultiContiguousExtended
        Me.pgTasks.SelectOnRightButton = True
        Me.pgTasks.ShowColumnHeaderTips = False
        Me.pgTasks.Size = New System.Drawing.Size(675, 965)
        Me.pgTasks.TabIndex = 0
        Me.pgTasks.Text = "T4Grid1"
        Me.pgTasks.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.AntiAlias
        Me.pgTasks.VisibleRowLimit = -1
        Me.pgTasks.WheelScrollRows = 3
        Me.pgTasks.WrapColumnFocus = True
        Me.pgTasks.WrapRowFocus = False
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.pnlTabs)
        Me.pnlHeader.Controls.Add(Me.tsTools)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(675, 20)
        Me.pnlHeader.TabIndex = 17
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.ddTabs)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTabs.Location = New System.Drawing.Point(29, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(646, 20)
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
        Me.ddTabs.MinimumSize = New System.Drawing.Size(20, 20)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Stretch
        Me.ddTabs.Size = New System.Drawing.Size(646, 20)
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
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(29, 20)
        Me.tsTools.TabIndex = 52
        '
        'tsbProperties
        '
        Me.tsbProperties.AutoPopDelay = 2000
        Me.tsbProperties.AutoSize = False
        Me.tsbProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbProperties.Margin = New System.Windows.Forms.Padding(0, 0, 6, 0)
        Me.tsbProperties.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbProperties.Name = "tsbProperties"
        Me.tsbProperties.Size = New System.Drawing.Size(23, 20)
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'AlertManagerGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pgTasks)
        Me.Controls.Add(Me.pnlHeader)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.Name = "AlertManagerGrid"
        Me.Size = New System.Drawing.Size(675, 985)
        Me.mnuContext.ResumeLayout(False)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pgTasks As PerfGrid
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuDetails As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuRevise As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuReviseToMarket As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuRequestStatus As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPull As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSwitchAccount As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuActivateQueuedOrder As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuManageQueuedOrder As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuWorkingToQueued As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuBustFilledQueued As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShowOrders As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuShowFills As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAcctActivity As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuAccountReport As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuAccountContract As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuContract As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuChart As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuQuoteBoardFromOrders As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuQuoteBoardFromAccount As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents pnlTabs As System.Windows.Forms.Panel
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents tsTools As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents tsbProperties As DALLEDEX.APIPlus.ToolStripBetterButton
End Class
End Namespace
