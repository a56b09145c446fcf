Imports Microsoft.Web.WebView2.Core
Imports T4.Common

Public Class frmUserAgreement
  Public Event AgreementSuccess As EventHandler

  Public Sub New(peServerType As APIServerType)
    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    InitializeWebView(peServerType)
  End Sub

  Sub LoadUrl(url As String)
    wbUserAgreement.Source = New System.Uri(url)
    ' The help link shows until a completed navigation confirms the licence page loaded.
    lblAgreementHelpUrl.Visible = True
  End Sub

  Private Async Sub InitializeWebView(peServerType As APIServerType)
    Dim sPath As String
    ' Each server type gets its own browser data folder under LocalApplicationData\WELVANIX, so
    ' profiles for different server types stay apart.
    sPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WELVANIX", [Enum].GetName(GetType(APIServerType), peServerType))

    Dim env = Await CoreWebView2Environment.CreateAsync(Nothing, sPath)
    Await wbUserAgreement.EnsureCoreWebView2Async(env)
  End Sub

  Private Async Function NavigationCompletedAsync(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) As Task Handles wbUserAgreement.NavigationCompleted
    ' Acceptance is detected only by "Success" in the final address.
    If wbUserAgreement.Source.ToString.Contains("Success") Then
      RaiseEvent AgreementSuccess(Me, EventArgs.Empty)
      Me.Close()
    Else
      Dim sResult As String = Await wbUserAgreement.CoreWebView2.ExecuteScriptAsync("document.head.outerHTML")

      ' The help link hides only when the page head contains the service marker.
      If sResult IsNot Nothing AndAlso sResult.Contains("T4UserLicenseService") Then
        lblAgreementHelpUrl.Visible = False
      Else
        lblAgreementHelpUrl.Visible = True
      End If
    End If
  End Function
End Class
