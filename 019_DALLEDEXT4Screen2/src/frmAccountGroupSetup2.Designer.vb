Partial Class frmAccountGroupSetup2

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lblWelcome As System.Windows.Forms.Label
    Friend WithEvents pnlStart As System.Windows.Forms.Panel
    Friend WithEvents pnlEditGroup As System.Windows.Forms.Panel
    Friend WithEvents lblSetRatios As System.Windows.Forms.Label
    Friend WithEvents pnlPages As System.Windows.Forms.Panel
    Friend WithEvents bbRemove As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbChange As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbAdd As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lblInvalidGroupName As System.Windows.Forms.Label
    Friend WithEvents txtGroupDescription As DALLEDEX.APIPlus.ThemeEditorTextbox
    Friend WithEvents txtGroupName As DALLEDEX.APIPlus.ThemeEditorTextbox
    Friend WithEvents lblGroupDescription As System.Windows.Forms.Label
    Friend WithEvents lblGroupName As System.Windows.Forms.Label
    Friend WithEvents bcbEnabled As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents lblEnabled As System.Windows.Forms.Label
    Friend WithEvents numClipSize As NumPicker2
    Friend WithEvents lblClipSize As System.Windows.Forms.Label
    Friend WithEvents bcbSellReverse As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents lblSellReverse As System.Windows.Forms.Label
    Friend WithEvents bbApply As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lblInvalidGroupDescription As System.Windows.Forms.Label
    Private WithEvents grdAccounts As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents bbCopy As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lstGroups As DALLEDEX.APIPlus.ThemeEditorListBox


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.bbApply = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlStart = New System.Windows.Forms.Panel()
        Me.bbCopy = New DALLEDEX.APIPlus.BetterButton2()
        Me.lstGroups = New DALLEDEX.APIPlus.ThemeEditorListBox()
        Me.bbRemove = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbChange = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbAdd = New DALLEDEX.APIPlus.BetterButton2()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.pnlEditGroup = New System.Windows.Forms.Panel()
        Me.grdAccounts = New DALLEDEX.T4Grid.T4Grid()
        Me.lblInvalidGroupDescription = New System.Windows.Forms.Label()
        Me.lblInvalidGroupName = New System.Windows.Forms.Label()
        Me.txtGroupDescription = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.txtGroupName = New DALLEDEX.APIPlus.ThemeEditorTextbox()
        Me.lblGroupDescription = New System.Windows.Forms.Label()
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.bcbEnabled = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.lblEnabled = New System.Windows.Forms.Label()
        Me.numClipSize = New NumPicker2()
        Me.lblClipSize = New System.Windows.Forms.Label()
        Me.bcbSellReverse = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.lblSellReverse = New System.Windows.Forms.Label()
        Me.lblSetRatios = New System.Windows.Forms.Label()
        Me.pnlPages = New System.Windows.Forms.Panel()
        Me.pnlBottom.SuspendLayout()
        Me.pnlStart.SuspendLayout()
        Me.pnlEditGroup.SuspendLayout()
        Me.pnlPages.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbApply)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 553)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(1204, 30)
        Me.pnlBottom.TabIndex = 21
        '
        'bbApply
        '
        Me.bbApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbApply.BackColor = System.Drawing.SystemColors.Control
        Me.bbApply.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbApply.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbApply.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbApply.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbApply.CheckedForeColor = System.Drawing.Color.Black
        Me.bbApply.Enabled = False
        Me.bbApply.FlatAppearance.BorderSize = 0
        Me.bbApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbApply.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbApply.ImageIndex = 0
        Me.bbApply.Location = New System.Drawing.Point(1084, 3)
        Me.bbApply.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbApply.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbApply.Name = "bbApply"
        Me.bbApply.Size = New System.Drawing.Size(54, 24)
        Me.bbApply.TabIndex = 1
        Me.bbApply.TargetReplaceColor = False
        Me.bbApply.Text = "Apply"
        Me.bbApply.ToolTipText = Nothing
        Me.bbApply.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(1144, 3)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(54, 24)
        Me.bbCancel.TabIndex = 2
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'pnlStart
        '
        Me.pnlStart.Controls.Add(Me.bbCopy)
        Me.pnlStart.Controls.Add(Me.lstGroups)
        Me.pnlStart.Controls.Add(Me.bbRemove)
        Me.pnlStart.Controls.Add(Me.bbChange)
        Me.pnlStart.Controls.Add(Me.bbAdd)
        Me.pnlStart.Controls.Add(Me.lblWelcome)
        Me.pnlStart.Location = New System.Drawing.Point(12, 25)
        Me.pnlStart.Name = "pnlStart"
        Me.pnlStart.Size = New System.Drawing.Size(381, 244)
        Me.pnlStart.TabIndex = 0
        Me.pnlStart.Visible = False
        '
        'bbCopy
        '
        Me.bbCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCopy.BackColor = System.Drawing.SystemColors.Control
        Me.bbCopy.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCopy.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCopy.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCopy.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCopy.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCopy.FlatAppearance.BorderSize = 0
        Me.bbCopy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCopy.ImageIndex = 0
        Me.bbCopy.Location = New System.Drawing.Point(238, 77)
        Me.bbCopy.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCopy.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCopy.Name = "bbCopy"
        Me.bbCopy.Size = New System.Drawing.Size(117, 24)
        Me.bbCopy.TabIndex = 1
        Me.bbCopy.TargetReplaceColor = False
        Me.bbCopy.Text = "Copy Group"
        Me.bbCopy.ToolTipText = Nothing
        Me.bbCopy.UseVisualStyleBackColor = False
        '
        'lstGroups
        '
        Me.lstGroups.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstGroups.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstGroups.FormattingEnabled = True
        Me.lstGroups.Location = New System.Drawing.Point(16, 47)
        Me.lstGroups.Name = "lstGroups"
        Me.lstGroups.Size = New System.Drawing.Size(203, 171)
        Me.lstGroups.Sorted = True
        Me.lstGroups.TabIndex = 16
        '
        'bbRemove
        '
        Me.bbRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbRemove.BackColor = System.Drawing.SystemColors.Control
        Me.bbRemove.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbRemove.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbRemove.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbRemove.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbRemove.CheckedForeColor = System.Drawing.Color.Black
        Me.bbRemove.FlatAppearance.BorderSize = 0
        Me.bbRemove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbRemove.ImageIndex = 0
        Me.bbRemove.Location = New System.Drawing.Point(238, 136)
        Me.bbRemove.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbRemove.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbRemove.Name = "bbRemove"
        Me.bbRemove.Size = New System.Drawing.Size(117, 24)
        Me.bbRemove.TabIndex = 3
        Me.bbRemove.TargetReplaceColor = False
        Me.bbRemove.Text = "Delete Group"
        Me.bbRemove.ToolTipText = Nothing
        Me.bbRemove.UseVisualStyleBackColor = False
        '
        'bbChange
        '
        Me.bbChange.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbChange.BackColor = System.Drawing.SystemColors.Control
        Me.bbChange.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbChange.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbChange.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbChange.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbChange.CheckedForeColor = System.Drawing.Color.Black
        Me.bbChange.FlatAppearance.BorderSize = 0
        Me.bbChange.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbChange.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbChange.ImageIndex = 0
        Me.bbChange.Location = New System.Drawing.Point(238, 106)
        Me.bbChange.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbChange.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbChange.Name = "bbChange"
        Me.bbChange.Size = New System.Drawing.Size(117, 24)
        Me.bbChange.TabIndex = 2
        Me.bbChange.TargetReplaceColor = False
        Me.bbChange.Text = "Change Group"
        Me.bbChange.ToolTipText = Nothing
        Me.bbChange.UseVisualStyleBackColor = False
        '
        'bbAdd
        '
        Me.bbAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbAdd.BackColor = System.Drawing.SystemColors.Control
        Me.bbAdd.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbAdd.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbAdd.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbAdd.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbAdd.CheckedForeColor = System.Drawing.Color.Black
        Me.bbAdd.FlatAppearance.BorderSize = 0
        Me.bbAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbAdd.ImageIndex = 0
        Me.bbAdd.Location = New System.Drawing.Point(238, 47)
        Me.bbAdd.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAdd.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAdd.Name = "bbAdd"
        Me.bbAdd.Size = New System.Drawing.Size(117, 24)
        Me.bbAdd.TabIndex = 0
        Me.bbAdd.TargetReplaceColor = False
        Me.bbAdd.Text = "Add Group"
        Me.bbAdd.ToolTipText = Nothing
        Me.bbAdd.UseVisualStyleBackColor = False
        '
        'lblWelcome
        '
        Me.lblWelcome.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWelcome.Location = New System.Drawing.Point(13, 14)
        Me.lblWelcome.Name = "lblWelcome"
        Me.lblWelcome.Size = New System.Drawing.Size(220, 20)
        Me.lblWelcome.TabIndex = 15
        Me.lblWelcome.Text = "Select a group or Add a new group:"
        Me.lblWelcome.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlEditGroup
        '
        Me.pnlEditGroup.Controls.Add(Me.grdAccounts)
        Me.pnlEditGroup.Controls.Add(Me.lblInvalidGroupDescription)
        Me.pnlEditGroup.Controls.Add(Me.lblInvalidGroupName)
        Me.pnlEditGroup.Controls.Add(Me.txtGroupDescription)
        Me.pnlEditGroup.Controls.Add(Me.txtGroupName)
        Me.pnlEditGroup.Controls.Add(Me.lblGroupDescription)
        Me.pnlEditGroup.Controls.Add(Me.lblGroupName)
        Me.pnlEditGroup.Controls.Add(Me.bcbEnabled)
        Me.pnlEditGroup.Controls.Add(Me.lblEnabled)
        Me.pnlEditGroup.Controls.Add(Me.numClipSize)
        Me.pnlEditGroup.Controls.Add(Me.lblClipSize)
        Me.pnlEditGroup.Controls.Add(Me.bcbSellReverse)
        Me.pnlEditGroup.Controls.Add(Me.lblSellReverse)
        Me.pnlEditGroup.Controls.Add(Me.lblSetRatios)
        Me.pnlEditGroup.Location = New System.Drawing.Point(399, 172)
        Me.pnlEditGroup.Name = "pnlEditGroup"
        Me.pnlEditGroup.Size = New System.Drawing.Size(938, 476)
        Me.pnlEditGroup.TabIndex = 2
        Me.pnlEditGroup.Visible = False
        '
        'grdAccounts
        '
        Me.grdAccounts.AdvancedAsyncQueueing = True
        Me.grdAccounts.AllColumnsSameWidth = False
        Me.grdAccounts.AllowUserSorting = True
        Me.grdAccounts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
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
        Me.grdAccounts.DefaultRowHeight = 17
        Me.grdAccounts.DisplaySortGlyphs = True
        Me.grdAccounts.EditMode = DALLEDEX.T4Grid.EditMode.Immedediately
        Me.grdAccounts.FocusMode = DALLEDEX.T4Grid.FocusMode.Row
        Me.grdAccounts.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grdAccounts.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.grdAccounts.GridlineColor = System.Drawing.Color.DarkGray
        Me.grdAccounts.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
        Me.grdAccounts.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Disabled
        Me.grdAccounts.GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
        Me.grdAccounts.GroupRowHeight = 17
        Me.grdAccounts.GroupRowPrefix = "%cap%: "
        Me.grdAccounts.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Rows
        Me.grdAccounts.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.None
        Me.grdAccounts.IndentGroups = True
        Me.grdAccounts.LimitRows = False
        Me.grdAccounts.Location = New System.Drawing.Point(22, 175)
        Me.grdAccounts.ManualSort = False
        Me.grdAccounts.Name = "grdAccounts"
        Me.grdAccounts.PruneMethod = DALLEDEX.T4Grid.PruneMethod.RowCount
        Me.grdAccounts.RowHeaderVisisble = False
        Me.grdAccounts.RowHeaderWidth = 14
        Me.grdAccounts.RowIDDataIndex = -1
        Me.grdAccounts.RowLimit = 0
        Me.grdAccounts.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.None
        Me.grdAccounts.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Row
        Me.grdAccounts.SelectOnRightButton = True
        Me.grdAccounts.Size = New System.Drawing.Size(891, 279)
        Me.grdAccounts.TabIndex = 24
        Me.grdAccounts.TabStop = False
        Me.grdAccounts.Text = "t4Grid1"
        Me.grdAccounts.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Gdi
        Me.grdAccounts.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.None
        Me.grdAccounts.VisibleRowLimit = -1
        Me.grdAccounts.WheelScrollRows = 3
        Me.grdAccounts.WrapColumnFocus = True
        Me.grdAccounts.WrapRowFocus = False
        '
        'lblInvalidGroupDescription
        '
        Me.lblInvalidGroupDescription.ForeColor = System.Drawing.Color.Red
        Me.lblInvalidGroupDescription.Location = New System.Drawing.Point(273, 41)
        Me.lblInvalidGroupDescription.Name = "lblInvalidGroupDescription"
        Me.lblInvalidGroupDescription.Size = New System.Drawing.Size(159, 18)
        Me.lblInvalidGroupDescription.TabIndex = 23
        Me.lblInvalidGroupDescription.Text = "Invalid Group Description"
        Me.lblInvalidGroupDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblInvalidGroupDescription.Visible = False
        '
        'lblInvalidGroupName
        '
        Me.lblInvalidGroupName.ForeColor = System.Drawing.Color.Red
        Me.lblInvalidGroupName.Location = New System.Drawing.Point(273, 15)
        Me.lblInvalidGroupName.Name = "lblInvalidGroupName"
        Me.lblInvalidGroupName.Size = New System.Drawing.Size(159, 18)
        Me.lblInvalidGroupName.TabIndex = 22
        Me.lblInvalidGroupName.Text = "Invalid Group Name"
        Me.lblInvalidGroupName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblInvalidGroupName.Visible = False
        '
        'txtGroupDescription
        '
        Me.txtGroupDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtGroupDescription.Location = New System.Drawing.Point(127, 41)
        Me.txtGroupDescription.MaxLength = 20
        Me.txtGroupDescription.Name = "txtGroupDescription"
        Me.txtGroupDescription.Size = New System.Drawing.Size(136, 20)
        Me.txtGroupDescription.TabIndex = 1
        '
        'txtGroupName
        '
        Me.txtGroupName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtGroupName.Location = New System.Drawing.Point(127, 15)
        Me.txtGroupName.MaxLength = 10
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(136, 20)
        Me.txtGroupName.TabIndex = 0
        '
        'lblGroupDescription
        '
        Me.lblGroupDescription.Location = New System.Drawing.Point(19, 44)
        Me.lblGroupDescription.Name = "lblGroupDescription"
        Me.lblGroupDescription.Size = New System.Drawing.Size(80, 18)
        Me.lblGroupDescription.TabIndex = 21
        Me.lblGroupDescription.Text = "Description:"
        '
        'lblGroupName
        '
        Me.lblGroupName.Location = New System.Drawing.Point(19, 18)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(80, 18)
        Me.lblGroupName.TabIndex = 20
        Me.lblGroupName.Text = "Group Name:"
        '
        'bcbEnabled
        '
        Me.bcbEnabled.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbEnabled.BackColor = System.Drawing.SystemColors.Control
        Me.bcbEnabled.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbEnabled.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbEnabled.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbEnabled.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbEnabled.Checked = True
        Me.bcbEnabled.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbEnabled.CheckState = System.Windows.Forms.CheckState.Checked
        Me.bcbEnabled.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbEnabled.Location = New System.Drawing.Point(127, 71)
        Me.bcbEnabled.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbEnabled.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbEnabled.Name = "bcbEnabled"
        Me.bcbEnabled.Size = New System.Drawing.Size(64, 24)
        Me.bcbEnabled.TabIndex = 2
        Me.bcbEnabled.TargetReplaceColor = False
        Me.bcbEnabled.Text = "Disabled"
        Me.bcbEnabled.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbEnabled.TextChecked = "Enabled"
        Me.bcbEnabled.UseVisualStyleBackColor = False
        '
        'lblEnabled
        '
        Me.lblEnabled.Location = New System.Drawing.Point(19, 75)
        Me.lblEnabled.Name = "lblEnabled"
        Me.lblEnabled.Size = New System.Drawing.Size(94, 16)
        Me.lblEnabled.TabIndex = 17
        Me.lblEnabled.Text = "Account Group:"
        '
        'numClipSize
        '
        Me.numClipSize.BackColor = System.Drawing.SystemColors.Control
        Me.numClipSize.BackColorDynamic = System.Drawing.Color.Empty
        Me.numClipSize.BorderColor = System.Drawing.Color.Black
        Me.numClipSize.BorderWidth = 1
        Me.numClipSize.EnableDropDown = True
        Me.numClipSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numClipSize.ForeColor = System.Drawing.Color.Black
        Me.numClipSize.HighlightOnFocus = False
        Me.numClipSize.Location = New System.Drawing.Point(127, 126)
        Me.numClipSize.Market = Nothing
        Me.numClipSize.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numClipSize.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numClipSize.Multiline = False
        Me.numClipSize.Name = "numClipSize"
        Me.numClipSize.Pad = PadType.First_Tab_Values
        Me.numClipSize.Padding = New System.Windows.Forms.Padding(1)
        Me.numClipSize.PadFixedSizeIndex = 0
        Me.numClipSize.PadOrientation = PadOrientationType.Left
        Me.numClipSize.ReadOnly = False
        Me.numClipSize.Size = New System.Drawing.Size(94, 19)
        Me.numClipSize.TabIndex = 4
        Me.numClipSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numClipSize.TextFieldWidth = 56
        Me.numClipSize.UnroundedPrice = False
        Me.numClipSize.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblClipSize
        '
        Me.lblClipSize.Location = New System.Drawing.Point(19, 128)
        Me.lblClipSize.Name = "lblClipSize"
        Me.lblClipSize.Size = New System.Drawing.Size(108, 16)
        Me.lblClipSize.TabIndex = 16
        Me.lblClipSize.Text = "Max Clip Size:"
        '
        'bcbSellReverse
        '
        Me.bcbSellReverse.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbSellReverse.BackColor = System.Drawing.SystemColors.Control
        Me.bcbSellReverse.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbSellReverse.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbSellReverse.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbSellReverse.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbSellReverse.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbSellReverse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbSellReverse.Location = New System.Drawing.Point(127, 98)
        Me.bcbSellReverse.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbSellReverse.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbSellReverse.Name = "bcbSellReverse"
        Me.bcbSellReverse.Size = New System.Drawing.Size(64, 24)
        Me.bcbSellReverse.TabIndex = 3
        Me.bcbSellReverse.TargetReplaceColor = False
        Me.bcbSellReverse.Text = "Reverse"
        Me.bcbSellReverse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbSellReverse.TextChecked = "Same"
        Me.bcbSellReverse.UseVisualStyleBackColor = False
        '
        'lblSellReverse
        '
        Me.lblSellReverse.Location = New System.Drawing.Point(19, 104)
        Me.lblSellReverse.Name = "lblSellReverse"
        Me.lblSellReverse.Size = New System.Drawing.Size(94, 16)
        Me.lblSellReverse.TabIndex = 15
        Me.lblSellReverse.Text = "Sell order:"
        '
        'lblSetRatios
        '
        Me.lblSetRatios.Location = New System.Drawing.Point(19, 156)
        Me.lblSetRatios.Name = "lblSetRatios"
        Me.lblSetRatios.Size = New System.Drawing.Size(410, 16)
        Me.lblSetRatios.TabIndex = 3
        Me.lblSetRatios.Text = "Click to edit ratios. Drag rows to set account order"
        '
        'pnlPages
        '
        Me.pnlPages.Controls.Add(Me.pnlEditGroup)
        Me.pnlPages.Controls.Add(Me.pnlStart)
        Me.pnlPages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPages.Location = New System.Drawing.Point(0, 0)
        Me.pnlPages.Name = "pnlPages"
        Me.pnlPages.Size = New System.Drawing.Size(1204, 553)
        Me.pnlPages.TabIndex = 30
        '
        'frmAccountGroupSetup2
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1204, 583)
        Me.Controls.Add(Me.pnlPages)
        Me.Controls.Add(Me.pnlBottom)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(938, 476)
        Me.Name = "frmAccountGroupSetup2"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Account Group Setup"
        Me.TopMost = True
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlStart.ResumeLayout(False)
        Me.pnlEditGroup.ResumeLayout(False)
        Me.pnlEditGroup.PerformLayout()
        Me.pnlPages.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
