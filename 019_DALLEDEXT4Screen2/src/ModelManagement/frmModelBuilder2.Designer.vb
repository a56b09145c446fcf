Imports DALLEDEX.T4Chart.Controls
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel

Namespace ModelManagement
Partial Class frmModelBuilder2
    Inherits frmCore
    Implements IConfigurable

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim theRenderer As Windows.Forms.ToolStripProfessionalRenderer = New Windows.Forms.ToolStripProfessionalRenderer
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.bbApply = New DALLEDEX.APIPlus.BetterButton2
        Me.bbAccept = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.pnlMain = New System.Windows.Forms.Panel
        Me.pnlChart = New System.Windows.Forms.Panel
        Me.volChart = New VolatiltyChart
        Me.tsVolChart = New DALLEDEX.T4Chart.Controls.ToolStripEx
        Me.cbCollapseLeftConfig = New DALLEDEX.APIPlus.ToolStripBetterCheckButton
        Me.lblVolChart = New System.Windows.Forms.ToolStripLabel
        Me.cbCollapseRightConfig = New DALLEDEX.APIPlus.ToolStripBetterCheckButton
        Me.pnlLeft = New System.Windows.Forms.Panel
        Me.scLeft = New System.Windows.Forms.SplitContainer
        Me.moLeftTopConfigEditor = New DALLEDEX.T4Grid.Configuration.ConfigEditor2
        Me.tsSeriesControls = New DALLEDEX.T4Chart.Controls.ToolStripEx
        Me.lblSpacer = New System.Windows.Forms.ToolStripLabel
        Me.cboSelectSeries = New DALLEDEX.APIPlus.ToolStripBetterComboHost
        Me.btnSeriesAdd = New DALLEDEX.APIPlus.ToolStripBetterButton
        Me.btnPublicSeriesAdd = New DALLEDEX.APIPlus.ToolStripBetterButton
        Me.btnSeriesRemove = New DALLEDEX.APIPlus.ToolStripBetterButton
        Me.btnExportSeriesToExcel = New DALLEDEX.APIPlus.ToolStripBetterButton
        Me.btnImportSeriesFromExcel = New DALLEDEX.APIPlus.ToolStripBetterButton
        Me.tsSeriesPanelControls = New DALLEDEX.T4Chart.Controls.ToolStripEx
        Me.cbSeries = New DALLEDEX.APIPlus.ToolStripBetterCheckButton
        Me.pnlLeftTop = New System.Windows.Forms.Panel
        Me.lblAnalyzerSeries = New System.Windows.Forms.Label
        Me.lblTradeSeries = New System.Windows.Forms.Label
        Me.cboSelectTradeSeries = New DALLEDEX.APIPlus.BetterCombo2
        Me.cboSelectAnalyzerSeries = New DALLEDEX.APIPlus.BetterCombo2
        Me.moLeftBottomConfigEditor = New DALLEDEX.T4Grid.Configuration.ConfigEditor2
        Me.ddTabs = New DropDownTabStrip2
        Me.tsMonthPanelControls = New DALLEDEX.T4Chart.Controls.ToolStripEx
        Me.cbMonths = New DALLEDEX.APIPlus.ToolStripBetterCheckButton
        Me.moRightConfigEditor = New DALLEDEX.T4Grid.Configuration.ConfigEditor2
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip
        Me.pnlBottom.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.pnlChart.SuspendLayout()
        Me.tsVolChart.SuspendLayout()
        Me.pnlLeft.SuspendLayout()
        CType(Me.scLeft, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scLeft.Panel1.SuspendLayout()
        Me.scLeft.Panel2.SuspendLayout()
        Me.scLeft.SuspendLayout()
        Me.tsSeriesControls.SuspendLayout()
        Me.tsSeriesPanelControls.SuspendLayout()
        Me.pnlLeftTop.SuspendLayout()
        Me.tsMonthPanelControls.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.BackColor = System.Drawing.SystemColors.ControlLight
        Me.pnlBottom.Controls.Add(Me.bbApply)
        Me.pnlBottom.Controls.Add(Me.bbAccept)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 439)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(865, 22)
        Me.pnlBottom.TabIndex = 11
        '
        'bbApply
        '
        Me.bbApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbApply.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbApply.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbApply.Checked = False
        Me.bbApply.Enabled = False
        Me.bbApply.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbApply.FlatAppearance.BorderSize = 0
        Me.bbApply.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbApply.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbApply.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbApply.Location = New System.Drawing.Point(690, 3)
        Me.bbApply.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbApply.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbApply.Name = "bbApply"
        Me.bbApply.Size = New System.Drawing.Size(52, 17)
        Me.bbApply.TabIndex = 2
        Me.bbApply.Tag = ""
        Me.bbApply.Text = "Apply"
        Me.bbApply.ToolTipText = Nothing
        Me.bbApply.UseVisualStyleBackColor = True
        '
        'bbAccept
        '
        Me.bbAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbAccept.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbAccept.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbAccept.Checked = False
        Me.bbAccept.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbAccept.FlatAppearance.BorderSize = 0
        Me.bbAccept.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbAccept.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAccept.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAccept.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbAccept.Location = New System.Drawing.Point(748, 3)
        Me.bbAccept.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAccept.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAccept.Name = "bbAccept"
        Me.bbAccept.Size = New System.Drawing.Size(52, 17)
        Me.bbAccept.TabIndex = 0
        Me.bbAccept.Tag = ""
        Me.bbAccept.Text = "Ok"
        Me.bbAccept.ToolTipText = Nothing
        Me.bbAccept.UseVisualStyleBackColor = True
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.Checked = False
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Location = New System.Drawing.Point(806, 3)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(52, 17)
        Me.bbCancel.TabIndex = 1
        Me.bbCancel.Tag = ""
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = True
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.SystemColors.Control
        Me.pnlMain.Controls.Add(Me.pnlChart)
        Me.pnlMain.Controls.Add(Me.pnlLeft)
        Me.pnlMain.Controls.Add(Me.moRightConfigEditor)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(865, 439)
        Me.pnlMain.TabIndex = 21
        '
        'pnlChart
        '
        Me.pnlChart.BackColor = System.Drawing.SystemColors.Control
        Me.pnlChart.Controls.Add(Me.volChart)
        Me.pnlChart.Controls.Add(Me.tsVolChart)
        Me.pnlChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlChart.Location = New System.Drawing.Point(272, 0)
        Me.pnlChart.Name = "pnlChart"
        Me.pnlChart.Size = New System.Drawing.Size(306, 439)
        Me.pnlChart.TabIndex = 31
        '
        'volChart
        '
        Me.volChart.BackColor = System.Drawing.SystemColors.Control
        Me.volChart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.volChart.Location = New System.Drawing.Point(0, 25)
        Me.volChart.Name = "volChart"
        Me.volChart.Size = New System.Drawing.Size(306, 414)
        Me.volChart.TabIndex = 13
        Me.volChart.TabStop = False
        '
        'tsVolChart
        '
        Me.tsVolChart.BackColor = System.Drawing.SystemColors.Control
        Me.tsVolChart.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tsVolChart.ClickThrough = True
        Me.tsVolChart.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsVolChart.ImageScalingSize = New System.Drawing.Size(9, 9)
        Me.tsVolChart.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbCollapseLeftConfig, Me.lblVolChart, Me.cbCollapseRightConfig})
        Me.tsVolChart.Location = New System.Drawing.Point(0, 0)
        Me.tsVolChart.Name = "tsVolChart"
        Me.tsVolChart.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tsVolChart.Size = New System.Drawing.Size(306, 25)
        Me.tsVolChart.Stretch = True
        Me.tsVolChart.TabIndex = 33
        '
        'cbCollapseLeftConfig
        '
        Me.cbCollapseLeftConfig.AutoToolTip = False
        Me.cbCollapseLeftConfig.CheckOnClick = True
        Me.cbCollapseLeftConfig.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cbCollapseLeftConfig.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cbCollapseLeftConfig.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbCollapseLeftConfig.Margin = New System.Windows.Forms.Padding(2, 1, 0, 2)
        Me.cbCollapseLeftConfig.Name = "cbCollapseLeftConfig"
        Me.cbCollapseLeftConfig.Size = New System.Drawing.Size(23, 22)
        Me.cbCollapseLeftConfig.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        '
        'lblVolChart
        '
        Me.lblVolChart.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.lblVolChart.Name = "lblVolChart"
        Me.lblVolChart.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.lblVolChart.Size = New System.Drawing.Size(94, 22)
        Me.lblVolChart.Text = "VolChartStatus"
        Me.lblVolChart.Visible = False
        '
        'cbCollapseRightConfig
        '
        Me.cbCollapseRightConfig.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.cbCollapseRightConfig.AutoToolTip = False
        Me.cbCollapseRightConfig.CheckOnClick = True
        Me.cbCollapseRightConfig.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.cbCollapseRightConfig.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.cbCollapseRightConfig.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbCollapseRightConfig.Margin = New System.Windows.Forms.Padding(2, 1, 0, 2)
        Me.cbCollapseRightConfig.Name = "cbCollapseRightConfig"
        Me.cbCollapseRightConfig.Size = New System.Drawing.Size(23, 22)
        Me.cbCollapseRightConfig.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        '
        'pnlLeft
        '
        Me.pnlLeft.BackColor = System.Drawing.SystemColors.Control
        Me.pnlLeft.Controls.Add(Me.scLeft)
        Me.pnlLeft.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLeft.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeft.Name = "pnlLeft"
        Me.pnlLeft.Size = New System.Drawing.Size(272, 439)
        Me.pnlLeft.TabIndex = 32
        '
        'scLeft
        '
        Me.scLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scLeft.Location = New System.Drawing.Point(0, 0)
        Me.scLeft.Name = "scLeft"
        Me.scLeft.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scLeft.Panel1
        '
        Me.scLeft.Panel1.Controls.Add(Me.moLeftTopConfigEditor)
        Me.scLeft.Panel1.Controls.Add(Me.tsSeriesControls)
        Me.scLeft.Panel1.Controls.Add(Me.tsSeriesPanelControls)
        Me.scLeft.Panel1.Controls.Add(Me.pnlLeftTop)
        Me.scLeft.Panel1.RightToLeft = System.Windows.Forms.RightToLeft.No
        '
        'scLeft.Panel2
        '
        Me.scLeft.Panel2.Controls.Add(Me.moLeftBottomConfigEditor)
        Me.scLeft.Panel2.Controls.Add(Me.ddTabs)
        Me.scLeft.Panel2.Controls.Add(Me.tsMonthPanelControls)
        Me.scLeft.Panel2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.scLeft.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.scLeft.Size = New System.Drawing.Size(272, 439)
        Me.scLeft.SplitterDistance = 229
        Me.scLeft.SplitterWidth = 10
        Me.scLeft.TabIndex = 0
        Me.scLeft.TabStop = False
        '
        'moLeftTopConfigEditor
        '
        Me.moLeftTopConfigEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.moLeftTopConfigEditor.IgnoreCategories = False
        Me.moLeftTopConfigEditor.Location = New System.Drawing.Point(0, 100)
        Me.moLeftTopConfigEditor.Name = "moLeftTopConfigEditor"
        theRenderer.RoundedEdges = True
        Me.moLeftTopConfigEditor.Renderer = theRenderer
        Me.moLeftTopConfigEditor.ShowGroups = True
        Me.moLeftTopConfigEditor.Size = New System.Drawing.Size(272, 129)
        Me.moLeftTopConfigEditor.TabIndex = 30
        Me.moLeftTopConfigEditor.TabStop = False
        Me.moLeftTopConfigEditor.TipDisplayMethod = DALLEDEX.T4Grid.Configuration.TipMethod.statusBar
        Me.moLeftTopConfigEditor.TipPanelHeight = 72
        '
        'tsSeriesControls
        '
        Me.tsSeriesControls.BackColor = System.Drawing.SystemColors.Control
        Me.tsSeriesControls.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tsSeriesControls.ClickThrough = True
        Me.tsSeriesControls.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsSeriesControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsSeriesControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblSpacer, Me.cboSelectSeries, Me.btnSeriesAdd, Me.btnPublicSeriesAdd, Me.btnSeriesRemove, Me.btnExportSeriesToExcel, Me.btnImportSeriesFromExcel})
        Me.tsSeriesControls.Location = New System.Drawing.Point(0, 75)
        Me.tsSeriesControls.Margin = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.tsSeriesControls.Name = "tsSeriesControls"
        Me.tsSeriesControls.Size = New System.Drawing.Size(272, 25)
        Me.tsSeriesControls.Stretch = True
        Me.tsSeriesControls.TabIndex = 31
        '
        'lblSpacer
        '
        Me.lblSpacer.AutoSize = False
        Me.lblSpacer.Name = "lblSpacer"
        Me.lblSpacer.Size = New System.Drawing.Size(1, 22)
        Me.lblSpacer.Text = " "
        '
        'cboSelectSeries
        '
        Me.cboSelectSeries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSelectSeries.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
        Me.cboSelectSeries.MaxDropDownItems = 8
        Me.cboSelectSeries.Name = "cboSelectSeries"
        Me.cboSelectSeries.SelectedItem = Nothing
        Me.cboSelectSeries.Size = New System.Drawing.Size(75, 25)
        '
        'btnSeriesAdd
        '
        Me.btnSeriesAdd.AutoToolTip = False
        Me.btnSeriesAdd.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSeriesAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSeriesAdd.Name = "btnSeriesAdd"
        Me.btnSeriesAdd.Size = New System.Drawing.Size(23, 22)
        Me.btnSeriesAdd.Text = "+"
        '
        'btnPublicSeriesAdd
        '
        Me.btnPublicSeriesAdd.AutoToolTip = False
        Me.btnPublicSeriesAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPublicSeriesAdd.Name = "btnPublicSeriesAdd"
        Me.btnPublicSeriesAdd.Size = New System.Drawing.Size(69, 22)
        Me.btnPublicSeriesAdd.Text = "Add Public"
        '
        'btnSeriesRemove
        '
        Me.btnSeriesRemove.AutoToolTip = False
        Me.btnSeriesRemove.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnSeriesRemove.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSeriesRemove.Name = "btnSeriesRemove"
        Me.btnSeriesRemove.Size = New System.Drawing.Size(23, 22)
        Me.btnSeriesRemove.Text = "x"
        '
        'btnExportSeriesToExcel
        '
        Me.btnExportSeriesToExcel.AutoToolTip = False
        Me.btnExportSeriesToExcel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnExportSeriesToExcel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnExportSeriesToExcel.Margin = New System.Windows.Forms.Padding(4, 1, 0, 2)
        Me.btnExportSeriesToExcel.Name = "btnExportSeriesToExcel"
        Me.btnExportSeriesToExcel.Size = New System.Drawing.Size(23, 22)
        '
        'btnImportSeriesFromExcel
        '
        Me.btnImportSeriesFromExcel.AutoToolTip = False
        Me.btnImportSeriesFromExcel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnImportSeriesFromExcel.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnImportSeriesFromExcel.Name = "btnImportSeriesFromExcel"
        Me.btnImportSeriesFromExcel.Size = New System.Drawing.Size(23, 22)
        '
        'tsSeriesPanelControls
        '
        Me.tsSeriesPanelControls.BackColor = System.Drawing.SystemColors.Control
        Me.tsSeriesPanelControls.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tsSeriesPanelControls.ClickThrough = True
        Me.tsSeriesPanelControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsSeriesPanelControls.ImageScalingSize = New System.Drawing.Size(9, 9)
        Me.tsSeriesPanelControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbSeries})
        Me.tsSeriesPanelControls.Location = New System.Drawing.Point(0, 50)
        Me.tsSeriesPanelControls.Name = "tsSeriesPanelControls"
        Me.tsSeriesPanelControls.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.tsSeriesPanelControls.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tsSeriesPanelControls.Size = New System.Drawing.Size(272, 25)
        Me.tsSeriesPanelControls.Stretch = True
        Me.tsSeriesPanelControls.TabIndex = 33
        '
        'cbSeries
        '
        Me.cbSeries.AutoSize = False
        Me.cbSeries.CheckOnClick = True
        Me.cbSeries.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbSeries.DoubleClickEnabled = True
        Me.cbSeries.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbSeries.Name = "cbSeries"
        Me.cbSeries.Size = New System.Drawing.Size(100, 22)
        Me.cbSeries.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.cbSeries.Text = "Series"
        '
        'pnlLeftTop
        '
        Me.pnlLeftTop.Controls.Add(Me.lblAnalyzerSeries)
        Me.pnlLeftTop.Controls.Add(Me.lblTradeSeries)
        Me.pnlLeftTop.Controls.Add(Me.cboSelectTradeSeries)
        Me.pnlLeftTop.Controls.Add(Me.cboSelectAnalyzerSeries)
        Me.pnlLeftTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLeftTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlLeftTop.Name = "pnlLeftTop"
        Me.pnlLeftTop.Size = New System.Drawing.Size(272, 50)
        Me.pnlLeftTop.TabIndex = 34
        '
        'lblAnalyzerSeries
        '
        Me.lblAnalyzerSeries.Location = New System.Drawing.Point(1, 29)
        Me.lblAnalyzerSeries.Name = "lblAnalyzerSeries"
        Me.lblAnalyzerSeries.Size = New System.Drawing.Size(91, 21)
        Me.lblAnalyzerSeries.TabIndex = 3
        Me.lblAnalyzerSeries.Text = "Analyzer Series:"
        Me.lblAnalyzerSeries.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTradeSeries
        '
        Me.lblTradeSeries.Location = New System.Drawing.Point(3, 5)
        Me.lblTradeSeries.Name = "lblTradeSeries"
        Me.lblTradeSeries.Size = New System.Drawing.Size(89, 21)
        Me.lblTradeSeries.TabIndex = 2
        Me.lblTradeSeries.Text = "Trade Series:"
        Me.lblTradeSeries.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboSelectTradeSeries
        '
        Me.cboSelectTradeSeries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSelectTradeSeries.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboSelectTradeSeries.FormattingEnabled = True
        Me.cboSelectTradeSeries.Location = New System.Drawing.Point(98, 5)
        Me.cboSelectTradeSeries.Name = "cboSelectTradeSeries"
        Me.cboSelectTradeSeries.Size = New System.Drawing.Size(168, 21)
        Me.cboSelectTradeSeries.TabIndex = 1
        Me.cboSelectTradeSeries.TabStop = False
        '
        'cboSelectAnalyzerSeries
        '
        Me.cboSelectAnalyzerSeries.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSelectAnalyzerSeries.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboSelectAnalyzerSeries.FormattingEnabled = True
        Me.cboSelectAnalyzerSeries.Location = New System.Drawing.Point(98, 29)
        Me.cboSelectAnalyzerSeries.Name = "cboSelectAnalyzerSeries"
        Me.cboSelectAnalyzerSeries.Size = New System.Drawing.Size(168, 21)
        Me.cboSelectAnalyzerSeries.TabIndex = 0
        Me.cboSelectAnalyzerSeries.TabStop = False
        '
        'moLeftBottomConfigEditor
        '
        Me.moLeftBottomConfigEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.moLeftBottomConfigEditor.IgnoreCategories = False
        Me.moLeftBottomConfigEditor.Location = New System.Drawing.Point(0, 45)
        Me.moLeftBottomConfigEditor.Name = "moLeftBottomConfigEditor"
        Me.moLeftBottomConfigEditor.Renderer = theRenderer
        Me.moLeftBottomConfigEditor.ShowGroups = True
        Me.moLeftBottomConfigEditor.Size = New System.Drawing.Size(272, 155)
        Me.moLeftBottomConfigEditor.TabIndex = 32
        Me.moLeftBottomConfigEditor.TabStop = False
        Me.moLeftBottomConfigEditor.TipDisplayMethod = DALLEDEX.T4Grid.Configuration.TipMethod.statusBar
        Me.moLeftBottomConfigEditor.TipPanelHeight = 72
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = False
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20.0!
        Me.ddTabs.FontMinSize = 6.0!
        Me.ddTabs.HideScroll = False
        Me.ddTabs.Location = New System.Drawing.Point(0, 25)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = ImageScaleMode.Scale
        Me.ddTabs.Size = New System.Drawing.Size(272, 20)
        Me.ddTabs.TabIndex = 34
        Me.ddTabs.TabStop = False
        '
        'tsMonthPanelControls
        '
        Me.tsMonthPanelControls.BackColor = System.Drawing.SystemColors.Control
        Me.tsMonthPanelControls.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tsMonthPanelControls.ClickThrough = True
        Me.tsMonthPanelControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMonthPanelControls.ImageScalingSize = New System.Drawing.Size(9, 9)
        Me.tsMonthPanelControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cbMonths})
        Me.tsMonthPanelControls.Location = New System.Drawing.Point(0, 0)
        Me.tsMonthPanelControls.Name = "tsMonthPanelControls"
        Me.tsMonthPanelControls.Padding = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.tsMonthPanelControls.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tsMonthPanelControls.Size = New System.Drawing.Size(272, 25)
        Me.tsMonthPanelControls.Stretch = True
        Me.tsMonthPanelControls.TabIndex = 32
        '
        'cbMonths
        '
        Me.cbMonths.AutoSize = False
        Me.cbMonths.CheckOnClick = True
        Me.cbMonths.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cbMonths.DoubleClickEnabled = True
        Me.cbMonths.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cbMonths.Name = "cbMonths"
        Me.cbMonths.Size = New System.Drawing.Size(100, 22)
        Me.cbMonths.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.cbMonths.Text = "Month"
        '
        'moRightConfigEditor
        '
        Me.moRightConfigEditor.Dock = System.Windows.Forms.DockStyle.Right
        Me.moRightConfigEditor.IgnoreCategories = False
        Me.moRightConfigEditor.Location = New System.Drawing.Point(578, 0)
        Me.moRightConfigEditor.Name = "moRightConfigEditor"
        Me.moRightConfigEditor.Renderer = theRenderer
        Me.moRightConfigEditor.ShowGroups = True
        Me.moRightConfigEditor.Size = New System.Drawing.Size(287, 439)
        Me.moRightConfigEditor.TabIndex = 33
        Me.moRightConfigEditor.TabStop = False
        Me.moRightConfigEditor.TipDisplayMethod = DALLEDEX.T4Grid.Configuration.TipMethod.statusBar
        Me.moRightConfigEditor.TipPanelHeight = 72
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.ReshowDelay = 4000
        '
        'frmModelBuilder2
        '
        Me.AcceptButton = Me.bbAccept
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.bbCancel
        Me.ClientSize = New System.Drawing.Size(865, 461)
        Me.Controls.Add(Me.pnlMain)
        Me.Controls.Add(Me.pnlBottom)
        Me.CustomTitleBar = True
        Me.Name = "frmModelBuilder2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormCore"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.pnlChart.ResumeLayout(False)
        Me.pnlChart.PerformLayout()
        Me.tsVolChart.ResumeLayout(False)
        Me.tsVolChart.PerformLayout()
        Me.pnlLeft.ResumeLayout(False)
        Me.scLeft.Panel1.ResumeLayout(False)
        Me.scLeft.Panel1.PerformLayout()
        Me.scLeft.Panel2.ResumeLayout(False)
        Me.scLeft.Panel2.PerformLayout()
        CType(Me.scLeft, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scLeft.ResumeLayout(False)
        Me.tsSeriesControls.ResumeLayout(False)
        Me.tsSeriesControls.PerformLayout()
        Me.tsSeriesPanelControls.ResumeLayout(False)
        Me.tsSeriesPanelControls.PerformLayout()
        Me.pnlLeftTop.ResumeLayout(False)
        Me.tsMonthPanelControls.ResumeLayout(False)
        Me.tsMonthPanelControls.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
