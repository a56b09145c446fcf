Partial Class frmOrderDetails
    Inherits DALLEDEX.T4Screen2.frmCore

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOrderDetails))
        Me.cmdClose = New DALLEDEX.APIPlus.BetterButton2()
        Me.pgHistory = New DALLEDEX.T4Screen2.PerfGrid()
        Me.cmdRefresh = New DALLEDEX.APIPlus.BetterButton2()
        Me.tmrLoadHistory = New System.Windows.Forms.Timer(Me.components)
        Me.pgTrades = New DALLEDEX.T4Screen2.PerfGrid()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.sfdExcel = New System.Windows.Forms.SaveFileDialog()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.pnlHistory = New System.Windows.Forms.Panel()
        Me.lblHistory = New System.Windows.Forms.Label()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.splSplitter = New DALLEDEX.APIPlus.ThemeSplitter()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.tsTools = New System.Windows.Forms.ToolStrip()
        Me.tsbCopy = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsbExcel = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tsbByPrice = New DALLEDEX.APIPlus.ToolStripBetterCheckButton()
        Me.tsbCurrentDay = New DALLEDEX.APIPlus.ToolStripBetterCheckButton()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.pnlTools = New System.Windows.Forms.Panel()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.pnlMain.SuspendLayout()
        Me.pnlHistory.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.pnlTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.BackColorDynamic = System.Drawing.Color.Empty
        Me.cmdClose.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.cmdClose.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.cmdClose.CheckedForeColor = System.Drawing.Color.Black
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdClose.FlatAppearance.BorderSize = 0
        Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdClose.Location = New System.Drawing.Point(541, 7)
        Me.cmdClose.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.cmdClose.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.TargetReplaceColor = False
        Me.cmdClose.Text = "Close"
        Me.cmdClose.ToolTipText = Nothing
        '
        'pgHistory
        '
        Me.pgHistory.ActiveCursor = Nothing
        Me.pgHistory.AdvancedAsyncQueueing = True
        Me.pgHistory.AllColumnsSameWidth = False
        Me.pgHistory.AllowUserSorting = True
        Me.pgHistory.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
        Me.pgHistory.AsyncQueueingInterval = 100
        Me.pgHistory.AutoOpenComboEditors = False
        Me.pgHistory.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgHistory.AutoSizeRowHeights = False
        Me.pgHistory.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgHistory.BestFitMaxRows = 0
        Me.pgHistory.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgHistory.ColumnHeaderHeight = 17
        Me.pgHistory.ColumnHeaderVisisble = True
        Me.pgHistory.ContextMenuStrip = Me.mnuContext
        Me.pgHistory.DefaultRowHeight = 17
        Me.pgHistory.DisplaySortGlyphs = True
        Me.pgHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgHistory.EditMode = DALLEDEX.T4Grid.EditMode.Disabled
        Me.pgHistory.FocusMode = DALLEDEX.T4Grid.FocusMode.Disabled
        Me.pgHistory.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgHistory.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgHistory.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.pgHistory.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.pgHistory.GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
        Me.pgHistory.GroupRowHeight = 17
        Me.pgHistory.GroupRowPrefix = "%cap%: "
        Me.pgHistory.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.pgHistory.IndentGroups = True
        Me.pgHistory.LimitRows = False
        Me.pgHistory.Location = New System.Drawing.Point(0, 0)
        Me.pgHistory.ManualSort = False
        Me.pgHistory.Name = "pgHistory"
        Me.pgHistory.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Auto
        Me.pgHistory.RowHeaderVisisble = False
        Me.pgHistory.RowHeaderWidth = 14
        Me.pgHistory.RowIDDataIndex = -1
        Me.pgHistory.RowLimit = 0
        Me.pgHistory.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
        Me.pgHistory.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
        Me.pgHistory.SelectOnRightButton = True
        Me.pgHistory.ShowColumnHeaderTips = False
        Me.pgHistory.Size = New System.Drawing.Size(624, 165)
        Me.pgHistory.TabIndex = 4
        Me.pgHistory.TabStop = False
        Me.pgHistory.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.TextRenderer
        Me.pgHistory.VisibleRowLimit = -1
        Me.pgHistory.WheelScrollRows = 3
        Me.pgHistory.WrapColumnFocus = True
        Me.pgHistory.WrapRowFocus = False
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRefresh.BackColorDynamic = System.Drawing.Color.Empty
        Me.cmdRefresh.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.cmdRefresh.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.cmdRefresh.CheckedForeColor = System.Drawing.Color.Black
        Me.cmdRefresh.FlatAppearance.BorderSize = 0
        Me.cmdRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRefresh.Location = New System.Drawing.Point(461, 7)
        Me.cmdRefresh.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.cmdRefresh.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(75, 23)
        Me.cmdRefresh.TabIndex = 5
        Me.cmdRefresh.TargetReplaceColor = False
        Me.cmdRefresh.Text = "Refresh"
        Me.cmdRefresh.ToolTipText = Nothing
        '
        'tmrLoadHistory
        '
        Me.tmrLoadHistory.Enabled = True
        '
        'pgTrades
        '
        Me.pgTrades.ActiveCursor = Nothing
        Me.pgTrades.AdvancedAsyncQueueing = True
        Me.pgTrades.AllColumnsSameWidth = False
        Me.pgTrades.AllowUserSorting = True
        Me.pgTrades.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pgTrades.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
        Me.pgTrades.AsyncQueueingInterval = 100
        Me.pgTrades.AutoOpenComboEditors = False
        Me.pgTrades.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgTrades.AutoSizeRowHeights = False
        Me.pgTrades.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgTrades.BestFitMaxRows = 0
        Me.pgTrades.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgTrades.ColumnHeaderHeight = 17
        Me.pgTrades.ColumnHeaderVisisble = True
        Me.pgTrades.ContextMenuStrip = Me.mnuContext
        Me.pgTrades.DefaultRowHeight = 17
        Me.pgTrades.DisplaySortGlyphs = True
        Me.pgTrades.EditMode = DALLEDEX.T4Grid.EditMode.Disabled
        Me.pgTrades.FocusMode = DALLEDEX.T4Grid.FocusMode.Disabled
        Me.pgTrades.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgTrades.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgTrades.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.pgTrades.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.pgTrades.GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
        Me.pgTrades.GroupRowHeight = 17
        Me.pgTrades.GroupRowPrefix = "%cap%: "
        Me.pgTrades.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.pgTrades.IndentGroups = True
        Me.pgTrades.LimitRows = False
        Me.pgTrades.Location = New System.Drawing.Point(6, -3)
        Me.pgTrades.ManualSort = False
        Me.pgTrades.Name = "pgTrades"
        Me.pgTrades.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Auto
        Me.pgTrades.RowHeaderVisisble = False
        Me.pgTrades.RowHeaderWidth = 14
        Me.pgTrades.RowIDDataIndex = -1
        Me.pgTrades.RowLimit = 0
        Me.pgTrades.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
        Me.pgTrades.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
        Me.pgTrades.SelectOnRightButton = True
        Me.pgTrades.ShowColumnHeaderTips = False
        Me.pgTrades.Size = New System.Drawing.Size(624, 135)
        Me.pgTrades.TabIndex = 5
        Me.pgTrades.TabStop = False
        Me.pgTrades.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.TextRenderer
        Me.pgTrades.VisibleRowLimit = -1
        Me.pgTrades.WheelScrollRows = 3
        Me.pgTrades.WrapColumnFocus = True
        Me.pgTrades.WrapRowFocus = False
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'sfdExcel
        '
        Me.sfdExcel.Filter = """Microsoft Excel Files|*.xls"""
        '
        'pnlMain
        '
        Me.pnlMain.Controls.Add(Me.pnlHistory)
        Me.pnlMain.Controls.Add(Me.pnlBottom)
        Me.pnlMain.Controls.Add(Me.splSplitter)
        Me.pnlMain.Controls.Add(Me.pnlTop)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 23)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(624, 341)
        Me.pnlMain.TabIndex = 57
        '
        'pnlHistory
        '
        Me.pnlHistory.Controls.Add(Me.pgHistory)
        Me.pnlHistory.Controls.Add(Me.lblHistory)
        Me.pnlHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlHistory.Location = New System.Drawing.Point(0, 140)
        Me.pnlHistory.Name = "pnlHistory"
        Me.pnlHistory.Size = New System.Drawing.Size(624, 165)
        Me.pnlHistory.TabIndex = 7
        '
        'lblHistory
        '
        Me.lblHistory.AutoSize = True
        Me.lblHistory.Location = New System.Drawing.Point(3, 6)
        Me.lblHistory.Name = "lblHistory"
        Me.lblHistory.Size = New System.Drawing.Size(39, 13)
        Me.lblHistory.TabIndex = 6
        Me.lblHistory.Text = "History"
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.cmdClose)
        Me.pnlBottom.Controls.Add(Me.cmdRefresh)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 305)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(624, 36)
        Me.pnlBottom.TabIndex = 9
        '
        'splSplitter
        '
        Me.splSplitter.Dock = System.Windows.Forms.DockStyle.Top
        Me.splSplitter.Location = New System.Drawing.Point(0, 135)
        Me.splSplitter.MinExtra = 60
        Me.splSplitter.MinSize = 60
        Me.splSplitter.Name = "splSplitter"
        Me.splSplitter.Size = New System.Drawing.Size(624, 5)
        Me.splSplitter.TabIndex = 8
        Me.splSplitter.TabStop = False
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.pgTrades)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(624, 135)
        Me.pnlTop.TabIndex = 10
        '
        'tsTools
        '
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbCopy, Me.tsbExcel, Me.tsbByPrice, Me.tsbCurrentDay})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Size = New System.Drawing.Size(193, 23)
        Me.tsTools.TabIndex = 58
        Me.tsTools.Text = "ToolStrip1"
        '
        'tsbCopy
        '
        Me.tsbCopy.AutoPopDelay = 2000
        Me.tsbCopy.AutoSize = False
        Me.tsbCopy.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbCopy.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbCopy.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbCopy.Margin = New System.Windows.Forms.Padding(0)
        Me.tsbCopy.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbCopy.Name = "tsbCopy"
        Me.tsbCopy.Size = New System.Drawing.Size(23, 20)
        Me.tsbCopy.Text = "tsbCopy"
        '
        'tsbExcel
        '
        Me.tsbExcel.AutoPopDelay = 2000
        Me.tsbExcel.AutoSize = False
        Me.tsbExcel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbExcel.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tsbExcel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbExcel.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.tsbExcel.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbExcel.Name = "tsbExcel"
        Me.tsbExcel.Size = New System.Drawing.Size(23, 20)
        Me.tsbExcel.Text = "tsbExcel"
        '
        'tsbByPrice
        '
        Me.tsbByPrice.AutoSize = False
        Me.tsbByPrice.CheckOnClick = True
        Me.tsbByPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbByPrice.Image = CType(resources.GetObject("tsbByPrice.Image"), System.Drawing.Image)
        Me.tsbByPrice.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbByPrice.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.tsbByPrice.Name = "tsbByPrice"
        Me.tsbByPrice.Size = New System.Drawing.Size(55, 20)
        Me.tsbByPrice.SpecialButtonType = SpecialButtonType.None
        Me.tsbByPrice.Text = "By Price"
        '
        'tsbCurrentDay
        '
        Me.tsbCurrentDay.AutoSize = False
        Me.tsbCurrentDay.CheckOnClick = True
        Me.tsbCurrentDay.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbCurrentDay.Image = CType(resources.GetObject("tsbCurrentDay.Image"), System.Drawing.Image)
        Me.tsbCurrentDay.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbCurrentDay.Margin = New System.Windows.Forms.Padding(0, 0, 8, 2)
        Me.tsbCurrentDay.Name = "tsbCurrentDay"
        Me.tsbCurrentDay.Size = New System.Drawing.Size(75, 20)
        Me.tsbCurrentDay.SpecialButtonType = SpecialButtonType.None
        Me.tsbCurrentDay.Text = "Current Day"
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
        Me.ddTabs.Location = New System.Drawing.Point(193, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = ImageScaleMode.None
        Me.ddTabs.Size = New System.Drawing.Size(431, 20)
        Me.ddTabs.TabIndex = 61
        Me.ddTabs.TabStop = False
        '
        'pnlTools
        '
        Me.pnlTools.Controls.Add(Me.ddTabs)
        Me.pnlTools.Controls.Add(Me.tsTools)
        Me.pnlTools.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTools.Location = New System.Drawing.Point(0, 0)
        Me.pnlTools.Name = "pnlTools"
        Me.pnlTools.Size = New System.Drawing.Size(624, 23)
        Me.pnlTools.TabIndex = 62
        '
        'mnuContext
        '
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.Size = New System.Drawing.Size(61, 4)
        '
        'frmOrderDetails
        '
        Me.ClientSize = New System.Drawing.Size(624, 364)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlTools)
        Me.CustomTitleBar = True
        Me.Name = "frmOrderDetails"
        Me.Text = "Order Details"
        Me.pnlMain.ResumeLayout(False)
        Me.pnlHistory.ResumeLayout(False)
        Me.pnlHistory.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.pnlTools.ResumeLayout(False)
        Me.pnlTools.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmdClose As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents cmdRefresh As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents tmrLoadHistory As System.Windows.Forms.Timer
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents sfdExcel As System.Windows.Forms.SaveFileDialog
    Friend WithEvents pgHistory As DALLEDEX.T4Screen2.PerfGrid
    Friend WithEvents pgTrades As DALLEDEX.T4Screen2.PerfGrid
    Friend WithEvents tsTools As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbCopy As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tsbExcel As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents lblHistory As System.Windows.Forms.Label
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents splSplitter As DALLEDEX.APIPlus.ThemeSplitter
    Friend WithEvents pnlHistory As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlTools As System.Windows.Forms.Panel
    Friend WithEvents tsbByPrice As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents tsbCurrentDay As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ddTabs As DALLEDEX.T4Screen2.DropDownTabStrip2
End Class
