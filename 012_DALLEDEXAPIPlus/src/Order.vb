' Defines the abstract base for an order on one account and market. Derived types supply the
' order's fields through must-override properties, while this class holds the host, account,
' market, trade collections and display object, all set once in the protected constructor. Derived
' values such as Status, PriceType, TimeType and the current and new prices feed the computed
' members here, like WorkingPrice, IsPreviousDayOrder and IsStop. Derived classes report changes
' by calling the protected Raise helpers, which fire this class's events; setting either check
' state instead pushes an update through the account. The shared functions build localized status,
' volume and order-type text from plain values, so callers can use them without an order instance.
Imports T4.Serialization
Imports T4.Core
Imports System.Windows.Forms

Public MustInherit Class Order

#Region " DataTypes "

    ''' <summary>
    ''' The members carry explicit integer values, so each name keeps its number even if members are
    ''' reordered.
    ''' </summary>
    Public Enum OrderType As Integer
        Real = 0
        Synthetic = 1
        Fill = 2
    End Enum

#End Region

#Region " Events "

    ''' <summary>
    ''' Raised only through RaiseOrderUpdate; the Checked1 and Checked2 setters do not raise it and
    ''' notify through the account instead.
    ''' </summary>
    Public Event OrderUpdate(ByVal poOrder As Order)

    ''' <summary>
    ''' Raised by RaiseOrderRemoved, which Remove calls only when its flag is True.
    ''' </summary>
    Public Event OrderRemoved(ByVal poOrder As Order)

    ''' <summary>
    ''' The fill, fill-leg, history and performance events each carry the order plus the payload
    ''' passed to the matching protected Raise helper, so only this class and derived classes can
    ''' fire them.
    ''' </summary>
    Public Event OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)

    Public Event OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)

    Public Event HistoryLoaded(ByVal poOrder As Order, ByVal poHistory As OrderHistoryList)

    Public Event OrderPerformance(ByVal poOrder As Order, ByVal penResponse As ResponsePending)

#End Region

