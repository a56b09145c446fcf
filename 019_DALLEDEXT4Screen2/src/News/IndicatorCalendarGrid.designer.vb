Namespace News
Partial Class IndicatorCalendarGrid
    Inherits ctlCoreBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            moNewsData = Nothing
            If (Not components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.ddTabs = New DropDownTabStrip2()
        Me.pnlTools = New System.Windows.Forms.Panel()
        Me.bbCategoryFilter = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlSpacer0 = New System.Windows.Forms.Panel()
        Me.bbCountryFilter = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlSpacer2 = New System.Windows.Forms.Panel()
        Me.optCollapse = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.optExpand = New DALLEDEX.APIPlus.BetterRadioButton2()
        Me.pnlSpacer = New System.Windows.Forms.Panel()
        Me.bbPrint = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbProperties = New DALLEDEX.APIPlus.BetterButton2()
        Me.lblTimes = New System.Windows.Forms.Label()
        Me.pnlCount = New System.Windows.Forms.Panel()
        Me.lblCount = New System.Windows.Forms.Label()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.pgNews = New PerfGrid()
        Me.tmrHighlight = New System.Windows.Forms.Timer(Me.components)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout
        Me.pnlTools.SuspendLayout
        Me.pnlCount.SuspendLayout
        Me.SuspendLayout
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(0, 0)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(12, 20)
        Me.picFocus.TabIndex = 14
        Me.picFocus.TabStop = false
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.ddTabs)
        Me.pnlHeader.Controls.Add(Me.pnlTools)
        Me.pnlHeader.Controls.Add(Me.lblTimes)
        Me.pnlHeader.Controls.Add(Me.pnlCount)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(874, 20)
        Me.pnlHeader.TabIndex = 16
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = false
        Me.ddTabs.AutoSize = true
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20!
        Me.ddTabs.FontMinSize = 6!
        Me.ddTabs.HideScroll = false
        Me.ddTabs.Location = New System.Drawing.Point(275, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.FitInside
        Me.ddTabs.Size = New System.Drawing.Size(439, 20)
        Me.ddTabs.TabIndex = 34
        '
        'pnlTools
        '
        Me.pnlTools.Controls.Add(Me.bbCategoryFilter)
        Me.pnlTools.Controls.Add(Me.pnlSpacer0)
        Me.pnlTools.Controls.Add(Me.bbCountryFilter)
        Me.pnlTools.Controls.Add(Me.pnlSpacer2)
        Me.pnlTools.Controls.Add(Me.optCollapse)
        Me.pnlTools.Controls.Add(Me.optExpand)
        Me.pnlTools.Controls.Add(Me.pnlSpacer)
        Me.pnlTools.Controls.Add(Me.bbPrint)
        Me.pnlTools.Controls.Add(Me.bbProperties)
        Me.pnlTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlTools.Location = New System.Drawing.Point(0, 0)
        Me.pnlTools.Name = "pnlTools"
        Me.pnlTools.Size = New System.Drawing.Size(275, 20)
        Me.pnlTools.TabIndex = 59
        '
        'bbCategoryFilter
        '
        Me.bbCategoryFilter.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCategoryFilter.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCategoryFilter.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.bbCategoryFilter.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCategoryFilter.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCategoryFilter.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbCategoryFilter.FlatAppearance.BorderSize = 0
        Me.bbCategoryFilter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCategoryFilter.ImageIndex = 0
        Me.bbCategoryFilter.Location = New System.Drawing.Point(171, 0)
        Me.bbCategoryFilter.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.bbCategoryFilter.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.bbCategoryFilter.Name = "bbCategoryFilter"
        Me.bbCategoryFilter.Size = New System.Drawing.Size(66, 20)
        Me.bbCategoryFilter.TabIndex = 58
        Me.bbCategoryFilter.TabStop = false
        Me.bbCategoryFilter.TargetReplaceColor = false
        Me.bbCategoryFilter.Text = "Categories"
        Me.ttTips.SetToolTip(Me.bbCategoryFilter, "Collapse all grouped columns")
        Me.bbCategoryFilter.ToolTipText = Nothing
        '
        'pnlSpacer0
        '
        Me.pnlSpacer0.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSpacer0.Location = New System.Drawing.Point(166, 0)
        Me.pnlSpacer0.Name = "pnlSpacer0"
        Me.pnlSpacer0.Size = New System.Drawing.Size(5, 20)
        Me.pnlSpacer0.TabIndex = 55
        '
        'bbCountryFilter
        '
        Me.bbCountryFilter.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCountryFilter.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCountryFilter.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.bbCountryFilter.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCountryFilter.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCountryFilter.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbCountryFilter.FlatAppearance.BorderSize = 0
        Me.bbCountryFilter.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCountryFilter.ImageIndex = 0
        Me.bbCountryFilter.Location = New System.Drawing.Point(100, 0)
        Me.bbCountryFilter.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.bbCountryFilter.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.bbCountryFilter.Name = "bbCountryFilter"
        Me.bbCountryFilter.Size = New System.Drawing.Size(66, 20)
        Me.bbCountryFilter.TabIndex = 53
        Me.bbCountryFilter.TabStop = false
        Me.bbCountryFilter.TargetReplaceColor = false
        Me.bbCountryFilter.Text = "Categories"
        Me.ttTips.SetToolTip(Me.bbCountryFilter, "Collapse all grouped columns")
        Me.bbCountryFilter.ToolTipText = Nothing
        '
        'pnlSpacer2
        '
        Me.pnlSpacer2.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSpacer2.Location = New System.Drawing.Point(90, 0)
        Me.pnlSpacer2.Name = "pnlSpacer2"
        Me.pnlSpacer2.Size = New System.Drawing.Size(10, 20)
        Me.pnlSpacer2.TabIndex = 54
        '
        'optCollapse
        '
        Me.optCollapse.Appearance = System.Windows.Forms.Appearance.Button
        Me.optCollapse.BackColorDynamic = System.Drawing.Color.Empty
        Me.optCollapse.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221,Byte),Integer), CType(CType(221,Byte),Integer), CType(CType(248,Byte),Integer))
        Me.optCollapse.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.optCollapse.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.optCollapse.Checked = true
        Me.optCollapse.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.optCollapse.Dock = System.Windows.Forms.DockStyle.Left
        Me.optCollapse.DynamicImageMode = DALLEDEX.APIPlus.DynamicImageMode.FocusAndHover
        Me.optCollapse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optCollapse.Location = New System.Drawing.Point(70, 0)
        Me.optCollapse.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.optCollapse.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.optCollapse.Name = "optCollapse"
        Me.optCollapse.Size = New System.Drawing.Size(20, 20)
        Me.optCollapse.TabIndex = 57
        Me.optCollapse.TabStop = true
        Me.optCollapse.TargetReplaceColor = false
        Me.optCollapse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.optCollapse.TextChecked = Nothing
        Me.ttTips.SetToolTip(Me.optCollapse, "Expand all grouped columns")
        '
        'optExpand
        '
        Me.optExpand.Appearance = System.Windows.Forms.Appearance.Button
        Me.optExpand.BackColorDynamic = System.Drawing.Color.Empty
        Me.optExpand.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221,Byte),Integer), CType(CType(221,Byte),Integer), CType(CType(248,Byte),Integer))
        Me.optExpand.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.optExpand.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.optExpand.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.optExpand.Dock = System.Windows.Forms.DockStyle.Left
        Me.optExpand.DynamicImageMode = DALLEDEX.APIPlus.DynamicImageMode.FocusAndHover
        Me.optExpand.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.optExpand.Location = New System.Drawing.Point(50, 0)
        Me.optExpand.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.optExpand.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.optExpand.Name = "optExpand"
        Me.optExpand.Size = New System.Drawing.Size(20, 20)
        Me.optExpand.TabIndex = 56
        Me.optExpand.TargetReplaceColor = false
        Me.optExpand.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.optExpand.TextChecked = Nothing
        Me.ttTips.SetToolTip(Me.optExpand, "Expand all grouped columns")
        '
        'pnlSpacer
        '
        Me.pnlSpacer.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSpacer.Location = New System.Drawing.Point(40, 0)
        Me.pnlSpacer.Name = "pnlSpacer"
        Me.pnlSpacer.Size = New System.Drawing.Size(10, 20)
        Me.pnlSpacer.TabIndex = 32
        '
        'bbPrint
        '
        Me.bbPrint.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbPrint.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbPrint.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.bbPrint.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbPrint.CheckedForeColor = System.Drawing.Color.Black
        Me.bbPrint.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbPrint.FlatAppearance.BorderSize = 0
        Me.bbPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbPrint.ImageIndex = 0
        Me.bbPrint.Location = New System.Drawing.Point(20, 0)
        Me.bbPrint.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.bbPrint.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.bbPrint.Name = "bbPrint"
        Me.bbPrint.Size = New System.Drawing.Size(20, 20)
        Me.bbPrint.TabIndex = 33
        Me.bbPrint.TargetReplaceColor = false
        Me.ttTips.SetToolTip(Me.bbPrint, "Print")
        Me.bbPrint.ToolTipText = Nothing
        '
        'bbProperties
        '
        Me.bbProperties.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbProperties.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbProperties.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer), CType(CType(128,Byte),Integer))
        Me.bbProperties.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbProperties.CheckedForeColor = System.Drawing.Color.Black
        Me.bbProperties.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbProperties.FlatAppearance.BorderSize = 0
        Me.bbProperties.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbProperties.ImageIndex = 0
        Me.bbProperties.Location = New System.Drawing.Point(0, 0)
        Me.bbProperties.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133,Byte),Integer), CType(CType(146,Byte),Integer), CType(CType(181,Byte),Integer))
        Me.bbProperties.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182,Byte),Integer), CType(CType(189,Byte),Integer), CType(CType(210,Byte),Integer))
        Me.bbProperties.Name = "bbProperties"
        Me.bbProperties.Size = New System.Drawing.Size(20, 20)
        Me.bbProperties.TabIndex = 31
        Me.bbProperties.TargetReplaceColor = false
        Me.ttTips.SetToolTip(Me.bbProperties, "Properties")
        Me.bbProperties.ToolTipText = Nothing
        '
        'lblTimes
        '
        Me.lblTimes.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblTimes.ForeColor = System.Drawing.Color.Green
        Me.lblTimes.Location = New System.Drawing.Point(714, 0)
        Me.lblTimes.Name = "lblTimes"
        Me.lblTimes.Size = New System.Drawing.Size(96, 20)
        Me.lblTimes.TabIndex = 55
        Me.lblTimes.Text = "(All times in CT)"
        Me.lblTimes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlCount
        '
        Me.pnlCount.Controls.Add(Me.lblCount)
        Me.pnlCount.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlCount.Location = New System.Drawing.Point(810, 0)
        Me.pnlCount.Name = "pnlCount"
        Me.pnlCount.Size = New System.Drawing.Size(64, 20)
        Me.pnlCount.TabIndex = 37
        '
        'lblCount
        '
        Me.lblCount.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCount.Location = New System.Drawing.Point(0, 0)
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(64, 20)
        Me.lblCount.TabIndex = 0
        Me.lblCount.Text = "0"
        Me.lblCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255,Byte),Integer), CType(CType(255,Byte),Integer), CType(CType(225,Byte),Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'pgNews
        '
        Me.pgNews.AdvancedAsyncQueueing = true
        Me.pgNews.AllColumnsSameWidth = false
        Me.pgNews.AllowUserSorting = true
        Me.pgNews.AsyncMode = DALLEDEX.T4Grid.AsyncMode.NoAsync
        Me.pgNews.AsyncQueueingInterval = 100
        Me.pgNews.AutoOpenComboEditors = false
        Me.pgNews.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgNews.AutoSizeRowHeights = false
        Me.pgNews.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgNews.BestFitMaxRows = 0
        Me.pgNews.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgNews.ColumnHeaderHeight = 17
        Me.pgNews.ColumnHeaderVisisble = true
        Me.pgNews.DefaultRowHeight = 17
        Me.pgNews.DisplaySortGlyphs = true
        Me.pgNews.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgNews.EditMode = DALLEDEX.T4Grid.EditMode.ReadOnly
        Me.pgNews.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.pgNews.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgNews.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgNews.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.pgNews.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Default
        Me.pgNews.GroupMode = DALLEDEX.T4Grid.GroupMode.Default
        Me.pgNews.GroupRowHeight = 17
        Me.pgNews.GroupRowPrefix = "%cap%: "
        Me.pgNews.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.SelectFirstRow
        Me.pgNews.IndentGroups = true
        Me.pgNews.LimitRows = false
        Me.pgNews.Location = New System.Drawing.Point(0, 20)
        Me.pgNews.ManualSort = false
        Me.pgNews.Name = "pgNews"
        Me.pgNews.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Age
        Me.pgNews.RowHeaderVisisble = false
        Me.pgNews.RowHeaderWidth = 14
        Me.pgNews.RowIDDataIndex = -1
        Me.pgNews.RowLimit = 0
        Me.pgNews.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Bestfit
        Me.pgNews.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleRow
        Me.pgNews.SelectOnRightButton = true
        Me.pgNews.ShowColumnHeaderTips = false
        Me.pgNews.Size = New System.Drawing.Size(874, 761)
        Me.pgNews.TabIndex = 21
        Me.pgNews.TabStop = false
        Me.pgNews.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Gdi
        Me.pgNews.VisibleRowLimit = -1
        Me.pgNews.WheelScrollRows = 3
        Me.pgNews.WrapColumnFocus = true
        Me.pgNews.WrapRowFocus = false
        '
        'tmrHighlight
        '
        Me.tmrHighlight.Interval = 250
        '
        'NewsGrid
        '
        Me.Controls.Add(Me.pgNews)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.picFocus)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "NewsGrid"
        Me.Size = New System.Drawing.Size(874, 781)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit
        Me.pnlHeader.ResumeLayout(false)
        Me.pnlHeader.PerformLayout
        Me.pnlTools.ResumeLayout(false)
        Me.pnlCount.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents bbCategoryFilter As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlSpacer0 As System.Windows.Forms.Panel
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents bbProperties As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlSpacer As System.Windows.Forms.Panel
    Friend WithEvents bbPrint As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents pnlCount As System.Windows.Forms.Panel
    Friend WithEvents pgNews As PerfGrid
    Friend WithEvents lblCount As System.Windows.Forms.Label
    Friend WithEvents bbCountryFilter As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlSpacer2 As System.Windows.Forms.Panel
    Friend WithEvents lblTimes As System.Windows.Forms.Label
    Friend WithEvents tmrHighlight As System.Windows.Forms.Timer
    Friend WithEvents optExpand As DALLEDEX.APIPlus.BetterRadioButton2
    Friend WithEvents optCollapse As DALLEDEX.APIPlus.BetterRadioButton2
    Friend WithEvents pnlTools As System.Windows.Forms.Panel
End Class
End Namespace
