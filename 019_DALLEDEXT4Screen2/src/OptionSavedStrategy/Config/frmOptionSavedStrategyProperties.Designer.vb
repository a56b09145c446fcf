Namespace OptionSavedStrategy.Config

Partial Friend Class frmOptionSavedStrategyProperties
    Inherits APIPlus.frmTheme

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.ViewMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MoveViewUpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MoveViewDownToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.RemoveViewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.grdConfigGrid = New DALLEDEX.T4Grid.Configuration.ConfigEditor2
        Me.ViewMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'ViewMenu
        '
        Me.ViewMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MoveViewUpToolStripMenuItem, Me.MoveViewDownToolStripMenuItem, Me.ToolStripSeparator2, Me.RemoveViewToolStripMenuItem})
        Me.ViewMenu.Name = "LegMenu"
        Me.ViewMenu.ShowImageMargin = False
        Me.ViewMenu.Size = New System.Drawing.Size(142, 76)
        '
        'MoveViewUpToolStripMenuItem
        '
        Me.MoveViewUpToolStripMenuItem.Name = "MoveViewUpToolStripMenuItem"
        Me.MoveViewUpToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.MoveViewUpToolStripMenuItem.Text = "Move View Up"
        '
        'MoveViewDownToolStripMenuItem
        '
        Me.MoveViewDownToolStripMenuItem.Name = "MoveViewDownToolStripMenuItem"
        Me.MoveViewDownToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.MoveViewDownToolStripMenuItem.Text = "Move View Down"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(138, 6)
        '
        'RemoveViewToolStripMenuItem
        '
        Me.RemoveViewToolStripMenuItem.Name = "RemoveViewToolStripMenuItem"
        Me.RemoveViewToolStripMenuItem.Size = New System.Drawing.Size(141, 22)
        Me.RemoveViewToolStripMenuItem.Text = "Remove View"
        '
        'grdConfigGrid
        '
        Me.grdConfigGrid.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.grdConfigGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdConfigGrid.Location = New System.Drawing.Point(0, 0)
        Me.grdConfigGrid.Name = "grdConfigGrid"
        Me.grdConfigGrid.ShowGroups = True
        Me.grdConfigGrid.Size = New System.Drawing.Size(282, 426)
        Me.grdConfigGrid.TabIndex = 0
        Me.grdConfigGrid.TipDisplayMethod = DALLEDEX.T4Grid.Configuration.TipMethod.CustomPopup
        '
        'frmOptionSavedStrategyProperties
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(282, 426)
        Me.Controls.Add(Me.grdConfigGrid)
        Me.Name = "frmOptionSavedStrategyProperties"
        Me.ViewMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ViewMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MoveViewUpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MoveViewDownToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RemoveViewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents grdConfigGrid As DALLEDEX.T4Grid.Configuration.ConfigEditor2

End Class

End Namespace
