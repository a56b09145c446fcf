Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports

    ''' <summary>
    ''' Risk of one position at each slide step (the underlying at the AFC of that step): theo P&amp;L,
    ''' position equity and its changes (slide, vol shock matrix, expiry, shock impact), greeks and
    ''' option counts, each as a field of ResultsBase in account currency. Positions of a group add
    ''' up field by field (Sum).
    ''' </summary>
    Friend Class SlideResults
        Inherits ResultsBase

        ''' <summary>
        ''' This is the value returned for missing input and the seed for Aggregate sums.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sizes the steps to match the slide intervals being priced.
        ''' </summary>
        Public Sub New(ByVal lowerbound As Integer, ByVal length As Integer)
            MyBase.New(lowerbound, length)
        End Sub

        ''' <summary>
        ''' If Calculate throws, the error is traced and the partly filled result is still returned.
        ''' Some fields can therefore be set for only some steps.
        ''' </summary>
        Public Shared Function CreateSlideResults(ByVal slideintervals As SlideIntervalResults, ByVal accountinfo As AccountInfo, ByVal netpos As NetPositionInfo,
                                                  ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo, ByVal afcresults As AFCResults,
                                                  ByVal config As AnalyzerFormConfig) As SlideResults
            ' With no intervals, no pricing is attempted and an empty result is returned.
            If slideintervals Is Nothing OrElse slideintervals.Length < 1 Then Return New SlideResults()
            Dim result As New SlideResults(slideintervals.LowerBound, slideintervals.Length)
            Try
                result.Calculate(accountinfo, netpos, marketinfo, undmarketinfo, afcresults, config)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Fills every step from LowerBound to HigherBound. Each change field is measured against
        ''' the value at the seed AFC, priced once before the loop.
        ''' </summary>
        Private Sub Calculate(ByVal accountinfo As AccountInfo, ByVal netpos As NetPositionInfo, ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo,
                              ByVal afcresults As AFCResults, ByVal config As AnalyzerFormConfig)
            ' On any missing input, or an unpriced market, the result keeps its bounds but holds
            ' no values.
            If netpos Is Nothing OrElse marketinfo Is Nothing OrElse afcresults Is Nothing OrElse Not afcresults.SeedAFC.HasValue Then Return
            Dim pricer As New PositionPricer(marketinfo, undmarketinfo, config)
            If Not pricer.IsPriced Then Return

            ' qty is the net quantity as config counts it. rate turns price values into account
            ' currency.
            Dim qty As Integer = netpos.GetNet(config)
            Dim rate As Double = marketinfo.CurrencyRate
            Dim seed As Double = afcresults.SeedAFC.Value
            ' The seed is priced at its own volatility. Each step then repeats this at its own
            ' AFC, so a step equal to the seed shows zero change.
            Dim seedvalue As Double? = pricer.Value(seed, pricer.Volatility(seed))
            If Not seedvalue.HasValue Then Return
            Dim seedtheopl As Double = netpos.GetTheoreticalPL(TheoreticalProfitLossType.Total, seedvalue.Value, rate, config)

            ' Shock impact: the account's underlying and volatility changes, or the underlying's own.
            Dim undchange As Double = 0
            Dim volchange As Double = 0
            ' The underlying's contract settings are used when the override asks for the
            ' underlying bucket or when there is no account. They stay zero if the underlying is
            ' missing or empty. Otherwise the account's comparison changes are used, with a
            ' missing value taken as 0.
            If config.PEShockImpactOverrideType = AnalyzerFormConfig.ShockImpactType.UnderlyingBucket OrElse accountinfo Is Nothing Then
                If undmarketinfo IsNot Nothing AndAlso Not undmarketinfo.IsEmpty Then
                    undchange = undmarketinfo.uContract.UserData.PEShockImpactUnderlyingChangePercentage
                    volchange = undmarketinfo.uContract.UserData.PEShockImpactVolatility
                End If
            Else
                undchange = CDbl(accountinfo.ComparisonPCChangeUnderlying.GetValueOrDefault())
                volchange = CDbl(accountinfo.ComparisonPCChangeVolatility.GetValueOrDefault())
            End If

            ' A step with no "AFC" value, or whose value cannot be priced, is skipped and all its
            ' fields stay unset.
            For x As Integer = LowerBound To HigherBound
                Dim afc As Double? = Nothing
                If Not afcresults.TryGetValue("AFC", x, afc) Then Continue For
                Dim und As Double = afc.Value
                Dim vol As Double = pricer.Volatility(und)
                Dim value As Double? = pricer.Value(und, vol)
                If Not value.HasValue Then Continue For

                Dim theopl As Double = netpos.GetTheoreticalPL(TheoreticalProfitLossType.Total, value.Value, rate, config)
                SetValue("PriorDayInvTheoPL", x, netpos.GetTheoreticalPL(TheoreticalProfitLossType.PreviousDay, value.Value, rate, config))
                SetValue("TodaysInvTheoPL", x, netpos.GetTheoreticalPL(TheoreticalProfitLossType.CurrentDay, value.Value, rate, config))
                SetValue("TheoPL", x, theopl)
                ' For example, a seed theo P&L of 1000 and a step theo P&L of 1250 give a PLChange
                ' of 250.
                SetValue("PLChange", x, theopl - seedtheopl)
                ' For example, qty 2 at value 5.5 with rate 1.0 gives an equity of 11.
                SetValue("PositionEquity", x, qty * value.Value * rate)
                SetValue("PositionEquityChange", x, qty * (value.Value - seedvalue.Value) * rate)
                ' A missing expiry value counts as 0. At-expiration equity then becomes 0 and its
                ' change becomes -qty*seedvalue*rate.
                Dim expiryvalue As Double = pricer.ExpiryValue(und).GetValueOrDefault()
                SetValue("PositionEquityAtExpiration", x, qty * expiryvalue * rate)
                SetValue("PositionEquityChangeAtExpiration", x, qty * (expiryvalue - seedvalue.Value) * rate)
                ' Delta is scaled by DeltaWeight and not by rate, so it stays in contract units
                ' rather than cash.
                SetValue("Delta", x, qty * pricer.Greek(ModelOutputType.d, und, vol) * pricer.DeltaWeight)
                SetValue("ExpiryDelta", x, qty * pricer.ExpiryDelta(und) * pricer.DeltaWeight)

                ' Futures skip this branch, so none of the option fields are set for them.
                If pricer.IsOption Then
                    CalculateOption(pricer, qty, rate, x, und, vol, value.Value, seedvalue.Value, undchange, volchange)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Computes every option-only field for step x. It works from the same underlying,
        ''' volatility and value as the caller, and reports changes against this step's value or the
        ''' seed value.
        ''' </summary>
        Private Sub CalculateOption(ByVal pricer As PositionPricer, ByVal qty As Integer, ByVal rate As Double, ByVal x As Integer, ByVal und As Double,
                                    ByVal vol As Double, ByVal value As Double, ByVal seedvalue As Double, ByVal undchange As Double, ByVal volchange As Double)
            Dim m As MarketInfo = pricer.Market
            Dim config As AnalyzerFormConfig = pricer.Config
            Dim dw As Double = pricer.DeltaWeight
            Dim vw As Double = pricer.VegaWeight

            ' PE shock matrix: the same step valued at the shocked volatilities.
            Dim volup As Double = ReportBase.GetShockMatrixVolatility(config, pricer.Und.uContract, vol, ReportBase.VolShockUpDown.VolUp)
            Dim voldown As Double = ReportBase.GetShockMatrixVolatility(config, pricer.Und.uContract, vol, ReportBase.VolShockUpDown.VolDown)
            ' These are nullable. When either value is Nothing, the lifted arithmetic below gives
            ' Nothing and that field receives Nothing.
            Dim valueup As Double? = pricer.Value(und, volup)
            Dim valuedown As Double? = pricer.Value(und, voldown)
            SetValue("PositionEquityShockUp", x, qty * valueup * rate)
            SetValue("PositionEquityShockDown", x, qty * valuedown * rate)
            SetValue("PositionEquityShockUpChange", x, qty * (valueup - value) * rate)
            SetValue("PositionEquityShockDownChange", x, qty * (valuedown - value) * rate)
            SetValue("PositionEquitySlideAndShockUpChange", x, qty * (valueup - seedvalue) * rate)
            SetValue("PositionEquitySlideAndShockDownChange", x, qty * (valuedown - seedvalue) * rate)

            ' Shock impact: underlying and volatility moved together by their fractions.
            Dim undup As Double = und * (1 + undchange)
            Dim unddown As Double = und * (1 - undchange)
            SetValue("PEChangeShockImpactUndUpVolUp", x, qty * (pricer.Value(undup, vol * (1 + volchange)) - value) * rate)
            SetValue("PEChangeShockImpactUndUpVolDown", x, qty * (pricer.Value(undup, vol * (1 - volchange)) - value) * rate)
            SetValue("PEChangeShockImpactUndDownVolUp", x, qty * (pricer.Value(unddown, vol * (1 + volchange)) - value) * rate)
            SetValue("PEChangeShockImpactUndDownVolDown", x, qty * (pricer.Value(unddown, vol * (1 - volchange)) - value) * rate)

            Dim delta As Double? = pricer.Greek(ModelOutputType.d, und, vol)
            Dim vega As Double? = pricer.Greek(ModelOutputType.v, und, vol)
            ' Vega and theta are cash figures, scaled by rate and VegaWeight. Gamma and the
            ' interest-rate delta are scaled by DeltaWeight only.
            SetValue("Vega", x, qty * vega * rate * vw)
            SetValue("Gamma", x, qty * pricer.Greek(ModelOutputType.g, und, vol) * dw)
            SetValue("Theta", x, qty * pricer.Greek(ModelOutputType.t, und, vol) * rate * vw)
            SetValue("DeltaInterestRate", x, qty * pricer.Greek(ModelOutputType.dddi, und, vol) * dw)

            ' One day closer to expiry, one volatility point higher.
            Dim tomorrow As Double = Math.Max(pricer.TimeInYears - PositionPricer.OneDay, Modeling.TIMEINYEARSMIN)
            ' Each of these four fields is a difference: the greek shifted a day or a volatility
            ' point, minus the greek at this step.
            SetValue("DeltaTime", x, qty * (pricer.Greek(ModelOutputType.d, und, vol, tomorrow) - delta) * dw)
            SetValue("VegaTime", x, qty * (pricer.Greek(ModelOutputType.v, und, vol, tomorrow) - vega) * rate * vw)
            SetValue("DeltaVol", x, qty * (pricer.Greek(ModelOutputType.d, und, vol + PositionPricer.OneVolPoint) - delta) * dw)
            SetValue("VegaVol", x, qty * (pricer.Greek(ModelOutputType.v, und, vol + PositionPricer.OneVolPoint) - vega) * rate * vw)

            ' Option equivalents against the at-the-money strike.
            Dim atmstrike As Double? = Nothing
            Dim atmvol As Double? = Nothing
            ' atmstrike and atmvol are filled by reference. They may stay Nothing, and are passed
            ' to the model as they are.
            pricer.GetAtTheMoney(und, atmstrike, atmvol)
            Dim model As OptionsMath.Models.ModelBase = pricer.Profile.Series.Model
            ' OEV and OET are scaled by VegaWeight and OEG by DeltaWeight. None of them uses rate.
            SetValue("OEV", x, qty * model.GetOEV(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * vw)
            SetValue("OEG", x, qty * model.GetOEG(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * dw)
            SetValue("OET", x, qty * model.GetOET(und, m.StrikeCash, vol, atmstrike, atmvol, pricer.TimeInYears, pricer.Basis) * vw)

            ' Option counts: calls count upside and puts downside; above and below by strike.
            SetValue("NetOptionCount", x, qty)
            SetValue("NetOptionCountUpside", x, If(m.CallPut = OptionsMath.CallPutType.Call, qty, 0))
            SetValue("NetOptionCountDownside", x, If(m.CallPut = OptionsMath.CallPutType.Put, qty, 0))
            ' A strike exactly at the underlying counts as below, so every option falls in exactly
            ' one of the two.
            SetValue("NetOptionCountAboveUnderlying", x, If(m.StrikeCash.Value > und, qty, 0))
            SetValue("NetOptionCountBelowUnderlying", x, If(m.StrikeCash.Value <= und, qty, 0))

            ' Skew risk: volatility one point higher per 1% of the underlying away from it.
            Dim side As String = If(m.StrikeCash.Value > und, "Upside", "Downside")
            ' The interval is 1% of the underlying; for example, und 250 gives 2.5.
            Dim interval As Double = und * 0.01
            SetValue("SkewRiskCash" & side, x, qty * rate * model.GetSkewRiskForUpsideDownside(OptionsMath.Models.ModelBase.SkewRiskType.Dollars, und, m.CallPut, m.StrikeCash, vol, pricer.TimeInYears, pricer.Basis, interval, PositionPricer.OneVolPoint, und))
            SetValue("SkewRiskDelta" & side, x, qty * dw * model.GetSkewRiskForUpsideDownside(OptionsMath.Models.ModelBase.SkewRiskType.Delta, und, m.CallPut, m.StrikeCash, vol, pricer.TimeInYears, pricer.Basis, interval, PositionPricer.OneVolPoint, und))
            SetValue("SkewRiskVega" & side, x, qty * rate * vw * model.GetSkewRiskForUpsideDownside(OptionsMath.Models.ModelBase.SkewRiskType.Vega, und, m.CallPut, m.StrikeCash, vol, pricer.TimeInYears, pricer.Basis, interval, PositionPricer.OneVolPoint, und))
        End Sub

        ''' <summary>
        ''' Field-by-field sum over the same steps. An empty side (the seed of an Aggregate) gives the
        ''' other side's bounds.
        ''' </summary>
        Public Shared Function Sum(ByVal value1 As SlideResults, ByVal value2 As SlideResults) As SlideResults
            ' The bounds come from value1 when it has steps, otherwise from value2. The result
            ' always spans those bounds, whatever the other side's range.
            Dim bounds As SlideResults = If(value1 IsNot Nothing AndAlso value1.Length > 0, value1, value2)
            If bounds Is Nothing OrElse bounds.Length < 1 Then Return New SlideResults()
            Dim result As New SlideResults(bounds.LowerBound, bounds.Length)
            Try
                ' A Nothing side is replaced by an empty dictionary, so the sum equals the other
                ' side.
                result.SumAndApply(If(value1 Is Nothing, New Dictionary(Of String, Double?()), value1.ResultList),
                                   If(value2 Is Nothing, New Dictionary(Of String, Double?()), value2.ResultList))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>Cash fields show whole dollars, deltas two decimals, gamma four, counts none.</summary>
        Public Overrides Function TryGetFieldDisplayFormat(ByVal field As String, ByRef value As String) As Boolean
            ' Any field not listed here gets the whole-dollar cash format, and the function
            ' returns True for every field.
            Select Case field
                Case "Delta", "ExpiryDelta", "DeltaTime", "DeltaVol", "DeltaInterestRate", "OEG", "SkewRiskDeltaUpside", "SkewRiskDeltaDownside"
                    value = "{0:#,##0.00}"
                Case "Gamma"
                    value = "{0:#,##0.0000}"
                Case "NetOptionCount", "NetOptionCountUpside", "NetOptionCountDownside", "NetOptionCountAboveUnderlying", "NetOptionCountBelowUnderlying"
                    value = "{0:#,##0}"
                Case Else
                    ' For example, -1234.4 shows as "-$1,234", with the minus sign ahead of the
                    ' dollar sign.
                    value = "{0:$#,##0;-$#,##0}"
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Settlement cash of a market: the held (preliminary) settlement or the final one; Nothing
        ''' when the market or its settlement is missing.
        ''' </summary>
        Public Shared Function GetSettleCash(ByVal marketid As String, ByVal prelim As Boolean) As Double?
            ' Any exception is traced and gives Nothing, the same as a missing market or
            ' settlement.
            Try
                If String.IsNullOrEmpty(marketid) Then Return Nothing
                Dim market As Market = GlobalCore.Host.MarketData.Markets(marketid)
                If market Is Nothing Then Return Nothing
                Dim settlement As MarketSettlement = market.GetSettlement()
                If settlement Is Nothing Then Return Nothing
                ' prelim chooses HeldPrice; otherwise the settlement's Price is used.
                Dim p As Price? = If(prelim, settlement.HeldPrice, settlement.Price)
                If Not p.HasValue Then Return Nothing
                ' The price is converted to cash with the market's own rules before it is returned
                ' as a Double.
                Return CDbl(Price.ToCash(market, p.Value))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Dim theopl As Double? = Nothing
            Dim delta As Double? = Nothing
            ' Shows step 0 when the range holds it, else the first step. For example, -5..5 shows
            ' 0 and 1..10 shows 1.
            Dim index As Integer = If(LowerBound <= 0 AndAlso HigherBound >= 0, 0, LowerBound)
            TryGetValue("TheoPL", index, theopl)
            TryGetValue("Delta", index, delta)
            ' Missing values show as 0, and the count is the number of fields in ResultList.
            Return String.Format("SlideResults = TheoPL: {0} Delta: {1} Fields: {2}", theopl.GetValueOrDefault(), delta.GetValueOrDefault(), ResultList.Count)
        End Function
    End Class

End Namespace
