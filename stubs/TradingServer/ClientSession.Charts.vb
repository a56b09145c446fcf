' Stand-in trading server: the chart data a chart or market profile asks for. The stand-in keeps no
' trade history, so each requested range is answered as complete and empty (not to be cached); the
' charts then build their bars from the live trades of the depth subscription.

Partial Public Class ClientSession

    ''' <summary>012's ChartRequestStatus.Success and ChartDataResponseMessageFlags.NoCache, as the message carries them (integers).</summary>
    Public Const ChartStatusSuccess As Integer = 3
    Public Const ChartFlagNoCache As Integer = 1

    Private Sub ProcessChartDataBatch(poMsg As MsgChartDataBatchRequest)
        ' The current trade date is answered as a day of its own (with no trades yet), so the charts
        ' take the range as loaded and add the day's live trades.
        Dim oDays As New List(Of MsgChartDataBatch.MarketData)
        If poMsg.TradeDateStart <= Date.UtcNow.Date AndAlso Date.UtcNow.Date <= poMsg.TradeDateEnd Then
            oDays.Add(New MsgChartDataBatch.MarketData With {.MarketID = poMsg.MarketID, .TradeDate = Date.UtcNow.Date})
        End If
        Send(New MsgChartDataBatch With {
            .RequestID = poMsg.RequestID, .ExchangeID = poMsg.ExchangeID, .ContractID = poMsg.ContractID, .MarketID = poMsg.MarketID,
            .DataType = poMsg.DataType, .TradeDateStart = poMsg.TradeDateStart, .TradeDateEnd = poMsg.TradeDateEnd,
            .SessionStartTime = poMsg.SessionStartTime, .SessionEndTime = poMsg.SessionEndTime,
            .Status = ChartStatusSuccess, .Flags = ChartFlagNoCache, .CacheGenerationDate = Date.UtcNow,
            .BatchData = oDays})
    End Sub

End Class
