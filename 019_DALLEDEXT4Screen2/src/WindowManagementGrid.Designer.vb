Partial Class WindowManagementGrid
    Inherits ctlCoreBase

    'Component overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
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
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.bbAdd = New DALLEDEX.APIPlus.BetterButton2()
        Me.pgWindows = New PerfGrid()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.pnlHeader = New System.Windows.Forms.Panel()
        Me.pnlSpacer = New System.Windows.Forms.Panel()
        Me.pnlAdd = New System.Windows.Forms.Panel()
        Me.cboWindows = New System.Windows.Forms.ComboBox()
        Me.pnlGrid = New System.Windows.Forms.Panel()
        Me.mnuContext = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.pnlHeader.SuspendLayout()
        Me.pnlAdd.SuspendLayout()
        Me.pnlGrid.SuspendLayout()
        Me.SuspendLayout()
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'bbAdd
        '
        Me.bbAdd.AutoSize = True
        Me.bbAdd.BackColor = System.Drawing.SystemColors.Control
        Me.bbAdd.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbAdd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbAdd.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbAdd.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbAdd.CheckedForeColor = System.Drawing.Color.Black
        Me.bbAdd.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbAdd.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbAdd.FlatAppearance.BorderSize = 0
        Me.bbAdd.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbAdd.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAdd.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbAdd.Location = New System.Drawing.Point(0, 0)
        Me.bbAdd.Margin = New System.Windows.Forms.Padding(0)
        Me.bbAdd.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAdd.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAdd.Name = "bbAdd"
        Me.bbAdd.Size = New System.Drawing.Size(88, 20)
        Me.bbAdd.TabIndex = 36
        Me.bbAdd.TabStop = False
        Me.bbAdd.TargetReplaceColor = False
        Me.bbAdd.Text = "Add Window"
        Me.bbAdd.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ttTips.SetToolTip(Me.bbAdd, "Add New Window")
        Me.bbAdd.ToolTipText = Nothing
        Me.bbAdd.UseVisualStyleBackColor = False
        '
        'pgWindows
        '
        Me.pgWindows.ActiveCursor = Nothing
        Me.pgWindows.AdvancedAsyncQueueing = True
        Me.pgWindows.AllColumnsSameWidth = False
        Me.pgWindows.AllowUserSorting = True
        Me.pgWindows.AsyncMode = CType(0, Short)
        Me.pgWindows.AsyncQueueingInterval = 100
        Me.pgWindows.AutoOpenComboEditors = False
        Me.pgWindows.AutoSizeOnFontChange = CType(0, Byte)
        Me.pgWindows.AutoSizeRowHeights = False
        Me.pgWindows.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.pgWindows.BestFitMaxRows = 0
        Me.pgWindows.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.pgWindows.ColumnHeaderHeight = 17
        Me.pgWindows.ColumnHeaderVisisble = True
        Me.pgWindows.ContextMenuStrip = Me.mnuContext
        Me.pgWindows.DefaultRowHeight = 17
        Me.pgWindows.DisplaySortGlyphs = True
        Me.pgWindows.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pgWindows.EditMode = CType(0, Byte)
        Me.pgWindows.FocusMode = CType(1, Byte)
        Me.pgWindows.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.pgWindows.GridlineColor = System.Drawing.Color.DarkGray
        Me.pgWindows.GridLines = CType(1, Byte)
        Me.pgWindows.GroupCollapseMode = CType(0, Byte)
        Me.pgWindows.GroupMode = CType(0, Byte)
        Me.pgWindows.GroupRowHeight = 17
        Me.pgWindows.GroupRowPrefix = "%cap%: "
        Me.pgWindows.GroupSelectionMode = CType(0, Byte)
        Me.pgWindows.IndentGroups = True
        Me.pgWindows.LimitRows = False
        Me.pgWindows.Location = New System.Drawing.Point(0, 1)
        Me.pgWindows.ManualSort = False
        Me.pgWindows.Name = "pgWindows"
        Me.pgWindows.PruneMethod = CType(3, Byte)
        Me.pgWindows.RowHeaderVisisble = False
        Me.pgWindows.RowHeaderWidth = 14
        Me.pgWindows.RowIDDataIndex = -1
        Me.pgWindows.RowLimit = 0
        Me.pgWindows.ScrollBehavior = CType(0, Byte)
        Me.pgWindows.SelectionMode = CType(1, Byte)
        Me.pgWindows.SelectOnRightButton = True
        Me.pgWindows.ShowColumnHeaderTips = False
        Me.pgWindows.Size = New System.Drawing.Size(304, 403)
        Me.pgWindows.TabIndex = 22
        Me.pgWindows.TabStop = False
        Me.pgWindows.TextRenderMode = CType(2, Byte)
        Me.pgWindows.VisibleRowLimit = -1
        Me.pgWindows.WheelScrollRows = 3
        Me.pgWindows.WrapColumnFocus = True
        Me.pgWindows.WrapRowFocus = False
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
        Me.ddTabs.Location = New System.Drawing.Point(98, 0)
        Me.ddTabs.Margin = New System.Windows.Forms.Padding(0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.ScaleSmooth
        Me.ddTabs.Size = New System.Drawing.Size(206, 20)
        Me.ddTabs.TabIndex = 35
        Me.ddTabs.TabStop = False
        '
        'pnlHeader
        '
        Me.pnlHeader.Controls.Add(Me.ddTabs)
        Me.pnlHeader.Controls.Add(Me.pnlSpacer)
        Me.pnlHeader.Controls.Add(Me.bbAdd)
        Me.pnlHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlHeader.Location = New System.Drawing.Point(0, 0)
        Me.pnlHeader.Name = "pnlHeader"
        Me.pnlHeader.Size = New System.Drawing.Size(304, 20)
        Me.pnlHeader.TabIndex = 36
        '
        'pnlSpacer
        '
        Me.pnlSpacer.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSpacer.Location = New System.Drawing.Point(88, 0)
        Me.pnlSpacer.Name = "pnlSpacer"
        Me.pnlSpacer.Size = New System.Drawing.Size(10, 20)
        Me.pnlSpacer.TabIndex = 37
        '
        'pnlAdd
        '
        Me.pnlAdd.Controls.Add(Me.cboWindows)
        Me.pnlAdd.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlAdd.Location = New System.Drawing.Point(0, 0)
        Me.pnlAdd.Name = "pnlAdd"
        Me.pnlAdd.Size = New System.Drawing.Size(152, 32)
        Me.pnlAdd.TabIndex = 37
        '
        'cboWindows
        '
        Me.cboWindows.Dock = System.Windows.Forms.DockStyle.Top
        Me.cboWindows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboWindows.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboWindows.Location = New System.Drawing.Point(0, 0)
        Me.cboWindows.Name = "cboWindows"
        Me.cboWindows.Size = New System.Drawing.Size(152, 21)
        Me.cboWindows.TabIndex = 37
        '
        'pnlGrid
        '
        Me.pnlGrid.Controls.Add(Me.pgWindows)
        Me.pnlGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlGrid.Location = New System.Drawing.Point(0, 20)
        Me.pnlGrid.Name = "pnlGrid"
        Me.pnlGrid.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.pnlGrid.Size = New System.Drawing.Size(304, 404)
        Me.pnlGrid.TabIndex = 37
        '
        'mnuContext
        '
        Me.mnuContext.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.mnuContext.Name = "mnuContext"
        Me.mnuContext.ShowImageMargin = False
        Me.mnuContext.Size = New System.Drawing.Size(36, 4)
        '
        'WindowManagementGrid
        '
        Me.Controls.Add(Me.pnlGrid)
        Me.Controls.Add(Me.pnlHeader)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "WindowManagementGrid"
        Me.Size = New System.Drawing.Size(304, 424)
        Me.pnlHeader.ResumeLayout(False)
        Me.pnlHeader.PerformLayout()
        Me.pnlAdd.ResumeLayout(False)
        Me.pnlGrid.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents pgWindows As PerfGrid
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents pnlAdd As System.Windows.Forms.Panel
    Friend WithEvents cboWindows As System.Windows.Forms.ComboBox
    Friend WithEvents pnlSpacer As System.Windows.Forms.Panel
    Friend WithEvents pnlGrid As System.Windows.Forms.Panel
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents bbAdd As APIPlus.BetterButton2
End Class