#Region " Members "

    ''' <summary>
    ''' Host, account and market are set once by the constructor and never reassigned here; the
    ''' Checked setters and the trade-date properties dereference Account and Market.
    ''' </summary>
    Private moHost As Host
    Private moAccount As Account
    Private moMarket As Market
    Private menType As OrderType
    ''' <summary>
    ''' Created in the constructor and bound to this order; the by-trade-date dictionary starts
    ''' empty and nothing in this class adds to it.
    ''' </summary>
    Private moTrades As TradeData
    Private moTradesByTradeDate As Dictionary(Of DateTime, TradeData)
    ''' <summary>
    ''' Built in the constructor from the host and this order.
    ''' </summary>
    Private moDisplay As OrderDisplay
    ''' <summary>
    ''' Two independent check states; as enum fields they start at CheckState.Unchecked and change
    ''' only through the Checked1 and Checked2 setters.
    ''' </summary>
    Private meChecked1 As CheckState
    Private meChecked2 As CheckState

#End Region

#Region " Interface "

    ''' <summary>
    ''' Derived classes supply every value below, and several feed the computed properties further
    ''' down, so they decide IsWorking, IsPreviousDayOrder, IsCurrentDayOrder, WorkingPrice and the
    ''' stop and limit tests.
    ''' </summary>
    Public MustOverride ReadOnly Property UniqueID() As String

    Public MustOverride ReadOnly Property ExchangeOrderID() As String

    ''' <summary>
    ''' SubmitTime is what IsPreviousDayOrder maps to a trading day for Good orders; TradeDate is
    ''' used for every other time type and by IsCurrentDayOrder.
    ''' </summary>
    Public MustOverride ReadOnly Property SubmitTime() As Date

    Public MustOverride ReadOnly Property Time() As Date

    Public MustOverride ReadOnly Property TradeDate() As Date

    Public MustOverride ReadOnly Property UserID() As String

    Public MustOverride ReadOnly Property Username() As String

    Public MustOverride ReadOnly Property RoutingUserID() As String

    Public MustOverride ReadOnly Property RoutingUsername() As String

    Public MustOverride ReadOnly Property UserAddress() As String

    Public MustOverride ReadOnly Property BuySell() As BuySell

    Public MustOverride ReadOnly Property TimeType() As DALLEDEX.TimeType

    Public MustOverride ReadOnly Property PriceType() As PriceType

    Public MustOverride ReadOnly Property CurrentVolume() As Integer

    Public MustOverride ReadOnly Property CurrentLimitPrice() As Nullable(Of Price)

    Public MustOverride ReadOnly Property CurrentStopPrice() As Nullable(Of Price)

    Public MustOverride ReadOnly Property ActionPrice() As Nullable(Of Price)

    Public MustOverride ReadOnly Property NewVolume() As Integer

    ''' <summary>
    ''' The New prices are what WorkingPrice returns while Status is Submitting; the Current prices
    ''' are returned in every other status.
    ''' </summary>
    Public MustOverride ReadOnly Property NewLimitPrice() As Nullable(Of Price)

    Public MustOverride ReadOnly Property NewStopPrice() As Nullable(Of Price)

    ''' <summary>
    ''' The same ResponsePending type is the payload of the OrderPerformance event.
    ''' </summary>
    Public MustOverride ReadOnly Property ResponsePending() As ResponsePending

    Public MustOverride ReadOnly Property Status() As OrderStatus

    Public MustOverride ReadOnly Property StatusDetail() As String

    Public MustOverride ReadOnly Property OpenClose() As OpenClose

    Public MustOverride ReadOnly Property AccountNumber() As String

    Public MustOverride ReadOnly Property CTI() As CTI

    Public MustOverride ReadOnly Property Origin() As Origin

    Public MustOverride ReadOnly Property AccountCode() As AccountCode

    Public MustOverride ReadOnly Property MemberAllocation() As String

    Public MustOverride ReadOnly Property TraderAllocation() As String

    Public MustOverride ReadOnly Property CustomerReference() As String

    Public MustOverride ReadOnly Property CustOrderHandlingInst() As CustOrderHandlingInstType

    Public MustOverride ReadOnly Property AvgPriceIndicator() As AvgPriceIndicatorType

    Public MustOverride ReadOnly Property AvgPriceGroupID() As String

    Public MustOverride ReadOnly Property ClearingTradePriceType() As ClearingTradePriceType

    Public MustOverride ReadOnly Property BillingFee() As BillingFee

    Public MustOverride ReadOnly Property OmnibusAccount() As String

    Public MustOverride ReadOnly Property Tag() As String

    Public MustOverride ReadOnly Property TagRelationID() As String

    Public MustOverride ReadOnly Property TotalFillVolume() As Int32

    Public MustOverride ReadOnly Property WorkingVolume() As Int32

    Public MustOverride ReadOnly Property ExchangeTime() As DateTime

    Public MustOverride ReadOnly Property Change() As OrderChange

    Public MustOverride ReadOnly Property ExchangeID() As String

    Public MustOverride ReadOnly Property ExchangeLoginID() As String

    Public MustOverride ReadOnly Property ExchangeLocation() As String

    Public MustOverride ReadOnly Property ExecutingLoginID() As String

    Public MustOverride ReadOnly Property TrailPrice() As Nullable(Of Price)

    Public MustOverride ReadOnly Property OrderLink() As OrderLink

    Public MustOverride ReadOnly Property OrdersLinked() As String

    Public MustOverride ReadOnly Property SessionID() As String

    Public MustOverride ReadOnly Property AppID() As String

    Public MustOverride ReadOnly Property AppName() As String

    Public MustOverride ReadOnly Property ExchangeSvr() As String

    Public MustOverride ReadOnly Property AccountSvr() As String

    Public MustOverride ReadOnly Property UserSvr() As String

    Public MustOverride ReadOnly Property Activation() As Activation

    Public MustOverride ReadOnly Property FirstExchangeTag() As String

    Public MustOverride ReadOnly Property LastExchangeTag() As String

    Public MustOverride ReadOnly Property CurrentMaxShow() As Int32

    Public MustOverride ReadOnly Property NewMaxShow() As Int32

    Public MustOverride ReadOnly Property PrimaryUser() As PrimaryUserType

    Public MustOverride ReadOnly Property SubmissionSpeed() As OrderSpeed

    Public MustOverride ReadOnly Property OrderSource() As OrderSource

    Public MustOverride ReadOnly Property OrderSourceMethod() As OrderSourceMethod

    Public MustOverride ReadOnly Property MasterType() As MasterType

    Public MustOverride ReadOnly Property SMPID() As String

    Public MustOverride ReadOnly Property ATSRegulatoryID() As String

    Public MustOverride ReadOnly Property MaxVolume() As Int32

    Public MustOverride ReadOnly Property AuthorizedTraderID() As String

    Public MustOverride ReadOnly Property InstructionExtra() As Dictionary(Of String, String)

    ''' <summary>
    ''' Abstract actions implemented by derived classes; a derived class can deliver history to
    ''' listeners through RaiseHistoryLoaded.
    ''' </summary>
    Public MustOverride Sub RequestHistory()

    Public MustOverride Sub UpdateTag(ByVal psTag As String)

    Public MustOverride Sub AddTrade(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal psTradeID As String)

#End Region

#Region " Properties "

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Type() As OrderType
        Get
            Return menType
        End Get
    End Property

    Public ReadOnly Property Display() As OrderDisplay
        Get
            Return moDisplay
        End Get
    End Property

#End Region

    Public ReadOnly Property IsWorking() As Boolean
        Get
            ' True only for OrderStatus.Working; a Submitting or Pending order reports False.
            Return Status = OrderStatus.Working
        End Get
    End Property

    Public ReadOnly Property IsPreviousDayOrder As Boolean
        Get
            '-- this handles the case that prices are PriorDayPosition
            Dim blnResult As Boolean = False
            ' Both position price types count as prior day before any date is looked at, so
            ' neither date comparison runs for them.
            If Me.PriceType = PriceType.BackOfficePosition OrElse Me.PriceType = PriceType.PriorDayPosition Then
                blnResult = True
            ElseIf Me.TimeType = DALLEDEX.TimeType.Good Then '-- If the timetype is Good than we can compare to the submit time
                ' The order's own TradeDate is not used here; the submit time is mapped to its
                ' trading day by the contract. For example, submitted on trading day 3 while the
                ' contract's current trade date is day 4, the order counts as previous-day.
                Dim ldtOrderSubmitTradeDate As DateTime = Market.Contract.TradeDate.GetTradeDate(SubmitTime)
                If ldtOrderSubmitTradeDate < Market.Contract.GetTradeDate Then
                    blnResult = True
                End If
            Else
                ' Every other time type compares the order's own TradeDate; an equal or later date
                ' leaves the result False.
                If TradeDate < Market.Contract.GetTradeDate Then blnResult = True
            End If
            Return blnResult
        End Get
    End Property

    Public ReadOnly Property IsCurrentDayOrder As Boolean
        Get
            Dim blnResult As Boolean = False
            ' A BackOfficePosition order always yields False here, because it fails the inequality
            ' and is not PriorDayPosition; every other price type depends only on the trade-date
            ' match.
            If Me.PriceType <> PriceType.BackOfficePosition OrElse Me.PriceType = PriceType.PriorDayPosition Then
                ' Exact equality, so an order dated before or after the contract's current trade
                ' date is not current-day. This is not the inverse of IsPreviousDayOrder, which
                ' for Good orders uses the submit time instead.
                If Me.Market.Contract.GetTradeDate.Equals(Me.TradeDate) Then
                    blnResult = True
                End If
            End If
            Return blnResult

        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Account() As Account
        Get
            Return moAccount
        End Get
    End Property

    Public Property Checked1() As CheckState
        Get
            Return meChecked1
        End Get
        Set(ByVal value As CheckState)
            ' Only a real change notifies: the order is wrapped in a one-item update list for its
            ' account and market and handed to the account together with that market's position.
            ' Assigning the value it already has does nothing.
            If Not value.Equals(meChecked1) Then
                meChecked1 = value
                Dim loList As New OrderList.UpdateList(Me.Account, Me.Market)
                loList.Add(Me)
                Me.Account.RaiseOrderUpdate(Me.Account.Positions(Me.Market), loList, True)
            End If
        End Set
    End Property

    Public Property Checked2() As CheckState
        Get
            Return meChecked2
        End Get
        Set(ByVal value As CheckState)
            ' Same notification path as Checked1, for the second check state.
            If Not value.Equals(meChecked2) Then
                meChecked2 = value
                Dim loList As New OrderList.UpdateList(Me.Account, Me.Market)
                loList.Add(Me)
                Me.Account.RaiseOrderUpdate(Me.Account.Positions(Me.Market), loList, True)
            End If
        End Set
    End Property

    Public ReadOnly Property Trades() As TradeData
        Get
            Return moTrades
        End Get
    End Property

    Public ReadOnly Property TradesByTradeDate() As Dictionary(Of DateTime, TradeData)
        Get
            ' Returns the dictionary instance itself, so callers that change it change this
            ' order's state.
            Return moTradesByTradeDate
        End Get
    End Property

    Public ReadOnly Property WorkingPrice() As Nullable(Of Price)
        Get
            ' Stop-type orders expose their stop price and all others their limit price, so a
            ' Market order returns whatever its limit property holds, which can be Nothing.
            Select Case Me.PriceType
                Case PriceType.Stop, PriceType.StopLimit, PriceType.StopSyntheticLimit
                    ' While submitting, the requested price is shown rather than the one currently
                    ' in force; the same rule applies on the limit branch below.
                    If Status = OrderStatus.Submitting Then Return NewStopPrice Else Return CurrentStopPrice
                Case Else
                    If Status = OrderStatus.Submitting Then Return NewLimitPrice Else Return CurrentLimitPrice
            End Select
        End Get
    End Property

    Public ReadOnly Property IsStop() As Boolean
        Get
            ' Same three price types as HasStopPrice, applied to this order.
            Select Case Me.PriceType
                Case PriceType.Stop, PriceType.StopLimit, PriceType.StopSyntheticLimit
                    Return True
            End Select
            Return False
        End Get
    End Property

    Public ReadOnly Property IsLimit() As Boolean
        Get
            ' Narrower than HasLimitPrice: only Limit and MarketIfTouched count, so a StopLimit or
            ' Pegged order returns False here even though HasLimitPrice returns True for those
            ' types.
            Select Case Me.PriceType
                Case PriceType.Limit, PriceType.MarketIfTouched
                    Return True
            End Select
            Return False
        End Get
    End Property

#Region " Construction "

    ''' <summary>
    ''' Protected so only derived order types construct it. TradeData and OrderDisplay receive Me
    ''' before the derived constructor body has run, so derived fields are not yet set at that
    ''' point.
    ''' </summary>
    Protected Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market, ByVal penType As OrderType)

        moHost = poHost
        moAccount = poAccount
        moMarket = poMarket
        menType = penType
        moTrades = New TradeData(moHost, Me)
        moTradesByTradeDate = New Dictionary(Of Date, TradeData)
        moDisplay = New OrderDisplay(moHost, Me)

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Public so outside code can make listeners refresh; the other Raise helpers are protected and
    ''' meant for derived classes.
    ''' </summary>
    Public Overloads Sub RaiseOrderUpdate()
        RaiseEvent OrderUpdate(Me)
    End Sub

    Protected Sub RaiseOrderRemoved()
        RaiseEvent OrderRemoved(Me)
    End Sub

    Protected Sub RaiseOrderFill(ByVal poTrade As Trade)
        RaiseEvent OrderFill(Me, poTrade)
    End Sub

    Protected Sub RaiseOrderFillLeg(ByVal poTradeLeg As TradeLeg)
        RaiseEvent OrderFillLeg(Me, poTradeLeg)
    End Sub

    Protected Sub RaiseHistoryLoaded(ByVal poHistory As OrderHistoryList)
        RaiseEvent HistoryLoaded(Me, poHistory)
    End Sub

    Protected Sub RaiseOrderPerformance(ByVal penResponse As ResponsePending)
        RaiseEvent OrderPerformance(Me, penResponse)
    End Sub

    ''' <summary>
    ''' Does no cleanup itself; it only raises OrderRemoved when asked, which lets a caller remove
    ''' an order silently.
    ''' </summary>
    Friend Sub Remove(ByVal pbRaiseEvent As Boolean)
        If pbRaiseEvent Then RaiseOrderRemoved()
    End Sub

