' Stand-in trading server: an options contract's volatility skew (what the client's auto series is
' built from). A skew subscription gets, for each expiry of the contract, the volatility that each
' strike's settlement price implies on the underlying's settlement (Black 76, no interest; the mean of
' the strike's call and put), keyed by the strike's cash value.

Partial Public Class ClientSession

    ' MsgContractSkew2.Expiry carries 012's SkewExpiryType as an integer (Enums.vb, in declaration order).
    Public Const SkewCurrentTradeDate As Integer = 0

    Private Sub ProcessSkewSubscribe(poMsg As MsgContractSkewSubscribe)
        Dim oContract = moServer.Data.GetContract(poMsg.ExchangeID, poMsg.ContractID)
        Dim oUnderlying As MarketBook = Nothing
        If Not poMsg.Subscribe OrElse oContract Is Nothing OrElse Not moServer.Books.TryGetValue(oContract.Underlying, oUnderlying) Then Return
        Dim dFuture As Double = oUnderlying.Settlement
        Dim dPointValue As Double = oUnderlying.Market.Contract.PointValue
        Dim oMsg As New MsgContractSkew2 With {.ExchangeID = oContract.ExchangeID, .ContractID = oContract.ContractID, .Mode = MarketMode.Open, .Expiries = New List(Of MsgContractSkew2.Expiry)}
        For Each oExpiry In oContract.Markets.Where(Function(m) m.Strike > 0).GroupBy(Function(m) m.ExpiryDate)
            Dim dYears As Double = Math.Max((oExpiry.First.LastTradingDate - Date.Today).TotalDays, 1) / 365
            Dim oItem As New MsgContractSkew2.Expiry With {.ExpiryDate = oExpiry.Key, .ExpiryType = SkewCurrentTradeDate, .TradeDate = Date.Today,
                .Time = Date.UtcNow, .TimeInYears = dYears, .UnderlyingCash = dFuture * dPointValue}
            For Each oStrike In oExpiry.GroupBy(Function(m) m.Strike)
                oItem.BaseKnots(oStrike.Key * dPointValue) = oStrike.Average(Function(m) ImpliedVolatility(m.CallPut = "Call", dFuture, oStrike.Key, dYears, moServer.Books(m.MarketID).Settlement))
            Next
            oMsg.Expiries.Add(oItem)
        Next
        Send(oMsg)
    End Sub

    ''' <summary>The volatility at which the option is worth the price (bisection: the price rises with the volatility).</summary>
    Private Shared Function ImpliedVolatility(pbCall As Boolean, pdFuture As Double, pdStrike As Double, pdYears As Double, pdPrice As Double) As Double
        Dim dLow As Double = 0.0001
        Dim dHigh As Double = 5
        For i As Integer = 1 To 60
            Dim dVol As Double = (dLow + dHigh) / 2
            Dim dSd As Double = dVol * Math.Sqrt(pdYears)
            Dim d1 As Double = (Math.Log(pdFuture / pdStrike) + dSd * dSd / 2) / dSd
            Dim dValue As Double = If(pbCall, pdFuture * Normal(d1) - pdStrike * Normal(d1 - dSd), pdStrike * Normal(dSd - d1) - pdFuture * Normal(-d1))
            If dValue > pdPrice Then dHigh = dVol Else dLow = dVol
        Next
        Return (dLow + dHigh) / 2
    End Function

    ''' <summary>The standard normal distribution (Abramowitz and Stegun 26.2.17).</summary>
    Private Shared Function Normal(x As Double) As Double
        Dim t As Double = 1 / (1 + 0.2316419 * Math.Abs(x))
        Dim p As Double = 0.3989422804014327 * Math.Exp(-x * x / 2) * t * (0.31938153 + t * (-0.356563782 + t * (1.781477937 + t * (-1.821255978 + t * 1.330274429))))
        Return If(x >= 0, 1 - p, p)
    End Function

End Class
