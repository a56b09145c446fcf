' Collects an order's fills and leg fills and derives summaries from them. Trades and leg trades
' are appended through the Add and AddLeg overloads. Update then walks both lists to compute the
' volume-weighted average fill price, the first and last fill times and per-price aggregates,
' which the read-only properties expose. The derived values are only as fresh as the last Update
' call, so callers append and then call Update. Clear returns everything to the state a new
' instance has.
Option Explicit On
Option Strict On
Imports System.IO
Imports DALLEDEX.Connection
Imports DALLEDEX.Definitions
Imports DALLEDEX.Messages


Public Class TradeData

  Private moHost As Host
  Private moOrder As Order 'Parent order
  Private moTrades As TradeList 'TradeItem or TradeReal
  Private moTradeLegs As TradeLegList 'TradeLegItem or TradeLegReal
  ''' <summary>
  ''' Stays Nothing until the first Update and again after Clear, so readers must handle the missing
  ''' value.
  ''' </summary>
  Private moAvgFillPrice As Price? = Nothing
  ''' <summary>
  ''' Keyed by fill price; Update replaces the whole list rather than editing it in place.
  ''' </summary>
  Private moAggregates As SortedList(Of Price, TradeAggregate) = Nothing
  ''' <summary>
  ''' Keyed by the leg market's ID paired with the price, so the same price on two leg markets gives
  ''' separate entries; buy-side and sell-side legs go to separate lists.
  ''' </summary>
  Private moBuyLegAggregates As SortedList(Of (String, Price), TradeAggregate) = Nothing
  Private moSellLegAggregates As SortedList(Of (String, Price), TradeAggregate) = Nothing
  ''' <summary>
  ''' Empty until a fill is seen; Update only moves this earlier and the last fill time only later,
  ''' so only Clear resets them.
  ''' </summary>
  Private mdtFirstFillTime As DateTimeDisplay
  Private mdtLastFillTime As DateTimeDisplay


  ''' <summary>
  ''' Both lists share the host and parent order given here.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order)
    moHost = poHost
    moOrder = poOrder
    moTrades = New TradeList(moHost, poOrder)
    moTradeLegs = New TradeLegList(moHost, poOrder)
    mdtFirstFillTime = New DateTimeDisplay()
    mdtLastFillTime = New DateTimeDisplay()
  End Sub

  Public ReadOnly Property Trades() As TradeList
    Get
      Return moTrades
    End Get
  End Property

  Public ReadOnly Property TradeLegs() As TradeLegList
    Get
      Return moTradeLegs
    End Get
  End Property

  Friend Function Add(ByVal piVolume As Integer, ByVal poPrice As Price, ByVal piResidualVolume As Integer, ByVal pdTime As DateTime,
                      ByVal psExchangeTradeID As String, ByVal pdExchangeTime As DateTime, ByVal psContraTrader As String, ByVal psContraBroker As String, pdTradeDate As DateTime) As Trade

    ' TradeItem takes its ID from the order's current fill count at construction, so it is built
    ' before being appended and does not count itself.
    Dim poTrade As New TradeItem(moHost, moOrder, piVolume, poPrice, piResidualVolume, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)

    Return Add(CType(poTrade, Trade))

  End Function

  ''' <summary>
  ''' Appends without checking for duplicates and does not recompute derived values; call Update
  ''' afterwards.
  ''' </summary>
  Public Function Add(ByVal poTrade As Trade) As Trade
    moTrades.Add(poTrade)
    Return poTrade
  End Function

  Friend Function AddLeg(ByVal piLegIndex As Integer, ByVal piVolume As Integer, _
      ByVal poPrice As Price, ByVal pdTime As DateTime, _
      ByVal psExchangeTradeID As String, ByVal pdExchangeTime As DateTime, _
      ByVal psContraTrader As String, ByVal psContraBroker As String, pdTradeDate As DateTime) _
      As TradeLeg

    ' The market leg is looked up by index on the parent order's market and stored on the leg fill
    ' together with the index itself.
    Dim poLeg As MarketLeg = moOrder.Market.Legs(piLegIndex)
    Dim poTradeLeg As New TradeLegItem(moHost, moOrder, poLeg, piLegIndex, piVolume, poPrice, _
      pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)

    AddLeg(poTradeLeg)

    Return poTradeLeg

  End Function

  Public Function AddLeg(ByVal poTradeLeg As TradeLeg) As TradeLeg
    moTradeLegs.Add(poTradeLeg)
    Return poTradeLeg
  End Function

  ''' <summary>
  ''' Rebuilds every derived value from scratch into locals and assigns them to the fields only at
  ''' the end, so the aggregate getters see either the previous set or the complete new one.
  ''' </summary>
  Public Sub Update()
    Dim oTotal As Price = Price.Zero
    Dim oSum As Int32 = 0
    Dim oSymbol As String = ""
    Dim oAggs As New SortedList(Of Price, TradeAggregate)
    Dim oBuyLegAggs As New SortedList(Of (String, Price), TradeAggregate)
    Dim oSellLegAggs As New SortedList(Of (String, Price), TradeAggregate)
    ' Update the calculated columns.
    Dim oTradeEnumerator = moTrades.GetEnumerator()
    While (oTradeEnumerator.MoveNext())
      Dim o As Trade = CType(oTradeEnumerator.Current(), Trade)
      ' Weighted sum for the average: fills of 10 at 100 and 30 at 104 give a total of 4120 over
      ' volume 40, an average of 103.
      oTotal += o.Price * o.Volume
      oSum = oSum + o.Volume

      'Calculate Aggregate
      Dim oNewAgg As New TradeAggregate(moOrder.Account, moOrder.Market, o.Price, o.Order.BuySell, CInt(moHost.Settings.AvgPriceCalculation))
      ' Each fill creates a fresh aggregate, offers it the previous aggregate for that price and
      ' then the fill, and replaces the map entry, so one entry per distinct price remains.
      Dim oEx As TradeAggregate = Nothing
      If oAggs.TryGetValue(o.Price, oEx) Then
        oNewAgg.TryAdd(oEx)
      End If
      oNewAgg.TryAdd(o)
      oAggs(o.Price) = oNewAgg

      ' Compares against the stored value, which is not reset at the start of Update, so the range
      ' keeps widening across calls until Clear.
      If (mdtFirstFillTime.IsEmpty OrElse mdtFirstFillTime.SystemDate > o.Time) Then
        mdtFirstFillTime = DateTimeDisplay.Create(o.Time)
      End If
      If (mdtLastFillTime.IsEmpty OrElse mdtLastFillTime.SystemDate < o.Time) Then
        mdtLastFillTime = DateTimeDisplay.Create(o.Time)
      End If

    End While

    For Each oTradeleg As TradeLeg In moTradeLegs

      ' A leg fill whose side resolves to neither Buy nor Sell, such as one with no market leg,
      ' matches no case and is left out of the leg aggregates.
      Select Case TradeLeg.GetBuySell(oTradeleg)
        Case BuySell.Buy
          Dim oNewAgg As New TradeAggregate(oTradeleg.Order.Account, oTradeleg.Leg.Market, oTradeleg.Price, BuySell.Buy, CInt(moHost.Settings.AvgPriceCalculation))
          Dim oEx As TradeAggregate = Nothing
          If oBuyLegAggs.TryGetValue((oTradeleg.Leg.Market.MarketID, oTradeleg.Price), oEx) Then
            oNewAgg.TryAdd(oEx)
          End If
          oNewAgg.TryAdd(oTradeleg)
          oBuyLegAggs((oTradeleg.Leg.Market.MarketID, oTradeleg.Price)) = oNewAgg
        Case BuySell.Sell
          Dim oNewAgg As New TradeAggregate(oTradeleg.Order.Account, oTradeleg.Leg.Market, oTradeleg.Price, BuySell.Sell, CInt(moHost.Settings.AvgPriceCalculation))
          Dim oEx As TradeAggregate = Nothing
          If oSellLegAggs.TryGetValue((oTradeleg.Leg.Market.MarketID, oTradeleg.Price), oEx) Then
            oNewAgg.TryAdd(oEx)
          End If
          oNewAgg.TryAdd(oTradeleg)
          oSellLegAggs((oTradeleg.Leg.Market.MarketID, oTradeleg.Price)) = oNewAgg
      End Select

    Next

    ' Math.Max keeps the divisor at least 1, so with no fills Price.Zero is divided by 1 instead
    ' of by zero.
    moAvgFillPrice = oTotal / Math.Max(oSum, 1)
    moAggregates = oAggs
    moBuyLegAggregates = oBuyLegAggs
    moSellLegAggregates = oSellLegAggs
  End Sub


  Public ReadOnly Property AverageFillPrice As Nullable(Of Price)
    Get
      Return moAvgFillPrice
    End Get
  End Property

  Public ReadOnly Property FirstFillTime As DateTimeDisplay
    Get
      Return mdtFirstFillTime
    End Get
  End Property

  Public ReadOnly Property LastFillTime As DateTimeDisplay
    Get
      Return mdtLastFillTime
    End Get
  End Property

  ''' <summary>
  ''' Joins each aggregate's Display with ", " in the map's sorted price order; returns an empty
  ''' string before any Update, after Clear, or when there were no fills.
  ''' </summary>
  Public ReadOnly Property Aggregates As String
    Get
      Dim sAgg As String
      ' Reads the field once so the null check and the loop use the same list even if Update or
      ' Clear replaces it meanwhile.
      Dim loAggregate = moAggregates
      If loAggregate Is Nothing OrElse loAggregate.Count = 0 Then
        Return ""
      Else
        sAgg = ""
        For Each o In loAggregate
          If sAgg <> "" Then
            sAgg &= ", "
          End If
          sAgg &= o.Value.Display
        Next
        Return sAgg
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns a new list copied from the current aggregates, so callers can change it without
  ''' touching this object's state; it is empty rather than Nothing before Update.
  ''' </summary>
  Public ReadOnly Property AggregateList As SortedList(Of Price, TradeAggregate)
    Get
      Dim lsl As New SortedList(Of Price, TradeAggregate)
      Dim loAggregate = moAggregates
      If loAggregate IsNot Nothing Then
        For Each o In loAggregate
          lsl(o.Key) = o.Value
        Next
      End If
      Return lsl
    End Get
  End Property

  ''' <summary>
  ''' Same copying rule as AggregateList, for the buy-side leg aggregates.
  ''' </summary>
  Public ReadOnly Property BuyLegAggregateList As SortedList(Of (String, Price), TradeAggregate)
    Get
      Dim lsl As New SortedList(Of (String, Price), TradeAggregate)
      Dim loAggregate = moBuyLegAggregates
      If loAggregate IsNot Nothing Then
        For Each o In loAggregate
          lsl(o.Key) = o.Value
        Next
      End If
      Return lsl
    End Get
  End Property
  ''' <summary>
  ''' Same copying rule as AggregateList, for the sell-side leg aggregates.
  ''' </summary>
  Public ReadOnly Property SellLegAggregateList As SortedList(Of (String, Price), TradeAggregate)
    Get
      Dim lsl As New SortedList(Of (String, Price), TradeAggregate)
      Dim loAggregate = moSellLegAggregates
      If loAggregate IsNot Nothing Then
        For Each o In loAggregate
          lsl(o.Key) = o.Value
        Next
      End If
      Return lsl
    End Get
  End Property

  ''' <summary>
  ''' Aggregates go back to Nothing and the fill times to empty displays, matching a fresh instance.
  ''' </summary>
  Friend Sub Clear()
    moTrades.Clear()
    moTradeLegs.Clear()

    moAggregates = Nothing
    moBuyLegAggregates = Nothing
    moSellLegAggregates = Nothing
    moAvgFillPrice = Nothing
    mdtFirstFillTime = New DateTimeDisplay()
    mdtLastFillTime = New DateTimeDisplay()

  End Sub

End Class
