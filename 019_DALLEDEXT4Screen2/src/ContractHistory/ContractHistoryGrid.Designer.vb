Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace ContractHistory
    Partial Class ContractHistoryGrid
        Inherits ctlCoreBase

        'UserControl overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then

                'dispose any stuff created that we don't need persisted after close here
                If moContractGroup IsNot Nothing Then
                    moContractGroup.Dispose()
                End If

                If moStrategyItemManagers IsNot Nothing Then
                    For Each oManager In moStrategyItemManagers.Values
                        oManager.Dispose()
                    Next
                    moStrategyItemManagers = Nothing
                End If

                'Required by the Windows Form Designer
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
            Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
            Me.mnuTrade = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuSendToSolver = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuSave = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuContractHistory = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuOptionBoard = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuFaSTBoard = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.mnuClear = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
            Me.pnlHeader = New System.Windows.Forms.Panel()
            Me.ddTabs = New DropDownTabStrip2()
            Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
            Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.tssbPrint = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
            Me.wsbNew = New WindowSplitButton2()
            Me.tsbNew = New DALLEDEX.APIPlus.ToolStripBetterButton()
            Me.tscbLock = New DALLEDEX.APIPlus.ToolStripCheckButton()
            Me.tsmfMarketFilter = New ToolStripContractGroupMarketFilterButton()
            Me.pgMarket = New PerfGrid()
            Me.mnuContext.SuspendLayout()
            Me.pnlHeader.SuspendLayout()
            Me.tsTools.SuspendLayout()
            Me.SuspendLayout()
            '
            'ttTips
            '
            Me.ttTips.AutoPopDelay = 2000
            Me.ttTips.BackColor = System.Drawing.Color.FromArgb(255, 255, 225)
            Me.ttTips.InitialDelay = 500
            Me.ttTips.ReshowDelay = 4000
            '
            'mnuContext
            '
            Me.mnuContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTrade, Me.mnuSendToSolver, Me.mnuSave, Me.mnuContractHistory, Me.mnuOptionBoard, Me.mnuFaSTBoard, Me.mnuClear})
            Me.mnuContext.Name = "mnuContext"
            Me.mnuContext.ShowCheckMargin = True
            Me.mnuContext.ShowImageMargin = False
            Me.mnuContext.Size = New System.Drawing.Size(162, 158)
            '
            'mnuTrade
            '
            Me.mnuTrade.Name = "mnuTrade"
            Me.mnuTrade.Size = New System.Drawing.Size(161, 22)
            Me.mnuTrade.Text = "Trade Contract"
            '
            'mnuSendToSolver
            '
            Me.mnuSendToSolver.Name = "mnuSendToSolver"
            Me.mnuSendToSolver.Size = New System.Drawing.Size(161, 22)
            Me.mnuSendToSolver.Text = "Send To Solver"
            '
            'mnuSave
            '
            Me.mnuSave.Name = "mnuSave"
            Me.mnuSave.Size = New System.Drawing.Size(161, 22)
            Me.mnuSave.Text = "Save Strategy"
            '
            'mnuContractHistory
            '
            Me.mnuContractHistory.Name = "mnuContractHistory"
            Me.mnuContractHistory.Size = New System.Drawing.Size(161, 22)
            Me.mnuContractHistory.Text = "Contract History"
            '
            'mnuOptionBoard
            '
            Me.mnuOptionBoard.Name = "mnuOptionBoard"
            Me.mnuOptionBoard.Size = New System.Drawing.Size(161, 22)
            Me.mnuOptionBoard.Text = "Option Board"
            '
            'mnuFaSTBoard
            '
            Me.mnuFaSTBoard.Name = "mnuFaSTBoard"
            Me.mnuFaSTBoard.Size = New System.Drawing.Size(161, 22)
            Me.mnuFaSTBoard.Text = "FaST Board"
            '
            'mnuClear
            '
            Me.mnuClear.Name = "mnuClear"
            Me.mnuClear.Size = New System.Drawing.Size(161, 22)
            Me.mnuClear.Text = "Clear..."
            '
            'pnlHeader
            '
            Me.pnlHeader.Controls.Add(Me.ddTabs)
            Me.pnlHeader.Controls.Add(Me.tsTools)
            Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
            Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
            Me.pnlHeader.Name = "pnlHeader"
            Me.pnlHeader.Size = New System.Drawing.Size(304, 20)
            Me.pnlHeader.TabIndex = 44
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
            Me.ddTabs.Location = New System.Drawing.Point(172, 0)
            Me.ddTabs.Name = "ddTabs"
            Me.ddTabs.ScaleMode = ImageScaleMode.None
            Me.ddTabs.Size = New System.Drawing.Size(132, 20)
            Me.ddTabs.TabIndex = 45
            Me.ddTabs.TabStop = False
            '
            'tsTools
            '
            Me.tsTools.AutoSize = False
            Me.tsTools.ClickThrough = True
            Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
            Me.tsTools.EnablementSuffix = ""
            Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
            Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
            Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
            Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbPrint, Me.wsbNew, Me.tsbNew, Me.tscbLock, Me.tsmfMarketFilter})
            Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
            Me.tsTools.Location = New System.Drawing.Point(0, 0)
            Me.tsTools.Margin = New System.Windows.Forms.Padding(0, 0, 20, 0)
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
            'tssbPrint
            '
            Me.tssbPrint.AutoSize = False
            Me.tssbPrint.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tssbPrint.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tssbPrint.Margin = New System.Windows.Forms.Padding(0)
            Me.tssbPrint.Name = "tssbPrint"
            Me.tssbPrint.Size = New System.Drawing.Size(32, 23)
            Me.tssbPrint.SpecialButtonType = SpecialButtonType.None
            Me.tssbPrint.Text = "ToolStripSplitButton1"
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
            Me.wsbNew.Margin = New System.Windows.Forms.Padding(0)
            Me.wsbNew.Name = "wsbNew"
            Me.wsbNew.Size = New System.Drawing.Size(32, 23)
            Me.wsbNew.SpecialButton = SpecialButtonType.None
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
            'tscbLock
            '
            Me.tscbLock.AutoSize = False
            Me.tscbLock.CheckOnClick = True
            Me.tscbLock.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tscbLock.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tscbLock.Margin = New System.Windows.Forms.Padding(0)
            Me.tscbLock.Name = "tscbLock"
            Me.tscbLock.Size = New System.Drawing.Size(23, 20)
            Me.tscbLock.SpecialButtonType = SpecialButtonType.None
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
            Me.tsmfMarketFilter.SpecialButtonType = SpecialButtonType.None
            Me.tsmfMarketFilter.StrategyCheckedByDefault = False
            Me.tsmfMarketFilter.Text = "SP"
            '
            'pgMarket
            '
            Me.pgMarket.AdvancedAsyncQueueing = True
            Me.pgMarket.AllColumnsSameWidth = False
            Me.pgMarket.AllowUserSorting = True
            Me.pgMarket.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
            Me.pgMarket.AsyncQueueingInterval = 100
            Me.pgMarket.AutoOpenComboEditors = False
            Me.pgMarket.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
            Me.pgMarket.AutoSizeRowHeights = False
            Me.pgMarket.BackColor = System.Drawing.SystemColors.AppWorkspace
            Me.pgMarket.BestFitMaxRows = 0
            Me.pgMarket.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
            Me.pgMarket.ColumnHeaderHeight = 17
            Me.pgMarket.ColumnHeaderVisisble = True
            Me.pgMarket.DefaultRowHeight = 17
            Me.pgMarket.DisplaySortGlyphs = True
            Me.pgMarket.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pgMarket.EditMode = DALLEDEX.T4Grid.EditMode.None
            Me.pgMarket.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
            Me.pgMarket.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
            Me.pgMarket.GridlineColor = System.Drawing.Color.DarkGray
            Me.pgMarket.GridLines = DALLEDEX.T4Grid.GridLines.Both
            Me.pgMarket.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
            Me.pgMarket.GroupMode = DALLEDEX.T4Grid.GroupMode.None
            Me.pgMarket.GroupRowHeight = 17
            Me.pgMarket.GroupRowPrefix = "%cap%: "
            Me.pgMarket.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
            Me.pgMarket.IndentGroups = True
            Me.pgMarket.LimitRows = False
            Me.pgMarket.Location = New System.Drawing.Point(0, 20)
            Me.pgMarket.ManualSort = False
            Me.pgMarket.Name = "pgMarket"
            Me.pgMarket.PruneMethod = DALLEDEX.T4Grid.PruneMethod.None
            Me.pgMarket.RowHeaderVisisble = False
            Me.pgMarket.RowHeaderWidth = 14
            Me.pgMarket.RowIDDataIndex = -1
            Me.pgMarket.RowLimit = 0
            Me.pgMarket.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
            Me.pgMarket.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleRow
            Me.pgMarket.SelectOnRightButton = True
            Me.pgMarket.ShowColumnHeaderTips = False
            Me.pgMarket.Size = New System.Drawing.Size(304, 404)
            Me.pgMarket.TabIndex = 22
            Me.pgMarket.TabStop = False
            Me.pgMarket.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Gdi
            Me.pgMarket.VisibleRowLimit = -1
            Me.pgMarket.WheelScrollRows = 3
            Me.pgMarket.WrapColumnFocus = True
            Me.pgMarket.WrapRowFocus = False
            '
            'ContractHistoryGrid
            '
            Me.Controls.Add(Me.pgMarket)
            Me.Controls.Add(Me.pnlHeader)
            Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.ForeColor = System.Drawing.Color.Black
            Me.Name = "ContractHistoryGrid"
            Me.Size = New System.Drawing.Size(304, 424)
            Me.mnuContext.ResumeLayout(False)
            Me.pnlHeader.ResumeLayout(False)
            Me.pnlHeader.PerformLayout()
            Me.tsTools.ResumeLayout(False)
            Me.tsTools.PerformLayout()
            Me.ResumeLayout(False)

        End Sub

        Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
        Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
        Friend WithEvents mnuClear As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents pnlHeader As System.Windows.Forms.Panel
        Friend WithEvents ddTabs As DropDownTabStrip2
        Friend WithEvents tsTools As DALLEDEX.APIPlus.ToolStripEX
        Friend WithEvents tsbProperties As DALLEDEX.APIPlus.ToolStripBetterButton
        Friend WithEvents wsbNew As WindowSplitButton2
        Friend WithEvents mnuTrade As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSendToSolver As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSave As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents tscbLock As DALLEDEX.APIPlus.ToolStripCheckButton
        Friend WithEvents tssbPrint As DALLEDEX.APIPlus.ToolStripBetterSplitButton
        Friend WithEvents tsbNew As DALLEDEX.APIPlus.ToolStripBetterButton
        Friend WithEvents mnuContractHistory As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuOptionBoard As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuFaSTBoard As DALLEDEX.APIPlus.ToolStripBetterMenuItem
        Friend WithEvents tsmfMarketFilter As ToolStripContractGroupMarketFilterButton
        Friend WithEvents pgMarket As PerfGrid

    End Class
End Namespace
