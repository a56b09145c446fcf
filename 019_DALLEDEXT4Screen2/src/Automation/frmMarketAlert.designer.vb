Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.Automation.Alerts
Namespace Automation
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMarketAlert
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
        Me.SettingsGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.btnSubmit = New DALLEDEX.APIPlus.BetterButton2()
        Me.btnCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'SettingsGrid
        '
        Me.SettingsGrid.AdvancedAsyncQueueing = True
        Me.SettingsGrid.AllColumnsSameWidth = False
        Me.SettingsGrid.AllowUserSorting = True
        Me.SettingsGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
        Me.SettingsGrid.AsyncQueueingInterval = 100
        Me.SettingsGrid.AutoOpenComboEditors = False
        Me.SettingsGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.SettingsGrid.AutoSizeRowHeights = False
        Me.SettingsGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.SettingsGrid.BestFitMaxRows = 0
        Me.SettingsGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.SettingsGrid.ColumnHeaderHeight = 19
        Me.SettingsGrid.ColumnHeaderVisisble = True
        Me.SettingsGrid.DefaultRowHeight = 19
        Me.SettingsGrid.DisplaySortGlyphs = True
        Me.SettingsGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SettingsGrid.EditMode = DALLEDEX.T4Grid.EditMode.OneClick
        Me.SettingsGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus
        Me.SettingsGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.SettingsGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.SettingsGrid.GridLines = DALLEDEX.T4Grid.GridLines.Vertical
        Me.SettingsGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Procedural
        Me.SettingsGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.On
        Me.SettingsGrid.GroupRowHeight = 17
        Me.SettingsGrid.GroupRowPrefix = "%cap%: "
        Me.SettingsGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Grid
        Me.SettingsGrid.IndentGroups = True
        Me.SettingsGrid.LimitRows = False
        Me.SettingsGrid.Location = New System.Drawing.Point(0, 0)
        Me.SettingsGrid.ManualSort = False
        Me.SettingsGrid.Name = "SettingsGrid"
        Me.SettingsGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.NoPrune
        Me.SettingsGrid.RowHeaderVisisble = False
        Me.SettingsGrid.RowHeaderWidth = 14
        Me.SettingsGrid.RowIDDataIndex = -1
        Me.SettingsGrid.RowLimit = 0
        Me.SettingsGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.PageBased
        Me.SettingsGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.RowSelection
        Me.SettingsGrid.SelectOnRightButton = True
        Me.SettingsGrid.Size = New System.Drawing.Size(402, 318)
        Me.SettingsGrid.TabIndex = 33
        Me.SettingsGrid.Text = "T4Grid1"
        Me.SettingsGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDIPlus
        Me.SettingsGrid.VisibleRowLimit = -1
        Me.SettingsGrid.WheelScrollRows = 3
        Me.SettingsGrid.WrapColumnFocus = True
        Me.SettingsGrid.WrapRowFocus = False
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.btnSubmit)
        Me.ButtonPanel.Controls.Add(Me.btnCancel)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 318)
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
        'frmMarketAlert
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(402, 364)
        Me.Controls.Add(Me.SettingsGrid)
        Me.Controls.Add(Me.ButtonPanel)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMarketAlert"
        Me.Text = "Market Alert"
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents btnSubmit As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents btnCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents SettingsGrid As DALLEDEX.T4Grid.T4Grid
End Class
End Namespace
