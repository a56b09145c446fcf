Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace AccountContract
    Partial Class AccountContract

        'Form overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                moContract = Nothing
                moAccount = Nothing
                If Not (components Is Nothing) Then components.Dispose()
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
            Me.components = New System.ComponentModel.Container
            Me.ttTips = New DALLEDEX.APIPlus.BetterTip
            Me.pgAC = New PerfGrid
            Me.tsTools = New DALLEDEX.APIPlus.ToolStripEX
            Me.tsbProperties = New DALLEDEX.APIPlus.ToolStripBetterButton
            Me.wsbNew = New WindowSplitButton2
            Me.tsTools.SuspendLayout()
            Me.SuspendLayout()
            '
            'ttTips
            '
            Me.ttTips.AutoPopDelay = 2000
            Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
            Me.ttTips.ReshowDelay = 4000
            '
            'pgAC
            '
            Me.pgAC.AdvancedAsyncQueueing = True
            Me.pgAC.AllColumnsSameWidth = False
            Me.pgAC.AllowUserSorting = True
            Me.pgAC.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Disabled
            Me.pgAC.AsyncQueueingInterval = 100
            Me.pgAC.AutoOpenComboEditors = False
            Me.pgAC.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
            Me.pgAC.AutoSizeRowHeights = False
            Me.pgAC.BackColor = System.Drawing.SystemColors.AppWorkspace
            Me.pgAC.BestFitMaxRows = 0
            Me.pgAC.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
            Me.pgAC.ColumnHeaderHeight = 17
            Me.pgAC.ColumnHeaderVisisble = True
            Me.pgAC.DefaultRowHeight = 17
            Me.pgAC.DisplaySortGlyphs = True
            Me.pgAC.Dock = System.Windows.Forms.DockStyle.Fill
            Me.pgAC.EditMode = DALLEDEX.T4Grid.EditMode.Default
            Me.pgAC.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
            Me.pgAC.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
            Me.pgAC.GridlineColor = System.Drawing.Color.DarkGray
            Me.pgAC.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
            Me.pgAC.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Off
            Me.pgAC.GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
            Me.pgAC.GroupRowHeight = 17
            Me.pgAC.GroupRowPrefix = "%cap%: "
            Me.pgAC.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.None
            Me.pgAC.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
            Me.pgAC.IndentGroups = True
            Me.pgAC.LimitRows = False
            Me.pgAC.Location = New System.Drawing.Point(0, 20)
            Me.pgAC.ManualSort = False
            Me.pgAC.Name = "pgAC"
            Me.pgAC.PruneMethod = DALLEDEX.T4Grid.PruneMethod.ByDefinedView
            Me.pgAC.RowHeaderVisisble = False
            Me.pgAC.RowHeaderWidth = 14
            Me.pgAC.RowIDDataIndex = -1
            Me.pgAC.RowLimit = 0
            Me.pgAC.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.SmoothStandard
            Me.pgAC.SelectionMode = DALLEDEX.T4Grid.SelectionMode.One
            Me.pgAC.SelectOnRightButton = True
            Me.pgAC.ShowColumnHeaderTips = False
            Me.pgAC.Size = New System.Drawing.Size(304, 404)
            Me.pgAC.TabIndex = 4
            Me.pgAC.TabStop = False
            Me.pgAC.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Default
            Me.pgAC.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic
            Me.pgAC.VisibleRowLimit = -1
            Me.pgAC.WheelScrollRows = 3
            Me.pgAC.WrapColumnFocus = True
            Me.pgAC.WrapRowFocus = False
            '
            'tsTools
            '
            Me.tsTools.AutoSize = False
            Me.tsTools.ClickThrough = False
            Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
            Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbProperties, Me.wsbNew})
            Me.tsTools.Location = New System.Drawing.Point(0, 0)
            Me.tsTools.Name = "tsTools"
            Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
            Me.tsTools.Size = New System.Drawing.Size(304, 20)
            Me.tsTools.TabIndex = 34
            Me.tsTools.Text = "ToolStripEX1"
            '
            'tsbProperties
            '
            Me.tsbProperties.AutoSize = False
            Me.tsbProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.tsbProperties.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.tsbProperties.Name = "tsbProperties"
            Me.tsbProperties.Size = New System.Drawing.Size(20, 20)
            '
            'wsbNew
            '
            Me.wsbNew.AutoSize = False
            Me.wsbNew.DefaultWindowMenu = T4ClientWindow.Undefined
            Me.wsbNew.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
            Me.wsbNew.DropDownImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.wsbNew.DropDownPadding = New System.Windows.Forms.Padding(0)
            Me.wsbNew.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.wsbNew.Name = "wsbNew"
            Me.wsbNew.Size = New System.Drawing.Size(32, 20)
            Me.wsbNew.Text = "wsbNew"
            '
            'AccountContract
            '
            Me.Controls.Add(Me.pgAC)
            Me.Controls.Add(Me.tsTools)
            Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Name = "AccountContract"
            Me.Size = New System.Drawing.Size(304, 424)
            Me.tsTools.ResumeLayout(False)
            Me.tsTools.PerformLayout()
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
        Friend WithEvents pgAC As PerfGrid
        Friend WithEvents tsTools As DALLEDEX.APIPlus.ToolStripEX
        Friend WithEvents tsbProperties As DALLEDEX.APIPlus.ToolStripBetterButton
        Friend WithEvents wsbNew As WindowSplitButton2

    End Class

End Namespace
