Partial Class MultiButton
    Inherits System.Windows.Forms.Control

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If Not mbIsDisposed Then
            If Not mtmrTicker Is Nothing Then
                mtmrTicker.Stop()
                mtmrTicker.Dispose()
            End If
            mbIsDisposed = True
        End If
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        '
        'MultiButton
        '
        Me.SuspendLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
