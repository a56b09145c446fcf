''' <summary>
''' One strategy leg: its market and ID, option or future kind, side, ratio, optional leg and
''' premium prices, delta text and loaded flag.
''' </summary>
Public Interface IStrategyLeg
    ReadOnly Property Market As APIPlus.Market
    ReadOnly Property MarketID As String
    ReadOnly Property IsOption As Boolean
    ReadOnly Property IsFuture As Boolean
    Property BuySell As BuySell
    Property Ratio As Integer
    Property LegPrice As Price?
    Property LegDelta As String
    Property PremiumPrice As Price?
    Property IsLoaded As Boolean
End Interface
