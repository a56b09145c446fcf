Namespace OptionStrategies.Comparers

    ''' <summary>
    ''' Shared steps of the leg comparers: Nothing first, and legs without a Market by MarketID.
    ''' </summary>
    Friend MustInherit Class LegComparerBase
        Implements IComparer(Of IStrategyLeg)

        Public Function Compare(ByVal x As IStrategyLeg, ByVal y As IStrategyLeg) As Integer Implements IComparer(Of IStrategyLeg).Compare
            If x Is Nothing And y Is Nothing Then Return 0
            If x Is Nothing Then Return -1
            If y Is Nothing Then Return 1
            If x.Market Is Nothing OrElse y.Market Is Nothing Then Return x.MarketID.CompareTo(y.MarketID)
            Dim ret As Integer = CompareMarkets(x, y)
            If ret = 0 Then ret = x.MarketID.CompareTo(y.MarketID)
            Return ret
        End Function

        Protected MustOverride Function CompareMarkets(ByVal x As IStrategyLeg, ByVal y As IStrategyLeg) As Integer

        Protected Shared Function Strike(ByVal leg As IStrategyLeg) As Decimal
            Return leg.Market.StrikePriceValue.GetValueOrDefault
        End Function

        ''' <summary>-1 when x is a put and y a call, 1 the other way round, else 0.</summary>
        Protected Shared Function PutFirst(ByVal x As IStrategyLeg, ByVal y As IStrategyLeg) As Integer
            If x.Market.ContractType = ContractType.Put AndAlso y.Market.ContractType = ContractType.Call Then Return -1
            If x.Market.ContractType = ContractType.Call AndAlso y.Market.ContractType = ContractType.Put Then Return 1
            Return 0
        End Function
    End Class

    ''' <summary>Strike ascending.</summary>
    Friend Class StrikePriceComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Return Strike(x).CompareTo(Strike(y))
        End Function
    End Class

    ''' <summary>Strike ascending, the put before the call at one strike (90P, 100P, 100C, 110C).</summary>
    Friend Class StrikePriceWithPutComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = Strike(x).CompareTo(Strike(y))
            If ret = 0 Then ret = PutFirst(x, y)
            Return ret
        End Function
    End Class

    ''' <summary>Iron butterfly order: put wing, put body, call body, call wing.</summary>
    Friend Class IronButterflyComparer
        Inherits StrikePriceWithPutComparer
    End Class

    ''' <summary>Calls before puts, then strike ascending.</summary>
    Friend Class CallPutComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = -PutFirst(x, y)
            If ret = 0 Then ret = Strike(x).CompareTo(Strike(y))
            Return ret
        End Function
    End Class

    ''' <summary>Expiry ascending, then strike ascending.</summary>
    Friend Class ExpiryComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = x.Market.ExpiryDate.CompareTo(y.Market.ExpiryDate)
            If ret = 0 Then ret = Strike(x).CompareTo(Strike(y))
            Return ret
        End Function
    End Class

    ''' <summary>Jelly roll order: expiry ascending, and in each expiry the call before the put.</summary>
    Friend Class JellyRollComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = x.Market.ExpiryDate.CompareTo(y.Market.ExpiryDate)
            If ret = 0 Then ret = -PutFirst(x, y)
            If ret = 0 Then ret = Strike(x).CompareTo(Strike(y))
            Return ret
        End Function
    End Class

    ''' <summary>
    ''' Premium ascending, legs without a premium first; each premium is read with its own market.
    ''' </summary>
    Friend Class SpreadPremiumComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            If Not x.PremiumPrice.HasValue AndAlso Not y.PremiumPrice.HasValue Then Return 0
            If Not x.PremiumPrice.HasValue Then Return -1
            If Not y.PremiumPrice.HasValue Then Return 1
            Return x.PremiumPrice.Value.ToRealDecimal(x.Market).CompareTo(y.PremiumPrice.Value.ToRealDecimal(y.Market))
        End Function
    End Class

    ''' <summary>
    ''' Calls before puts, calls by strike descending: a straddle with a higher call reads
    ''' call 110, call 100, put 100 (the template then moves the lone call to the end).
    ''' </summary>
    Friend Class StraddlevsCallComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = -PutFirst(x, y)
            If ret = 0 Then ret = Strike(y).CompareTo(Strike(x))
            Return ret
        End Function
    End Class

    ''' <summary>
    ''' Strike descending, the call before the put at one strike: call 100, put 100, put 95.
    ''' </summary>
    Friend Class StraddlevsPutComparer
        Inherits LegComparerBase
        Protected Overrides Function CompareMarkets(x As IStrategyLeg, y As IStrategyLeg) As Integer
            Dim ret As Integer = Strike(y).CompareTo(Strike(x))
            If ret = 0 Then ret = -PutFirst(x, y)
            Return ret
        End Function
    End Class
End Namespace
