Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports

    ''' <summary>
    ''' Greeks and values of a position at the applied futures cash (live, or the settlement in the
    ''' settlement modes). Net fields (net greeks, equity, theo P&amp;L) add up over positions; the
    ''' per-strike fields (volatility, prices, strike statistics) are the same for every position
    ''' of one strike row and are kept from the first position that has them.
    ''' </summary>
    Friend Class GreekResults

        ''' <summary>
        ''' Sum adds these keys across positions; any key not listed (TheoPrice, Settle, Volatility,
        ''' the strike statistics) is per-strike and taken from the first side that has it. TheoPL
        ''' is the key AccountResults reads as its day theo P&amp;L.
        ''' </summary>
        Private Shared ReadOnly NetFields As String() = {"NetDelta", "NetExpiryDelta", "NetVega", "NetGamma", "NetTheta", "NetOEV", "NetOEG", "NetOET",
                                                         "NetDeltaVol", "NetVegaVol", "NetEquity", "SettleLessTheoSettleNetPL",
                                                         "PriorDayInvTheoPL", "TodaysInvTheoPL", "TheoPL"}

        Public ReadOnly FutureOption As OptionsMath.FutureOptionType
        ''' <summary>
        ''' A key may hold Nothing, for example NetVega when the model returns no vega. TryGetValue
        ''' and Sum treat such a key as missing.
        ''' </summary>
        Private ReadOnly moValues As New Dictionary(Of String, Double?)
        ''' <summary>
        ''' Price columns already formatted in the market's own price convention. TryGetDisplay
        ''' prefers these over the numeric formatting.
        ''' </summary>
        Private ReadOnly moDisplays As New Dictionary(Of String, String)
        ''' <summary>
        ''' Stays "" until Calculate finds an applied futures cash. Sum keeps the first non-empty
        ''' text.
        ''' </summary>
        Private msAppliedFuturesTicksDisplay As String = ""

        Public Sub New(ByVal futureoption As OptionsMath.FutureOptionType)
            Me.FutureOption = futureoption
        End Sub

        ''' <summary>The applied futures price as displayed, for the series headers.</summary>
        Public ReadOnly Property AppliedFuturesTicksDisplay As String
            Get
                Return msAppliedFuturesTicksDisplay
            End Get
        End Property

        Public Shared Function CreateGreekResults(ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo, ByVal netpos As NetPositionInfo, ByVal config As AnalyzerFormConfig) As GreekResults
            Dim result As New GreekResults(marketinfo.FutureOption)
            Try
                ' A failure part way through is traced, and the result keeps whatever values were
                ' stored before it.
                result.Calculate(marketinfo, undmarketinfo, netpos, config)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>The applied futures cash: settlement (held when preliminary) in the settlement modes, else at the money.</summary>
        Public Shared Function GetAppliedFuturesCash(ByVal undmarketinfo As UndMarketInfo, ByVal config As AnalyzerFormConfig) As Double?
            ' Without an underlying there is no applied cash, so Calculate leaves the result
            ' empty.
            If undmarketinfo Is Nothing OrElse undmarketinfo.IsEmpty Then Return Nothing
            Select Case config.AnalyzerMode
                Case AnalyzerFormConfig.AnalyzerModeType.Settlement
                    Return SlideResults.GetSettleCash(undmarketinfo.uMarketID, False)
                Case AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement
                    Return SlideResults.GetSettleCash(undmarketinfo.uMarketID, True)
                Case Else
                    ' Every other analyzer mode prices at the underlying's at-the-money cash.
                    Return GetAtTheMoneyCash(undmarketinfo.uMarket)
            End Select
        End Function

        Private Sub Calculate(ByVal m As MarketInfo, ByVal u As UndMarketInfo, ByVal netpos As NetPositionInfo, ByVal config As AnalyzerFormConfig)
            Dim afc As Double? = GetAppliedFuturesCash(u, config)
            ' With no applied cash or no position, the result has no fields. Sum's net totals then
            ' skip it rather than adding zero.
            If Not afc.HasValue OrElse netpos Is Nothing Then Return
            ' This is set before the pricing check, so the series header can still show the
            ' applied futures price for an option that cannot be priced.
            msAppliedFuturesTicksDisplay = Price.ToDisplay(u.uConvDef, Price.FromCash(u.uConvDef, CDec(afc.Value)))

            Dim pricer As New PositionPricer(m, u, config)
            ' An option with no analysis profile, strike or underlying stops here, with only the
            ' applied futures display.
            If Not pricer.IsPriced Then Return
            Dim und As Double = afc.Value
            Dim qty As Integer = netpos.GetNet(config)
            Dim rate As Double = m.CurrencyRate
            ' For a future the pricer returns volatility 0 and values the contract at the
            ' underlying cash itself.
            Dim vol As Double = pricer.Volatility(und)
            Dim theo As Double? = pricer.Value(und, vol)
            ' Without a theo value, none of the price, P&L or greek fields are stored.
            If Not theo.HasValue Then Return
            ' This precision is used only for the rounded theo and settle-less-theo displays.
            Dim precision As Integer = SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo

            moValues("TheoPrice") = theo
            moDisplays("TheoPrice") = Price.ToDisplayRounded(m.ConvDef, Price.FromCash(m.ConvDef, CDec(theo.Value)), precision)
            ' The quantity times the theo times the currency rate: 3 contracts at 2.5 with rate 2
            ' give 15, shown as "$15".
            moValues("NetEquity") = qty * theo.Value * rate
            moValues("PriorDayInvTheoPL") = netpos.GetTheoreticalPL(TheoreticalProfitLossType.PreviousDay, theo.Value, rate, config)
            moValues("TodaysInvTheoPL") = netpos.GetTheoreticalPL(TheoreticalProfitLossType.CurrentDay, theo.Value, rate, config)
            moValues("TheoPL") = netpos.GetTheoreticalPL(TheoreticalProfitLossType.Total, theo.Value, rate, config)

            ' This is the option market's own settlement, looked up in every mode. It is
            ' preliminary only in PrelimSettlement mode, so the settle fields can also appear when
            ' the applied cash is at the money.
            Dim settle As Double? = SlideResults.GetSettleCash(m.MarketID, config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement)
            If settle.HasValue Then
                moValues("Settle") = settle
                moDisplays("Settle") = Price.ToDisplay(m.ConvDef, Price.FromCash(m.ConvDef, CDec(settle.Value)))
                ' Settle 1.20 against theo 1.05 gives 0.15 per contract. With rate 1 and quantity
                ' 4, the PL is 0.15 and the net PL is 0.60.
                moValues("SettleLessTheoSettle") = settle.Value - theo.Value
                moDisplays("SettleLessTheoSettle") = Price.ToDisplayRounded(m.ConvDef, Price.FromCash(m.ConvDef, CDec(settle.Value - theo.Value)), precision)
                moValues("SettleLessTheoSettlePL") = (settle.Value - theo.Value) * rate
                moValues("SettleLessTheoSettleNetPL") = (settle.Value - theo.Value) * rate * qty
            End If

            ' Futures get a net delta too, at delta 1: 5 contracts with a delta weighting of 0.5
            ' give 2.5. The weights stay 1 unless the config applies weighting and the underlying
            ' contract has user data.
            moValues("NetDelta") = qty * pricer.Greek(ModelOutputType.d, und, vol) * pricer.DeltaWeight
            moValues("NetExpiryDelta") = qty * pricer.ExpiryDelta(und) * pricer.DeltaWeight
            ' Only options store volatility, vega, gamma, theta, the option-equivalent measures
            ' and the strike statistics. Futures contribute delta, expiry delta, equity and P&L.
            If pricer.IsOption Then
                Dim model As OptionsMath.Models.ModelBase = pricer.Profile.Series.Model
                Dim delta As Double? = pricer.Greek(ModelOutputType.d, und, vol)
                Dim vega As Double? = pricer.Greek(ModelOutputType.v, und, vol)
                moValues("Volatility") = vol
                ' The vega-type fields (vega, theta, OEV, OET) use VegaWeight. The delta-type
                ' fields use DeltaWeight.
                moValues("NetVega") = qty * vega * rate * pricer.VegaWeight
                moValues("NetGamma") = qty * pricer.Greek(ModelOutputType.g, und, vol) * pricer.DeltaWeight
                moValues("NetTheta") = qty * pricer.Greek(ModelOutputType.t, und, vol) * rate * pricer.VegaWeight
                ' These are finite differences for one volatility point up at the same underlying.
                ' A delta of 0.40 at vol 0.20 and 0.42 at 0.21, on 10 contracts, gives 0.2.
                moValues("NetDeltaVol") = qty * (pricer.Greek(ModelOutputType.d, und, vol + PositionPricer.OneVolPoint) - delta) * pricer.DeltaWeight
                moValues("NetVegaVol") = qty * (pricer.Greek(ModelOutputType.v, und, vol + PositionPricer.OneVolPoint) - vega) * rate * pricer.VegaWeight
                Dim atmstrike As Double? = Nothing
                Dim atmvol As Double? = Nothing
                ' Uses the strike nearest the underlying cash, or the cash itself when the model
                ' has none, with its what-if adjusted volatility. The OE measures below take this
                ' pair with the pricer's time and tick basis.
                pricer.GetAtTheMoney(und, atmstrike, atmvol)
                moValues("NetOEV") = qty * model.GetOEV(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * pricer.VegaWeight
                moValues("NetOEG") = qty * model.GetOEG(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * pricer.DeltaWeight
                moValues("NetOET") = qty * model.GetOET(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * pricer.VegaWeight
                ' The strike statistics do not depend on quantity. That is why Sum keeps them from
                ' one side instead of adding them.
                moValues("StrikeDistancePercentage") = model.GetStrikeDistancePercentage(m.StrikeCash, und)
                moValues("StrikeStDevDTE") = model.GetStrikeStandardDeviationDTE(m.StrikeCash, und, pricer.DaysToExpiry, TIY.GetDaysInAYear(pricer.Profile.Series.Config.DTECalcType), vol)
                moValues("StrikeStDev") = model.GetStrikeStandardDeviation(m.StrikeCash, und, vol)
            End If
        End Sub

        ''' <summary>Net fields added (missing on both sides stays missing); per-strike fields taken from value1, else value2.</summary>
        Public Shared Function Sum(ByVal value1 As GreekResults, ByVal value2 As GreekResults) As GreekResults
            ' When only one side exists, that same object is returned, not a new one.
            If value1 Is Nothing Then Return value2
            If value2 Is Nothing Then Return value1
            Dim result As New GreekResults(If(value1.FutureOption <> OptionsMath.FutureOptionType.NONE, value1.FutureOption, value2.FutureOption))
            result.msAppliedFuturesTicksDisplay = If(String.IsNullOrEmpty(value1.msAppliedFuturesTicksDisplay), value2.msAppliedFuturesTicksDisplay, value1.msAppliedFuturesTicksDisplay)
            ' The union means a field present on either side appears in the result.
            For Each key As String In value1.moValues.Keys.Union(value2.moValues.Keys)
                Dim v1 As Double? = Nothing
                Dim v2 As Double? = Nothing
                value1.moValues.TryGetValue(key, v1)
                value2.moValues.TryGetValue(key, v2)
                If NetFields.Contains(key) Then
                    ' 2.0 plus a missing value gives 2.0. When both sides are missing the field
                    ' stays Nothing, not 0, so its display is "".
                    result.moValues(key) = If(v1.HasValue OrElse v2.HasValue, v1.GetValueOrDefault() + v2.GetValueOrDefault(), CType(Nothing, Double?))
                Else
                    ' value1 wins here, so the order of the arguments decides which position's
                    ' per-strike values are kept.
                    result.moValues(key) = If(v1.HasValue, v1, v2)
                End If
            Next
            For Each key As String In value1.moDisplays.Keys.Union(value2.moDisplays.Keys)
                Dim d As String = Nothing
                If Not value1.moDisplays.TryGetValue(key, d) Then value2.moDisplays.TryGetValue(key, d)
                result.moDisplays(key) = d
            Next
            Return result
        End Function

        Public Function TryGetValue(ByVal name As String, ByRef value As Double?) As Boolean
            Dim v As Double? = Nothing
            ' A stored Nothing counts as absent, so callers such as AccountResults leave their own
            ' field empty.
            If moValues.TryGetValue(name, v) AndAlso v.HasValue Then
                value = v
                Return True
            End If
            Return False
        End Function

        ''' <summary>The price columns as the market displays them ("" when missing); cash columns in dollars.</summary>
        Public Function TryGetDisplay(ByVal name As String, ByRef value As String) As Boolean
            Dim d As String = Nothing
            If moDisplays.TryGetValue(name, d) Then
                value = d
                Return True
            End If
            ' TheoPrice, Settle and SettleLessTheoSettle have stored displays and never reach this
            ' numeric formatting.
            Return TryGetValueDisplay(name, value)
        End Function

        ''' <summary>
        ''' Numbers formatted by kind: volatility and strike distance as percentages, deltas two
        ''' decimals, gamma four, standard deviations two, everything else whole dollars.
        ''' </summary>
        Public Function TryGetValueDisplay(ByVal name As String, ByRef value As String) As Boolean
            Dim v As Double? = Nothing
            ' A missing or Nothing value gives "" and False.
            If Not TryGetValue(name, v) Then
                value = ""
                Return False
            End If
            Select Case name
                Case "Volatility", "StrikeDistancePercentage"
                    ' The percent format multiplies by 100, so 0.2534 shows as "25.34%".
                    value = String.Format("{0:0.00%}", v.Value)
                Case "NetDelta", "NetExpiryDelta", "NetDeltaVol", "NetOEG", "StrikeStDevDTE", "StrikeStDev"
                    value = String.Format("{0:#,##0.00}", v.Value)
                Case "NetGamma"
                    value = String.Format("{0:#,##0.0000}", v.Value)
                Case Else
                    ' This covers equity, P&L, vega, theta, OEV, OET and the settle P&L fields,
                    ' rounded to whole dollars: -1234.6 shows as "-$1,235".
                    value = String.Format("{0:$#,##0;-$#,##0}", v.Value)
            End Select
            Return True
        End Function

        Public Overrides Function ToString() As String
            Dim delta As Double? = Nothing
            Dim theo As Double? = Nothing
            TryGetValue("NetDelta", delta)
            TryGetValue("TheoPrice", theo)
            ' Missing values show as 0 here, unlike the display methods.
            Return String.Format("Greeks = FutureOption: {0} TheoPrice: {1} NetDelta: {2} AppliedFutures: {3}", FutureOption, theo.GetValueOrDefault(), delta.GetValueOrDefault(), msAppliedFuturesTicksDisplay)
        End Function
    End Class

End Namespace
