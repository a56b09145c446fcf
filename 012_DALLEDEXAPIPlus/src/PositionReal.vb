' PositionReal reports one account's position in one market. Some figures are read straight from
' the latest position message, and others come from an implementation object that is built lazily
' and chosen by the market's strategy type, the account mode, multi-leg limit support and a host
' setting. It also applies incoming order update, day change, performance and history messages to
' the position's order list and raises the matching events. PositionRevision collects revise
' actions, and its subclasses turn them into revise, pull or status requests: the group form
' passes them to an OrderRevise object, while the real form batches them per executing login.
' PositionSubmission holds submit actions and the orders a subclass reports as submitted.
Imports DALLEDEX.Messages

Public Class PositionReal
       Inherits Position

       ''' <summary>
       ''' Starts as an empty message, so every property backed by it returns that message's
       ''' defaults until ProcessPosition replaces it with a server message.
       ''' </summary>
       Private moMessage As New MsgAccountPosition2
       ''' <summary>
       ''' Built by Init and rebuilt whenever NeedsInit finds it missing or of the wrong kind for
       ''' the current market, account mode and settings.
       ''' </summary>
       Private moPositionImpl As IPositionImpl = Nothing


       ''' <summary>
       ''' Passes True for the base class's UPL flag; the second constructor lets the caller choose
       ''' it.
       ''' </summary>
       Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market)

           MyBase.New(poHost, poAccount, poMarket, True)

       End Sub
       Friend Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market, ByVal pbCalcUPL As Boolean)

           MyBase.New(poHost, poAccount, poMarket, pbCalcUPL)

       End Sub
       Public ReadOnly Property Message() As MsgAccountPosition2
           Get
               Return moMessage
           End Get
       End Property
       ''' <summary>
       ''' The properties that check NeedsInit first delegate to the implementation object, so the
       ''' first read, or a read after the market or setting has changed, builds a fresh
       ''' implementation before answering.
       ''' </summary>
       Public Overrides ReadOnly Property AverageOpenPrice() As Price?
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.AverageOpenPrice
           End Get
       End Property
       Public Overrides ReadOnly Property Buys() As Integer
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.Buys
           End Get
       End Property
       Public Overrides ReadOnly Property DayBuys() As Integer
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.DayBuys
           End Get
       End Property
       ''' <summary>
       ''' This property and the others that read moMessage without calling Init are taken directly
       ''' from the most recent position message and are unaffected by the implementation choice.
       ''' </summary>
       Public Overrides ReadOnly Property FeesAndCommissions() As Decimal
           Get
               Return moMessage.FeesAndCommissions
           End Get
       End Property
       Public Overrides ReadOnly Property Margin() As Decimal
           Get
               Return moMessage.Margin
           End Get
       End Property
       Public Overrides ReadOnly Property AutoLiqAlertingMargin() As Decimal
           Get
               Return moMessage.T500AlertingMargin
           End Get
       End Property
       Public Overrides ReadOnly Property PrevMargin() As Decimal
           Get
               Return moMessage.PrevMargin
           End Get
       End Property
       Public Overrides ReadOnly Property MP() As Decimal
           Get
               Return moMessage.MP
           End Get
       End Property
       Public Overrides ReadOnly Property OvernightUPL() As Decimal
           Get
               Return moMessage.OvernightUPL
           End Get
       End Property
       Public Overrides ReadOnly Property Premium() As Decimal
           Get
               Return moMessage.Premium
           End Get
       End Property
       Public Overrides ReadOnly Property RPL() As Decimal
           Get
               Return moMessage.RPL
           End Get
       End Property
       Public Overrides ReadOnly Property Sells() As Integer
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.Sells
           End Get
       End Property
       Public Overrides ReadOnly Property DaySells() As Integer
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.DaySells
           End Get
       End Property
       Public Overrides ReadOnly Property TotalBuyFillPrice() As Price?
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.TotalBuyFillPrice
           End Get
       End Property
       ''' <summary>
       ''' Unlike its neighbours, this value is computed by the message using this position's Market
       ''' rather than stored as a plain field.
       ''' </summary>
       Public Overrides ReadOnly Property TotalOpenPrice() As Price?
           Get
               Return moMessage.TotalOpenPrice(Market)
           End Get
       End Property
       Public Overrides ReadOnly Property TotalOpenVolume() As Integer
           Get
               Return moMessage.TotalOpenVolume
           End Get
       End Property
       Public Overrides ReadOnly Property TotalOvernightPrice() As Price?
           Get
               Return moMessage.TotalOvernightPrice
           End Get
       End Property
       Public Overrides ReadOnly Property OvernightPosition() As Integer
           Get
               Return moMessage.OvernightPosition
           End Get
       End Property
       Public Overrides ReadOnly Property TotalSellFillPrice() As Price?
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.TotalSellFillPrice
           End Get
       End Property
       Public Overrides ReadOnly Property DayTotalBuyFillPrice() As Price?
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.DayTotalBuyFillPrice
           End Get
       End Property
       Public Overrides ReadOnly Property DayTotalSellFillPrice() As Price?
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.DayTotalSellFillPrice
           End Get
       End Property
       Public Overrides ReadOnly Property TradeDate() As Date
           Get
               Return moMessage.TradeDate
           End Get
       End Property
       Public Overrides ReadOnly Property RiskStatus() As ContractRiskStatus
           Get
               Return moMessage.RiskStatus
           End Get
       End Property
       Public Overrides ReadOnly Property WorkingBuys() As Integer
           Get
               Return moMessage.WorkingBuys
           End Get
       End Property
       Public Overrides ReadOnly Property WorkingSells() As Integer
           Get
               Return moMessage.WorkingSells
           End Get
       End Property
       Public Overrides ReadOnly Property IsImplied() As Boolean
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.IsImplied
           End Get
       End Property
       Public Overrides ReadOnly Property ImpliedBalanced() As Boolean
           Get
               If NeedsInit Then Init()
               Return moPositionImpl.ImpliedBalanced
           End Get
       End Property
       ''' <summary>
       ''' Asks the implementation whether a UPL calculation applies; if it does, the base class
       ''' does the work and gives the result, otherwise this returns False without calling the
       ''' base.
       ''' </summary>
       Friend Overrides Function CalculateUPL(ByVal pbSuppressEvent As Boolean) As Boolean
           If NeedsInit Then Init()
           If moPositionImpl.CalculateUPL Then
               Return MyBase.CalculateUPL(pbSuppressEvent)
           End If
           Return False
       End Function

       ''' <summary>
       ''' Disposes any existing implementation before replacing it, then picks one. Non-strategy
       ''' markets and test accounts always get PositionImplReal. A strategy market on a non-test
       ''' account gets PositionImplReal when the market supports MultiLegLimit orders or
       ''' ImpliedSpreadPositions is off, and PositionImplImplied otherwise. Example: spread market,
       ''' live account, no MultiLegLimit support, setting on gives the implied form. The new
       ''' object's Init runs last.
       ''' </summary>
       Public Overrides Sub Init()

           If moPositionImpl IsNot Nothing Then
               moPositionImpl.Dispose()
               moPositionImpl = Nothing
           End If

           If Market.StrategyType <> StrategyType.None AndAlso Account.Mode <> AccountMode.Test Then
               If Market.IsOrderTypeSupported(OrderType.MultiLegLimit) _
               OrElse Not Host.Settings.ImpliedSpreadPositions Then
                   moPositionImpl = New PositionImplReal(Me)
               Else
                   moPositionImpl = New PositionImplImplied(Me)
               End If
           Else
               moPositionImpl = New PositionImplReal(Me)
           End If

           moPositionImpl.Init()

       End Sub
       ''' <summary>
       ''' Repeats the decision made in Init and reports True when the current implementation is
       ''' absent or is not the type Init would now create, for example after ImpliedSpreadPositions
       ''' is toggled. The two branches must stay in step with Init, or every delegated property
       ''' would rebuild the implementation on each read.
       ''' </summary>
       Private ReadOnly Property NeedsInit() As Boolean
           Get
               If moPositionImpl Is Nothing Then Return True

               If Market.StrategyType <> StrategyType.None AndAlso Account.Mode <> AccountMode.Test Then
                   If Market.IsOrderTypeSupported(OrderType.MultiLegLimit) Then
                       Return Not TypeOf moPositionImpl Is PositionImplReal
                   Else
                       If Not Host.Settings.ImpliedSpreadPositions Then Return Not TypeOf moPositionImpl Is PositionImplReal
                       Return Not TypeOf moPositionImpl Is PositionImplImplied
                   End If
               Else
                   Return Not TypeOf moPositionImpl Is PositionImplReal
               End If
           End Get
       End Property

