Option Explicit On
Option Strict On
Imports DALLEDEX.Connection

''' <summary>
''' Read-only view of one leg fill for grid binding. Values read through to the leg on each
''' access.
''' </summary>
Public Class TradeLegDisplay

  Private moHost As Host
  Private moTradeLeg As TradeLeg

  Public ReadOnly Property [Date]() As DateTime
    Get
      Return moTradeLeg.Time
    End Get
  End Property

  Public ReadOnly Property Time() As DateTime
    Get
      Return moTradeLeg.Time
    End Get
  End Property

  Public ReadOnly Property BuySell() As String
    Get
      Return BuySellValue.ToString()
    End Get
  End Property

  ''' <summary>
  ''' Same rule as TradeLeg.GetBuySell, so zero leg volume counts as negative. This property needs
  ''' Leg to be set.
  ''' </summary>
  Public ReadOnly Property BuySellValue() As BuySell
    Get
      If moTradeLeg.Order.BuySell = DALLEDEX.BuySell.Buy Then
        ' When the order is BUY:
        ' Assumes positive leg = BUY
        ' Assumes negative leg = SELL
        If moTradeLeg.Leg.Volume > 0 Then
          Return DALLEDEX.BuySell.Buy
        Else
          Return DALLEDEX.BuySell.Sell
        End If
      Else
        ' When the order is SELL:
        ' Assumes positive leg = SELL
        ' Assumes negative leg = BUY
        If moTradeLeg.Leg.Volume > 0 Then
          Return DALLEDEX.BuySell.Sell
        Else
          Return DALLEDEX.BuySell.Buy
        End If
      End If
    End Get
  End Property


  Public ReadOnly Property Market() As String
    Get
      ' Shows the leg's own market, not the spread's.
      Return moTradeLeg.Leg.Market.Display.Description(True)
    End Get
  End Property

  Public ReadOnly Property Volume() As Int32
    Get
      Return moTradeLeg.Volume
    End Get
  End Property

  Public ReadOnly Property Price() As String
    Get

      ' The leg price is formatted with the leg market's rules. A bad leg index or missing
      ' market throws; the catch logs it and uses the spread market instead, so the grid still
      ' gets text.
      Try
        Dim mo As Market = moTradeLeg.Order.Market
        Dim oLegMarket As Market = mo.Legs(moTradeLeg.LegIndex).Market
        Return DALLEDEX.Price.ToDisplay(oLegMarket, moTradeLeg.Price)
      Catch ex As Exception
        Tracing.ErrorTrace("TradeLegDisplay::Price Leg market {0} not found in {1}: Uniqueid: {2}",
          moTradeLeg.LegIndex, moTradeLeg.Order.Market.MarketID, moTradeLeg.Order.UniqueID)

        ' Fall back to underlying spread market
        Return DALLEDEX.Price.ToDisplay(moTradeLeg.Order.Market, moTradeLeg.Price)
      End Try

    End Get
  End Property

  Public ReadOnly Property ExchangeTime() As DateTime
    Get
      Return moTradeLeg.ExchangeTime
    End Get
  End Property

  Public ReadOnly Property ExchangeTradeID() As String
    Get
      Return moTradeLeg.ExchangeTradeID
    End Get
  End Property

  Public ReadOnly Property ContraTrader() As String
    Get
      Return moTradeLeg.ContraTrader
    End Get
  End Property

  Public ReadOnly Property ContraBroker() As String
    Get
      Return moTradeLeg.ContraBroker
    End Get
  End Property

  ' Internal ctor so that TradeLegList will give us a list of our TradeLegDisplay
  ' classes without the consumer calling public ctors for us.
  Friend Sub New(ByVal poHost As Host, ByVal poTradeLeg As TradeLeg)
    moHost = poHost
    moTradeLeg = poTradeLeg
  End Sub


End Class
