<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSpreadMatrix
    Inherits DALLEDEX.T4Screen2.frmCore

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.grdMatrix = New DALLEDEX.T4Grid.T4Grid()
        Me.SuspendLayout()
        '
        'grdMatrix
        '
        Me.grdMatrix.Dock = DockStyle.Fill
        Me.grdMatrix.Name = "grdMatrix"
        Me.grdMatrix.TabIndex = 0
        '
        'frmSpreadMatrix
        '
        Me.AutoScaleMode = AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(480, 360)
        Me.Controls.Add(Me.grdMatrix)
        Me.CustomTitleBar = True
        Me.Name = "frmSpreadMatrix"
        Me.Text = "Spread Matrix"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents grdMatrix As DALLEDEX.T4Grid.T4Grid

End Class