#End Region

#Region " HasStopPrice "

    ''' <summary>
    ''' Shared form of IsStop for a price type when no order instance is at hand.
    ''' </summary>
    Public Shared Function HasStopPrice(ByVal penPriceType As PriceType) As Boolean
        Select Case penPriceType
            Case PriceType.Stop, PriceType.StopLimit, PriceType.StopSyntheticLimit
                Return True
        End Select
        Return False
    End Function

#End Region

#Region " HasLimitPrice "

    ''' <summary>
    ''' Lists the price types that carry no limit price and treats every other value, including any
    ''' not named here, as having one; StopLimit therefore returns True while Stop returns False.
    ''' </summary>
    Public Shared Function HasLimitPrice(ByVal penPriceType As PriceType) As Boolean
        Select Case penPriceType
            Case PriceType.Market, PriceType.Stop, PriceType.StopSyntheticLimit, _
                 PriceType.Join, PriceType.Hit, PriceType.Flatten
                Return False
            Case Else
                Return True
        End Select
    End Function

#End Region


#Region " GetOrderHostedAt "
    ''' <summary>
    ''' Chooses where the order lives from two identifiers: no account server gives Client, an
    ''' account server without an exchange order ID gives Server, and both present gives Exchange.
    ''' Strings that are only whitespace count as missing.
    ''' </summary>
    Friend Shared Function GetOrderHostedAt(ByVal psAccountServer As String, ByVal psExchangeOrderID As String) As String

        If String.IsNullOrWhiteSpace(psAccountServer) Then
            Return ResourceManager.GetResourceString(GetType(Order), "Client")
        Else
            If String.IsNullOrWhiteSpace(psExchangeOrderID) Then
                Return ResourceManager.GetResourceString(GetType(Order), "Server")
            Else
                Return ResourceManager.GetResourceString(GetType(Order), "Exchange")
            End If
        End If

    End Function
