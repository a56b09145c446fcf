' Presents a batch of chart data messages as one continuous MarketChartData sequence. The
' constructor copies the messages into a list and opens a ChartDataReader on the first one. Read
' drains that reader and, when it runs out, opens a reader on the next message, stopping after the
' last. The requested data type given at construction is applied to every reader. Unless trade
' summary mode is on, trade records with several order volumes are split into one emitted trade
' per order, and most properties forward to whichever reader is current.
Imports DALLEDEX.Messages

Public Class MarketChartDataReal
    Inherits MarketChartData


    ''' <summary>
    ''' Copy of the message sequence; the list gives indexed access for moving message by message.
    ''' </summary>
    Private moChartDataMessages As List(Of MsgChartDataBatch.MarketData)
    ''' <summary>
    ''' Data type passed to every reader; set only when at least one message exists.
    ''' </summary>
    Private menRequestedDataType As ChartDataType
    ''' <summary>
    ''' Index of the message whose reader is current; reaching Count ends the sequence.
    ''' </summary>
    Private miCurrentMessageIndex As Integer = 0
    ''' <summary>
    ''' Stays Nothing when the sequence is Nothing or empty, in which case Read returns False at
    ''' once.
    ''' </summary>
    Private moReader As ChartDataReader = Nothing

    Public Sub New(ByVal poMessages As IEnumerable(Of MsgChartDataBatch.MarketData), ByVal penRequestedDataType As ChartDataType, ByVal pbTradeSummary As Boolean)
        MyBase.New("", pbTradeSummary)
        If poMessages IsNot Nothing Then
            moChartDataMessages = New List(Of MsgChartDataBatch.MarketData)(poMessages)
            If moChartDataMessages.Count > 0 Then
                menRequestedDataType = penRequestedDataType
                Dim oMsg As MsgChartDataBatch.MarketData = moChartDataMessages(miCurrentMessageIndex)
                ' Consolidated-format messages are read from BinData and all other formats from
                ' Data; Read makes the same choice when it moves to the next message.
                If oMsg.DataFormat = ChartDataFormat.T4ConsolidatedChartData Then
                    moReader = ChartDataReader.GetChartDataReader(oMsg.BinData, oMsg.TradeDate, oMsg.MarketID, oMsg.DataFormat, menRequestedDataType)
                Else
                    moReader = ChartDataReader.GetChartDataReader(oMsg.Data, oMsg.TradeDate, oMsg.MarketID, oMsg.DataFormat, menRequestedDataType)
                End If
            End If
        End If
    End Sub

    Public Overrides Function Read() As Boolean
        If moReader Is Nothing Then Return False

        ' Emit the next pending order of a split trade without touching the reader or moving to
        ' another message; once the orders run out, control falls through to advance.
        If moReader.Change = ChartDataChange.Trade AndAlso Not TradeSummary Then
            If miOrderVolumes IsNot Nothing AndAlso miOrderVolumes.Length > 1 Then
                miOrderVolumeIndex += 1
                If miOrderVolumeIndex < miOrderVolumes.Length Then
                    ' Math.Abs drops any sign on an order entry before it is reported and added to
                    ' the running total.
                    miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                    miTotalTradedVolume += miTradeVolume
                    Return True
                End If
            End If
        End If

        ' An exhausted reader, or one opened on a message that yields no records, moves the loop
        ' to the next message. Example: with three messages where the second yields nothing,
        ' exhausting the first opens the second, whose Read fails at once. The loop then opens the
        ' third and returns its first record.
        Do While Not moReader.Read()
            miCurrentMessageIndex += 1
            ' Returns False once every message is used; moReader still points at the last reader,
            ' so the forwarded properties reflect it.
            If miCurrentMessageIndex = moChartDataMessages.Count Then Return False
            Dim oMsg As MsgChartDataBatch.MarketData = moChartDataMessages(miCurrentMessageIndex)
            If oMsg.DataFormat = ChartDataFormat.T4ConsolidatedChartData Then
                moReader = ChartDataReader.GetChartDataReader(oMsg.BinData, oMsg.TradeDate, oMsg.MarketID, oMsg.DataFormat, menRequestedDataType)
            Else
                moReader = ChartDataReader.GetChartDataReader(oMsg.Data, oMsg.TradeDate, oMsg.MarketID, oMsg.DataFormat, menRequestedDataType)
            End If
        Loop

        'this should ideally be in the reader but it's easier to do here for now.
        If moReader.Change = ChartDataChange.Trade Then
            ' Summary mode, or a trade with at most one order volume, reports the reader's volumes
            ' whole and clears the split state.
            If TradeSummary OrElse moReader.OrderVolumes Is Nothing OrElse moReader.OrderVolumes.Length <= 1 Then
                miTradeVolume = moReader.TradeVolume
                miTotalTradedVolume = moReader.TotalTradedVolume
                miOrderVolumes = Nothing
                miOrderVolumeIndex = 0
            Else
                miOrderVolumes = moReader.OrderVolumes
                miOrderVolumeIndex = 0
                miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                ' Backs out the record's full volume and adds back just the first order. Example:
                ' TradeVolume 9, TotalTradedVolume 50, OrderVolumes {2, 3, 4}. Successive Reads
                ' give 2/43, 3/46 and 4/50, and then the reader advances.
                miTotalTradedVolume = moReader.TotalTradedVolume - moReader.TradeVolume + miTradeVolume
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Split state for the current trade record, used as in ConsolidatedChartData: the pending
    ''' order volumes, the index last emitted, and the volume and running total last reported.
    ''' </summary>
    Private miOrderVolumes As Integer() = Nothing
    Private miOrderVolumeIndex As Integer = 0
    Private miTradeVolume As Integer = 0
    Private miTotalTradedVolume As Integer = 0

    ''' <summary>
    ''' MarketID, TradeDate and the other forwarded values come from the current reader, so they can
    ''' change from one record to the next as Read crosses into another message.
    ''' </summary>
    Public Overrides ReadOnly Property MarketID As String
        Get
            Return moReader.MarketID
        End Get
    End Property

    Public Overrides ReadOnly Property DataType As ChartDataType
        Get
            Return moReader.DataType
        End Get
    End Property

    Public Overrides ReadOnly Property TradeDate As Date
        Get
            Return moReader.TradeDate
        End Get
    End Property

    Public Overrides ReadOnly Property Eof As Boolean
        Get
            Return moReader.Eof
        End Get
    End Property

    Public Overrides ReadOnly Property Change As ChartDataChange
        Get
            Return moReader.Change
        End Get
    End Property

    Public Overrides ReadOnly Property Mode As MarketMode
        Get
            Return moReader.Mode
        End Get
    End Property

    Public Overrides ReadOnly Property DueToSpread As Boolean
        Get
            Return moReader.DueToSpread
        End Get
    End Property

    Public Overrides ReadOnly Property AtBidOrOffer As BidOffer
        Get
            Return moReader.AtBidOrOffer
        End Get
    End Property

    ''' <summary>
    ''' Offer maps to Buy and Bid to Sell; other values give Nothing, the BuySell default.
    ''' </summary>
    Public Overrides ReadOnly Property Aggressor As BuySell
        Get
            Select Case moReader.AtBidOrOffer
                Case BidOffer.Offer
                    Return BuySell.Buy
                Case BidOffer.Bid
                    Return BuySell.Sell
            End Select
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property MinPriceIncrement As Price
        Get
            Return moReader.MinPriceIncrement
        End Get
    End Property

    Public Overrides ReadOnly Property Decimals As Integer
        Get
            Return moReader.Decimals
        End Get
    End Property

    Public Overrides ReadOnly Property PriceCode As String
        Get
            Return moReader.PriceCode
        End Get
    End Property

    ''' <summary>
    ''' CDbl converts the reader's tick value to the Double the base signature requires.
    ''' </summary>
    Public Overrides ReadOnly Property TickValue As Double
        Get
            Return CDbl(moReader.TickValue)
        End Get
    End Property

    Public Overrides ReadOnly Property Time As Date
        Get
            Return moReader.Time
        End Get
    End Property

    Public Overrides ReadOnly Property TradePrice As Price
        Get
            Return moReader.TradePrice
        End Get
    End Property

    Public Overrides ReadOnly Property BarStartTime As Date
        Get
            Return moReader.BarStartTime
        End Get
    End Property

    Public Overrides ReadOnly Property BarCloseTime As Date
        Get
            Return moReader.BarCloseTime
        End Get
    End Property

    Public Overrides ReadOnly Property BarVolume As Integer
        Get
            Return moReader.BarVolume
        End Get
    End Property

    Public Overrides ReadOnly Property BarBidVolume As Integer
        Get
            Return moReader.BarBidVolume
        End Get
    End Property

    Public Overrides ReadOnly Property BarOfferVolume As Integer
        Get
            Return moReader.BarOfferVolume
        End Get
    End Property

    Public Overrides ReadOnly Property BarTradeCount As Integer
        Get
            Return moReader.BarTradeCount
        End Get
    End Property

    Public Overrides ReadOnly Property BarTradesAtBid As Integer
        Get
            Return moReader.BarTradesAtBid
        End Get
    End Property

    Public Overrides ReadOnly Property BarTradesAtOffer As Integer
        Get
            Return moReader.BarTradesAtOffer
        End Get
    End Property

    ''' <summary>
    ''' TradeVolume and TotalTradedVolume come from Read's fields, so a split trade reports each
    ''' order rather than the whole record.
    ''' </summary>
    Public Overrides ReadOnly Property TradeVolume As Integer
        Get
            Return miTradeVolume
        End Get
    End Property

    Public Overrides ReadOnly Property TotalTradedVolume As Integer
        Get
            Return miTotalTradedVolume
        End Get
    End Property

    ''' <summary>
    ''' The reader's four bar prices are exposed under the base class's OpenPrice, HighPrice,
    ''' LowPrice and ClosePrice names.
    ''' </summary>
    Public Overrides ReadOnly Property OpenPrice As Price
        Get
            Return moReader.BarOpenPrice
        End Get
    End Property

    Public Overrides ReadOnly Property HighPrice As Price
        Get
            Return moReader.BarHighPrice
        End Get
    End Property

    Public Overrides ReadOnly Property LowPrice As Price
        Get
            Return moReader.BarLowPrice
        End Get
    End Property

    Public Overrides ReadOnly Property ClosePrice As Price
        Get
            Return moReader.BarClosePrice
        End Get
    End Property

    Public Overrides ReadOnly Property SettlementPrice As Price
        Get
            Return moReader.SettlementPrice
        End Get
    End Property

    Public Overrides ReadOnly Property SettlementHeldPrice As Price
        Get
            Return moReader.SettlementHeldPrice
        End Get
    End Property

    Public Overrides ReadOnly Property ClearedVolume As Integer
        Get
            Return moReader.ClearedVolume
        End Get
    End Property

    Public Overrides ReadOnly Property OpenInterest As Integer
        Get
            Return moReader.OpenInterest
        End Get
    End Property

    Public Overrides ReadOnly Property VWAPrice As Price
        Get
            Return moReader.VWAPrice
        End Get
    End Property

    Public Overrides ReadOnly Property BuySell As BuySell
        Get
            Return moReader.BuySell
        End Get
    End Property

    Public Overrides ReadOnly Property Volume As Integer
        Get
            Return moReader.Volume
        End Get
    End Property

    Public Overrides ReadOnly Property TPOStartTime As Date
        Get
            Return moReader.TPOStartTime
        End Get
    End Property

    Public Overrides ReadOnly Property TPOPrice As Price
        Get
            Return moReader.TPOPrice
        End Get
    End Property

    Public Overrides ReadOnly Property TPOVolume As Integer
        Get
            Return moReader.TPOVolume
        End Get
    End Property

    Public Overrides ReadOnly Property TPOVolumeAtBid As Integer
        Get
            Return moReader.TPOVolumeAtBid
        End Get
    End Property

    Public Overrides ReadOnly Property TPOVolumeAtOffer As Integer
        Get
            Return moReader.TPOVolumeAtOffer
        End Get
    End Property

    Public Overrides ReadOnly Property TPOIsOpening As Boolean
        Get
            Return moReader.TPOIsOpening
        End Get
    End Property

    Public Overrides ReadOnly Property TPOIsClosing As Boolean
        Get
            Return moReader.TPOIsClosing
        End Get
    End Property
End Class
