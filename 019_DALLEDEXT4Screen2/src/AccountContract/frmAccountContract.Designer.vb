Option Explicit On

Imports DALLEDEX.T4Screen2.Core

Namespace AccountContract
    Partial Class frmAccountContract
        Inherits frmCore

        'Form overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If components IsNot Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.AC = New DALLEDEX.T4Screen2.AccountContract.AccountContract()
            Me.SuspendLayout()
            '
            'AC
            '
            Me.AC.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.AC.GridCellBorder = System.Drawing.SystemColors.Control
            Me.AC.Location = New System.Drawing.Point(12, 12)
            Me.AC.Name = "AC"
            Me.AC.Size = New System.Drawing.Size(304, 424)
            Me.AC.TabIndex = 0
            '
            'frmAccountContract
            '
            Me.ClientSize = New System.Drawing.Size(340, 149)
            Me.Controls.Add(Me.AC)
            Me.CustomTitleBar = True
            Me.Name = "frmAccountContract"
            Me.Text = "Account Contract"
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents AC As AccountContract


    End Class
End Namespace
