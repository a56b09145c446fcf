' Values a future leg of a saved strategy snapshot against the current ATM cash of its market,
' using the leg price and delta stored with the snapshot. Init runs CalculateValues only when a
' market is set. CalculateValues parses the stored delta string, weights it by the contract's
' delta weighting and values the leg as the move from the stored price to the ATM price times that
' delta.
Imports T4.api
Imports DALLEDEX.OptionsMath.Util

Namespace OptionStrategies
    Public Class StrategySnapshotFutureLeg2
        Inherits StrategySnapshotLegBase

#Region " Public Properties "
        Public Overrides ReadOnly Property DescriptionFull() As String
            Get
                If Not Market Is Nothing Then
                    ' Shows the contract, its short description, the stored delta after "d" and
                    ' the stored price after "@".
                    Return String.Format("{0} {1} : d{2}@{3}", Market.Display.ContractID, Market.Display.ShortDescription(False), LegDelta, LegPrice)
                Else
                    Return "(empty)"
                End If
            End Get
        End Property

        Public ReadOnly Property DescriptionShort() As String
            Get
                ' Like DescriptionFull, falls back to "(empty)" when Market is Nothing.
                If Market Is Nothing Then
                    Return "(empty)"
                End If
                Return String.Format("{0} {1}",
                                    Market.Display.ContractID,
                                    Market.Display.ShortDescription(False))
            End Get
        End Property

        Public Overrides ReadOnly Property FutureOptionType() As OptionsMath.FutureOptionType
            Get
                Return OptionsMath.FutureOptionType.Future
            End Get
        End Property

        Public Overrides ReadOnly Property IsFuture() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property IsOption() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region


#Region " Public Functions "
        Public Sub New(ByVal market As APIPlus.Market, _
                       ByVal buysell As BuySell, _
                       ByVal ratio As Integer, _
                       ByVal futurespricescope As FuturesPriceCalculationScopeType, _
                       ByVal legprice As Price?, _
                       ByVal legdelta As String)
            MyBase.New(market, buysell, ratio, futurespricescope, legprice, legdelta)
        End Sub

        ''' <summary>
        ''' Without a market CalculateValues is not run at all.
        ''' </summary>
        Public Overrides Sub Init()
            If Not Me.Market Is Nothing Then
                CalculateValues()
            End If
        End Sub

        Public Overrides Sub CalculateValues()
            ' Reset first so a failed or disqualified pass reads as not calculated; the four
            ' outputs below are cleared for the same reason.
            mblnHasCalculatedResults = False
            Try
                ' This 1.0 start value is replaced by the contract's DeltaWeighting before it is
                ' used.
                Dim DeltaWeighting As Double = 1.0#
                TheoPrice = Nothing
                Delta = Nothing
                WeightedDelta = Nothing
                PremiumPrice = Nothing

                ' ATM cash comes from the contract's own ATM price method and this leg's futures
                ' price scope.
                AtTheMoneyCash = GetAtTheMoneyCash(Me.Market, Me.Market.Contract.UserData.ATMPriceMethod, Me.FuturesPriceScope)
                DeltaWeighting = Me.Market.Contract.UserData.DeltaWeighting

                If AtTheMoneyCash.HasValue Then

                    Dim theoPriceValue As Price? = Nothing
                    Dim legPriceValue As Double
                    Dim locDelta As Double
                    Dim weightedDeltaValue As Double
                    Dim premiumPriceValue As Price? = Nothing

                    ' A stored delta that does not parse leaves locDelta at 0, so Delta,
                    ' WeightedDelta and the premium all become 0 rather than Nothing.
                    Double.TryParse(LegDelta, locDelta)
                    weightedDeltaValue = locDelta * DeltaWeighting

                    ' A future's theoretical price is simply the ATM cash.
                    theoPriceValue = Price.FromCash(Me.Market, AtTheMoneyCash.Value)

                    If Me.LegPrice.HasValue Then
                        legPriceValue = CDbl(Me.LegPrice.Value.ToCash(Me.Market))
                        ' Example: ATM cash 100, stored price 98 and delta 0.5 give (100 - 98) *
                        ' 0.5 = 1 cash; with no stored price PremiumPrice stays Nothing.
                        premiumPriceValue = Price.FromCash(Me.Market, (AtTheMoneyCash.Value - legPriceValue) * locDelta)
                    End If

                    ' Results are assigned only after every value is built, so an exception above
                    ' leaves the cleared Nothing values in place.
                    TheoPrice = theoPriceValue
                    Delta = locDelta
                    WeightedDelta = weightedDeltaValue
                    PremiumPrice = premiumPriceValue

                    mblnHasCalculatedResults = True
                Else
                    ' NoFutures is set only here; a successful pass does not reset
                    ' LegDisqualifyingReason.
                    LegDisqualifyingReason = DisqualifyingReason.NoFutures
                End If

            Catch ex As Exception
                ' Exceptions are traced and swallowed, leaving HasCalculatedResults False.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
#End Region

    End Class

End Namespace
