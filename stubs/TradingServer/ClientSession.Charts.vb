' Stand-in trading server: the chart data the charts, the market profile and the option history ask
' for, answered from the stand-in's own trade record (each book's trades since the server started):
' a day before it started has no trades and is answered empty. The trades go in the chart data form
' of 008's ChartDataWriter, as the client's readers take it.

Partial Public Class ClientSession

    ''' <summary>012's ChartRequestStatus.Failed, .Success and .Complete and ChartDataResponseMessageFlags.NoCache, as the messages carry them (integers).</summary>
    Public Const ChartStatusFailed As Integer = 1
    Public Const ChartStatusSuccess As Integer = 3
    Public Const ChartStatusComplete As Integer = 4
    Public Const ChartFlagNoCache As Integer = 1

    ''' <summary>
    ''' Each trade date of the range up to the current one as a day of its own, with the trades of
    ''' the market asked for, or of every market of the contract when none is named: a day without
    ''' trades is a loaded day all the same (the charts take the current one as loaded and add its live
    ''' trades). A range that ends before the server started is one it has no record of: the request
    ''' fails, so the charts and the market profile stop asking for earlier days. Not to be cached:
    ''' the current day grows.
    ''' </summary>
    Private Sub ProcessChartDataBatch(poMsg As MsgChartDataBatchRequest)
        Dim oBooks = ChartBooks(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID)
        Dim oDays As New List(Of MsgChartDataBatch.MarketData)
        Dim bNoRecord As Boolean = poMsg.TradeDateEnd.Date < moServer.Started.Date
        Dim dDay As Date = poMsg.TradeDateStart.Date
        Do While Not bNoRecord AndAlso dDay <= poMsg.TradeDateEnd.Date AndAlso dDay <= Date.UtcNow.Date
            Dim oTrades = DayTrades(oBooks, dDay)
            oDays.Add(New MsgChartDataBatch.MarketData With {
                .MarketID = poMsg.MarketID, .TradeDate = dDay, .TTV = oTrades.Sum(Function(t) t.Value.Volume),
                .DataFormat = ChartDataFormat.T4ConsolidatedChartData, .BinData = ChartData(oTrades, dDay)})
            dDay = dDay.AddDays(1)
        Loop
        Send(New MsgChartDataBatch With {
            .RequestID = poMsg.RequestID, .ExchangeID = poMsg.ExchangeID, .ContractID = poMsg.ContractID, .MarketID = poMsg.MarketID,
            .DataType = poMsg.DataType, .TradeDateStart = poMsg.TradeDateStart, .TradeDateEnd = poMsg.TradeDateEnd,
            .SessionStartTime = poMsg.SessionStartTime, .SessionEndTime = poMsg.SessionEndTime,
            .Status = If(bNoRecord, ChartStatusFailed, ChartStatusSuccess), .Flags = ChartFlagNoCache, .CacheGenerationDate = Date.UtcNow,
            .BatchData = oDays})
    End Sub

    ''' <summary>The trades of every market of the contract on the trade date asked for, in one block.</summary>
    Private Sub ProcessChartConsolidatedData(poMsg As MsgChartConsolidatedDataRequest)
        Send(New MsgChartConsolidatedData With {
            .RequestID = poMsg.RequestID, .ExchangeID = poMsg.ExchangeID, .ContractID = poMsg.ContractID, .TradeDate = poMsg.TradeDate,
            .Status = ChartStatusSuccess, .ConsolidatedChartData = ChartData(DayTrades(ChartBooks(poMsg.ExchangeID, poMsg.ContractID, ""), poMsg.TradeDate.Date), poMsg.TradeDate.Date)})
    End Sub

    ''' <summary>The volume each market of the contract traded on the trade date asked for (Complete: what 012's ActiveMarketRequest takes as done).</summary>
    Private Sub ProcessChartContractData(poMsg As MsgChartContractDataRequest)
        Dim oAnswer As New MsgChartContractData With {
            .RequestID = poMsg.RequestID, .ExchangeID = poMsg.ExchangeID, .ContractID = poMsg.ContractID, .TradeDate = poMsg.TradeDate, .Status = ChartStatusComplete}
        For Each oBook In ChartBooks(poMsg.ExchangeID, poMsg.ContractID, "")
            oAnswer.Markets.Add(New MsgChartContractData.MarketData With {
                .MarketID = oBook.Market.MarketID, .TTV = DayTrades({oBook}, poMsg.TradeDate.Date).Sum(Function(t) t.Value.Volume)})
        Next
        Send(oAnswer)
    End Sub

    ''' <summary>The book of the market named, or of every market of the contract when none is.</summary>
    Private Function ChartBooks(psExchangeID As String, psContractID As String, psMarketID As String) As List(Of MarketBook)
        Return moServer.Books.Values.Where(Function(b) b.Market.Contract.ExchangeID = psExchangeID AndAlso b.Market.Contract.ContractID = psContractID AndAlso
                                               (psMarketID = "" OrElse b.Market.MarketID = psMarketID)).ToList
    End Function

    ''' <summary>The books' trades of one trade date (the stand-in's trade date is the UTC date), in time order.</summary>
    Private Shared Function DayTrades(poBooks As IEnumerable(Of MarketBook), pdDay As Date) As List(Of KeyValuePair(Of MarketBook, BookTrade))
        Return poBooks.SelectMany(Function(b) b.Trades.Where(Function(t) t.Time.Date = pdDay).Select(Function(t) New KeyValuePair(Of MarketBook, BookTrade)(b, t))).
            OrderBy(Function(p) p.Value.Time).ToList
    End Function

    ''' <summary>A trade date's trades as chart data: the trade date, then each trade under its market's id and definition.</summary>
    Private Shared Function ChartData(poTrades As List(Of KeyValuePair(Of MarketBook, BookTrade)), pdDay As Date) As Byte()
        Using oStream As New MemoryStream
            Using oWriter = ChartDataWriter.CreateChartDataWriter(oStream, pdDay, "", ChartDataFormat.T4ConsolidatedChartData, ChartDataType.Trade, ChartFormat.Options.All)
                For Each oPair In poTrades
                    Dim oCon = oPair.Key.Market.Contract
                    oWriter.SaveTrade(oPair.Key.Market.MarketID, oPair.Value.Time.Ticks, oPair.Value.Volume, New Price(oPair.Value.Price), oPair.Value.TotalTradedVolume,
                                      New Price(oCon.MinPriceIncrement), oCon.Decimals, "", oCon.TickValue, oCon.VTT, Nothing, False,
                                      If(oPair.Value.Aggressor = BuySell.Buy, BidOffer.Offer, BidOffer.Bid))
                Next
            End Using
            Return oStream.ToArray
        End Using
    End Function

End Class
