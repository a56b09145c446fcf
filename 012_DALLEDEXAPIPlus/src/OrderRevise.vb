' Holds the revise actions for existing orders, at most one per order unique ID, and sends them as
' a batch. The actions live in a HashArrayList that can be read by key or by index, and each
' stored action's update and instant-change events are relayed through this object's own events.
' Revise, Pull and StatusRequest group the actions by market and account into PositionRevision
' objects taken from the account's position. They then fold the per-group results into one
' OrderSendResult. Validation is cached, so IsValid reruns it only after this collection or one of
' its actions reports a change.
Imports T4.Common.Extensions

Public Class OrderRevise
    Implements ICollection, IDisposable

    Public Event OrderReviseCancelled(ByVal poOrderRevise As OrderRevise)
    Public Event OrderReviseSent(ByVal poOrderRevise As OrderRevise)
    Public Event OrderUpdate(ByVal poOrderReviseAction As OrderReviseAction)
    Public Event InstantFillChanged(ByVal poOrderAction As OrderAction)
    Public Event InstantTriggerChanged(ByVal poOrderAction As OrderAction)
    Public Event ReviseToMarketPriceChanged(ByVal poOrderAction As OrderAction)

    ''' <summary>
    ''' Supplies the settings checked by Revise and is handed to every OrderReviseAction this
    ''' collection creates.
    ''' </summary>
    Private moHost As Host

    ''' <summary>
    ''' Actions keyed by their order's UniqueID; the index order is the order in which loops,
    ''' enumeration and FirstMessage visit them.
    ''' </summary>
    Private moHA As New HashArrayList
    ''' <summary>
    ''' Starts True so that the first IsValid call always runs Validate before returning a result.
    ''' </summary>
    Private mbChanged As Boolean = True
    Private moValidationMessages As New ValidationMessageList
    ''' <summary>
    ''' Holds the outcome of the last Validate run and is read by IsValid when nothing has changed
    ''' since.
    ''' </summary>
    Private mbIsValid As Boolean

    ''' <summary>
    ''' Get a list of validation messages.
    ''' </summary>

    Public ReadOnly Property ValidationMessages() As ValidationMessageList
        Get
            Return moValidationMessages
        End Get
    End Property
    ''' <summary>
    ''' Messages held by the collection itself win; otherwise the first action, in index order, that
    ''' has any message supplies its first one, and Nothing is returned when no messages exist
    ''' anywhere.
    ''' </summary>
    Public ReadOnly Property FirstMessage() As ValidationMessage
        Get
            If moValidationMessages.Count > 0 Then
                Return moValidationMessages.Item(0)
            Else
                For Each roOM As OrderReviseAction In Me
                    If roOM.ValidationMessages.Count > 0 Then Return roOM.ValidationMessages.Item(0)
                Next
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Get the first validation message.
    ''' </summary>
    Public ReadOnly Property FirstMessageText() As String
        Get
            Dim loMessage As ValidationMessage
            loMessage = FirstMessage
            If loMessage Is Nothing Then
                ' An empty string, not Nothing, is returned when neither the collection nor any
                ' action has a message.
                Return ""
            Else
                Return loMessage.Message
            End If
        End Get
    End Property

    Public Function GetAllValidationMessages() As ValidationMessageList
        ' Starts from the collection-level messages, then appends each action's list in index
        ' order.
        Dim loMessages As New ValidationMessageList(ValidationMessages)
        Dim h As Integer
        For h = 0 To Count - 1
            loMessages.Add(Me(h).ValidationMessages)
        Next
        Return loMessages
    End Function
    Public Function GetAllValidationWarningMessages() As ValidationMessageList
        ' Unlike GetAllValidationMessages, only the actions' warning lists are gathered; no
        ' collection-level list is included.
        Dim loMessages As New ValidationMessageList()
        Dim h As Integer
        For h = 0 To Count - 1
            loMessages.Add(Me(h).ValidationWarningMessages)
        Next
        Return loMessages
    End Function

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Detaches this object's handlers from each action before disposing it, so a disposed action
    ''' never calls back into this collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If moHA IsNot Nothing Then
            Dim i As Integer
            Dim roOrderReviseAction As OrderReviseAction

            For i = 0 To moHA.Count - 1
                roOrderReviseAction = CType(moHA.Item(i), OrderReviseAction)
                UnregisterOrderReviseAction(roOrderReviseAction)
                roOrderReviseAction.Dispose()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Unregistering and then registering each action leaves it with exactly one set of handlers,
    ''' whether it was attached before or not, because removing a handler that is not attached does
    ''' nothing.
    ''' </summary>
    Public Sub BeginPriceChecking()
        blnPriceChecking = True
        If moHA IsNot Nothing Then
            Dim i As Integer
            Dim roOrderReviseAction As OrderReviseAction

            For i = 0 To moHA.Count - 1
                roOrderReviseAction = CType(moHA.Item(i), OrderReviseAction)
                roOrderReviseAction.BeginPriceChecking()
                UnregisterOrderReviseAction(roOrderReviseAction)
                RegisterOrderReviseAction(roOrderReviseAction)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Besides ending price checking on each action, this detaches the handlers, so the actions'
    ''' events are no longer relayed until BeginPriceChecking runs or they are added again.
    ''' </summary>
    Public Sub EndPriceChecking()
        blnPriceChecking = False
        If moHA IsNot Nothing Then
            Dim i As Integer
            Dim roOrderReviseAction As OrderReviseAction

            For i = 0 To moHA.Count - 1
                roOrderReviseAction = CType(moHA.Item(i), OrderReviseAction)
                roOrderReviseAction.EndPriceChecking()
                UnregisterOrderReviseAction(roOrderReviseAction)
            Next
        End If
    End Sub

    Public Sub Cancel()

        ' The collection is emptied before the event is raised, so listeners of
        ' OrderReviseCancelled see no actions left.
        Clear()

        RaiseEvent OrderReviseCancelled(Me)

    End Sub

    Public Function Revise() As OrderSendResult
        ' When revisions are disabled, nothing is changed or sent and ErrorInvalidValue is
        ' returned straight away.
        If moHost.Settings.SubmissionRevisionDisabled Then
            Trace.WriteLine($"OrderRevise::Revise Error: Settings.SubmissionRevisionDisabled = True", "Error")
            Return OrderSendResult.ErrorInvalidValue
        End If
        Try

            Dim i As Integer
            Dim roRevisions As New HashArrayList()
            Dim roOrder As OrderReviseAction
            Dim roRevision As PositionRevision

            For i = 0 To moHA.Count - 1
                roOrder = CType(moHA.Item(i), OrderReviseAction)
                ' Pushes a tag edited on the action to the underlying order before the revision is
                ' sent.
                If roOrder.Tag <> roOrder.Order.Tag Then
                    roOrder.Order.UpdateTag(roOrder.Tag)
                End If

                ' Revise-to-market reprices the limit from the current book, using implied prices,
                ' at the moment of sending; when the needed side of the book is empty, the limit
                ' price is left as it was.
                If roOrder.ReviseToMarket Then
                    Dim depth = roOrder.Market.GetDepth()
                    If roOrder.BuySell = BuySell.Buy Then
                        If Not depth.BestOfferWithImplied.IsEmpty Then
                            Dim bestOffer = depth.BestOfferWithImplied.Price
                            ' A buy is moved away from the best offer by the slippage in market
                            ' increments, so a slippage of 2 gives a limit two increments above
                            ' the best offer, and no slippage value counts as 0. If the best offer
                            ' price has no value, the null-conditional call yields Nothing and the
                            ' limit is set to Nothing.
                            Dim offer = bestOffer?.AddIncrements(roOrder.Market,
                                                                 roOrder.ReviseToMarketSlippage.GetValueOrDefault())
                            roOrder.LimitPrice = offer
                        End If
                    ElseIf roOrder.BuySell = BuySell.Sell Then
                        If Not depth.BestBidWithImplied.IsEmpty Then
                            Dim bestBid = depth.BestBidWithImplied.Price
                            ' For a sell the slippage is negated, so a slippage of 2 gives a limit
                            ' two increments below the best bid.
                            Dim bid = bestBid?.AddIncrements(roOrder.Market,
                                                             -roOrder.ReviseToMarketSlippage.GetValueOrDefault())
                            roOrder.LimitPrice = bid
                        End If
                    End If
                End If

                ' Actions are grouped by market ID and account ID joined with an underscore; the
                ' first action for a key creates a PositionRevision from that account's position
                ' in that market, and later actions with the same key join it.
                roRevision = CType(roRevisions.Item($"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}"), PositionRevision)
                If roRevision Is Nothing Then
                    Dim p = roOrder.Order.Account.Positions(roOrder.Order.Market)
                    roRevision = p.Revision()
                    roRevisions.Add(roRevision, $"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}")
                End If
                roRevision.Add(roOrder)
            Next

            ' The result starts as Sent; only a NotSent or ErrorUnknown from a group overwrites
            ' it, and any other value is ignored.
            Dim eResult As OrderSendResult = OrderSendResult.Sent

            ' The last failing group in index order decides the result, so groups returning Sent,
            ' ErrorUnknown, NotSent give NotSent.
            For i = 0 To roRevisions.Count - 1
                Select Case CType(roRevisions.Item(i), PositionRevision).Revise()
                    Case OrderSendResult.Sent
                    Case OrderSendResult.NotSent
                        eResult = OrderSendResult.NotSent
                    Case OrderSendResult.ErrorUnknown
                        eResult = OrderSendResult.ErrorUnknown
                End Select
            Next

            ' Raised once all groups have been revised, whatever the combined result, but not when
            ' an exception was thrown.
            RaiseEvent OrderReviseSent(Me)

            Revise = eResult

        Catch ex As Exception
            ' Any exception, including one thrown partway through sending the groups, is logged
            ' and reported as NotSent.
            Trace.WriteLine($"OrderRevise::Revise Error: {ex.ToString()}", "Error")
            Return OrderSendResult.NotSent
        End Try
    End Function

    ''' <summary>
    ''' Uses the same market and account grouping as Revise, but skips the disabled-revision check,
    ''' the tag update and the market repricing before calling Pull on each group.
    ''' </summary>
    Public Function Pull() As OrderSendResult
        Try

            Dim i As Integer
            Dim roRevisions As New HashArrayList()
            Dim roOrder As OrderReviseAction
            Dim roRevision As PositionRevision

            For i = 0 To moHA.Count - 1
                roOrder = CType(moHA.Item(i), OrderReviseAction)
                roRevision = CType(roRevisions.Item($"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}"), PositionRevision)
                If roRevision Is Nothing Then
                    roRevision = roOrder.Order.Account.Positions(roOrder.Order.Market).Revision()
                    roRevisions.Add(roRevision, $"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}")
                End If
                roRevision.Add(roOrder)
            Next

            Dim eResult As OrderSendResult = OrderSendResult.Sent

            For i = 0 To roRevisions.Count - 1
                Select Case DirectCast(roRevisions.Item(i), PositionRevision).Pull()
                    Case OrderSendResult.Sent
                    Case OrderSendResult.NotSent
                        eResult = OrderSendResult.NotSent
                    Case OrderSendResult.ErrorUnknown
                        eResult = OrderSendResult.ErrorUnknown
                End Select
            Next

            Pull = eResult

        Catch ex As Exception
            Trace.WriteLine($"OrderRevise::Pull Error: {ex.ToString()}", "Error")
            Return OrderSendResult.NotSent
        End Try
    End Function

    ''' <summary>
    ''' Create and send a Status Request message for each order in this collection.
    ''' </summary>
    ''' <returns>OrderSendResult.Sent if all messages are sent successfully,
    ''' otherwise OrderSendResult.NotSent is returned to indicate that some or all of the messages
    ''' were not sent.</returns>
    ''' <remarks>Status Requests are used to request current state data relating to the working 
    ''' order.</remarks>
    <Obsolete("This method is no longer supported.")>
    Public Function StatusRequest() As OrderSendResult
        ' Besides Sent and NotSent, ErrorUnknown is returned when a group reports it and no later
        ' group reports NotSent.
        Try

            ' Create a PositionRevision object for each market and account of the orders.
            Dim i As Integer
            Dim roRevisions As New HashArrayList()
            Dim roRevision As PositionRevision
            Dim roOrder As OrderReviseAction

            For i = 0 To moHA.Count - 1
                roOrder = CType(moHA.Item(i), OrderReviseAction)
                roRevision = CType(roRevisions.Item($"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}"), PositionRevision)
                If roRevision Is Nothing Then
                    roRevision = roOrder.Order.Account.Positions(roOrder.Order.Market).Revision()
                    roRevisions.Add(roRevision, $"{roOrder.Order.Market.MarketID}_{roOrder.Order.Account.AccountID}")
                End If
                roRevision.Add(roOrder)
            Next

            Dim eResponse As OrderSendResult = OrderSendResult.Sent

            For i = 0 To roRevisions.Count - 1
                Select Case DirectCast(roRevisions.Item(i), PositionRevision).StatusRequest()
                    Case OrderSendResult.Sent
                    Case OrderSendResult.NotSent
                        eResponse = OrderSendResult.NotSent
                    Case OrderSendResult.ErrorUnknown
                        eResponse = OrderSendResult.ErrorUnknown
                End Select
            Next

            Return eResponse

        Catch ex As Exception
            Trace.WriteLine($"OrderRevise::StatusRequest Error: {ex.ToString()}", "Error")
            Return OrderSendResult.NotSent
        End Try
    End Function

    ''' <summary>
    ''' Returns True if the working orders in this collection are valid.
    ''' </summary>
    ''' <returns>A boolean value indicating if the state is valid.</returns>
    Public Function IsValid() As Boolean
        ' Validation runs only when this collection or any action is flagged as changed; the flags
        ' are cleared afterwards, so repeated calls reuse mbIsValid.
        If HasChanged() Then
            Validate()
            ResetChangedFlag()
        End If
        Return mbIsValid
    End Function
    Private blnPriceChecking As Boolean


    ''' <summary>
    ''' Reaching the end of the loop returns the default False, meaning neither the collection nor
    ''' any action has changed.
    ''' </summary>
    Private Function HasChanged() As Boolean
        If mbChanged Then Return True
        For Each roOrderReviseAction As OrderReviseAction In Me
            If roOrderReviseAction.HasChanged() Then Return True
        Next
    End Function
    ''' <summary>
    ''' Clears the flags on every action too, otherwise HasChanged would keep forcing validation.
    ''' </summary>
    Private Sub ResetChangedFlag()
        mbChanged = False
        For Each roOrderReviseAction As OrderReviseAction In Me
            roOrderReviseAction.ResetChangedFlag()
        Next
    End Sub

    ''' <summary>
    ''' Validate the current state of the working orders. If valid, the IsValid flag is set to true, otherwise
    ''' IsValid is false.
    ''' </summary>
    Private Sub Validate()

        ' Collection-level messages are cleared at the start, so they only reflect the current
        ' run.
        moValidationMessages.Clear()

        ' Starts True, so an empty collection, or one with no working actions, is valid.
        mbIsValid = True

        For Each roOrderReviseAction As OrderReviseAction In Me
            If roOrderReviseAction.IsWorking Then
                ' Only working actions are checked, each against its own OrderLink. The
                ' non-short-circuit And runs every working action's Validate even after one fails,
                ' so each action gathers its own messages.
                mbIsValid = mbIsValid And roOrderReviseAction.Validate(roOrderReviseAction.OrderLink)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing and leaves the stored action untouched when an action for this order's
    ''' UniqueID already exists; otherwise the new action gets the given fields, is hooked up and is
    ''' stored.
    ''' </summary>
    Public Function Add(ByVal poOrder As Order, ByVal piVolume As Integer, ByVal poLimitPrice As Price?, ByVal poStopPrice As Price?, _
                        ByVal poTrailPrice As Price?, _
                        ByVal poActivation As Activation, _
                        ByVal piMaxShow As Integer, ByVal piMaxVolume As Integer) As OrderReviseAction
        Dim roAction As OrderReviseAction
        roAction = Me(poOrder.UniqueID)
        If roAction Is Nothing Then
            roAction = New OrderReviseAction(moHost, poOrder)
            roAction.Volume = piVolume
            roAction.LimitPrice = poLimitPrice
            roAction.StopPrice = poStopPrice
            roAction.TrailPrice = poTrailPrice
            roAction.Activation = poActivation
            roAction.MaxShow = piMaxShow
            roAction.MaxVolume = piMaxVolume
            mbChanged = True
            RegisterOrderReviseAction(roAction)
            moHA.Add(roAction, poOrder.UniqueID)
            Return roAction
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Creates an action with no preset fields; like the other overload, a duplicate order UniqueID
    ''' gives Nothing.
    ''' </summary>
    Public Function Add(ByVal poOrder As Order) As OrderReviseAction
        Dim roAction As OrderReviseAction
        roAction = Me(poOrder.UniqueID)
        If roAction Is Nothing Then
            roAction = New OrderReviseAction(moHost, poOrder)
            mbChanged = True
            moHA.Add(roAction, poOrder.UniqueID)
            RegisterOrderReviseAction(roAction)
            Return roAction
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' A null action, or one whose UniqueID is already stored, is ignored without any signal, and
    ''' this overload does not mark the collection as changed.
    ''' </summary>
    Public Sub Add(ByVal poReviseAction As OrderReviseAction)
        If poReviseAction IsNot Nothing AndAlso moHA.Contains(poReviseAction.UniqueID) = False Then
            moHA.Add(poReviseAction, poReviseAction.UniqueID)
            RegisterOrderReviseAction(poReviseAction)
        End If
    End Sub

    ''' <summary>
    ''' Looks up an action by its order's UniqueID; the Add overloads rely on this lookup giving
    ''' Nothing for an unknown key.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal UniqueID As String) As OrderReviseAction
        Get
            Return CType(moHA.Item(UniqueID), OrderReviseAction)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal index As Integer) As OrderReviseAction
        Get
            Return CType(moHA.Item(index), OrderReviseAction)
        End Get
    End Property
    ''' <summary>
    ''' Removes the entry stored under the action's order UniqueID and detaches its handlers; the
    ''' collection is marked as changed first, so the next IsValid revalidates.
    ''' </summary>
    Public Sub Remove(ByVal order As OrderReviseAction)
        mbChanged = True
        Dim roOrderReviseAction As OrderReviseAction
        roOrderReviseAction = CType(moHA.Item(order.Order.UniqueID), OrderReviseAction)
        moHA.Remove(order.Order.UniqueID)
        UnregisterOrderReviseAction(order)
    End Sub
    ''' <summary>
    ''' Handlers are detached only when an action was found at that index.
    ''' </summary>
    Public Sub Remove(ByVal index As Integer)
        mbChanged = True
        Dim roOrderReviseAction As OrderReviseAction
        roOrderReviseAction = CType(moHA.Item(index), OrderReviseAction)
        If roOrderReviseAction IsNot Nothing Then
            moHA.Remove(index)
            UnregisterOrderReviseAction(roOrderReviseAction)
        End If
    End Sub
    Public Function Contains(ByVal UniqueID As String) As Boolean
        Return moHA.Contains(UniqueID)
    End Function
    ''' <summary>
    ''' Handlers are detached from every action before the store is emptied, so removed actions stop
    ''' raising this collection's events.
    ''' </summary>
    Public Sub Clear()
        mbChanged = True
        For Each roOrderReviseAction As OrderReviseAction In Me
            UnregisterOrderReviseAction(roOrderReviseAction)
        Next
        moHA.Clear()
    End Sub
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        moHA.CopyTo(array, index)
    End Sub
    ''' <summary>
    ''' An empty collection gives a zero-length array rather than Nothing; if copying throws, the
    ''' error is logged and the array allocated so far is returned.
    ''' </summary>
    Public Function ToArray() As OrderAction()
        Dim oaActions(-1) As OrderAction
        Try
            If moHA.Count > 0 Then
                ReDim oaActions(moHA.Count - 1)
                moHA.CopyTo(oaActions, 0)
            End If
        Catch ex As Exception
            Trace.WriteLine($"OrderRevise::Revise Error: {ex.ToString()}", "Error")
        End Try

        Return oaActions
    End Function

    Public ReadOnly Property Count() As Integer Implements ICollection.Count
        Get
            Count = moHA.Count
        End Get
    End Property
    Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return moHA.IsSynchronized
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return moHA.SyncRoot
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moHA.GetEnumerator()
    End Function

    ''' <summary>
    ''' Every action stored through Add is hooked here, so its updates surface as this collection's
    ''' events.
    ''' </summary>
    Private Sub RegisterOrderReviseAction(ByVal poOrderReviseAction As OrderReviseAction)
        AddHandler poOrderReviseAction.OrderUpdate, AddressOf OnOrderUpdate
        AddHandler poOrderReviseAction.ReviseToMarketPriceChanged, AddressOf OnReviseToMarketPriceChanged
        AddHandler poOrderReviseAction.InstantFillChanged, AddressOf OnInstantFillChanged
        AddHandler poOrderReviseAction.InstantTriggerChanged, AddressOf OnInstantTriggerChanged
    End Sub
    ''' <summary>
    ''' Must detach the same four handlers attached in RegisterOrderReviseAction, or removed actions
    ''' would keep calling these handlers.
    ''' </summary>
    Private Sub UnregisterOrderReviseAction(ByVal poOrderReviseAction As OrderReviseAction)
        RemoveHandler poOrderReviseAction.OrderUpdate, AddressOf OnOrderUpdate
        RemoveHandler poOrderReviseAction.InstantFillChanged, AddressOf OnInstantFillChanged
        RemoveHandler poOrderReviseAction.InstantTriggerChanged, AddressOf OnInstantTriggerChanged
        RemoveHandler poOrderReviseAction.ReviseToMarketPriceChanged, AddressOf OnReviseToMarketPriceChanged
    End Sub

    ''' <summary>
    ''' Order updates are passed on for every action, whether or not it is working.
    ''' </summary>
    Private Sub OnOrderUpdate(ByVal poOrderReviseAction As OrderReviseAction)
        RaiseEvent OrderUpdate(poOrderReviseAction)
    End Sub
    ''' <summary>
    ''' This and the two handlers below pass the change on only while the action is working, so
    ''' changes on inactive actions are dropped.
    ''' </summary>
    Private Sub OnInstantFillChanged(ByVal poOrderAction As OrderAction)
        If poOrderAction.IsWorking Then
            RaiseEvent InstantFillChanged(poOrderAction)
        End If
    End Sub
    Private Sub OnInstantTriggerChanged(ByVal poOrderAction As OrderAction)
        If poOrderAction.IsWorking Then
            RaiseEvent InstantTriggerChanged(poOrderAction)
        End If
    End Sub

    Private Sub OnReviseToMarketPriceChanged(ByVal poOrderAction As OrderAction)
        If poOrderAction.IsWorking Then
            RaiseEvent ReviseToMarketPriceChanged(poOrderAction)
        End If
    End Sub

End Class
