' Holds a leg fill whose values are passed in directly, built by TradeData.AddLeg from raw fields
' after it resolves the market leg. All values, including the generated trade ID, are fixed at
' construction and only read afterwards.
Option Explicit On
Option Strict On
Imports DALLEDEX.Connection

Public Class TradeLegItem
  Inherits TradeLeg

  ''' <summary>
  ''' Kept beside the MarketLeg so the leg's market can be looked up again on the parent order's
  ''' market, as the leg display does when formatting the price.
  ''' </summary>
  Private miLegIndex As Int32
  Private miVolume As Int32
  Private moPrice As Price
  Private mdTime As DateTime
  Private msExchangeTradeID As String
  Private msTradeID As String
  Private mdExchangeTime As DateTime
  Private msContraTrader As String
  Private msContraBroker As String
  ''' <summary>
  ''' Compared with the contract's trade date by IsCurrentDayTrade in the base class.
  ''' </summary>
  Private mdTradeDate As DateTime

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal poLeg As MarketLeg, ByVal piLegIndex As Int32,
                 ByVal piVolume As Int32, ByVal poPrice As Price, ByVal pdTime As DateTime,
                 ByVal psExchangeTradeID As String, ByVal pdExchangeTime As DateTime, ByVal psContraTrader As String, ByVal psContraBroker As String, pdTradeDate As DateTime)
    ' The base constructor stores the order and leg and creates the display before these fields
    ' are set; the display only reads them later.
    MyBase.New(poHost, poOrder, poLeg)
    miLegIndex = piLegIndex
    miVolume = piVolume
    moPrice = poPrice
    mdTime = pdTime
    msExchangeTradeID = psExchangeTradeID
    ' Numbered by its place among the order's leg fills, from 1, as a fill's sequence order is.
    msTradeID = TradeLeg.BuildTradeID(poOrder.UniqueID, poOrder.Trades.TradeLegs.Count + 1)
    mdExchangeTime = pdExchangeTime
    msContraTrader = psContraTrader
    msContraBroker = psContraBroker
    mdTradeDate = pdTradeDate
  End Sub

  Public Overrides ReadOnly Property LegIndex() As Int32
    Get
      Return miLegIndex
    End Get
  End Property

  Public Overrides ReadOnly Property Volume() As Int32
    Get
      Return miVolume
    End Get
  End Property

  Public Overrides ReadOnly Property Price() As Price
    Get
      Return moPrice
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

End Class
