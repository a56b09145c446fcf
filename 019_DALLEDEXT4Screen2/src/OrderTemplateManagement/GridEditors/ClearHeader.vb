Namespace OrderTemplateManagement.GridEditors
Public Class ClearHeader
    Private mClearAction As System.Action

    Public Sub New(clear As System.Action)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.mClearAction = clear
        ' Set after InitializeComponent so localized text replaces the designer text.
        Me.bbClear.Text = ResourceManager.GetResourceString(Me.GetType(), "Clear")
    End Sub

    Private Sub bbClear_Click(sender As System.Object, e As System.EventArgs) Handles bbClear.Click
        ' Nothing callback: click does nothing.
        If Me.mClearAction IsNot Nothing Then Me.mClearAction.Invoke()
    End Sub
End Class
End Namespace
