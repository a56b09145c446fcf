' Two order books built on Orderbook: one gathers the orders of every account whose type is Real,
' the other holds the orders of a single position. Each constructor fills its book while holding
' the host's read lock, then releases that lock in a Finally block so that an exception while
' loading cannot leave it held. After loading, WithEvents handlers keep the book current by
' passing account-list or position events to the base helpers such as AddOrders, RemoveOrders and
' UpdateOrders. The all-accounts book drops every event whose account is not Real, while the
' position book forwards every event it receives.
Imports DALLEDEX.APIPlus.OrderList
Imports DALLEDEX.APIPlus.AccountList


Public Class OrderbookAll
    Inherits Orderbook

    ''' <summary>
    ''' Assigning this WithEvents field connects the handlers below, so events from the host's
    ''' account list reach this book from then on.
    ''' </summary>
    Private WithEvents moAccounts As AccountList

    ''' <summary>
    ''' The book covers many accounts, so it reports no single account; callers must allow for
    ''' Nothing.
    ''' </summary>
    Overrides ReadOnly Property Account As Account
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' As with Account, no single market applies to a book that spans accounts, so this returns
    ''' Nothing.
    ''' </summary>
    Overrides ReadOnly Property Market As Market
        Get
            Return Nothing
        End Get
    End Property

    Friend Sub New(ByVal poHost As Host)
        MyBase.New(poHost)

        ' The label given here matches the one given to ExitLock below, which pairs the enter and
        ' exit calls for this constructor.
        poHost.EnterReadLock("OrderbookAll::New", -1)

        Try

            'Process all accounts
            moAccounts = poHost.AccountData.Accounts
            ' Only accounts already in the list at construction are loaded here; accounts that
            ' finish later arrive through AccountComplete.
            For Each loAccount As Account In moAccounts
                'Add only real account 
                If loAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
                    AddAccountOrders(loAccount)
                End If
            Next

        Finally
            poHost.ExitLock("OrderbookAll::New")
        End Try
    End Sub


    ''' <summary>
    ''' Loads all orders of an account that finished after construction, applying the same Real-only
    ''' filter as the constructor.
    ''' </summary>
    Private Sub moAccounts_AccountComplete(ByVal poAccount As Account) Handles moAccounts.AccountComplete
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            AddAccountOrders(poAccount)
        End If
    End Sub

    Private Sub moAccounts_OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccounts.OrderAdded
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            AddOrders(poPosition, poOrders)
        End If
    End Sub

    Private Sub moAccounts_OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccounts.OrderRemoved
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            RemoveOrders(poPosition, poOrders)
        End If
    End Sub

    ''' <summary>
    ''' A Nothing argument is ignored here, and UpdateOrders receives this book as the owner of the
    ''' update.
    ''' </summary>
    Private Sub moAccounts_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moAccounts.OrderUpdate
        'Add only real account 
        If e IsNot Nothing AndAlso e.Account.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            UpdateOrders(Me, e)
        End If

    End Sub

    Private Sub moAccounts_OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moAccounts.OrderFill
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            AddOrderFill(poPosition, poOrder, poTrade)
        End If

    End Sub

    Private Sub moAccounts_OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As TradeLeg) Handles moAccounts.OrderFillLeg
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            RaiseOrderFillLeg(poPosition, poOrder, poTrade)
        End If
    End Sub

    Private Sub moAccounts_OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending) Handles moAccounts.OrderPerformance
        'Add only real account 
        If poAccount.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
            RaiseOrderPerformance(poOrders, penResponse)
        End If
    End Sub

    ''' <summary>
    ''' One batch can hold positions from several accounts, so the filter is applied to each item.
    ''' For a batch of three updates where one belongs to a non-Real account, RaisePositionUpdate
    ''' runs twice, and each call gets the same PNL flag.
    ''' </summary>
    Private Sub moAccounts_PositionUpdate(ByVal poPositions As AccountList.PositionUpdateList, ByVal pblnPNLUpdate As Boolean) Handles moAccounts.PositionUpdate
        For Each loItem As AccountList.PositionUpdateList.PositionUpdate In poPositions
            If loItem.Account.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
                RaisePositionUpdate(loItem.Position, pblnPNLUpdate)
            End If
        Next
    End Sub
End Class

Public Class OrderbookPosition
    Inherits Orderbook

    Private WithEvents moPosition As Position

    Overrides ReadOnly Property Account As Account
        Get
            ' Read from the position on each access rather than cached, so it always matches the
            ' position's current account.
            Account = moPosition.Account
        End Get
    End Property

    Overrides ReadOnly Property Market As Market
        Get
            Market = moPosition.Market
        End Get
    End Property

    Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
        MyBase.New(poHost)

        poHost.EnterReadLock("OrderbookPosition::New", -1)

        Try
            ' Setting the field inside the lock connects the position's events before its existing
            ' orders are loaded.
            moPosition = poPosition


            'Add all orders for the position into the orderbook
            AddPositionOrders(moPosition)

        Finally
            poHost.ExitLock("OrderbookPosition::New")
        End Try
    End Sub


    ''' <summary>
    ''' Reloads the position's orders once it reports itself complete, adding any that were not
    ''' there at construction.
    ''' </summary>
    Private Sub moPosition_PositionComplete(ByVal poPosition As Position) Handles moPosition.PositionComplete
        AddPositionOrders(poPosition)
    End Sub

    Private Sub moPosition_OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPosition.OrderAdded
        AddOrders(poPosition, poOrders)
    End Sub

    Private Sub moPosition_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPosition.OrderRemoved
        RemoveOrders(poPosition, poOrders)
    End Sub

    ''' <summary>
    ''' Unlike the all-accounts book, e is forwarded without a Nothing check.
    ''' </summary>
    Private Sub moPosition_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moPosition.OrderUpdate
        UpdateOrders(Me, e)
    End Sub

    Private Sub moPosition_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moPosition.OrderFill
        AddOrderFill(poPosition, poOrder, poTrade)
    End Sub

    Private Sub moPosition_OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending) Handles moPosition.OrderPerformance
        RaiseOrderPerformance(poOrders, penResponse)
    End Sub
End Class
