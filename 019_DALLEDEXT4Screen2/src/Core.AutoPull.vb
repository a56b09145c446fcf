Imports DALLEDEX.APIPlus

Partial Public Class Core

    ''' <summary>
    ''' Auto pull (order entry setting AutoPull): before the submit is sent, pulls the working
    ''' orders that could fill against its orders - the other side of the same market at a price
    ''' the new order reaches (any price for a market order). Master: the new order's account only;
    ''' User: every account of the user. None pulls nothing.
    ''' </summary>
    Public Sub ProcessAutoPull(ByVal poSubmit As OrderSubmit)
        Try
            If poSubmit Is Nothing OrElse poSubmit.Count = 0 OrElse Settings Is Nothing Then Exit Sub
            Dim leAutoPull As AutoPullType = Settings.ContractSettings.AutoPull
            If leAutoPull = AutoPullType.None Then Exit Sub

            Dim loRevise As OrderRevise = moHost.AccountData.OrderRevise()
            For Each loAction As OrderSubmitAction In poSubmit.ToArray()
                If loAction.Market Is Nothing OrElse loAction.Account Is Nothing Then Continue For
                Dim loAccounts As IEnumerable(Of Account) = If(leAutoPull = AutoPullType.User, CType(Accounts, IEnumerable(Of Account)), {loAction.Account})
                For Each loAccount As Account In loAccounts
                    If Not loAccount.Positions.Contains(loAction.Market.MarketID) Then Continue For
                    For Each loOrder As Order In loAccount.Positions(loAction.Market).Orders
                        If CrossesAutoPull(loAction, loOrder) AndAlso Not loRevise.Contains(loOrder.UniqueID) Then loRevise.Add(loOrder)
                    Next
                Next
            Next
            If loRevise.Count > 0 Then PullOrders(Forms.MainForm, loRevise, GetResourceString(GetType(Core), "Auto Pull"))
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>True when the working order is on the other side and the new order's price reaches it.</summary>
    Private Shared Function CrossesAutoPull(ByVal poAction As OrderSubmitAction, ByVal poOrder As Order) As Boolean
        If Not poOrder.IsWorking OrElse poOrder.BuySell = poAction.BuySell Then Return False
        If Not poAction.LimitPrice.HasValue OrElse poAction.PriceType = PriceType.Market Then Return True
        If Not poOrder.CurrentLimitPrice.HasValue Then Return False
        If poAction.BuySell = BuySell.Buy Then Return poOrder.CurrentLimitPrice.Value <= poAction.LimitPrice.Value
        Return poOrder.CurrentLimitPrice.Value >= poAction.LimitPrice.Value
    End Function

End Class
