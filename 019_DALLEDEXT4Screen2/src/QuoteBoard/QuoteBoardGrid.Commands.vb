Namespace QuoteBoard
    ''' <summary>
    ''' The context-menu commands on the market under the mouse: open its windows, pull its orders,
    ''' flatten or reverse its position.
    ''' </summary>
    Partial Public Class QuoteBoardGrid

        ''' <summary>The row under the mouse when the menu opened (column 2 holds its MarketGridRow).</summary>
        Private Function MouseGridRow() As MarketGridRow
            ' moMouseRow is whatever pgMarkets_MouseAction last stored. TryCast yields Nothing,
            ' not an error, when slot 2 holds no MarketGridRow.
            If moMouseRow Is Nothing Then Return Nothing
            Return TryCast(moMouseRow(2), MarketGridRow)
        End Function

        ''' <summary>
        ''' Returns Nothing for no row or a row without a market, so each window command below does
        ''' nothing on such a click.
        ''' </summary>
        Private Function MouseMarket() As APIPlus.Market
            Dim loRow As MarketGridRow = MouseGridRow()
            If loRow Is Nothing Then Return Nothing
            Return loRow.Market
        End Function

        Private Sub mnuTradeMarket_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuTradeMarket.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID)
        End Sub

        Private Sub mnuChart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChart.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewChartWindow(Nothing, loMarket.Contract, loMarket.MarketID)
        End Sub

        Private Sub mnuMarketProfile_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMarketProfile.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewMarketProfileWindow(Nothing, loMarket.Contract, loMarket.MarketID)
        End Sub

        Private Sub mnuSpreadMatrix_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSpreadMatrix.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewSpreadMatrixWindow(Nothing, loMarket.Contract, loMarket.MarketID)
        End Sub

        Private Sub mnuMarketHistory_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuMarketHistory.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewMarketHistoryWindow(Nothing, loMarket.Contract, loMarket.MarketID)
        End Sub

        ''' <summary>
        ''' Unlike the other window commands, the option board gets only the contract, not the
        ''' market ID.
        ''' </summary>
        Private Sub mnuOptionBoard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOptionBoard.Click
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket IsNot Nothing Then GlobalCore.NewOptionBoardWindow(Nothing, loMarket.Contract)
        End Sub

        ''' <summary>
        ''' The call/put board on the row's expiry: an option row's own contract, a future's options
        ''' (its first option relation that resolves, as the contract history's window opens it).
        ''' </summary>
        Private Sub mnuOptionBoard2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuOptionBoard2.Click
            ' For a future, each options relation is resolved through MarketData.GetContract.
            ' Select is lazy, so FirstOrDefault stops at the first one that resolves. If none
            ' resolves, loContract ends as Nothing and no window opens.
            Dim loMarket As APIPlus.Market = MouseMarket()
            If loMarket Is Nothing Then Return
            Dim loContract As APIPlus.Contract = loMarket.Contract
            If loContract.ContractType <> ContractType.Options Then
                loContract = loContract.Relations.GetOptionsRelations().Select(Function(r) GlobalCore.Host.MarketData.GetContract(r.ExchangeID, r.ContractID)).FirstOrDefault(Function(c) c IsNot Nothing)
            End If
            ' The expiry comes from the clicked market, so a future's row opens its options on
            ' that same expiry.
            If loContract IsNot Nothing Then GlobalCore.NewAdvancedOptionBoardWindow(Nothing, loContract, String.Empty, loMarket.ExpiryDate.ToString())
        End Sub

        Private Sub mnuPullOrders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPullOrders.Click
            Dim loRow As MarketGridRow = MouseGridRow()
            ' A row without a position has no orders to pull, so the click is ignored.
            If loRow IsNot Nothing AndAlso loRow.Position IsNot Nothing Then
                GlobalCore.PullOrders(Me.ParentForm, loRow.Position, Nothing, BuySell.Undefined, "")
            End If
        End Sub

        ''' <summary>
        ''' Flattening sends one net size against the position.
        ''' </summary>
        Private Sub mnuFlatten_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFlatten.Click
            SubmitNetMarketOrder(1)
        End Sub

        ''' <summary>
        ''' Reversing sends twice the net size: the first half closes the position and the second
        ''' opens it the other way.
        ''' </summary>
        Private Sub mnuReversePosition_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReversePosition.Click
            SubmitNetMarketOrder(2)
        End Sub

        ''' <summary>A market order against the row's net position, piTimes its size (1 flattens, 2 reverses).</summary>
        Private Sub SubmitNetMarketOrder(ByVal piTimes As Integer)
            Try
                Dim loRow As MarketGridRow = MouseGridRow()
                ' The order needs the position's account and the row's market, so either one
                ' missing ends the call.
                If loRow Is Nothing OrElse loRow.Position Is Nothing OrElse loRow.Market Is Nothing Then Return
                Dim liNet As Integer = loRow.Position.Net
                ' A flat position has nothing to close or reverse, and this guard keeps a
                ' zero-quantity order from being built.
                If liNet = 0 Then Return
                Dim loSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
                ' The side is opposite the net position. For example, net +3 sells 3 to flatten or
                ' 6 to reverse, and net −4 buys 4 or 8. The order is a market order for the day.
                loSubmit.Add(loRow.Position.Account, loRow.Market, If(liNet > 0, BuySell.Sell, BuySell.Buy), PriceType.Market, TimeType.Day,
                             Math.Abs(liNet) * piTimes, Nothing, Nothing, OpenClose.IsNotApplicable, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
                GlobalCore.SubmitOrder(Me.ParentForm, loSubmit, Nothing, True)
            Catch ex As Exception
                ' Any failure while building or submitting is traced, and the click ends without
                ' rethrowing.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class
End Namespace
