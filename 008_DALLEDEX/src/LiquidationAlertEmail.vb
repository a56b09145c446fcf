''' <summary>
''' Email recipients for a liquidation alert, starting as an empty list.
''' </summary>
Public Class LiquidationAlertEmail

  Public Property ToAddresses As New List(Of String)
End Class