#End Region

#Region " GetOrderControlledBy "
    ''' <summary>
    ''' Returns the localized name of whoever drives the order, with the checks run in a fixed order
    ''' so earlier rules win; for example, a tag relation gives Client even when a trail price or
    ''' link is also set.
    ''' </summary>
    Friend Shared Function GetOrderControlledBy(ByVal penOrderLink As OrderLink, ByVal poTrailPrice As Nullable(Of Price), ByVal penPriceType As PriceType, ByVal poMarket As Market, ByVal psTagRelationID As String, ByVal poActivation As Activation) As String

        '-- Order active at the client
        If Not (String.IsNullOrWhiteSpace(psTagRelationID)) Then
            Return ResourceManager.GetResourceString(GetType(Order), "Client")
        End If

        '-- Order active at the server
        If poTrailPrice <> 0 OrElse penOrderLink <> OrderLink.None Then
            Return ResourceManager.GetResourceString(GetType(Order), "Server")
        End If
        ' Stop and MarketIfTouched activations fall through to the price-type checks; every other
        ' activation type returns Server.
        If Not poActivation Is Nothing Then
            Select Case poActivation.Type
                Case ActivationType.Stop, ActivationType.MarketIfTouched
                Case Else
                    Return ResourceManager.GetResourceString(GetType(Order), "Server")
            End Select
        End If

        ' Each stop variant returns Server only when the market lacks native support for the
        ' matching order type. poMarket is dereferenced only for these three cases.
        Select Case penPriceType
            Case PriceType.StopLimit
                If Not (poMarket.IsOrderTypeSupported(DALLEDEX.APIPlus.OrderType.StopLimit) = True) Then
                    Return ResourceManager.GetResourceString(GetType(Order), "Server")
                End If
            Case PriceType.StopSyntheticLimit
                If Not (poMarket.IsOrderTypeSupported(DALLEDEX.APIPlus.OrderType.SyntheticStopLimit) = True) Then
                    Return ResourceManager.GetResourceString(GetType(Order), "Server")
                End If
            Case PriceType.Stop
                If Not (poMarket.IsOrderTypeSupported(DALLEDEX.APIPlus.OrderType.StopMarket) = True) Then
                    Return ResourceManager.GetResourceString(GetType(Order), "Server")
                End If
            ' These price types return Server whatever the market supports.
            Case PriceType.MarketIfTouched, PriceType.Join, PriceType.Hit, PriceType.Flatten
                Return ResourceManager.GetResourceString(GetType(Order), "Server")
            Case PriceType.ATS, PriceType.CircuitBreaker, PriceType.StopBracket, PriceType.OvernightPosition
                Return ResourceManager.GetResourceString(GetType(Order), "Server")
        End Select

        ' Empty string when no rule matched, for example a plain Limit order with no tag relation,
        ' trail, link or server-side activation.
        Return ""
    End Function
#End Region

#Region " GetStatusSummary "

    ''' <summary>
    ''' Builds a two-part localized status line: a first descriptor chosen from status and change,
    ''' and a second that is usually the raw status detail. Status and change combinations not
    ''' mapped below leave both parts blank and fall through to the fallback text at the end.
    ''' </summary>
    Friend Shared Function GetStatusSummary(ByVal peStatus As OrderStatus, ByVal peChange As OrderChange, ByVal pstrStatusDetail As String, ByVal piTotalFillVolume As Integer, ByVal piCurrentVolume As Integer, ByVal penPriceType As PriceType, ByVal penMarketType As MarketType) As String
        Dim lstrFirstDescriptor As String = ""
        Dim lstrSecondDescriptor As String = ""
        Dim strOrderSummary As String

        Select Case peStatus
            Case OrderStatus.Completed
                Select Case peChange
                    Case OrderChange.DeleteFailure, _
                         OrderChange.RevisioncancelFail, _
                         OrderChange.TrailRemoveFailure
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Cancel Failed")
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.DeleteSuccess, _
                         OrderChange.RevisioncancelPartial, _
                         OrderChange.TrailRemoveSuccess
                        ' Any fill at all, for example 3 of 10, turns a successful cancel into
                        ' completed with a partial fill; zero fills reads as canceled.
                        If piTotalFillVolume <> 0 Then 'partially filled
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Partial Fill")
                            lstrSecondDescriptor = pstrStatusDetail
                        Else
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Canceled")
                            lstrSecondDescriptor = pstrStatusDetail
                        End If
                    Case OrderChange.Volume
                        ' Compares fills with current volume: 10 of 10 reads as filled, and 7 of
                        ' 10 as a partial fill.
                        If piTotalFillVolume < piCurrentVolume Then
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Partial Fill")
                        Else
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Filled")
                        End If
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.RevisioncancelCancel, OrderChange.DriverReject, _
                         OrderChange.DriverRemoved, OrderChange.ModifyHistoric, _
                         OrderChange.DeleteHistoric, OrderChange.SubmitHistoric, _
                         OrderChange.HistoricReject, OrderChange.HistoricReplace
                        If piTotalFillVolume < piCurrentVolume Then
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Partial Fill") & ", " & ResourceManager.GetResourceEnumString([peChange])
                        Else
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Filled") & ", " & ResourceManager.GetResourceEnumString([peChange])
                        End If
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.RevisionFailure
                        ' Only a fully filled order gets text here; otherwise both parts stay
                        ' blank and the fallback line is used, since the detail is never assigned
                        ' in this case.
                        If piTotalFillVolume = piCurrentVolume Then
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceString(GetType(Order), "Filled") & ", " & ResourceManager.GetResourceEnumString(peChange)
                        End If
                    ' Local adds no status detail.
                    Case OrderChange.Local
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed") & ", " & ResourceManager.GetResourceEnumString(peChange)
                    Case OrderChange.SubmitSuccess
                        ' Only RFQ gets text; a non-RFQ SubmitSuccess under Completed falls
                        ' through to the fallback.
                        If (penPriceType = PriceType.RFQ) Then
                            lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Completed")
                        End If
                End Select

            Case OrderStatus.Rejected
                ' Rejected always sets a first descriptor, so it never reaches the fallback;
                ' driver and historic changes add the change's own name.
                Select Case peChange
                    Case OrderChange.RevisioncancelCancel, OrderChange.DriverReject, _
                         OrderChange.DriverRemoved, OrderChange.ModifyHistoric, _
                         OrderChange.DeleteHistoric, OrderChange.SubmitHistoric
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Rejected") & ", " & ResourceManager.GetResourceEnumString([peChange])
                        lstrSecondDescriptor = pstrStatusDetail
                    Case Else
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Rejected")
                        lstrSecondDescriptor = pstrStatusDetail
                End Select

            Case OrderStatus.Working
                Select Case peChange
                    Case OrderChange.DeleteSuccess, OrderChange.RevisioncancelPartial, OrderChange.TrailRemoveSuccess
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Canceling") & "..."
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.RevisionVolume, OrderChange.RevisionPrice
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Revising") & "..."
                        lstrSecondDescriptor = pstrStatusDetail
                    ' No second descriptor is set, so the status detail is dropped for a
                    ' successful revision.
                    Case OrderChange.RevisionSuccess
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceString(GetType(Order), "Revised")
                    Case OrderChange.RevisionFailure, OrderChange.RevisionRejected, OrderChange.TrailModifyRejected
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceString(GetType(Order), "Revision Failed")
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.DeleteFailure, OrderChange.RevisioncancelFail, OrderChange.TrailRemoveFailure
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceString(GetType(Order), "Cancel Failed")
                        lstrSecondDescriptor = pstrStatusDetail


                    Case OrderChange.SubmitLive, OrderChange.SubmitChange, OrderChange.SubmitSuccess, OrderChange.TrailAccept
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & "..."
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.SystemicDeactivate
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceString(GetType(Order), "Handover")
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.RevisionRollover
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceString(GetType(Order), "Rollover")
                        lstrSecondDescriptor = pstrStatusDetail
                    Case OrderChange.RevisioncancelCancel, OrderChange.DriverReject, _
                        OrderChange.DriverRemoved, OrderChange.ModifyHistoric, _
                        OrderChange.DeleteHistoric, OrderChange.SubmitHistoric, _
                        OrderChange.HistoricReject, OrderChange.HistoricReplace
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Working") & ", " & ResourceManager.GetResourceEnumString([peChange])
                        lstrSecondDescriptor = pstrStatusDetail
                End Select
                ' Runs after the change text is chosen, for any mapped change. A working order that
                ' has any fill and mapped text is marked as partially filled.
                If piTotalFillVolume > 0 AndAlso lstrFirstDescriptor <> "" Then lstrFirstDescriptor = lstrFirstDescriptor & ", " & ResourceManager.GetResourceString(GetType(Order), "Partial Fill")

            Case OrderStatus.Submitting
                Select Case peChange

                    ' Each submission stage maps to its own text; any other change leaves the
                    ' first part blank.
                    Case OrderChange.SubmitActive
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Submitting") & "..."
                    Case OrderChange.SubmitLive
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Submitting to Exchange")
                    Case OrderChange.SubmitReject, OrderChange.ExchangeSubmitCancel
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Submission Rejected")
                    Case OrderChange.ExchangeSubmitFail
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Submission Failed")
                    Case OrderChange.SubmitChange, OrderChange.SubmitSuccess
                        lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Submission Sent")
                End Select
                ' The detail is assigned for every change, including unmapped ones, so an unmapped
                ' change with non-blank detail skips the fallback.
                lstrSecondDescriptor = pstrStatusDetail
            Case OrderStatus.Pending
                ' The text depends only on market type; any value other than OnServer is reported
                ' as held on the client.
                If penMarketType = MarketType.OnServer Then
                    lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Held on Server") & "..."
                Else
                    lstrFirstDescriptor = ResourceManager.GetResourceString(GetType(Order), "Held on Client") & "..."
                End If
                lstrSecondDescriptor = pstrStatusDetail
        End Select

        ' Fallback when both parts are blank after trimming: a tilde, the status and change names
        ' and the raw detail, reached for example by Completed with RevisionFailure at 7 of 10
        ' fills.
        If Trim(lstrFirstDescriptor) = "" And Trim(lstrSecondDescriptor) = "" Then
            strOrderSummary = "~ " & ResourceManager.GetResourceEnumString(peStatus) & ", " & ResourceManager.GetResourceEnumString(peChange) & ", " & pstrStatusDetail
        Else
            strOrderSummary = lstrFirstDescriptor & ", " & lstrSecondDescriptor
        End If

        ' Removes one trailing comma left by an empty second part: "Rejected" plus a blank detail
        ' joins to "Rejected, ", trims to "Rejected," and ends as "Rejected".
        strOrderSummary = Trim(strOrderSummary)
        If Right(strOrderSummary, 1) = "," Then
            strOrderSummary = Mid(strOrderSummary, 1, Len(strOrderSummary) - 1)
        End If

        Return strOrderSummary
    End Function

