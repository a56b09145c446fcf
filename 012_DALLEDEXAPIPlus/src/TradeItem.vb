' Holds a fill whose values are supplied directly rather than read from an order update message;
' TradeData builds it from raw fields and appends it to the order's fill list. Every value is
' fixed at construction except the volume, which AggregateVolume can grow or shrink.
Option Explicit On
Option Strict On

Public Class TradeItem
  Inherits Trade
  Private miVolume As Int32
  Private moPrice As Price
  ''' <summary>
  ''' Passed through unchanged from the caller; nothing here computes or checks it.
  ''' </summary>
  Private miResidualVolume As Int32
  Private mdTime As DateTime
  Private msExchangeTradeID As String
  ''' <summary>
  ''' Built once in the constructor and never changed, so later fills on the order do not renumber
  ''' it.
  ''' </summary>
  Private msTradeID As String
  Private mdExchangeTime As DateTime
  Private msContraTrader As String
  Private msContraBroker As String
  Private mdTradeDate As DateTime

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal piVolume As Int32, ByVal poPrice As Price,
                 ByVal piResidualVolume As Int32, ByVal pdTime As DateTime,
                 ByVal psExchangeTradeID As String, ByVal pdExchangeTime As DateTime, ByVal psContraTrader As String, ByVal psContraBroker As String, pdTradeDate As DateTime)
    MyBase.New(poHost, poOrder)
    miVolume = piVolume
    moPrice = poPrice
    miResidualVolume = piResidualVolume
    mdTime = pdTime
    msExchangeTradeID = psExchangeTradeID
    ' Numbered by its place among the order's fills, from 1, as a fill's sequence order is.
    msTradeID = Trade.BuildTradeID(poOrder.UniqueID, poOrder.Trades.Trades.Count + 1)
    mdExchangeTime = pdExchangeTime
    msContraTrader = psContraTrader
    msContraBroker = psContraBroker
    mdTradeDate = pdTradeDate
  End Sub

  Public Overrides ReadOnly Property Price() As Price
    Get
      Return moPrice
    End Get
  End Property

  Public Overrides ReadOnly Property Volume() As Int32
    Get
      Return miVolume
    End Get
  End Property

  Public Overrides ReadOnly Property ResidualVolume() As Integer
    Get
      Return miResidualVolume
    End Get
  End Property

  Public Overrides ReadOnly Property Time() As DateTime
    Get
      Return mdTime
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTradeID() As String
    Get
      Return msExchangeTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property TradeID() As String
    Get
      Return msTradeID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTime() As DateTime
    Get
      Return mdExchangeTime
    End Get
  End Property

  Public Overrides ReadOnly Property ContraTrader() As String
    Get
      Return msContraTrader
    End Get
  End Property

  Public Overrides ReadOnly Property ContraBroker() As String
    Get
      Return msContraBroker
    End Get
  End Property

  Public Overrides ReadOnly Property TradeDate() As DateTime
    Get
      Return mdTradeDate
    End Get
  End Property

  ''' <summary>
  ''' Adds to the stored volume in place: a fill of 10 becomes 15 after AggregateVolume(5), and a
  ''' negative argument reduces it; no bound is checked.
  ''' </summary>
  Friend Sub AggregateVolume(ByVal piVolume As Int32)
    miVolume += piVolume
  End Sub

End Class
