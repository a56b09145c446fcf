Namespace AccountReport
Partial Class AccountReportGrid
    Inherits ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not tssbTools Is Nothing AndAlso Not tssbTools.IsDisposed Then RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
            RemoveHandlers_AccountReport()

            If components Is Nothing = False Then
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tssbTools = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.tsbQuickSort = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.tscbPositionReport = New DALLEDEX.APIPlus.ToolStripCheckButton()
        Me.tscbTradeReport = New DALLEDEX.APIPlus.ToolStripCheckButton()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.tmrRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.pgAccountReport = New DALLEDEX.T4Screen2.PerfGrid()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsTools.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsTools
        '
        Me.tsTools.ClickThrough = True
        Me.tsTools.EnablementSuffix = ""
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbTools, Me.tsbQuickSort, Me.tscbPositionReport, Me.tscbTradeReport})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(672, 25)
        Me.tsTools.TabIndex = 38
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
        Me.tsbQuickSort.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbQuickSort.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.tsbQuickSort.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbQuickSort.Name = "tsbQuickSort"
        Me.tsbQuickSort.Size = New System.Drawing.Size(23, 20)
        Me.tsbQuickSort.Text = "ToolStripButton1"
        '
        'tscbPositionReport
        '
        Me.tscbPositionReport.CheckOnClick = True
        Me.tscbPositionReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tscbPositionReport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbPositionReport.Name = "tscbPositionReport"
        Me.tscbPositionReport.Size = New System.Drawing.Size(92, 22)
        Me.tscbPositionReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.tscbPositionReport.Text = "Position Report"
        '
        'tscbTradeReport
        '
        Me.tscbTradeReport.CheckOnClick = True
        Me.tscbTradeReport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tscbTradeReport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbTradeReport.Name = "tscbTradeReport"
        Me.tscbTradeReport.Size = New System.Drawing.Size(77, 22)
        Me.tscbTradeReport.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.tscbTradeReport.Text = "Trade Report"
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'tmrRefresh
        '
        Me.tmrRefresh.Interval = 500
        '
        'pgAccountReport
        '
        Me.pgAccountReport.ActiveCursor = Nothing
        Me.pgAccountReport.AdvancedAsyncQueueing = True
        Me.pgAccountReport.AllColumnsSameWidth = False
        Me.pgAccountReport.AllowUserSorting = True
        Me.pgAccountReport.AsyncMode = DALLEDEX.T4Grid.AsyncMode.[Default]
        Me.pgAccountReport.AsyncQueueingInterval = 100
        Me.pgAccountReport.AutoOpenComboEditors = False
        Me.pgAccountReport.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.[Default]
        Me.pgAccountReport.AutoSizeRowHeights = False
        Me.pgAccountReport.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgAccountReport.BestFitMaxRows = 0
        Me.pgAccountReport.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgAccountReport.ColumnHeaderHeight = 17
        Me.pgAccountReport.ColumnHeaderVisisble = True
        Me.pgAccountReport.ContextMenuStrip = Me.mnuContext
        Me.pgAccountReport.DefaultRowHeight = 17
        Me.pgAccountReport.DisplaySortGlyphs = True
        Me.pgAccountReport.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgAccountReport.EditMode = DALLEDEX.T4Grid.EditMode.[Default]
        Me.pgAccountReport.FocusMode = DALLEDEX.T4Grid.FocusMode.[Default]
        Me.pgAccountReport.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgAccountReport.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgAccountReport.GridLines = DALLEDEX.T4Grid.GridLines.[Default]
        Me.pgAccountReport.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.[Default]
        Me.pgAccountReport.GroupMode = DALLEDEX.T4Grid.GroupMode.[Default]
        Me.pgAccountReport.GroupRowHeight = 17
        Me.pgAccountReport.GroupRowPrefix = "%cap%: "
        Me.pgAccountReport.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.[Default]
        Me.pgAccountReport.IndentGroups = True
        Me.pgAccountReport.LimitRows = False
        Me.pgAccountReport.Location = New System.Drawing.Point(0, 25)
        Me.pgAccountReport.ManualSort = False
        Me.pgAccountReport.Name = "pgAccountReport"
        Me.pgAccountReport.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Number
        Me.pgAccountReport.RowHeaderVisisble = False
        Me.pgAccountReport.RowHeaderWidth = 14
        Me.pgAccountReport.RowIDDataIndex = -1
        Me.pgAccountReport.RowLimit = 0
        Me.pgAccountReport.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.[Default]
        Me.pgAccountReport.SelectionMode = DALLEDEX.T4Grid.SelectionMode.[Default]
        Me.pgAccountReport.SelectOnRightButton = True
        Me.pgAccountReport.ShowColumnHeaderTips = False
        Me.pgAccountReport.Size = New System.Drawing.Size(672, 183)
        Me.pgAccountReport.TabIndex = 37
        Me.pgAccountReport.TabStop = False
        Me.pgAccountReport.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Antialias
        Me.pgAccountReport.VisibleRowLimit = -1
        Me.pgAccountReport.WheelScrollRows = 3
        Me.pgAccountReport.WrapColumnFocus = True
        Me.pgAccountReport.WrapRowFocus = False
        '
        'mnuContext
        '
        Me.mnuContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.ShowImageMargin = False
        Me.mnuContext.Size = New System.Drawing.Size(36, 4)
        '
        'AccountReportGrid
        '
        Me.Controls.Add(Me.pgAccountReport)
        Me.Controls.Add(Me.tsTools)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "AccountReportGrid"
        Me.Size = New System.Drawing.Size(672, 208)
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents tmrRefresh As System.Windows.Forms.Timer
    Friend WithEvents pgAccountReport As DALLEDEX.T4Screen2.PerfGrid
    Friend WithEvents tsTools As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents tsbProperties As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tssbTools As DALLEDEX.APIPlus.ToolStripBetterSplitButton
    Friend WithEvents tsbQuickSort As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents tscbPositionReport As DALLEDEX.APIPlus.ToolStripCheckButton
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tscbTradeReport As DALLEDEX.APIPlus.ToolStripCheckButton
End Class
End Namespace
