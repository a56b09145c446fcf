''' <summary>
''' Declares the forward-only record cursor used by chart data consumers. Callers call Read until it
''' returns False, and after each True they read the current record's fields from the properties.
''' Subclasses decide where records come from and how trade volumes are reported.
''' </summary>
Public MustInherit Class MarketChartData

    ''' <summary>
    ''' Identifier of the request the data answers; the multi-message subclass passes an empty
    ''' string.
    ''' </summary>
    Public ReadOnly RequestID As String
    ''' <summary>
    ''' When True, the subclasses report each trade record with the reader's own volumes instead of
    ''' splitting it into one trade per order volume.
    ''' </summary>
    Public ReadOnly TradeSummary As Boolean

    ''' <summary>
    ''' Friend, so only types in this assembly can call it and derive from the class.
    ''' </summary>
    Friend Sub New(ByVal psRequestID As String, ByVal pbTradeSummary As Boolean)
        TradeSummary = pbTradeSummary
        RequestID = psRequestID
    End Sub

    ''' <summary>
    ''' Returns True when a new record is current and False when none remain; the properties below
    ''' describe the record made current by the last True.
    ''' </summary>
    Public MustOverride Function Read() As Boolean

    Public MustOverride ReadOnly Property MarketID As String

    Public MustOverride ReadOnly Property DataType As ChartDataType

    Public MustOverride ReadOnly Property TradeDate As Date

    Public MustOverride ReadOnly Property Eof As Boolean

    Public MustOverride ReadOnly Property Change As ChartDataChange

    Public MustOverride ReadOnly Property Mode As MarketMode

    Public MustOverride ReadOnly Property DueToSpread As Boolean

    Public MustOverride ReadOnly Property AtBidOrOffer As BidOffer

    Public MustOverride ReadOnly Property Aggressor As BuySell

    Public MustOverride ReadOnly Property MinPriceIncrement As Price

    Public MustOverride ReadOnly Property Decimals As Integer

    Public MustOverride ReadOnly Property PriceCode As String

    Public MustOverride ReadOnly Property TickValue As Double

    Public MustOverride ReadOnly Property Time As Date

    ''' <summary>
    ''' In per-order mode, TradeVolume and TotalTradedVolume report the emitted order, not the whole
    ''' trade record.
    ''' </summary>
    Public MustOverride ReadOnly Property TradeVolume As Integer

    Public MustOverride ReadOnly Property TotalTradedVolume As Integer

    Public MustOverride ReadOnly Property TradePrice As Price

    Public MustOverride ReadOnly Property BarStartTime As Date

    Public MustOverride ReadOnly Property BarCloseTime As Date

    Public MustOverride ReadOnly Property BarVolume As Integer

    Public MustOverride ReadOnly Property BarBidVolume As Integer

    Public MustOverride ReadOnly Property BarOfferVolume As Integer

    Public MustOverride ReadOnly Property BarTradeCount As Integer

    Public MustOverride ReadOnly Property BarTradesAtBid As Integer

    Public MustOverride ReadOnly Property BarTradesAtOffer As Integer

    Public MustOverride ReadOnly Property OpenPrice As Price

    Public MustOverride ReadOnly Property HighPrice As Price

    Public MustOverride ReadOnly Property LowPrice As Price

    Public MustOverride ReadOnly Property ClosePrice As Price

    Public MustOverride ReadOnly Property SettlementPrice As Price

    Public MustOverride ReadOnly Property SettlementHeldPrice As Price

    Public MustOverride ReadOnly Property ClearedVolume As Integer

    Public MustOverride ReadOnly Property OpenInterest As Integer

    Public MustOverride ReadOnly Property VWAPrice As Price

    Public MustOverride ReadOnly Property BuySell As BuySell

    Public MustOverride ReadOnly Property Volume As Integer

    Public MustOverride ReadOnly Property TPOStartTime As Date

    Public MustOverride ReadOnly Property TPOPrice As Price

    Public MustOverride ReadOnly Property TPOVolume As Integer

    Public MustOverride ReadOnly Property TPOVolumeAtBid As Integer

    Public MustOverride ReadOnly Property TPOVolumeAtOffer As Integer

    Public MustOverride ReadOnly Property TPOIsOpening As Boolean

    Public MustOverride ReadOnly Property TPOIsClosing As Boolean

End Class
