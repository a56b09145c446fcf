' Stand-in trading server (stands in for the trading server these machines lack): one market's
' book. Other traders' liquidity is a ladder of price levels around the data file's starting price
' that moves over time; client orders match against it (marketable ones at once, at the book's
' prices) or rest in it until the book crosses them or they are pulled.

''' <summary>A trade in the market: a client fill (Order set) or another traders' trade.</summary>
Public Class BookTrade
    Public Order As ServerOrder
    Public Price As Decimal
    Public Volume As Integer
    Public Aggressor As BuySell
    Public Time As Date
    Public TradeID As String
    ''' <summary>The market's total traded volume after this trade.</summary>
    Public TotalTradedVolume As Integer
    ''' <summary>False for the resting side of a match between two client orders (one market trade, two fills).</summary>
    Public IsMarketTrade As Boolean = True
End Class

Public Class MarketBook
    Public Const Levels As Integer = 5

    Public ReadOnly Market As DataMarket
    ''' <summary>Other traders' liquidity: price → volume.</summary>
    Public ReadOnly Bids As New SortedDictionary(Of Decimal, Integer)
    Public ReadOnly Offers As New SortedDictionary(Of Decimal, Integer)
    ''' <summary>Client orders working in this market.</summary>
    Public ReadOnly Orders As New List(Of ServerOrder)
    ''' <summary>The market's trades since the server started (the chart data it answers).</summary>
    Public ReadOnly Trades As New List(Of BookTrade)
    Public LastTradePrice As Decimal?
    Public LastTradeVolume As Integer
    Public TotalTradedVolume As Integer
    Public Open As Decimal?
    Public High As Decimal?
    Public Low As Decimal?
    Public ReadOnly Settlement As Decimal
    Public Mode As MarketMode = MarketMode.Open
    ''' <summary>Bumped on every change of the book, trade or mode.</summary>
    Public ChangeCount As Integer

    Private ReadOnly moRandom As Random
    Private ReadOnly moVPT As VPT
    Private miTradeID As Integer

    Public Sub New(poMarket As DataMarket, piSeed As Integer)
        Market = poMarket
        moRandom = New Random(piSeed)
        If poMarket.Contract.VTT <> "" Then
            moVPT = New VPT(poMarket.Contract.VTT, poMarket.MarketID, Nothing, New Price(poMarket.Contract.MinPriceIncrement))
        End If
        Settlement = poMarket.StartPrice
        BuildLadder(poMarket.StartPrice)
    End Sub

    ''' <summary>The price n ticks away (n may be negative), following the tick table.</summary>
    Public Function StepPrice(pdPrice As Decimal, piTicks As Integer) As Decimal
        If moVPT IsNot Nothing Then Return moVPT.AddNums(New Price(pdPrice), piTicks).Value
        Return pdPrice + piTicks * Market.Contract.MinPriceIncrement
    End Function

    Public ReadOnly Property BestBid As Decimal?
        Get
            Dim dBest As Decimal? = If(Bids.Count > 0, Bids.Keys.Last, CType(Nothing, Decimal?))
            For Each oOrder In Orders
                If oOrder.BuySell = BuySell.Buy AndAlso oOrder.IsLimitWorking AndAlso (Not dBest.HasValue OrElse oOrder.LimitPrice > dBest) Then dBest = oOrder.LimitPrice
            Next
            Return dBest
        End Get
    End Property

    Public ReadOnly Property BestOffer As Decimal?
        Get
            Dim dBest As Decimal? = If(Offers.Count > 0, Offers.Keys.First, CType(Nothing, Decimal?))
            For Each oOrder In Orders
                If oOrder.BuySell = BuySell.Sell AndAlso oOrder.IsLimitWorking AndAlso (Not dBest.HasValue OrElse oOrder.LimitPrice < dBest) Then dBest = oOrder.LimitPrice
            Next
            Return dBest
        End Get
    End Property

    ''' <summary>Bid or offer lines, best first, other traders' and clients' volume together.</summary>
    Public Function GetDepth(penSide As BuySell, piMaxLevels As Integer) As List(Of KeyValuePair(Of Decimal, Integer))
        Dim oLevels As New Dictionary(Of Decimal, Integer)
        For Each oPair In If(penSide = BuySell.Buy, Bids, Offers)
            oLevels(oPair.Key) = oPair.Value
        Next
        For Each oOrder In Orders
            If oOrder.BuySell = penSide AndAlso oOrder.IsLimitWorking Then
                Dim iVol As Integer = 0
                oLevels.TryGetValue(oOrder.LimitPrice.Value, iVol)
                oLevels(oOrder.LimitPrice.Value) = iVol + oOrder.WorkingVolume
            End If
        Next
        Dim oSorted = If(penSide = BuySell.Buy, oLevels.OrderByDescending(Function(p) p.Key), oLevels.OrderBy(Function(p) p.Key))
        Return oSorted.Take(piMaxLevels).ToList
    End Function

    ''' <summary>
    ''' Takes a new client order: triggers stops, fills what is marketable against the book at the
    ''' book's prices, and leaves the rest working (limit orders) or cancels it (immediate orders).
    ''' </summary>
    Public Function Submit(poOrder As ServerOrder) As List(Of BookTrade)
        Dim oTrades As New List(Of BookTrade)
        Orders.Add(poOrder)
        CheckOrder(poOrder, oTrades)
        ChangeCount += 1
        Return oTrades
    End Function

    ''' <summary>A revised order is checked again: a new limit may now be marketable.</summary>
    Public Function Revised(poOrder As ServerOrder) As List(Of BookTrade)
        Dim oTrades As New List(Of BookTrade)
        CheckOrder(poOrder, oTrades)
        ChangeCount += 1
        Return oTrades
    End Function

    Public Sub Remove(poOrder As ServerOrder)
        Orders.Remove(poOrder)
        ChangeCount += 1
    End Sub

    Private Sub CheckOrder(poOrder As ServerOrder, poTrades As List(Of BookTrade))
        If Not poOrder.Triggered Then
            If Not StopTouched(poOrder) Then Return
            poOrder.Triggered = True
        End If
        If poOrder.IsMarketOrder Then
            TakeLiquidity(poOrder, Nothing, poTrades)
        Else
            TakeLiquidity(poOrder, poOrder.LimitPrice, poTrades)
        End If
        If poOrder.WorkingVolume > 0 AndAlso (poOrder.IsImmediate OrElse poOrder.IsMarketOrder) Then
            ' What an immediate order cannot fill at once is cancelled.
            poOrder.Status = OrderStatus.Finished
            poOrder.CancelledByServer = True
        End If
        If poOrder.Status = OrderStatus.Finished Then Orders.Remove(poOrder)
    End Sub

    ''' <summary>A stop is touched when the market trades or is offered (bid) at or through it.</summary>
    Private Function StopTouched(poOrder As ServerOrder) As Boolean
        Dim dStop As Decimal = poOrder.StopPrice.Value
        If poOrder.BuySell = BuySell.Buy Then
            Return (LastTradePrice.HasValue AndAlso LastTradePrice.Value >= dStop) OrElse (Offers.Count > 0 AndAlso Offers.Keys.First >= dStop)
        Else
            Return (LastTradePrice.HasValue AndAlso LastTradePrice.Value <= dStop) OrElse (Bids.Count > 0 AndAlso Bids.Keys.Last <= dStop)
        End If
    End Function

    ''' <summary>
    ''' Fills the order against the other side of the book, best price first, as far as the limit
    ''' allows (no limit: as far as needed; the ladder is refilled beyond its last level). At a price
    ''' other clients' resting orders are matched before other traders' liquidity; they fill at their
    ''' own price.
    ''' </summary>
    Private Sub TakeLiquidity(poOrder As ServerOrder, pdLimit As Decimal?, poTrades As List(Of BookTrade))
        Dim bBuy As Boolean = poOrder.BuySell = BuySell.Buy
        Dim oSide = If(bBuy, Offers, Bids)
        Dim iGuard As Integer = 0
        While poOrder.WorkingVolume > 0 AndAlso iGuard < 1000
            iGuard += 1
            If oSide.Count = 0 Then RefillSide(bBuy)
            Dim dPrice As Decimal = If(bBuy, oSide.Keys.First, oSide.Keys.Last)
            Dim oResting As ServerOrder = Orders.Where(Function(o) o IsNot poOrder AndAlso o.BuySell <> poOrder.BuySell AndAlso o.IsLimitWorking).
                OrderBy(Function(o) If(bBuy, o.LimitPrice.Value, -o.LimitPrice.Value)).ThenBy(Function(o) o.SubmitTime).FirstOrDefault
            If oResting IsNot Nothing AndAlso If(bBuy, oResting.LimitPrice.Value <= dPrice, oResting.LimitPrice.Value >= dPrice) Then
                dPrice = oResting.LimitPrice.Value
            Else
                oResting = Nothing
            End If
            If pdLimit.HasValue Then
                If bBuy AndAlso dPrice > pdLimit.Value Then Exit While
                If Not bBuy AndAlso dPrice < pdLimit.Value Then Exit While
            End If
            If oResting IsNot Nothing Then
                Dim iMatched As Integer = Math.Min(oResting.WorkingVolume, poOrder.WorkingVolume)
                Dim oTrade = Fill(poOrder, dPrice, iMatched, poOrder.BuySell)
                poTrades.Add(oTrade)
                Dim oPassive As New BookTrade With {.Order = oResting, .Price = dPrice, .Volume = iMatched, .Aggressor = poOrder.BuySell,
                    .Time = oTrade.Time, .TradeID = oTrade.TradeID, .IsMarketTrade = False}
                oResting.AddFill(oPassive)
                If oResting.WorkingVolume = 0 Then
                    oResting.Status = OrderStatus.Finished
                    Orders.Remove(oResting)
                End If
                poTrades.Add(oPassive)
                Continue While
            End If
            Dim iVolume As Integer = Math.Min(oSide(dPrice), poOrder.WorkingVolume)
            If oSide(dPrice) = iVolume Then oSide.Remove(dPrice) Else oSide(dPrice) -= iVolume
            poTrades.Add(Fill(poOrder, dPrice, iVolume, poOrder.BuySell))
        End While
    End Sub

    Private Function Fill(poOrder As ServerOrder, pdPrice As Decimal, piVolume As Integer, penAggressor As BuySell) As BookTrade
        Dim oTrade = RecordTrade(pdPrice, piVolume, penAggressor)
        oTrade.Order = poOrder
        poOrder.AddFill(oTrade)
        If poOrder.WorkingVolume = 0 Then poOrder.Status = OrderStatus.Finished
        Return oTrade
    End Function

    Private Function RecordTrade(pdPrice As Decimal, piVolume As Integer, penAggressor As BuySell) As BookTrade
        miTradeID += 1
        LastTradePrice = pdPrice
        LastTradeVolume = piVolume
        TotalTradedVolume += piVolume
        If Not Open.HasValue Then Open = pdPrice
        If Not High.HasValue OrElse pdPrice > High Then High = pdPrice
        If Not Low.HasValue OrElse pdPrice < Low Then Low = pdPrice
        ChangeCount += 1
        Dim oTrade As New BookTrade With {.Price = pdPrice, .Volume = piVolume, .Aggressor = penAggressor, .Time = Date.UtcNow, .TotalTradedVolume = TotalTradedVolume,
            .TradeID = Market.MarketID & ":" & miTradeID}
        Trades.Add(oTrade)
        Return oTrade
    End Function

    ''' <summary>
    ''' One step of the market: the ladder may move a tick up or down, another trader may trade at
    ''' the best bid or offer, and client orders the book now crosses fill at their own price.
    ''' </summary>
    Public Function Move() As List(Of BookTrade)
        Dim oTrades As New List(Of BookTrade)
        Dim dBid As Decimal = If(Bids.Count > 0, Bids.Keys.Last, StepPrice(Offers.Keys.First, -1))
        Dim iDir As Integer = moRandom.Next(10)
        If iDir < 3 Then
            BuildLadder(StepPrice(dBid, 1))
        ElseIf iDir < 6 AndAlso (StepPrice(dBid, -1) > 0 OrElse Market.Legs.Count > 0) Then
            BuildLadder(StepPrice(dBid, -1))
        End If
        If moRandom.Next(2) = 0 Then
            Dim bBuy As Boolean = moRandom.Next(2) = 0
            Dim oSide = If(bBuy, Offers, Bids)
            Dim dPrice As Decimal = If(bBuy, oSide.Keys.First, oSide.Keys.Last)
            Dim iVolume As Integer = Math.Min(moRandom.Next(1, 6), oSide(dPrice))
            If oSide(dPrice) = iVolume Then oSide.Remove(dPrice) Else oSide(dPrice) -= iVolume
            If oSide.Count = 0 Then RefillSide(bBuy)
            oTrades.Add(RecordTrade(dPrice, iVolume, If(bBuy, BuySell.Buy, BuySell.Sell)))
        End If
        For Each oOrder In Orders.ToList
            If Not oOrder.Triggered Then
                If Not StopTouched(oOrder) Then Continue For
                oOrder.Triggered = True
                CheckOrder(oOrder, oTrades)
                Continue For
            End If
            If Not oOrder.IsLimitWorking Then Continue For
            Dim bCrossed As Boolean
            If oOrder.BuySell = BuySell.Buy Then
                bCrossed = Offers.Count > 0 AndAlso Offers.Keys.First <= oOrder.LimitPrice.Value
            Else
                bCrossed = Bids.Count > 0 AndAlso Bids.Keys.Last >= oOrder.LimitPrice.Value
            End If
            If bCrossed Then
                ' The resting order was there first: it fills in full at its own price.
                oTrades.Add(Fill(oOrder, oOrder.LimitPrice.Value, oOrder.WorkingVolume, -oOrder.BuySell))
                Orders.Remove(oOrder)
            End If
        Next
        ChangeCount += 1
        Return oTrades
    End Function

    ''' <summary>Rebuilds the ladder with the best bid at pdBestBid, keeping the volume of levels that stay.</summary>
    Private Sub BuildLadder(pdBestBid As Decimal)
        Dim oOldBids As New Dictionary(Of Decimal, Integer)(Bids)
        Dim oOldOffers As New Dictionary(Of Decimal, Integer)(Offers)
        Bids.Clear()
        Offers.Clear()
        Dim dPrice As Decimal = pdBestBid
        For i As Integer = 1 To Levels
            If dPrice <= 0 AndAlso Market.Legs.Count = 0 Then Exit For
            Dim iVol As Integer
            Bids(dPrice) = If(oOldBids.TryGetValue(dPrice, iVol), iVol, moRandom.Next(5, 51))
            dPrice = StepPrice(dPrice, -1)
        Next
        dPrice = StepPrice(pdBestBid, 1)
        For i As Integer = 1 To Levels
            Dim iVol As Integer
            Offers(dPrice) = If(oOldOffers.TryGetValue(dPrice, iVol), iVol, moRandom.Next(5, 51))
            dPrice = StepPrice(dPrice, 1)
        Next
    End Sub

    Private Sub RefillSide(pbOffers As Boolean)
        If pbOffers Then
            Dim dFrom As Decimal = If(LastTradePrice, Market.StartPrice)
            For i As Integer = 1 To Levels
                Offers(StepPrice(dFrom, i)) = moRandom.Next(5, 51)
            Next
        Else
            Dim dFrom As Decimal = If(LastTradePrice, Market.StartPrice)
            For i As Integer = 1 To Levels
                Dim dPrice = StepPrice(dFrom, -i)
                If dPrice > 0 OrElse Market.Legs.Count > 0 Then Bids(dPrice) = moRandom.Next(5, 51)
            Next
        End If
    End Sub
End Class
