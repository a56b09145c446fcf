''' <summary>
''' Core's user-defined strategy (UDS) requests: from the option strategies' legs
''' (StrategyItem.CreateRFQUDS) and for a strategy market that is not trading (the option board's
''' RFQ on a strategy with no or an expired market mode, on an exchange that takes UDS).
''' </summary>
Partial Public Class Core

    ''' <summary>
    ''' Sends a request to create a user-defined strategy of the given type from the legs (side,
    ''' ratio as volume, leg price and delta), in the order given, under the current account.
    ''' </summary>
    Public Sub SubmitUDS(ByVal penStrategyType As StrategyType, ByVal poLegs As List(Of IStrategyLeg))
        If poLegs Is Nothing OrElse poLegs.Count = 0 Then Exit Sub
        SendUDS(penStrategyType, OrderSource.Strategy, poLegs.Select(Function(l) New APIPlus.CreateUDS.Leg(l.Market, l.BuySell, l.Ratio) With {.Price = l.LegPrice, .Delta = l.LegDelta}))
    End Sub

    ''' <summary>
    ''' Asks the exchange to create the strategy the market stands for: its legs in order, a
    ''' positive leg volume bought and a negative one sold, with each leg's price and delta.
    ''' </summary>
    Public Sub SubmitUDS(ByVal poMarket As Market, ByVal peSource As OrderSource)
        If poMarket Is Nothing OrElse poMarket.Legs Is Nothing OrElse poMarket.Legs.Count = 0 Then Exit Sub
        SendUDS(poMarket.StrategyType, peSource, Enumerable.Range(0, poMarket.Legs.Count).Select(Function(i) poMarket.Legs(i)).Select(
            Function(l) New APIPlus.CreateUDS.Leg(l.Market, If(l.Volume < 0, BuySell.Sell, BuySell.Buy), Math.Abs(l.Volume)) With {.Price = l.Price, .Delta = l.Delta}))
    End Sub

    ''' <summary>
    ''' Nothing is sent when the user may not create strategies, there is no account, or a leg is
    ''' refused (another exchange, or an exchange without UDS); the reason is traced.
    ''' </summary>
    Private Sub SendUDS(ByVal penStrategyType As StrategyType, ByVal peSource As OrderSource, ByVal poLegs As IEnumerable(Of APIPlus.CreateUDS.Leg))
        Try
            If Account Is Nothing Then Exit Sub
            Dim loUDS As APIPlus.CreateUDS = Host.MarketData.CreateUDS(penStrategyType, Account)
            If loUDS Is Nothing Then Exit Sub
            loUDS.OrderSource = peSource
            For Each loUDSLeg As APIPlus.CreateUDS.Leg In poLegs
                Dim lsError As String = loUDS.AddLeg(loUDSLeg)
                If lsError <> "" Then
                    Tracing.ErrorTrace("Core.SubmitUDS(): {0}", lsError)
                    Exit Sub
                End If
            Next
            loUDS.Send()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

End Class
