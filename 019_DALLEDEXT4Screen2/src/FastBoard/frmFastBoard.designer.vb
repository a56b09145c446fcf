Namespace FastBoard
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFastBoard
    Inherits frmCore

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                ' Close other stuff off
                components.Dispose()

                If FG IsNot Nothing Then
                    RemoveHandler FG.ContractListUpdated, AddressOf UpdateTitleBarText
                    FG.Dispose()
                    FG = Nothing
                End If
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
        Me.FG = New DALLEDEX.T4Screen2.FastBoard.FastGrid()
        Me.SuspendLayout()
        '
        'FG
        '
        Me.FG.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FG.Location = New System.Drawing.Point(0, 0)
        Me.FG.Name = "FG"
        Me.FG.Size = New System.Drawing.Size(724, 307)
        Me.FG.TabIndex = 1
        '
        'frmFastBoard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(724, 307)
        Me.Controls.Add(Me.FG)
        Me.CustomTitleBar = True
        Me.Name = "frmFastBoard"
        Me.Text = "Filter And SorT Board"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FG As DALLEDEX.T4Screen2.FastBoard.FastGrid
End Class
End Namespace
