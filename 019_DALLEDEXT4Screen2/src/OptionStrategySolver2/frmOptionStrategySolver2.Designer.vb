Imports DALLEDEX.APIPlus

Namespace OptionStrategySolver2
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptionStrategySolver2
    Inherits frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If (Not mbIsDisposed) Then
                mbIsDisposed = True

                If moCheckTimer IsNot Nothing Then
                    moCheckTimer.Stop()
                    moCheckTimer.Dispose()
                    moCheckTimer = Nothing
                End If

                'Dispose of all grid rows
                moStrategyItemGridRow.Dispose()
                moStrategyLegGridRows.ForEach(Sub(ByVal row As StrategyLegGridRow) row.Dispose())

                If moCalculationTimer IsNot Nothing Then
                    moCalculationTimer.Stop()
                    moCalculationTimer.Dispose()
                End If


            End If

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
        Me.tsStrategies = New DALLEDEX.APIPlus.ToolStripEX()
        Me.btnProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.wsbNew = New Global.DALLEDEX.T4Screen2.WindowSplitButton2()
        Me.btnClearAll = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.pgStrategies = New PerfGrid()
        Me.tsStrategies.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsStrategies
        '
        Me.tsStrategies.ClickThrough = True
        Me.tsStrategies.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsStrategies.EnablementSuffix = ""
        Me.tsStrategies.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsStrategies.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsStrategies.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsStrategies.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnProperties, Me.wsbNew, Me.btnClearAll})
        Me.tsStrategies.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.tsStrategies.Location = New System.Drawing.Point(0, 0)
        Me.tsStrategies.Name = "tsStrategies"
        Me.tsStrategies.Padding = New System.Windows.Forms.Padding(0, 0, 8, 0)
        Me.tsStrategies.ShowItemToolTips = False
        Me.tsStrategies.Size = New System.Drawing.Size(95, 20)
        Me.tsStrategies.TabIndex = 1
        Me.tsStrategies.Text = "ToolStripEX1"
        '
        'btnProperties
        '
        Me.btnProperties.AutoPopDelay = 2000
        Me.btnProperties.AutoSize = False
        Me.btnProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnProperties.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.btnProperties.MinSize = New System.Drawing.Size(0, 0)
        Me.btnProperties.Name = "btnProperties"
        Me.btnProperties.Size = New System.Drawing.Size(23, 20)
        Me.btnProperties.Text = "SettingToolStripButton"
        Me.btnProperties.ToolTipText = "Properties and Settings"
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
        Me.wsbNew.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.wsbNew.Name = "wsbNew"
        Me.wsbNew.Size = New System.Drawing.Size(32, 20)
        Me.wsbNew.SpecialButton = Global.DALLEDEX.APIPlus.SpecialButtonType.None
        Me.wsbNew.ToolTipText = "Create New Windows"
        '
        'btnClearAll
        '
        Me.btnClearAll.AutoPopDelay = 2000
        Me.btnClearAll.AutoSize = False
        Me.btnClearAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnClearAll.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.btnClearAll.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnClearAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnClearAll.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.btnClearAll.MinSize = New System.Drawing.Size(0, 0)
        Me.btnClearAll.Name = "btnClearAll"
        Me.btnClearAll.Size = New System.Drawing.Size(23, 20)
        Me.btnClearAll.Text = "Clear All"
        Me.btnClearAll.ToolTipText = "Clear All Strategies"
        '
        'pnlTop
        '
        Me.pnlTop.AutoSize = True
        Me.pnlTop.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pnlTop.Controls.Add(Me.tsStrategies)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.MinimumSize = New System.Drawing.Size(20, 20)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(535, 20)
        Me.pnlTop.TabIndex = 4
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'pgStrategies
        '
        Me.pgStrategies.ActiveCursor = Nothing
        Me.pgStrategies.AdvancedAsyncQueueing = True
        Me.pgStrategies.AllColumnsSameWidth = False
        Me.pgStrategies.AllowUserSorting = True
        Me.pgStrategies.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.pgStrategies.AsyncQueueingInterval = 100
        Me.pgStrategies.AutoOpenComboEditors = False
        Me.pgStrategies.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgStrategies.AutoSizeRowHeights = False
        Me.pgStrategies.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgStrategies.BestFitMaxRows = 0
        Me.pgStrategies.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgStrategies.ColumnHeaderHeight = 17
        Me.pgStrategies.ColumnHeaderVisisble = True
        Me.pgStrategies.DefaultRowHeight = 17
        Me.pgStrategies.DisplaySortGlyphs = True
        Me.pgStrategies.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgStrategies.EditMode = DALLEDEX.T4Grid.EditMode.DoubleClick
        Me.pgStrategies.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.pgStrategies.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgStrategies.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgStrategies.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.pgStrategies.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Contents
        Me.pgStrategies.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.pgStrategies.GroupRowHeight = 17
        Me.pgStrategies.GroupRowPrefix = "%cap%: "
        Me.pgStrategies.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.ClickGroupHeader
        Me.pgStrategies.IndentGroups = True
        Me.pgStrategies.LimitRows = False
        Me.pgStrategies.Location = New System.Drawing.Point(0, 20)
        Me.pgStrategies.ManualSort = True
        Me.pgStrategies.Name = "pgStrategies"
        Me.pgStrategies.PruneMethod = DALLEDEX.T4Grid.PruneMethod.None
        Me.pgStrategies.RowHeaderVisisble = False
        Me.pgStrategies.RowHeaderWidth = 14
        Me.pgStrategies.RowIDDataIndex = -1
        Me.pgStrategies.RowLimit = 0
        Me.pgStrategies.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.None
        Me.pgStrategies.SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
        Me.pgStrategies.SelectOnRightButton = True
        Me.pgStrategies.ShowColumnHeaderTips = False
        Me.pgStrategies.Size = New System.Drawing.Size(535, 344)
        Me.pgStrategies.TabIndex = 5
        Me.pgStrategies.Text = "PerfGrid1"
        Me.pgStrategies.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.TextRenderingHintClearTypeGridFit
        Me.pgStrategies.VisibleRowLimit = -1
        Me.pgStrategies.WheelScrollRows = 3
        Me.pgStrategies.WrapColumnFocus = True
        Me.pgStrategies.WrapRowFocus = False
        '
        'frmOptionStrategySolver2
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(535, 364)
        Me.Controls.Add(Me.pgStrategies)
        Me.Controls.Add(Me.pnlTop)
        Me.CustomTitleBar = True
        Me.Name = "frmOptionStrategySolver2"
        Me.Text = "frmSavedStrategies"
        Me.tsStrategies.ResumeLayout(False)
        Me.tsStrategies.PerformLayout()
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tsStrategies As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents btnProperties As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnClearAll As ToolStripBetterButton
    Friend WithEvents wsbNew As WindowSplitButton2
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents ttTips As BetterTip
    Friend WithEvents pgStrategies As PerfGrid
End Class
End Namespace
