' Presents one fill as display-ready values, reading from the wrapped trade each time a property
' is accessed so it follows later changes to that trade.
Option Explicit On
Option Strict On

Public Class TradeDisplay

  Private moHost As Host
  Private moTrade As Trade

  Public ReadOnly Property [Date]() As DateTime
    Get
      Return moTrade.Time
    End Get
  End Property

  Public ReadOnly Property Time() As DateTime
    Get
      Return moTrade.Time
    End Get
  End Property

  Public ReadOnly Property BuySell() As String
    Get
      ' The side comes from the parent order, so every fill of one order shows the same text.
      Return moTrade.Order.BuySell.ToString()
    End Get
  End Property

  Public ReadOnly Property Volume() As Int32
    Get
      Return moTrade.Volume
    End Get
  End Property

  Public ReadOnly Property Price() As String
    Get
      ' Formatted with the parent order's market, which decides how the price is rendered.
      Return DALLEDEX.Price.ToDisplay(moTrade.Order.Market, moTrade.Price)
    End Get
  End Property

  Public ReadOnly Property ExchangeTime() As DateTime
    Get
      Return moTrade.ExchangeTime
    End Get
  End Property

  Public ReadOnly Property ExchangeTradeID() As String
    Get
      Return moTrade.ExchangeTradeID
    End Get
  End Property

  Public ReadOnly Property ContraTrader() As String
    Get
      Return moTrade.ContraTrader
    End Get
  End Property

  Public ReadOnly Property ContraBroker() As String
    Get
      Return moTrade.ContraBroker
    End Get
  End Property

  ' Internal ctor so that TradeList will give us a list of our TradeDisplay
  ' classes without the consumer calling public ctors for us.
  Friend Sub New(ByVal poHost As Host, ByVal poTrade As Trade)
    moHost = poHost
    moTrade = poTrade
  End Sub

End Class
