Namespace OptionStrategySolver.GridEditors
Partial Class frmStripEditor
    Inherits System.Windows.Forms.Form

    Friend WithEvents tsStripEditor As DALLEDEX.APIPlus.ToolStripEX
    Friend WithEvents lblStartMonth As System.Windows.Forms.ToolStripLabel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.tsStripEditor = New DALLEDEX.APIPlus.ToolStripEX
        Me.lblStartMonth = New System.Windows.Forms.ToolStripLabel
        Me.ddbEndMonth = New System.Windows.Forms.ToolStripDropDownButton
        Me.tsStripEditor.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsStripEditor
        '
        Me.tsStripEditor.AutoSize = False
        Me.tsStripEditor.CanOverflow = False
        Me.tsStripEditor.ClickThrough = True
        Me.tsStripEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tsStripEditor.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsStripEditor.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsStripEditor.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStartMonth, Me.ddbEndMonth})
        Me.tsStripEditor.Location = New System.Drawing.Point(0, 0)
        Me.tsStripEditor.Name = "tsStripEditor"
        Me.tsStripEditor.Padding = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.tsStripEditor.Size = New System.Drawing.Size(180, 28)
        Me.tsStripEditor.TabIndex = 0
        Me.tsStripEditor.Text = "ToolStripEX1"
        '
        'lblStartMonth
        '
        Me.lblStartMonth.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblStartMonth.Margin = New System.Windows.Forms.Padding(2, 2, 5, 2)
        Me.lblStartMonth.Name = "lblStartMonth"
        Me.lblStartMonth.Size = New System.Drawing.Size(61, 24)
        Me.lblStartMonth.Text = "Mon 99 to"
        '
        'ddbEndMonth
        '
        Me.ddbEndMonth.AutoSize = False
        Me.ddbEndMonth.AutoToolTip = False
        Me.ddbEndMonth.BackColor = System.Drawing.Color.Silver
        Me.ddbEndMonth.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ddbEndMonth.ForeColor = System.Drawing.Color.Black
        Me.ddbEndMonth.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ddbEndMonth.Margin = New System.Windows.Forms.Padding(2)
        Me.ddbEndMonth.Name = "ddbEndMonth"
        Me.ddbEndMonth.Size = New System.Drawing.Size(79, 24)
        Me.ddbEndMonth.Text = "End Month"
        '
        'frmStripEditor
        '
        Me.AutoSize = True
        Me.ClientSize = New System.Drawing.Size(180, 28)
        Me.ControlBox = False
        Me.Controls.Add(Me.tsStripEditor)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmStripEditor"
        Me.tsStripEditor.ResumeLayout(False)
        Me.tsStripEditor.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ddbEndMonth As System.Windows.Forms.ToolStripDropDownButton
End Class
End Namespace
