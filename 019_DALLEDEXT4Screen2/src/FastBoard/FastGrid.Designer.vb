Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.FastBoard

Namespace FastBoard
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FastGrid
    Inherits DALLEDEX.T4Screen2.ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' Clean up any resources being used.
                RemoveHandler moSnapshotManager.DataUpdate, AddressOf SnapshotManager_DataUpdate
                RemoveHandler moSnapshotManager.DataRemoved, AddressOf SnapshotManager_DataRemoved
                RemoveHandler Settings.SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
                If moTimer IsNot Nothing Then
                    moTimer.Stop()
                    moTimer.Dispose()
                End If
                moSnapshotManager.Dispose()
                If (components IsNot Nothing) Then
                    components.Dispose()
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
        Me.pgRanking = New DALLEDEX.T4Screen2.PerfGrid()
        Me.tsStrategyRanking = New DALLEDEX.APIPlus.ToolStripEX()
        Me.btnProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.btnAddContract = New DALLEDEX.APIPlus.ToolStripBetterButton()
        Me.ddbViews = New DALLEDEX.APIPlus.ToolStripBetterDropDownButton()
        Me.lblRowCount = New System.Windows.Forms.ToolStripLabel()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.tsStrategyRanking.SuspendLayout()
        Me.SuspendLayout()
        '
        'pgRanking
        '
        Me.pgRanking.AdvancedAsyncQueueing = True
        Me.pgRanking.AllColumnsSameWidth = False
        Me.pgRanking.AllowUserSorting = True
        Me.pgRanking.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.pgRanking.AsyncQueueingInterval = 100
        Me.pgRanking.AutoOpenComboEditors = False
        Me.pgRanking.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.pgRanking.AutoSizeRowHeights = False
        Me.pgRanking.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgRanking.BestFitMaxRows = 0
        Me.pgRanking.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgRanking.ColumnHeaderHeight = 17
        Me.pgRanking.ColumnHeaderVisisble = True
        Me.pgRanking.DefaultRowHeight = 17
        Me.pgRanking.DisplaySortGlyphs = True
        Me.pgRanking.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgRanking.EditMode = DALLEDEX.T4Grid.EditMode.None
        Me.pgRanking.FocusMode = DALLEDEX.T4Grid.FocusMode.CellGrid
        Me.pgRanking.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgRanking.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgRanking.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
        Me.pgRanking.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.pgRanking.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.pgRanking.GroupRowHeight = 17
        Me.pgRanking.GroupRowPrefix = "%cap%: "
        Me.pgRanking.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
        Me.pgRanking.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Manual
        Me.pgRanking.IndentGroups = True
        Me.pgRanking.LimitRows = False
        Me.pgRanking.Location = New System.Drawing.Point(0, 25)
        Me.pgRanking.ManualSort = False
        Me.pgRanking.Name = "pgRanking"
        Me.pgRanking.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Remove
        Me.pgRanking.RowHeaderVisisble = False
        Me.pgRanking.RowHeaderWidth = 14
        Me.pgRanking.RowIDDataIndex = -1
        Me.pgRanking.RowLimit = 0
        Me.pgRanking.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
        Me.pgRanking.SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
        Me.pgRanking.SelectOnRightButton = True
        Me.pgRanking.ShowColumnHeaderTips = False
        Me.pgRanking.Size = New System.Drawing.Size(250, 223)
        Me.pgRanking.TabIndex = 3
        Me.pgRanking.Text = "PerfGrid1"
        Me.pgRanking.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.SystemTextRenderer
        Me.pgRanking.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Manual
        Me.pgRanking.VisibleRowLimit = -1
        Me.pgRanking.WheelScrollRows = 3
        Me.pgRanking.WrapColumnFocus = True
        Me.pgRanking.WrapRowFocus = False
        '
        'tsStrategyRanking
        '
        Me.tsStrategyRanking.ClickThrough = True
        Me.tsStrategyRanking.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsStrategyRanking.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnProperties, Me.btnAddContract, Me.ddbViews, Me.lblRowCount})
        Me.tsStrategyRanking.Location = New System.Drawing.Point(0, 0)
        Me.tsStrategyRanking.Name = "tsStrategyRanking"
        Me.tsStrategyRanking.Size = New System.Drawing.Size(250, 25)
        Me.tsStrategyRanking.TabIndex = 2
        Me.tsStrategyRanking.Text = "ToolStripEX1"
        '
        'btnProperties
        '
        Me.btnProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnProperties.Name = "btnProperties"
        Me.btnProperties.Size = New System.Drawing.Size(23, 22)
        Me.btnProperties.Text = "ToolStripButton1"
        '
        'btnAddContract
        '
        Me.btnAddContract.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnAddContract.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnAddContract.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddContract.Name = "btnAddContract"
        Me.btnAddContract.Size = New System.Drawing.Size(23, 22)
        Me.btnAddContract.Text = "ToolStripButton1"
        '
        'ddbViews
        '
        Me.ddbViews.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ddbViews.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ddbViews.Name = "ddbViews"
        Me.ddbViews.Size = New System.Drawing.Size(50, 22)
        Me.ddbViews.Text = "Views"
        '
        'lblRowCount
        '
        Me.lblRowCount.Name = "lblRowCount"
        Me.lblRowCount.Size = New System.Drawing.Size(76, 22)
        Me.lblRowCount.Text = "lblRowCount"
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.ReshowDelay = 4000
        '
        'FastGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pgRanking)
        Me.Controls.Add(Me.tsStrategyRanking)
        Me.Name = "FastGrid"
        Me.Size = New System.Drawing.Size(250, 248)
        Me.tsStrategyRanking.ResumeLayout(False)
        Me.tsStrategyRanking.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pgRanking As PerfGrid
    Friend WithEvents tsStrategyRanking As ToolStripEX
    Friend WithEvents btnProperties As ToolStripBetterButton
    Friend WithEvents btnAddContract As ToolStripBetterButton
    Friend WithEvents ddbViews As ToolStripBetterDropDownButton
    Friend WithEvents lblRowCount As System.Windows.Forms.ToolStripLabel
    Private WithEvents ttTips As BetterTip

End Class
End Namespace
