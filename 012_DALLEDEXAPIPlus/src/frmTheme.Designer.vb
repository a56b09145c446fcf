Partial Public Class frmTheme
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If Not Me.DesignMode Then RemoveHandler Theme.Instance.ThemeChanged, AddressOf Me.OnThemeChanged
    End Sub

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'frmTheme
        '
        Me.ClientSize = New System.Drawing.Size(292, 269)
        Me.Name = "frmTheme"
        Me.ResumeLayout(False)

    End Sub
End Class
