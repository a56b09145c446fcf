' Tracks one account's position in one market: fill counts, average prices and several kinds of
' unrealised and day P&L, plus the market-data subscriptions needed to keep them current. Concrete
' subclasses supply the counts, averages, margin and order processing; this base turns them into
' P&L and raises position and order events. Nothing is published until RaisePositionComplete sets
' the completion flag, after which market, settlement and model updates trigger recalculation.
' CalculateUPL refreshes the FIFO and day figures at once and marks the settlement/mid-price
' figures as stale; CalculateUPLAsync later recomputes the stale ones, including the model-theo
' figures when the UPL-theo beta setting is on.
Imports T4.Utils.Maths
Imports T4.Cache
Imports DALLEDEX.OptionsMath

''' <summary>
''' Abstract base; subclasses implement Init, the MustOverride quantities and prices, Submission and
''' Revision, and may override ProcessOrderUpdate and CalculateUPL.
''' </summary>
Public MustInherit Class Position
    Private moHost As Host
    Private moAccount As Account

    Public Event PositionComplete(ByVal poPosition As Position)
    Public Event PositionUpdate(ByVal poPosition As Position, ByVal pbUPLOnly As Boolean)

    Public Event OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
    Public Event OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
    Public Event OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)

    Public Event OrderPerformance(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive depth, settlement,
    ''' subscription-check and model-series events for this position's market and contract.
    ''' </summary>
    Private WithEvents moMarket As Market
    Private WithEvents moContract As Contract
    ''' <summary>
    ''' Stays Nothing until SubcribeToUnderlying first decides to subscribe; assigning it is what
    ''' attaches the underlying-market handlers.
    ''' </summary>
    Private WithEvents moUnderlyingMarket As ReferenceMarket
    ''' <summary>
    ''' Its OrderFill, OrderFillLeg and OrderRemoved events are re-raised as position events with
    ''' this position attached.
    ''' </summary>
    Private WithEvents moOrders As OrderList

    ''' <summary>
    ''' Set only by RaisePositionComplete; until then order events are held back and market-driven
    ''' recalculation is skipped.
    ''' </summary>
    Private mbComplete As Boolean = False

    'Position Display
    Private moDisplay As PositionDisplay

    ' UPL and Adv. UPL
    Protected mdecUPL As Decimal
    Protected mdecUPLUSD As Decimal
    Protected mdecUPLT As Decimal
    Protected mdecUPLTUSD As Decimal

    ' DAY UPL
    Protected mdecDayRPL As Decimal
    Protected mdecDayRPLUSD As Decimal
    Protected mdecDayUPL As Decimal
    Protected mdecDayUPLUSD As Decimal
    Protected mdecDayUPLT As Decimal
    Protected mdecDayUPLTUSD As Decimal

    ' ADV UPL
    Protected mdecUPLPrevDayHeldSettleSettle As Decimal?
    Protected mdecUPLCurDayHeldSettle As Decimal?
    Protected mdecUPLPrevDayMidPrice As Decimal?
    Protected mdecUPLCurDayMidPrice As Decimal?

    ' THEO
    Protected mdecUPLPrevDayTheo As Decimal?
    Protected mdecUPLCurDayTheo As Decimal?

    ''' <summary>
    ''' Set by every CalculateUPL call and cleared by CalculateUPLAsync when it recomputes the
    ''' settlement and mid-price UPL.
    ''' </summary>
    Private mblnRecalculateUPLAdv As Boolean = False
    ''' <summary>
    ''' Set by underlying depth or settlement updates when the UPL-theo beta setting is on; cleared
    ''' by CalculateUPLAsync when it recomputes the theo UPL.
    ''' </summary>
    Private mblnRecalculateUPLTheo As Boolean = False

    ''' <summary>
    ''' Fixed at construction; when False no UPL is calculated and no market data is subscribed for
    ''' it.
    ''' </summary>
    Private mbCalcUPL As Boolean

    Private moOrderbook As OrderbookPosition = Nothing
    Private moReport As PositionReport = Nothing

    Private moWorkingOrders As PositionWorkingOrders = Nothing

    Private moTimeActOrders As PositionTimeActOrders = Nothing

    Private moCurrency As Currency

    ''' <summary>
    ''' Records whether underlying depth and contract skew are currently subscribed, so
    ''' SubcribeToUnderlying only calls subscribe or unsubscribe when the wanted state changes.
    ''' </summary>
    Private mblnUnderlyingSubscribed As Boolean = False
    Private moExtremes As New PositionExtremes
    ''' <summary>
    ''' Built in the constructor as AccountID and MarketID joined by a pipe, so it is unique per
    ''' account and market pair.
    ''' </summary>
    Private mstrPositionKey As String = ""

    ''' <summary>
    ''' The market must be stored first because the contract and the currency are both taken from
    ''' it.
    ''' </summary>
    Protected Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market, pbCalcUPL As Boolean)
        moMarket = poMarket
        moContract = moMarket.Contract
        moAccount = poAccount
        moHost = poHost
        mbCalcUPL = pbCalcUPL

        moOrders = New OrderList(moHost, Me)

        moDisplay = New PositionDisplay(moHost, Me)

        ' The Host property used here returns moHost, which was assigned just above.
        moCurrency = Host.CurrencyData.GetCurrency(moMarket.Contract.Currency)
        mstrPositionKey = $"{poAccount.AccountID}|{poMarket.MarketID}"
    End Sub

    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property PositionKey As String
        Get
            Return mstrPositionKey
        End Get
    End Property

    Public ReadOnly Property Account As Account
        Get
            Return moAccount
        End Get
    End Property

    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Orders As OrderList
        Get
            Return moOrders
        End Get
    End Property

    Public ReadOnly Property Display() As PositionDisplay
        Get
            Return moDisplay
        End Get
    End Property

    Public ReadOnly Property Complete As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public ReadOnly Property Currency As Currency
        Get
            Return moCurrency
        End Get
    End Property

    ''' <summary>
    ''' True when the position has any orders, fills on either side, working orders on either side,
    ''' or a positive MP value.
    ''' </summary>
    Public ReadOnly Property HasData As Boolean
        Get
            Return (((Orders.Count > 0) OrElse (Buys > 0) OrElse (Sells > 0) OrElse (WorkingBuys > 0) OrElse (WorkingSells > 0)) OrElse (MP > 0))
        End Get
    End Property

    ''' <summary>
    ''' Overridable defaults for non-implied positions; an implied subclass can supply its own UPL
    ''' through ImpliedUPLCash and IsImpliedUPLCash.
    ''' </summary>
    Public Overridable ReadOnly Property IsImplied As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property ImpliedBalanced As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' By default this is just the FIFO UPL; CalculateUPLFIFO reads it only when IsImpliedUPLCash
    ''' is True and the exchange ID is SYN.
    ''' </summary>
    Public Overridable ReadOnly Property ImpliedUPLCash As Decimal
        Get
            Return mdecUPL
        End Get
    End Property

    Public Overridable ReadOnly Property IsImpliedUPLCash As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property UPL As Decimal
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property Extremes As PositionExtremes
        Get
            Return moExtremes
        End Get
    End Property

    Public ReadOnly Property UPLTrade As Decimal
        Get
            Return mdecUPLT
        End Get
    End Property

    Public ReadOnly Property Net As Integer
        Get
            Return (Me.Buys - Me.Sells)
        End Get
    End Property

    Public ReadOnly Property DayNet As Integer
        Get
            Return (Me.DayBuys - Me.DaySells)
        End Get
    End Property

    Public ReadOnly Property PrevNet As Integer
        Get
            ' Example: DayNet 3 and Net 5 give 2.
            Return (Me.Net - Me.DayNet)
        End Get
    End Property

    ''' <summary>
    ''' Picks the larger exposure if working orders were filled: with Net 2, WorkingBuys 3,
    ''' WorkingSells 10, 5 is not greater than 8, so the result is -8; with WorkingSells 1 the
    ''' result is 5.
    ''' </summary>
    Public ReadOnly Property Worst As Integer
        Get
            Return CInt(IIf(((Me.Net + Me.WorkingBuys) > (Math.Abs(Me.Net - Me.WorkingSells))), (Me.Net + Me.WorkingBuys), (Me.Net - Me.WorkingSells)))
        End Get
    End Property

    ''' <summary>
    ''' Total P&amp;L is the subclass's realised P&amp;L plus the bid/offer-based UPL; PLTrade uses
    ''' the last-trade-based UPL instead.
    ''' </summary>
    Public ReadOnly Property PL As Decimal
        Get
            Return (Me.RPL + UPL)
        End Get
    End Property

    Public ReadOnly Property PLTrade As Decimal
        Get
            Return (Me.RPL + UPLTrade)
        End Get
    End Property

    ''' <summary>
    ''' Day P&amp;L adds the day UPL to the matched day realised value that CalculateUPLDay stores
    ''' in mdecDayRPL.
    ''' </summary>
    Public ReadOnly Property DayPL As Decimal
        Get
            Return (Me.DayRPL + DayUPL)
        End Get
    End Property

    Public ReadOnly Property DayPLTrade As Decimal
        Get
            Return (Me.DayRPL + DayUPLTrade)
        End Get
    End Property

    ''' <summary>
    ''' The USD figures are converted with the position currency each time the matching native value
    ''' changes.
    ''' </summary>
    Friend ReadOnly Property UPLUSD As Decimal
        Get
            Return mdecUPLUSD
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD As Decimal
        Get
            Return mdecUPLTUSD
        End Get
    End Property

    Friend ReadOnly Property DayRPL As Decimal
        Get
            Return mdecDayRPL
        End Get
    End Property

    Friend ReadOnly Property DayRPLUSD As Decimal
        Get
            Return mdecDayRPLUSD
        End Get
    End Property

    Friend ReadOnly Property DayUPL As Decimal
        Get
            Return mdecDayUPL
        End Get
    End Property

    Friend ReadOnly Property DayUPLUSD As Decimal
        Get
            Return mdecDayUPLUSD
        End Get
    End Property

    Friend ReadOnly Property DayUPLTrade As Decimal
        Get
            Return mdecDayUPLT
        End Get
    End Property

    Friend ReadOnly Property DayUPLTUSD As Decimal
        Get
            Return mdecDayUPLTUSD
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayHeldSettleSettle As Decimal?
        Get
            Return mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property

    Public ReadOnly Property UPLCurDayHeldSettle As Decimal?
        Get
            Return mdecUPLCurDayHeldSettle
        End Get
    End Property

    ''' <summary>
    ''' Nullable sums stay Nothing until CalculateUPLAsync has stored both parts, because VB
    ''' nullable addition yields Nothing when either operand is Nothing.
    ''' </summary>
    Public ReadOnly Property UPLTotalSettle As Decimal?
        Get
            Return mdecUPLCurDayHeldSettle + mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property


    Public ReadOnly Property UPLPrevDayMidPrice As Decimal?
        Get
            Return mdecUPLPrevDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLCurDayMidPrice As Decimal?
        Get
            Return mdecUPLCurDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLTotalMidPrice As Decimal?
        Get
            Return mdecUPLCurDayMidPrice + mdecUPLPrevDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayTheo As Decimal?
        Get
            Return mdecUPLPrevDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLCurDayTheo As Decimal?
        Get
            Return mdecUPLCurDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLTotalTheo As Decimal?
        Get
            Return mdecUPLCurDayTheo + mdecUPLPrevDayTheo
        End Get
    End Property


    ''' <summary>
    ''' Divides the total buy fill price by the number of buys, so three buys totalling 300 give
    ''' 100; the check avoids dividing by zero and returns Nothing when there are no buys.
    ''' </summary>
    Public ReadOnly Property AverageLongPrice As Price?
        Get
            If (Buys > 0) Then
                Return (Me.TotalBuyFillPrice.Value / Me.Buys)
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property AverageShortPrice As Price?
        Get
            If (Sells > 0) Then
                Return (Me.TotalSellFillPrice.Value / Me.Sells)
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same averaging restricted to today's fills; CalculateUPLDay reads these and uses default
    ''' values when one side has no fills.
    ''' </summary>
    Public ReadOnly Property DayAverageLongPrice As Price?
        Get
            If (DayBuys > 0) Then
                Return (DayTotalBuyFillPrice.Value / DayBuys)
            End If

            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DayAverageShortPrice As Price?
        Get
            If (DaySells > 0) Then
                Return (DayTotalSellFillPrice.Value / DaySells)
            End If

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Subclasses supply every quantity, price total and risk figure below; the UPL code relies on
    ''' AverageOpenPrice, the fill counts and OvernightPosition.
    ''' </summary>
    Public MustOverride ReadOnly Property AverageOpenPrice As Price?
    Public MustOverride ReadOnly Property Buys As Integer
    Public MustOverride ReadOnly Property Sells As Integer
    Public MustOverride ReadOnly Property DayBuys As Integer
    Public MustOverride ReadOnly Property DaySells As Integer
    Public MustOverride ReadOnly Property WorkingBuys As Integer
    Public MustOverride ReadOnly Property WorkingSells As Integer

    Public MustOverride ReadOnly Property RPL As Decimal
    Public MustOverride ReadOnly Property OvernightUPL As Decimal

    Public MustOverride ReadOnly Property TotalBuyFillPrice As Price?
    Public MustOverride ReadOnly Property TotalSellFillPrice As Price?
    Public MustOverride ReadOnly Property DayTotalBuyFillPrice As Price?
    Public MustOverride ReadOnly Property DayTotalSellFillPrice As Price?

    Public MustOverride ReadOnly Property TotalOpenPrice As Price?
    Public MustOverride ReadOnly Property TotalOpenVolume As Integer
    Public MustOverride ReadOnly Property TotalOvernightPrice As Price?
    Public MustOverride ReadOnly Property OvernightPosition As Integer
    Public MustOverride ReadOnly Property AutoLiqAlertingMargin As Decimal
    Public MustOverride ReadOnly Property Margin As Decimal
    Public MustOverride ReadOnly Property PrevMargin As Decimal
    Public MustOverride ReadOnly Property MP As Decimal
    Public MustOverride ReadOnly Property Premium As Decimal
    Public MustOverride ReadOnly Property FeesAndCommissions As Decimal
    Public MustOverride ReadOnly Property TradeDate As Date
    Public MustOverride ReadOnly Property RiskStatus As ContractRiskStatus

    ''' <summary>
    ''' Adds each order to the list before announcing them, so listeners of OrderAdded already see
    ''' the new orders in Orders.
    ''' </summary>
    Public Sub AddOrders(poOrders As OrderList.UpdateList)

        For Each loOrder As Order In poOrders
            Orders.Add(loOrder)
        Next

        RaiseOrderAdded(poOrders)
    End Sub

    ''' <summary>
    ''' Each order raises its own update event first, then one position-level event covers the whole
    ''' batch; both only happen after completion for the position event.
    ''' </summary>
    Public Sub UpdateOrders(poOrders As OrderList.UpdateList)

        For Each loOrder As Order In poOrders
            loOrder.RaiseOrderUpdate()
        Next

        RaiseOrderUpdate(poOrders)
    End Sub

    ''' <summary>
    ''' Subclasses load their initial state here; the caller is expected to follow with
    ''' RaisePositionComplete.
    ''' </summary>
    Public MustOverride Sub Init()

    ''' <summary>
    ''' Finishes loading: turns on events, calculates initial UPL, settles market-data
    ''' subscriptions, drops orders from earlier trade dates and replays the remaining orders as
    ''' historical additions.
    ''' </summary>
    Public Sub RaisePositionComplete()

        ' Must be set before anything else here, because the Raise helpers, SubcribeToUnderlying
        ' and the market handlers all check Complete.
        mbComplete = True

        If (mbCalcUPL) Then
            ' The event is suppressed because PositionComplete is raised further down.
            CalculateUPL(True)

            Dim lbSubscribeUnderlying As Boolean = SubcribeToUnderlying()

            ' Data is kept while the position is open, has day activity, or the underlying is
            ' needed; otherwise the subscription is dropped.
            If ((Me.Net <> 0) OrElse (Me.DayNet <> 0) OrElse (lbSubscribeUnderlying)) Then
                ' Risk, administrator, all-accounts and the two named roles use quote and trade
                ' subscriptions on the whole contract; other users get level 2 depth on this
                ' market only.
                If moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1 Then
                    moContract.Subscribe(True, True)
                Else
                    moMarket.DepthSubscribe(DepthBuffer.Level2Only, DepthLevels.L1)
                End If
            Else
                'we don't need UPL MDs so let's unsub
                If moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1 Then
                    moContract.Subscribe(False, False)
                Else
                    moMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.L1)
                End If
            End If
        End If

        ' Orders whose trade date is earlier than the position's TradeDate are collected first and
        ' removed afterwards, so Orders is not modified while it is being enumerated.
        Dim loUpdate As New OrderList.UpdateList(moAccount, moMarket)
        loUpdate.Historical = True

        For Each loOrder As Order In Orders
            If loOrder.TradeDate < TradeDate Then
                loUpdate.Add(loOrder)
            End If
        Next

        For Each o As Order In loUpdate
            Trace.WriteLine($"Position::RaisePositionComplete Removing order {o.UniqueID} as its tradedate {o.TradeDate} does not match current trade date {TradeDate}", "T4APIPlus")
            Orders.Remove(o, False)
        Next
        ' Raised even when nothing was removed, since the list is not checked for being empty
        ' here.
        RaiseOrderRemoved(loUpdate)

        ' Listeners see the completed position only after stale orders are gone.
        RaiseEvent PositionComplete(Me)

        ' Every remaining order is reported again as historical, so listeners that react to
        ' OrderAdded can build their state after completion.
        Dim loHistUpdate As New OrderList.UpdateList(moAccount, moMarket)
        loHistUpdate.Historical = True

        For Each loOrder As Order In Orders
            loHistUpdate.Add(loOrder)
        Next

        If Not (loHistUpdate.Count <= 0) Then
            RaiseOrderAdded(loHistUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Created lazily and cached, so every caller shares one report; WorkingOrders and Orderbook
    ''' follow the same pattern.
    ''' </summary>
    Public Function Report() As PositionReport
        If (moReport Is Nothing) Then
            moReport = New PositionReport(moHost, Me)
        End If

        Return moReport
    End Function

    Public Function WorkingOrders() As PositionWorkingOrders
        If (moWorkingOrders Is Nothing) Then
            moWorkingOrders = New PositionWorkingOrders(moHost, Me)
        End If

        Return moWorkingOrders
    End Function

    ''' <summary>
    ''' The interval is used only on the first call; later calls return the cached object with its
    ''' original interval.
    ''' </summary>
    Public Function TimeActOrders(poTimeInterval As TimeSpan) As PositionTimeActOrders
        If (moTimeActOrders Is Nothing) Then
            moTimeActOrders = New PositionTimeActOrders(moHost, Me, poTimeInterval)
        End If

        Return moTimeActOrders
    End Function

    ''' <summary>
    ''' Unlike the cached views, a new snapshot is built on every call.
    ''' </summary>
    Public Function GetWorkingAndHeldOrderSnapshot() As PositionWorkingAndHeldOrderSnapshot
        Return New PositionWorkingAndHeldOrderSnapshot(moHost, Me)
    End Function

    Public Function Orderbook() As Orderbook
        If (moOrderbook Is Nothing) Then
            moOrderbook = New OrderbookPosition(moHost, Me)
        End If

        Return moOrderbook
    End Function

    Public MustOverride Function Submission() As PositionSubmission
    Public MustOverride Function Revision() As PositionRevision

    ''' <summary>
    ''' The base only writes a warning trace naming the concrete type; subclasses that process order
    ''' update messages override it.
    ''' </summary>
    Public Overridable Function ProcessOrderUpdate(ByVal poMessage As DALLEDEX.Messages.MsgOrderUpdateMultiD) As Long
        Tracing.WarnTrace("Position.ProcessOrderUpdate(), Not implemented. Type: {0}", Me.GetType())
    End Function

    ''' <summary>
    ''' Discards the accumulated extremes by starting over from this market with no previous values.
    ''' </summary>
    Public Sub ResetExtreams()
        moExtremes = New PositionExtremes(moMarket, Nothing)
    End Sub

    ''' <summary>
    ''' Only users in the InRoleANTS1 role are affected; for others it returns False and leaves the
    ''' subscription state untouched.
    ''' </summary>
    Private Function SubcribeToUnderlying() As Boolean

        Dim lbSubscribe As Boolean = False

        ' The underlying is wanted only when UPL is calculated, the position is complete and it is
        ' open, has day activity or has any data.
        If (moHost.UserData.InRoleANTS1) Then

            Dim loUnderlyingMarket As ReferenceMarket = Nothing
            If (moMarket.GetUnderlyingOrSelf() IsNot Nothing) Then
                loUnderlyingMarket = moMarket.GetUnderlyingOrSelf().Reference

                If (mbCalcUPL AndAlso Me.Complete) Then
                    'UPL calculation on underlying market is not required if the position is not implied and does not have any data

                    If Me.Net <> 0 OrElse Me.DayNet <> 0 OrElse Me.HasData Then
                        lbSubscribe = True
                    End If
                End If
            End If

            ' Subscribe and unsubscribe are issued only when the wanted state differs from the
            ' stored one, so repeated position updates do not resend them.
            If (mblnUnderlyingSubscribed <> lbSubscribe) Then
                If (lbSubscribe) Then
                    ' Keeping the reference lets the later unsubscribe reach the same market and
                    ' wires up the underlying-market event handlers.
                    moUnderlyingMarket = loUnderlyingMarket
                    moUnderlyingMarket.DepthSubscribe(DepthBuffer.Level2Only, DepthLevels.L1)
                    moContract.SubscribeSkew()
                Else
                    ' The guard covers an unsubscribe before any underlying market was stored.
                    If (moUnderlyingMarket IsNot Nothing) Then
                        moUnderlyingMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.L1)
                    End If
                    moContract.UnsubscribeSkew()
                End If

                mblnUnderlyingSubscribed = lbSubscribe
            End If

        End If

        Return lbSubscribe
    End Function


    ''' <summary>
    ''' Ignored until the position is complete; otherwise it repeats the UPL and subscription steps
    ''' of RaisePositionComplete and raises a full PositionUpdate.
    ''' </summary>
    Public Sub RaisePositionUpdate()
        If (Me.Complete) Then

            If (mbCalcUPL) Then

                CalculateUPL(True)

                Dim lbSubscribeUnderlying As Boolean = SubcribeToUnderlying()

                If ((Me.Net <> 0) OrElse (Me.DayNet <> 0) OrElse (lbSubscribeUnderlying)) Then
                    If moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1 Then
                        moContract.Subscribe(True, True)
                    Else
                        moMarket.DepthSubscribe(DepthBuffer.Level2Only, DepthLevels.L1)
                    End If
                Else
                    'we don't need UPL MDs so let's unsub
                    If moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1 Then
                        moContract.Subscribe(False, False)
                    Else
                        moMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.L1)
                    End If
                End If
            End If

            ' The False argument marks a full update, as opposed to the UPL-only update raised by
            ' CalculateUPL.
            RaiseEvent PositionUpdate(Me, False)
        End If
    End Sub

    ''' <summary>
    ''' Order events are held back before completion; RaisePositionComplete replays current orders
    ''' once it sets the flag.
    ''' </summary>
    Protected Sub RaiseOrderAdded(poOrders As OrderList.UpdateList)
        If (Me.Complete()) Then
            RaiseEvent OrderAdded(Me, poOrders)
        End If
    End Sub

    Protected Sub RaiseOrderUpdate(poOrders As OrderList.UpdateList)
        If (Me.Complete()) Then
            RaiseEvent OrderUpdate(Me, New OrderUpdateEventArgs(Account, Me, poOrders))
        End If
    End Sub

    Protected Sub RaiseOrderRemoved(ByVal poOrders As OrderList.UpdateList)
        If (Me.Complete()) Then
            RaiseEvent OrderRemoved(Me, poOrders)
        End If
    End Sub

    Protected Sub RaiseOrderPerformance(ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)
        If (Me.Complete()) Then
            RaiseEvent OrderPerformance(Me, poOrders, penResponse)
        End If
    End Sub

    ''' <summary>
    ''' Fill events, unlike added, updated and removed events, are raised whether or not the
    ''' position is complete.
    ''' </summary>
    Protected Sub RaiseOrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)
        RaiseEvent OrderFill(Me, poOrder, poTrade)
    End Sub

    Protected Sub RaiseOrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
    End Sub

    Private Sub moOrders_OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade) Handles moOrders.OrderFill
        RaiseEvent OrderFill(Me, poOrder, poTrade)
    End Sub

    Private Sub moOrders_OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg) Handles moOrders.OrderFillLeg
        RaiseEvent OrderFillLeg(Me, poOrder, poTradeLeg)
    End Sub

    ''' <summary>
    ''' Wraps the single removed order in an update list for listeners; this path is not gated on
    ''' completion.
    ''' </summary>
    Private Sub moOrders_OrderRemoved(ByVal poOrder As Order) Handles moOrders.OrderRemoved
        Dim loUpdate As New OrderList.UpdateList(moAccount, moMarket)
        loUpdate.Add(poOrder)

        RaiseEvent OrderRemoved(Me, loUpdate)
    End Sub

    ''' <summary>
    ''' Answers the market's question about how much depth to keep; privileged roles exit because
    ''' their data comes through the contract subscription handler below.
    ''' </summary>
    Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
        If (moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1) Then
            Exit Sub
        End If

        If ((mbCalcUPL) AndAlso (Me.Complete())) Then
            'UPL calculation is not required if the position is not implied/is flat

            Dim lbCalculateUPL As Boolean = False

            ' The two named roles need depth whenever the position has any data; everyone else
            ' only when there is an overnight or day net position.
            lbCalculateUPL = (((moHost.UserData.InRoleANTS1) OrElse (moHost.UserData.InRoleANTSAuto1)) AndAlso Me.HasData)

            lbCalculateUPL = lbCalculateUPL OrElse ((Me.PrevNet <> 0) OrElse (Me.DayNet <> 0))

            If (lbCalculateUPL) Then
                ' Values are only assigned through DepthSubscribeAtLeast and never cleared here,
                ' so the levels other subscribers asked for are kept alongside this position's
                ' need.
                penDepthBuffer = moMarket.DepthSubscribeAtLeast(DepthBuffer.Level2Only, penDepthBuffer)
                penDepthLevels = moMarket.DepthSubscribeAtLeast(DepthLevels.L1, penDepthLevels)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counterpart to the market check above: only the privileged roles answer here, setting quotes
    ''' and trades on with the same conditions.
    ''' </summary>
    Private Sub moContract_ContractSubscriptionNeeded(ByVal poContract As Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean) Handles moContract.ContractSubscriptionNeeded
        If Not (moHost.UserData.InRoleRiskOrAdministrator OrElse moHost.UserData.InRoleAllAccounts OrElse moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1) Then
            Exit Sub
        End If

        If ((mbCalcUPL) AndAlso (Me.Complete())) Then

            Dim lbCalculateUPL As Boolean = False

            lbCalculateUPL = (((moHost.UserData.InRoleANTS1) OrElse (moHost.UserData.InRoleANTSAuto1)) AndAlso Me.HasData)

            lbCalculateUPL = lbCalculateUPL OrElse ((Me.PrevNet <> 0) OrElse (Me.DayNet <> 0))

            If (lbCalculateUPL) Then
                pbQuotes = True
                pbTrades = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps level 2 depth on the underlying when the named roles or the UPL-theo beta setting
    ''' apply and the position has data.
    ''' </summary>
    Private Sub moUnderlyingMarket_MarketCheckSubscription(ByVal poMarket As ReferenceMarket, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moUnderlyingMarket.MarketCheckSubscription
        If ((mbCalcUPL) AndAlso (Me.Complete())) Then

            Dim lbUPLTheo As Boolean = False

            lbUPLTheo = ((moHost.UserData.InRoleANTS1) OrElse (moHost.UserData.InRoleANTSAuto1) OrElse (Settings.IsUPLTheoBeta())) AndAlso Me.HasData

            If (lbUPLTheo) Then
                penDepthBuffer = moUnderlyingMarket.Reference.DepthSubscribeAtLeast(DepthBuffer.Level2Only, penDepthBuffer)
                penDepthLevels = moUnderlyingMarket.Reference.DepthSubscribeAtLeast(DepthLevels.L1, penDepthLevels)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Underlying level 2 changes do not recalculate directly; they only mark the theo UPL stale
    ''' for the next CalculateUPLAsync.
    ''' </summary>
    Private Sub moUnderlyingMarket_MarketDepthUpdate(ByVal poMarket As ReferenceMarket, ByVal poDepth As MarketDepth) Handles moUnderlyingMarket.MarketDepthUpdate
        If (Settings.IsUPLTheoBeta()) Then
            If ((mbCalcUPL) AndAlso (Me.Complete())) Then
                If (moMarket.IsDepthBufferSet(DepthBuffer.Level2Only, poDepth.ChangeBuffer)) Then
                    ' Work is skipped only when the position is flat and every stored UPL is
                    ' already zero; a position that just went flat still recalculates so its UPL
                    ' can return to zero.
                    If (Me.PrevNet = 0) AndAlso (Me.DayNet = 0) AndAlso (Me.mdecUPL = 0) AndAlso (Me.mdecUPLT = 0) AndAlso (Me.mdecDayUPL = 0) AndAlso (Me.mdecDayUPLT = 0) Then
                        'do nothing
                    Else
                        mblnRecalculateUPLTheo = True
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A new underlying settlement also marks the theo UPL stale, under the same flat-and-zero skip
    ''' rule.
    ''' </summary>
    Private Sub moUnderlyingMarket_MarketSettlement(ByVal poMarket As ReferenceMarket, ByVal poSettlement As MarketSettlement) Handles moUnderlyingMarket.MarketSettlement
        If (Settings.IsUPLTheoBeta()) Then
            If ((mbCalcUPL) AndAlso (Me.Complete())) Then
                If (Me.PrevNet = 0) AndAlso (Me.DayNet = 0) AndAlso (Me.mdecUPL = 0) AndAlso (Me.mdecUPLT = 0) AndAlso (Me.mdecDayUPL = 0) AndAlso (Me.mdecDayUPLT = 0) Then
                    'do nothing
                Else
                    mblnRecalculateUPLTheo = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A change in the Trades buffer or the level 2 (bid or offer) buffer triggers a
    ''' recalculation here.
    ''' </summary>
    Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth) Handles moMarket.MarketDepthUpdate
        ' Unlike the underlying handlers, this recalculates at once and raises a UPL-only
        ' PositionUpdate if anything changed.
        If ((mbCalcUPL) AndAlso (Me.Complete())) Then
            If (moMarket.IsDepthBufferSet(DepthBuffer.Trades, poDepth.ChangeBuffer)) OrElse (moMarket.IsDepthBufferSet(DepthBuffer.Level2Only, poDepth.ChangeBuffer)) Then
                If (Me.PrevNet = 0) AndAlso (Me.DayNet = 0) AndAlso (Me.mdecUPL = 0) AndAlso (Me.mdecUPLT = 0) AndAlso (Me.mdecDayUPL = 0) AndAlso (Me.mdecDayUPLT = 0) Then
                    'do nothing
                Else
                    CalculateUPL(False)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A settlement change matters because the settlement-based values in CalculateUPLFIFO and
    ''' CalculateUPLAdv read it.
    ''' </summary>
    Private Sub moMarket_MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement) Handles moMarket.MarketSettlement
        If ((mbCalcUPL) AndAlso (Me.Complete())) Then
            If Me.PrevNet = 0 AndAlso Me.DayNet = 0 AndAlso Me.mdecUPL = 0 AndAlso Me.mdecUPLT = 0 AndAlso Me.mdecDayUPL = 0 AndAlso Me.mdecDayUPLT = 0 Then
                'do nothing
            Else
                CalculateUPL(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only changes to the automatic model series trigger a recalculation.
    ''' </summary>
    Private Sub moContract_ContractSeriesUpdate(contract As Contract, series As ModelSeriesBase) Handles moContract.ContractSeriesUpdate
        If series.IsAuto Then
            If ((mbCalcUPL) AndAlso (Me.Complete())) Then
                If Me.PrevNet = 0 AndAlso Me.DayNet = 0 AndAlso Me.mdecUPL = 0 AndAlso Me.mdecUPLT = 0 AndAlso Me.mdecDayUPL = 0 AndAlso Me.mdecDayUPLT = 0 Then
                    'do nothing
                Else
                    CalculateUPL(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' With the beta setting on, skew is requested exactly while the underlying is subscribed;
    ''' otherwise the flag is left as the caller passed it.
    ''' </summary>
    Private Sub moContract_ContractSkewSubscriptionNeeded(poContract As Contract, ByRef pbSubscribe As Boolean) Handles moContract.ContractSkewSubscriptionNeeded
        If Settings.IsUPLTheoBeta() Then
            pbSubscribe = mblnUnderlyingSubscribed
        End If
    End Sub

    ''' <summary>
    ''' Runs the FIFO and day calculations in that order and returns whether either changed; pass
    ''' True to suppress the UPL-only PositionUpdate event.
    ''' </summary>
    Friend Overridable Function CalculateUPL(pbSuppressEvent As Boolean) As Boolean
        Dim lbChanged As Boolean = False

        If (CalculateUPLFIFO()) Then lbChanged = True
        If (CalculateUPLDay()) Then lbChanged = True
        ' The settlement and mid-price figures are not recalculated here; this flag defers them to
        ' the next CalculateUPLAsync.
        mblnRecalculateUPLAdv = True

        If (lbChanged AndAlso Not pbSuppressEvent) Then
            RaiseEvent PositionUpdate(Me, True)
        End If
        Return lbChanged
    End Function

    ''' <summary>
    ''' Recomputes only the groups whose flag is set and clears each flag before recalculating, so a
    ''' flag set during the work is kept for the next call; it raises no event and only returns
    ''' whether values changed.
    ''' </summary>
    Friend Overridable Function CalculateUPLAsync(pbSuppressEvent As Boolean) As Boolean
        Dim lbChanged As Boolean = False

        If mblnRecalculateUPLAdv Then
            mblnRecalculateUPLAdv = False
            If (CalculateUPLAdv()) Then lbChanged = True
        End If

        ' Theo UPL flags are consumed only while the beta setting is on; otherwise they stay set.
        If (Settings.IsUPLTheoBeta()) Then

            If mblnRecalculateUPLTheo Then
                mblnRecalculateUPLTheo = False
                If (CalculateUPLTheo()) Then lbChanged = True
            End If
        End If

        Return lbChanged
    End Function


    ''' <summary>
    ''' Values the open net position against the current market: bid or offer after the account's
    ''' wide-market allowance, last trade, and settlement, each relative to AverageOpenPrice.
    ''' </summary>
    Private Function CalculateUPLFIFO() As Boolean
        Dim lbChanged As Boolean = False
        Dim ldecUPL As Decimal = 0
        Dim ldecUPLT As Decimal = 0
        Dim ldecUPLNoVol As Decimal = 0

        ' Net is signed, so one multiplication gives the right sign for both sides.
        Dim lintPosition As Integer = Me.Net

        Dim laskBid As Price? = Nothing
        Dim laskOffer As Price? = Nothing
        Dim laskTrade As Price? = Nothing
        Dim laskSettlement As Price? = Nothing
        Dim laskAveragePrice As Price? = Nothing

        ' Long positions...
        ' ...Value the Unhedged position using the bid price compensated for the wide market value at which we for the account liquidate positions at a proces between the ask and bid ( 90% wide on the bid is a value half way between the ask and the bid), 
        ' ...Value the Traded (hedged) position using the last price - this Can disappear with network delays
        ' ...Value the RAPL position using the settlement price
        If (lintPosition > 0) Then
            ' For an implied position on exchange ID SYN with implied cash UPL, that single figure
            ' is used for all three values.
            If (Me.IsImpliedUPLCash) AndAlso (moMarket.Exchange.ExchangeID = "SYN") Then
                ldecUPL = Me.ImpliedUPLCash
                ldecUPLT = Me.ImpliedUPLCash
                ldecUPLNoVol = Me.ImpliedUPLCash
            Else
                'Long positions - Sales at the wide market bids
                laskBid = moMarket.GetBidValue(Currency.FromUSD(Account.WideMarket))
                ' The wide-market allowance is held in USD and converted to the position currency
                ' before being used to pick the price.
                laskOffer = moMarket.GetOfferValue(CDbl(Currency.FromUSD(Account.WideMarket)))
                laskTrade = moMarket.TradeValue
                laskSettlement = moMarket.GetSettlement().Price

                laskAveragePrice = Me.AverageOpenPrice

                If (laskBid.HasValue) Then
                    ' Long example: average 100, bid 103, position 3; the difference of 3 is
                    ' converted to cash by ToCash and multiplied by 3.
                    ldecUPL = (laskBid.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If

                If (laskTrade.HasValue) Then
                    ldecUPLT = (laskTrade.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If

                If (laskSettlement.HasValue) Then
                    ldecUPLNoVol = (laskSettlement.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If
            End If
            'Short positions
        ElseIf (lintPosition < 0) Then
            If (Me.IsImpliedUPLCash) AndAlso (moMarket.Exchange.ExchangeID = "SYN") Then
                ldecUPL = Me.ImpliedUPLCash
                ldecUPLT = Me.ImpliedUPLCash
                ldecUPLNoVol = Me.ImpliedUPLCash
            Else
                'Short positions - Purchases at the wide market offers
                laskOffer = moMarket.GetOfferValue(CDbl(Currency.FromUSD(Account.WideMarket)))
                laskBid = moMarket.GetBidValue(Currency.FromUSD(Account.WideMarket))

                laskTrade = moMarket.TradeValue
                laskSettlement = moMarket.GetSettlement().Price

                laskAveragePrice = Me.AverageOpenPrice

                If (laskOffer.HasValue) Then
                    ' Short example: average 100, offer 98, position -2; the difference of -2
                    ' times -2 gives a gain of 4 before ToCash conversion.
                    ldecUPL = (laskOffer.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If

                If (laskTrade.HasValue) Then
                    ldecUPLT = (laskTrade.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If

                If (laskSettlement.HasValue) Then
                    ldecUPLNoVol = (laskSettlement.Value - laskAveragePrice.Value).ToCash(moMarket) * lintPosition
                End If
            End If
        End If

        ' Change is judged at the user's display precision; only such a visible change rebuilds
        ' the extremes, which also receive the settlement value and prices used.
        If (Util.IsChangedCash(CDbl(mdecUPL), CDbl(ldecUPL), moHost.UserData.PriceFormatType) OrElse
                Util.IsChangedCash(CDbl(mdecUPLT), CDbl(ldecUPLT), moHost.UserData.PriceFormatType)) Then

            moExtremes = PositionExtremes.CreateUPLExtremes(moMarket, lintPosition, ldecUPL, ldecUPLT, ldecUPLNoVol, laskBid, laskOffer, laskTrade, laskSettlement, laskAveragePrice, moExtremes)
            lbChanged = True
        End If

        ' Stored values still update on any exact difference, so small moves are kept without
        ' rebuilding extremes.
        If (Me.mdecUPL <> ldecUPL) Then
            Me.mdecUPL = ldecUPL
            Me.mdecUPLUSD = Currency.ToUSD(ldecUPL)
            lbChanged = True
        End If
        If (Me.mdecUPLT <> ldecUPLT) Then
            Me.mdecUPLT = ldecUPLT
            Me.mdecUPLTUSD = Currency.ToUSD(ldecUPLT)
            lbChanged = True
        End If
        Return lbChanged
    End Function

    ''' <summary>
    ''' Splits today's activity into a matched part, stored as day realised P&amp;L, and the open
    ''' day net valued at the wide-market bid or offer and at the last trade.
    ''' </summary>
    Private Function CalculateUPLDay() As Boolean
        Dim lbChanged As Boolean = False
        Dim ldecUPL As Decimal = 0
        Dim ldecUPLT As Decimal = 0
        Dim ldecNoVol As Decimal = 0

        Dim lintPosition As Integer = Me.DayNet

        ' Matched day volume is the smaller of day buys and sells: buys of 3 averaging 100 and
        ' sells of 2 averaging 102 give a difference of 2 times 2; with no fills on one side the
        ' minimum is zero.
        ldecUPL = ((Me.DayAverageShortPrice.GetValueOrDefault - Me.DayAverageLongPrice.GetValueOrDefault).ToCash(moMarket) * Math.Min(Me.DayBuys, Me.DaySells))

        ' Despite their names, ldecUPLT holds the bid/offer value stored as mdecDayUPL and
        ' ldecNoVol the last-trade value stored as mdecDayUPLT.
        If (lintPosition > 0) Then
            'Long positions - Sales at the wide market bids
            Dim laskBid As Price? = moMarket.GetBidValue(Currency.FromUSD(Account.WideMarket))
            Dim laskTrade As Price? = moMarket.TradeValue

            If (laskBid.HasValue) Then
                ldecUPLT = (laskBid.Value - Me.DayAverageLongPrice.Value).ToCash(moMarket) * lintPosition
            End If

            If (laskTrade.HasValue) Then
                ldecNoVol = (laskTrade.Value - Me.DayAverageLongPrice.Value).ToCash(moMarket) * lintPosition
            End If

        ElseIf (lintPosition < 0) Then
            'Short positions - Purchases at the wide market offers
            Dim laskOffer As Price? = moMarket.GetOfferValue(CDbl(Currency.FromUSD(Account.WideMarket)))
            Dim laskTrade As Price? = moMarket.TradeValue

            If (laskOffer.HasValue) Then
                ldecUPLT = (laskOffer.Value - Me.DayAverageShortPrice.Value).ToCash(moMarket) * lintPosition
            End If

            If (laskTrade.HasValue) Then
                ldecNoVol = (laskTrade.Value - Me.DayAverageShortPrice.Value).ToCash(moMarket) * lintPosition
            End If
        End If

        ' Each of the three day values is stored, and its USD copy refreshed, only when it differs
        ' from the previous one.
        If (Util.IsChangedCash(CDbl(mdecDayRPL), CDbl(ldecUPL), moHost.UserData.PriceFormatType) OrElse
                Util.IsChangedCash(CDbl(mdecDayUPL), CDbl(ldecUPLT), moHost.UserData.PriceFormatType) OrElse
                Util.IsChangedCash(CDbl(mdecDayUPLT), CDbl(ldecNoVol), moHost.UserData.PriceFormatType)) Then
            lbChanged = True
        End If

        If (mdecDayRPL <> ldecUPL) Then
            mdecDayRPL = ldecUPL
            mdecDayRPLUSD = Currency.ToUSD(ldecUPL)
            lbChanged = True
        End If
        If (mdecDayUPL <> ldecUPLT) Then
            mdecDayUPL = ldecUPLT
            mdecDayUPLUSD = Currency.ToUSD(ldecUPLT)
            lbChanged = True
        End If
        If (mdecDayUPLT <> ldecNoVol) Then
            mdecDayUPLT = ldecNoVol
            mdecDayUPLTUSD = Currency.ToUSD(ldecNoVol)
            lbChanged = True
        End If

        Return lbChanged
    End Function

    ''' <summary>
    ''' Splits UPL into the overnight holding and today's net, each valued once against settlement
    ''' and once against the market mid price.
    ''' </summary>
    Private Function CalculateUPLAdv() As Boolean
        Dim lbChanged As Boolean = False

        Dim ldecUPLPrevDayHeldSettleSettle As Decimal = 0.0D
        Dim ldecUPLCurDayHeldSettle As Decimal = 0.0D
        Dim ldecUPLPrevDayMidPrice As Decimal = 0.0D
        Dim ldecUPLCurDayMidPrice As Decimal = 0.0D

        ' ADV UPL
        Dim loMarketSet As MarketSettlement = moMarket.GetSettlement()

        ' Without a settlement record every value stays zero and is still stored, which clears
        ' earlier figures.
        If Not loMarketSet Is Nothing Then
            ' Price is treated as the previous settlement and HeldPrice as the current one;
            ' missing values fall back to the Price default.
            Dim laskPrevSettlement As Price = loMarketSet.Price.GetValueOrDefault()
            Dim laskCurSettlement As Price = loMarketSet.HeldPrice.GetValueOrDefault()

            Dim loDepth As MarketDepth = Me.Market.GetDepth()
            ' Mid uses the best bid and offer including matching implied prices; if either side is
            ' missing it falls back to the held settlement.
            Dim laskBid As Price? = loDepth.BestBidWithMatchingImplied.Price
            Dim laskOffer As Price? = loDepth.BestOfferWithMatchingImplied.Price
            Dim laskMid As Price? = Nothing

            If laskBid IsNot Nothing AndAlso laskOffer IsNot Nothing Then
                laskMid = Price.Midpoint(laskBid, laskOffer)
            Else
                laskMid = loMarketSet.HeldPrice
            End If

            ' UPL is ALWAYS calculated as BALANCE LONGS - BALANCE SHORTS ...
            ' ... ALWAYS
            Dim laskPrevDayTheo As Price = Price.Zero
            Dim laskCurDayTheo As Price = Price.Zero
            Dim laskPrevDayPrice As Price = Price.Zero
            Dim laskCurDayPrice As Price = Price.Zero

            ' The overnight part needs an average overnight price, a non-zero overnight position
            ' and a previous settlement.
            If (Display.AverageOvernightPrice.HasValue AndAlso Me.OvernightPosition <> 0) AndAlso loMarketSet.Price.HasValue Then
                If loMarketSet.HeldPrice.HasValue Then
                    ' Overnight position 2, previous settlement 100 and held settlement 101 give 1
                    ' times 2 before conversion to cash.
                    laskPrevDayTheo = (laskCurSettlement - laskPrevSettlement) * Me.OvernightPosition
                    ldecUPLPrevDayHeldSettleSettle = laskPrevDayTheo.ToCash(moMarket)
                End If

                If laskMid.HasValue Then
                    ' The mid-price figure compares the mid with the average overnight price
                    ' rather than with the previous settlement.
                    laskPrevDayPrice = ((laskMid.Value - Display.AverageOvernightPrice.Value) * Me.OvernightPosition)
                    ldecUPLPrevDayMidPrice = laskPrevDayPrice.ToCash(moMarket)
                End If
            End If


            ' Today's part uses the average day price and DayNet, so it is zero when there is no
            ' day net position.
            If Display.AverageDayPrice.HasValue AndAlso Me.DayNet <> 0 Then
                If loMarketSet.HeldPrice.HasValue Then
                    laskCurDayTheo = (laskCurSettlement - Display.AverageDayPrice.Value) * Me.DayNet
                    ldecUPLCurDayHeldSettle = laskCurDayTheo.ToCash(moMarket)
                End If

                If laskMid.HasValue Then
                    laskCurDayPrice = ((laskMid.Value - Display.AverageDayPrice.Value) * Me.DayNet)
                    ldecUPLCurDayMidPrice = laskCurDayPrice.ToCash(moMarket)
                End If
            End If

        End If

        ' Change is judged at display precision against the stored nullable values, but all four
        ' new values are stored regardless.
        If (
        Util.IsChangedCash(CType(Me.mdecUPLPrevDayHeldSettleSettle, Double?), CDbl(ldecUPLPrevDayHeldSettleSettle), moHost.UserData.PriceFormatType) OrElse
        Util.IsChangedCash(CType(Me.mdecUPLCurDayHeldSettle, Double?), CDbl(ldecUPLCurDayHeldSettle), moHost.UserData.PriceFormatType) OrElse
        Util.IsChangedCash(CType(Me.mdecUPLPrevDayMidPrice, Double?), CDbl(ldecUPLPrevDayMidPrice), moHost.UserData.PriceFormatType) OrElse
        Util.IsChangedCash(CType(Me.mdecUPLCurDayMidPrice, Double?), CDbl(ldecUPLCurDayMidPrice), moHost.UserData.PriceFormatType)
            ) Then
            lbChanged = True
        End If

        Me.mdecUPLPrevDayHeldSettleSettle = ldecUPLPrevDayHeldSettleSettle
        Me.mdecUPLCurDayHeldSettle = ldecUPLCurDayHeldSettle
        Me.mdecUPLPrevDayMidPrice = ldecUPLPrevDayMidPrice
        Me.mdecUPLCurDayMidPrice = ldecUPLCurDayMidPrice

        Return lbChanged
    End Function

    ''' <summary>
    ''' Only the InRoleANTS1 role computes anything; for others the stored theo values are left as
    ''' they are and False is returned.
    ''' </summary>
    Private Function CalculateUPLTheo() As Boolean
        Dim lbChanged As Boolean = False

        If Me.Host.UserData.InRoleANTS1 Then
            Dim ldecUPLPrevDayTheo As Decimal = 0.0D
            Dim ldecUPLCurDayTheo As Decimal = 0.0D

            ' Options are valued from a pricing model; other markets use the market mid as their
            ' theo.
            If Me.Market.IsOption Then
                Dim oSeries As ModelSeriesBase = Me.Market.Contract.AutoSeries
                If oSeries IsNot Nothing Then
                    Dim oProfile As VolatilityProfileBase = Nothing
                    ' A volatility profile for the option's expiry must exist in the contract's
                    ' automatic series; without it both values remain zero.
                    If oSeries.TryGetProfile(Me.Market.ExpiryDate, oProfile) Then

                        ' The at-the-money level comes from the underlying, or the market itself,
                        ' using settlement prices.
                        Dim dblAtTheMoney As Double? = OptionsCalc.GetAtTheMoneyCash(Me.Market.GetUnderlyingOrSelf, FuturesPriceCalculationType.Settlement, FuturesPriceCalculationScopeType.Auto)
                        If dblAtTheMoney.HasValue AndAlso Me.Market.StrikePrice.HasValue Then

                            Dim decStrike As Decimal = Price.ToCash(Me.Market, Me.Market.StrikePrice.Value)
                            ' Volatility is read at the strike, converted to cash, relative to the
                            ' at-the-money level, then fed with it to the model.
                            Dim dblVol As Double = oProfile.VolCalc.GetVolatility(CDbl(decStrike), dblAtTheMoney)
                            Dim dblTheo As Double? = oProfile.Model.GetValue(OptionsMath.Util.ModelOutputType.Theo, Me.Market.CallPut, dblAtTheMoney, CDbl(decStrike), dblVol, False)

                            If dblTheo.HasValue Then
                                If Display.AverageOvernightPrice.HasValue AndAlso Me.OvernightPosition <> 0 Then
                                    ' The model result is already a cash value, so the average
                                    ' price is converted to cash before subtracting and
                                    ' multiplying by the position.
                                    ldecUPLPrevDayTheo = CDec((dblTheo.Value - CDbl(Display.AverageOvernightPrice.Value.ToCash(Me.Market))) * Me.OvernightPosition)
                                End If

                                If Display.AverageDayPrice.HasValue AndAlso Me.DayNet <> 0 Then
                                    ldecUPLCurDayTheo = CDec((dblTheo.Value - CDbl(Display.AverageDayPrice.Value.ToCash(Me.Market))) * Me.DayNet)
                                End If

                            End If
                        End If
                    End If
                End If
            Else
                ' Futures/notionals
                Dim loDepth As MarketDepth = Me.Market.GetDepth()
                ' Same mid rule as CalculateUPLAdv: best bid and offer with implied prices, else
                ' the held settlement.
                Dim laskBid As Price? = loDepth.BestBidWithMatchingImplied.Price
                Dim laskOffer As Price? = loDepth.BestOfferWithMatchingImplied.Price
                Dim laskMid As Price? = Nothing

                If laskBid IsNot Nothing AndAlso laskOffer IsNot Nothing Then
                    laskMid = Price.Midpoint(laskBid, laskOffer)
                Else
                    laskMid = moMarket.GetSettlement().HeldPrice
                End If

                Dim laskPrevDayTheo As Price = Price.Zero
                Dim laskCurDayTheo As Price = Price.Zero

                If Display.AverageOvernightPrice.HasValue AndAlso Me.OvernightPosition <> 0 Then
                    If laskMid.HasValue Then
                        laskPrevDayTheo = (laskMid.Value - Display.AverageOvernightPrice.Value) * Me.OvernightPosition
                        ldecUPLPrevDayTheo = laskPrevDayTheo.ToCash(moMarket)
                    End If
                End If

                If Display.AverageDayPrice.HasValue AndAlso Me.DayNet <> 0 Then
                    If laskMid.HasValue Then
                        laskCurDayTheo = (laskMid.Value - Display.AverageDayPrice.Value) * Me.DayNet
                        ldecUPLCurDayTheo = laskCurDayTheo.ToCash(moMarket)
                    End If
                End If

            End If

            ' Change is judged at display precision; both new values are stored whether or not
            ' they changed.
            If (Util.IsChangedCash(CType(Me.mdecUPLPrevDayTheo, Double?), CDbl(ldecUPLPrevDayTheo), moHost.UserData.PriceFormatType) OrElse
                    Util.IsChangedCash(CType(Me.mdecUPLCurDayTheo, Double?), CDbl(ldecUPLCurDayTheo), moHost.UserData.PriceFormatType)) Then
                lbChanged = True
            End If

            Me.mdecUPLPrevDayTheo = ldecUPLPrevDayTheo
            Me.mdecUPLCurDayTheo = ldecUPLCurDayTheo
        End If

        Return lbChanged

    End Function
End Class
