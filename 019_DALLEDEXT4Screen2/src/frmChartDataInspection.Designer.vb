<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChartDataInspection
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                If Me.Chart IsNot Nothing Then RemoveHandler Me.Chart.ConfigurationChanged, AddressOf Chart_ConfigurationChanged

                If Me.ParentChartForm IsNot Nothing Then
                    RemoveHandler Me.ParentChartForm.TextChanged, AddressOf ParentChartForm_TextChanged
                    RemoveHandler Me.ParentChartForm.FormClosing, AddressOf ParentChartForm_FormClosing
                End If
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
        Me.splitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.treeView1 = New System.Windows.Forms.TreeView()
        Me.ChartDataGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.toolStrip1 = New DALLEDEX.APIPlus.ToolStripEX()
        Me.EditColumnsButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.toolStripLabel1 = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.ExportButton = New DALLEDEX.APIPlus.ToolStripBetterSplitButton()
        Me.exportToClipboardToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.exportToFileToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.PrintDataButton = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.toolStripLabel2 = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.PriceDisplayCombo = New DALLEDEX.APIPlus.ToolStripBetterComboHost()
        Me.toolStripLabel3 = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        Me.GridContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.copyCellToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        Me.copyRowsToolStripMenuItem = New DALLEDEX.APIPlus.ToolStripBetterMenuItem()
        CType(Me.splitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitContainer1.Panel1.SuspendLayout()
        Me.splitContainer1.Panel2.SuspendLayout()
        Me.splitContainer1.SuspendLayout()
        Me.toolStrip1.SuspendLayout()
        Me.GridContextMenuStrip.SuspendLayout()
        Me.SuspendLayout()
        '
        'splitContainer1
        '
        Me.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.splitContainer1.Location = New System.Drawing.Point(0, 27)
        Me.splitContainer1.Margin = New System.Windows.Forms.Padding(4)
        Me.splitContainer1.Name = "splitContainer1"
        '
        'splitContainer1.Panel1
        '
        Me.splitContainer1.Panel1.Controls.Add(Me.treeView1)
        '
        'splitContainer1.Panel2
        '
        Me.splitContainer1.Panel2.Controls.Add(Me.ChartDataGrid)
        Me.splitContainer1.Size = New System.Drawing.Size(1249, 737)
        Me.splitContainer1.SplitterDistance = 179
        Me.splitContainer1.SplitterWidth = 5
        Me.splitContainer1.TabIndex = 7
        '
        'treeView1
        '
        Me.treeView1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.treeView1.CheckBoxes = True
        Me.treeView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.treeView1.Location = New System.Drawing.Point(0, 0)
        Me.treeView1.Margin = New System.Windows.Forms.Padding(4)
        Me.treeView1.Name = "treeView1"
        Me.treeView1.Size = New System.Drawing.Size(179, 737)
        Me.treeView1.TabIndex = 0
        '
        'ChartDataGrid
        '
        Me.ChartDataGrid.AdvancedAsyncQueueing = True
        Me.ChartDataGrid.AllColumnsSameWidth = False
        Me.ChartDataGrid.AllowUserSorting = True
        Me.ChartDataGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
        Me.ChartDataGrid.AsyncQueueingInterval = 100
        Me.ChartDataGrid.AutoOpenComboEditors = False
        Me.ChartDataGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.ChartDataGrid.AutoSizeRowHeights = False
        Me.ChartDataGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.ChartDataGrid.BestFitMaxRows = 0
        Me.ChartDataGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.ChartDataGrid.ColumnHeaderHeight = 17
        Me.ChartDataGrid.ColumnHeaderVisisble = True
        Me.ChartDataGrid.ContextMenuStrip = Me.GridContextMenuStrip
        Me.ChartDataGrid.DefaultRowHeight = 17
        Me.ChartDataGrid.DisplaySortGlyphs = True
        Me.ChartDataGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartDataGrid.EditMode = DALLEDEX.T4Grid.EditMode.On
        Me.ChartDataGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.Auto
        Me.ChartDataGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.ChartDataGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.ChartDataGrid.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.ChartDataGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Independent
        Me.ChartDataGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.ChartDataGrid.GroupRowHeight = 17
        Me.ChartDataGrid.GroupRowPrefix = "%cap%: "
        Me.ChartDataGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Expand
        Me.ChartDataGrid.IndentGroups = True
        Me.ChartDataGrid.LimitRows = False
        Me.ChartDataGrid.Location = New System.Drawing.Point(0, 0)
        Me.ChartDataGrid.ManualSort = False
        Me.ChartDataGrid.Margin = New System.Windows.Forms.Padding(4)
        Me.ChartDataGrid.Name = "ChartDataGrid"
        Me.ChartDataGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Uncommitted
        Me.ChartDataGrid.RowHeaderVisisble = False
        Me.ChartDataGrid.RowHeaderWidth = 14
        Me.ChartDataGrid.RowIDDataIndex = -1
        Me.ChartDataGrid.RowLimit = 0
        Me.ChartDataGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Pixel
        Me.ChartDataGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
        Me.ChartDataGrid.SelectOnRightButton = True
        Me.ChartDataGrid.Size = New System.Drawing.Size(1065, 737)
        Me.ChartDataGrid.TabIndex = 3
        Me.ChartDataGrid.Text = "t4Grid1"
        Me.ChartDataGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.TextRenderingHintSystemDefault
        Me.ChartDataGrid.VisibleRowLimit = -1
        Me.ChartDataGrid.WheelScrollRows = 3
        Me.ChartDataGrid.WrapColumnFocus = True
        Me.ChartDataGrid.WrapRowFocus = False
        '
        'toolStrip1
        '
        Me.toolStrip1.ClickThrough = True
        Me.toolStrip1.EnablementSuffix = ""
        Me.toolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.toolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.toolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.EditColumnsButton, Me.toolStripLabel1, Me.ExportButton, Me.PrintDataButton, Me.toolStripLabel2, Me.PriceDisplayCombo, Me.toolStripLabel3})
        Me.toolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.toolStrip1.Name = "toolStrip1"
        Me.toolStrip1.Size = New System.Drawing.Size(1249, 27)
        Me.toolStrip1.TabIndex = 8
        Me.toolStrip1.Text = "toolStrip1"
        '
        'EditColumnsButton
        '
        Me.EditColumnsButton.AutoPopDelay = 2000
        Me.EditColumnsButton.AutoSize = False
        Me.EditColumnsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.EditColumnsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.EditColumnsButton.MinSize = New System.Drawing.Size(0, 0)
        Me.EditColumnsButton.Name = "EditColumnsButton"
        Me.EditColumnsButton.Size = New System.Drawing.Size(23, 23)
        Me.EditColumnsButton.Text = "toolStripButton1"
        '
        'toolStripLabel1
        '
        Me.toolStripLabel1.AutoPopDelay = 2000
        Me.toolStripLabel1.AutoSize = False
        Me.toolStripLabel1.Name = "toolStripLabel1"
        Me.toolStripLabel1.Size = New System.Drawing.Size(8, 23)
        Me.toolStripLabel1.TextWidthPaddingFactor = CType(1, Decimal)
        '
        'ExportButton
        '
        Me.ExportButton.AutoSize = False
        Me.ExportButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ExportButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.exportToClipboardToolStripMenuItem, Me.exportToFileToolStripMenuItem})
        Me.ExportButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ExportButton.Name = "ExportButton"
        Me.ExportButton.Size = New System.Drawing.Size(36, 23)
        Me.ExportButton.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.ExportButton.Text = "toolStripSplitButton1"
        '
        'exportToClipboardToolStripMenuItem
        '
        Me.exportToClipboardToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.exportToClipboardToolStripMenuItem.Name = "exportToClipboardToolStripMenuItem"
        Me.exportToClipboardToolStripMenuItem.Size = New System.Drawing.Size(223, 26)
        Me.exportToClipboardToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.exportToClipboardToolStripMenuItem.Text = "Export to Clipboard"
        '
        'exportToFileToolStripMenuItem
        '
        Me.exportToFileToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.exportToFileToolStripMenuItem.Name = "exportToFileToolStripMenuItem"
        Me.exportToFileToolStripMenuItem.Size = New System.Drawing.Size(223, 26)
        Me.exportToFileToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.exportToFileToolStripMenuItem.Text = "Export to File"
        '
        'PrintDataButton
        '
        Me.PrintDataButton.AutoPopDelay = 2000
        Me.PrintDataButton.AutoSize = False
        Me.PrintDataButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PrintDataButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrintDataButton.MinSize = New System.Drawing.Size(0, 0)
        Me.PrintDataButton.Name = "PrintDataButton"
        Me.PrintDataButton.Size = New System.Drawing.Size(23, 23)
        Me.PrintDataButton.Text = "toolStripButton3"
        '
        'toolStripLabel2
        '
        Me.toolStripLabel2.AutoPopDelay = 2000
        Me.toolStripLabel2.AutoSize = False
        Me.toolStripLabel2.Name = "toolStripLabel2"
        Me.toolStripLabel2.Size = New System.Drawing.Size(8, 23)
        Me.toolStripLabel2.TextWidthPaddingFactor = CType(1, Decimal)
        '
        'PriceDisplayCombo
        '
        Me.PriceDisplayCombo.AutoSize = False
        Me.PriceDisplayCombo.BackColor = System.Drawing.Color.White
        Me.PriceDisplayCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.PriceDisplayCombo.ForeColor = System.Drawing.Color.Black
        Me.PriceDisplayCombo.MaxDropDownItems = 8
        Me.PriceDisplayCombo.Name = "PriceDisplayCombo"
        Me.PriceDisplayCombo.SelectedIndex = -1
        Me.PriceDisplayCombo.SelectedItem = Nothing
        Me.PriceDisplayCombo.Size = New System.Drawing.Size(120, 24)
        '
        'toolStripLabel3
        '
        Me.toolStripLabel3.AutoPopDelay = 2000
        Me.toolStripLabel3.AutoSize = False
        Me.toolStripLabel3.Name = "toolStripLabel3"
        Me.toolStripLabel3.Size = New System.Drawing.Size(8, 23)
        Me.toolStripLabel3.TextWidthPaddingFactor = CType(1, Decimal)
        '
        'GridContextMenuStrip
        '
        Me.GridContextMenuStrip.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.GridContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.copyCellToolStripMenuItem, Me.copyRowsToolStripMenuItem})
        Me.GridContextMenuStrip.Name = "GridContextMenuStrip"
        Me.GridContextMenuStrip.Size = New System.Drawing.Size(152, 52)
        '
        'copyCellToolStripMenuItem
        '
        Me.copyCellToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.copyCellToolStripMenuItem.Name = "copyCellToolStripMenuItem"
        Me.copyCellToolStripMenuItem.Size = New System.Drawing.Size(151, 24)
        Me.copyCellToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.copyCellToolStripMenuItem.Text = "Copy Cell"
        '
        'copyRowsToolStripMenuItem
        '
        Me.copyRowsToolStripMenuItem.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.copyRowsToolStripMenuItem.Name = "copyRowsToolStripMenuItem"
        Me.copyRowsToolStripMenuItem.Size = New System.Drawing.Size(151, 24)
        Me.copyRowsToolStripMenuItem.SpecialButtonType = DALLEDEX.APIPlus.SpecialButtonType.None
        Me.copyRowsToolStripMenuItem.Text = "Copy Rows"
        '
        'frmChartDataInspection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1249, 764)
        Me.Controls.Add(Me.splitContainer1)
        Me.Controls.Add(Me.toolStrip1)
        Me.CustomTitleBar = True
        Me.Name = "frmChartDataInspection"
        Me.ShowIcon = False
        Me.Text = "frmChartDataInspection"
        Me.splitContainer1.Panel1.ResumeLayout(False)
        Me.splitContainer1.Panel2.ResumeLayout(False)
        CType(Me.splitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitContainer1.ResumeLayout(False)
        Me.toolStrip1.ResumeLayout(False)
        Me.toolStrip1.PerformLayout()
        Me.GridContextMenuStrip.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents splitContainer1 As System.Windows.Forms.SplitContainer
    Private WithEvents treeView1 As System.Windows.Forms.TreeView
    Private WithEvents ChartDataGrid As DALLEDEX.T4Grid.T4Grid
    Private WithEvents toolStrip1 As DALLEDEX.APIPlus.ToolStripEX
    Private WithEvents EditColumnsButton As DALLEDEX.APIPlus.ToolStripBetterButton
    Private WithEvents toolStripLabel1 As DALLEDEX.APIPlus.ToolStripBetterLabel
    Private WithEvents ExportButton As DALLEDEX.APIPlus.ToolStripBetterSplitButton
    Private WithEvents exportToClipboardToolStripMenuItem As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Private WithEvents exportToFileToolStripMenuItem As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Private WithEvents PrintDataButton As DALLEDEX.APIPlus.ToolStripBetterButton
    Private WithEvents toolStripLabel2 As DALLEDEX.APIPlus.ToolStripBetterLabel
    Private WithEvents PriceDisplayCombo As DALLEDEX.APIPlus.ToolStripBetterComboHost
    Private WithEvents toolStripLabel3 As DALLEDEX.APIPlus.ToolStripBetterLabel
    Private WithEvents GridContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Private WithEvents copyCellToolStripMenuItem As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Private WithEvents copyRowsToolStripMenuItem As DALLEDEX.APIPlus.ToolStripBetterMenuItem

End Class
