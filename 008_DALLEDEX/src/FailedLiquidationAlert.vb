' Settings classes for failed-liquidation alerts: an on/off flag, email recipient addresses, and a
' Google Chat webhook URL.
Imports System.ComponentModel

Public Class FailedLiquidationAlert

    ''' <summary>
    ''' DefaultValue is metadata only and sets nothing; a new Boolean already starts False.
    ''' </summary>
    <DefaultValue(False)>
    Public Property Enabled As Boolean
    Public Property Email As FailedLiquidationAlertEmail
    Public Property GoogleChat As FailedLiquidationAlertGoogleChat

End Class

Public Class FailedLiquidationAlertEmail

    Public Property ToAddresses As List(Of String)

End Class

Public Class FailedLiquidationAlertGoogleChat

    Public Property WebhookUrl As String

End Class
