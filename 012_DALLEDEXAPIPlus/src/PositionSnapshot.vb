''' <summary>
''' Holds the state of one account's position in one market as an account id, a market id, 24
''' Decimal figures, five optional prices, a trade date and an integer overnight position. Every
''' value is passed once to the constructor and exposed only through read-only properties, so a
''' snapshot never changes after it is built and each one stands for a single point in time.
''' </summary>
Public NotInheritable Class PositionSnapshot
    ''' <summary>
    ''' The ids are stored as given; the constructor does not check them for Nothing or empty text.
    ''' </summary>
    Public ReadOnly Property AccountId As String
    Public ReadOnly Property MarketId As String
    Public ReadOnly Property Net As Decimal
    Public ReadOnly Property Buys As Decimal
    Public ReadOnly Property Sells As Decimal
    Public ReadOnly Property DayBuys As Decimal
    Public ReadOnly Property DaySells As Decimal
    Public ReadOnly Property WorkingBuys As Decimal
    Public ReadOnly Property WorkingSells As Decimal
    Public ReadOnly Property UPL As Decimal
    Public ReadOnly Property UPLTrade As Decimal
    Public ReadOnly Property RPL As Decimal
    Public ReadOnly Property DayUPL As Decimal
    Public ReadOnly Property DayUPLTrade As Decimal
    Public ReadOnly Property DayRPL As Decimal
    Public ReadOnly Property OvernightUPL As Decimal
    Public ReadOnly Property Margin As Decimal
    Public ReadOnly Property DayMargin As Decimal
    Public ReadOnly Property FullMargin As Decimal
    Public ReadOnly Property AlertingMargin As Decimal
    Public ReadOnly Property PreTradeMargin As Decimal
    Public ReadOnly Property PrevMargin As Decimal
    Public ReadOnly Property MP As Decimal
    Public ReadOnly Property Worst As Decimal
    Public ReadOnly Property Premium As Decimal
    Public ReadOnly Property FeesAndCommissions As Decimal
    ''' <summary>
    ''' These five prices are nullable, so a position without such a price carries Nothing rather
    ''' than a zero price, and readers must check HasValue before using the value.
    ''' </summary>
    Public ReadOnly Property AverageOpenPrice As Price?
    Public ReadOnly Property TotalBuyFillPrice As Price?
    Public ReadOnly Property TotalSellFillPrice As Price?
    Public ReadOnly Property DayTotalBuyFillPrice As Price?
    Public ReadOnly Property DayTotalSellFillPrice As Price?
    Public ReadOnly Property TradeDate As Date
    Public ReadOnly Property OvernightPosition As Integer

    ''' <summary>
    ''' Takes every value positionally in the order the properties are declared; many neighbouring
    ''' arguments share the Decimal type, so swapped arguments still compile, and named arguments at
    ''' call sites guard against that.
    ''' </summary>
    Public Sub New(accountId As String, marketId As String, net As Decimal, buys As Decimal, sells As Decimal, dayBuys As Decimal, daySells As Decimal, workingBuys As Decimal, workingSells As Decimal,
                   upl As Decimal, uplTrade As Decimal, rpl As Decimal, dayUPL As Decimal, dayUPLTrade As Decimal, dayRPL As Decimal, overnightUPL As Decimal,
                   margin As Decimal, dayMargin As Decimal, fullMargin As Decimal, alertingMargin As Decimal, preTradeMargin As Decimal, prevMargin As Decimal,
                   mp As Decimal, worst As Decimal, premium As Decimal, feesAndCommissions As Decimal, averageOpenPrice As Price?, totalBuyFillPrice As Price?, totalSellFillPrice As Price?, dayTotalBuyFillPrice As Price?, dayTotalSellFillPrice As Price?, tradeDate As Date, overnightPosition As Integer)
        ' Fills the backing fields of the read-only auto-properties, which can only be set here.
        _AccountId = accountId
        _MarketId = marketId
        _Net = net
        _Buys = buys
        _Sells = sells
        _DayBuys = dayBuys
        _DaySells = daySells
        _WorkingBuys = workingBuys
        _WorkingSells = workingSells
        _UPL = upl
        _UPLTrade = uplTrade
        _RPL = rpl
        _DayUPL = dayUPL
        _DayUPLTrade = dayUPLTrade
        _DayRPL = dayRPL
        _OvernightUPL = overnightUPL
        _Margin = margin
        _DayMargin = dayMargin
        _FullMargin = fullMargin
        _AlertingMargin = alertingMargin
        _PreTradeMargin = preTradeMargin
        _PrevMargin = prevMargin
        _MP = mp
        _Worst = worst
        _Premium = premium
        _FeesAndCommissions = feesAndCommissions
        _AverageOpenPrice = averageOpenPrice
        _TotalBuyFillPrice = totalBuyFillPrice
        _TotalSellFillPrice = totalSellFillPrice
        _DayTotalBuyFillPrice = dayTotalBuyFillPrice
        _DayTotalSellFillPrice = dayTotalSellFillPrice
        _TradeDate = tradeDate
        _OvernightPosition = overnightPosition
    End Sub
End Class
