' Builds per-interval margin scenario values for one position and stores each as a named series in
' the ResultsBase container through SetValue, keyed by interval index. CreateMarginResults sizes
' an instance from the slide intervals and runs Calculate. For futures, Calculate writes fixed
' fractions of quantity times the underlying maintenance margin; for options, it writes the change
' in model value, times quantity, under shifted underlying prices and scanned volatilities. Update
' then reads those names back and reduces each family (plain, UVS, LVS) to one maintenance and one
' initial margin per interval, adding a spread charge taken from delta results. Sum adds two
' results and ToString reports the centre interval; exceptions are traced and swallowed, so a
' partly filled result can still be returned.
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Models
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Namespace Portfolio.Reports
    ''' <summary>
    ''' Every value is keyed by a scenario name and an interval index between LowerBound and
    ''' HigherBound. The names Calculate writes are the same strings Update reads, so renaming one
    ''' side without the other silently drops that scenario from the margin minimum.
    ''' </summary>
    Friend Class MarginResults
        Inherits ResultsBase

        Protected Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sizes the result to a given interval range. CreateMarginResults and Sum pass in the
        ''' bounds of their inputs so that interval indices line up across results that are later
        ''' combined.
        ''' </summary>
        Public Sub New(ByVal lowerbound As Integer, ByVal length As Integer)
            MyBase.New(lowerbound, length)
        End Sub

        ''' <summary>
        ''' Sizes the result like slideintervals, then fills it. slideintervals is dereferenced
        ''' before the Try, so a Nothing argument throws to the caller instead of being traced.
        ''' Calculate has its own handler, so a failure part way through returns a result holding
        ''' whatever values were written before it.
        ''' </summary>
        Public Shared Function CreateMarginResults(slideintervals As SlideIntervalResults, ByVal netpos As NetPositionInfo, ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo, ByVal afcresults As AFCResults, ByVal config As Config.AnalyzerFormConfig) As MarginResults
            Dim result As New MarginResults(slideintervals.LowerBound, slideintervals.Length)
            Try
                ' Calculate takes marketinfo and undmarketinfo before netpos, unlike this factory.
                ' The arguments are matched by position, so keep both signatures aligned when
                ' editing either one.
                result.Calculate(slideintervals, marketinfo, undmarketinfo, netpos, afcresults, config)

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Writes the scenario series for every interval that has both a slide value and an AFC
        ''' value. Futures use a linear share of the underlying maintenance margin. Options reprice
        ''' through the volatility profile's model value group, which runs on a different path.
        ''' Which families are written depends on the view's margin flags.
        ''' </summary>
        Private Sub Calculate(slideintervals As SlideIntervalResults, ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo, ByVal netpos As NetPositionInfo, ByVal afcresults As AFCResults, ByVal config As Config.AnalyzerFormConfig)
            Try
                ' Threshold for the option branch: it only runs when the market time in years is
                ' at least zero.
                Dim tiyMargin As Double = 0.0

                ' Only these three inputs are checked. When any of them is Nothing, no value is
                ' written and every later read in Update finds no scenarios.
                If slideintervals IsNot Nothing AndAlso
                    marketinfo IsNot Nothing _
                        AndAlso netpos IsNot Nothing Then

                    ' Signed net quantity under the current config. Its sign carries into every
                    ' scenario value, so a short position turns the up-move values negative and
                    ' the down-move values positive.
                    Dim qty As Integer = netpos.GetNet(config)
                    ' The view is looked up from the shared settings by the slide config's view
                    ' ID. Its four Show flags decide which scenario families are produced below.
                    Dim view As Config.ViewConfig = SharedSettingsHost.Instance.PortfolioViews.GetView(slideintervals.Config.ViewID)

                    Dim contract As APIPlus.Contract = GlobalCore.Host.MarketData.GetContract(marketinfo.ExchangeID, marketinfo.ContractID)
                    ' Shares of the margin move used by the 33 and 66 scenarios. The third
                    ' constant, 0.33, scales the 3x scenarios. For futures, 3 × 0.33 makes the 3x
                    ' value 0.99 of the full margin.
                    Dim marginpercentmultiplier As Double = 0.333333
                    Dim marginpercentmultipliermult2 As Double = 0.666666
                    Dim marginpercentmultipliermult3 As Double = 0.33

                    ' The futures path uses the slide and AFC values only as presence tests. The
                    ' written amounts depend only on qty and the underlying maintenance margin, so
                    ' every present interval gets the same numbers.
                    If marketinfo.FutureOption = FutureOptionType.Future Then
                        For x As Integer = slideintervals.LowerBound To slideintervals.HigherBound
                            Dim slideinterval As Double? = Nothing
                            If slideintervals.TryGetValue(x, slideinterval) Then
                                Dim vogmargin As Double? = qty * slideinterval
                                Dim afcresult As Double?
                                ' An interval with no AFC value is skipped, so its scenario names
                                ' stay unset for Update.
                                If afcresults.TryGetValue("AFC", x, afcresult) Then

                                    If Not undmarketinfo.IsEmpty Then
                                        Dim undMaintMargin As Double? = undmarketinfo.uMaintMargin
                                        If undMaintMargin.HasValue Then
                                            Dim margin As Double?
                                            ' Worked example: qty 2 with uMaintMargin 1000 gives
                                            ' margin 2000. The 33 scenarios get ±666.666, the 66
                                            ' scenarios ±1333.332, the full scenarios ±2000, and
                                            ' the 3x scenarios 2000 × 0.33 × 3 = ±1980.
                                            If view.ShowSlideMaintenanceMargin OrElse view.ShowSlideInitialMargin Then
                                                'Get the margins based on the typical moves.
                                                margin = qty * undMaintMargin
                                                ' Up moves are positive and down moves are negative.
                                                ' The VolUp and VolDown variants are equal because
                                                ' this path has no volatility input.
                                                SetValue("MMargin33CashUpVolUp", x, margin * marginpercentmultiplier)
                                                SetValue("MMargin33CashDownVolUp", x, margin * -marginpercentmultiplier)
                                                SetValue("MMargin33CashUpVolDown", x, margin * marginpercentmultiplier)
                                                SetValue("MMargin33CashDownVolDown", x, margin * -marginpercentmultiplier)
                                                SetValue("MMargin66CashUpVolUp", x, margin * marginpercentmultipliermult2)
                                                SetValue("MMargin66CashDownVolUp", x, margin * -marginpercentmultipliermult2)
                                                SetValue("MMargin66CashUpVolDown", x, margin * marginpercentmultipliermult2)
                                                SetValue("MMargin66CashDownVolDown", x, margin * -marginpercentmultipliermult2)
                                                SetValue("MMarginCashUpVolDown", x, margin)
                                                SetValue("MMarginCashDownVolDown", x, margin * -1)
                                                SetValue("MMarginCashUpVolUp", x, margin)
                                                SetValue("MMarginCashDownVolUp", x, margin * -1)
                                                ' The ×3 is applied after the 0.33 share, mirroring
                                                ' the option path where a triple move is scaled by
                                                ' 0.33.
                                                SetValue("MMargin3xCashUpVolUnchg", x, (margin * marginpercentmultipliermult3) * 3)
                                                SetValue("MMargin3xCashDownVolUnchg", x, (margin * marginpercentmultipliermult3) * -3)
                                            End If

                                            ' The UVS and LVS families get exactly the plain
                                            ' values here. There is no ±10% price offset on the
                                            ' futures path, unlike the option path.
                                            If view.ShowSlideMaintenanceMarginVarianceScan OrElse view.ShowSlideInitialMarginVarianceScan Then
                                                'Get the margins based on the typical moves.
                                                margin = qty * undMaintMargin
                                                SetValue("UVSMMargin33CashUpVolUp", x, margin * marginpercentmultiplier)
                                                SetValue("UVSMMargin33CashDownVolUp", x, margin * -marginpercentmultiplier)
                                                SetValue("UVSMMargin33CashUpVolDown", x, margin * marginpercentmultiplier)
                                                SetValue("UVSMMargin33CashDownVolDown", x, margin * -marginpercentmultiplier)
                                                SetValue("UVSMMargin66CashUpVolUp", x, margin * marginpercentmultipliermult2)
                                                SetValue("UVSMMargin66CashDownVolUp", x, margin * -marginpercentmultipliermult2)
                                                SetValue("UVSMMargin66CashUpVolDown", x, margin * marginpercentmultipliermult2)
                                                SetValue("UVSMMargin66CashDownVolDown", x, margin * -marginpercentmultipliermult2)
                                                SetValue("UVSMMarginCashUpVolDown", x, margin)
                                                SetValue("UVSMMarginCashDownVolDown", x, margin * -1)
                                                SetValue("UVSMMarginCashUpVolUp", x, margin)
                                                SetValue("UVSMMarginCashDownVolUp", x, margin * -1)
                                                SetValue("UVSMMargin3xCashUpVolUnchg", x, (margin * marginpercentmultipliermult3) * 3)
                                                SetValue("UVSMMargin3xCashDownVolUnchg", x, (margin * marginpercentmultipliermult3) * -3)
                                                SetValue("LVSMMargin33CashUpVolUp", x, margin * marginpercentmultiplier)
                                                SetValue("LVSMMargin33CashDownVolUp", x, margin * -marginpercentmultiplier)
                                                SetValue("LVSMMargin33CashUpVolDown", x, margin * marginpercentmultiplier)
                                                SetValue("LVSMMargin33CashDownVolDown", x, margin * -marginpercentmultiplier)
                                                SetValue("LVSMMargin66CashUpVolUp", x, margin * marginpercentmultipliermult2)
                                                SetValue("LVSMMargin66CashDownVolUp", x, margin * -marginpercentmultipliermult2)
                                                SetValue("LVSMMargin66CashUpVolDown", x, margin * marginpercentmultipliermult2)
                                                SetValue("LVSMMargin66CashDownVolDown", x, margin * -marginpercentmultipliermult2)
                                                SetValue("LVSMMarginCashUpVolDown", x, margin)
                                                SetValue("LVSMMarginCashDownVolDown", x, margin * -1)
                                                SetValue("LVSMMarginCashUpVolUp", x, margin)
                                                SetValue("LVSMMarginCashDownVolUp", x, margin * -1)
                                                SetValue("LVSMMargin3xCashUpVolUnchg", x, (margin * marginpercentmultipliermult3) * 3)
                                                SetValue("LVSMMargin3xCashDownVolUnchg", x, (margin * marginpercentmultipliermult3) * -3)
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Option path: each scenario is qty × (model value after a price and
                        ' volatility change − a reference model value).
                        Dim volatilityProfile As APIPlus.VolatilityProfileBase = Nothing

                        ' If no analysis profile is found for the market, nothing is written for
                        ' this position.
                        If ReportBase.TryGetAnalysisProfile(marketinfo.Market, config, volatilityProfile) = True Then
                            Dim undbasis As Decimal

                            ' Cash value of one minimum price increment of the underlying, passed
                            ' to the model value group.
                            undbasis = Price.ToCash(undmarketinfo.uConvDef, undmarketinfo.uConvDef.MinPriceIncrement)

                            ' Time in years to expiry for the market, using the series' own
                            ' days-to-expiry calculation type.
                            Dim mktiy As Double = ReportBase.GetMarketTIY(marketinfo.Market, config, volatilityProfile.Series.Config.DTECalcType)

                            If mktiy >= tiyMargin Then

                                For x As Integer = slideintervals.LowerBound To slideintervals.HigherBound

                                    Dim slideinterval As Double? = Nothing
                                    If slideintervals.TryGetValue(x, slideinterval) Then

                                        Dim afcresult As Double?
                                        If afcresults.TryGetValue("AFC", x, afcresult) Then

                                            ' Despite its name, bid holds a volatility: the curve
                                            ' volatility at this strike for the AFC underlying
                                            ' value, adjusted by the what-if settings of the slide
                                            ' config. It is the base volatility for every
                                            ' repricing below.
                                            Dim bid As Double = ReportBase.GetVolAdjustedForWhatIf(volatilityProfile.VolCalc.GetVolatility(marketinfo.StrikeCash, afcresult), slideintervals.Config)
                                            Dim spotopricecash As Double? = volatilityProfile.Model.GetClosestStrikeCash(afcresult)

                                            ' Value group of the SOM model for this option's
                                            ' call/put and strike at mktiy. GetValue(underlying,
                                            ' volatility) reprices the option at any underlying
                                            ' value and volatility.
                                            Dim snp_vog As ModelBase.ValueGroup = volatilityProfile.Series.Model.GetValueGroup(ModelOutputType.SOM, marketinfo.CallPut, marketinfo.StrikeCash, mktiy, undbasis)

                                            ' Reference value at the current AFC underlying and
                                            ' base volatility. Every plain-family scenario is
                                            ' measured against this.
                                            Dim marketvalue As Double? = snp_vog.GetValue(afcresult, bid)

                                            If marketinfo IsNot Nothing Then
                                                Dim maintMrgn As Double? = undmarketinfo.uMaintMargin
                                                Dim spot As Double? = undmarketinfo.uSOMCash
                                                Dim slidedte As Double? = mktiy - (1.0 / 365.0)
                                                ' Scanned-up and scanned-down volatilities derived
                                                ' from bid. They feed every VolUp and VolDown
                                                ' scenario respectively.
                                                Dim undbid As Double? = GetUndVolScanVolatilityUp(undmarketinfo, bid)
                                                Dim undask As Double? = GetUndVolScanVolatilityDown(undmarketinfo, bid)

                                                ' All five values must be present. A missing
                                                ' maintenance margin or SOM cash value for the
                                                ' underlying skips the interval entirely.
                                                If (maintMrgn.HasValue AndAlso spot.HasValue AndAlso
                                                    slidedte.HasValue AndAlso undbid.HasValue AndAlso
                                                    undask.HasValue) Then
                                                    If (view.ShowSlideMaintenanceMargin OrElse view.ShowSlideInitialMargin OrElse
                                                         view.ShowSlideMaintenanceMarginVarianceScan OrElse view.ShowSlideInitialMarginVarianceScan) _
                                                        AndAlso slidedte.HasValue Then

                                                        ' Short-option floor: qty × the underlying SOM cash
                                                        ' value, written unchanged to all three families.
                                                        ' For example, qty −3 with spot 45.5 gives −136.5,
                                                        ' which then competes in Update's minimum like any
                                                        ' scenario.
                                                        Dim margin As Double? = qty * spot

                                                        SetValue("MMarginShortOptionMinimum", x, margin)
                                                        SetValue("UVSMMarginShortOptionMinimum", x, margin)
                                                        SetValue("LVSMMarginShortOptionMinimum", x, margin)

                                                        If view.ShowSlideMaintenanceMargin OrElse view.ShowSlideInitialMargin Then
                                                            ' Price moves are fractions of the per-unit
                                                            ' underlying maintenance margin, added to the AFC
                                                            ' underlying value. v3 is the full margin and v3x is
                                                            ' three times it. For example, maintMrgn 1.2 gives
                                                            ' v33 0.3999996, v66 0.7999992, v3 1.2 and v3x 3.6.
                                                            Dim v33 As Double = (maintMrgn * marginpercentmultiplier).Value
                                                            Dim v33n As Double = -v33
                                                            Dim v66 As Double = (maintMrgn * marginpercentmultipliermult2).Value
                                                            Dim v66n As Double = -v66
                                                            Dim v3 As Double = maintMrgn.Value
                                                            Dim v3n As Double = -v3
                                                            Dim v3x As Double = (maintMrgn * 3).Value
                                                            Dim v3xn As Double = -v3x

                                                            ' These scenarios change only the volatility: the
                                                            ' underlying stays at the AFC value.
                                                            SetValue("MMarginCashUnchgVolUp", x, (qty * (snp_vog.GetValue(afcresult, undbid) - marketvalue)))
                                                            SetValue("MMarginCashUnchgVolDown", x, (qty * (snp_vog.GetValue(afcresult, undask) - marketvalue)))

                                                            'Get the margins based on the typical moves.

                                                            SetValue("MMargin33CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + v33, undbid) - marketvalue)))
                                                            SetValue("MMargin33CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + v33, undask) - marketvalue)))

                                                            SetValue("MMargin33CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + v33n, undbid) - marketvalue)))
                                                            SetValue("MMargin33CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + v33n, undask) - marketvalue)))

                                                            SetValue("MMargin66CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + v66, undbid) - marketvalue)))
                                                            SetValue("MMargin66CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + v66, undask) - marketvalue)))

                                                            SetValue("MMargin66CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + v66n, undbid) - marketvalue)))
                                                            SetValue("MMargin66CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + v66n, undask) - marketvalue)))

                                                            SetValue("MMarginCashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + v3, undbid) - marketvalue)))
                                                            SetValue("MMarginCashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + v3, undask) - marketvalue)))
                                                            SetValue("MMarginCashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + v3n, undbid) - marketvalue)))
                                                            SetValue("MMarginCashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + v3n, undask) - marketvalue)))

                                                            ' The 3x moves reprice at the base volatility and
                                                            ' only 0.33 of the resulting change counts. For
                                                            ' example, a change of −900 with qty 1 records −297.
                                                            SetValue("MMargin3xCashUpVolUnchg", x, (qty * (snp_vog.GetValue(afcresult + v3x, bid) - marketvalue)) * marginpercentmultipliermult3)
                                                            SetValue("MMargin3xCashDownVolUnchg", x, (qty * (snp_vog.GetValue(afcresult + v3xn, bid) - marketvalue)) * marginpercentmultipliermult3)
                                                        End If

                                                        ' Variance-scan families shift the underlying by 10%
                                                        ' of the maintenance margin: up for UVS, down for
                                                        ' LVS. They run the same grid from that shifted
                                                        ' point and measure against the value at the shifted
                                                        ' price and base volatility, not against
                                                        ' marketvalue.
                                                        If view.ShowSlideMaintenanceMarginVarianceScan OrElse view.ShowSlideInitialMarginVarianceScan Then
                                                            Dim vc33 As Double = (maintMrgn * marginpercentmultiplier).Value
                                                            Dim vc33n As Double = -vc33
                                                            Dim vc66 As Double = (maintMrgn * marginpercentmultipliermult2).Value
                                                            Dim vc66n As Double = -vc66
                                                            Dim vc100 As Double = maintMrgn.Value
                                                            Dim vc100n As Double = -vc100
                                                            Dim vc3x As Double = (maintMrgn * 3).Value
                                                            Dim vc3xn As Double = -vc3x

                                                            ' For example, maintMrgn 1.2 gives vsc10 0.12, so
                                                            ' the UVS 33 up-move prices at afcresult + 0.12 +
                                                            ' 0.3999996.
                                                            Dim vsc10 As Double = (maintMrgn * 0.1).Value
                                                            ' Reference for every UVS scenario: the value at the
                                                            ' upward-shifted underlying with unchanged
                                                            ' volatility.
                                                            Dim bid_vsc10 As Double? = snp_vog.GetValue(afcresult + vsc10, bid)

                                                            SetValue("UVSMMarginCashUnchgVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMarginCashUnchgVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10, undask) - bid_vsc10)))

                                                            SetValue("UVSMMargin33CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc33, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMargin33CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc33, undask) - bid_vsc10)))

                                                            SetValue("UVSMMargin33CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc33n, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMargin33CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc33n, undask) - bid_vsc10)))

                                                            SetValue("UVSMMargin66CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc66, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMargin66CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc66, undask) - bid_vsc10)))

                                                            SetValue("UVSMMargin66CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc66n, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMargin66CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc66n, undask) - bid_vsc10)))


                                                            SetValue("UVSMMarginCashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc100, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMarginCashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc100, undask) - bid_vsc10)))

                                                            SetValue("UVSMMarginCashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc100n, undbid) - bid_vsc10)))
                                                            SetValue("UVSMMarginCashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc100n, undask) - bid_vsc10)))

                                                            SetValue("UVSMMargin3xCashUpVolUnchg", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc3x, bid) - bid_vsc10)) * marginpercentmultipliermult3)
                                                            SetValue("UVSMMargin3xCashDownVolUnchg", x, (qty * (snp_vog.GetValue(afcresult + vsc10 + vc3xn, bid) - bid_vsc10)) * marginpercentmultipliermult3)

                                                            ' Reference for the LVS scenarios, built the same
                                                            ' way from the downward-shifted underlying.
                                                            Dim ask_vsc10 As Double? = snp_vog.GetValue(afcresult - vsc10, bid)

                                                            SetValue("LVSMMarginCashUnchgVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMarginCashUnchgVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10, undask) - ask_vsc10)))

                                                            SetValue("LVSMMargin33CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc33, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMargin33CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc33, undask) - ask_vsc10)))

                                                            SetValue("LVSMMargin33CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc33n, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMargin33CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc33n, undask) - ask_vsc10)))

                                                            SetValue("LVSMMargin66CashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc66, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMargin66CashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc66, undask) - ask_vsc10)))

                                                            SetValue("LVSMMargin66CashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc66n, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMargin66CashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc66n, undask) - ask_vsc10)))


                                                            SetValue("LVSMMarginCashUpVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc100, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMarginCashUpVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc100, undask) - ask_vsc10)))

                                                            SetValue("LVSMMarginCashDownVolUp", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc100n, undbid) - ask_vsc10)))
                                                            SetValue("LVSMMarginCashDownVolDown", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc100n, undask) - ask_vsc10)))

                                                            SetValue("LVSMMargin3xCashUpVolUnchg", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc3x, bid) - ask_vsc10)) * marginpercentmultipliermult3)
                                                            SetValue("LVSMMargin3xCashDownVolUnchg", x, (qty * (snp_vog.GetValue(afcresult - vsc10 + vc3xn, bid) - ask_vsc10)) * marginpercentmultipliermult3)
                                                        End If

                                                    End If
                                                End If
                                            End If

                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Values written before an exception remain in the result, so a failure can leave
                ' some scenarios set and others missing for an interval.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        ''' <summary>
        ''' Bounds come from value1 alone. How the two result lists are paired and added is up to
        ''' SumAndApply.
        ''' </summary>
        Public Shared Function Sum(ByVal value1 As MarginResults, ByVal value2 As MarginResults) As MarginResults
            Dim result As New MarginResults(value1.LowerBound, value1.Length)
            Try
                result.SumAndApply(value1.ResultList, value2.ResultList)

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Reduces each family's scenarios to one margin per interval and writes twelve totals back
        ''' into this same instance. It needs Calculate's series to be present, and it reads the
        ''' "Spreads" series from deltaresults for the spread charge.
        ''' </summary>
        Public Function Update(deltaresults As DeltaResults, mainttoinitialpercent As Double, spreadcharge As Double) As MarginResults
            Try
                Dim interval As Integer
                ' One list is reused for the three families and cleared before each, so each
                ' minimum sees only its own seventeen values.
                Dim list As New List(Of Double?)
                Dim m As Double?
                Dim im As Double?
                Dim mu As Double?
                Dim imu As Double?
                Dim ml As Double?
                Dim iml As Double?
                Dim value As Double?
                Dim spreadprc As Double?
                Dim spreadcharge2 As Double
                For interval = Me.LowerBound To Me.HigherBound
                    list.Clear()
                    TryGetValue("MMarginShortOptionMinimum", interval, value) : list.Add(value)
                    TryGetValue("MMargin33CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMargin33CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMargin66CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMargin66CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMargin3xCashUpVolUnchg", interval, value) : list.Add(value)
                    TryGetValue("MMargin3xCashDownVolUnchg", interval, value) : list.Add(value)
                    TryGetValue("MMargin33CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMargin33CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMargin66CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMargin66CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashUnchgVolUp", interval, value) : list.Add(value)
                    TryGetValue("MMarginCashUnchgVolDown", interval, value) : list.Add(value)
                    ' LINQ Min over nullable doubles ignores Nothing entries and yields Nothing
                    ' when every entry is Nothing. The worst (smallest) scenario is then made
                    ' positive: {−500, 200, −1200} gives 1200. If every value is positive, the
                    ' smallest one is used, so {300, 500} gives 300.
                    m = list.Min
                    If m.HasValue Then m = Math.Abs(m.Value)
                    ' Nullable arithmetic keeps Nothing as Nothing. Otherwise, for example, 1200 ×
                    ' 1.1 gives an initial margin of 1320.
                    im = m * mainttoinitialpercent
                    SetValue("MaintenanceMarginNoSpreadCharge", interval, m)
                    SetValue("InitialMarginNoSpreadCharge", interval, im)

                    list.Clear()
                    TryGetValue("UVSMMarginShortOptionMinimum", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin33CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin33CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin66CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin66CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin3xCashUpVolUnchg", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin3xCashDownVolUnchg", interval, value) : list.Add(value)

                    TryGetValue("UVSMMargin33CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin33CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin66CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMargin66CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashUnchgVolUp", interval, value) : list.Add(value)
                    TryGetValue("UVSMMarginCashUnchgVolDown", interval, value) : list.Add(value)
                    ' Same reduction for the upward variance-scan family.
                    mu = list.Min
                    If mu.HasValue Then mu = Math.Abs(mu.Value)
                    imu = mu * mainttoinitialpercent
                    SetValue("MaintenanceMarginUVSNoSpreadCharge", interval, mu)
                    SetValue("InitialMarginUVSNoSpreadCharge", interval, imu)

                    list.Clear()
                    TryGetValue("LVSMMarginShortOptionMinimum", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin33CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin33CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin66CashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin66CashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashUpVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashDownVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin3xCashUpVolUnchg", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin3xCashDownVolUnchg", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin33CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin33CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin66CashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMargin66CashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashUpVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashDownVolDown", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashUnchgVolUp", interval, value) : list.Add(value)
                    TryGetValue("LVSMMarginCashUnchgVolDown", interval, value) : list.Add(value)
                    ' Same reduction for the downward variance-scan family.
                    ml = list.Min
                    If ml.HasValue Then ml = Math.Abs(ml.Value)
                    iml = ml * mainttoinitialpercent
                    SetValue("MaintenanceMarginLVSNoSpreadCharge", interval, ml)
                    SetValue("InitialMarginLVSNoSpreadCharge", interval, iml)

                    ' Reset for each interval so the previous interval's spread value cannot carry
                    ' over. A missing value counts as zero through GetValueOrDefault.
                    spreadprc = Nothing
                    deltaresults.TryGetValue("Spreads", interval, spreadprc)
                    ' The charge scales with the Spreads value. For example, spreadcharge 50 with
                    ' Spreads 3 gives 150.
                    spreadcharge2 = spreadcharge * spreadprc.GetValueOrDefault
                    ' Maintenance adds the charge as is, while initial scales the charge by the
                    ' same percentage as the margin. With charge 150, m 1200 and a percentage of
                    ' 1.1, this gives 1350 and 165 + 1320 = 1485. If m is Nothing, both totals are
                    ' Nothing.
                    SetValue("MaintenanceMargin", interval, (spreadcharge2 + m))
                    SetValue("InitialMargin", interval, (spreadcharge2 * mainttoinitialpercent + im))
                    SetValue("MaintenanceMarginUVS", interval, (spreadcharge2 + mu))
                    SetValue("InitialMarginUVS", interval, (spreadcharge2 * mainttoinitialpercent + imu))
                    SetValue("MaintenanceMarginLVS", interval, (spreadcharge2 + ml))
                    SetValue("InitialMarginLVS", interval, (spreadcharge2 * mainttoinitialpercent + iml))

                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ' Returns this instance, which was updated in place, so a call can be chained after
            ' construction or Sum.
            Return Me
        End Function


        Public Overrides Function ToString() As String
            ' Returned unchanged if reading or formatting below throws.
            Dim result As String = "DeltaResults = Error"
            Try
                ' The key is the centre interval: LowerBound plus half of Length - 1, rounded
                ' down. Length 21 gives LowerBound + 10, and Length 23 gives LowerBound + 11.
                Dim interval As Integer = Me.LowerBound + ((Me.Length - 1) \ 2)
                Dim vi As Double?
                Dim vm As Double?
                Dim viwos As Double?
                Dim vmwos As Double?
                TryGetValue("InitialMargin", interval, vi)
                TryGetValue("MaintenanceMargin", interval, vm)
                TryGetValue("InitialMarginNoSpreadCharge", interval, viwos)
                TryGetValue("MaintenanceMarginNoSpreadCharge", interval, vmwos)
                ' vi is passed as a nullable, so a missing initial margin prints as empty text,
                ' while the other three print 0 through GetValueOrDefault.
                result = String.Format("InitialMargin:{0} MaintenanceMargin:{1} InitialMarginNoSpreadCharge:{2} MaintenanceMarginNoSpreadCharge:{3}", vi, vm.GetValueOrDefault, viwos.GetValueOrDefault, vmwos.GetValueOrDefault)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Up-scan volatility for the option path. A percentage scan scales the volatility, an
        ''' absolute scan adds to it, and with no scan the volatility is raised by 25%. With
        ''' volatility 0.30: a 0.2 percentage gives 0.36, an absolute 0.05 gives 0.35, and no scan
        ''' gives 0.375.
        ''' </summary>
        Public Function GetUndVolScanVolatilityUp(ByVal undmarketinfo As UndMarketInfo, ByVal initalvolatlity As Double) As Double
            Dim r As Double = 0.1
            If undmarketinfo.uContract.MarginVolScan.HasValue Then
                If undmarketinfo.uContract.MarginVolScan.IsPercentage Then
                    r = initalvolatlity + (initalvolatlity * Convert.ToDouble(undmarketinfo.uContract.MarginVolScan.Value))
                Else
                    r = initalvolatlity + (Convert.ToDouble(undmarketinfo.uContract.MarginVolScan.Value))
                End If
            Else
                r = initalvolatlity * 1.25
            End If
            Return r
        End Function

        ''' <summary>
        ''' Down-scan counterpart, floored at zero so the model never receives a negative
        ''' volatility. With volatility 0.30: a 0.2 percentage gives 0.24, an absolute 0.4 gives
        ''' max(0, −0.1) = 0, and no scan gives 0.225.
        ''' </summary>
        Public Function GetUndVolScanVolatilityDown(ByVal undmarketinfo As UndMarketInfo, ByVal initalvolatlity As Double) As Double
            Dim r As Double = 0.1
            If undmarketinfo.uContract.MarginVolScan.HasValue Then
                If undmarketinfo.uContract.MarginVolScan.IsPercentage Then
                    r = Math.Max(0.0, initalvolatlity - (initalvolatlity * Convert.ToDouble(undmarketinfo.uContract.MarginVolScan.Value)))
                Else
                    r = Math.Max(0.0, initalvolatlity - (Convert.ToDouble(undmarketinfo.uContract.MarginVolScan.Value)))
                End If
            Else
                r = initalvolatlity * 0.75
            End If
            Return r
        End Function
    End Class
End Namespace
