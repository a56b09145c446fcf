' Builds a snapshot of an option or futures strategy from a list of legs and rolls the legs'
' premiums and greeks up into strategy-level totals. FromMarket, or any caller, creates an
' instance and calls AddLegs, which replaces the legs with new option or future leg objects and
' rebuilds a parallel IStrategyLeg list for the template bias check. Init then resets state,
' initialises each leg and runs CalculateStrategyBasedOnBuySell. That method sums signed leg
' values, applies the buy-side bias, stores the results in nullable fields exposed by read-only
' properties, and raises CalculationUpdate. Dispose clears the legs once, after which Clear and
' ClearTemplates do nothing.
Imports System.Runtime.CompilerServices
Imports DALLEDEX.APIPlus.API
Imports DALLEDEX.APIPlus
Imports T4.MarketData
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies
    Friend Class StrategySnapshotItem
        Implements IDisposable

#Region " Event Declarations "
        ''' <summary>
        ''' Raised at the end of every calculation pass that does not throw, carrying that pass's
        ''' disqualifying reason, including passes that skipped the totals because a leg had no
        ''' at-the-money cash yet.
        ''' </summary>
        Event CalculationUpdate(sender As Object, e As StrategyCalculationEventArgs)
        Event Loaded(sender As Object, e As System.EventArgs)
        Event NewMarketDetails(sender As Object, e As System.EventArgs)
        Event StrategyMarketDepthUpdate(sender As Object, poDepth As MarketDepth)

#End Region

#Region " Member Variables "


        'Strategy calculation related 
        Private menDisqualifyingReason As DisqualifyingReason = DisqualifyingReason.None
        ''' <summary>
        ''' Holds the strategy theo from the last pass that ended with no disqualifying reason; a
        ''' later failing pass does not reset it, so it can keep an earlier value.
        ''' </summary>
        Private mpriceTheo As Price? = Nothing
        Private mdblDelta As Double?
        Private mpriceVega As Price? = Nothing
        Private mdblVegaDollars As Double?
        Private mdblOEV As Double?       'Option efficiency of vega (vega/premium)
        Private mdblGamma As Double?
        Private mdblOEG As Double?       'Option efficiency of gamma
        Private mpriceTheta As Price? = Nothing
        Private mdblOET As Double?       'Option efficiency of theta
        Private mdblWeightedDelta As Double?
        Private mstrDescriptionFull As String
        Private mstrUnderlyingPricesDisplay As String
        Private mstrDescriptionCruxVol As String
        Private mstrStrategyID As String

        ''' <summary>
        ''' Concrete leg objects owned by this item, created by AddLegs; the calculation reads
        ''' greeks and prices from these.
        ''' </summary>
        Private moLegs As New List(Of StrategySnapshotLegBase)
        ''' <summary>
        ''' The same legs typed as IStrategyLeg for the template's bias check; AddLegs rebuilds it
        ''' after filling moLegs, so both lists must change together.
        ''' </summary>
        Private moILegs As New List(Of IStrategyLeg)
        ''' <summary>
        ''' Once set, Clear and ClearTemplates skip their work, and Dispose will not clear a second
        ''' time.
        ''' </summary>
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Template whose IsBuySideBiased decides the sign of the credit/debit total; the
        ''' constructors, ClearTemplates and Init all reset it to the default template.
        ''' </summary>
        Private moPrimaryTemplate As StrategyTemplateBase
        Private mbIsLoaded As Boolean = False
        ''' <summary>
        ''' When set, totals are converted back to prices with this market; when Nothing, the first
        ''' leg's market is used instead.
        ''' </summary>
        Private moStrategyMarket As Market
#End Region

#Region " Properties "
        Public ReadOnly Property FullName As String
            Get

            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                ' Always empty, so ToString yields a string beginning with ": ".
                Return ""
            End Get
        End Property

        Public ReadOnly Property DisqualifyingReason As DisqualifyingReason
            Get
                ' None means the last pass stored its totals; any other value means the totals
                ' were left as they were before that pass.
                Return menDisqualifyingReason
            End Get
        End Property

        Public ReadOnly Property Theo As Price?
            Get
                Return mpriceTheo
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return mbIsLoaded
            End Get
        End Property

        Public ReadOnly Property Delta As Double?
            Get
                Return mdblDelta
            End Get
        End Property

        Public ReadOnly Property WeightedDelta As Double?
            Get
                Return mdblWeightedDelta
            End Get
        End Property

        Public ReadOnly Property Vega As Price?
            Get
                Return mpriceVega
            End Get
        End Property

        Public ReadOnly Property VegaDollars As Double?
            Get
                Return mdblVegaDollars
            End Get
        End Property

        Public ReadOnly Property OEV As Double?
            Get
                Return mdblOEV
            End Get
        End Property

        Public ReadOnly Property Gamma As Double?
            Get
                Return mdblGamma
            End Get
        End Property

        Public ReadOnly Property OEG As Double?
            Get
                Return mdblOEG
            End Get
        End Property

        Public ReadOnly Property Theta As Price?
            Get
                Return mpriceTheta
            End Get
        End Property

        Public ReadOnly Property OET As Double?
            Get
                Return mdblOET
            End Get
        End Property

        Public ReadOnly Property DescriptionFull As String
            Get
                Return mstrDescriptionFull
            End Get
        End Property

        Public ReadOnly Property DescriptionExchange As String
            Get

            End Get
        End Property

        Public ReadOnly Property DescriptionContract As String
            Get

            End Get
        End Property

        Public ReadOnly Property DescriptionMonth As String
            Get

            End Get
        End Property

        Public ReadOnly Property DescriptionRatio As String
            Get

            End Get
        End Property

        Public ReadOnly Property DescriptionStrike As String
            Get

            End Get
        End Property

        Public ReadOnly Property DescriptionUnderlyingPrice As String
            Get

                ' Built as underlying descriptions with their prices, sorted by expiry and joined
                ' with " / "; Nothing until a pass completes with no disqualifying reason.
                Return mstrUnderlyingPricesDisplay
            End Get
        End Property

        Public ReadOnly Property DescriptionCruxVol As String
            Get
                ' One "month vol" entry per distinct contract-month description, joined with " /
                ' ".
                Return mstrDescriptionCruxVol
            End Get
        End Property

        Public Property DateTimeCreatedDisplay As String
            Get

            End Get
            Set
            End Set
        End Property

        Public Property DateTimeCreated As DateTime
            Get

            End Get
            Set
            End Set
        End Property

        Public ReadOnly Property DebitCredit As String
            Get

            End Get
        End Property

        Public ReadOnly Property BuySellBias As String
            Get

            End Get
        End Property

        Public ReadOnly Property StrategyID As String
            Get
                Return mstrStrategyID
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mbIsDisposed
            End Get
        End Property

        Public ReadOnly Property Template As StrategyTemplateBase

            Get

            End Get
        End Property

        Public ReadOnly Property CMETemplate As StrategyTemplateBase
            Get

            End Get
        End Property

        Public Property Market As Market   'Expected to be set for custom strategy market
            Get
                Return moStrategyMarket
            End Get
            Set(value As Market)
                ' Setting the market does not trigger a recalculation; call Init again for theo,
                ' vega and theta to be converted with the new market.
                moStrategyMarket = value
            End Set
        End Property

        Public ReadOnly Property IMarketConversion As Price.IMarketConversion
            Get
                ' Prefers the explicit strategy market, then falls back to the first leg's market;
                ' with neither a market nor any legs it returns Nothing.
                If moStrategyMarket IsNot Nothing Then
                    Return moStrategyMarket
                Else
                    If moLegs.Count > 0 Then
                        Return moLegs(0).Market
                    End If
                End If
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property CMEName() As String

            Get

            End Get
        End Property

        Public ReadOnly Property IsCustomStrategy As Boolean
            Get

            End Get
        End Property

        Public ReadOnly Property IsTradeable As Boolean
            Get

            End Get
        End Property
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Public new empty constructor required for XML serialization
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Try
                ' A new GUID gives each default-constructed item its own identifier; the other
                ' constructor keeps the identifier passed in.
                mstrStrategyID = Guid.NewGuid().ToString()
                ' Set the default template (All product asset classes)
                moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
            Catch ex As Exception
                ' Errors are only traced, so a failed construction still leaves a usable object
                ' with whatever fields were set before the failure.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub New(strategyid As String, DateTime As String)
            Try
                ' The caller-supplied identifier is kept as is, with no format check.
                mstrStrategyID = strategyid
                ' Set the default template (All product asset classes)
                moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region " Public Methods "

        Function IsValid() As Boolean


        End Function
        Public Sub CopyTo(ByRef strategyitem As StrategySnapshotItem)


        End Sub
        Private Sub Clear()
            ' Empties both leg lists and resets the template; AddLegs relies on this so that
            ' adding legs replaces them rather than appending.
            Try
                ' After disposal nothing is cleared, so legs already removed by Dispose stay
                ' removed and later calls are harmless.
                If Not mbIsDisposed Then
                    If moLegs IsNot Nothing Then
                        moLegs.Clear()
                        moILegs.Clear()
                    End If
                    ClearTemplates()
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub ClearTemplates()
            If Not mbIsDisposed Then
                Try
                    ' Reverting to the default template means IsBuySideBias is evaluated by the
                    ' default template until another template is assigned.
                    moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Replaces any existing legs: each input option or future leg is rebuilt as a new leg
        ''' object from its market, side, ratio, futures price scope and, for futures, price and
        ''' delta. Legs that are neither option nor future are dropped. A null or empty list leaves
        ''' the item with no legs.
        ''' </summary>
        Public Sub AddLegs(legs As List(Of StrategySnapshotLegBase))
            Try
                ' Clear also resets the template, so bias is recomputed against the default
                ' template for the new legs.
                Clear()
                If legs IsNot Nothing AndAlso legs.Count > 0 Then
                    For Each leg In legs
                        If leg.IsOption Then
                            With leg
                                Me.moLegs.Add(New StrategySnapshotOptionLeg(.Market, .BuySell, .Ratio, .FuturesPriceScope))
                            End With
                        ElseIf leg.IsFuture Then
                            With leg
                                Me.moLegs.Add(New StrategySnapshotFutureLeg2(.Market, .BuySell, .Ratio, .FuturesPriceScope, .LegPrice, .LegDelta))
                            End With
                        End If
                    Next
                End If
                With Me
                    ' ConvertAll produces a fresh IStrategyLeg list in the same order as moLegs,
                    ' so IsBuySideBias sees exactly the legs just added.
                    .moILegs = .moLegs.ConvertAll(Of IStrategyLeg)(Function(leg) As IStrategyLeg
                                                                       Return leg
                                                                   End Function)
                End With
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Run after AddLegs: resets the loaded flag and template, initialises every leg, then
        ''' recalculates the totals, which raises CalculationUpdate.
        ''' </summary>
        Public Sub Init(calculationtimer As CalculationTimer, Optional blnPreventIntialStrategyMarketSubscription As Boolean = False)
            Try
                mbIsLoaded = False
                moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
                If moLegs.Count > 0 Then
                    For Each leg As IStrategyLeg In moLegs
                        ' Legs are enumerated as IStrategyLeg, so the cast back to
                        ' StrategySnapshotLegBase is needed to reach Init; anything not of that
                        ' base type is skipped.
                        Dim slb As StrategySnapshotLegBase = TryCast(leg, StrategySnapshotLegBase)
                        If slb IsNot Nothing Then
                            slb.Init()
                        End If
                    Next
                End If
                ' The calculation reads values the legs produced in their own Init, so it must run
                ' after the loop above.
                CalculateStrategyBasedOnBuySell()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Function IsBuySideBias() As Boolean
            ' Defaults to buy-side bias when there is no template or the template throws, so the
            ' credit/debit total then keeps its computed sign.
            Dim blnIsBuySideBias As Boolean = True
            Try
                If moPrimaryTemplate IsNot Nothing Then
                    blnIsBuySideBias = moPrimaryTemplate.IsBuySideBiased(moILegs)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return blnIsBuySideBias
        End Function

        ''' <summary>
        ''' Sums each leg's cash theo, theta and vega and its delta, gamma and efficiency values,
        ''' each multiplied by side (+1 or -1) and ratio. It sets the disqualifying reason, stores
        ''' totals only when that reason is None, and always ends by raising CalculationUpdate
        ''' unless an exception occurs.
        ''' </summary>
        Private Sub CalculateStrategyBasedOnBuySell()
            Try
                ' Reset each pass so a reason from an earlier pass does not carry over; only the
                ' legs' current state decides it.
                menDisqualifyingReason = DisqualifyingReason.None
                Dim blnCalcValid As Boolean = True

                ' Later legs overwrite earlier reasons: NoTradeSeries on the first leg followed by
                ' ConfigureMonth on the second ends as ConfigureMonth; a leg with None never
                ' clears a reason set earlier.
                For Each leg In moLegs
                    If leg.LegDisqualifyingReason = DisqualifyingReason.NoTradeSeries Then
                        menDisqualifyingReason = DisqualifyingReason.NoTradeSeries
                    ElseIf leg.LegDisqualifyingReason = DisqualifyingReason.ConfigureMonth Then
                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                    End If

                    ' Set the calcval to false if we dont have the ATM cash and its the first time calculating.
                    If leg.AtTheMoneyCash Is Nothing AndAlso leg.HasCalculatedResults = False Then
                        ' Leaving the loop here means reasons on later legs are not examined, and
                        ' skipping the totals leaves all stored values unchanged from the previous
                        ' pass.
                        blnCalcValid = False
                        Exit For
                    End If

                Next

                If blnCalcValid Then
                    ' Create a dictionary to hold the underlying markets and their prices
                    Dim objUnderlyingMarketPrices = New Dictionary(Of String, MarketPriceDisplay)
                    ' Keyed by contract-month description; legs in the same month share one entry
                    ' and the last leg's vol is kept.
                    Dim objCruxVols = New Dictionary(Of String, Double?)
                    ' Initialize variables
                    Dim dblTheoPrice As Double = 0
                    Dim dblTotalCreditDebit As Double = 0
                    Dim dblTotalVega As Double = 0
                    Dim dblDelta As Double = 0
                    ' Delta, weighted delta, gamma and the three efficiency totals are cleared at
                    ' the start of a valid pass, so a pass that ends disqualified leaves them
                    ' Nothing, while theo, vega, vega dollars and theta keep earlier values.
                    mdblDelta = Nothing
                    Dim dblWeightedDelta As Double = 0
                    mdblWeightedDelta = Nothing
                    Dim dblWeightedVega As Double = 0
                    Dim dblTotalTheta As Double = 0
                    Dim dblGamma As Double = 0
                    mdblGamma = Nothing
                    Dim dblTotalOEVPremium As Double = 0   '(option eff. vega premium)
                    Dim dblTotalMEVEPremium As Double = 0  '(matching option eff. vega premium)
                    Dim dblTotalOEGPremium As Double = 0   '(option eff. gamma premium)
                    Dim dblTotalOETPremium As Double = 0   '(option eff. theta premium)
                    mdblOEV = Nothing
                    mdblOEG = Nothing
                    mdblOET = Nothing

                    'For each leg...
                    If moLegs.Count > 0 Then
                        For Each leg In moLegs
                            ' Example: selling 2 of an option whose theo is 150 in cash gives -1 ×
                            ' 2 × 150 = -300 added to the theo sum and +300 added to the
                            ' credit/debit total.
                            Dim iBuySell As Integer = CType(leg.BuySell, Integer)   '+/-1
                            Dim iRatio As Integer = leg.Ratio
                            Dim tLegType As Type = leg.GetType()

                            'If this leg is an option...
                            If tLegType Is GetType(StrategySnapshotOptionLeg) Then
                                ' Once any reason is set, the loop stops here, so later legs are
                                ' not summed; the partial sums are then discarded because the
                                ' totals are only stored when the reason is None.
                                If menDisqualifyingReason = DisqualifyingReason.None Then
                                    Dim oOptionLeg As StrategySnapshotOptionLeg = TryCast(leg, StrategySnapshotOptionLeg)
                                    'Correct calculations for option price multipliers
                                    dblTotalCreditDebit -= (iBuySell * iRatio * Price.ToCash(leg.Market, oOptionLeg.TheoPrice))
                                    dblTheoPrice += (iBuySell * iRatio * Price.ToCash(leg.Market, oOptionLeg.TheoPrice))
                                    dblTotalTheta += (iBuySell * iRatio * Price.ToCash(leg.Market, oOptionLeg.ThetaPrice))
                                    dblTotalVega += (iBuySell * iRatio * Price.ToCash(leg.Market, oOptionLeg.VegaPrice))
                                    ' A missing greek marks the strategy ConfigureMonth but this
                                    ' leg's other values are still summed; the next leg then
                                    ' leaves the loop.
                                    If oOptionLeg.Delta IsNot Nothing Then
                                        dblDelta += (iBuySell * iRatio * oOptionLeg.Delta)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    If oOptionLeg.Gamma IsNot Nothing Then
                                        dblGamma += (iBuySell * iRatio * oOptionLeg.Gamma)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    If oOptionLeg.OEV IsNot Nothing Then
                                        dblTotalOEVPremium += (iBuySell * iRatio * oOptionLeg.OEV.Value)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    If oOptionLeg.OEG IsNot Nothing Then
                                        dblTotalOEGPremium += (iBuySell * iRatio * oOptionLeg.OEG.Value)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    If oOptionLeg.OET IsNot Nothing Then
                                        dblTotalOETPremium += (iBuySell * iRatio * oOptionLeg.OET.Value)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    ' Weighted vega is accumulated but is not stored in any field
                                    ' below.
                                    dblWeightedVega += (iBuySell * iRatio * Price.ToCash(leg.Market, oOptionLeg.WeightedVegaPrice))
                                    If oOptionLeg.WeightedDelta IsNot Nothing Then
                                        dblWeightedDelta += (iBuySell * iRatio * oOptionLeg.WeightedDelta)
                                    Else
                                        menDisqualifyingReason = DisqualifyingReason.ConfigureMonth
                                    End If
                                    ' The leg's at-the-money cash is converted to a price on the
                                    ' underlying and then to display text for the underlying
                                    ' prices string.
                                    objUnderlyingMarketPrices(oOptionLeg.Market.Underlying.MarketID) = New MarketPriceDisplay(oOptionLeg.Market.Underlying, Price.ToDisplay(oOptionLeg.Market.Underlying, Price.FromCash(oOptionLeg.Market.Underlying, oOptionLeg.AtTheMoneyCash)))
                                    objCruxVols(oOptionLeg.DescriptionContractMonth) = oOptionLeg.CruxVol
                                Else
                                    Exit For
                                End If
                                'If this leg is a future...
                            ElseIf tLegType Is GetType(StrategySnapshotFutureLeg2) Then
                                If menDisqualifyingReason = DisqualifyingReason.None Then
                                    Dim oLeg As StrategySnapshotFutureLeg2 = TryCast(leg, StrategySnapshotFutureLeg2)
                                    ' Futures legs contribute their premium price in cash to both
                                    ' the credit/debit and theo sums.
                                    dblTotalCreditDebit -= (iBuySell * iRatio * Price.ToCash(oLeg.Market, oLeg.PremiumPrice))
                                    dblTheoPrice += (iBuySell * iRatio * Price.ToCash(oLeg.Market, oLeg.PremiumPrice))

                                    'Handle Nothing values nicely with GetValueOrDefault
                                    '----------------------------------------------------
                                    dblDelta += iBuySell * iRatio * oLeg.Delta.GetValueOrDefault()
                                    dblWeightedDelta += iBuySell * iRatio * oLeg.WeightedDelta.GetValueOrDefault()

                                    ' Futures are keyed by their own market ID and show their theo
                                    ' price, sharing the dictionary with option underlyings; a
                                    ' futures leg on a market that is also an option underlying
                                    ' overwrites that entry, or is overwritten by it.
                                    objUnderlyingMarketPrices(oLeg.Market.MarketID) = New MarketPriceDisplay(oLeg.Market, Price.ToDisplay(oLeg.Market, oLeg.TheoPrice))
                                Else
                                    Exit For
                                End If
                            End If
                        Next

                        'Correct calc for buy side bias
                        dblTotalCreditDebit = If(IsBuySideBias(), dblTotalCreditDebit, -1 * dblTotalCreditDebit)

                        ' Set the final variables
                        If menDisqualifyingReason = DisqualifyingReason.None Then

                            ' Safe to index because this block runs only when at least one leg
                            ' exists.
                            Dim objMarket = If(moStrategyMarket, moLegs(0).Market)

                            ' Theo is the credit/debit total after the bias correction, with the
                            ' price's sign (a bought option's theo is its positive value).
                            mpriceTheo = Price.FromCash(objMarket, -dblTotalCreditDebit)
                            mpriceVega = Price.FromCash(objMarket, dblTotalVega)
                            mpriceTheta = Price.FromCash(objMarket, dblTotalTheta)
                            ' Vega dollars is the raw cash sum, whereas Vega is the same sum
                            ' converted to a price on the strategy market.
                            mdblVegaDollars = dblTotalVega
                            mdblDelta = dblDelta
                            mdblWeightedDelta = dblWeightedDelta
                            mdblGamma = dblGamma
                            mdblOEV = dblTotalOEVPremium
                            mdblOEG = dblTotalOEGPremium
                            mdblOET = dblTotalOETPremium

                            ' Sort our underlying markets by expiry date and set the price to display 
                            Dim objPricesDisplay = objUnderlyingMarketPrices.OrderBy(Function(item) item.Value.Market.ExpiryDate) _
                                    .Select(Function(item) $"{item.Value.Market.Display.ShortDescription()} {item.Value.Display}")

                            ' Join on an empty sequence gives an empty string, which happens when
                            ' every leg is a type that adds no entry.
                            mstrUnderlyingPricesDisplay = Join(objPricesDisplay.ToArray, " / ")

                            ' Vols are listed in dictionary enumeration order, not sorted; a
                            ' missing vol is shown as 0 in the configured volatility precision
                            ' format.
                            Dim objPricesDisplay2 = objCruxVols.Select(Function(item) $"{item.Key} {item.Value.GetValueOrDefault.ToString(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat)}")

                            mstrDescriptionCruxVol = Join(objPricesDisplay2.ToArray, " / ")
                        End If
                    End If
                End If

                ' Raised even when the totals were skipped, so subscribers must check the reason
                ' before reading the properties.
                RaiseEvent CalculationUpdate(Me, New StrategyCalculationEventArgs(menDisqualifyingReason))

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("{0}: {1}", Name, DescriptionFull)
        End Function

        ''' <summary>
        ''' Keeps the market next to its formatted price so entries can be sorted by expiry after
        ''' the display text is built.
        ''' </summary>
        Private Class MarketPriceDisplay
            Public Market As Market
            Public Display As String

            Public Sub New(market As Market, display As String)
                Me.Market = market
                Me.Display = display
            End Sub
        End Class

        ''' <summary>
        ''' Creates a snapshot from a market but does not calculate it; call Init afterwards. On an
        ''' exception the partly built item is still returned.
        ''' </summary>
        Public Shared Function FromMarket(poMarket As Market) As StrategySnapshotItem
            Dim oStrategySnapshotItem As New StrategySnapshotItem
            Try
                ' Because ther are no strategy snapshot item templates yet we will create them
                ' based on what the selected market is.

                Select Case poMarket.StrategyType
                    ' Outright market: an option becomes a single leg bought with ratio 1. A
                    ' non-option outright yields an item with no legs and no Market set.
                    Case StrategyType.None
                        Dim oLegs As List(Of StrategySnapshotLegBase) = New List(Of StrategySnapshotLegBase)
                        ' GetFutureOption classifies the market by contract type; only options are
                        ' turned into legs here.
                        If OptionsMath.Util.Modeling.GetFutureOption(poMarket.ContractType) = FutureOptionType.Option Then
                            oLegs.Add(New StrategySnapshotOptionLeg(poMarket, BuySell.Buy, 1, FuturesPriceCalculationScopeType.FutureMonth))
                            oStrategySnapshotItem.Market = poMarket
                            oStrategySnapshotItem.AddLegs(oLegs)
                        End If

                    Case Else
                        ' the market is a custom strategy
                        ' create the underlying legs based on the market legs
                        Dim oLegs As List(Of StrategySnapshotLegBase) = New List(Of StrategySnapshotLegBase)

                        ' Custom strategy market: every market leg becomes an option or future
                        ' leg; legs of any other contract type are skipped.
                        For i As Integer = 0 To poMarket.Legs.Count - 1
                            Dim oMarketLeg As MarketLeg = poMarket.Legs(i)
                            Select Case OptionsMath.Util.Modeling.GetFutureOption(oMarketLeg.Market.ContractType)

                                Case FutureOptionType.Option
                                    ' The sign of Volume picks the side and its magnitude the
                                    ' ratio: Volume -2 becomes Sell with ratio 2, and Volume 0
                                    ' becomes Sell with ratio 0.
                                    oLegs.Add(New StrategySnapshotOptionLeg(oMarketLeg.Market, If(oMarketLeg.Volume > 0, BuySell.Buy, BuySell.Sell), Math.Abs(oMarketLeg.Volume), FuturesPriceCalculationScopeType.FutureMonth))

                                Case FutureOptionType.Future
                                    ' Futures legs also carry the market leg's price and delta,
                                    ' which the calculation uses as premium and delta.
                                    oLegs.Add(New StrategySnapshotFutureLeg2(oMarketLeg.Market, If(oMarketLeg.Volume > 0, BuySell.Buy, BuySell.Sell), Math.Abs(oMarketLeg.Volume), FuturesPriceCalculationScopeType.FutureMonth, oMarketLeg.Price, oMarketLeg.Delta))
                            End Select
                        Next

                        ' The strategy market is set so its own market converts the summed cash
                        ' totals back to prices.
                        oStrategySnapshotItem.Market = poMarket

                        oStrategySnapshotItem.AddLegs(oLegs)

                End Select

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return oStrategySnapshotItem

        End Function

#End Region

#Region " IDisposable Support "
        ''' <summary>
        ''' Clear must run before the flag is set, because Clear does nothing once the item is
        ''' marked disposed; repeated calls do nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                Clear()
                mbIsDisposed = True
            End If
        End Sub
#End Region

    End Class
End Namespace
