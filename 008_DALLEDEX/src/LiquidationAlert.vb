' Alert settings: an enable switch plus email and Google Chat delivery targets.
Imports System.ComponentModel

Public Class LiquidationAlert

  <DefaultValue(False)> Public Property Enabled As Boolean

  Public Property Email As New LiquidationAlertEmail()
  Public Property GoogleChat As New LiquidationAlertGoogleChat()

End Class