#End Region

#Region " GetVolumeSummary "

    ''' <summary>
    ''' Fill count over ordered volume; for example 3 and 10 give "3/10".
    ''' </summary>
    Friend Shared Function GetVolumeSummary(ByVal piTotalFillVolume As Integer, ByVal piCurrentVolume As Integer) As String
        Return String.Format("{0}/{1}", piTotalFillVolume, piCurrentVolume)
    End Function

#End Region

#Region " GetOrderTypeSummary "

    ''' <summary>
    ''' Short order-type text in which prices arrive preformatted as strings and are inserted
    ''' unchanged. The price-type part comes first, then trail, link, time type, activation marker,
    ''' max show and max volume, each joined with ", " only when something already precedes it.
    ''' </summary>
    Public Shared Function GetOrderTypeSummary(ByVal pePriceType As PriceType, _
                                                ByVal peTimeType As TimeType, _
                                                ByVal pstrCurrentLimitPrice As String, _
                                                ByVal pCurrentStopPrice As String, _
                                                ByVal peOrderLink As OrderLink, _
                                                ByVal psTrailPrice As String, _
                                                ByVal poActivation As Activation, _
                                                ByVal piMaxShow As Integer, _
                                                ByVal piMaxVolume As Integer) As String
        Dim strOrderTypeSummary As String = ""
        ' Price types not listed leave the text empty, so the first suffix added starts the string
        ' with no leading separator.
        Select Case pePriceType
            Case PriceType.Limit
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "L"), pstrCurrentLimitPrice)
            Case PriceType.Market
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Market")
            Case PriceType.MarketIfTouched
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MIT"), pstrCurrentLimitPrice)
            Case PriceType.Pegged
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "P"), pstrCurrentLimitPrice)
            Case PriceType.StopLimit
                ' A user setting decides whether the stop price or the limit price is listed
                ' first.
                If Settings.StopLimitDisplay = StopLimitDisplayType.StopLimit Then
                    strOrderTypeSummary = String.Format("{0}:{1} {2}:{3}", ResourceManager.GetResourceString(GetType(PriceType), "S"), pCurrentStopPrice, ResourceManager.GetResourceString(GetType(PriceType), "L"), pstrCurrentLimitPrice)
                Else
                    strOrderTypeSummary = String.Format("{0}:{1} {2}:{3}", ResourceManager.GetResourceString(GetType(PriceType), "L"), pstrCurrentLimitPrice, ResourceManager.GetResourceString(GetType(PriceType), "S"), pCurrentStopPrice)
                End If
            Case PriceType.Stop
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "S"), pCurrentStopPrice)
            Case PriceType.PriorDayPosition
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Overnight Position")
            Case PriceType.ImportedTradeTemp
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Imported Trade")
            Case PriceType.BackOfficePosition
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Back Office Position")
            Case PriceType.StopSyntheticLimit
                ' StopSyntheticLimit shows only the stop price.
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "SSL"), pCurrentStopPrice)
            Case PriceType.Join
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Join")
            Case PriceType.Hit
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Hit")
            Case PriceType.RFQ
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "RFQ")
            Case PriceType.Flatten
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Flatten")
            Case PriceType.Combination
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Options Settlement")
        End Select

        ' Val reads the leading numeric part of the string, so "0" or a blank skips the trail,
        ' while "0.25" appends the trail abbreviation and 0.25; the original string, not the
        ' parsed number, is what gets shown.
        If Val(psTrailPrice) <> 0 Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "T"), psTrailPrice)
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "T"), psTrailPrice)
            End If
        End If

        If peOrderLink <> OrderLink.None Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary = ResourceManager.GetResourceEnumString(peOrderLink)
            Else
                strOrderTypeSummary &= String.Format(", {0}", ResourceManager.GetResourceEnumString(peOrderLink))
            End If
        End If

        Dim strTimeType As String = ""
        ' Only these four time types get an abbreviation; any other adds no time text.
        Select Case peTimeType
            Case DALLEDEX.TimeType.CompleteVolume
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "CV")
            Case DALLEDEX.TimeType.Good
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "GTC")
            Case DALLEDEX.TimeType.Immediate
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "IC")
            Case DALLEDEX.TimeType.MarketOnOpen
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "MOO")
        End Select
        If strTimeType <> "" Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= strTimeType
            Else
                strOrderTypeSummary &= String.Format(", {0}", strTimeType)
            End If
        End If

        Dim strTrigger As String = ""
        ' Only the day- and time-based activation types add the marker; Stop, MarketIfTouched and
        ' any other activation type add nothing.
        If Not (poActivation Is Nothing) Then
            Select Case poActivation.Type
                Case ActivationType.ActiveToday, ActivationType.LimitOrMarketToday, ActivationType.OrCancelToday, _
                        ActivationType.PrioritySticky, ActivationType.AtTime, ActivationType.AtTimeOrCancel
                    strTrigger = ResourceManager.GetResourceString(GetType(ActivationType), "Act")
            End Select
        End If
        If strTrigger <> "" Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= strTrigger
            Else
                strOrderTypeSummary &= String.Format(", {0}", strTrigger)
            End If
        End If

        ' Zero or negative values are treated as unset and add nothing. For example, a Limit at
        ' "101.5" with Good and max show 5 yields the L, GTC and MX abbreviations as "L:101.5,
        ' GTC, MX:5", each abbreviation taken from the resources.
        If piMaxShow > 0 Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MX"), CStr(piMaxShow))
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MX"), CStr(piMaxShow))
            End If
        End If
        If piMaxVolume > 0 Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MV"), CStr(piMaxVolume))
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MV"), CStr(piMaxVolume))
            End If
        End If

        Return strOrderTypeSummary

    End Function

