<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmListSearch
    Inherits frmTheme

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Me.components = New System.ComponentModel.Container()
        Me.bbOk = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlMiddle = New System.Windows.Forms.Panel()
        Me.grdAccounts = New DALLEDEX.T4Grid.T4Grid()
        Me.cmsSearch = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ClearFavoritesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ClearRecentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.txtSearch = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.bcbFavorites = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.bcbEndsWith = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.pnlMiddle.SuspendLayout()
        Me.cmsSearch.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'bbOk
        '
        Me.bbOk.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOk.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOk.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOk.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOk.FlatAppearance.BorderSize = 0
        Me.bbOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOk.Location = New System.Drawing.Point(84, 3)
        Me.bbOk.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOk.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOk.Name = "bbOk"
        Me.bbOk.Size = New System.Drawing.Size(66, 23)
        Me.bbOk.TabIndex = 2
        Me.bbOk.TargetReplaceColor = False
        Me.bbOk.Text = "Ok"
        Me.bbOk.ToolTipText = Nothing
        Me.bbOk.UseVisualStyleBackColor = True
        '
        'bbCancel
        '
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Location = New System.Drawing.Point(156, 3)
        Me.bbCancel.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(66, 23)
        Me.bbCancel.TabIndex = 3
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = True
        '
        'pnlMiddle
        '
        Me.pnlMiddle.Controls.Add(Me.grdAccounts)
        Me.pnlMiddle.Controls.Add(Me.Splitter1)
        Me.pnlMiddle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMiddle.Location = New System.Drawing.Point(0, 59)
        Me.pnlMiddle.Name = "pnlMiddle"
        Me.pnlMiddle.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlMiddle.Size = New System.Drawing.Size(234, 272)
        Me.pnlMiddle.TabIndex = 2
        '
        'grdAccounts
        '
        Me.grdAccounts.ActiveCursor = Nothing
        Me.grdAccounts.AdvancedAsyncQueueing = True
        Me.grdAccounts.AllColumnsSameWidth = False
        Me.grdAccounts.AllowUserSorting = True
        Me.grdAccounts.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.grdAccounts.AsyncQueueingInterval = 100
        Me.grdAccounts.AutoOpenComboEditors = False
        Me.grdAccounts.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.grdAccounts.AutoSizeRowHeights = False
        Me.grdAccounts.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.grdAccounts.BestFitMaxRows = 0
        Me.grdAccounts.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.grdAccounts.ColumnHeaderHeight = 17
        Me.grdAccounts.ColumnHeaderVisisble = True
        Me.grdAccounts.ContextMenuStrip = Me.cmsSearch
        Me.grdAccounts.DefaultRowHeight = 17
        Me.grdAccounts.DisplaySortGlyphs = True
        Me.grdAccounts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdAccounts.EditMode = DALLEDEX.T4Grid.EditMode.NoEdit
        Me.grdAccounts.FocusMode = DALLEDEX.T4Grid.FocusMode.SelectAndFocusCell
        Me.grdAccounts.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.grdAccounts.GridlineColor = System.Drawing.Color.DarkGray
        Me.grdAccounts.GridLines = DALLEDEX.T4Grid.GridLines.Both
        Me.grdAccounts.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.grdAccounts.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.grdAccounts.GroupRowHeight = 17
        Me.grdAccounts.GroupRowPrefix = "%cap%: "
        Me.grdAccounts.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.GroupingColumnsOnly
        Me.grdAccounts.IndentGroups = True
        Me.grdAccounts.LimitRows = False
        Me.grdAccounts.Location = New System.Drawing.Point(4, 1)
        Me.grdAccounts.ManualSort = False
        Me.grdAccounts.Name = "grdAccounts"
        Me.grdAccounts.PruneMethod = DALLEDEX.T4Grid.PruneMethod.AutoDetect
        Me.grdAccounts.RowHeaderVisisble = False
        Me.grdAccounts.RowHeaderWidth = 14
        Me.grdAccounts.RowIDDataIndex = -1
        Me.grdAccounts.RowLimit = 0
        Me.grdAccounts.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Smooth
        Me.grdAccounts.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleRow
        Me.grdAccounts.SelectOnRightButton = True
        Me.grdAccounts.Size = New System.Drawing.Size(229, 270)
        Me.grdAccounts.TabIndex = 2
        Me.grdAccounts.TabStop = False
        Me.grdAccounts.Text = "T4Grid1"
        Me.grdAccounts.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Buffered
        Me.grdAccounts.VisibleRowLimit = -1
        Me.grdAccounts.WheelScrollRows = 3
        Me.grdAccounts.WrapColumnFocus = True
        Me.grdAccounts.WrapRowFocus = False
        '
        'cmsSearch
        '
        Me.cmsSearch.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ClearFavoritesToolStripMenuItem, Me.ClearRecentsToolStripMenuItem})
        Me.cmsSearch.Name = "cmsSearch"
        Me.cmsSearch.ShowImageMargin = False
        Me.cmsSearch.Size = New System.Drawing.Size(127, 48)
        '
        'ClearFavoritesToolStripMenuItem
        '
        Me.ClearFavoritesToolStripMenuItem.Name = "ClearFavoritesToolStripMenuItem"
        Me.ClearFavoritesToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ClearFavoritesToolStripMenuItem.Text = "Clear Favorites"
        '
        'ClearRecentsToolStripMenuItem
        '
        Me.ClearRecentsToolStripMenuItem.Name = "ClearRecentsToolStripMenuItem"
        Me.ClearRecentsToolStripMenuItem.Size = New System.Drawing.Size(126, 22)
        Me.ClearRecentsToolStripMenuItem.Text = "Clear Recents"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(1, 1)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(3, 270)
        Me.Splitter1.TabIndex = 3
        Me.Splitter1.TabStop = False
        '
        'txtSearch
        '
        Me.txtSearch.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSearch.Location = New System.Drawing.Point(54, 7)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(168, 20)
        Me.txtSearch.TabIndex = 0
        Me.txtSearch.WordWrap = False
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Controls.Add(Me.bbOk)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 331)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(234, 30)
        Me.pnlBottom.TabIndex = 3
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.bcbEndsWith)
        Me.pnlTop.Controls.Add(Me.lblSearch)
        Me.pnlTop.Controls.Add(Me.bcbFavorites)
        Me.pnlTop.Controls.Add(Me.txtSearch)
        Me.pnlTop.Controls.Add(Me.lblFilter)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlTop.Size = New System.Drawing.Size(234, 59)
        Me.pnlTop.TabIndex = 4
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.Location = New System.Drawing.Point(4, 11)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(44, 13)
        Me.lblSearch.TabIndex = 5
        Me.lblSearch.Text = "Search:"
        '
        'bcbFavorites
        '
        Me.bcbFavorites.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbFavorites.AutoSizeIncludeCheckedText = False
        Me.bcbFavorites.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbFavorites.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbFavorites.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbFavorites.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbFavorites.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbFavorites.Location = New System.Drawing.Point(54, 31)
        Me.bcbFavorites.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbFavorites.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbFavorites.Name = "bcbFavorites"
        Me.bcbFavorites.Size = New System.Drawing.Size(79, 23)
        Me.bcbFavorites.TabIndex = 4
        Me.bcbFavorites.TabStop = False
        Me.bcbFavorites.TargetReplaceColor = False
        Me.bcbFavorites.Text = "Favorites"
        Me.bcbFavorites.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbFavorites.TextChecked = "Favorites"
        Me.bcbFavorites.UseVisualStyleBackColor = True
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(16, 36)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(32, 13)
        Me.lblFilter.TabIndex = 6
        Me.lblFilter.Text = "Filter:"
        '
        'bcbEndsWith
        '
        Me.bcbEndsWith.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbEndsWith.AutoSizeIncludeCheckedText = False
        Me.bcbEndsWith.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbEndsWith.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbEndsWith.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbEndsWith.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbEndsWith.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbEndsWith.Location = New System.Drawing.Point(139, 31)
        Me.bcbEndsWith.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbEndsWith.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbEndsWith.Name = "bcbEndsWith"
        Me.bcbEndsWith.Size = New System.Drawing.Size(83, 23)
        Me.bcbEndsWith.TabIndex = 7
        Me.bcbEndsWith.TabStop = False
        Me.bcbEndsWith.TargetReplaceColor = False
        Me.bcbEndsWith.Text = "Ends With"
        Me.bcbEndsWith.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbEndsWith.TextChecked = "Ends With"
        Me.bcbEndsWith.UseVisualStyleBackColor = True
        '
        'frmListSearch
        '
        Me.AcceptButton = Me.bbOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bbCancel
        Me.ClientSize = New System.Drawing.Size(234, 361)
        Me.Controls.Add(Me.pnlMiddle)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlBottom)
        Me.ForceCustomTitleBar = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(500, 800)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(250, 400)
        Me.Name = "frmListSearch"
        Me.ShowIcon = False
        Me.Text = "Search"
        Me.pnlMiddle.ResumeLayout(False)
        Me.cmsSearch.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bbOk As BetterButton2
    Friend WithEvents bbCancel As BetterButton2
    Friend WithEvents pnlMiddle As System.Windows.Forms.Panel
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents txtSearch As ThemeEditorTextbox
    Friend WithEvents grdAccounts As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents bcbFavorites As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents cmsSearch As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ClearFavoritesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ClearRecentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents bcbEndsWith As DALLEDEX.APIPlus.BetterCheckboxButton2
End Class
