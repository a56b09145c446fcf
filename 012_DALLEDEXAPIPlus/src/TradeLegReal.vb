' Exposes a leg fill that arrives in an order update message, reading each value from the message
' object on every access rather than copying it. Only the trade ID is computed and stored.
Option Explicit On
Option Strict On
Imports DALLEDEX.Connection

Public Class TradeLegReal
  Inherits TradeLeg

  Private moTradeLeg As Messages.MsgOrderUpdateD.TradeLeg
  Private msTradeID As String

  Public Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal poLeg As MarketLeg,
                 ByVal poTradeLeg As Messages.MsgOrderUpdateD.TradeLeg)
    MyBase.New(poHost, poOrder, poLeg)
    moTradeLeg = poTradeLeg
    ' Numbered by the message's sequence order rather than by list position, so the ID does not
    ' depend on how many leg fills were added before. For example, order unique ID "A7" with
    ' sequence 4 gives "A7_4_TL".
    msTradeID = TradeLeg.BuildTradeID(poOrder.UniqueID, poTradeLeg.SequenceOrder)
  End Sub

  Public Overrides ReadOnly Property LegIndex() As Int32
    Get
      Return moTradeLeg.LegIndex
    End Get
  End Property

  Public Overrides ReadOnly Property Volume() As Int32
    Get
      Return moTradeLeg.Volume
    End Get
  End Property

  Public Overrides ReadOnly Property Price() As Price
    Get
      Return moTradeLeg.Price
    End Get
  End Property

  Public Overrides ReadOnly Property Time() As DateTime
    Get
      Return moTradeLeg.Time
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTradeID() As String
    Get
      Return moTradeLeg.ExchangeTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property TradeID() As String
    Get
      Return msTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTime() As DateTime
    Get
      Return moTradeLeg.ExchangeTime
    End Get
  End Property

  Public Overrides ReadOnly Property ContraTrader() As String
    Get
      Return moTradeLeg.ContraTrader
    End Get
  End Property

  Public Overrides ReadOnly Property ContraBroker() As String
    Get
      Return moTradeLeg.ContraBroker
    End Get
  End Property

  Public Overrides ReadOnly Property TradeDate() As DateTime
    Get
      Return moTradeLeg.TradeDate
    End Get
  End Property


End Class