#Region " Process Messages "

       ''' <summary>
       ''' Applies a batch of order updates and returns the largest Time.Ticks among the orders
       ''' touched, or 0 when none were. If an exception is caught, the function falls through and
       ''' returns 0 as well.
       ''' </summary>
       Public Overrides Function ProcessOrderUpdate(ByVal poMessage As Messages.MsgOrderUpdateMultiD) As Long
           Try

               If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("PositionReal::ProcessOrderUpdate Order updates: {0}", poMessage.ToXML), "T4APIPlus")

               Dim llMaxTime As Long = 0
               ' Updated and newly created orders are kept in separate lists so each can raise its
               ' own event, and both carry the message's Historical flag.
               Dim aolOrders As New OrderList.UpdateList(Account, Market)
               aolOrders.Historical = poMessage.Historical
               Dim aolNewOrders As New OrderList.UpdateList(Account, Market)
               aolNewOrders.Historical = poMessage.Historical
               ' Order processing methods append entries to this message; it is sent only if
               ' something was added.
               Dim loOrderPerformance As New Messages.MsgOrderPerformance3
               loOrderPerformance.AccountID = poMessage.AccountID
               loOrderPerformance.MarketID = poMessage.MarketID
               Dim blCancelPending As Boolean = False

               For Each loOrderUpdate As Messages.MsgOrderUpdateBaseD In poMessage.List
                   ' Updates are matched to existing orders by UniqueID.
                   Dim loOrder As Order = Orders(loOrderUpdate.UniqueID)
                   If loOrder Is Nothing Then
                       ' Only a full single update can create an order this position does not yet
                       ' know. Other update types for an unknown order are traced as warnings and
                       ' dropped.
                       If loOrderUpdate.MessageType = Messages.MessageType.OrderUpdateSingleD Then
                           'New order
                           'If we already have a new order from Submissions etc they are stored in TagData
                           If loOrderUpdate.TagData.Tag("OrderReal") IsNot Nothing Then loOrder = CType(loOrderUpdate.TagData.Tag("OrderReal"), OrderReal) _
                               Else loOrder = New OrderReal(Host, Account, Market, CType(loOrderUpdate, Messages.MsgOrderUpdateD))
                           ' The order joins Orders before any event is raised, so handlers can
                           ' already find it there.
                           Orders.Add(loOrder)
                           aolNewOrders.Add(loOrder)
                           ' The running maximum covers both new and existing orders.
                           llMaxTime = Math.Max(llMaxTime, loOrder.Time.Ticks)
                       Else
                           Trace.WriteLine(String.Format("PositionReal::ProcessOrderUpdate Order not found and not a complete update: {0}", loOrderUpdate.UniqueID), "Warning")
                       End If
                   Else
                       ' Each update type goes to its own OrderReal handler. An unrecognised type
                       ' is not processed, but the order is still added to the update list below.
                       Select Case loOrderUpdate.MessageType
                           Case Messages.MessageType.OrderUpdateSingleD
                               CType(loOrder, OrderReal).ProcessOrderUpdate(loOrderUpdate, loOrderPerformance)
                           Case Messages.MessageType.OrderUpdateError
                               CType(loOrder, OrderReal).ProcessOrderFailed(loOrderUpdate, loOrderPerformance)
                               ' An order error forces the update event even while the account is
                               ' still loading.
                               blCancelPending = True
                           Case Messages.MessageType.OrderUpdateStatus
                               CType(loOrder, OrderReal).ProcessOrderStatus(loOrderUpdate, loOrderPerformance)
                           Case Messages.MessageType.OrderUpdateTrade
                               CType(loOrder, OrderReal).ProcessOrderTrade(loOrderUpdate, loOrderPerformance)
                           Case Messages.MessageType.OrderUpdateTradeLeg
                               CType(loOrder, OrderReal).ProcessOrderTradeLeg(loOrderUpdate, loOrderPerformance)
                       End Select
                       aolOrders.Add(loOrder)
                       llMaxTime = Math.Max(llMaxTime, loOrder.Time.Ticks)
                   End If
               Next

               ' Events are only raised once the account is complete, so orders arriving during
               ' loading are added silently unless an error occurred.
               If aolNewOrders.Count > 0 AndAlso Account.Complete Then RaiseOrderAdded(aolNewOrders)

               If aolOrders.Count > 0 AndAlso (Account.Complete OrElse blCancelPending) Then RaiseOrderUpdate(aolOrders)

               ' Send the order performance message
               If loOrderPerformance.Count > 0 Then
                   ' Sent through the host's delayed send rather than immediately.
                   Host.DelaySendMessage(loOrderPerformance)
               End If

               Return llMaxTime

           Catch ex As Exception
               Trace.WriteLine(String.Format("PositionReal::ProcessOrderUpdate Error: {0}", ex.ToString), "Error")
           End Try
       End Function
       ''' <summary>
       ''' Returns a fresh real submission bound to this position and its host on every call.
       ''' </summary>
       Public Overrides Function Submission() As PositionSubmission
           Return New PositionSubmissionReal(Host, Me)
       End Function
       ''' <summary>
       ''' Returns a fresh real revision bound to this position and its host on every call.
       ''' </summary>
       Public Overrides Function Revision() As PositionRevision
           Return New PositionRevisionReal(Host, Me)
       End Function
       ''' <summary>
       ''' Replaces the whole stored message, so every message-backed property changes at once. The
       ''' implementation object is not reset here.
       ''' </summary>
       Friend Sub ProcessPosition(ByVal poMessage As MsgAccountPosition2)

           moMessage = poMessage

           ' Raise position update
           RaisePositionUpdate()

       End Sub
       ''' <summary>
       ''' Removes orders that are no longer working. When the message's TradeDate has zero ticks,
       ''' every non-working order is removed; otherwise only those whose trade date is before the
       ''' new date are removed. Working orders always stay.
       ''' </summary>
       Friend Sub ProcessDayChange(ByVal poMessage As MsgAccountDayChange)
           Try

               If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("PositonReal::ProcessDayChange: {0}", poMessage.ToXML), "T4APIPlus")

               Dim aolRemovedOrders As New OrderList.UpdateList(Account, Market)
               For Each loOrder As Order In Orders
                   If Not loOrder.IsWorking Then
                       If poMessage.TradeDate.Ticks = 0 OrElse loOrder.TradeDate < poMessage.TradeDate Then
                           aolRemovedOrders.Add(loOrder)
                       End If
                   End If
               Next
               ' Removal happens in a second loop so Orders is not changed while it is being
               ' enumerated.
               For Each loOrder As Order In aolRemovedOrders
                   Orders.Remove(loOrder, False)
               Next
               ' The removed event is raised with the collected list, even when that list is
               ' empty.
               RaiseOrderRemoved(aolRemovedOrders)

           Catch ex As Exception
               Trace.WriteLine(String.Format("PositionReal::ProcessDayChange Error: {0}", ex.ToString), "Error")
           End Try
       End Sub
       ''' <summary>
       ''' Applies performance data to known orders; entries whose UniqueID is not in Orders are
       ''' skipped.
       ''' </summary>
       Friend Sub ProcessOrderPerformance(ByVal poMessage As Messages.MsgOrderPerformance3)
           Try

               If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("PositionReal::ProcessOrderPerformance Orders: {0}", poMessage.ToXML), "T4APIPlus")

               Dim aolOrders As New OrderList.UpdateList(Account, Market)
               aolOrders.Historical = poMessage.Historical
               For X As Integer = 0 To poMessage.Count - 1
                   Dim loMessageOrder As Messages.MsgOrderPerformance3.Order = poMessage(X)
                   Dim loOrder As Order = Orders(loMessageOrder.UniqueID)
                   If loOrder IsNot Nothing Then
                       ' Only orders whose handler reports a change are included in the event.
                       If CType(loOrder, OrderReal).ProcessOrderPerformance(poMessage, loMessageOrder) Then
                           ' true indicates that the order was updated 
                           aolOrders.Add(loOrder)
                       End If
                   End If
               Next

               If aolOrders.Count > 0 AndAlso Account.Complete Then
                   ' Raised only for a complete account, flagged as the last pending response.
                   RaiseOrderPerformance(aolOrders, ResponsePending.Last)
               End If

           Catch ex As Exception
               Trace.WriteLine(String.Format("PositionReal::ProcessOrderPerformance Error: {0}", ex.ToString), "Error")
           End Try
       End Sub
       ''' <summary>
       ''' Forwards order history to the matching OrderReal. An unknown UniqueID ends in the catch
       ''' block and is only traced.
       ''' </summary>
       Friend Sub ProcessOrderHistory(ByVal poMessage As Messages.MsgOrderHistory2)

           Try

               Dim loOrder As Order = Orders(poMessage.UniqueID)
               CType(loOrder, OrderReal).ProcessOrderHistory(poMessage)

           Catch ex As Exception
               Trace.WriteLine(String.Format("PositionReal::ProcessOrderHistory Error: {0}", ex.ToString), "Error")
           End Try

       End Sub