#End Region

#Region " GetFullOrderTypeSummary "

    ''' <summary>
    ''' Longer, sentence-like form of the order-type text that also names side and volume and
    ''' formats prices itself through Price.ToDisplay for the market; the suffixes follow the same
    ''' order and joining rules as GetOrderTypeSummary.
    ''' </summary>
    Public Shared Function GetFullOrderTypeSummary(ByVal poMarket As Market, _
                                                   ByVal penBuySell As BuySell, _
                                                   ByVal penPriceType As PriceType, _
                                                   ByVal piVolume As Integer, _
                                                   ByVal poLimitPrice As Nullable(Of Price), _
                                                   ByVal poStopPrice As Nullable(Of Price), _
                                                   ByVal peTimeType As TimeType, _
                                                   ByVal piTotalFillVolume As Integer, _
                                                   ByVal poTrailPrice As Nullable(Of Price), _
                                                   ByVal peOrderLink As OrderLink, _
                                                   ByVal poActivation As Activation, _
                                                   ByVal piMaxShow As Nullable(Of Integer), _
                                                   ByVal piMaxVolume As Nullable(Of Integer)) As String
        Dim strOrderTypeSummary As String = ""

        Dim strBuySell As String = ResourceManager.GetResourceEnumString(penBuySell)

        Dim strVolume As String = ""
        ' Partly filled orders show fill over volume, so 3 filled of 10 turns the volume part into
        ' "3/10"; with no fills only the volume appears.
        If piTotalFillVolume > 0 Then
            strVolume = GetVolumeSummary(piTotalFillVolume, piVolume)
        Else
            strVolume = piVolume.ToString()
        End If

        Select Case penPriceType
            Case PriceType.Market
                strOrderTypeSummary = String.Format("{0} {1} @ {2}", strBuySell, strVolume, ResourceManager.GetResourceEnumString(penPriceType))
            Case PriceType.Limit, PriceType.Pegged
                strOrderTypeSummary = String.Format("{0} {1} @ {2}: {3}", strBuySell, strVolume, ResourceManager.GetResourceEnumString(penPriceType), Price.ToDisplay(poMarket, poLimitPrice))
            Case PriceType.MarketIfTouched
                strOrderTypeSummary = String.Format("{0} {1} @ {2}: {3}", strBuySell, strVolume, ResourceManager.GetResourceString(GetType(PriceType), "MIT"), Price.ToDisplay(poMarket, poLimitPrice))
            Case PriceType.Stop
                strOrderTypeSummary = String.Format("{0} {1} @ {2}: {3}", strBuySell, strVolume, ResourceManager.GetResourceEnumString(penPriceType), Price.ToDisplay(poMarket, poStopPrice))
            Case PriceType.StopLimit
                ' Lists limit before stop whatever the stop-limit display setting says, and the
                ' format string ends with a space that is kept in the result.
                strOrderTypeSummary = String.Format("{0} {1} @ {2}: {3}, {4}: {5} ", strBuySell, strVolume, ResourceManager.GetResourceString(GetType(PriceType), "Limit"), Price.ToDisplay(poMarket, poLimitPrice), ResourceManager.GetResourceString(GetType(PriceType), "Stop"), Price.ToDisplay(poMarket, poStopPrice))
            Case PriceType.StopSyntheticLimit
                strOrderTypeSummary = String.Format("{0} {1} @ {2}: {3}", strBuySell, strVolume, ResourceManager.GetResourceString(GetType(PriceType), "SSL"), Price.ToDisplay(poMarket, poStopPrice))
            ' Hit and Join ignore volume and price and name a side of the book through the two
            ' helpers at the end.
            Case PriceType.Hit
                strOrderTypeSummary = String.Format("{0} the {1}", ResourceManager.GetResourceString(GetType(PriceType), "Hit"), GetBidOfferHit(penBuySell))
            Case PriceType.Join
                strOrderTypeSummary = String.Format("{0} the {1}", ResourceManager.GetResourceString(GetType(PriceType), "Join"), GetBidOfferJoin(penBuySell))
            Case PriceType.RFQ
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "RFQ")
            Case PriceType.Flatten
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Flatten")
            Case PriceType.Combination
                strOrderTypeSummary = ResourceManager.GetResourceString(GetType(PriceType), "Options Settlement")
        End Select

        ' Nothing or zero adds no trail; unlike the short form, the value is formatted for the
        ' market before it is shown.
        If poTrailPrice.HasValue AndAlso poTrailPrice.Value <> 0 Then
            Dim strTrailPrice As String = Price.ToDisplay(poMarket, poTrailPrice)
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary = String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "T"), strTrailPrice)
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "T"), strTrailPrice)
            End If
        End If

        If peOrderLink <> OrderLink.None Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary = ResourceManager.GetResourceEnumString(peOrderLink)
            Else
                strOrderTypeSummary &= String.Format(", {0}", ResourceManager.GetResourceEnumString(peOrderLink))
            End If
        End If

        Dim strTimeType As String = ""
        Select Case peTimeType
            Case TimeType.CompleteVolume
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "CV")
            Case TimeType.Good
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "GTC")
            Case TimeType.Immediate
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "IC")
            Case TimeType.MarketOnOpen
                strTimeType &= ResourceManager.GetResourceString(GetType(TimeType), "MOO")
        End Select
        If strTimeType <> "" Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= strTimeType
            Else
                strOrderTypeSummary &= String.Format(", {0}", strTimeType)
            End If
        End If

        If Not (poActivation Is Nothing) Then
            Dim strTrigger As String = ""
            Select Case poActivation.Type
                Case ActivationType.ActiveToday, ActivationType.LimitOrMarketToday, ActivationType.OrCancelToday, _
                        ActivationType.PrioritySticky, ActivationType.AtTime, ActivationType.AtTimeOrCancel
                    strTrigger = ResourceManager.GetResourceString(GetType(ActivationType), "Act")
            End Select
            If strTrigger <> "" Then
                If strOrderTypeSummary = "" Then
                    strOrderTypeSummary &= strTrigger
                Else
                    strOrderTypeSummary &= String.Format(", {0}", strTrigger)
                End If
            End If
        End If

        ' Nothing, zero or a negative value adds nothing for max show or max volume.
        If piMaxShow.HasValue AndAlso piMaxShow.Value > 0 Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MX"), CStr(piMaxShow.Value))
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MX"), CStr(piMaxShow.Value))
            End If
        End If
        If piMaxVolume.HasValue AndAlso piMaxVolume.Value > 0 Then
            If strOrderTypeSummary = "" Then
                strOrderTypeSummary &= String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MV"), CStr(piMaxVolume.Value))
            Else
                strOrderTypeSummary &= String.Format(", {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "MV"), CStr(piMaxVolume.Value))
            End If
        End If

        Return strOrderTypeSummary

    End Function

#End Region

#Region " GetBidOfferJoin "

    ''' <summary>
    ''' Joining places the order on its own side: a buy joins the bid and a sell the offer. Any
    ''' other BuySell value gives an empty string.
    ''' </summary>
    Friend Shared Function GetBidOfferJoin(ByVal penBuySell As BuySell) As String

        Select Case penBuySell
            Case BuySell.Buy
                Return ResourceManager.GetResourceString(GetType(BuySell), "Bid")
            Case BuySell.Sell
                Return ResourceManager.GetResourceString(GetType(BuySell), "Offer")
        End Select
        Return ""

    End Function

#End Region

#Region " GetBidOfferHit "

    ''' <summary>
    ''' Hitting takes the opposite side: a buy hits the offer and a sell hits the bid. Any other
    ''' value gives an empty string.
    ''' </summary>
    Friend Shared Function GetBidOfferHit(ByVal penBuySell As BuySell) As String

        Select Case penBuySell
            Case BuySell.Buy
                Return ResourceManager.GetResourceString(GetType(BuySell), "Offer")
            Case BuySell.Sell
                Return ResourceManager.GetResourceString(GetType(BuySell), "Bid")
        End Select
        Return ""

    End Function

#End Region

End Class
