''' <summary>
''' Google Chat webhook for liquidation alerts, starting as String.Empty rather than Nothing.
''' </summary>
Public Class LiquidationAlertGoogleChat
  Public Property WebhookUrl As String = String.Empty
End Class
