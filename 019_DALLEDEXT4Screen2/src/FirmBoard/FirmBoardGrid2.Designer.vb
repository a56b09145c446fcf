Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace FirmBoard
Partial Class FirmBoardGrid2
    Inherits ctlCoreBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            mblnDisposed = True
            If Not moGridAdapter Is Nothing Then
                moGridAdapter.Dispose()
                moGridAdapter = Nothing
            End If
            moGoodBrush.Dispose()
            moThresholdBrush.Dispose()
            moBadBrush.Dispose()
            moRiskRegionPen.Dispose()
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents pnlSearch As System.Windows.Forms.Panel
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents bcbCase As APIPlus.BetterCheckboxButton2
    Friend WithEvents ttTips As APIPlus.BetterTip
    Friend WithEvents pnlSearchMiddle As System.Windows.Forms.Panel
    Friend WithEvents lblSearchStatus As System.Windows.Forms.Label
    Friend WithEvents pgFirms As StackedPerfGrid
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents ddcbFirms As DropDownCheckBox
    Friend WithEvents tsTools As APIPlus.ToolStripEX
    Friend WithEvents tsbProperties As APIPlus.ToolStripBetterButton
    Friend WithEvents tssbTools As APIPlus.ToolStripBetterSplitButton
    Friend WithEvents tsbSearch As APIPlus.ToolStripBetterButton
    Friend WithEvents bbClearSearch As APIPlus.BetterButton2
    Friend WithEvents pnlGrid As System.Windows.Forms.Panel
    Friend WithEvents bldlFirm As APIPlus.BetterLeftDocLabel
    Friend WithEvents mnuFirmContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuPosContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuExpandAll As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuCollapseAll As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents pnlTabs As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.picFocus = New System.Windows.Forms.PictureBox()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.ddTabs = New DropDownTabStrip2()
        Me.ddcbFirms = New DropDownCheckBox()
        Me.bldlFirm = New APIPlus.BetterLeftDocLabel()
        Me.tsTools = New APIPlus.ToolStripEX()
        Me.tsbProperties = New APIPlus.ToolStripBetterButton()
        Me.tssbTools = New APIPlus.ToolStripBetterSplitButton()
        Me.tsbSearch = New APIPlus.ToolStripBetterButton()
        Me.bcbCase = New APIPlus.BetterCheckboxButton2()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.pnlSearch = New System.Windows.Forms.Panel()
        Me.lblSearchStatus = New System.Windows.Forms.Label()
        Me.pnlSearchMiddle = New System.Windows.Forms.Panel()
        Me.bbClearSearch = New APIPlus.BetterButton2()
        Me.ttTips = New APIPlus.BetterTip()
        Me.pgFirms = New StackedPerfGrid()
        Me.mnuFirmContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuExpandAll = New APIPlus.ToolStripBetterMenuItem()
        Me.mnuCollapseAll = New APIPlus.ToolStripBetterMenuItem()
        Me.pnlGrid = New System.Windows.Forms.Panel()
        Me.mnuPosContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.pnlSearch.SuspendLayout()
        Me.pnlSearchMiddle.SuspendLayout()
        Me.mnuFirmContext.SuspendLayout()
        Me.pnlGrid.SuspendLayout()
        Me.SuspendLayout()
        '
        'picFocus
        '
        Me.picFocus.Location = New System.Drawing.Point(0, 0)
        Me.picFocus.Name = "picFocus"
        Me.picFocus.Size = New System.Drawing.Size(12, 20)
        Me.picFocus.TabIndex = 14
        Me.picFocus.TabStop = False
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
        Me.pnlHeader.Size = New System.Drawing.Size(884, 20)
        Me.pnlHeader.TabIndex = 16
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.ddTabs)
        Me.pnlTabs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlTabs.Location = New System.Drawing.Point(203, 0)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.pnlTabs.Size = New System.Drawing.Size(681, 20)
        Me.pnlTabs.TabIndex = 63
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
        Me.ddTabs.Location = New System.Drawing.Point(8, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = ImageScaleMode.None
        Me.ddTabs.Size = New System.Drawing.Size(673, 20)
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
        Me.ddcbFirms.FontMaxSize = 20.0!
        Me.ddcbFirms.FontMinSize = 6.0!
        Me.ddcbFirms.Index = 0
        Me.ddcbFirms.Location = New System.Drawing.Point(125, 0)
        Me.ddcbFirms.Name = "ddcbFirms"
        Me.ddcbFirms.Size = New System.Drawing.Size(78, 20)
        Me.ddcbFirms.TabIndex = 62
        Me.ddcbFirms.TabStop = False
        Me.ddcbFirms.TextChecked = ""
        Me.ttTips.SetToolTip(Me.ddcbFirms, "All Firms vs. My Current Firm")
        Me.ddcbFirms.UncheckItem = True
        Me.ddcbFirms.UncheckItemText = "(All)"
        '
        'bldlFirm
        '
        Me.bldlFirm.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bldlFirm.Dock = System.Windows.Forms.DockStyle.Left
        Me.bldlFirm.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bldlFirm.Location = New System.Drawing.Point(80, 0)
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
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.tssbTools, Me.tsbSearch})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsTools.Location = New System.Drawing.Point(0, 0)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(80, 20)
        Me.tsTools.TabIndex = 66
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
        Me.tsbProperties.ScaleMode = ImageScaleMode.PrimaryScale
        Me.tsbProperties.Size = New System.Drawing.Size(20, 20)
        '
        'tssbTools
        '
        Me.tssbTools.AutoSize = False
        Me.tssbTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tssbTools.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.tssbTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tssbTools.Margin = New System.Windows.Forms.Padding(0)
        Me.tssbTools.Name = "tssbTools"
        Me.tssbTools.ScaleMode = ImageScaleMode.PrimaryScale
        Me.tssbTools.Size = New System.Drawing.Size(32, 20)
        Me.tssbTools.SpecialButtonType = SpecialButtonType.None
        '
        'tsbSearch
        '
        Me.tsbSearch.AutoPopDelay = 2000
        Me.tsbSearch.AutoSize = False
        Me.tsbSearch.CheckOnClick = True
        Me.tsbSearch.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsbSearch.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbSearch.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.tsbSearch.MinSize = New System.Drawing.Size(0, 0)
        Me.tsbSearch.Name = "tsbSearch"
        Me.tsbSearch.ScaleMode = ImageScaleMode.PrimaryScale
        Me.tsbSearch.Size = New System.Drawing.Size(20, 20)
        Me.tsbSearch.Text = "Search for a Firm"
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
        Me.bcbCase.Location = New System.Drawing.Point(137, 2)
        Me.bcbCase.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCase.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCase.Name = "bcbCase"
        Me.bcbCase.Size = New System.Drawing.Size(76, 20)
        Me.bcbCase.TabIndex = 3
        Me.bcbCase.TargetReplaceColor = False
        Me.bcbCase.Text = "Ignore Case"
        Me.bcbCase.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbCase.TextChecked = "Match Case"
        Me.ttTips.SetToolTip(Me.bcbCase, "Ignore Case")
        Me.bcbCase.UseVisualStyleBackColor = False
        '
        'lblSearch
        '
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSearch.Location = New System.Drawing.Point(0, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(136, 24)
        Me.lblSearch.TabIndex = 2
        Me.lblSearch.Text = "Enter part of the firm name:"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtSearch
        '
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearch.Location = New System.Drawing.Point(2, 2)
        Me.txtSearch.MaxLength = 30
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(108, 20)
        Me.txtSearch.TabIndex = 1
        Me.ttTips.SetToolTip(Me.txtSearch, "Value To Be Searched On")
        Me.txtSearch.WordWrap = False
        '
        'pnlSearch
        '
        Me.pnlSearch.BackColor = System.Drawing.SystemColors.Control
        Me.pnlSearch.Controls.Add(Me.lblSearchStatus)
        Me.pnlSearch.Controls.Add(Me.pnlSearchMiddle)
        Me.pnlSearch.Controls.Add(Me.lblSearch)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearch.Location = New System.Drawing.Point(0, 20)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Size = New System.Drawing.Size(884, 24)
        Me.pnlSearch.TabIndex = 17
        Me.pnlSearch.Visible = False
        '
        'lblSearchStatus
        '
        Me.lblSearchStatus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblSearchStatus.Location = New System.Drawing.Point(362, 0)
        Me.lblSearchStatus.Name = "lblSearchStatus"
        Me.lblSearchStatus.Size = New System.Drawing.Size(522, 24)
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
        Me.pnlSearchMiddle.Location = New System.Drawing.Point(136, 0)
        Me.pnlSearchMiddle.Name = "pnlSearchMiddle"
        Me.pnlSearchMiddle.Size = New System.Drawing.Size(226, 24)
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
        Me.bbClearSearch.Location = New System.Drawing.Point(109, 2)
        Me.bbClearSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClearSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClearSearch.Name = "bbClearSearch"
        Me.bbClearSearch.Size = New System.Drawing.Size(20, 20)
        Me.bbClearSearch.SpecialButton = SpecialButtonType.Close
        Me.bbClearSearch.TabIndex = 5
        Me.bbClearSearch.TabStop = False
        Me.bbClearSearch.TargetReplaceColor = False
        Me.bbClearSearch.ToolTipText = Nothing
        Me.bbClearSearch.UseVisualStyleBackColor = False
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'pgFirms
        '
        Me.pgFirms.AutoOpenComboEditors = False
        Me.pgFirms.AutoSizeOnFontChange = T4Grid.BestFitType.None
        Me.pgFirms.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgFirms.BestFitMaxRows = 0
        Me.pgFirms.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgFirms.DisplaySortGlyphs = True
        Me.pgFirms.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgFirms.FocusMode = T4Grid.FocusMode.Cell
        Me.pgFirms.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgFirms.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgFirms.GridLines = T4Grid.GridLines.Both
        Me.pgFirms.Location = New System.Drawing.Point(0, 1)
        Me.pgFirms.Name = "pgFirms"
        Me.pgFirms.SelectionMode = T4Grid.SelectionMode.Row
        Me.pgFirms.SelectOnRightButton = True
        Me.pgFirms.Size = New System.Drawing.Size(884, 291)
        Me.pgFirms.TabIndex = 20
        Me.pgFirms.TabStop = False
        Me.pgFirms.WheelScrollRows = 3
        '
        'mnuFirmContext
        '
        Me.mnuFirmContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuFirmContext.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExpandAll, Me.mnuCollapseAll})
        Me.mnuFirmContext.Name = "mnuContext"
        Me.mnuFirmContext.ShowImageMargin = False
        Me.mnuFirmContext.Size = New System.Drawing.Size(112, 48)
        '
        'mnuExpandAll
        '
        Me.mnuExpandAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuExpandAll.Name = "mnuExpandAll"
        Me.mnuExpandAll.Size = New System.Drawing.Size(111, 22)
        Me.mnuExpandAll.SpecialButtonType = SpecialButtonType.None
        Me.mnuExpandAll.Text = "Expand All"
        '
        'mnuCollapseAll
        '
        Me.mnuCollapseAll.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mnuCollapseAll.Name = "mnuCollapseAll"
        Me.mnuCollapseAll.Size = New System.Drawing.Size(111, 22)
        Me.mnuCollapseAll.SpecialButtonType = SpecialButtonType.None
        Me.mnuCollapseAll.Text = "Collapse All"
        '
        'pnlGrid
        '
        Me.pnlGrid.Controls.Add(Me.pgFirms)
        Me.pnlGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGrid.Location = New System.Drawing.Point(0, 44)
        Me.pnlGrid.Name = "pnlGrid"
        Me.pnlGrid.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.pnlGrid.Size = New System.Drawing.Size(884, 292)
        Me.pnlGrid.TabIndex = 21
        '
        'mnuPosContext
        '
        Me.mnuPosContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuPosContext.Name = "mnuContext"
        Me.mnuPosContext.ShowImageMargin = False
        Me.mnuPosContext.Size = New System.Drawing.Size(36, 4)
        '
        'FirmBoardGrid2
        '
        Me.Controls.Add(Me.pnlGrid)
        Me.Controls.Add(Me.pnlSearch)
        Me.Controls.Add(Me.pnlHeader)
        Me.Controls.Add(Me.picFocus)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "FirmBoardGrid2"
        Me.Size = New System.Drawing.Size(884, 336)
        CType(Me.picFocus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearchMiddle.ResumeLayout(False)
        Me.pnlSearchMiddle.PerformLayout()
        Me.mnuFirmContext.ResumeLayout(False)
        Me.pnlGrid.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
