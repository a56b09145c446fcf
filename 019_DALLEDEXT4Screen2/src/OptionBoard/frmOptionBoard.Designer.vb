#If CONFIG <> "Help" Then

Namespace OptionBoard
Partial Class frmOptionBoard
	Inherits frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents OMG As DALLEDEX.T4Screen2.OptionBoard.OptionBoardGrid

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.OMG = New DALLEDEX.T4Screen2.OptionBoard.OptionBoardGrid()
        Me.SuspendLayout()
        '
        'OMG
        '
        Me.OMG.BackColor = System.Drawing.SystemColors.Control
        Me.OMG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.OMG.LeftVolume = 0
        Me.OMG.Location = New System.Drawing.Point(0, 0)
        Me.OMG.Name = "OMG"
        Me.OMG.Size = New System.Drawing.Size(701, 444)
        Me.OMG.TabIndex = 0
        '
        'frmOptionBoard
        '
        Me.CustomTitleBar = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(701, 444)
        Me.Controls.Add(Me.OMG)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "frmOptionBoard"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Option Strategy Board"
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
#End If
