<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TitleBar
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRestore = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMinimize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMaximize = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmsMenu.SuspendLayout()
        Me.SuspendLayout
        '
        'cmsMenu
        '
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRestore, Me.mnuMinimize, Me.mnuMaximize, Me.mnuClose})
        Me.cmsMenu.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.ShowImageMargin = false
        Me.cmsMenu.ShowItemToolTips = false
        Me.cmsMenu.Size = New System.Drawing.Size(100, 92)
        '
        'mnuRestore
        '
        Me.mnuRestore.Name = "mnuRestore"
        Me.mnuRestore.Size = New System.Drawing.Size(99, 22)
        Me.mnuRestore.Text = "Restore"
        '
        'mnuMinimize
        '
        Me.mnuMinimize.Name = "mnuMinimize"
        Me.mnuMinimize.Size = New System.Drawing.Size(99, 22)
        Me.mnuMinimize.Text = "Minimize"
        '
        'mnuMaximize
        '
        Me.mnuMaximize.Name = "mnuMaximize"
        Me.mnuMaximize.Size = New System.Drawing.Size(99, 22)
        Me.mnuMaximize.Text = "Maximize"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(99, 22)
        Me.mnuClose.Text = "Close"
        '
        'TitleBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "TitleBar"
        Me.Size = New System.Drawing.Size(468, 20)
        Me.cmsMenu.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents cmsMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuMinimize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRestore As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMaximize As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem

End Class
