''' <summary>
''' Combines the positions that each member account of an account group holds in one market into a
''' single aggregate position. Init and AddPosition collect member positions into a hash keyed by
''' account ID, copy their orders into the group's own order list and subscribe to their events. Any
''' member update re-sums every total through UpdateGroup and re-raises the event, so the group's
''' figures always come from a fresh pass over all members rather than from incremental deltas.
''' Order events are forwarded so listeners on the group see member order activity as if it were the
''' group's own.
''' </summary>
Public Class PositionGroup
    Inherits Position

    ''' <summary>
    ''' Kept separately from the base so Init can take the host's write lock.
    ''' </summary>
    Dim moHost As Host
    ''' <summary>
    ''' Member positions keyed by AccountID; the only source of truth for UpdateGroup, Item, Count
    ''' and enumeration.
    ''' </summary>
    Dim moHash As Hashtable

    ''' <summary>
    ''' The fields from here to miOvernightPosition are cached sums or derived values, overwritten
    ''' together on every UpdateGroup pass; the overriding properties below just return them.
    ''' </summary>
    Dim miBuys As Integer
    Dim miSells As Integer
    Dim miDayBuys As Integer
    Dim miDaySells As Integer
    Dim miWorkingBuys As Integer
    Dim miWorkingSells As Integer
    Dim mdecRPL As Decimal
    Dim mdecOvernightUPL As Decimal
    Dim mdecMargin As Decimal
    Dim mdecAutoLiqAlertingMargin As Decimal
    Dim mdecPrevMargin As Decimal
    Dim mdecMP As Decimal
    Dim mdecPremium As Decimal
    ''' <summary>
    ''' Set only when every non-flat member is on the same side, otherwise Nothing (see
    ''' UpdateGroup).
    ''' </summary>
    Dim moAverageOpenPrice As Nullable(Of Price)
    Dim moTotalBuyFillPrice As Nullable(Of Price)
    Dim moTotalSellFillPrice As Nullable(Of Price)
    Dim moDayTotalBuyFillPrice As Nullable(Of Price)
    Dim moDayTotalSellFillPrice As Nullable(Of Price)
    Dim mdecFeesAndCommissions As Decimal
    Dim mdTradeDate As Date
    Dim miOvernightPosition As Integer

    Public Overrides ReadOnly Property AverageOpenPrice As Price?
        Get
            Return moAverageOpenPrice
        End Get
    End Property

    Public Overrides ReadOnly Property TotalBuyFillPrice As Price?
        Get
            Return moTotalBuyFillPrice
        End Get
    End Property

    Public Overrides ReadOnly Property TotalSellFillPrice As Price?
        Get
            Return moTotalSellFillPrice
        End Get
    End Property

    Public Overrides ReadOnly Property DayTotalBuyFillPrice As Price?
        Get
            Return moDayTotalBuyFillPrice
        End Get
    End Property

    Public Overrides ReadOnly Property DayTotalSellFillPrice As Price?
        Get
            Return moDayTotalSellFillPrice
        End Get
    End Property

    ''' <summary>
    ''' The group keeps no combined open-price, open-volume or overnight-price figure, so these
    ''' report Nothing or zero rather than a sum.
    ''' </summary>
    Public Overrides ReadOnly Property TotalOpenPrice As Price?
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property TotalOpenVolume As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property TotalOvernightPrice As Price?
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property Buys As Integer
        Get
            Return miBuys
        End Get
    End Property

    Public Overrides ReadOnly Property DayBuys As Integer
        Get
            Return miDayBuys
        End Get
    End Property

    Public Overrides ReadOnly Property Margin As Decimal
        Get
            Return mdecMargin
        End Get
    End Property

    Public Overrides ReadOnly Property AutoLiqAlertingMargin As Decimal
        Get
            Return mdecAutoLiqAlertingMargin
        End Get
    End Property

    Public Overrides ReadOnly Property PrevMargin As Decimal
        Get
            Return mdecPrevMargin
        End Get
    End Property

    Public Overrides ReadOnly Property MP As Decimal
        Get
            Return mdecMP
        End Get
    End Property

    Public Overrides ReadOnly Property Premium As Decimal
        Get
            Return mdecPremium
        End Get
    End Property

    Public Overrides ReadOnly Property OvernightUPL As Decimal
        Get
            Return mdecOvernightUPL
        End Get
    End Property

    Public Overrides ReadOnly Property RPL As Decimal
        Get
            Return mdecRPL
        End Get
    End Property

    Public Overrides ReadOnly Property Sells As Integer
        Get
            Return miSells
        End Get
    End Property

    Public Overrides ReadOnly Property DaySells As Integer
        Get
            Return miDaySells
        End Get
    End Property

    Public Overrides ReadOnly Property WorkingBuys As Integer
        Get
            Return miWorkingBuys
        End Get
    End Property

    Public Overrides ReadOnly Property WorkingSells As Integer
        Get
            Return miWorkingSells
        End Get
    End Property

    Public Overrides ReadOnly Property FeesAndCommissions As Decimal
        Get
            Return mdecFeesAndCommissions
        End Get
    End Property

    Public Overrides ReadOnly Property TradeDate As Date
        Get
            Return mdTradeDate
        End Get
    End Property

    ''' <summary>
    ''' No group-level risk status is computed; callers get Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property RiskStatus As ContractRiskStatus
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property OvernightPosition As Integer
        Get
            Return miOvernightPosition
        End Get
    End Property

    Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market)
        MyBase.New(poHost, poAccount, poMarket, False)
        moHash = New Hashtable
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Hashtable's indexer yields Nothing for an account ID that is not a member, so callers should
    ''' check Contains first if they need to tell the two apart.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal AccountID As String) As Position
        Get
            Return moHash(AccountID)
        End Get
    End Property

    ''' <summary>
    ''' Handlers are detached before the hash is emptied so a later Init, which re-attaches them,
    ''' does not leave members firing twice into this group. The cached totals are not reset here;
    ''' the UpdateGroup call that follows in Init overwrites them.
    ''' </summary>
    Private Sub Clear()
        For Each loPos As Position In moHash.Values
            RemoveHandlers(loPos)
        Next
        moHash.Clear()
        Me.Orders.Clear()
    End Sub

    Public Function Contains(ByVal AccountID As String) As Boolean
        Return moHash.Contains(AccountID)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the member Position objects, not the account ID keys.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return moHash.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Hashtable.Clone is shallow: the copy holds the same Position objects, so callers can iterate
    ''' it while members are added or removed.
    ''' </summary>
    Public Function Clone() As Hashtable
        Return moHash.Clone
    End Function

    Private Sub AddHandlers(ByVal poPosition As Position)
        AddHandler poPosition.PositionComplete, AddressOf PositionCompleteHandler
        AddHandler poPosition.PositionUpdate, AddressOf PositionUpdateHandler
        AddHandler poPosition.OrderAdded, AddressOf OrderAddedHandler
        AddHandler poPosition.OrderUpdate, AddressOf OrderUpdateHandler
        AddHandler poPosition.OrderRemoved, AddressOf OrderRemovedHandler
    End Sub

    Private Sub RemoveHandlers(ByVal poPosition As Position)
        RemoveHandler poPosition.PositionComplete, AddressOf PositionCompleteHandler
        RemoveHandler poPosition.PositionUpdate, AddressOf PositionUpdateHandler
        RemoveHandler poPosition.OrderAdded, AddressOf OrderAddedHandler
        RemoveHandler poPosition.OrderUpdate, AddressOf OrderUpdateHandler
        RemoveHandler poPosition.OrderRemoved, AddressOf OrderRemovedHandler
    End Sub

    ''' <summary>
    ''' Rebuilds the group from scratch under the host write lock, released in Finally even if a
    ''' member throws. The member list is cloned so it can be walked safely. A member with no
    ''' position in this market is skipped. PositionComplete is raised only if every included member
    ''' is complete; with no members at all lbComplete stays True and the event still fires.
    ''' </summary>
    Public Overrides Sub Init()
        moHost.EnterWriteLock("PositionGroup::Init", -1)
        Try
            Clear()
            Dim lbComplete As Boolean = True
            For Each loMember As GroupMember In CType(Me.Account, AccountGroup).GroupMembers.Clone
                If loMember.Account.Positions.Contains(Me.Market.MarketID) Then
                    Dim loPos As Position = loMember.Account.Positions(Me.Market)
                    If Not loPos.Complete Then lbComplete = False
                    ' Orders are copied from a clone of the member's list so the member can change
                    ' its own list during the loop.
                    For Each loOrder As Order In loPos.Orders.Clone.Values
                        Me.Orders.Add(loOrder)
                    Next
                    moHash.Add(loMember.Account.AccountID, loPos)
                    AddHandlers(loPos)
                End If
            Next
            UpdateGroup()
            If lbComplete Then RaisePositionComplete()
        Finally
            moHost.ExitLock("PositionGroup::Init")
        End Try
    End Sub

    ''' <summary>
    ''' A second position for an account already in the group is ignored, so neither orders nor
    ''' handlers are duplicated. After adding, totals are recomputed and completeness is rechecked
    ''' across all members, not just the new one.
    ''' </summary>
    Friend Sub AddPosition(ByVal poPosition As Position)
        If Not Contains(poPosition.Account.AccountID) Then
            For Each loOrder As Order In poPosition.Orders.Clone.Values
                Me.Orders.Add(loOrder)
            Next
            moHash.Add(poPosition.Account.AccountID, poPosition)
            AddHandlers(poPosition)
            UpdateGroup()
            If AllPositionsComplete() Then RaisePositionComplete()
        End If
    End Sub

    ''' <summary>
    ''' Group UPL is not calculated here; it comes from summing member UPLs in UpdateGroup.
    ''' </summary>
    Friend Overrides Function CalculateUPL(ByVal pbSuppressEvent As Boolean) As Boolean
        ' don't do anything
    End Function

    ''' <summary>
    ''' Recomputes every cached total from the members in one pass into locals, then assigns the
    ''' fields. Iterating a clone of the hash keeps the loop valid if a member is added meanwhile.
    ''' </summary>
    Private Sub UpdateGroup()
        Dim liBuys As Integer = 0
        Dim liSells As Integer = 0
        Dim liDayBuys As Integer = 0
        Dim liDaySells As Integer = 0
        Dim liWorkingBuys As Integer = 0
        Dim liWorkingSells As Integer = 0
        Dim ldecUPL As Decimal = 0
        Dim ldecUPLT As Decimal = 0
        Dim ldecRPL As Decimal = 0
        Dim ldecDayUPL As Decimal = 0
        Dim ldecDayUPLT As Decimal = 0
        Dim ldecDayRPL As Decimal = 0
        Dim ldecOvernightUPL As Decimal = 0
        Dim ldecMargin As Decimal = 0
        Dim ldecAutoLiqAlertingMargin As Decimal = 0
        Dim ldecPrevMargin As Decimal = 0
        Dim ldecMP As Decimal = 0
        Dim ldecPremium As Decimal = 0
        Dim ldecFeesAndCommissions As Decimal = 0
        ' Starting from the contract's trade date, the Math.Min below keeps the earliest date
        ' across contract and members.
        Dim ldTradeDate As Date = Me.Market.Contract.GetTradeDate
        Dim loTotalBuyFillPrice As New Price(0)
        Dim loTotalSellFillPrice As New Price(0)
        Dim loDayTotalBuyFillPrice As New Price(0)
        Dim loDayTotalSellFillPrice As New Price(0)
        Dim loTotalOpenPrice As New Price(0)
        Dim liTotalOpen As Integer = 0
        Dim lbAverageOK As Boolean = True
        Dim loAveragePosType As BuySell = Nothing
        Dim liOvernightPosition As Integer = 0

        For Each loPos As Position In moHash.Clone.Values
            liBuys += loPos.Buys
            liSells += loPos.Sells
            liDayBuys += loPos.DayBuys
            liDaySells += loPos.DaySells
            liWorkingBuys += loPos.WorkingBuys
            liWorkingSells += loPos.WorkingSells
            ldecUPL += loPos.UPL
            ldecUPLT += loPos.UPLTrade
            ldecRPL += loPos.RPL
            ldecDayUPL += loPos.DayUPL
            ldecDayUPLT += loPos.DayUPLTrade
            ldecDayRPL += loPos.DayRPL
            ldecOvernightUPL += loPos.OvernightUPL
            ldecMargin += loPos.Margin
            ldecAutoLiqAlertingMargin += loPos.AutoLiqAlertingMargin
            ldecPrevMargin += loPos.PrevMargin
            ldecMP += loPos.MP
            ldecPremium += loPos.Premium
            ldecFeesAndCommissions += loPos.FeesAndCommissions
            ldTradeDate = New Date(Math.Min(ldTradeDate.Ticks, loPos.TradeDate.Ticks))
            liOvernightPosition += loPos.OvernightPosition
            ' A member with no fill price contributes the default Price, so it does not break the
            ' sum.
            loTotalBuyFillPrice += loPos.TotalBuyFillPrice.GetValueOrDefault
            loTotalSellFillPrice += loPos.TotalSellFillPrice.GetValueOrDefault
            loDayTotalBuyFillPrice += loPos.DayTotalBuyFillPrice.GetValueOrDefault
            loDayTotalSellFillPrice += loPos.DayTotalSellFillPrice.GetValueOrDefault
            ' Flat members (Net = 0) still count toward every sum above; Continue For only leaves
            ' them out of the average open price.
            Dim loPosType As BuySell = Nothing
            If loPos.Net > 0 Then
                loPosType = BuySell.Buy
            ElseIf loPos.Net < 0 Then
                loPosType = BuySell.Sell
            Else
                Continue For
            End If

            ' The first non-flat member sets the group's side. Later members on that side add
            ' volume-weighted prices; one on the opposite side clears lbAverageOK. Example: A long
            ' 2 at 100 and B long 3 at 110 give 200 + 330 = 530 over 5 lots, so the average is
            ' 106. If B were short 3 instead, the average becomes Nothing.
            If loAveragePosType = Nothing OrElse loAveragePosType = loPosType Then
                loAveragePosType = loPosType
                loTotalOpenPrice += loPos.AverageOpenPrice.GetValueOrDefault * Math.Abs(loPos.Net)
                liTotalOpen += Math.Abs(loPos.Net)
            Else
                lbAverageOK = False
            End If
        Next

        miBuys = liBuys
        miSells = liSells
        miDayBuys = liDayBuys
        miDaySells = liDaySells
        miWorkingBuys = liWorkingBuys
        miWorkingSells = liWorkingSells
        ' These inherited UPL fields are stored both raw and as USD copies converted through
        ' Currency.ToUSD.
        mdecUPL = ldecUPL
        mdecUPLUSD = Currency.ToUSD(ldecUPL)
        mdecUPLT = ldecUPLT
        mdecUPLTUSD = Currency.ToUSD(ldecUPLT)
        mdecRPL = ldecRPL
        mdecDayUPL = ldecDayUPL
        mdecDayUPLUSD = Currency.ToUSD(ldecDayUPL)
        mdecDayUPLT = ldecDayUPLT
        mdecDayUPLTUSD = Currency.ToUSD(ldecDayUPLT)
        mdecDayRPL = ldecDayRPL
        mdecOvernightUPL = ldecOvernightUPL
        mdecMargin = ldecMargin
        mdecAutoLiqAlertingMargin = ldecAutoLiqAlertingMargin
        mdecPrevMargin = ldecPrevMargin
        mdecMP = ldecMP
        mdecPremium = ldecPremium
        mdecFeesAndCommissions = ldecFeesAndCommissions
        mdTradeDate = ldTradeDate
        miOvernightPosition = liOvernightPosition

        ' With no open lots, or with members on opposite sides, there is no meaningful average, so
        ' Nothing is stored instead of dividing.
        If lbAverageOK AndAlso liTotalOpen > 0 Then
            moAverageOpenPrice = loTotalOpenPrice / liTotalOpen
        Else
            moAverageOpenPrice = Nothing
        End If
        moTotalBuyFillPrice = loTotalBuyFillPrice
        moTotalSellFillPrice = loTotalSellFillPrice
        moDayTotalBuyFillPrice = loDayTotalBuyFillPrice
        moDayTotalSellFillPrice = loDayTotalSellFillPrice

    End Sub

    ''' <summary>
    ''' Returns True for an empty group.
    ''' </summary>
    Private Function AllPositionsComplete() As Boolean
        For Each loPos As Position In moHash.Values
            If Not loPos.Complete Then Return False
        Next
        Return True
    End Function

    Private Sub PositionCompleteHandler(ByVal poPosition As Position)
        If AllPositionsComplete() Then
            ' Once the last member reports complete, the group is rebuilt from scratch, picking up
            ' orders and sums afresh. Init raises PositionComplete once every member is complete.
            Init()
        End If
    End Sub

    ''' <summary>
    ''' Any member change, even a UPL-only one, triggers a full re-sum before the group raises its
    ''' own update, so listeners always read totals consistent with all members.
    ''' </summary>
    Private Sub PositionUpdateHandler(ByVal poPosition As Position, ByVal pbUPLOnly As Boolean)
        UpdateGroup()
        RaisePositionUpdate()
    End Sub

    ''' <summary>
    ''' Orders are added to the group list and announced first. Then every trade and trade leg
    ''' already on those orders is re-raised as a fill, so group listeners see fills that happened
    ''' before the orders reached the group.
    ''' </summary>
    Private Sub OrderAddedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        For Each loOrder As Order In poOrders
            Me.Orders.Add(loOrder)
        Next
        RaiseOrderAdded(poOrders)
        For Each loOrder As Order In poOrders
            For Each loTrade As Trade In loOrder.Trades.Trades
                RaiseOrderFill(loOrder, loTrade)
            Next
            For Each loLeg As TradeLeg In loOrder.Trades.TradeLegs
                RaiseOrderFillLeg(loOrder, loLeg)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Passes the member's update list through unchanged; the group's order list needs no change
    ''' because it holds the same order objects.
    ''' </summary>
    Private Sub OrderUpdateHandler(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
        RaiseOrderUpdate(e.UpdateList)
    End Sub

    ''' <summary>
    ''' Removes the orders from the group's list before announcing the removal, so listeners
    ''' reacting to the event see the list already updated.
    ''' </summary>
    Private Sub OrderRemovedHandler(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        For Each loOrder As Order In poOrders
            Me.Orders.Remove(loOrder, True)
        Next
        RaiseOrderRemoved(poOrders)
    End Sub

    ''' <summary>
    ''' Relays fills and fill legs as the group's own events.
    ''' </summary>
    Private Sub moOrders_OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)
        RaiseOrderFill(poOrder, poTrade)
    End Sub

    Private Sub moOrders_OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        RaiseOrderFillLeg(poOrder, poTradeLeg)
    End Sub

    ''' <summary>
    ''' Submission and Revision return group-specific variants bound to this group rather than to a
    ''' single member position.
    ''' </summary>
    Public Overrides Function Submission() As PositionSubmission
        Return New PositionSubmissionGroup(Me.Host, Me)
    End Function

    Public Overrides Function Revision() As PositionRevision
        Return New PositionRevisionGroup(Me.Host, Me)
    End Function

End Class
