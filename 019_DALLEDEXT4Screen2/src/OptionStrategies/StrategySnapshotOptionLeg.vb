' Prices one option leg from its market's volatility profile. CalculateValues walks from the
' market to its expiry, the trade-series profile, the underlying market and the profile expiry,
' then derives an at-the-money underlying cash price. From there it evaluates theo, vega, theta,
' delta, gamma and the OE measures through the profile's volatility calculator and model. The
' series hedge type decides whether delta and gamma come from a direct model call or from an
' iterative method with bumped prices. Init runs the calculation once, and the base class runs it
' again whenever ratio, side, leg price or leg delta changes.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Util
Imports T4Definitions

Namespace OptionStrategies
    Friend Class StrategySnapshotOptionLeg : Inherits StrategySnapshotLegBase
        ''' <summary>
        ''' Option legs start with no leg price and an empty leg delta; this leg's calculation does
        ''' not read either input.
        ''' </summary>
        Public Sub New(market As Market, buysell As BuySell, ratio As Integer, futurespricescope As FuturesPriceCalculationScopeType)
            MyBase.New(market, buysell, ratio, futurespricescope, Nothing, "")
        End Sub

        ''' <summary>
        ''' Runs the first calculation; exceptions are traced rather than thrown.
        ''' </summary>
        Public Overrides Sub Init()
            Try
                CalculateValues()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides ReadOnly Property FutureOptionType As OptionsMath.FutureOptionType
            Get
                Return OptionsMath.FutureOptionType.Option
            End Get
        End Property

        Public Overrides ReadOnly Property IsFuture As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsOption As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub CalculateValues()
            ' Cleared first, so that any early exit or exception below leaves the leg reporting no
            ' results.
            mblnHasCalculatedResults = False

            Try
                Dim profile As VolatilityProfileBase = Nothing
                Dim underlyingmarket As Market = Nothing
                Dim profileExpiry As ContractExpiry = Nothing
                Dim strikegroup As ContractExpiryStrike = Nothing

                If Market IsNot Nothing Then
                    ' Expiry, profile, underlying market and profile expiry must each be found in
                    ' turn; if any is missing, the method ends without touching any output or the
                    ' disqualifying reason.
                    Dim mktexp = Market.Contract.Expiries(Market.ExpiryDate)
                    If mktexp IsNot Nothing Then
                        If Market.Contract.TradeSeries.TryGetProfile(Market.ExpiryDate, profile) Then
                            If profile.TryGetUnderlyingMarket(underlyingmarket) AndAlso profile.TryGetContractExpiry(profileExpiry) Then
                                ' The at-the-money price uses the ATM price method configured on
                                ' the underlying contract and this leg's futures price scope.
                                AtTheMoneyCash = modOptions.GetAtTheMoneyCash(underlyingmarket, profileExpiry.UnderlyingMarket.Contract.UserData.ATMPriceMethod, Me.FuturesPriceScope)
                                ' The strike group nearest the at-the-money price supplies a
                                ' reference strike, used alongside the leg's own strike in the OE
                                ' calculations.
                                strikegroup = profileExpiry.GetClosestStrikeGroup(AtTheMoneyCash)
                                If profile Is Nothing OrElse profile.IsEmpty Then
                                    LegDisqualifyingReason = DisqualifyingReason.NoTradeSeries
                                ElseIf profile.IsConfigured = False Then
                                    LegDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                Else
                                    ' Without an at-the-money price or a nearest strike group
                                    ' there is nothing to price against.
                                    If AtTheMoneyCash Is Nothing OrElse strikegroup Is Nothing Then
                                        LegDisqualifyingReason = DisqualifyingReason.NoFutures
                                    Else
                                        ' Reset model Values Nothing
                                        TheoPrice = Nothing
                                        ' These outputs are cleared before pricing, so a leg
                                        ' rejected by the volatility check below shows no theo or
                                        ' Greeks; CruxVol, VegaDollars, PremiumPrice, OEG, OEV and
                                        ' OET are not cleared here.
                                        Delta = Nothing
                                        WeightedDelta = Nothing

                                        Gamma = Nothing
                                        WeightedGamma = Nothing
                                        VegaPrice = Nothing
                                        WeightedVegaPrice = Nothing
                                        ThetaPrice = Nothing


                                        Dim ratioWeighting As Decimal = profile.Series.Contract.Details.Strike.ReferenceRatio

                                        Dim strikeCashCBOESurfix As Double? = strikegroup.StrikeCash
                                        ' Volatility at the reference strike, passed later
                                        ' together with that strike to the OE calculations.
                                        Dim vegaToCBOePlus As Double? = profile.VolCalc.GetVolatility(strikeCashCBOESurfix, AtTheMoneyCash)

                                        ' Volatility at the leg's own strike drives all theo and
                                        ' Greek calls below; TIY is only stored here.
                                        Volatility = profile.VolCalc.GetVolatility(StrikeCash, AtTheMoneyCash)
                                        TIY = profile.Model.GetTimeInYears(False)

                                        ' A volatility that is Nothing or at most 0.0001 skips
                                        ' pricing, leaving the cleared outputs Nothing and
                                        ' HasCalculatedResults False.
                                        If Volatility IsNot Nothing AndAlso Volatility > 0.0001 Then ' if IV is in verge of zero, we should not publish a price.
                                            LegDisqualifyingReason = DisqualifyingReason.None


                                            CruxVol = profile.VolCalc.GetCruxVolatility()


                                            Dim deltaWeigting = profile.Series.Contract.Underlying.UserData.DeltaWeighting
                                            Dim vegaWeigting = profile.Series.Contract.Underlying.UserData.VegaWeighting

                                            Dim vTheo = profile.Model.GetValue(ModelOutputType.Theo, CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, False)
                                            Dim vVega = profile.Model.GetValue(ModelOutputType.VegaDollars, CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, False)
                                            Dim vTheta = profile.Model.GetValue(ModelOutputType.ThetaDollars, CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, False)

                                            ' Premium scales the unit theo by the leg ratio, so a
                                            ' theo of 2.5 with ratio 3 gives 7.5 cash; the
                                            ' buy/sell side is not applied, and a Nothing theo
                                            ' gives a Nothing premium.
                                            Dim vPremiunPrice As Double? = vTheo * Me.Ratio
                                            ' If this product is Nothing, the GetValueOrDefault
                                            ' below turns it into a price of zero cash rather than
                                            ' Nothing.
                                            Dim vWeightedVegaPrice As Double? = vVega * vegaWeigting

                                            TheoPrice = Price.FromCash(Market, vTheo)
                                            VegaPrice = Price.FromCash(Market, vVega)
                                            WeightedVegaPrice = Price.FromCash(Market, vWeightedVegaPrice.GetValueOrDefault())
                                            VegaDollars = vVega
                                            ThetaPrice = Price.FromCash(Market, vTheta)
                                            PremiumPrice = Price.FromCash(Market, vPremiunPrice)

                                            ' Iterative hedging estimates delta and gamma from
                                            ' volatilities at underlying prices moved down and up;
                                            ' otherwise the model's direct delta and gamma are
                                            ' used.
                                            If profile.Series.Config.HedgeType = HedgeDeltaType.IterativeDelta Then
                                                ' Iterative approach...
                                                Dim iterativeDelta = profile.Series.Config.IterativeDeltaRun
                                                Dim theorysurfix As Price? = Nothing
                                                ' The bumped prices lie IterativeDeltaRun price
                                                ' increments of the underlying below and above the
                                                ' at-the-money price; a run of 2, for example, moves
                                                ' two increments each way.
                                                If underlyingmarket IsNot Nothing AndAlso AtTheMoneyCash IsNot Nothing Then
                                                    theorysurfix = Price.FromCash(underlyingmarket, AtTheMoneyCash)
                                                End If
                                                ' When theorysurfix is Nothing this branch assigns
                                                ' nothing, so Delta, Gamma and their weighted forms
                                                ' stay Nothing.
                                                If theorysurfix IsNot Nothing Then
                                                    Dim surfnNegative As Double? = Price.ToCash(Market.Underlying, theorysurfix.Value.AddIncrements(Market.Underlying, -iterativeDelta))
                                                    Dim surfnPositive As Double? = Price.ToCash(Market.Underlying, theorysurfix.Value.AddIncrements(Market.Underlying, iterativeDelta))
                                                    ' Volatilities at the leg strike feed delta and
                                                    ' gamma; the reference-strike volatilities below
                                                    ' feed only OEG.
                                                    Dim PlusVegaVTBase As Double? = profile.VolCalc.GetVolatility(StrikeCash, surfnNegative)
                                                    Dim PlusVegaVT As Double? = profile.VolCalc.GetVolatility(StrikeCash, surfnPositive)
                                                    Dim minusVegaVTBase As Double? = profile.VolCalc.GetVolatility(strikeCashCBOESurfix, surfnNegative)
                                                    Dim minusVegaVT As Double? = profile.VolCalc.GetVolatility(strikeCashCBOESurfix, surfnPositive)

                                                    Me.Delta = profile.Model.GetIterativeDelta(CallPut, StrikeCash, PlusVegaVTBase, PlusVegaVT, surfnNegative, surfnPositive, False)
                                                    Me.Gamma = profile.Model.GetIterativeGamma(CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, PlusVegaVTBase, PlusVegaVT, surfnNegative, surfnPositive, False)

                                                    Me.WeightedDelta = Me.Delta * deltaWeigting
                                                    ' In both branches, gamma is scaled by the delta
                                                    ' weighting, not the vega weighting.
                                                    Me.WeightedGamma = Me.Gamma * deltaWeigting

                                                    Me.OEG = profile.Model.GetOEG(AtTheMoneyCash, StrikeCash, Me.Volatility, strikeCashCBOESurfix, vegaToCBOePlus, PlusVegaVTBase, PlusVegaVT, surfnNegative, surfnPositive, minusVegaVTBase, minusVegaVT, False)
                                                End If
                                            Else
                                                Me.Delta = profile.Model.GetValue(ModelOutputType.Delta, CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, False)
                                                Me.Gamma = profile.Model.GetValue(ModelOutputType.Gamma, CallPut, AtTheMoneyCash, StrikeCash, Me.Volatility, False)

                                                Me.WeightedDelta = Me.Delta * deltaWeigting
                                                Me.WeightedGamma = Me.Gamma * deltaWeigting

                                                Me.OEG = profile.Model.GetOEG(AtTheMoneyCash, StrikeCash, Me.Volatility, strikeCashCBOESurfix, vegaToCBOePlus, False)
                                            End If

                                            ' OEV and OET take the same arguments whichever hedge
                                            ' branch ran.
                                            Me.OEV = profile.Model.GetOEV(AtTheMoneyCash, StrikeCash, Me.Volatility, strikeCashCBOESurfix, vegaToCBOePlus, False)
                                            Me.OET = profile.Model.GetOET(AtTheMoneyCash, StrikeCash, Me.Volatility, strikeCashCBOESurfix, vegaToCBOePlus, False)

                                            ' Set only after every output above is assigned, so
                                            ' True means this whole path finished without an
                                            ' exception.
                                            mblnHasCalculatedResults = True

                                        End If
                                    End If
                                End If
                            End If

                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions are traced and swallowed; outputs assigned before the failure remain,
                ' and HasCalculatedResults stays False.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class

End Namespace
