''' <summary>
''' Builds an order book over a single account. The constructor indexes the orders of every position
''' under the host's read lock, and the WithEvents handlers then keep the index current.
''' AccountComplete rescans the account, and only orders not yet indexed are added. OrderAdded,
''' OrderRemoved, OrderUpdate and OrderFill go through base helpers that change the index before
''' re-raising. OrderPerformance, OrderFillLeg and PositionUpdate are forwarded directly, dropping
''' the account argument, and PositionUpdate always passes False as the PNL flag. Market always
''' returns Nothing.
''' </summary>
Public Class OrderbookAccount
    Inherits Orderbook

    Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account)
        MyBase.New(poHost)
        poHost.EnterReadLock("OrderbookAccount::New", -1)
        Try

            moAccount = poAccount
            AddAccountOrders(moAccount)
        Finally
            poHost.ExitLock("OrderbookAccount::New")
        End Try
    End Sub


    Public Overrides ReadOnly Property Account() As Account
        Get
            Account = moAccount
        End Get
    End Property


    Public Overrides ReadOnly Property Market() As Market
        Get
            Market = Nothing
        End Get
    End Property

    Private WithEvents moAccount As Account

    Private Sub moAccount_AccountComplete(ByVal poAccount As Account) Handles moAccount.AccountComplete
        AddAccountOrders(poAccount)
    End Sub

    Private Sub moAccount_OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccount.OrderAdded
        AddOrders(poPosition, poOrders)
    End Sub

    Private Sub moAccount_OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccount.OrderRemoved
        RemoveOrders(poPosition, poOrders)
    End Sub

    Private Sub moAccount_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moAccount.OrderUpdate
        UpdateOrders(Me, e)
    End Sub

    Private Sub moAccount_OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moAccount.OrderFill
        AddOrderFill(poPosition, poOrder, poTrade)
    End Sub

    Private Sub moAccount_OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending) Handles moAccount.OrderPerformance
        RaiseOrderPerformance(poOrders, penResponse)
    End Sub

    Private Sub moAccount_OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg) Handles moAccount.OrderFillLeg
        RaiseOrderFillLeg(poPosition, poOrder, poTradeLeg)
    End Sub

    Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
        RaisePositionUpdate(poPosition, False)
    End Sub
End Class
