' Computes theoretical value and risk figures for one option leg of a strategy, from the
' volatility profile of the leg's expiry. Init starts a contract markets load with a callback, and
' only once the expiry and its profile are found does the callback initialise the dynamic data
' handler, run a first CalculateValues and raise Loaded. After that, each Changed event from the
' handler that reports a real change reruns CalculateValues. CalculateValues either records why
' the leg cannot be priced or fills the inherited price, volatility and Greek properties, and in
' both cases raises CalculationComplete. Dispose detaches and disposes the handler so no
' recalculation follows disposal.
Imports T4.api
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.OptionSheet

Namespace OptionStrategies
    Friend Class StrategyOptionLeg
        Inherits StrategyLegBase

        ''' <summary>
        ''' Holds the profile, ATM and subscription state this leg prices from; created with the
        ''' leg, initialised in Init's load callback and disposed in Dispose.
        ''' </summary>
        Private moDynamicDataHandler As New DynamicDataHandler


#Region " Private Functions "

        Public Sub New(ByVal market As APIPlus.Market, _
                       ByVal buysell As BuySell, _
                       ByVal ratio As Integer, _
                       ByVal futurespricescope As FuturesPriceCalculationScopeType)
            ' An option leg has no entered leg price or delta, so the base gets Nothing and an
            ' empty string for them.
            MyBase.New(market, buysell, ratio, futurespricescope, Nothing, "")
            ' Hooked up before Init, so any change raised once the handler is initialised reaches
            ' moDynamicDataHandler_Changed; Dispose removes it.
            AddHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
        End Sub

        Public Overrides Sub Init(ByVal timer As CalculationTimer)
            Try
                ' Cleared first so the leg reads as not loaded until the callback completes; if
                ' the expiry or its volatility profile is missing, it stays False and Loaded is
                ' never raised.
                Me.IsLoaded = False
                If Not Me.Market Is Nothing Then
                    Dim loader As APIPlus.ContractMarketsLoader = Nothing
                    ' The lambda runs when the loader reports the contract's markets, which may be
                    ' after Init returns, so the expiry and profile are looked up only at that
                    ' point.
                    loader = New APIPlus.ContractMarketsLoader(Me.Market.Contract, _
                            Sub(c)

                                Dim CED As APIPlus.ContractExpiry = Me.Market.Contract.Expiries(Me.Market.ExpiryDate)
                                If Not CED Is Nothing Then
                                    Dim VP As APIPlus.VolatilityProfileBase = Nothing
                                    If Me.Market.Contract.TradeSeries.TryGetProfile(Me.Market.ExpiryDate, VP) Then
                                        moDynamicDataHandler.Init(VP, Me.FuturesPriceScope, timer)
                                        ' Without a timer the handler is initialised but Subscribe
                                        ' is skipped, so values come only from the CalculateValues
                                        ' call below.
                                        If Not timer Is Nothing Then
                                            moDynamicDataHandler.Subscribe()
                                        End If
                                        ' Values are computed before IsLoaded is set and Loaded is
                                        ' raised, so listeners see a leg that is already
                                        ' calculated or disqualified.
                                        CalculateValues()
                                        Me.IsLoaded = True
                                        RaiseLoaded(Me, System.EventArgs.Empty)
                                    End If
                                End If
                                loader = Nothing
                            End Sub)
                    loader.Load()
                End If

            Catch ex As Exception
                ' Exceptions raised while setting up or starting the load are traced rather than
                ' rethrown.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#Region " IDisposable Support "
        ' IDisposable
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Guarded by disposedValue so a second call does nothing; the Changed handler also
            ' checks this flag to stop late recalculation.
            If Not Me.disposedValue Then
                If disposing Then
                    If Not moDynamicDataHandler Is Nothing Then
                        ' Unsubscribing before disposing means no Changed event raised from here
                        ' on reaches this leg.
                        RemoveHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
                        moDynamicDataHandler.Dispose()
                    End If
                End If
                Me.disposedValue = True
            End If
        End Sub
