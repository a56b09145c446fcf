Partial Class frmWindowManagement
    Inherits frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents DW As WindowManagementGrid
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.DW = New DALLEDEX.T4Screen2.WindowManagementGrid
        Me.SuspendLayout()
        '
        'DW
        '
        Me.DW.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DW.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DW.Location = New System.Drawing.Point(0, 0)
        Me.DW.Name = "DW"
        Me.DW.Size = New System.Drawing.Size(588, 260)
        Me.DW.TabIndex = 0
        '
        'frmWindowManagement
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(588, 260)
        Me.Controls.Add(Me.DW)
        Me.CustomTitleBar = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmWindowManagement"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Window Manager"
        Me.ResumeLayout(False)

    End Sub

End Class
