Namespace Automation
Partial Class frmAlertManagement
    Inherits frmCore

    Friend WithEvents TaskListGrid1 As AlertManagerGrid
    Private Sub InitializeComponent()
        Me.TaskListGrid1 = New AlertManagerGrid
        Me.SuspendLayout()
        '
        'TaskListGrid1
        '
        Me.TaskListGrid1.BackColor = System.Drawing.SystemColors.Control
        Me.TaskListGrid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TaskListGrid1.ForeColor = System.Drawing.Color.Black
        Me.TaskListGrid1.Location = New System.Drawing.Point(0, 0)
        Me.TaskListGrid1.Name = "TaskListGrid1"
        Me.TaskListGrid1.Size = New System.Drawing.Size(722, 1016)
        Me.TaskListGrid1.TabIndex = 0
        '
        'frmAlertManagement
        '
        Me.ClientSize = New System.Drawing.Size(722, 1016)
        Me.Controls.Add(Me.TaskListGrid1)
        Me.CustomTitleBar = True
        Me.Name = "frmAlertManagement"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FormCore"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