#End Region

        Public Overrides ReadOnly Property FutureOptionType() As OptionsMath.FutureOptionType
            Get
                Return OptionsMath.FutureOptionType.Option
            End Get
        End Property

        Public Overrides ReadOnly Property IsFuture() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsOption() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Recalculates only for events that report an actual change and only while the leg is not
        ''' disposed.
        ''' </summary>
        Private Sub moDynamicDataHandler_Changed(ByVal sender As Object, _
                                                 ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If Not Me.disposedValue Then
                If Not moDynamicDataHandler Is Nothing Then
                    If e.Changed Then
                        CalculateValues()
                    End If
                End If
            End If
        End Sub

#End Region


#Region " Public Functions "

        ''' <summary>
        ''' A chain of checks each sets LegDisqualifyingReason and stops pricing: no or empty
        ''' profile gives NoTradeSeries, an unconfigured profile gives ConfigureMonth, and a missing
        ''' ATM cash value or ATM strike group gives NoFutures. Only when all pass are the Greeks
        ''' cleared and recomputed, and HasCalculatedResults goes True only when the volatility at
        ''' the leg's strike is above 0.0001. CalculationComplete is raised whatever the outcome
        ''' unless an exception is thrown.
        ''' </summary>
        Public Overrides Sub CalculateValues()

            ' Reset first so any disqualification or exception leaves the leg marked as not
            ' calculated.
            mblnHasCalculatedResults = False
            Try
                Dim StrikeDED As APIPlus.ContractExpiryStrike = Nothing

                ' If the handler is Nothing, the negated AndAlso is True and OrElse
                ' short-circuits, so Profile.IsEmpty is never read on a missing handler or
                ' profile.
                If Not (Not moDynamicDataHandler Is Nothing AndAlso _
                   Not moDynamicDataHandler.Profile Is Nothing) OrElse _
                   moDynamicDataHandler.Profile.IsEmpty Then
                    LegDisqualifyingReason = DisqualifyingReason.NoTradeSeries

                ElseIf Not moDynamicDataHandler.Profile.IsConfigured Then
                    LegDisqualifyingReason = DisqualifyingReason.ConfigureMonth

                ElseIf moDynamicDataHandler Is Nothing OrElse _
                   Not moDynamicDataHandler.AtTheMoneyCash.HasValue OrElse _
                   Not moDynamicDataHandler.TryGetATMStrikeGroup(StrikeDED) Then
                    LegDisqualifyingReason = DisqualifyingReason.NoFutures

                Else
                    ' Cleared so a pass that fails the volatility test below leaves these as
                    ' Nothing rather than showing figures from an earlier pass.
                    TheoPrice = Nothing
                    Delta = Nothing
                    WeightedDelta = Nothing
                    Gamma = Nothing
                    WeightedGamma = Nothing
                    VegaPrice = Nothing
                    WeightedVegaPrice = Nothing
                    ThetaPrice = Nothing

                    AtTheMoneyCash = moDynamicDataHandler.AtTheMoneyCash


                    Dim strikeReferenceRatio As Decimal = CDec(moDynamicDataHandler.Profile.Series.Contract.Details.Strike.ReferenceRatio)
                    ' StrikeDED was filled by TryGetATMStrikeGroup in the check above, so this is
                    ' the strike cash of the ATM strike group, not this leg's own strike
                    ' (Me.StrikeCash).
                    Dim optionStrikeCash As Double? = StrikeDED.StrikeCash
                    ' Volatility at the ATM strike group's strike with the current ATM cash; used
                    ' only as an input to OEG, OEV and OET.
                    Dim callVolatilityByATM As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(optionStrikeCash, Me.AtTheMoneyCash)

                    Volatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(Me.StrikeCash, Me.AtTheMoneyCash)
                    TIY = moDynamicDataHandler.Profile.Model.GetTimeInYears(False)
                    DTE = moDynamicDataHandler.Profile.Model.GetTimeInDays(False)
                    ' A volatility of 0.0001 or less, or none, skips all pricing: the Greeks stay
                    ' Nothing, HasCalculatedResults stays False, and this pass does not change
                    ' LegDisqualifyingReason.
                    If Volatility.HasValue AndAlso Volatility.Value > 0.0001 Then
                        LegDisqualifyingReason = DisqualifyingReason.None
                        CruxVol = moDynamicDataHandler.Profile.VolCalc.GetCruxVolatility()

                        Dim deltaWeighting As Double = moDynamicDataHandler.Profile.Series.Contract.Underlying.UserData.DeltaWeighting
                        Dim vegaWeighting As Double = moDynamicDataHandler.Profile.Series.Contract.Underlying.UserData.VegaWeighting

                        Dim premiumValue As Double? = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.Premium, Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, False)
                        Dim vegaValue As Double? = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.Vega, Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, False)
                        Dim thetaValue As Double? = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.Theta, Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, False)

                        ' Only the premium is scaled by the leg ratio: with a premium of 2.5 cash
                        ' and Ratio 3, TheoPrice is built from 2.5 while PremiumPrice is built
                        ' from 7.5.
                        Dim premiumCash As Double? = premiumValue * Me.Ratio
                        Dim weightedVegaCash As Double? = vegaValue * vegaWeighting

                        ' A model output of Nothing becomes 0 through GetValueOrDefault, so these
                        ' prices are then built from 0 cash rather than left Nothing.
                        TheoPrice = Price.FromCash(Me.Market, premiumValue.GetValueOrDefault())
                        VegaPrice = Price.FromCash(Me.Market, vegaValue.GetValueOrDefault())
                        WeightedVegaPrice = Price.FromCash(Me.Market, weightedVegaCash.GetValueOrDefault())
                        ' VegaDollars keeps the raw nullable vega cash, unlike VegaPrice.
                        VegaDollars = vegaValue
                        ThetaPrice = Price.FromCash(Me.Market, thetaValue.GetValueOrDefault())
                        PremiumPrice = Price.FromCash(Me.Market, premiumCash.GetValueOrDefault())

                        ' Iterative delta reprices with the underlying shifted each way, each side
                        ' using its own volatility. If no ATM price is found, Delta, Gamma,
                        ' WeightedDelta and WeightedGamma stay Nothing, OEG keeps its earlier value,
                        ' and the pass still counts as calculated.
                        If moDynamicDataHandler.Profile.Series.Config.HedgeType = HedgeDeltaType.Iterative Then
                            Dim iterativeDeltaRun As Integer = moDynamicDataHandler.Profile.Series.Config.IterativeDeltaRun
                            Dim atmP As Price? = Nothing
                            If moDynamicDataHandler.TryGetATMPrice(atmP) Then
                                ' Shifts the ATM price down and up by IterativeDeltaRun price
                                ' increments of the underlying, then converts each back to cash;
                                ' for example, a run of 2 around an ATM of 100.00 with a 0.25
                                ' increment gives 99.50 and 100.50.
                                Dim atmLess As Double? = CDbl(Price.ToCash(Me.Market.Underlying, atmP.GetValueOrDefault().AddIncrements(Me.Market.Underlying, -iterativeDeltaRun)))
                                Dim atmPlus As Double? = CDbl(Price.ToCash(Me.Market.Underlying, atmP.GetValueOrDefault().AddIncrements(Me.Market.Underlying, iterativeDeltaRun)))
                                ' Two pairs of volatilities are taken at the shifted prices: this
                                ' pair at the leg's own strike drives Delta, Gamma and OEG, while
                                ' volatilityLess and volatilityPlus at the ATM strike group's
                                ' strike feed only OEG.
                                Dim callVolatilityAtmLess As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(Me.StrikeCash, atmLess)
                                Dim callVolatilityAtmPlus As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(Me.StrikeCash, atmPlus)
                                Dim volatilityLess As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(optionStrikeCash, atmLess)
                                Dim volatilityPlus As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(optionStrikeCash, atmPlus)

                                Delta = moDynamicDataHandler.Profile.Model.GetIterativeDelta(Me.CallPut, Me.StrikeCash, callVolatilityAtmLess, callVolatilityAtmPlus, atmLess, atmPlus, False)
                                Gamma = moDynamicDataHandler.Profile.Model.GetIterativeGamma(Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, callVolatilityAtmLess, callVolatilityAtmPlus, atmLess, atmPlus, False)

                                WeightedDelta = Delta * deltaWeighting
                                ' Gamma is weighted with the delta weighting, not the vega
                                ' weighting.
                                WeightedGamma = Gamma * deltaWeighting
                                OEG = moDynamicDataHandler.Profile.Model.GetOEG(Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, optionStrikeCash, callVolatilityByATM, callVolatilityAtmLess, callVolatilityAtmPlus, atmLess, atmPlus, volatilityLess, volatilityPlus, False)
                            End If
                        Else
                            ' Non-iterative hedging uses the model's own Delta and Gamma at the
                            ' current ATM cash and volatility, with a shorter GetOEG overload that
                            ' takes no shifted inputs.
                            Dim DeltaValue As Double? = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.Delta, Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, False)
                            Dim GammaValue As Double? = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.Gamma, Me.CallPut, Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, False)

                            Delta = DeltaValue
                            Gamma = GammaValue

                            WeightedDelta = Delta * deltaWeighting
                            WeightedGamma = Gamma * deltaWeighting
                            OEG = moDynamicDataHandler.Profile.Model.GetOEG(Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, optionStrikeCash, callVolatilityByATM, False)
                        End If

                        ' OEV and OET are computed the same way for both hedge types.
                        OEV = moDynamicDataHandler.Profile.Model.GetOEV(Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, optionStrikeCash, callVolatilityByATM, False)
                        OET = moDynamicDataHandler.Profile.Model.GetOET(Me.AtTheMoneyCash, Me.StrikeCash, Me.Volatility, optionStrikeCash, callVolatilityByATM, False)
                        mblnHasCalculatedResults = True
                    End If
                End If

                ' Raised for disqualified, below-threshold and fully calculated passes alike,
                ' carrying the leg's current volatility, strike, ATM cash and time to expiry.
                RaiseCalculationComplete(Me, New StrategyLegCalculationEventArgs(Me.CallPut, Me.Volatility, StrikeCash, AtTheMoneyCash, TIY))

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Produces a copy with the same market, side, ratio and price scope but none of the
        ''' calculated values; the copy has no results until its Init runs. On failure the ByRef
        ''' argument is left as passed.
        ''' </summary>
        Public Overrides Sub CopyForSortingToCMEStandards(ByRef strategyleg As StrategyLegBase)
            Try
                strategyleg = New StrategyOptionLeg(Me.Market, Me.BuySell, Me.Ratio, Me.FuturesPriceScope)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class
End Namespace
