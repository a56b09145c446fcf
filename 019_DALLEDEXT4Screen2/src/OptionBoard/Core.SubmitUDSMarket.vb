''' <summary>
''' Core's user-defined strategy request for a strategy market that is not trading (the option
''' board's RFQ on a strategy with no or an expired market mode, on an exchange that takes UDS).
''' </summary>
Partial Public Class Core

    ''' <summary>
    ''' Asks the exchange to create the strategy the market stands for: its legs in order, a
    ''' positive leg volume bought and a negative one sold, with each leg's price and delta, under
    ''' the current account. Nothing is sent when a leg is refused; the reason is traced.
    ''' </summary>
    Public Sub SubmitUDS(ByVal poMarket As Market, ByVal peSource As OrderSource)
        Try
            If poMarket Is Nothing OrElse poMarket.Legs Is Nothing OrElse poMarket.Legs.Count = 0 OrElse Account Is Nothing Then Exit Sub
            Dim loUDS As APIPlus.CreateUDS = Host.MarketData.CreateUDS(poMarket.StrategyType, Account)
            If loUDS Is Nothing Then Exit Sub
            loUDS.OrderSource = peSource
            For i As Integer = 0 To poMarket.Legs.Count - 1
                Dim loLeg As APIPlus.MarketLeg = poMarket.Legs(i)
                Dim loUDSLeg As New APIPlus.CreateUDS.Leg(loLeg.Market, If(loLeg.Volume < 0, BuySell.Sell, BuySell.Buy), Math.Abs(loLeg.Volume))
                loUDSLeg.Price = loLeg.Price
                loUDSLeg.Delta = loLeg.Delta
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
