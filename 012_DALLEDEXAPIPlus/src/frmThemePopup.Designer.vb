Imports System.ComponentModel

Partial Class frmThemePopup
    Inherits System.Windows.Forms.Form

    Private components As IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If Not Me.DesignMode Then RemoveHandler Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub
End Class
