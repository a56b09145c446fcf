Option Explicit On
Option Strict On

Imports System

''' <summary>
''' Represents one or more Trade objects aggregated at the same level of detail of Account/Market/Price/BuySell.
''' </summary>
Public Class TradeAggregate
    Implements IComparable, IComparable(Of TradeAggregate)

    Private miAvgPricePrecision As Int32
    Private moAccount As Account
    Private moMarket As Market
    ''' <summary>
    ''' Keyed by order UniqueID, so an order appears once however many of its fills are added.
    ''' </summary>
    Private moOrderList As Dictionary(Of String, Order) = New Dictionary(Of String, Order)()
    ''' <summary>
    ''' Keyed by TradeID. Trade legs are kept apart in moTradeLegList.
    ''' </summary>
    Private moTradeList As Dictionary(Of String, Trade) = New Dictionary(Of String, Trade)()
    Private moTradeLegList As Dictionary(Of String, TradeLeg) = New Dictionary(Of String, TradeLeg)()
    Private mstrPriceDisplay As String = ""
    Private msDisplay As String
    Private msDisplayPreviousDay As String
    Private msDisplayCurrentDay As String
    Private miVolume As Int32
    Private miVolumeCurrentDay As Int32
    Private miVolumePreviousDay As Int32
    Private moPrice As Price
    Private meBuySell As BuySell
    Private mdFirstTime As New DateTimeDisplay
    Private mdLastTime As New DateTimeDisplay
    ''' <summary>
    ''' Grouping key. Only trades and legs whose account, market, price and side equal this tuple
    ''' are accepted.
    ''' </summary>
    Private moUnique As (Account As Account, Market As Market, Price As Price, BuySell As BuySell)
    ''' <summary>
    ''' Gets the account associated with these trade.
    ''' </summary>
    Public ReadOnly Property Account As Account
        Get
            Return moAccount
        End Get
    End Property

    ''' <summary>
    ''' Gets the market associated with these trades.
    ''' </summary>
    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property
    Public ReadOnly Property OrderList As Dictionary(Of String, Order)
        Get
            Return moOrderList
        End Get
    End Property
    Public ReadOnly Property TradeList As Dictionary(Of String, Trade)
        Get
            Return moTradeList
        End Get
    End Property

    Public ReadOnly Property TradeLegList As Dictionary(Of String, TradeLeg)
        Get
            Return moTradeLegList
        End Get
    End Property

    ''' <summary>
    ''' Gets the price associated with these trades.
    ''' </summary>
    Public ReadOnly Property PriceDisplay As String
        Get
            Return mstrPriceDisplay
        End Get
    End Property
    ''' <summary>
    ''' Gets the display text summarizing the volume traded at the time of this aggregate.
    ''' </summary>
    Public ReadOnly Property Display As String
        Get
            Return msDisplay
        End Get
    End Property
    ''' <summary>
    ''' Gets the display text summarizing the volume traded as of the previous day.
    ''' </summary>
    Public ReadOnly Property DisplayPreviousDay As String
        Get
            Return msDisplayPreviousDay
        End Get
    End Property
    ''' <summary>
    ''' Gets the display text summarizing the volume traded as of the current day.
    ''' </summary>
    Public ReadOnly Property DisplayCurrentDay As String
        Get
            Return msDisplayCurrentDay
        End Get
    End Property
    ''' <summary>
    ''' Gets the volume associated with these trades.
    ''' </summary>
    Public ReadOnly Property Volume As Int32
        Get
            Return miVolume
        End Get
    End Property
    Public ReadOnly Property VolumeCurrentDay As Int32
        Get
            Return miVolumeCurrentDay
        End Get
    End Property
    Public ReadOnly Property VolumePreviousDay As Int32
        Get
            Return miVolumePreviousDay
        End Get
    End Property
    ''' <summary>
    ''' Gets the price of the trades aggregated.
    ''' </summary>
    Public ReadOnly Property Price As Price
        Get
            Return moPrice
        End Get
    End Property

    ''' <summary>
    ''' Gets whether this is a bid or ask trade.
    ''' </summary>
    Public ReadOnly Property BuySell As BuySell
        Get
            Return meBuySell
        End Get
    End Property

    ''' <summary>
    ''' Gets the first trade time of these aggregated trades.
    ''' </summary>
    Public ReadOnly Property FirstTime As DateTimeDisplay
        Get
            Return mdFirstTime
        End Get
    End Property
    ''' <summary>
    ''' Gets the last trade time of these aggregated trades.
    ''' </summary>
    Public ReadOnly Property LastTime As DateTimeDisplay
        Get
            Return mdLastTime
        End Get
    End Property
    ''' <summary>
    ''' Gets the checked state for the order portion of this trade aggregate.
    ''' </summary>
    ''' <value>The order checked column 1.</value>
    Public ReadOnly Property OrderChecked1 As CheckState
        Get
            Return GetOrderCheckBoxState1()
        End Get
    End Property
    ''' <summary>
    ''' Gets the checked state for the order portion of this trade aggregate.
    ''' </summary>
    ''' <value>The order checked column 2.</value>
    Public ReadOnly Property OrderChecked2 As CheckState
        Get
            Return GetOrderCheckBoxState2()
        End Get
    End Property
    ''' <summary>
    ''' Gets the checked state for the trade portion of this trade aggregate.
    ''' </summary>
    ''' <value>The trade checked column 1.</value>
    Public ReadOnly Property TradeChecked1 As CheckState
        Get
            Return GetTradeCheckBoxState1()
        End Get
    End Property

    ''' <summary>
    ''' Gets the checked state for the trade portion of this trade aggregate.
    ''' </summary>
    ''' <value>The trade checked column 2.</value>
    Public ReadOnly Property TradeChecked2 As CheckState
        Get
            Return GetTradeCheckBoxState2()
        End Get
    End Property

    ''' <summary>
    ''' The price display is built once, with the average-price precision, and reused by every
    ''' display string.
    ''' </summary>
    Public Sub New(poAccount As Account, poMarket As Market, poPrice As Price, peBuySell As BuySell, piAveragePricePrecision As Int32)
        moAccount = poAccount
        moMarket = poMarket
        moPrice = poPrice
        meBuySell = peBuySell
        miAvgPricePrecision = piAveragePricePrecision
        moUnique = (moAccount, moMarket, moPrice, meBuySell)
        mstrPriceDisplay = DALLEDEX.Price.ToDisplay(Me.Market, Me.Price, miAvgPricePrecision)
    End Sub
    ''' <summary>
    ''' Merges another aggregate's trades and legs one at a time. Each must still match this
    ''' aggregate's key.
    ''' </summary>
    Public Function TryAdd(value As TradeAggregate) As Boolean
        Dim lbAdded As Boolean = False
        For Each loTrade In value.TradeList.Values
            lbAdded = TryAdd(loTrade) OrElse lbAdded
        Next
        For Each loTradeLeg In value.TradeLegList.Values
            lbAdded = TryAdd(loTradeLeg) OrElse lbAdded
        Next
        Return lbAdded
    End Function
    Public Function TryAdd(poTrade As Trade) As Boolean
        ' The key uses the order's account, market and side together with the trade's own price.
        Dim loUnique = (poTrade.Order.Account, poTrade.Order.Market, poTrade.Price, poTrade.Order.BuySell)
        ' A non-matching trade is ignored and the function returns False.
        If (poTrade IsNot Nothing AndAlso loUnique.Equals(moUnique)) Then
            moOrderList(poTrade.Order.UniqueID) = poTrade.Order
            Dim liVolume As Int32 = If(moTradeList.ContainsKey(poTrade.TradeID), 0, poTrade.Volume)
            moTradeList(poTrade.TradeID) = poTrade
            ' An empty FirstTime and LastTime means nothing has been added yet. The first accepted
            ' trade sets both.
            If FirstTime.IsEmpty OrElse poTrade.Time < FirstTime.SystemDate Then
                mdFirstTime = DateTimeDisplay.Create(poTrade.Time)
            End If
            If LastTime.IsEmpty OrElse poTrade.Time > LastTime.SystemDate Then
                mdLastTime = DateTimeDisplay.Create(poTrade.Time)
            End If
            ' Volume is added once per TradeID, so adding a trade again does not count it twice.
            miVolume += liVolume
            ' Every unit goes to exactly one of the current-day or previous-day totals, so
            ' together they equal Volume.
            If poTrade.IsCurrentDayTrade Then
                miVolumeCurrentDay += liVolume
            Else
                miVolumePreviousDay += liVolume
            End If
            ' All three display strings are rebuilt after every add, so they stay in step with the
            ' totals.
            msDisplay = Util.GetVolumePriceDisplay(Me.Volume, mstrPriceDisplay)
            msDisplayPreviousDay = Util.GetVolumePriceDisplay(Me.VolumePreviousDay, mstrPriceDisplay)
            msDisplayCurrentDay = Util.GetVolumePriceDisplay(Me.VolumeCurrentDay, mstrPriceDisplay)

            Return True
        End If
    End Function
    Public Function TryAdd(poTradeLeg As TradeLeg) As Boolean

        If poTradeLeg IsNot Nothing Then
            ' A leg groups under the market of that leg, not the order's combined market.
            Dim loMarket = poTradeLeg.Order.Market.Legs(poTradeLeg.LegIndex).Market
            ' The side comes from the leg's display value, not the order, because a leg's side can
            ' differ from the order's.
            Dim loUnique = (poTradeLeg.Order.Account, loMarket, poTradeLeg.Price, poTradeLeg.Display.BuySellValue)
            If (loUnique.Equals(moUnique)) Then
                moOrderList(poTradeLeg.Order.UniqueID) = poTradeLeg.Order
                Dim liVolume As Int32 = If(moTradeLegList.ContainsKey(poTradeLeg.TradeID), 0, poTradeLeg.Volume)
                moTradeLegList(poTradeLeg.TradeID) = poTradeLeg
                If FirstTime.IsEmpty OrElse poTradeLeg.Time < FirstTime.SystemDate Then
                    mdFirstTime = DateTimeDisplay.Create(poTradeLeg.Time)
                End If
                If LastTime.IsEmpty OrElse poTradeLeg.Time > LastTime.SystemDate Then
                    mdLastTime = DateTimeDisplay.Create(poTradeLeg.Time)
                End If
                miVolume += liVolume
                If poTradeLeg.IsCurrentDayTrade Then
                    miVolumeCurrentDay += liVolume
                Else
                    miVolumePreviousDay += liVolume
                End If

                msDisplay = Util.GetVolumePriceDisplay(Me.Volume, mstrPriceDisplay)
                msDisplayPreviousDay = Util.GetVolumePriceDisplay(Me.VolumePreviousDay, mstrPriceDisplay)
                msDisplayCurrentDay = Util.GetVolumePriceDisplay(Me.VolumeCurrentDay, mstrPriceDisplay)

                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' With no orders, All is True, so an empty aggregate reports Checked. Checked means every
    ''' order is checked. Any checked order makes it Indeterminate.
    ''' </summary>
    Private Function GetOrderCheckBoxState1() As CheckState
        If moOrderList.All(Function(x) x.Value.Checked1 = CheckState.Checked) Then
            Return CheckState.Checked
        ElseIf moOrderList.Any(Function(x) x.Value.Checked1 = CheckState.Checked) Then
            Return CheckState.Indeterminate
        Else
            Return CheckState.Unchecked
        End If
    End Function
    Private Function GetOrderCheckBoxState2() As CheckState
        If moOrderList.All(Function(x) x.Value.Checked2 = CheckState.Checked) Then
            Return CheckState.Checked
        ElseIf moOrderList.Any(Function(x) x.Value.Checked2 = CheckState.Checked) Then
            Return CheckState.Indeterminate
        Else
            Return CheckState.Unchecked
        End If
    End Function
    Private Function GetTradeCheckBoxState1() As CheckState
        ' Checked needs every trade and every leg checked. Indeterminate needs at least one
        ' checked in either list. With both lists empty the result is Checked.
        If moTradeList.All(Function(x) x.Value.Checked1 = CheckState.Checked) AndAlso moTradeLegList.All(Function(x) x.Value.Checked1 = CheckState.Checked) Then
            Return CheckState.Checked
        ElseIf moTradeList.Any(Function(x) x.Value.Checked1 = CheckState.Checked) OrElse moTradeLegList.Any(Function(x) x.Value.Checked1 = CheckState.Checked) Then
            Return CheckState.Indeterminate
        Else
            Return CheckState.Unchecked
        End If
    End Function
    Private Function GetTradeCheckBoxState2() As CheckState
        If moTradeList.All(Function(x) x.Value.Checked2 = CheckState.Checked) AndAlso moTradeLegList.All(Function(x) x.Value.Checked2 = CheckState.Checked) Then
            Return CheckState.Checked
        ElseIf moTradeList.Any(Function(x) x.Value.Checked2 = CheckState.Checked) OrElse moTradeLegList.Any(Function(x) x.Value.Checked2 = CheckState.Checked) Then
            Return CheckState.Indeterminate
        Else
            Return CheckState.Unchecked
        End If
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' A null or non-aggregate argument becomes Nothing and sorts before this one.
        Dim ta = TryCast(obj, TradeAggregate)
        Return CompareTo(ta)
    End Function

    Public Function CompareTo(other As TradeAggregate) As Integer Implements IComparable(Of TradeAggregate).CompareTo
        If other Is Nothing Then Return 1

        ' Sort order is market, price, side, volume, first time, last time. Account is not
        ' compared, so aggregates from different accounts can compare equal.
        Dim res As Int32 = Me.Market.CompareTo(other.Market)
        If res = 0 Then
            res = Me.Price.CompareTo(other.Price)
            If res = 0 Then
                res = Me.BuySell.CompareTo(other.BuySell)
                If res = 0 Then
                    res = Me.Volume.CompareTo(other.Volume)
                    If res = 0 Then
                        res = Me.FirstTime.CompareTo(other.FirstTime)
                        If res = 0 Then
                            res = Me.LastTime.CompareTo(other.LastTime)
                        End If
                    End If
                End If
            End If
        End If

        Return res
    End Function
End Class
