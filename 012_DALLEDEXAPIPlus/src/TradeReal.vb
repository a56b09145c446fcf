' Exposes a fill that arrives in an order update message; every property reads through to the
' message object, and only the trade ID is derived and stored here.
Option Explicit On
Option Strict On
Imports DALLEDEX.Connection

Public Class TradeReal
  Inherits Trade
  Private moTrade As Messages.MsgOrderUpdateD.Trade
  Private msTradeID As String

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal poTrade As Messages.MsgOrderUpdateD.Trade)
    MyBase.New(poHost, poOrder)
    moTrade = poTrade
    ' Uses the message's sequence order rather than the fill count that TradeItem uses, so
    ' building the fill again from the same message gives the same ID.
    msTradeID = Trade.BuildTradeID(poOrder.UniqueID, poTrade.SequenceOrder)
  End Sub

  Public Overrides ReadOnly Property Price() As Price
    Get
      Return moTrade.Price
    End Get
  End Property

  Public Overrides ReadOnly Property Volume() As Integer
    Get
      Return moTrade.Volume
    End Get
  End Property

  Public Overrides ReadOnly Property ResidualVolume() As Integer
    Get
      ' Taken straight from the message; nothing here checks it against Volume.
      Return moTrade.ResidualVolume
    End Get
  End Property

  Public Overrides ReadOnly Property Time() As DateTime
    Get
      Return moTrade.Time
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTradeID() As String
    Get
      Return moTrade.ExchangeTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property TradeID() As String
    Get
      Return msTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTime() As DateTime
    Get
      Return moTrade.ExchangeTime
    End Get
  End Property

  Public Overrides ReadOnly Property ContraTrader() As String
    Get
      Return moTrade.ContraTrader
    End Get
  End Property

  Public Overrides ReadOnly Property ContraBroker() As String
    Get
      Return moTrade.ContraBroker
    End Get
  End Property

  Public Overrides ReadOnly Property TradeDate() As DateTime
    Get
      Return moTrade.TradeDate
    End Get
  End Property

End Class
