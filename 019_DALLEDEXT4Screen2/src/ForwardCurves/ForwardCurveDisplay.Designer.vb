Namespace ForwardCurves
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ForwardCurveDisplay
    Inherits ctlCoreBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.CurveGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.GridContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SpreadsPriceChart = New DALLEDEX.T4Controls.ForwardCurves.Chart.ForwardCurvePriceChart()
        Me.Chart2ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.CurveTableLayoutPanel = New DALLEDEX.T4Controls.ForwardCurves.BorderedTableLayoutPanel()
        Me.SpreadChartsPanel = New System.Windows.Forms.Panel()
        Me.OutrightChartsPanel = New System.Windows.Forms.Panel()
        Me.OutrightsPriceChart = New DALLEDEX.T4Controls.ForwardCurves.Chart.ForwardCurvePriceChart()
        Me.Chart1ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.TitleAndToolsPanel = New System.Windows.Forms.Panel()
        Me.CurveToolStrip = New DALLEDEX.APIPlus.ToolStripEX()
        Me.SettingToolStripButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.AddContractToolStripButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.VolumeToolStripNumPicker = New DALLEDEX.T4Screen2.ToolStripNumPicker()
        Me.CloseCurveButton = New DALLEDEX.APIPlus.BetterButton2()
        Me.StartMarketTabPicker = New DALLEDEX.T4Controls.Controls.MarketIndexPicker()
        Me.ContractTitleLabel = New DALLEDEX.T4Controls.Controls.ImageLabel()
        Me.GridContextMenuStrip.SuspendLayout()
        Me.CurveTableLayoutPanel.SuspendLayout()
        Me.SpreadChartsPanel.SuspendLayout()
        Me.OutrightChartsPanel.SuspendLayout()
        Me.TitleAndToolsPanel.SuspendLayout()
        Me.CurveToolStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'CurveGrid
        '
        Me.CurveGrid.AdvancedAsyncQueueing = True
        Me.CurveGrid.AllColumnsSameWidth = False
        Me.CurveGrid.AllowUserSorting = True
        Me.CurveGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.CurveGrid.AsyncQueueingInterval = 100
        Me.CurveGrid.AutoOpenComboEditors = False
        Me.CurveGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.CurveGrid.AutoSizeRowHeights = False
        Me.CurveGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.CurveGrid.BestFitMaxRows = 0
        Me.CurveGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.CurveGrid.ColumnHeaderHeight = 23
        Me.CurveGrid.ColumnHeaderVisisble = True
        Me.CurveGrid.ContextMenuStrip = Me.GridContextMenuStrip
        Me.CurveGrid.DefaultRowHeight = 23
        Me.CurveGrid.DisplaySortGlyphs = True
        Me.CurveGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CurveGrid.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.CurveGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.HighlightInactive
        Me.CurveGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.CurveGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.CurveGrid.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.CurveGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.CurveGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.CurveGrid.GroupRowHeight = 17
        Me.CurveGrid.GroupRowPrefix = "%cap%: "
        Me.CurveGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.CtrlShift
        Me.CurveGrid.IndentGroups = True
        Me.CurveGrid.LimitRows = False
        Me.CurveGrid.Location = New System.Drawing.Point(3, 36)
        Me.CurveGrid.ManualSort = False
        Me.CurveGrid.Name = "CurveGrid"
        Me.CurveGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.OnExceedRowLimit
        Me.CurveGrid.RowHeaderVisisble = False
        Me.CurveGrid.RowHeaderWidth = 14
        Me.CurveGrid.RowIDDataIndex = -1
        Me.CurveGrid.RowLimit = 0
        Me.CurveGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Smooth
        Me.CurveGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleCellFocused
        Me.CurveGrid.SelectOnRightButton = True
        Me.CurveGrid.Size = New System.Drawing.Size(703, 294)
        Me.CurveGrid.TabIndex = 0
        Me.CurveGrid.Text = "T4Grid1"
        Me.CurveGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.AntiAliasGridFit
        Me.CurveGrid.VisibleRowLimit = -1
        Me.CurveGrid.WheelScrollRows = 3
        Me.CurveGrid.WrapColumnFocus = True
        Me.CurveGrid.WrapRowFocus = False
        '
        'GridContextMenuStrip
        '
        Me.GridContextMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.GridContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem})
        Me.GridContextMenuStrip.Name = "ContextMenuStrip1"
        Me.GridContextMenuStrip.Size = New System.Drawing.Size(185, 34)
        '
        'MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem
        '
        Me.MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem.Name = "MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem"
        Me.MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem.Size = New System.Drawing.Size(184, 30)
        Me.MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem.Text = "DummyItem"
        '
        'SpreadsPriceChart
        '
        Me.SpreadsPriceChart.BackColor = System.Drawing.SystemColors.Control
        Me.SpreadsPriceChart.ContextMenuStrip = Me.Chart2ContextMenuStrip
        Me.SpreadsPriceChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SpreadsPriceChart.Location = New System.Drawing.Point(0, 0)
        Me.SpreadsPriceChart.Margin = New System.Windows.Forms.Padding(0)
        Me.SpreadsPriceChart.Name = "SpreadsPriceChart"
        Me.SpreadsPriceChart.Size = New System.Drawing.Size(703, 449)
        Me.SpreadsPriceChart.TabIndex = 4
        Me.SpreadsPriceChart.Text = "ForwardCurvePriceChart2"
        '
        'Chart2ContextMenuStrip
        '
        Me.Chart2ContextMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.Chart2ContextMenuStrip.Name = "Chart2ContextMenuStrip"
        Me.Chart2ContextMenuStrip.Size = New System.Drawing.Size(61, 4)
        '
        'CurveTableLayoutPanel
        '
        Me.CurveTableLayoutPanel.ColumnCount = 1
        Me.CurveTableLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CurveTableLayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.CurveTableLayoutPanel.Controls.Add(Me.SpreadChartsPanel, 0, 3)
        Me.CurveTableLayoutPanel.Controls.Add(Me.CurveGrid, 0, 1)
        Me.CurveTableLayoutPanel.Controls.Add(Me.OutrightChartsPanel, 0, 2)
        Me.CurveTableLayoutPanel.Controls.Add(Me.TitleAndToolsPanel, 0, 0)
        Me.CurveTableLayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CurveTableLayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.CurveTableLayoutPanel.Name = "CurveTableLayoutPanel"
        Me.CurveTableLayoutPanel.Padding = New System.Windows.Forms.Padding(0, 0, 2, 0)
        Me.CurveTableLayoutPanel.RowCount = 4
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.CurveTableLayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.CurveTableLayoutPanel.Size = New System.Drawing.Size(711, 1242)
        Me.CurveTableLayoutPanel.TabIndex = 6
        '
        'SpreadChartsPanel
        '
        Me.SpreadChartsPanel.Controls.Add(Me.SpreadsPriceChart)
        Me.SpreadChartsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SpreadChartsPanel.Location = New System.Drawing.Point(3, 790)
        Me.SpreadChartsPanel.Name = "SpreadChartsPanel"
        Me.SpreadChartsPanel.Size = New System.Drawing.Size(703, 449)
        Me.SpreadChartsPanel.TabIndex = 7
        '
        'OutrightChartsPanel
        '
        Me.OutrightChartsPanel.Controls.Add(Me.OutrightsPriceChart)
        Me.OutrightChartsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OutrightChartsPanel.Location = New System.Drawing.Point(3, 336)
        Me.OutrightChartsPanel.Name = "OutrightChartsPanel"
        Me.OutrightChartsPanel.Size = New System.Drawing.Size(703, 448)
        Me.OutrightChartsPanel.TabIndex = 7
        '
        'OutrightsPriceChart
        '
        Me.OutrightsPriceChart.BackColor = System.Drawing.SystemColors.Control
        Me.OutrightsPriceChart.ContextMenuStrip = Me.Chart1ContextMenuStrip
        Me.OutrightsPriceChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OutrightsPriceChart.Location = New System.Drawing.Point(0, 0)
        Me.OutrightsPriceChart.Margin = New System.Windows.Forms.Padding(0)
        Me.OutrightsPriceChart.Name = "OutrightsPriceChart"
        Me.OutrightsPriceChart.Size = New System.Drawing.Size(703, 448)
        Me.OutrightsPriceChart.TabIndex = 2
        Me.OutrightsPriceChart.Text = "ForwardCurvePriceChart1"
        '
        'Chart1ContextMenuStrip
        '
        Me.Chart1ContextMenuStrip.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.Chart1ContextMenuStrip.Name = "Chart1ContextMenuStrip"
        Me.Chart1ContextMenuStrip.Size = New System.Drawing.Size(61, 4)
        '
        'TitleAndToolsPanel
        '
        Me.TitleAndToolsPanel.Controls.Add(Me.CurveToolStrip)
        Me.TitleAndToolsPanel.Controls.Add(Me.CloseCurveButton)
        Me.TitleAndToolsPanel.Controls.Add(Me.StartMarketTabPicker)
        Me.TitleAndToolsPanel.Controls.Add(Me.ContractTitleLabel)
        Me.TitleAndToolsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TitleAndToolsPanel.Location = New System.Drawing.Point(0, 0)
        Me.TitleAndToolsPanel.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.TitleAndToolsPanel.Name = "TitleAndToolsPanel"
        Me.TitleAndToolsPanel.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.TitleAndToolsPanel.Size = New System.Drawing.Size(709, 31)
        Me.TitleAndToolsPanel.TabIndex = 8
        '
        'CurveToolStrip
        '
        Me.CurveToolStrip.AutoSize = False
        Me.CurveToolStrip.ClickThrough = True
        Me.CurveToolStrip.Dock = System.Windows.Forms.DockStyle.Left
        Me.CurveToolStrip.EnablementSuffix = ""
        Me.CurveToolStrip.GripMargin = New System.Windows.Forms.Padding(0)
        Me.CurveToolStrip.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.CurveToolStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.CurveToolStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SettingToolStripButton, Me.AddContractToolStripButton, Me.VolumeToolStripNumPicker})
        Me.CurveToolStrip.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.CurveToolStrip.Location = New System.Drawing.Point(0, 0)
        Me.CurveToolStrip.Name = "CurveToolStrip"
        Me.CurveToolStrip.Padding = New System.Windows.Forms.Padding(0)
        Me.CurveToolStrip.ShowItemToolTips = False
        Me.CurveToolStrip.Size = New System.Drawing.Size(204, 28)
        Me.CurveToolStrip.TabIndex = 12
        '
        'SettingToolStripButton
        '
        Me.SettingToolStripButton.AutoPopDelay = 2000
        Me.SettingToolStripButton.AutoSize = False
        Me.SettingToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SettingToolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.SettingToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SettingToolStripButton.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.SettingToolStripButton.MinSize = New System.Drawing.Size(0, 0)
        Me.SettingToolStripButton.Name = "SettingToolStripButton"
        Me.SettingToolStripButton.Size = New System.Drawing.Size(23, 20)
        Me.SettingToolStripButton.Text = "Properties"
        '
        'AddContractToolStripButton
        '
        Me.AddContractToolStripButton.AutoPopDelay = 2000
        Me.AddContractToolStripButton.AutoSize = False
        Me.AddContractToolStripButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddContractToolStripButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.AddContractToolStripButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddContractToolStripButton.Margin = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.AddContractToolStripButton.MinSize = New System.Drawing.Size(0, 0)
        Me.AddContractToolStripButton.Name = "AddContractToolStripButton"
        Me.AddContractToolStripButton.Size = New System.Drawing.Size(23, 20)
        '
        'VolumeToolStripNumPicker
        '
        Me.VolumeToolStripNumPicker.AutoSize = False
        Me.VolumeToolStripNumPicker.BackColor = System.Drawing.SystemColors.Control
        Me.VolumeToolStripNumPicker.ForeColor = System.Drawing.Color.Black
        Me.VolumeToolStripNumPicker.Margin = New System.Windows.Forms.Padding(0)
        Me.VolumeToolStripNumPicker.Name = "VolumeToolStripNumPicker"
        Me.VolumeToolStripNumPicker.Size = New System.Drawing.Size(96, 28)
        Me.VolumeToolStripNumPicker.Text = "0"
        '
        'CloseCurveButton
        '
        Me.CloseCurveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseCurveButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.CloseCurveButton.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.CloseCurveButton.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.CloseCurveButton.CheckedForeColor = System.Drawing.Color.Black
        Me.CloseCurveButton.FlatAppearance.BorderSize = 0
        Me.CloseCurveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CloseCurveButton.Location = New System.Drawing.Point(674, 0)
        Me.CloseCurveButton.Margin = New System.Windows.Forms.Padding(0)
        Me.CloseCurveButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.CloseCurveButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.CloseCurveButton.Name = "CloseCurveButton"
        Me.CloseCurveButton.Size = New System.Drawing.Size(34, 31)
        Me.CloseCurveButton.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.Close
        Me.CloseCurveButton.TabIndex = 11
        Me.CloseCurveButton.TargetReplaceColor = False
        Me.CloseCurveButton.ToolTipText = Nothing
        Me.CloseCurveButton.UseMnemonic = False
        Me.CloseCurveButton.UseVisualStyleBackColor = True
        '
        'StartMarketTabPicker
        '
        Me.StartMarketTabPicker.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.StartMarketTabPicker.Location = New System.Drawing.Point(519, 0)
        Me.StartMarketTabPicker.Margin = New System.Windows.Forms.Padding(0)
        Me.StartMarketTabPicker.Name = "StartMarketTabPicker"
        Me.StartMarketTabPicker.SelectedIndex = -1
        Me.StartMarketTabPicker.SelectedItem = Nothing
        Me.StartMarketTabPicker.Size = New System.Drawing.Size(150, 31)
        Me.StartMarketTabPicker.TabIndex = 10
        Me.StartMarketTabPicker.Text = "TabPicker1"
        '
        'ContractTitleLabel
        '
        Me.ContractTitleLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContractTitleLabel.Image = Nothing
        Me.ContractTitleLabel.ImagePadding = 2
        Me.ContractTitleLabel.Location = New System.Drawing.Point(0, 0)
        Me.ContractTitleLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.ContractTitleLabel.Name = "ContractTitleLabel"
        Me.ContractTitleLabel.Size = New System.Drawing.Size(709, 28)
        Me.ContractTitleLabel.TabIndex = 9
        Me.ContractTitleLabel.Text = "Forward Curve"
        '
        'ForwardCurveDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.CurveTableLayoutPanel)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "ForwardCurveDisplay"
        Me.Size = New System.Drawing.Size(711, 1242)
        Me.GridContextMenuStrip.ResumeLayout(False)
        Me.CurveTableLayoutPanel.ResumeLayout(False)
        Me.SpreadChartsPanel.ResumeLayout(False)
        Me.OutrightChartsPanel.ResumeLayout(False)
        Me.TitleAndToolsPanel.ResumeLayout(False)
        Me.CurveToolStrip.ResumeLayout(False)
        Me.CurveToolStrip.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CurveGrid As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents SpreadsPriceChart As DALLEDEX.T4Controls.ForwardCurves.Chart.ForwardCurvePriceChart
    Friend WithEvents CurveTableLayoutPanel As DALLEDEX.T4Controls.ForwardCurves.BorderedTableLayoutPanel
    Friend WithEvents SpreadChartsPanel As System.Windows.Forms.Panel
    Friend WithEvents OutrightChartsPanel As System.Windows.Forms.Panel
    Friend WithEvents OutrightsPriceChart As DALLEDEX.T4Controls.ForwardCurves.Chart.ForwardCurvePriceChart
    Friend WithEvents GridContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MakeSureContextMenuOpensOnFirstClickMenuItemPlaceholderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TitleAndToolsPanel As System.Windows.Forms.Panel
    Friend WithEvents StartMarketTabPicker As DALLEDEX.T4Controls.Controls.MarketIndexPicker
    Friend WithEvents ContractTitleLabel As DALLEDEX.T4Controls.Controls.ImageLabel
    Friend WithEvents CloseCurveButton As APIPlus.BetterButton2
    Friend WithEvents CurveToolStrip As APIPlus.ToolStripEX
    Friend WithEvents SettingToolStripButton As APIPlus.ToolStripBetterButton
    Friend WithEvents AddContractToolStripButton As APIPlus.ToolStripBetterButton
    Friend WithEvents VolumeToolStripNumPicker As ToolStripNumPicker
    Friend WithEvents Chart2ContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents Chart1ContextMenuStrip As System.Windows.Forms.ContextMenuStrip

End Class
End Namespace
