Namespace Automation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChartAlert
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
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'AlertSettingsGrid
        '
        Me.AlertSettingsGrid.AdvancedAsyncQueueing = True
        Me.AlertSettingsGrid.AllColumnsSameWidth = False
        Me.AlertSettingsGrid.AllowUserSorting = True
        Me.AlertSettingsGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.SingleThread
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
        Me.AlertSettingsGrid.EditMode = DALLEDEX.T4Grid.EditMode.F2Mode
        Me.AlertSettingsGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.Edit
        Me.AlertSettingsGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.AlertSettingsGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.AlertSettingsGrid.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
        Me.AlertSettingsGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Expanded
        Me.AlertSettingsGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.AlertSettingsGrid.GroupRowHeight = 17
        Me.AlertSettingsGrid.GroupRowPrefix = "%cap%: "
        Me.AlertSettingsGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.SelectRecordsIndent
        Me.AlertSettingsGrid.IndentGroups = True
        Me.AlertSettingsGrid.LimitRows = False
        Me.AlertSettingsGrid.Location = New System.Drawing.Point(0, 0)
        Me.AlertSettingsGrid.ManualSort = False
        Me.AlertSettingsGrid.Name = "AlertSettingsGrid"
        Me.AlertSettingsGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Collection
        Me.AlertSettingsGrid.RowHeaderVisisble = False
        Me.AlertSettingsGrid.RowHeaderWidth = 14
        Me.AlertSettingsGrid.RowIDDataIndex = -1
        Me.AlertSettingsGrid.RowLimit = 0
        Me.AlertSettingsGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.PageScroll
        Me.AlertSettingsGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Row
        Me.AlertSettingsGrid.SelectOnRightButton = True
        Me.AlertSettingsGrid.Size = New System.Drawing.Size(402, 395)
        Me.AlertSettingsGrid.TabIndex = 33
        Me.AlertSettingsGrid.Text = "T4Grid1"
        Me.AlertSettingsGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.Normal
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
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 395)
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
        'frmChartAlert
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(402, 441)
        Me.Controls.Add(Me.AlertSettingsGrid)
        Me.Controls.Add(Me.ButtonPanel)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChartAlert"
        Me.Text = "Chart Alert"
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents btnSubmit As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents btnCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents AlertSettingsGrid As DALLEDEX.T4Grid.T4Grid
End Class
End Namespace
