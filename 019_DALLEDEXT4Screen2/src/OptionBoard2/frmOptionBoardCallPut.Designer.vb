Imports DALLEDEX.APIPlus
Imports DALLEDEX.CurrentGrid
Imports DALLEDEX.Definitions

Namespace OptionBoard2
    Partial Friend Class frmOptionBoardCallPut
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
        Friend WithEvents OMG As OptionBoardGrid2

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.OMG = New DALLEDEX.T4Screen2.OptionBoard2.OptionBoardGrid2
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
            'frmOptionBoardCallPut
            '
            Me.CustomTitleBar = True
            Me.BackColor = System.Drawing.SystemColors.Control
            Me.ClientSize = New System.Drawing.Size(701, 444)
            Me.Controls.Add(Me.OMG)
            Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Name = "frmOptionBoardCallPut"
            Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "Option Board"
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
