' Exposes the records of one consolidated chart message through the MarketChartData interface by
' wrapping a single ChartDataReader built from the message's binary data. Read advances that
' reader. Unless trade summary mode is on, Read also splits a trade record that carries several
' order volumes into one emitted trade per order, without advancing the reader between them.
' TradeVolume and TotalTradedVolume come from fields kept by Read. The other properties read
' straight from the reader's current record, so they are meaningful only after Read has returned
' True.
Imports DALLEDEX.Messages

Public Class ConsolidatedChartData
    Inherits MarketChartData

    ''' <summary>
    ''' Kept so the Friend Message property can hand the source message back.
    ''' </summary>
    Private ReadOnly moMsg As MsgChartConsolidatedData
    ''' <summary>
    ''' Stays Nothing when the message carries no chart data; Read then returns False at once.
    ''' </summary>
    Private moReader As ChartDataReader

    Public Sub New(ByVal poMsg As MsgChartConsolidatedData, ByVal pbTradeSummary As Boolean)
        MyBase.New(poMsg.RequestID, pbTradeSummary)
        moMsg = poMsg
        ' The reader is opened in the consolidated format with the HistoricalData type, using the
        ' message's own trade date.
        If poMsg IsNot Nothing AndAlso poMsg.ConsolidatedChartData IsNot Nothing Then
            moReader = ChartDataReader.GetChartDataReader(moMsg.ConsolidatedChartData, _
                    moMsg.TradeDate, ChartDataFormat.T4ConsolidatedChartData, ChartDataType.HistoricalData)
        Else
            moReader = Nothing
        End If
    End Sub

#Region "Public properties"

    Friend ReadOnly Property Message As MsgChartConsolidatedData
        Get
            Return moMsg
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Order volumes of the current trade record while it is being split; Nothing when the record
    ''' is reported whole.
    ''' </summary>
    Private miOrderVolumes As Integer() = Nothing
    ''' <summary>
    ''' Position in miOrderVolumes of the order last emitted; reset to 0 for each newly split
    ''' record.
    ''' </summary>
    Private miOrderVolumeIndex As Integer = 0
    ''' <summary>
    ''' Volume of the trade emitted by the last Read; records that are not trades leave it
    ''' unchanged, so it keeps the last trade's value.
    ''' </summary>
    Private miTradeVolume As Integer = 0
    ''' <summary>
    ''' Running total after the emitted trade; while a record is split it rises order by order until
    ''' it matches the reader's own total.
    ''' </summary>
    Private miTotalTradedVolume As Integer = 0

    Public Overrides Function Read() As Boolean
        If moReader Is Nothing Then Return False
        ' Before advancing the reader, emit the next pending order of a split trade. On the first
        ' call miOrderVolumes is Nothing, so control falls through to moReader.Read. Once the
        ' index passes the last order, control also falls through and the reader moves on.
        If moReader.Change = ChartDataChange.Trade AndAlso Not TradeSummary Then
            If miOrderVolumes IsNot Nothing AndAlso miOrderVolumes.Length > 1 Then
                miOrderVolumeIndex += 1
                If miOrderVolumeIndex < miOrderVolumes.Length Then
                    ' Math.Abs drops any sign on an order entry, so -6 is reported as a volume of
                    ' 6.
                    miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                    miTotalTradedVolume += miTradeVolume
                    Return True
                End If
            End If
        End If

        ' False here means the reader has no more records; the volume fields keep their last
        ' values.
        If Not moReader.Read() Then Return False

        If moReader.Change = ChartDataChange.Trade Then
            ' A trade record is reported whole when summary mode is on or when it has at most one
            ' order volume; clearing miOrderVolumes stops the split branch above from firing on
            ' the next call.
            If TradeSummary OrElse moReader.OrderVolumes Is Nothing OrElse moReader.OrderVolumes.Length <= 1 Then
                miTradeVolume = moReader.TradeVolume
                miTotalTradedVolume = moReader.TotalTradedVolume
                miOrderVolumes = Nothing
                miOrderVolumeIndex = 0
            Else
                miOrderVolumes = moReader.OrderVolumes
                miOrderVolumeIndex = 0
                miTradeVolume = Math.Abs(miOrderVolumes(miOrderVolumeIndex))
                ' Backs out the record's full volume and adds only the first order, so the total
                ' reflects what has been emitted so far. Example: TradeVolume 10,
                ' TotalTradedVolume 110, OrderVolumes {4, -6}. This Read gives 4 and 104, the next
                ' gives 6 and 110, and the one after advances the reader.
                miTotalTradedVolume = moReader.TotalTradedVolume - moReader.TradeVolume + miTradeVolume
            End If
        End If

        Return True
    End Function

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

    Public Overrides ReadOnly Property Aggressor As BuySell
        Get
            ' A trade at the offer is reported as a Buy aggressor and one at the bid as a Sell;
            ' any other value returns Nothing, the default of BuySell.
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

    Public Overrides ReadOnly Property TickValue As Double
        Get
            ' CDbl converts the reader's tick value to the Double the base signature requires.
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
    ''' Unlike the neighbouring properties, TradeVolume and TotalTradedVolume come from fields set
    ''' by Read, because a split trade emits several values for one reader record.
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
    ''' OpenPrice, HighPrice, LowPrice and ClosePrice map to the reader's Bar-prefixed prices.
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
