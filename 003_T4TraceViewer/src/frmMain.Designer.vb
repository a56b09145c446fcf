Partial Class frmMain
    Inherits Form

    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.imlImages = New System.Windows.Forms.ImageList(Me.components)
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.txtThread = New System.Windows.Forms.ToolStripTextBox()
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel()
        Me.cboType = New System.Windows.Forms.ToolStripDropDownButton()
        Me.chkSocketConnect = New System.Windows.Forms.ToolStripButton()
        Me.chkDuration = New System.Windows.Forms.ToolStripButton()
        Me.chkSyncController = New System.Windows.Forms.ToolStripButton()
        Me.chkPerformance = New System.Windows.Forms.ToolStripButton()
        Me.txtSearch2 = New System.Windows.Forms.ToolStripTextBox()
        Me.cmdSearch2 = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmdPrevFile = New System.Windows.Forms.ToolStripButton()
        Me.cmdNextFile = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblStatus = New System.Windows.Forms.ToolStripLabel()
        Me.cmdCopy2 = New System.Windows.Forms.ToolStripButton()
        Me.cmdExport = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.ToolStrip2 = New System.Windows.Forms.ToolStrip()
        Me.ClearButton = New System.Windows.Forms.ToolStripButton()
        Me.SearchTextBox = New System.Windows.Forms.ToolStripTextBox()
        Me.FindFirstButton = New System.Windows.Forms.ToolStripButton()
        Me.FindNextButton = New System.Windows.Forms.ToolStripButton()
        Me.FindPrevButton = New System.Windows.Forms.ToolStripButton()
        Me.FindLastButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.HighlightAllButton = New System.Windows.Forms.ToolStripButton()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.T4Grid1 = New DALLEDEX.T4Grid.T4Grid()
        Me.rtfDetails = New System.Windows.Forms.RichTextBox()
        Me.ToolStrip1.SuspendLayout()
        Me.ToolStripContainer1.BottomToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.ToolStrip2.SuspendLayout()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'imlImages
        '
        Me.imlImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imlImages.ImageStream = CType(resources.GetObject("imlImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imlImages.TransparentColor = System.Drawing.Color.Magenta
        Me.imlImages.Images.SetKeyName(0, "")
        Me.imlImages.Images.SetKeyName(1, "")
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.txtThread, Me.ToolStripLabel2, Me.cboType, Me.chkSocketConnect, Me.chkDuration, Me.chkSyncController, Me.chkPerformance, Me.txtSearch2, Me.cmdSearch2, Me.ToolStripSeparator1, Me.cmdPrevFile, Me.cmdNextFile, Me.ToolStripSeparator3, Me.lblStatus, Me.cmdCopy2, Me.cmdExport})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1386, 27)
        Me.ToolStrip1.Stretch = True
        Me.ToolStrip1.TabIndex = 26
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(58, 24)
        Me.ToolStripLabel1.Text = "Thread:"
        '
        'txtThread
        '
        Me.txtThread.Name = "txtThread"
        Me.txtThread.Size = New System.Drawing.Size(70, 27)
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(43, 24)
        Me.ToolStripLabel2.Text = "Type:"
        '
        'cboType
        '
        Me.cboType.AutoSize = False
        Me.cboType.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cboType.Image = CType(resources.GetObject("cboType.Image"), System.Drawing.Image)
        Me.cboType.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(200, 22)
        Me.cboType.Text = "cboType"
        '
        'chkSocketConnect
        '
        Me.chkSocketConnect.Checked = True
        Me.chkSocketConnect.CheckOnClick = True
        Me.chkSocketConnect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSocketConnect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chkSocketConnect.Image = CType(resources.GetObject("chkSocketConnect.Image"), System.Drawing.Image)
        Me.chkSocketConnect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chkSocketConnect.Name = "chkSocketConnect"
        Me.chkSocketConnect.Size = New System.Drawing.Size(113, 24)
        Me.chkSocketConnect.Text = "socket_connect"
        '
        'chkDuration
        '
        Me.chkDuration.Checked = True
        Me.chkDuration.CheckOnClick = True
        Me.chkDuration.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDuration.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chkDuration.Image = CType(resources.GetObject("chkDuration.Image"), System.Drawing.Image)
        Me.chkDuration.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chkDuration.Name = "chkDuration"
        Me.chkDuration.Size = New System.Drawing.Size(69, 24)
        Me.chkDuration.Text = "duration"
        '
        'chkSyncController
        '
        Me.chkSyncController.Checked = True
        Me.chkSyncController.CheckOnClick = True
        Me.chkSyncController.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSyncController.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chkSyncController.Image = CType(resources.GetObject("chkSyncController.Image"), System.Drawing.Image)
        Me.chkSyncController.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chkSyncController.Name = "chkSyncController"
        Me.chkSyncController.Size = New System.Drawing.Size(46, 24)
        Me.chkSyncController.Text = "Sync."
        Me.chkSyncController.ToolTipText = "SyncController"
        '
        'chkPerformance
        '
        Me.chkPerformance.CheckOnClick = True
        Me.chkPerformance.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.chkPerformance.Image = CType(resources.GetObject("chkPerformance.Image"), System.Drawing.Image)
        Me.chkPerformance.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.chkPerformance.Name = "chkPerformance"
        Me.chkPerformance.Size = New System.Drawing.Size(41, 24)
        Me.chkPerformance.Text = "Perf."
        Me.chkPerformance.ToolTipText = "Performance"
        '
        'txtSearch2
        '
        Me.txtSearch2.AcceptsReturn = True
        Me.txtSearch2.Name = "txtSearch2"
        Me.txtSearch2.Size = New System.Drawing.Size(420, 27)
        '
        'cmdSearch2
        '
        Me.cmdSearch2.AutoSize = False
        Me.cmdSearch2.CheckOnClick = True
        Me.cmdSearch2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdSearch2.Image = CType(resources.GetObject("cmdSearch2.Image"), System.Drawing.Image)
        Me.cmdSearch2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdSearch2.Name = "cmdSearch2"
        Me.cmdSearch2.Size = New System.Drawing.Size(50, 22)
        Me.cmdSearch2.Text = "Include"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'cmdPrevFile
        '
        Me.cmdPrevFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdPrevFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdPrevFile.Name = "cmdPrevFile"
        Me.cmdPrevFile.Size = New System.Drawing.Size(41, 24)
        Me.cmdPrevFile.Text = "Prev"
        Me.cmdPrevFile.ToolTipText = "Previous File"
        '
        'cmdNextFile
        '
        Me.cmdNextFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdNextFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdNextFile.Name = "cmdNextFile"
        Me.cmdNextFile.Size = New System.Drawing.Size(44, 24)
        Me.cmdNextFile.Text = "Next"
        Me.cmdNextFile.ToolTipText = "Next File"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 27)
        '
        'lblStatus
        '
        Me.lblStatus.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.lblStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 24)
        '
        'cmdCopy2
        '
        Me.cmdCopy2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdCopy2.Image = CType(resources.GetObject("cmdCopy2.Image"), System.Drawing.Image)
        Me.cmdCopy2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdCopy2.Name = "cmdCopy2"
        Me.cmdCopy2.Size = New System.Drawing.Size(47, 24)
        Me.cmdCopy2.Text = "Copy"
        '
        'cmdExport
        '
        Me.cmdExport.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.cmdExport.Image = CType(resources.GetObject("cmdExport.Image"), System.Drawing.Image)
        Me.cmdExport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.cmdExport.Name = "cmdExport"
        Me.cmdExport.Size = New System.Drawing.Size(56, 24)
        Me.cmdExport.Text = "Export"
        '
        'ToolStripContainer1
        '
        '
        'ToolStripContainer1.BottomToolStripPanel
        '
        Me.ToolStripContainer1.BottomToolStripPanel.Controls.Add(Me.ToolStrip2)
        '
        'ToolStripContainer1.ContentPanel
        '
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.SplitContainer1)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(1386, 887)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(1386, 914)
        Me.ToolStripContainer1.TabIndex = 27
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.ToolStrip1)
        '
        'ToolStrip2
        '
        Me.ToolStrip2.Dock = System.Windows.Forms.DockStyle.None
        Me.ToolStrip2.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip2.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.ToolStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearButton, Me.SearchTextBox, Me.FindFirstButton, Me.FindNextButton, Me.FindPrevButton, Me.FindLastButton, Me.ToolStripSeparator2, Me.HighlightAllButton})
        Me.ToolStrip2.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip2.Name = "ToolStrip2"
        Me.ToolStrip2.Size = New System.Drawing.Size(599, 27)
        Me.ToolStrip2.Stretch = True
        Me.ToolStrip2.TabIndex = 0
        Me.ToolStrip2.Visible = False
        '
        'ClearButton
        '
        Me.ClearButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ClearButton.Image = CType(resources.GetObject("ClearButton.Image"), System.Drawing.Image)
        Me.ClearButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(47, 24)
        Me.ClearButton.Text = "Clear"
        '
        'SearchTextBox
        '
        Me.SearchTextBox.Name = "SearchTextBox"
        Me.SearchTextBox.Size = New System.Drawing.Size(280, 27)
        '
        'FindFirstButton
        '
        Me.FindFirstButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FindFirstButton.Image = CType(resources.GetObject("FindFirstButton.Image"), System.Drawing.Image)
        Me.FindFirstButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindFirstButton.Name = "FindFirstButton"
        Me.FindFirstButton.Size = New System.Drawing.Size(40, 24)
        Me.FindFirstButton.Text = "&First"
        '
        'FindNextButton
        '
        Me.FindNextButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FindNextButton.Image = CType(resources.GetObject("FindNextButton.Image"), System.Drawing.Image)
        Me.FindNextButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindNextButton.Name = "FindNextButton"
        Me.FindNextButton.Size = New System.Drawing.Size(44, 24)
        Me.FindNextButton.Text = "&Next"
        '
        'FindPrevButton
        '
        Me.FindPrevButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FindPrevButton.Image = CType(resources.GetObject("FindPrevButton.Image"), System.Drawing.Image)
        Me.FindPrevButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindPrevButton.Name = "FindPrevButton"
        Me.FindPrevButton.Size = New System.Drawing.Size(41, 24)
        Me.FindPrevButton.Text = "&Prev"
        '
        'FindLastButton
        '
        Me.FindLastButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FindLastButton.Image = CType(resources.GetObject("FindLastButton.Image"), System.Drawing.Image)
        Me.FindLastButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FindLastButton.Name = "FindLastButton"
        Me.FindLastButton.Size = New System.Drawing.Size(39, 24)
        Me.FindLastButton.Text = "&Last"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 27)
        '
        'HighlightAllButton
        '
        Me.HighlightAllButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.HighlightAllButton.Image = CType(resources.GetObject("HighlightAllButton.Image"), System.Drawing.Image)
        Me.HighlightAllButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HighlightAllButton.Name = "HighlightAllButton"
        Me.HighlightAllButton.Size = New System.Drawing.Size(97, 24)
        Me.HighlightAllButton.Text = "&Highlight All"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.T4Grid1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.rtfDetails)
        Me.SplitContainer1.Size = New System.Drawing.Size(1386, 887)
        Me.SplitContainer1.SplitterDistance = 743
        Me.SplitContainer1.TabIndex = 0
        '
        'T4Grid1
        '
        Me.T4Grid1.ActiveCursor = Nothing
        Me.T4Grid1.AdvancedAsyncQueueing = True
        Me.T4Grid1.AllColumnsSameWidth = False
        Me.T4Grid1.AllowDrop = True
        Me.T4Grid1.AllowUserSorting = True
        Me.T4Grid1.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.T4Grid1.AsyncQueueingInterval = 100
        Me.T4Grid1.AutoOpenComboEditors = False
        Me.T4Grid1.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.All
        Me.T4Grid1.AutoSizeRowHeights = False
        Me.T4Grid1.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.T4Grid1.BestFitMaxRows = 0
        Me.T4Grid1.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.T4Grid1.ColumnHeaderHeight = 17
        Me.T4Grid1.ColumnHeaderVisisble = True
        Me.T4Grid1.DefaultRowHeight = 17
        Me.T4Grid1.DisplaySortGlyphs = True
        Me.T4Grid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.T4Grid1.EditMode = DALLEDEX.T4Grid.EditMode.OnEnterKeyDown
        Me.T4Grid1.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.T4Grid1.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.T4Grid1.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.T4Grid1.GridlineColor = System.Drawing.Color.DarkGray
        Me.T4Grid1.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
        Me.T4Grid1.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.KeyCode
        Me.T4Grid1.GroupMode = DALLEDEX.T4Grid.GroupMode.[On]
        Me.T4Grid1.GroupRowHeight = 17
        Me.T4Grid1.GroupRowPrefix = "%cap%: "
        Me.T4Grid1.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.ClickGroupExpanderOrDblClick
        Me.T4Grid1.IndentGroups = True
        Me.T4Grid1.LimitRows = False
        Me.T4Grid1.Location = New System.Drawing.Point(0, 0)
        Me.T4Grid1.ManualSort = False
        Me.T4Grid1.Name = "T4Grid1"
        Me.T4Grid1.PruneMethod = DALLEDEX.T4Grid.PruneMethod.ReadAllThenDisplayAllAltTab
        Me.T4Grid1.RowHeaderVisisble = False
        Me.T4Grid1.RowHeaderWidth = 14
        Me.T4Grid1.RowIDDataIndex = -1
        Me.T4Grid1.RowLimit = 0
        Me.T4Grid1.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Smooth
        Me.T4Grid1.SelectionMode = DALLEDEX.T4Grid.SelectionMode.ExtendedSelection
        Me.T4Grid1.SelectOnRightButton = True
        Me.T4Grid1.Size = New System.Drawing.Size(1386, 743)
        Me.T4Grid1.TabIndex = 25
        Me.T4Grid1.Text = "T4Grid1"
        Me.T4Grid1.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.ClearTypeGridFit
        Me.T4Grid1.VisibleRowLimit = -1
        Me.T4Grid1.WheelScrollRows = 3
        Me.T4Grid1.WrapColumnFocus = True
        Me.T4Grid1.WrapRowFocus = False
        '
        'rtfDetails
        '
        Me.rtfDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtfDetails.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.rtfDetails.Location = New System.Drawing.Point(0, 0)
        Me.rtfDetails.Name = "rtfDetails"
        Me.rtfDetails.ReadOnly = True
        Me.rtfDetails.Size = New System.Drawing.Size(1386, 140)
        Me.rtfDetails.TabIndex = 8
        Me.rtfDetails.Text = ""
        Me.rtfDetails.WordWrap = False
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 20)
        Me.ClientSize = New System.Drawing.Size(1386, 914)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmMain"
        Me.Text = "T4 Trace Viewer"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ToolStripContainer1.BottomToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.BottomToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.ToolStrip2.ResumeLayout(False)
        Me.ToolStrip2.PerformLayout()
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents imlImages As ImageList
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents txtThread As ToolStripTextBox
    Friend WithEvents cboType As ToolStripDropDownButton
    Friend WithEvents txtSearch2 As ToolStripTextBox
    Friend WithEvents cmdSearch2 As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents cmdCopy2 As ToolStripButton
    Friend WithEvents ToolStripLabel1 As ToolStripLabel
    Friend WithEvents ToolStripLabel2 As ToolStripLabel
    Friend WithEvents ToolStripContainer1 As ToolStripContainer
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents T4Grid1 As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents ToolStrip2 As ToolStrip
    Friend WithEvents ClearButton As ToolStripButton
    Friend WithEvents SearchTextBox As ToolStripTextBox
    Friend WithEvents FindFirstButton As ToolStripButton
    Friend WithEvents FindNextButton As ToolStripButton
    Friend WithEvents FindPrevButton As ToolStripButton
    Friend WithEvents FindLastButton As ToolStripButton
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents HighlightAllButton As ToolStripButton
    Friend WithEvents chkSocketConnect As ToolStripButton
    Friend WithEvents chkDuration As ToolStripButton
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents cmdPrevFile As ToolStripButton
    Friend WithEvents cmdNextFile As ToolStripButton
    Friend WithEvents lblStatus As ToolStripLabel
    Friend WithEvents chkSyncController As ToolStripButton
    Friend WithEvents chkPerformance As ToolStripButton
    Friend WithEvents cmdExport As ToolStripButton
    Friend WithEvents rtfDetails As RichTextBox
End Class
