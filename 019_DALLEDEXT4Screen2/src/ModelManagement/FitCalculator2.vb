Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath

Namespace ModelManagement

    ''' <summary>
    ''' The model builder's fits. A snapshot takes, for each strike of the profile's expiry, the
    ''' volatility the out-of-the-money option implies (calls at and above the underlying, puts
    ''' below): from its settlement at the underlying's settlement, and from its live mid (or last
    ''' trade) at the live underlying. The fits then move the profile's knots onto those
    ''' volatilities: Fit replaces the knots, Adapt keeps the knots' strikes and reads the
    ''' volatility there, ShiftATM moves all knots by the at-the-money difference.
    ''' </summary>
    Friend Class FitCalculator2

        Public Event SnapshotComplete(ByVal sender As Object, ByVal e As EventArgs.FitCalculatorEventArgs)

        Private mblnSnapshotInProgress As Boolean = False

        Public ReadOnly Property IsSnapshotInProgress As Boolean
            Get
                Return mblnSnapshotInProgress
            End Get
        End Property

        ''' <summary>The underlying's live value: mid of the best bid and offer, else last trade, else settlement.</summary>
        Friend Shared Function GetUnderlyingCash(ByVal poUnderlying As Market, ByVal pblnSettlement As Boolean) As Double?
            If poUnderlying Is Nothing Then Return Nothing
            Dim loSett As MarketSettlement = poUnderlying.GetSettlement()
            Dim ldblSettle As Double? = If(loSett IsNot Nothing AndAlso loSett.DisplaySettlement.HasValue, CDbl(Price.ToCash(poUnderlying, loSett.DisplaySettlement.Value)), CType(Nothing, Double?))
            If pblnSettlement Then Return ldblSettle
            Dim ldblLive As Double? = GetMarketCash(poUnderlying)
            Return If(ldblLive, ldblSettle)
        End Function

        ''' <summary>A market's live value: mid of the best bid and offer, else its last trade.</summary>
        Private Shared Function GetMarketCash(ByVal poMarket As Market) As Double?
            Dim loDepth As MarketDepth = poMarket.GetDepth()
            If loDepth IsNot Nothing AndAlso loDepth.DisplayBestBid.Price.HasValue AndAlso loDepth.DisplayBestOffer.Price.HasValue Then
                Return (CDbl(Price.ToCash(poMarket, loDepth.DisplayBestBid.Price.Value)) + CDbl(Price.ToCash(poMarket, loDepth.DisplayBestOffer.Price.Value))) / 2
            End If
            Dim loTrade As MarketTrade = poMarket.GetTrade()
            If loTrade IsNot Nothing AndAlso loTrade.DisplayLastTradePrice.HasValue Then Return CDbl(Price.ToCash(poMarket, loTrade.DisplayLastTradePrice.Value))
            Return Nothing
        End Function

        ''' <summary>The implied volatilities by strike cash, from settlements or from live prices.</summary>
        Friend Function GetImpliedVolatilities(ByVal poProfile As VolatilityProfileBase, ByVal pblnSettlement As Boolean) As SortedList(Of Double, VolatilityItem)
            Dim loResult As New SortedList(Of Double, VolatilityItem)
            Dim loCE As ContractExpiry = Nothing
            Dim loUnderlying As Market = Nothing
            If poProfile Is Nothing OrElse Not poProfile.TryGetContractExpiry(loCE) OrElse Not poProfile.TryGetUnderlyingMarket(loUnderlying) Then Return loResult
            Dim ldblUnderlying As Double? = GetUnderlyingCash(loUnderlying, pblnSettlement)
            If Not ldblUnderlying.HasValue Then Return loResult
            For Each loStrike As ContractExpiryStrike In loCE
                Dim leCP As CallPutType = If(loStrike.StrikeCash >= ldblUnderlying.Value, CallPutType.Call, CallPutType.Put)
                Dim loMarket As Market = loStrike.GetMarket(leCP)
                If loMarket Is Nothing Then Continue For
                Dim ldblOption As Double? = Nothing
                If pblnSettlement Then
                    Dim loSett As MarketSettlement = loMarket.GetSettlement()
                    If loSett IsNot Nothing AndAlso loSett.DisplaySettlement.HasValue Then ldblOption = CDbl(Price.ToCash(loMarket, loSett.DisplaySettlement.Value))
                Else
                    ldblOption = GetMarketCash(loMarket)
                End If
                If Not ldblOption.HasValue OrElse ldblOption.Value <= 0 Then Continue For
                Dim ldblVol As Double? = poProfile.Model.GetImpliedVolatility(leCP, ldblUnderlying, loStrike.StrikeCash, ldblOption, False)
                If ldblVol.HasValue AndAlso ldblVol.Value > 0 AndAlso Not Double.IsNaN(ldblVol.Value) Then
                    loResult(loStrike.StrikeCash) = New VolatilityItem(loStrike.StrikeCash, ldblVol.Value)
                End If
            Next
            Return loResult
        End Function

        ''' <summary>Takes both sets of implied volatilities and reports them.</summary>
        Public Function TakeSnapshot(ByVal poProfile As VolatilityProfileBase) As EventArgs.FitCalculatorEventArgs
            mblnSnapshotInProgress = True
            Dim loArgs As EventArgs.FitCalculatorEventArgs
            Try
                Dim loSettles = GetImpliedVolatilities(poProfile, True)
                Dim loCurrent = GetImpliedVolatilities(poProfile, False)
                Dim leResult As SnapshotResult = If(loSettles.Count = 0 AndAlso loCurrent.Count = 0, SnapshotResult.ImpliedEmpty, SnapshotResult.Success)
                ' The profile keeps the snapshot (underlying values and both sets of volatilities).
                Dim loUnderlying As Market = Nothing
                If poProfile IsNot Nothing AndAlso poProfile.TryGetUnderlyingMarket(loUnderlying) Then
                    poProfile.SetATMSnapshot(GetUnderlyingCash(loUnderlying, False), GetUnderlyingCash(loUnderlying, True), poProfile.Model.GetTimeInYears(False), loCurrent.Values, loSettles.Values)
                End If
                loArgs = New EventArgs.FitCalculatorEventArgs(loSettles, loCurrent, leResult)
            Finally
                mblnSnapshotInProgress = False
            End Try
            RaiseEvent SnapshotComplete(Me, loArgs)
            Return loArgs
        End Function

        ''' <summary>Replaces the knots with the implied volatilities. False when there are none.</summary>
        Public Function Fit(ByVal poProfile As VolatilityProfileBase, ByVal pblnSettlement As Boolean) As Boolean
            Dim loVols = GetImpliedVolatilities(poProfile, pblnSettlement)
            If loVols.Count = 0 Then Return False
            ' The knots are at the underlying's level of the fit: it is their reference cash.
            Dim loUnderlying As Market = Nothing
            If poProfile.TryGetUnderlyingMarket(loUnderlying) Then poProfile.Config.ReferenceCash = GetUnderlyingCash(loUnderlying, pblnSettlement)
            poProfile.VolCalc.SetKnots(loVols.Values)
            Return True
        End Function

        ''' <summary>
        ''' Keeps the knots' strikes and gives each the implied volatility there, interpolated
        ''' linearly between the nearest strikes (flat beyond the ends).
        ''' </summary>
        Public Function Adapt(ByVal poProfile As VolatilityProfileBase, ByVal pblnSettlement As Boolean) As Boolean
            Dim loVols = GetImpliedVolatilities(poProfile, pblnSettlement)
            If loVols.Count = 0 OrElse poProfile.Config.Knots.Count = 0 Then Return False
            Dim loKnots As New List(Of VolatilityItem)
            For Each loKnot As VolatilityItem In poProfile.Config.Knots.Values
                loKnots.Add(New VolatilityItem(loKnot.StrikeCash, Interpolate(loVols, loKnot.StrikeCash)))
            Next
            poProfile.VolCalc.SetKnots(loKnots)
            Return True
        End Function

        ''' <summary>
        ''' Moves every knot by the live at-the-money implied volatility less the curve's
        ''' volatility at the underlying.
        ''' </summary>
        Public Function ShiftATM(ByVal poProfile As VolatilityProfileBase) As Boolean
            Dim loVols = GetImpliedVolatilities(poProfile, False)
            Dim loUnderlying As Market = Nothing
            If loVols.Count = 0 OrElse Not poProfile.TryGetUnderlyingMarket(loUnderlying) Then Return False
            Dim ldblUnderlying As Double? = GetUnderlyingCash(loUnderlying, False)
            If Not ldblUnderlying.HasValue Then Return False
            Dim ldblCurve As Double? = poProfile.VolCalc.GetVolatility(ldblUnderlying, ldblUnderlying)
            If Not ldblCurve.HasValue Then Return False
            poProfile.VolCalc.IncrementKnotsVolatility(Interpolate(loVols, ldblUnderlying.Value) - ldblCurve.Value)
            Return True
        End Function

        Friend Shared Function Interpolate(ByVal poVols As SortedList(Of Double, VolatilityItem), ByVal pdblX As Double) As Double
            Dim laKeys As IList(Of Double) = poVols.Keys
            If pdblX <= laKeys(0) Then Return poVols.Values(0).Volatility
            If pdblX >= laKeys(laKeys.Count - 1) Then Return poVols.Values(laKeys.Count - 1).Volatility
            For i As Integer = 1 To laKeys.Count - 1
                If pdblX <= laKeys(i) Then
                    Dim ldblX0 As Double = laKeys(i - 1), ldblX1 As Double = laKeys(i)
                    Dim ldblY0 As Double = poVols.Values(i - 1).Volatility, ldblY1 As Double = poVols.Values(i).Volatility
                    Return ldblY0 + (ldblY1 - ldblY0) * (pdblX - ldblX0) / (ldblX1 - ldblX0)
                End If
            Next
            Return poVols.Values(laKeys.Count - 1).Volatility
        End Function

    End Class

End Namespace
