Partial Class frmContractPicker2
#Region "Windows Form Designer generated code "
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmContractPicker2))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblPrompt = New System.Windows.Forms.Label()
        Me.fraSelected = New System.Windows.Forms.Panel()
        Me.pnlSelected = New System.Windows.Forms.Panel()
        Me.gSelected = New DALLEDEX.T4Grid.T4Grid()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.gContracts = New DALLEDEX.T4Grid.T4Grid()
        Me.tmrSearch = New System.Windows.Forms.Timer(Me.components)
        Me.pnlContracts = New System.Windows.Forms.Panel()
        Me.pnlBody = New System.Windows.Forms.Panel()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.pnlTabs = New System.Windows.Forms.Panel()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.rbSynthetics = New System.Windows.Forms.RadioButton()
        Me.pnlSynthetics = New System.Windows.Forms.Panel()
        Me.rbMarkets = New System.Windows.Forms.RadioButton()
        Me.pnlMarkets = New System.Windows.Forms.Panel()
        Me.rbContracts = New System.Windows.Forms.RadioButton()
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
        Me.fraSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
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
        Me.gSelected.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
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
        Me.gSelected.EditMode = DALLEDEX.T4Grid.EditMode.NoEdit
        Me.gSelected.FocusMode = DALLEDEX.T4Grid.FocusMode.RowFocus
        Me.gSelected.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.gSelected.GridlineColor = System.Drawing.Color.DarkGray
        Me.gSelected.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.gSelected.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.SingleGroup
        Me.gSelected.GroupMode = DALLEDEX.T4Grid.GroupMode.NoGrouping
        Me.gSelected.GroupRowHeight = 17
        Me.gSelected.GroupRowPrefix = "%cap%: "
        Me.gSelected.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.GroupSelection
        Me.gSelected.IndentGroups = True
        Me.gSelected.LimitRows = False
        Me.gSelected.Location = New System.Drawing.Point(1, 1)
        Me.gSelected.ManualSort = False
        Me.gSelected.Name = "gSelected"
        Me.gSelected.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Hide
        Me.gSelected.RowHeaderVisisble = False
        Me.gSelected.RowHeaderWidth = 14
        Me.gSelected.RowIDDataIndex = -1
        Me.gSelected.RowLimit = 0
        Me.gSelected.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Grouped
        Me.gSelected.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleSelect
        Me.gSelected.SelectOnRightButton = True
        Me.gSelected.Size = New System.Drawing.Size(214, 308)
        Me.gSelected.TabIndex = 10
        Me.gSelected.Text = "T4Grid1"
        Me.gSelected.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDI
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
        'gContracts
        '
        Me.gContracts.AdvancedAsyncQueueing = True
        Me.gContracts.AllColumnsSameWidth = False
        Me.gContracts.AllowUserSorting = True
        Me.gContracts.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.gContracts.AsyncQueueingInterval = 100
        Me.gContracts.AutoOpenComboEditors = False
        Me.gContracts.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.gContracts.AutoSizeRowHeights = False
        Me.gContracts.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.gContracts.BestFitMaxRows = 0
        Me.gContracts.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.gContracts.ColumnHeaderHeight = 17
        Me.gContracts.ColumnHeaderVisisble = True
        Me.gContracts.DefaultRowHeight = 17
        Me.gContracts.DisplaySortGlyphs = True
        Me.gContracts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gContracts.EditMode = DALLEDEX.T4Grid.EditMode.NoEdit
        Me.gContracts.FocusMode = DALLEDEX.T4Grid.FocusMode.RowFocus
        Me.gContracts.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.gContracts.GridlineColor = System.Drawing.Color.DarkGray
        Me.gContracts.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.gContracts.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.SingleGroup
        Me.gContracts.GroupMode = DALLEDEX.T4Grid.GroupMode.NoGrouping
        Me.gContracts.GroupRowHeight = 17
        Me.gContracts.GroupRowPrefix = "%cap%: "
        Me.gContracts.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.GroupSelection
        Me.gContracts.IndentGroups = True
        Me.gContracts.LimitRows = False
        Me.gContracts.Location = New System.Drawing.Point(1, 1)
        Me.gContracts.ManualSort = False
        Me.gContracts.Name = "gContracts"
        Me.gContracts.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Hide
        Me.gContracts.RowHeaderVisisble = False
        Me.gContracts.RowHeaderWidth = 14
        Me.gContracts.RowIDDataIndex = -1
        Me.gContracts.RowLimit = 0
        Me.gContracts.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Grouped
        Me.gContracts.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleSelect
        Me.gContracts.SelectOnRightButton = True
        Me.gContracts.Size = New System.Drawing.Size(358, 309)
        Me.gContracts.TabIndex = 9
        Me.gContracts.Text = "T4Grid1"
        Me.gContracts.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDI
        Me.gContracts.VisibleRowLimit = -1
        Me.gContracts.WheelScrollRows = 3
        Me.gContracts.WrapColumnFocus = True
        Me.gContracts.WrapRowFocus = False
        '
        'tmrSearch
        '
        Me.tmrSearch.Interval = 300
        '
        'pnlContracts
        '
        Me.pnlContracts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.pnlContracts.BackColor = System.Drawing.Color.Red
        Me.pnlContracts.Controls.Add(Me.gContracts)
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
        Me.pnlTabs.Controls.Add(Me.rbSynthetics)
        Me.pnlTabs.Controls.Add(Me.pnlSynthetics)
        Me.pnlTabs.Controls.Add(Me.rbMarkets)
        Me.pnlTabs.Controls.Add(Me.pnlMarkets)
        Me.pnlTabs.Controls.Add(Me.rbContracts)
        Me.pnlTabs.Location = New System.Drawing.Point(8, 32)
        Me.pnlTabs.Name = "pnlTabs"
        Me.pnlTabs.Size = New System.Drawing.Size(614, 24)
        Me.pnlTabs.TabIndex = 0
        '
        'txtSearch
        '
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.txtSearch.Location = New System.Drawing.Point(276, 0)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(148, 20)
        Me.txtSearch.TabIndex = 0
        '
        'lblSearch
        '
        Me.lblSearch.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblSearch.Location = New System.Drawing.Point(232, 0)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(44, 24)
        Me.lblSearch.TabIndex = 5
        Me.lblSearch.Text = "Search:"
        Me.lblSearch.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rbSynthetics
        '
        Me.rbSynthetics.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbSynthetics.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbSynthetics.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbSynthetics.Location = New System.Drawing.Point(160, 0)
        Me.rbSynthetics.Name = "rbSynthetics"
        Me.rbSynthetics.Size = New System.Drawing.Size(72, 24)
        Me.rbSynthetics.TabIndex = 10
        Me.rbSynthetics.Text = "Synthetics"
        Me.rbSynthetics.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSynthetics
        '
        Me.pnlSynthetics.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlSynthetics.Location = New System.Drawing.Point(152, 0)
        Me.pnlSynthetics.Name = "pnlSynthetics"
        Me.pnlSynthetics.Size = New System.Drawing.Size(8, 24)
        Me.pnlSynthetics.TabIndex = 11
        '
        'rbMarkets
        '
        Me.rbMarkets.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbMarkets.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbMarkets.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbMarkets.Location = New System.Drawing.Point(80, 0)
        Me.rbMarkets.Name = "rbMarkets"
        Me.rbMarkets.Size = New System.Drawing.Size(72, 24)
        Me.rbMarkets.TabIndex = 9
        Me.rbMarkets.Text = "Markets"
        Me.rbMarkets.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlMarkets
        '
        Me.pnlMarkets.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlMarkets.Location = New System.Drawing.Point(72, 0)
        Me.pnlMarkets.Name = "pnlMarkets"
        Me.pnlMarkets.Size = New System.Drawing.Size(8, 24)
        Me.pnlMarkets.TabIndex = 3
        '
        'rbContracts
        '
        Me.rbContracts.Appearance = System.Windows.Forms.Appearance.Button
        Me.rbContracts.Checked = True
        Me.rbContracts.Dock = System.Windows.Forms.DockStyle.Left
        Me.rbContracts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.rbContracts.Location = New System.Drawing.Point(0, 0)
        Me.rbContracts.Name = "rbContracts"
        Me.rbContracts.Size = New System.Drawing.Size(72, 24)
        Me.rbContracts.TabIndex = 8
        Me.rbContracts.TabStop = True
        Me.rbContracts.Text = "Contracts"
        Me.rbContracts.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmContractPicker2
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(632, 412)
        Me.Controls.Add(Me.pnlBody)
        Me.CustomTitleBar = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmContractPicker2"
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
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents lblPrompt As System.Windows.Forms.Label
	Public WithEvents fraSelected As System.Windows.Forms.Panel
	Public WithEvents cmdRemove As System.Windows.Forms.Button
	Public WithEvents cmdAdd As System.Windows.Forms.Button
	Friend WithEvents gContracts As DALLEDEX.T4Grid.T4Grid
	Friend WithEvents tmrSearch As System.Windows.Forms.Timer
	Friend WithEvents pnlContracts As System.Windows.Forms.Panel
	Friend WithEvents pnlSelected As System.Windows.Forms.Panel
	Friend WithEvents pnlBody As System.Windows.Forms.Panel
	Friend WithEvents lblLoading As System.Windows.Forms.Label
	Friend WithEvents pnlTabs As System.Windows.Forms.Panel
	Friend WithEvents txtSearch As System.Windows.Forms.TextBox
	Friend WithEvents lblSearch As System.Windows.Forms.Label
	Friend WithEvents rbMarkets As System.Windows.Forms.RadioButton
	Friend WithEvents pnlMarkets As System.Windows.Forms.Panel
	Friend WithEvents rbContracts As System.Windows.Forms.RadioButton
	Friend WithEvents rbSynthetics As System.Windows.Forms.RadioButton
	Friend WithEvents pnlSynthetics As System.Windows.Forms.Panel
	Friend WithEvents gSelected As DALLEDEX.T4Grid.T4Grid
#End Region
	
End Class
