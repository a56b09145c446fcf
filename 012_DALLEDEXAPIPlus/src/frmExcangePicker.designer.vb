Partial Class frmExcangePicker
#Region "Windows Form Designer generated code "
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.fraSelected = New System.Windows.Forms.Panel()
        Me.pnlSelected = New System.Windows.Forms.Panel()
        Me.gSelected = New DALLEDEX.T4Grid.T4Grid()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.gExchanges = New DALLEDEX.T4Grid.T4Grid()
        Me.tmrSearch = New System.Windows.Forms.Timer(Me.components)
        Me.pnlContracts = New System.Windows.Forms.Panel()
        Me.pnlBody = New System.Windows.Forms.Panel()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.fraSelected.SuspendLayout()
        Me.pnlSelected.SuspendLayout()
        Me.pnlContracts.SuspendLayout()
        Me.pnlBody.SuspendLayout()
        Me.pnlTabs.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Location = New System.Drawing.Point(547, 383)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "Cancel"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Location = New System.Drawing.Point(459, 383)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "OK"
        '
        'lblPrompt
        '
        Me.lblPrompt.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPrompt.Location = New System.Drawing.Point(5, 8)
        Me.lblPrompt.Name = "lblPrompt"
        Me.lblPrompt.Size = New System.Drawing.Size(617, 24)
        Me.lblPrompt.TabIndex = 3
        Me.lblPrompt.Text = "Label1"
        '
        'fraSelected
        '
        Me.fraSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.fraSelected.BackColor = System.Drawing.SystemColors.Control
        Me.fraSelected.Controls.Add(Me.pnlSelected)
        Me.fraSelected.Controls.Add(Me.cmdRemove)
        Me.fraSelected.Controls.Add(Me.cmdAdd)
        Me.fraSelected.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraSelected.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraSelected.Location = New System.Drawing.Point(368, 64)
        Me.fraSelected.Name = "fraSelected"
        Me.fraSelected.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraSelected.Size = New System.Drawing.Size(256, 311)
        Me.fraSelected.TabIndex = 8
        Me.fraSelected.Text = "Frame1"
        '
        'pnlSelected
        '
        Me.pnlSelected.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSelected.BackColor = System.Drawing.Color.Red
        Me.pnlSelected.Controls.Add(Me.gSelected)
        Me.pnlSelected.Location = New System.Drawing.Point(40, 1)
        Me.pnlSelected.Name = "pnlSelected"
        Me.pnlSelected.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlSelected.Size = New System.Drawing.Size(216, 310)
        Me.pnlSelected.TabIndex = 11
        '
        'gSelected
        '
        Me.gSelected.AdvancedAsyncQueueing = True
        Me.gSelected.AllColumnsSameWidth = False
        Me.gSelected.AllowUserSorting = True
        Me.gSelected.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Synchronous
        Me.gSelected.AsyncQueueingInterval = 100
        Me.gSelected.AutoOpenComboEditors = False
        Me.gSelected.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.gSelected.AutoSizeRowHeights = False
        Me.gSelected.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.gSelected.BestFitMaxRows = 0
        Me.gSelected.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.gSelected.ColumnHeaderHeight = 17
        Me.gSelected.ColumnHeaderVisisble = True
        Me.gSelected.DefaultRowHeight = 17
        Me.gSelected.DisplaySortGlyphs = True
        Me.gSelected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gSelected.EditMode = DALLEDEX.T4Grid.EditMode.[ReadOnly]
        Me.gSelected.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus
        Me.gSelected.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.gSelected.GridlineColor = System.Drawing.Color.DarkGray
        Me.gSelected.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.gSelected.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.UseParentTrigger
        Me.gSelected.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.gSelected.GroupRowHeight = 17
        Me.gSelected.GroupRowPrefix = "%cap%: "
        Me.gSelected.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.[Default]
        Me.gSelected.IndentGroups = True
        Me.gSelected.LimitRows = False
        Me.gSelected.Location = New System.Drawing.Point(1, 1)
        Me.gSelected.ManualSort = False
        Me.gSelected.Name = "gSelected"
        Me.gSelected.PruneMethod = DALLEDEX.T4Grid.PruneMethod.None
        Me.gSelected.RowHeaderVisisble = False
        Me.gSelected.RowHeaderWidth = 14
        Me.gSelected.RowIDDataIndex = -1
        Me.gSelected.RowLimit = 0
        Me.gSelected.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
        Me.gSelected.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Simple
        Me.gSelected.SelectOnRightButton = True
        Me.gSelected.Size = New System.Drawing.Size(214, 308)
        Me.gSelected.TabIndex = 10
        Me.gSelected.Text = "T4Grid1"
        Me.gSelected.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.AutomationText
        Me.gSelected.VisibleRowLimit = -1
        Me.gSelected.WheelScrollRows = 3
        Me.gSelected.WrapColumnFocus = True
        Me.gSelected.WrapRowFocus = False
        '
        'cmdRemove
        '
        Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
        Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdRemove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdRemove.Location = New System.Drawing.Point(8, 32)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdRemove.Size = New System.Drawing.Size(25, 25)
        Me.cmdRemove.TabIndex = 4
        Me.cmdRemove.TabStop = False
        Me.cmdRemove.Text = "<"
        Me.cmdRemove.UseVisualStyleBackColor = False
        '
        'cmdAdd
        '
        Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
        Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdAdd.Location = New System.Drawing.Point(8, 0)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdAdd.Size = New System.Drawing.Size(25, 25)
        Me.cmdAdd.TabIndex = 3
        Me.cmdAdd.TabStop = False
        Me.cmdAdd.Text = ">"
        Me.cmdAdd.UseVisualStyleBackColor = False
        '
        'gExchanges
        '
        Me.gExchanges.AdvancedAsyncQueueing = True
        Me.gExchanges.AllColumnsSameWidth = False
        Me.gExchanges.AllowUserSorting = True
        Me.gExchanges.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Synchronous
        Me.gExchanges.AsyncQueueingInterval = 100
        Me.gExchanges.AutoOpenComboEditors = False
        Me.gExchanges.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.gExchanges.AutoSizeRowHeights = False
        Me.gExchanges.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.gExchanges.BestFitMaxRows = 0
        Me.gExchanges.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.gExchanges.ColumnHeaderHeight = 17
        Me.gExchanges.ColumnHeaderVisisble = True
        Me.gExchanges.DefaultRowHeight = 17
        Me.gExchanges.DisplaySortGlyphs = True
        Me.gExchanges.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gExchanges.EditMode = DALLEDEX.T4Grid.EditMode.[ReadOnly]
        Me.gExchanges.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus
        Me.gExchanges.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.gExchanges.GridlineColor = System.Drawing.Color.DarkGray
        Me.gExchanges.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.gExchanges.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.UseParentTrigger
        Me.gExchanges.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.gExchanges.GroupRowHeight = 17
        Me.gExchanges.GroupRowPrefix = "%cap%: "
        Me.gExchanges.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.[Default]
        Me.gExchanges.IndentGroups = True
        Me.gExchanges.LimitRows = False
        Me.gExchanges.Location = New System.Drawing.Point(1, 1)
        Me.gExchanges.ManualSort = False
        Me.gExchanges.Name = "gExchanges"
        Me.gExchanges.PruneMethod = DALLEDEX.T4Grid.PruneMethod.None
        Me.gExchanges.RowHeaderVisisble = False
        Me.gExchanges.RowHeaderWidth = 14
        Me.gExchanges.RowIDDataIndex = -1
        Me.gExchanges.RowLimit = 0
        Me.gExchanges.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Normal
        Me.gExchanges.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Simple
        Me.gExchanges.SelectOnRightButton = True
        Me.gExchanges.Size = New System.Drawing.Size(358, 309)
        Me.gExchanges.TabIndex = 9
        Me.gExchanges.Text = "T4Grid1"
        Me.gExchanges.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.AutomationText
        Me.gExchanges.VisibleRowLimit = -1
        Me.gExchanges.WheelScrollRows = 3
        Me.gExchanges.WrapColumnFocus = True
        Me.gExchanges.WrapRowFocus = False
        '
        'tmrSearch
        '
        Me.tmrSearch.Interval = 300
        '
        'pnlContracts
        '
        Me.pnlContracts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlContracts.BackColor = System.Drawing.Color.Red
        Me.pnlContracts.Controls.Add(Me.gExchanges)
        Me.pnlContracts.Location = New System.Drawing.Point(8, 64)
        Me.pnlContracts.Name = "pnlContracts"
        Me.pnlContracts.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlContracts.Size = New System.Drawing.Size(360, 311)
        Me.pnlContracts.TabIndex = 10
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.lblLoading)
        Me.pnlBody.Controls.Add(Me.pnlContracts)
        Me.pnlBody.Controls.Add(Me.fraSelected)
        Me.pnlBody.Controls.Add(Me.pnlTabs)
        Me.pnlBody.Controls.Add(Me.cmdCancel)
        Me.pnlBody.Controls.Add(Me.cmdOK)
        Me.pnlBody.Controls.Add(Me.lblPrompt)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(0, 0)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(632, 412)
        Me.pnlBody.TabIndex = 11
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLoading.Location = New System.Drawing.Point(13, 385)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(441, 24)
        Me.lblLoading.TabIndex = 12
        Me.lblLoading.Text = "Loading..."
        Me.lblLoading.Visible = False
        '
        'pnlTabs
        '
        Me.pnlTabs.Controls.Add(Me.txtSearch)
        Me.pnlTabs.Controls.Add(Me.lblSearch)
        Me.pnlTabs.Location = New System.Drawing.Point(8, 32)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(614, 24)
        Me.pnlTabs.TabIndex = 0
        '
        'txtSearch
        '
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.txtSearch.Location = New System.Drawing.Point(44, 0)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(148, 20)
        Me.txtSearch.TabIndex = 0
        '
        'lblSearch
        '
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.Location = New System.Drawing.Point(0, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(44, 24)
        Me.lblSearch.TabIndex = 5
        Me.lblSearch.Text = "Search:"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'frmExcangePicker
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(632, 412)
        Me.Controls.Add(Me.pnlBody)
        Me.CustomTitleBar = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmExcangePicker"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Contract Picker"
        Me.fraSelected.ResumeLayout(False)
        Me.pnlSelected.ResumeLayout(False)
        Me.pnlContracts.ResumeLayout(False)
        Me.pnlBody.ResumeLayout(False)
        Me.pnlTabs.ResumeLayout(False)
        Me.pnlTabs.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    'Requied by the Windows Form Designer
    Dim components As System.ComponentModel.IContainer
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblPrompt As System.Windows.Forms.Label
    Public WithEvents fraSelected As System.Windows.Forms.Panel
    Public WithEvents cmdRemove As System.Windows.Forms.Button
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents gExchanges As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents tmrSearch As System.Windows.Forms.Timer
    Friend WithEvents pnlContracts As System.Windows.Forms.Panel
    Friend WithEvents pnlSelected As System.Windows.Forms.Panel
    Friend WithEvents pnlBody As System.Windows.Forms.Panel
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents pnlTabs As System.Windows.Forms.Panel
    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents gSelected As DALLEDEX.T4Grid.T4Grid
#End Region


End Class
