''' <summary>
''' Holds a trade of an Order within a Host and creates its TradeDisplay when constructed.
''' Subclasses supply price, volume, times, IDs and counterparties. Two check states are stored per
''' trade. Changing either one sends the owning order through its account's order update, so
''' listeners for that market's position refresh. IsCurrentDayTrade compares the trade's date with
''' the trade date of the market's contract.
''' </summary>
Public MustInherit Class Trade
    Private moHost As Host
    Private moOrder As Order
    Private moDisplay As TradeDisplay
    Private meChecked1 As CheckState
    Private meChecked2 As CheckState
    Public ReadOnly Property Display As TradeDisplay
        Get
            Return moDisplay
        End Get
    End Property
    Protected ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property
    Public ReadOnly Property Order As Order
        Get
            Return moOrder
        End Get
    End Property
    Protected Sub New(ByVal poHost As Host, ByVal poOrder As Order)
        moHost = poHost
        moOrder = poOrder
        ' The display is created last, so it receives this trade after host and order are already
        ' set.
        moDisplay = New TradeDisplay(moHost, Me)
    End Sub
    ''' <summary>
    ''' For example, unique ID "A1" with index 2 gives "A1_2_T".
    ''' </summary>
    Friend Shared Function BuildTradeID(ByVal psUniqueID As String, ByVal piIndex As Integer) As String
        Return String.Format("{0}_{1}_T", psUniqueID, piIndex)
    End Function
    Public Property Checked1 As CheckState
        Get
            Return Me.meChecked1
        End Get
        Set(value As CheckState)
            ' Only a real change has any effect; setting the same value raises no update.
            If Not value.Equals(meChecked1) Then
                meChecked1 = value
                ' If the order, its account or its market is missing, the new state is still
                ' stored, but no update is raised.
                If moOrder IsNot Nothing AndAlso moOrder.Account IsNot Nothing AndAlso moOrder.Market IsNot Nothing Then
                    ' Wraps this single order in an update list for its account and market. The
                    ' list is raised against the account's position for that market.
                    Dim loList As New OrderList.UpdateList(moOrder.Account, moOrder.Market)
                    loList.Add(moOrder)
                    moOrder.Account.RaiseOrderUpdate(moOrder.Account.Positions(moOrder.Market), loList, True)
                End If
            End If
        End Set
    End Property
    Public Property Checked2 As CheckState
        Get
            Return Me.meChecked2
        End Get
        Set(value As CheckState)
            ' Works like Checked1: it stores the value and raises the same single-order update
            ' when the value changes.
            If Not value.Equals(meChecked2) Then
                meChecked2 = value
                If moOrder IsNot Nothing AndAlso moOrder.Account IsNot Nothing AndAlso moOrder.Market IsNot Nothing Then
                    Dim loList As New OrderList.UpdateList(moOrder.Account, moOrder.Market)
                    loList.Add(moOrder)
                    moOrder.Account.RaiseOrderUpdate(moOrder.Account.Positions(moOrder.Market), loList, True)
                End If
            End If
        End Set
    End Property

    Public MustOverride ReadOnly Property Price As Price
    Public MustOverride ReadOnly Property Volume As Integer
    Public MustOverride ReadOnly Property ResidualVolume As Integer
    Public MustOverride ReadOnly Property Time As DateTime
    Public MustOverride ReadOnly Property ExchangeTradeID As String
    Public MustOverride ReadOnly Property TradeID As String
    Public MustOverride ReadOnly Property ExchangeTime As DateTime
    Public MustOverride ReadOnly Property ContraTrader As String
    Public MustOverride ReadOnly Property ContraBroker As String
    Public MustOverride ReadOnly Property TradeDate As Date
    Public ReadOnly Property IsCurrentDayTrade As Boolean
        Get
            Dim ldTradeDate As Date = moOrder.Market.Contract.GetTradeDate
            ' Far-price and near-price orders never count as current-day trades, whatever their
            ' date.
            If Not Me.Order.PriceType = PriceType.FarPrice AndAlso Not Me.Order.PriceType = PriceType.NearPrice AndAlso Me.TradeDate.Equals(ldTradeDate) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public Overrides Function ToString() As String
        ' Formats the volume together with the price as displayed for the order's market.
        Return Util.GetVolumePriceDisplay(Volume, Price.ToDisplay(moOrder.Market, Me.Price))
    End Function
End Class
