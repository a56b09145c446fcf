Namespace Automation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGeneralAlert
    Inherits frmCore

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
        Me.AlertSettingsGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.btnSubmit = New DALLEDEX.APIPlus.BetterButton2()
        Me.btnCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.StudiesGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.AlertLabel = New System.Windows.Forms.Label()
        Me.StudiesLabel = New System.Windows.Forms.Label()
        Me.AlertPanel = New System.Windows.Forms.Panel()
        Me.StudiesPanel = New System.Windows.Forms.Panel()
        Me.ButtonPanel.SuspendLayout()
        Me.AlertPanel.SuspendLayout()
        Me.StudiesPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'AlertSettingsGrid
        '
        Me.AlertSettingsGrid.AdvancedAsyncQueueing = True
        Me.AlertSettingsGrid.AllColumnsSameWidth = False
        Me.AlertSettingsGrid.AllowUserSorting = True
        Me.AlertSettingsGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Disabled
        Me.AlertSettingsGrid.AsyncQueueingInterval = 100
        Me.AlertSettingsGrid.AutoOpenComboEditors = False
        Me.AlertSettingsGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.AlertSettingsGrid.AutoSizeRowHeights = False
        Me.AlertSettingsGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.AlertSettingsGrid.BestFitMaxRows = 0
        Me.AlertSettingsGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.AlertSettingsGrid.ColumnHeaderHeight = 19
        Me.AlertSettingsGrid.ColumnHeaderVisisble = True
        Me.AlertSettingsGrid.DefaultRowHeight = 19
        Me.AlertSettingsGrid.DisplaySortGlyphs = True
        Me.AlertSettingsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AlertSettingsGrid.EditMode = DALLEDEX.T4Grid.EditMode.DoubleClick
        Me.AlertSettingsGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.AutoRevert
        Me.AlertSettingsGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.AlertSettingsGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.AlertSettingsGrid.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
        Me.AlertSettingsGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.AlertSettingsGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.AlertSettingsGrid.GroupRowHeight = 17
        Me.AlertSettingsGrid.GroupRowPrefix = "%cap%: "
        Me.AlertSettingsGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Default
        Me.AlertSettingsGrid.IndentGroups = True
        Me.AlertSettingsGrid.LimitRows = False
        Me.AlertSettingsGrid.Location = New System.Drawing.Point(0, 21)
        Me.AlertSettingsGrid.ManualSort = False
        Me.AlertSettingsGrid.Name = "AlertSettingsGrid"
        Me.AlertSettingsGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Both
        Me.AlertSettingsGrid.RowHeaderVisisble = False
        Me.AlertSettingsGrid.RowHeaderWidth = 14
        Me.AlertSettingsGrid.RowIDDataIndex = -1
        Me.AlertSettingsGrid.RowLimit = 0
        Me.AlertSettingsGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.ScrollBar
        Me.AlertSettingsGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.RestrictSort
        Me.AlertSettingsGrid.SelectOnRightButton = True
        Me.AlertSettingsGrid.Size = New System.Drawing.Size(402, 299)
        Me.AlertSettingsGrid.TabIndex = 33
        Me.AlertSettingsGrid.Text = "T4Grid1"
        Me.AlertSettingsGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlusFit
        Me.AlertSettingsGrid.VisibleRowLimit = -1
        Me.AlertSettingsGrid.WheelScrollRows = 3
        Me.AlertSettingsGrid.WrapColumnFocus = True
        Me.AlertSettingsGrid.WrapRowFocus = False
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.btnSubmit)
        Me.ButtonPanel.Controls.Add(Me.btnCancel)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 470)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Size = New System.Drawing.Size(402, 46)
        Me.ButtonPanel.TabIndex = 23
        '
        'btnSubmit
        '
        Me.btnSubmit.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnSubmit.BackColorDynamic = System.Drawing.Color.Empty
        Me.btnSubmit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnSubmit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnSubmit.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.btnSubmit.CheckedForeColor = System.Drawing.Color.Black
        Me.btnSubmit.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnSubmit.FlatAppearance.BorderSize = 0
        Me.btnSubmit.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnSubmit.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnSubmit.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnSubmit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSubmit.ImageIndex = 0
        Me.btnSubmit.Location = New System.Drawing.Point(120, 9)
        Me.btnSubmit.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnSubmit.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(76, 27)
        Me.btnSubmit.TabIndex = 10
        Me.btnSubmit.TabStop = False
        Me.btnSubmit.TargetReplaceColor = False
        Me.btnSubmit.Text = "Submit"
        Me.btnSubmit.ToolTipText = Nothing
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.btnCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnCancel.FlatAppearance.BorderSize = 0
        Me.btnCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.ImageIndex = 0
        Me.btnCancel.Location = New System.Drawing.Point(206, 9)
        Me.btnCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(77, 27)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.TabStop = False
        Me.btnCancel.TargetReplaceColor = False
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.ToolTipText = Nothing
        '
        'StudiesGrid
        '
        Me.StudiesGrid.AdvancedAsyncQueueing = True
        Me.StudiesGrid.AllColumnsSameWidth = False
        Me.StudiesGrid.AllowUserSorting = True
        Me.StudiesGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Disabled
        Me.StudiesGrid.AsyncQueueingInterval = 100
        Me.StudiesGrid.AutoOpenComboEditors = False
        Me.StudiesGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.StudiesGrid.AutoSizeRowHeights = False
        Me.StudiesGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.StudiesGrid.BestFitMaxRows = 0
        Me.StudiesGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.StudiesGrid.ColumnHeaderHeight = 19
        Me.StudiesGrid.ColumnHeaderVisisble = True
        Me.StudiesGrid.DefaultRowHeight = 19
        Me.StudiesGrid.DisplaySortGlyphs = True
        Me.StudiesGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.StudiesGrid.EditMode = DALLEDEX.T4Grid.EditMode.DoubleClick
        Me.StudiesGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.AutoRevert
        Me.StudiesGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.StudiesGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.StudiesGrid.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
        Me.StudiesGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.None
        Me.StudiesGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.StudiesGrid.GroupRowHeight = 17
        Me.StudiesGrid.GroupRowPrefix = "%cap%: "
        Me.StudiesGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Default
        Me.StudiesGrid.IndentGroups = True
        Me.StudiesGrid.LimitRows = False
        Me.StudiesGrid.Location = New System.Drawing.Point(0, 21)
        Me.StudiesGrid.ManualSort = False
        Me.StudiesGrid.Name = "StudiesGrid"
        Me.StudiesGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Both
        Me.StudiesGrid.RowHeaderVisisble = False
        Me.StudiesGrid.RowHeaderWidth = 14
        Me.StudiesGrid.RowIDDataIndex = -1
        Me.StudiesGrid.RowLimit = 0
        Me.StudiesGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.ScrollBar
        Me.StudiesGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.RestrictSort
        Me.StudiesGrid.SelectOnRightButton = True
        Me.StudiesGrid.Size = New System.Drawing.Size(402, 129)
        Me.StudiesGrid.TabIndex = 34
        Me.StudiesGrid.Text = "T4Grid1"
        Me.StudiesGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlusFit
        Me.StudiesGrid.VisibleRowLimit = -1
        Me.StudiesGrid.WheelScrollRows = 3
        Me.StudiesGrid.WrapColumnFocus = True
        Me.StudiesGrid.WrapRowFocus = False
        '
        'AlertLabel
        '
        Me.AlertLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.AlertLabel.Location = New System.Drawing.Point(0, 0)
        Me.AlertLabel.Name = "AlertLabel"
        Me.AlertLabel.Padding = New System.Windows.Forms.Padding(2)
        Me.AlertLabel.Size = New System.Drawing.Size(402, 21)
        Me.AlertLabel.TabIndex = 35
        Me.AlertLabel.Text = "Alert"
        Me.AlertLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StudiesLabel
        '
        Me.StudiesLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.StudiesLabel.Location = New System.Drawing.Point(0, 0)
        Me.StudiesLabel.Name = "StudiesLabel"
        Me.StudiesLabel.Padding = New System.Windows.Forms.Padding(2)
        Me.StudiesLabel.Size = New System.Drawing.Size(402, 21)
        Me.StudiesLabel.TabIndex = 36
        Me.StudiesLabel.Text = "Studies"
        Me.StudiesLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AlertPanel
        '
        Me.AlertPanel.Controls.Add(Me.AlertSettingsGrid)
        Me.AlertPanel.Controls.Add(Me.AlertLabel)
        Me.AlertPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AlertPanel.Location = New System.Drawing.Point(0, 150)
        Me.AlertPanel.Name = "AlertPanel"
        Me.AlertPanel.Size = New System.Drawing.Size(402, 320)
        Me.AlertPanel.TabIndex = 37
        '
        'StudiesPanel
        '
        Me.StudiesPanel.Controls.Add(Me.StudiesGrid)
        Me.StudiesPanel.Controls.Add(Me.StudiesLabel)
        Me.StudiesPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.StudiesPanel.Location = New System.Drawing.Point(0, 0)
        Me.StudiesPanel.Name = "StudiesPanel"
        Me.StudiesPanel.Size = New System.Drawing.Size(402, 150)
        Me.StudiesPanel.TabIndex = 38
        '
        'frmGeneralAlert
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(402, 516)
        Me.Controls.Add(Me.AlertPanel)
        Me.Controls.Add(Me.StudiesPanel)
        Me.Controls.Add(Me.ButtonPanel)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGeneralAlert"
        Me.Text = "Chart Alert"
        Me.ButtonPanel.ResumeLayout(False)
        Me.AlertPanel.ResumeLayout(False)
        Me.StudiesPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonPanel As Panel
    Friend WithEvents btnSubmit As APIPlus.BetterButton2
    Friend WithEvents btnCancel As APIPlus.BetterButton2
    Friend WithEvents AlertSettingsGrid As T4Grid.T4Grid
    Friend WithEvents StudiesGrid As T4Grid.T4Grid
    Friend WithEvents AlertLabel As Label
    Friend WithEvents StudiesLabel As Label
    Friend WithEvents AlertPanel As Panel
    Friend WithEvents StudiesPanel As Panel
End Class
End Namespace