#End Region

   End Class

   ''' <summary>
   ''' An untyped list of revise actions. Add only accepts OrderReviseAction and Item casts back to
   ''' that type, so anything else reaching the list through CopyTo or the enumerator is not
   ''' expected.
   ''' </summary>
   Public MustInherit Class PositionRevision : Implements ICollection

       Private moHost As Host
       Private moPosition As Position
       Private moCol As New ArrayList

       ''' <summary>
       ''' The real subclass copies these two values onto every revise and pull message it builds,
       ''' but not onto status requests.
       ''' </summary>
       Public AppType As ApplicationType = ApplicationType.Unassigned
       Public ATSRegulatoryID As String = ""

       Public MustOverride Function Revise() As OrderSendResult
       Public MustOverride Function Pull() As OrderSendResult
       <Obsolete("This method is no longer supported.")>
       Public MustOverride Function StatusRequest() As OrderSendResult

       Public ReadOnly Property Host() As Host
           Get
               Return moHost
           End Get
       End Property

       Public ReadOnly Property Position() As Position
           Get
               Return moPosition
           End Get
       End Property
       ''' <summary>
       ''' Subclasses are created by position objects with the host and position they act on.
       ''' </summary>
       Protected Sub New(ByVal poHost As Host, ByVal poPosition As Position)

           moHost = poHost
           moPosition = poPosition

       End Sub
       Public Sub Add(ByVal poAction As OrderReviseAction)
           moCol.Add(poAction)
       End Sub
       Default Public ReadOnly Property Item(ByVal index As Integer) As OrderReviseAction
           Get
               Return CType(moCol.Item(index), OrderReviseAction)
           End Get
       End Property
       Public Sub Remove(ByVal index As Integer)
           moCol.RemoveAt(index)
       End Sub
       Public Sub Clear()
           moCol.Clear()
       End Sub
       Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
           moCol.CopyTo(array, index)
       End Sub
       Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
           Get
               Return moCol.Count
           End Get
       End Property
       Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
           Get
               Return moCol.IsSynchronized
           End Get
       End Property
       Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
           Get
               Return moCol.SyncRoot
           End Get
       End Property
       Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
           Return moCol.GetEnumerator
       End Function
   End Class

   ''' <summary>
   ''' Hands every action to the host's OrderRevise object instead of building messages itself.
   ''' </summary>
   Public Class PositionRevisionGroup : Inherits PositionRevision
       Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
           MyBase.New(poHost, poPosition)
       End Sub
       Public Overrides Function Revise() As OrderSendResult
           ' When submissions and revisions are disabled by setting, nothing is sent and
           ' Disconnected is returned.
           If Host.Settings.SubmissionRevisionDisabled Then
               Trace.WriteLine(String.Format("PositionRevisionGroup::Revise Error: Settings.SubmissionRevisionDisabled = True"), "Error")
               Return OrderSendResult.Disconnected
           End If

           Dim loRevise As OrderRevise = Host.AccountData.OrderRevise
           ' Every field of each action is passed to OrderRevise.Add.
           For X As Integer = 0 To Count - 1
               Dim loAction As OrderReviseAction = Item(X)
               loRevise.Add(loAction.Order, loAction.Volume, loAction.LimitPrice, loAction.StopPrice, loAction.TrailPrice, loAction.Activation, loAction.MaxShow, loAction.MaxVolume)
           Next
           Dim loResult As OrderSendResult = loRevise.Revise
           ' The OrderRevise object is disposed after the result has been taken.
           loRevise.Dispose()
           Return loResult
       End Function
       ''' <summary>
       ''' Only each action's Order is passed, because a pull needs no new prices or volumes.
       ''' </summary>
       Public Overrides Function Pull() As OrderSendResult
           Dim loPull As OrderRevise = Host.AccountData.OrderRevise
           For X As Integer = 0 To Count - 1
               Dim loAction As OrderReviseAction = Item(X)
               loPull.Add(loAction.Order)
           Next
           Return loPull.Pull
       End Function
       <Obsolete("This method is no longer supported.")>
       Public Overrides Function StatusRequest() As OrderSendResult
           Dim loStatus As OrderRevise = Host.AccountData.OrderRevise
           For X As Integer = 0 To Count - 1
               Dim loAction As OrderReviseAction = Item(X)
               loStatus.Add(loAction.Order)
           Next
           Return loStatus.StatusRequest
       End Function
   End Class

   ''' <summary>
   ''' Builds revision, pull and status messages itself, grouping orders by their executing login.
   ''' </summary>
   Public Class PositionRevisionReal : Inherits PositionRevision

       ''' <summary>
       ''' The maximum number of orders placed in one outgoing message for a single login.
       ''' </summary>
       Private Const mciMaxBatchOrders As Integer = 16

       Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
           MyBase.New(poHost, poPosition)
       End Sub
       ''' <summary>
       ''' Orders are grouped into one message per executing login. When a login's message already
       ''' holds 16 orders, it is dropped from the lookup table and a new one is started, while the
       ''' full message stays in aolMessages and is still sent. Example: 20 revisable orders under
       ''' one login produce two messages of 16 and 4.
       ''' </summary>
       Public Overrides Function Revise() As OrderSendResult
           If Host.Settings.SubmissionRevisionDisabled Then
               Trace.WriteLine(String.Format("PositionRevisionReal::Revise Error: Settings.SubmissionRevisionDisabled = True"), "Error")
               Return OrderSendResult.Disconnected
           End If

           Try

               Dim aolUpdates As New OrderList.UpdateList(Position.Account, Position.Market)

               Dim aolMessages As New ArrayList
               Dim aoLoginMessages As New Hashtable
               For X As Integer = 0 To Count - 1
                   Dim loAction As OrderReviseAction = Item(X)
                   Dim loOrder As OrderReal = CType(loAction.Order, OrderReal)
                   Dim lsLoginID As String = loOrder.ExecutingLoginID
                   ' The Hashtable returns Nothing for a login that has no message yet, which
                   ' leads to a new one being created below.
                   Dim loMessage As MsgOrderRevision2 = CType(aoLoginMessages(lsLoginID), MsgOrderRevision2)
                   If loMessage IsNot Nothing Then
                       If loMessage.Count >= mciMaxBatchOrders Then
                           loMessage = Nothing
                           aoLoginMessages.Remove(lsLoginID)
                       End If
                   End If
                   If loMessage Is Nothing Then
                       loMessage = New MsgOrderRevision2
                       loMessage.AccountID = Position.Account.AccountID
                       loMessage.MarketID = Position.Market.MarketID
                       loMessage.ExchangeID = Position.Market.Exchange.ExchangeID
                       loMessage.Time = HighResolutionDateTime.UtcNow
                       loMessage.AppType = AppType
                       loMessage.ATSRegulatoryID = ATSRegulatoryID
                       ' Only revision messages are flagged as carrying decimal prices.
                       loMessage.HasDecimalPrices = True
                       aolMessages.Add(loMessage)
                       aoLoginMessages.Add(lsLoginID, loMessage)
                   End If

                   ' An order joins the message and the update list only if CreateRevise accepts
                   ' the action, so a message's count grows only for accepted orders.
                   If loOrder.CreateRevise(loAction) Then
                       loOrder.AddRevisionOrder(loMessage)
                       aolUpdates.Add(loOrder)
                   End If
               Next

               ' Local order state is updated for all accepted orders before any message is sent.
               Position.UpdateOrders(aolUpdates)

               For Each loMessage As MsgOrderRevision2 In aolMessages
                   ' Skips messages that received no orders, which happens when every action for a
                   ' login was rejected.
                   If loMessage.Count > 0 Then
                       If goSwitchTrace.TraceVerbose Then Trace.WriteLine("PositionRevisionReal::Revise Revising order: " & loMessage.ToXML, "T4APIPlus")
                       Host.SendMessage(loMessage, False)
                   End If
               Next

               Return OrderSendResult.Success

           Catch ex As Exception
               Trace.WriteLine("PositionRevisionReal::Revise Error: " & ex.ToString, "Error")
               ' An exception returns Complete, and any messages already sent before the failure
               ' stay sent.
               Return OrderSendResult.Complete
           End Try

       End Function
       ''' <summary>
       ''' Uses the same per-login batching and 16-order limit as Revise, but builds pull messages
       ''' through CreatePull and AddPullOrder.
       ''' </summary>
       Public Overrides Function Pull() As OrderSendResult

           Try

               Dim aolUpdates As New OrderList.UpdateList(Position.Account, Position.Market)

               Dim aolMessages As New ArrayList
               Dim aoLoginMessages As New Hashtable
               For X As Integer = 0 To Count - 1
                   Dim loAction As OrderReviseAction = Item(X)
                   Dim loOrder As OrderReal = CType(loAction.Order, OrderReal)
                   Dim lsLoginID As String = loOrder.ExecutingLoginID
                   Dim loMessage As MsgOrderPull2 = CType(aoLoginMessages(lsLoginID), MsgOrderPull2)
                   If loMessage IsNot Nothing Then
                       If loMessage.Count >= mciMaxBatchOrders Then
                           loMessage = Nothing
                           aoLoginMessages.Remove(lsLoginID)
                       End If
                   End If
                   If loMessage Is Nothing Then
                       loMessage = New MsgOrderPull2
                       loMessage.AccountID = Position.Account.AccountID
                       loMessage.MarketID = Position.Market.MarketID
                       loMessage.ExchangeID = Position.Market.Exchange.ExchangeID
                       loMessage.Time = HighResolutionDateTime.UtcNow
                       loMessage.AppType = AppType
                       loMessage.ATSRegulatoryID = ATSRegulatoryID
                       aolMessages.Add(loMessage)
                       aoLoginMessages.Add(lsLoginID, loMessage)
                   End If

                   If loOrder.CreatePull(loAction) Then
                       loOrder.AddPullOrder(loMessage)
                       aolUpdates.Add(loOrder)
                   End If
               Next

               Position.UpdateOrders(aolUpdates)

               For Each loMessage As MsgOrderPull2 In aolMessages
                   If loMessage.Count > 0 Then
                       If goSwitchTrace.TraceVerbose Then Trace.WriteLine("PositionRevisionReal::Pull pulling order: " & loMessage.ToXML, "T4APIPlus")
                       Host.SendMessage(loMessage, False)
                   End If
               Next

               Return OrderSendResult.Success

           Catch ex As Exception
               Trace.WriteLine("PositionRevisionReal::Pull Error: " & ex.ToString, "Error")
               Return OrderSendResult.Complete
           End Try

       End Function
       ''' <summary>
       ''' Same batching again for status requests; these messages carry no AppType, ATSRegulatoryID
       ''' or decimal price flag.
       ''' </summary>
       <Obsolete("This method is no longer supported.")>
       Public Overrides Function StatusRequest() As OrderSendResult

           Try

               Dim aolUpdates As New OrderList.UpdateList(Position.Account, Position.Market)

               Dim aolMessages As New ArrayList
               Dim aoLoginMessages As New Hashtable

               For X As Integer = 0 To Count - 1
                   Dim loAction As OrderReviseAction = Item(X)
                   Dim loOrder As OrderReal = CType(loAction.Order, OrderReal)
                   Dim lsLoginID As String = loOrder.ExecutingLoginID
                   Dim loMessage As MsgOrderStatusRequest = CType(aoLoginMessages(lsLoginID), MsgOrderStatusRequest)
                   If loMessage IsNot Nothing Then
                       If loMessage.Count >= mciMaxBatchOrders Then
                           loMessage = Nothing
                           aoLoginMessages.Remove(lsLoginID)
                       End If
                   End If
                   If loMessage Is Nothing Then
                       loMessage = New MsgOrderStatusRequest
                       loMessage.AccountID = Position.Account.AccountID
                       loMessage.MarketID = Position.Market.MarketID
                       loMessage.ExchangeID = Position.Market.Exchange.ExchangeID
                       loMessage.Time = HighResolutionDateTime.UtcNow
                       aolMessages.Add(loMessage)
                       aoLoginMessages.Add(lsLoginID, loMessage)
                   End If

                   If loOrder.CreateStatusRequest(loAction) Then
                       loOrder.AddStatusRequestOrder(loMessage)
                       aolUpdates.Add(loOrder)
                   End If
               Next

               Position.UpdateOrders(aolUpdates)

               For Each loMessage As MsgOrderStatusRequest In aolMessages
                   If loMessage.Count > 0 Then
                       If goSwitchTrace.TraceVerbose Then Trace.WriteLine("PositionRevisionReal::StatusRequest sending order: " & loMessage.ToXML, "T4APIPlus")
                       Host.SendMessage(loMessage, False)
                   End If
               Next

               Return OrderSendResult.Success

           Catch ex As Exception
               Trace.WriteLine("PositionRevisionReal::StatusRequest Error: " & ex.ToString, "Error")
               Return OrderSendResult.Complete
           End Try

       End Function
   End Class

   ''' <summary>
   ''' Holds the submit actions for one position. Submit is left to subclasses, which also fill
   ''' moSubmittedOrders.
   ''' </summary>
   Public MustInherit Class PositionSubmission : Implements IEnumerable(Of OrderSubmitAction)

       Private moHost As Host
       Private moPosition As Position
       ''' <summary>
       ''' Order link, source, method and application type start at their None, Unknown or
       ''' Unassigned values until the caller sets them.
       ''' </summary>
       Public OrderLink As OrderLink = OrderLink.None
       Public OrderSource As OrderSource = OrderSource.Unknown
       Public OrderSourceMethod As OrderSourceMethod = OrderSourceMethod.Unknown
       Public AppType As ApplicationType = ApplicationType.Unassigned
       Public ATSRegulatoryID As String = ""
       Private moCol As New List(Of OrderSubmitAction)
       ''' <summary>
       ''' Subclasses record the orders they create here; SubmittedOrders exposes it only as a
       ''' read-only wrapper, so callers cannot change it.
       ''' </summary>
       Protected moSubmittedOrders As New List(Of Order)

       Public MustOverride Function Submit() As OrderSendResult

       Public ReadOnly Property Host() As Host
           Get
               Return moHost
           End Get
       End Property
       Public ReadOnly Property Position() As Position
           Get
               Return moPosition
           End Get
       End Property
       Public ReadOnly Property SubmittedOrders() As IList(Of Order)
           Get
               Return moSubmittedOrders.AsReadOnly
           End Get
       End Property
       Default Public ReadOnly Property Item(ByVal index As Integer) As OrderSubmitAction
           Get
               Return moCol.Item(index)
           End Get
       End Property
       Public ReadOnly Property Count() As Integer
           Get
               Return moCol.Count
           End Get
       End Property
       Public Sub Add(ByVal poAction As OrderSubmitAction)
           moCol.Add(poAction)
       End Sub

       Protected Sub New(ByVal poHost As Host, ByVal poPosition As Position)

           moHost = poHost
           moPosition = poPosition

       End Sub

       Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of OrderSubmitAction) _
       Implements System.Collections.Generic.IEnumerable(Of OrderSubmitAction).GetEnumerator
           Return moCol.GetEnumerator
       End Function
       ''' <summary>
       ''' The non-generic enumerator walks the same list as the typed one.
       ''' </summary>
       Public Function GetEnumerator1() As System.Collections.IEnumerator _
       Implements System.Collections.IEnumerable.GetEnumerator
           Return moCol.GetEnumerator
       End Function
   End Class
