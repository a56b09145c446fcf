''' <summary>
''' Pairs an order with the account to remove it from. Both references are fixed at construction.
''' </summary>
Public Class OrderRemove
    Public ReadOnly Account As APIPlus.Account
    Public ReadOnly Order As APIPlus.Order

    Public Sub New(ByVal account As APIPlus.Account, ByVal order As APIPlus.Order)
        Me.Account = account
        Me.Order = order
    End Sub
End Class
