' Base class for a single leg fill of an order traded on a multi-leg market. It holds the parent
' order, the market leg and a display wrapper, and derives from them the leg's buy/sell side, a
' trade ID format and whether the fill belongs to the current trading day. Subclasses only supply
' the fill values. Setting either check state raises an order update on the owning account so
' views of the order refresh.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports DALLEDEX.Connection

Public MustInherit Class TradeLeg

  Private moHost As Host
  Private moOrder As Order
  Private moLeg As MarketLeg
  ''' <summary>
  ''' Created in the constructor with Me, so its properties read the subclass's overridden values
  ''' when they are accessed.
  ''' </summary>
  Private moDisplay As TradeLegDisplay
  Private miChecked As Int32
  Private meChecked1 As CheckState
  Private meChecked2 As CheckState

  MustOverride ReadOnly Property LegIndex() As Int32
  MustOverride ReadOnly Property Volume() As Int32
  MustOverride ReadOnly Property Price() As Price
  MustOverride ReadOnly Property Time() As DateTime
  MustOverride ReadOnly Property ExchangeTradeID() As String
  MustOverride ReadOnly Property TradeID() As String
  MustOverride ReadOnly Property ExchangeTime() As DateTime
  MustOverride ReadOnly Property ContraTrader() As String
  MustOverride ReadOnly Property ContraBroker() As String
  MustOverride ReadOnly Property TradeDate() As DateTime


  Public ReadOnly Property Display() As TradeLegDisplay
    Get
      Return moDisplay
    End Get
  End Property

  Public ReadOnly Property Order() As Order
    Get
      Return moOrder
    End Get
  End Property

  Protected ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property

  Public ReadOnly Property Leg() As MarketLeg
    Get
      Return moLeg
    End Get
  End Property

  ' If ths tradeleg is the current day tradeleg
  Public ReadOnly Property IsCurrentDayTrade() As Boolean
    Get
      ' True only when the order is neither Close nor ExerciseReq and TradeDate equals this date;
      ' DateTime.Equals compares full ticks, so any time-of-day difference makes it false.
      Dim oTradeDate As DateTime = moOrder.Market.Contract.GetTradeDate()

      ' A closing order tradeleg cannot be the current day trade
      If Me.Order.PriceType <> PriceType.Close AndAlso _
         Me.Order.PriceType <> PriceType.ExerciseReq AndAlso _
         Me.TradeDate.Equals(oTradeDate) Then
        Return True
      End If
      Return False
    End Get
  End Property

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order, ByVal poLeg As MarketLeg)
    moHost = poHost
    moOrder = poOrder
    moLeg = poLeg
    moDisplay = New TradeLegDisplay(moHost, Me)
  End Sub

  Public Property Checked1() As CheckState
    Get
      Return meChecked1
    End Get
    Set(ByVal value As System.Windows.Forms.CheckState)
      ' Only a real change raises the update, so assigning the current value again fires nothing.
      If (Not value.Equals(meChecked1)) Then

        meChecked1 = value

        ' Fire L1 Order Update so that the field gets updated
        ' Need the following properties for FireOrderUpdateL1_Real function
        If (moOrder IsNot Nothing AndAlso moOrder.Account IsNot Nothing AndAlso moOrder.Market IsNot Nothing) Then
          ' The update list holds just this order and is raised against the account's position for
          ' the order's market.
          Dim oUpdateList As New OrderList.UpdateList(moOrder.Account, moOrder.Market)
          oUpdateList.Add(moOrder)
          moOrder.Account.RaiseOrderUpdate(moOrder.Account.Positions(moOrder.Market), oUpdateList, True)

        End If
      End If
    End Set
  End Property

  Public Property Checked2() As CheckState
    Get
      Return meChecked2
    End Get
    Set(ByVal value As System.Windows.Forms.CheckState)

      ' Same change-only rule and update path as Checked1.
      If (Not value.Equals(meChecked2)) Then

        meChecked2 = value

        ' Fire L1 Order Update so that the field gets updated
        ' Need the following properties for FireOrderUpdateL1_Real function
        If (moOrder IsNot Nothing AndAlso moOrder.Account IsNot Nothing AndAlso moOrder.Market IsNot Nothing) Then
          Dim oUpdateList As New OrderList.UpdateList(moOrder.Account, moOrder.Market)
          oUpdateList.Add(moOrder)
          moOrder.Account.RaiseOrderUpdate(moOrder.Account.Positions(moOrder.Market), oUpdateList, True)

        End If
      End If
    End Set
  End Property

  Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Int32) As String
    ' For example, unique ID "A7" with index 3 gives "A7_3_TL".
    Return String.Format("{0}_{1}_TL", psUniqueID, piIndex)
  End Function

  Public Overrides Function ToString() As String
    ' Formats the price with the parent order's market, not the leg's market.
    Return Util.GetVolumePriceDisplay(Volume, DALLEDEX.Price.ToDisplay(moOrder.Market, Me.Price))
  End Function

  ''' <summary>
  ''' The side is the order side when the leg volume is positive and the opposite otherwise. A Buy
  ''' order with leg volume -1 gives Sell, a Sell order with leg volume 2 gives Sell, and a leg
  ''' volume of 0 counts as not positive. Returns None when the fill or its leg is Nothing.
  ''' </summary>
  Friend Shared Function GetBuySell(ByVal tradeleg As TradeLeg) As BuySell
    Dim eBuySell As BuySell = BuySell.None

    If tradeleg IsNot Nothing AndAlso tradeleg.Leg IsNot Nothing Then
      If tradeleg.Order.BuySell = BuySell.Buy Then
        ' Assumes positive leg = BUY
        If tradeleg.Leg.Volume > 0 Then
          eBuySell = BuySell.Buy
        Else
          eBuySell = BuySell.Sell
        End If
      Else
        ' Assumes negative leg = SELL
        If tradeleg.Leg.Volume > 0 Then
          eBuySell = BuySell.Sell
        Else
          eBuySell = BuySell.Buy
        End If
      End If
    End If

    Return eBuySell

  End Function


End Class
