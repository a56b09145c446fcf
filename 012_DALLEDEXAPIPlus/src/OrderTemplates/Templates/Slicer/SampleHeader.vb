' Preview header for the slicer that shows a localized caption and a Refresh button, which
' forwards clicks to a callback supplied at construction.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace OrderTemplates.Templates.Slicer
#Region " SampleHeader "
Public Partial Class SampleHeader

    Private mRefreshAction As System.Action

    Public Sub New(ByVal refresh As System.Action)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Captions come from ResourceManager, keyed by this control's type.
        Me.lblLabel.Text = ResourceManager.GetResourceString(Me.GetType, "Below are the orders that will be generated.")
        Me.bbRefresh.Text = ResourceManager.GetResourceString(Me.GetType, "Refresh")
        mRefreshAction = refresh
    End Sub

    Private Sub bbRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbRefresh.Click
        ' With a Nothing callback the click does nothing.
        If mRefreshAction IsNot Nothing Then mRefreshAction.Invoke()
    End Sub
End Class
#End Region
End Namespace
