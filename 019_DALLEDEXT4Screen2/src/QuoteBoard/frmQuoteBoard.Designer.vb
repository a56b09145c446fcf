Namespace QuoteBoard
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class frmQuoteBoard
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
            Me.qbGrid = New DALLEDEX.T4Screen2.QuoteBoard.QuoteBoardGrid()
            Me.SuspendLayout()
            '
            'qbGrid
            '
            Me.qbGrid.Location = New System.Drawing.Point(0, 0)
            Me.qbGrid.Name = "qbGrid"
            Me.qbGrid.Size = New System.Drawing.Size(600, 400)
            Me.qbGrid.TabIndex = 0
            '
            'frmQuoteBoard
            '
            Me.AutoScaleMode = AutoScaleMode.None
            Me.ClientSize = New System.Drawing.Size(600, 400)
            Me.Controls.Add(Me.qbGrid)
            Me.CustomTitleBar = True
            Me.Name = "frmQuoteBoard"
            Me.Text = "Quote Board"
            Me.ResumeLayout(False)
        End Sub

        Friend WithEvents qbGrid As DALLEDEX.T4Screen2.QuoteBoard.QuoteBoardGrid

    End Class
End Namespace
