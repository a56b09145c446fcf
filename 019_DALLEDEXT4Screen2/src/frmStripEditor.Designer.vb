Imports DALLEDEX.T4Grid

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStripEditor
    Inherits System.Windows.Forms.Form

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
        Me.T4Grid1 = New DALLEDEX.T4Grid.T4Grid()
        Me.SuspendLayout()
        '
        'T4Grid1
        '
        Me.T4Grid1.AdvancedAsyncQueueing = True
        Me.T4Grid1.AllColumnsSameWidth = False
        Me.T4Grid1.AllowUserSorting = True
        Me.T4Grid1.AsyncMode = DALLEDEX.T4Grid.AsyncMode.None
        Me.T4Grid1.AsyncQueueingInterval = 100
        Me.T4Grid1.AutoOpenComboEditors = False
        Me.T4Grid1.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.T4Grid1.AutoSizeRowHeights = False
        Me.T4Grid1.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.T4Grid1.BestFitMaxRows = 0
        Me.T4Grid1.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.T4Grid1.ColumnHeaderHeight = 17
        Me.T4Grid1.ColumnHeaderVisisble = True
        Me.T4Grid1.DefaultRowHeight = 17
        Me.T4Grid1.DisplaySortGlyphs = True
        Me.T4Grid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.T4Grid1.EditMode = DALLEDEX.T4Grid.EditMode.AlwaysEdit
        Me.T4Grid1.FocusMode = DALLEDEX.T4Grid.FocusMode.Both
        Me.T4Grid1.GridlineColor = System.Drawing.Color.DarkGray
        Me.T4Grid1.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
        Me.T4Grid1.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.RowAndColumn
        Me.T4Grid1.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.T4Grid1.GroupRowHeight = 17
        Me.T4Grid1.GroupRowPrefix = "%cap%: "
        Me.T4Grid1.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.False
        Me.T4Grid1.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Auto
        Me.T4Grid1.IndentGroups = True
        Me.T4Grid1.LimitRows = False
        Me.T4Grid1.Location = New System.Drawing.Point(0, 0)
        Me.T4Grid1.ManualSort = False
        Me.T4Grid1.Name = "T4Grid1"
        Me.T4Grid1.PruneMethod = DALLEDEX.T4Grid.PruneMethod.All
        Me.T4Grid1.RowHeaderVisisble = False
        Me.T4Grid1.RowHeaderWidth = 14
        Me.T4Grid1.RowIDDataIndex = -1
        Me.T4Grid1.RowLimit = 0
        Me.T4Grid1.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Both
        Me.T4Grid1.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
        Me.T4Grid1.SelectOnRightButton = True
        Me.T4Grid1.Size = New System.Drawing.Size(277, 87)
        Me.T4Grid1.TabIndex = 0
        Me.T4Grid1.Text = "T4Grid1"
        Me.T4Grid1.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.None
        Me.T4Grid1.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Auto
        Me.T4Grid1.VisibleRowLimit = -1
        Me.T4Grid1.WheelScrollRows = 3
        Me.T4Grid1.WrapColumnFocus = True
        Me.T4Grid1.WrapRowFocus = False
        '
        'frmStripEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(277, 87)
        Me.Controls.Add(Me.T4Grid1)
        Me.Name = "frmStripEditor"
        Me.Text = "frmStripEditor"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents T4Grid1 As T4Grid.T4Grid
End Class
