' Stand-in trading server (stands in for the trading server these machines lack): client orders,
' positions and accounts, and how fills change them.

Public Class ServerOrder
    Public UniqueID As String
    Public ExchangeOrderID As String
    Public AccountID As String
    Public Market As DataMarket
    Public BuySell As BuySell
    Public PriceType As PriceType
    Public TimeType As TimeType
    Public LimitPrice As Decimal?
    Public StopPrice As Decimal?
    Public Volume As Integer
    Public FilledVolume As Integer
    Public FillValue As Decimal
    Public MaxShow As Integer
    Public OpenClose As OpenClose
    Public Tag As String = ""
    ''' <summary>As the client sent them; "{}" holds the order out of the market (queued, Inactive).</summary>
    Public ActivationDetails As String = ""
    Public Username As String = ""
    Public UserID As String = ""
    Public Status As OrderStatus = OrderStatus.Working
    ''' <summary>Set by the server when it cancels what an immediate or market order could not fill.</summary>
    Public CancelledByServer As Boolean
    ''' <summary>False for a stop order until the market reaches its stop price.</summary>
    Public Triggered As Boolean = True
    Public SubmitTime As Date = Date.UtcNow
    Public ChangeTime As Date = Date.UtcNow
    Public ReadOnly Fills As New List(Of BookTrade)
    ''' <summary>Every change of the order, as sent in an order history.</summary>
    Public ReadOnly History As New List(Of MsgOrderHistoryItem2)
    Public Revision As Integer
    ''' <summary>The orders of its OCO submission, itself among them: a fill of one cancels the others.</summary>
    Public OcoGroup As List(Of ServerOrder)
    ''' <summary>The link of its submission and the submission's linked-orders ID, sent back in its updates.</summary>
    Public OrderLink As OrderLink
    Public OrdersLinked As String = ""
    ''' <summary>The session that submitted it (it sends the cancel of the order's OCO group).</summary>
    Public Session As ClientSession

    Public ReadOnly Property WorkingVolume As Integer
        Get
            If Status = OrderStatus.Finished OrElse Status = OrderStatus.Inactive Then Return 0
            Return Volume - FilledVolume
        End Get
    End Property

    Public ReadOnly Property IsMarketOrder As Boolean
        Get
            Return PriceType = PriceType.Market OrElse PriceType = PriceType.StopMarket OrElse PriceType = PriceType.MarketIfTouched
        End Get
    End Property

    Public ReadOnly Property IsImmediate As Boolean
        Get
            Return TimeType = TimeType.ImmediateAndCancel OrElse TimeType = TimeType.CompleteVolume
        End Get
    End Property

    ''' <summary>A limit order (or a triggered stop-limit) with volume left: it shows in the book.</summary>
    Public ReadOnly Property IsLimitWorking As Boolean
        Get
            Return Triggered AndAlso Not IsMarketOrder AndAlso LimitPrice.HasValue AndAlso WorkingVolume > 0
        End Get
    End Property

    Public Sub AddFill(poTrade As BookTrade)
        FilledVolume += poTrade.Volume
        FillValue += poTrade.Price * poTrade.Volume
        Fills.Add(poTrade)
        ChangeTime = poTrade.Time
    End Sub
End Class

''' <summary>An account's position in one market.</summary>
Public Class PositionState
    Public ReadOnly Market As DataMarket
    Public Buys As Integer
    Public Sells As Integer
    ''' <summary>Sum of price × volume of the buy (sell) fills.</summary>
    Public BuyValue As Decimal
    Public SellValue As Decimal
    ''' <summary>Average price of the open (net) volume.</summary>
    Public AverageOpenPrice As Decimal
    ''' <summary>Realised profit or loss in cash.</summary>
    Public RealisedPL As Decimal

    Public Sub New(poMarket As DataMarket)
        Market = poMarket
    End Sub

    Public ReadOnly Property Net As Integer
        Get
            Return Buys - Sells
        End Get
    End Property

    ''' <summary>
    ''' Adds a fill: volume on the side of the net position opens at the fill price (averaged in);
    ''' volume against it closes at the average open price and realises the difference.
    ''' </summary>
    Public Sub ApplyFill(penSide As BuySell, pdPrice As Decimal, piVolume As Integer)
        Dim iNet As Integer = Net
        Dim iSign As Integer = If(penSide = BuySell.Buy, 1, -1)
        Dim iClosing As Integer = 0
        If iNet <> 0 AndAlso Math.Sign(iNet) <> iSign Then iClosing = Math.Min(piVolume, Math.Abs(iNet))
        If iClosing > 0 Then
            RealisedPL += iClosing * (pdPrice - AverageOpenPrice) * Math.Sign(iNet) * Market.Contract.PointValue
        End If
        Dim iOpening As Integer = piVolume - iClosing
        If iOpening > 0 Then
            Dim iOpen As Integer = Math.Abs(iNet) - iClosing
            AverageOpenPrice = (AverageOpenPrice * iOpen + pdPrice * iOpening) / (iOpen + iOpening)
        ElseIf Math.Abs(iNet) = iClosing Then
            AverageOpenPrice = 0
        End If
        If penSide = BuySell.Buy Then
            Buys += piVolume
            BuyValue += pdPrice * piVolume
        Else
            Sells += piVolume
            SellValue += pdPrice * piVolume
        End If
    End Sub

    Public ReadOnly Property Margin As Decimal
        Get
            Return Math.Abs(Net) * Market.Contract.Margin
        End Get
    End Property
End Class

Public Class AccountState
    Public ReadOnly Data As DataAccount
    Public ReadOnly Positions As New Dictionary(Of String, PositionState)
    ''' <summary>Every order the account has had since the server started, by its client UniqueID.</summary>
    Public ReadOnly Orders As New Dictionary(Of String, ServerOrder)

    Public Sub New(poData As DataAccount)
        Data = poData
    End Sub

    Public Function GetPosition(poMarket As DataMarket) As PositionState
        Dim oPos As PositionState = Nothing
        If Not Positions.TryGetValue(poMarket.MarketID, oPos) Then
            oPos = New PositionState(poMarket)
            Positions(poMarket.MarketID) = oPos
        End If
        Return oPos
    End Function

    Public ReadOnly Property RealisedPL As Decimal
        Get
            Return Positions.Values.Sum(Function(p) p.RealisedPL)
        End Get
    End Property

    Public ReadOnly Property Margin As Decimal
        Get
            Return Positions.Values.Sum(Function(p) p.Margin)
        End Get
    End Property

    Public Function WorkingVolume(psMarketID As String, penSide As BuySell) As Integer
        Return Orders.Values.Where(Function(o) o.Market.MarketID = psMarketID AndAlso o.BuySell = penSide).Sum(Function(o) o.WorkingVolume)
    End Function
End Class
