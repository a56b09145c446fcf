' Tracks position reports per market and the trade reports that pair opening fills with closing
' fills. PositionReportList stores reports keyed by market ID in a HashArrayList, so they can be
' reached by position or by market. It forwards each stored report's update events through its own
' events, attaching handlers on Add and detaching them on every removal path. TradeReport holds
' one open/close pairing: it starts from an opening fill, absorbs further fills by volume-weighted
' averaging, and is reduced by ClosePosition until its open volume reaches zero.
' TradeReportDisplay formats a TradeReport for presentation, and TradeReportList is a plain
' ordered collection of trade reports.
Imports System
Imports System.Collections
Imports T4.Utils

Public Class PositionReportList
  Implements ICollection

  Friend Event PositionReportUpdate(ByVal poPositionReport As PositionReport)
  Friend Event TradeReportUpdate(ByVal poPositionReport As PositionReport, ByVal poTradeReport As TradeReport)

  Private moHost As Host

  Friend Sub New(ByVal poHost As Host)
    moHost = poHost
  End Sub

  Private moHA As New HashArrayList

  ''' <summary>
  ''' The report is keyed by its position's market ID, which is the key both Remove(Market) and the
  ''' Market indexer look up. Subscribing here is what lets listeners on this list hear updates from
  ''' every stored report.
  ''' </summary>
  Friend Sub Add(ByVal poPositionReport As PositionReport)
    moHA.Add(poPositionReport, poPositionReport.Position.Market.MarketID)
    AddHandler poPositionReport.PositionReportUpdate, AddressOf PositionReportUpdateHandler
    AddHandler poPositionReport.TradeReportUpdate, AddressOf TradeReportUpdateHandler
  End Sub

  ''' <summary>
  ''' Handlers are detached before the entry leaves the store, so a removed report stops raising
  ''' this list's events. Nothing is done when no report is found for the market.
  ''' </summary>
  Friend Sub Remove(ByVal Market As Market)
    Dim oPositionReport As PositionReport = Me(Market)
    If oPositionReport IsNot Nothing Then
      RemoveHandler oPositionReport.PositionReportUpdate, AddressOf PositionReportUpdateHandler
      RemoveHandler oPositionReport.TradeReportUpdate, AddressOf TradeReportUpdateHandler
      moHA.Remove(Market.MarketID)
    End If
  End Sub

  Friend Sub Remove(ByVal index As Integer)
    Dim oPositionReport As PositionReport = Me(index)
    If oPositionReport IsNot Nothing Then
      RemoveHandler oPositionReport.PositionReportUpdate, AddressOf PositionReportUpdateHandler
      RemoveHandler oPositionReport.TradeReportUpdate, AddressOf TradeReportUpdateHandler
      moHA.Remove(index)
    End If
  End Sub

  ''' <summary>
  ''' Every report is unsubscribed before the store is emptied, because after clearing there would
  ''' be no way to reach the reports to detach them.
  ''' </summary>
  Friend Sub Clear()
    For Each oPositionReport As PositionReport In moHA
      RemoveHandler oPositionReport.PositionReportUpdate, AddressOf PositionReportUpdateHandler
      RemoveHandler oPositionReport.TradeReportUpdate, AddressOf TradeReportUpdateHandler
    Next
    moHA.Clear()
  End Sub

  Public Function Contains(ByVal Market As Market) As Boolean
    Return moHA.Contains(Market.MarketID)
  End Function

  Default Public ReadOnly Property Item(ByVal index As Integer) As PositionReport
    Get
      Return CType(moHA(index), PositionReport)
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal Market As Market) As PositionReport
    Get
      Return CType(moHA(Market.MarketID), PositionReport)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return moHA.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moHA.GetEnumerator
  End Function

  Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    moHA.CopyTo(array, index)
  End Sub

  Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return moHA.IsSynchronized
    End Get
  End Property

  Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return moHA.SyncRoot
    End Get
  End Property

  ''' <summary>
  ''' Re-raises a stored report's event unchanged, so subscribers of the list need not attach to
  ''' each report.
  ''' </summary>
  Private Sub PositionReportUpdateHandler(ByVal poPositionReport As PositionReport)
    RaiseEvent PositionReportUpdate(poPositionReport)
  End Sub

  Private Sub TradeReportUpdateHandler(ByVal poPositionReport As PositionReport, ByVal poTradeReport As TradeReport)
    RaiseEvent TradeReportUpdate(poPositionReport, poTradeReport)
  End Sub

End Class

Public Class TradeReport

  Private moHost As Host
  ''' <summary>
  ''' Each instance gets its own GUID string as its ID, including reports built by the public
  ''' constructor.
  ''' </summary>
  Private msID As String = System.Guid.NewGuid.ToString
  Private moOpenOrder As Order
  Private moCloseOrder As Order
  Private menSide As BuySell
  Private moOpenPrice As Price
  Private miOpenVolume As Integer
  Private mdOpenTime As Date 'Date opened or reopened.
  ''' <summary>
  ''' This stays Nothing until a close has been recorded, and AggregateClosePosition relies on that
  ''' to tell a first close from a later one.
  ''' </summary>
  Private moClosePrice As Price?
  Private miCloseVolume As Integer
  Private mdCloseTime As Date

  Private moDisplay As TradeReportDisplay
  Public ReadOnly Property Display() As TradeReportDisplay
    Get
      Return moDisplay
    End Get
  End Property

  Public ReadOnly Property ID() As String
    Get
      Return msID
    End Get
  End Property

  Public ReadOnly Property OpenOrder() As Order
    Get
      Return moOpenOrder
    End Get
  End Property

  Public ReadOnly Property CloseOrder() As Order
    Get
      Return moCloseOrder
    End Get
  End Property

  Public ReadOnly Property Side() As BuySell
    Get
      Return menSide
    End Get
  End Property

  Public ReadOnly Property OpenPrice() As Price
    Get
      Return moOpenPrice
    End Get
  End Property

  Public ReadOnly Property OpenVolume() As Integer
    Get
      Return miOpenVolume
    End Get
  End Property

  Public ReadOnly Property OpenTime() As Date
    Get
      Return mdOpenTime
    End Get
  End Property

  Public ReadOnly Property ClosePrice() As Price?
    Get
      Return moClosePrice
    End Get
  End Property

  Public ReadOnly Property CloseVolume() As Integer
    Get
      Return miCloseVolume
    End Get
  End Property

  Public ReadOnly Property CloseTime() As Date
    Get
      Return mdCloseTime
    End Get
  End Property

  ''' <summary>
  ''' A report counts as closed once ClosePosition has used up all of its open volume, whether or
  ''' not a close price is set.
  ''' </summary>
  Public ReadOnly Property Closed() As Boolean
    Get
      Return miOpenVolume = 0
    End Get
  End Property

  ''' <summary>
  ''' Gives the price difference times the recorded close volume. For example, a buy opened at 100
  ''' and closed at 105 with close volume 2 gives (105 - 100) * 2 = 10, and a sell with the same
  ''' numbers gives -10. A missing close price is replaced by the default Price.
  ''' </summary>
  Public ReadOnly Property PLPrice() As Price?
    Get
      If menSide = BuySell.Buy Then
        Return (moClosePrice.GetValueOrDefault() - moOpenPrice) * CLng(miCloseVolume)
      Else
        Return (moOpenPrice - moClosePrice.GetValueOrDefault()) * CLng(miCloseVolume)
      End If
    End Get
  End Property

  Public ReadOnly Property Duration() As Long
    Get
      ' Counts whole seconds from open to close. While CloseTime still holds its default value,
      ' the result is negative.
      Return DateDiff(DateInterval.Second, mdOpenTime, mdCloseTime)
    End Get
  End Property

  Public ReadOnly Property SortLevel1() As Date
    Get
      Return mdOpenTime
    End Get
  End Property

  ''' <summary>
  ''' Open reports sort by open time and fully closed ones by close time. When both volumes are
  ''' zero, the property returns the default Date.
  ''' </summary>
  Public ReadOnly Property SortLevel2() As Date
    Get
      If miOpenVolume > 0 Then
        Return mdOpenTime
      ElseIf miCloseVolume > 0 Then
        Return mdCloseTime
      End If
    End Get
  End Property

  ''' <summary>
  ''' Starts a report from an opening fill. Side, price and time come from the order and trade, but
  ''' the volume is passed separately, so only part of the fill can be assigned to this report.
  ''' </summary>
  Friend Sub New(ByVal poHost As Host, ByVal poOrderTrade As PositionReport.OrderTrade, ByVal piVolume As Integer)
    moHost = poHost
    moOpenOrder = poOrderTrade.Order
    menSide = poOrderTrade.Order.BuySell
    moOpenPrice = poOrderTrade.Trade.Price
    miOpenVolume = piVolume
    mdOpenTime = poOrderTrade.Trade.Time
    moClosePrice = Nothing
    moDisplay = New TradeReportDisplay(moHost, Me)
  End Sub

  Private Sub New(ByVal poHost As Host,
                  ByVal poOrder As Order, ByVal penSide As BuySell, ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date)
    moHost = poHost
    moOpenOrder = poOrder
    menSide = poOrder.BuySell
    moOpenPrice = poPrice
    miOpenVolume = piVolume
    mdOpenTime = pdTime
    moClosePrice = Nothing
    moDisplay = New TradeReportDisplay(moHost, Me)
  End Sub


  ''' <summary>
  ''' Builds an already paired report from stored open and close values. Unlike the other
  ''' constructors it sets the close side directly, and it takes the side from the opening order.
  ''' </summary>
  Public Sub New(ByVal poHost As Host,
                  ByVal poOpenOrder As Order, ByVal poOpenPrice As Price, ByVal piOpenVolume As Integer, ByVal pdOpenTime As Date,
                  ByVal poCloseOrder As Order, ByVal poClosePrice As Price, ByVal piCloseVolume As Integer, ByVal pdCloseTime As Date)
    moHost = poHost
    moOpenOrder = poOpenOrder
    moCloseOrder = poCloseOrder
    menSide = poOpenOrder.BuySell
    moOpenPrice = poOpenPrice
    miOpenVolume = piOpenVolume
    mdCloseTime = pdCloseTime
    moClosePrice = poClosePrice
    miCloseVolume = piCloseVolume
    mdOpenTime = pdOpenTime
    moDisplay = New TradeReportDisplay(moHost, Me)

  End Sub


  ''' <summary>
  ''' Takes the volume-weighted average of the existing and new open prices. For example, 2 lots at
  ''' 100 plus 3 lots at 105 gives (200 + 315) / 5 = 103 over 5 lots. The combined volume is the
  ''' divisor.
  ''' </summary>
  Friend Sub AggregateOpenPosition(ByVal piVolume As Integer, ByVal poPrice As Price)
    moOpenPrice = Price.FromDecimalN(((moOpenPrice.DecimalValue * miOpenVolume) + (poPrice.DecimalValue * piVolume)) / (piVolume + miOpenVolume)).GetValueOrDefault()
    miOpenVolume += piVolume
  End Sub

  Friend Sub AggregateClosePosition(ByVal piVolume As Integer, ByVal poPrice As Price)

    ' The first close simply takes the given price. Later closes average it with the prior close
    ' price, weighted by close volume in the same way as the open side.
    If moClosePrice.HasValue Then
      moClosePrice = Price.FromDecimalN(((moClosePrice.Value.DecimalValue * miCloseVolume) + (poPrice.DecimalValue * piVolume)) / (piVolume + miCloseVolume)).GetValueOrDefault()
    Else
      moClosePrice = poPrice
    End If
    miCloseVolume += piVolume
  End Sub

  ''' <summary>
  ''' Closes at most the remaining open volume and returns how many lots it used. For example, with
  ''' 5 open and 8 offered it returns 5, leaving 3 of the offer for the caller to apply elsewhere.
  ''' Close volume is set, to this call's amount only, when the position becomes fully closed, so a
  ''' partial close leaves it unchanged. Close order, price and time are overwritten on every call.
  ''' </summary>
  Friend Function ClosePosition(ByVal poOrderTrade As PositionReport.OrderTrade, ByVal piVolume As Integer) As Integer
    Dim iCanClose As Integer = Math.Min(piVolume, miOpenVolume)
    miOpenVolume -= iCanClose
    If miOpenVolume = 0 Then
      miCloseVolume = iCanClose
    End If
    moCloseOrder = poOrderTrade.Order
    moClosePrice = poOrderTrade.Trade.Price
    mdCloseTime = poOrderTrade.Trade.Time
    System.Diagnostics.Trace.WriteLine(String.Format("TradeReport.ClosePosition Side={0} OpenPrice={1} OpenVolume={2} CloseVolume={3} OpenTime={4} CanCloseVolume={5}", _
                                                     menSide, moOpenPrice, miOpenVolume, miCloseVolume, mdOpenTime, iCanClose), "Reports")
    Return iCanClose
  End Function

End Class

Public Class TradeReportDisplay

  Private moHost As Host
  Private moTradeReport As TradeReport

  Public ReadOnly Property TradeReportID() As String
    Get
      Return moTradeReport.ID
    End Get
  End Property

  Public ReadOnly Property Side() As String
    Get
      Select Case moTradeReport.Side
        Case BuySell.Buy : Return "Long"
        Case BuySell.Sell : Return "Short"
        Case Else : Return ""
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Seconds are scaled to ticks at 10,000,000 per second, so 90 seconds shows as 00:01:30. A zero
  ''' or negative duration, including one for a report that has never been closed, shows the zero
  ''' TimeSpan.
  ''' </summary>
  Public ReadOnly Property Duration() As String
    Get
      Dim oTimeSpan As TimeSpan = Nothing
      If moTradeReport.Duration > 0 Then
        oTimeSpan = New TimeSpan(moTradeReport.Duration * 10000000L)
      End If
      Return oTimeSpan.ToString
    End Get
  End Property

  ''' <summary>
  ''' Profit is converted to cash only once a closing order exists, using that order's market.
  ''' Otherwise the result is zero.
  ''' </summary>
  Public ReadOnly Property PL() As Decimal
    Get
      Dim PlVal As Decimal
      If moTradeReport.CloseOrder IsNot Nothing Then
        PlVal = Price.ToCash(moTradeReport.CloseOrder.Market, moTradeReport.PLPrice)
      End If
      Return PlVal
    End Get

  End Property
  Public ReadOnly Property OpenTime() As Date
    Get
      Return moTradeReport.OpenTime
    End Get
  End Property


  Public ReadOnly Property OpenPrice() As String
    Get
      If moTradeReport.OpenOrder IsNot Nothing Then
        Return Price.ToDisplay(moTradeReport.OpenOrder.Market, moTradeReport.OpenPrice)
      Else
        Return ""
      End If
    End Get
  End Property

  Public ReadOnly Property OpenVolume() As Integer
    Get
      Return moTradeReport.OpenVolume
    End Get
  End Property

  Public ReadOnly Property CloseTime() As Date
    Get
      Return moTradeReport.CloseTime
    End Get
  End Property

  Public ReadOnly Property ClosePrice() As String
    Get
      If moTradeReport.CloseOrder IsNot Nothing Then
        Return Price.ToDisplay(moTradeReport.CloseOrder.Market, moTradeReport.ClosePrice)
      Else
        Return ""
      End If
    End Get
  End Property

  ''' <summary>
  ''' Close volume is shown only once no volume remains open, so a partially closed report displays
  ''' 0.
  ''' </summary>
  Public ReadOnly Property CloseVolume() As Integer
    Get
      If OpenVolume = 0 Then
        Return moTradeReport.CloseVolume
      Else
        Return 0
      End If
    End Get
  End Property

  Public ReadOnly Property OpenClose() As String
    Get
      If moTradeReport.Closed Then Return "Closed"
      Return "Open"
    End Get
  End Property

  Friend Sub New(ByVal poHost As Host, ByVal poTradeReport As TradeReport)
    moHost = poHost
    moTradeReport = poTradeReport
  End Sub

End Class

''' <summary>
''' Keeps trade reports in insertion order, or at a chosen index through Insert. Unlike
''' PositionReportList, it has no key lookup and no event forwarding.
''' </summary>
Public Class TradeReportList
  Implements ICollection

  Private moHost As Host
  Private moCol As New ArrayList

  Friend Sub New(ByVal poHost As Host)
    moHost = poHost
  End Sub

  Friend Sub Add(ByVal poTradeReport As TradeReport)
    moCol.Add(poTradeReport)
  End Sub

  Friend Sub Insert(ByVal index As Integer, ByVal poTradeReport As TradeReport)
    moCol.Insert(index, poTradeReport)
  End Sub

  Friend Sub Remove(ByVal index As Integer)
    moCol.RemoveAt(index)
  End Sub

  Friend Sub Clear()
    moCol.Clear()
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As TradeReport
    Get
      Return CType(moCol.Item(index), TradeReport)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return moCol.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moCol.GetEnumerator
  End Function

  Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    moCol.CopyTo(array, index)
  End Sub

  Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return moCol.IsSynchronized
    End Get
  End Property

  Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return moCol.SyncRoot
    End Get
  End Property

End Class
