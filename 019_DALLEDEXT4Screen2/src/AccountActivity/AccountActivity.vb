' Keeps a bounded, time-ordered log of order, fill, message and spreader activity for the accounts
' held by the global core, and announces each addition and trim through events. Account order
' events and core notifications arrive through handlers and are wrapped as AccountActivityItem
' records. Each record is keyed by a strictly rising sequence number from GetNextSeqNumber and
' stored in one of four sorted lists. After each insert the list is cut back to MaxItems by
' dropping its lowest keys, which are its oldest entries, and the add event is raised before the
' matching remove event. Text messages are stored twice, in the message list and the order list,
' and readers take array snapshots through the Get methods.
Option Explicit On
Imports DALLEDEX.APIPlus

Namespace AccountActivity
    ''' <summary>
    ''' Because every list is keyed by a rising sequence number, enumerating a list's Values always
    ''' walks its entries from oldest to newest, which the trimming loops rely on.
    ''' </summary>
    Public Class AccountActivity
        Implements IDisposable
        ''' <summary>
        ''' Batch events carry an ArrayList of AccountActivityItem; the single-item events carry one
        ''' new item. OrderItemAdd is raised only for text messages, which are mirrored into the
        ''' order list.
        ''' </summary>
        Public Event OrderItemsAdd(ByVal poActivityUpdates As System.Collections.ArrayList)
        Public Event OrderItemAdd(ByVal poActivityItem As AccountActivityItem)

        Public Event FillItemAdd(ByVal poActivityItem As AccountActivityItem)
        Public Event MessageItemAdd(ByVal poActivityItem As AccountActivityItem)
        Public Event SpreaderItemAdd(ByVal poActivityItem As AccountActivityItem)
        Public Event OrderItemsRemove(ByVal poActivityUpdates As System.Collections.ArrayList)
        Public Event FillItemsRemove(ByVal poActivityUpdates As System.Collections.ArrayList)
        Public Event MessageItemsRemove(ByVal poActivityUpdates As System.Collections.ArrayList)
        Public Event SpreaderItemsRemove(ByVal poActivityUpdates As System.Collections.ArrayList)
        Public Event ActivityCleared()
        ''' <summary>
        ''' Each list maps a Long SeqID to its AccountActivityItem; a duplicate key would make
        ''' SortedList.Add throw, so keys must come from GetNextSeqNumber.
        ''' </summary>
        Private mslFill As New System.Collections.SortedList()
        Private mslOrder As New System.Collections.SortedList()
        Private mslMessage As New System.Collections.SortedList()
        Private mslSpreader As New System.Collections.SortedList()
        Private miCurSeqNumber As Integer

        ''' <summary>
        ''' Pairs an item's display time with its sequence number so a sorted view can order rows by
        ''' time, and by sequence when a time is missing.
        ''' </summary>
        Public Class SeqTime
            Implements IComparable
            Private mdtTime As DateTimeDisplay
            Private mlSeqID As Long
            Public Sub New(ByVal pdtTime As DateTimeDisplay, ByVal plSeqID As Long)
                mdtTime = pdtTime
                mlSeqID = plSeqID
            End Sub

            Public Property SeqID As Long
                Get
                    Return Me.mlSeqID
                End Get
                Set(value As Long)
                    Me.mlSeqID = value
                End Set
            End Property
            Public ReadOnly Property Time As DateTimeDisplay
                Get
                    Return mdtTime
                End Get
            End Property

            ''' <summary>
            ''' Compares by time only when both sides carry a real time; if either SystemDate has
            ''' zero ticks it compares sequence numbers instead. Example: a message stamped at 14:05
            ''' against an item with no time compares their SeqIDs, say 500 against 900, giving a
            ''' negative result.
            ''' </summary>
            Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
                If Not (obj Is Nothing) AndAlso TypeOf (obj) Is SeqTime Then

                    Dim loSeqTime As SeqTime = DirectCast(obj, SeqTime)
                    If loSeqTime.Time.SystemDate.Ticks = 0 OrElse Me.Time.SystemDate.Ticks = 0 Then
                        Return Me.SeqID.CompareTo(loSeqTime.SeqID)
                    Else
                        Return Me.Time.CompareTo(loSeqTime.Time)
                    End If
                End If
                ' Nothing or a non-SeqTime argument returns 1, so this instance sorts after it.
                Return 1
            End Function

            Public Overrides Function ToString() As String

                ' An unset local time shows as an empty cell rather than a midnight time.
                If mdtTime.LocalDate.Ticks = 0 Then
                    Return ""
                End If

                ' Formats as a 12-hour clock with seconds, for example 2:05:09 PM.
                Return String.Format("{0:h:mm:ss tt}", mdtTime.LocalDate)
            End Function

        End Class
        ''' <summary>
        ''' One row of activity: either a snapshot of an order's display values, or a text message
        ''' with an importance flag and no order.
        ''' </summary>
        Public Class AccountActivityItem
            Private moOrder As Order
            Private mstrActivity As String
            Private mblnImportant As Boolean
            Private miFillVolume As Integer
            Private mstrFillPrice As String
            Private miTotalFillVolume As Integer
            Private miWorkingVolume As Integer
            Private mstrSummary_OrderType As String
            Private mstrFills As String
            Private mstrChange As String
            Private mstrSummary_Volume As String
            Private mdtTradeDate As Date
            Private mstrOrderID As String
            Private mstrStatus As String
            Private mstrFirm As String
            Private meActivityType As AccountActivityType = AccountActivityType.Message
            Private moSeqTime As SeqTime

            ''' <summary>
            ''' Copies the order's display values at construction time, so later changes to the
            ''' order do not alter these fields; only ToArray reads some columns live from the
            ''' order.
            ''' </summary>
            Public Sub New(ByVal poOrder As Order, ByVal plSeqID As Long, Optional peActivityType As AccountActivityType = AccountActivityType.Order)
                If (poOrder IsNot Nothing) Then
                    With poOrder
                        moOrder = poOrder
                        meActivityType = peActivityType
                        moSeqTime = New SeqTime(.Display.Time, plSeqID)
                        mstrOrderID = .UniqueID
                        ' The fill volume and price come from the last trade in the list, the most
                        ' recent fill; with no trades the volume is 0 and the price empty.
                        If .Trades.Trades.Count > 0 Then
                            miFillVolume = .Trades.Trades(.Trades.Trades.Count - 1).Display.Volume
                            mstrFillPrice = .Trades.Trades(.Trades.Trades.Count - 1).Display.Price
                        Else
                            miFillVolume = 0
                            mstrFillPrice = ""
                        End If

                        ' The fill text starts with the Fill property, which reads the volume and
                        ' price set just above, so those must be assigned first; with a volume of
                        ' 0 Fill is empty and the text begins with a comma.
                        If meActivityType = AccountActivityType.Fill Then
                            mstrStatus = "Fill"
                            mstrActivity = Fill & ", " & .Display.Market & ", " & .Display.BuySell.ToString &
                                ", " & .Display.Summary_OrderType & ", " & ResourceManager.GetResourceString(Me.GetType(), "Vol") & ":" & .Display.Summary_Volume
                        Else
                            ' Non-fill rows take the order's own status and append fills only when
                            ' trades exist, and activation details only when activation is not
                            ' immediate.
                            mstrStatus = .Display.Summary_Status
                            mstrActivity = .Display.Market & ", " & .Display.BuySell.ToString & ", " & ResourceManager.GetResourceString(Me.GetType(), "Vol") & ":" &
                                .Display.Summary_Volume & ", " & .Display.Summary_OrderType
                            If .Trades.Trades.Count > 0 Then
                                mstrActivity &= ", " & ResourceManager.GetResourceString(Me.GetType(), "Fills") & ":" & .Display.Fills
                            End If
                            If .Activation.Type <> ActivationType.Immediate Then
                                mstrActivity &= ", " & ResourceManager.GetResourceString(Me.GetType(), "Act") & ": " & .Display.Summary_Activation
                            End If
                        End If

                        miTotalFillVolume = .Display.TotalFillVolume
                        miWorkingVolume = .Display.WorkingVolume
                        mstrSummary_OrderType = .Display.Summary_OrderType
                        mstrFills = .Display.Fills
                        mstrChange = .Display.ChangeDisplay
                        mstrSummary_Volume = .Display.Summary_Volume
                        mdtTradeDate = .Display.TradeDate
                        mstrFirm = .Display.Firm
                    End With
                Else
                    ' Raises an error instead of building an item with no order; callers pass
                    ' Nothing only through the text constructor.
                    Err.Raise(-2147221503, Me, "AccountActivity constructor Order parameter can not be nothing")
                End If
            End Sub
            ''' <summary>
            ''' Text items are stamped with the current high-resolution time, so they sort by time
            ''' against orders; OrderID, Status and the volume fields stay at their defaults.
            ''' </summary>
            Public Sub New(ByVal pstrActivityMessage As String, ByVal pblnImportant As Boolean, ByVal plSeqID As Long, Optional peActivityType As AccountActivityType = AccountActivityType.Message)
                moOrder = Nothing
                mstrActivity = pstrActivityMessage
                mblnImportant = pblnImportant
                meActivityType = peActivityType
                moSeqTime = New SeqTime(DateTimeDisplay.Create(HighResolutionDateTime.Now), plSeqID)
            End Sub
            Public ReadOnly Property Order As Order
                Get
                    Return moOrder
                End Get
            End Property

            Public ReadOnly Property Activity As String
                Get
                    Return mstrActivity
                End Get
            End Property
            Public ReadOnly Property Important As Boolean
                Get
                    Return mblnImportant
                End Get
            End Property

            Public ReadOnly Property ActivityType As AccountActivityType
                Get
                    Return meActivityType
                End Get
            End Property

            Public ReadOnly Property SeqTime As SeqTime
                Get
                    Return moSeqTime
                End Get
            End Property

            Public ReadOnly Property OrderID As String
                Get
                    Return mstrOrderID
                End Get
            End Property

            Public ReadOnly Property Change As String
                Get
                    Return mstrChange
                End Get
            End Property
            Public ReadOnly Property Firm As String
                Get
                    Return Me.mstrFirm
                End Get
            End Property
            Public ReadOnly Property WorkingVolume As Integer
                Get
                    Return miWorkingVolume
                End Get
            End Property
            Public ReadOnly Property TotalFillVolume As Integer
                Get
                    Return miTotalFillVolume
                End Get
            End Property
            Public ReadOnly Property FillVolume As Integer
                Get
                    Return miFillVolume
                End Get

            End Property
            ''' <summary>
            ''' Returns the last fill as a combined volume and price display, or an empty string
            ''' when the order had no trade.
            ''' </summary>
            Public ReadOnly Property Fill As String
                Get
                    If miFillVolume > 0 Then
                        Return Util.GetVolumePriceDisplay(miFillVolume, mstrFillPrice)
                    Else
                        Return ""
                    End If

                End Get
            End Property
            Public ReadOnly Property Summary_Volume As String
                Get
                    Return Me.mstrSummary_Volume
                End Get
            End Property

            Public ReadOnly Property Summary_OrderType As String
                Get
                    Return Me.mstrSummary_OrderType
                End Get
            End Property

            Public ReadOnly Property Fills As String
                Get
                    Return mstrFills
                End Get
            End Property
            Public ReadOnly Property TradeDate() As Date
                Get
                    Return mdtTradeDate
                End Get
            End Property

            Public ReadOnly Property Status As String
                Get
                    Return mstrStatus
                End Get
            End Property
            ''' <summary>
            ''' Builds one grid row. Slot 0 is the SeqTime, slot 1 the item itself, slot 2 the
            ''' status, slot 3 the activity text and slot 4 the importance flag in both branches.
            ''' </summary>
            Public Function ToArray() As Object()
                Dim loObjects(23) As Object

                If moOrder IsNot Nothing Then
                    Dim loTradeDate As Object = Nothing

                    ' A trade date with zero ticks is left as Nothing so the cell shows blank
                    ' rather than a minimum date.
                    If moOrder.Display.TradeDate.Ticks <> 0 Then
                        loTradeDate = moOrder.Display.TradeDate
                    End If

                    ' This branch replaces the preallocated array with its own row and reads
                    ' submit time, current volume, exchange ID, market description, user and
                    ' account details from the live order.
                    loObjects = New Object() {moSeqTime, Me, Status, Activity, Important, moOrder.Display.SubmitTime.LocalDate, moOrder.Display.BuySell, Change, WorkingVolume,
                    TotalFillVolume, FillVolume, Fill, Fills, moOrder.Display.CurrentVolume, moOrder.Display.Summary_OrderType, moOrder.Display.ExchangeID,
                    moOrder.Market.Display.Description(True), loTradeDate, Firm, moOrder.Username, moOrder.Display.Account, moOrder.Display.AccountNumber, Nothing}
                Else
                    ' A message row fills only slots 0, 1, 3 and 4 and leaves the rest Nothing; an
                    ' empty message leaves the whole row Nothing.
                    If mstrActivity <> "" Then
                        loObjects(0) = moSeqTime
                        loObjects(1) = Me
                        loObjects(3) = Activity
                        loObjects(4) = Important
                    End If
                End If


                Return loObjects
            End Function
        End Class

        ''' <summary>
        ''' The cap applied to each of the four lists on its own.
        ''' </summary>
        Public ReadOnly Property MaxItems As Integer
            Get
                Return miMaxItems
            End Get
        End Property
        ''' <summary>
        ''' With no global core, no handlers are attached, moAccounts stays Nothing and the cap
        ''' keeps its field default of 10000 whatever was passed.
        ''' </summary>
        Public Sub New(Optional ByVal piMaxItems As Integer = 10000)
            If (modMain.GlobalCore IsNot Nothing) Then
                ' Assigning the WithEvents field is what attaches the Handles methods for order
                ' updates, additions and fills.
                Me.moAccounts = modMain.GlobalCore.Accounts
                miMaxItems = piMaxItems
                AddHandler modMain.GlobalCore.Notification, AddressOf Me.OnCoreNotification
                ' Spreader notifications are subscribed only for users in the strategy role;
                ' Dispose checks the same condition before removing the handler.
                If (modMain.GlobalCore.Host.UserData.InRoleStrategy) Then
                    AddHandler modMain.GlobalCore.SpreaderNotification, AddressOf Me.OnCoreSpreaderNotification
                End If
            End If
        End Sub

        ''' <summary>
        ''' Setting this field attaches or detaches the OrderUpdate, OrderAdded and OrderFill
        ''' handlers below.
        ''' </summary>
        Private WithEvents moAccounts As AccountList
        Private miMaxItems As Integer = 10000
        Private mlLastTicks As Long
        ''' <summary>
        ''' Uses the current tick count when the clock has moved past the last key, otherwise last
        ''' key plus one, so keys strictly rise even within one tick. Example: two calls at tick
        ''' 1000 return 1000 and 1001, and a third call at tick 1001 returns 1002.
        ''' </summary>
        Private Function GetNextSeqNumber() As Long
            Try
                Dim llNow As Long = HighResolutionDateTime.Now.Ticks
                If (llNow > mlLastTicks) Then
                    mlLastTicks = llNow
                Else
                    mlLastTicks = mlLastTicks + 1
                End If

                Return mlLastTicks
            Catch ex As Exception
                ' After a logged exception the function falls through and returns the Long default
                ' of 0.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Function

        ''' <summary>
        ''' Wraps every order in the batch as an item, stores them in the order list, trims the list
        ''' and raises one add event for the whole batch; when nothing is given no event is raised.
        ''' </summary>
        Private Sub AddOrderActivity(ByVal poAccount As Account, ByVal poOrders As OrderList.UpdateList)
            Try
                Dim loNewActivityUpdate As AccountActivityItem = Nothing
                Dim loNewActivityUpdates As System.Collections.ArrayList = Nothing
                Dim loRemoveActivityUpdates As New System.Collections.ArrayList
                If (poOrders IsNot Nothing) Then
                    loNewActivityUpdates = New System.Collections.ArrayList
                    loRemoveActivityUpdates = New ArrayList


                    For liIdx As Integer = 0 To poOrders.Count - 1

                        loNewActivityUpdate = New AccountActivityItem(poOrders.Item(liIdx), Me.GetNextSeqNumber)
                        loNewActivityUpdates.Add(loNewActivityUpdate)
                        ' Each item gets its own sequence number, so items from one batch keep
                        ' their batch order in the list.
                        Me.mslOrder.Add(loNewActivityUpdate.SeqTime.SeqID, loNewActivityUpdate)
                    Next

                    'Need to Remove Any Records that exceed the Max Items
                    If Me.mslOrder.Count > miMaxItems Then
                        ' Collects the lowest keys until the count removed equals Count minus
                        ' MaxItems. Example: with a cap of 10000 and 10003 entries the bound is 2,
                        ' so the loop exits after collecting 3, leaving 10000.
                        Dim liCount As Integer = 0
                        For Each loRemoveItem As AccountActivityItem In mslOrder.Values
                            loRemoveActivityUpdates.Add(loRemoveItem)
                            liCount = liCount + 1
                            'Max - Count = 0 , where to 0 we want to <=
                            If liCount > (mslOrder.Count - miMaxItems - 1) Then Exit For
                        Next
                        ' Removal happens in a second loop because removing from the SortedList
                        ' while enumerating its Values would break the enumerator.
                        For Each loRemoveItem As AccountActivityItem In loRemoveActivityUpdates
                            mslOrder.Remove(loRemoveItem.SeqTime.SeqID)
                        Next
                    End If
                    ' The add event fires before the remove event, and when a batch alone exceeds
                    ' the cap its own oldest items can appear in both.
                    If loNewActivityUpdates.Count > 0 Then
                        RaiseEvent OrderItemsAdd(loNewActivityUpdates)
                    End If
                    If loRemoveActivityUpdates.Count > 0 Then
                        RaiseEvent OrderItemsRemove(loRemoveActivityUpdates)
                    End If

                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Logs one fill row for the order, keyed by a new sequence number, and trims the fill list
        ''' the same way as the order list.
        ''' </summary>
        Private Sub AddOrderFillActivity(ByVal poOrder As Order)
            Try
                Dim loNewActivityUpdate As AccountActivityItem = Nothing
                Dim loRemoveActivityUpdates As New ArrayList
                If (poOrder IsNot Nothing) Then
                    loNewActivityUpdate = New AccountActivityItem(poOrder, Me.GetNextSeqNumber, AccountActivityType.Fill)
                    Me.mslFill.Add(loNewActivityUpdate.SeqTime.SeqID, loNewActivityUpdate)
                    'Need to Remove Any Records that exceed the Max Items
                    If Me.mslFill.Count > miMaxItems Then
                        Dim liCount As Integer = 0
                        For Each loRemoveItem As AccountActivityItem In mslFill.Values
                            loRemoveActivityUpdates.Add(loRemoveItem)
                            liCount = liCount + 1
                            'Max - Count = 0 , where to 0 we want to <=
                            If liCount > (mslFill.Count - miMaxItems - 1) Then Exit For
                        Next
                        For Each loRemoveItem As AccountActivityItem In loRemoveActivityUpdates
                            mslFill.Remove(loRemoveItem.SeqTime.SeqID)
                        Next
                    End If

                    ' FillItemAdd is raised for every new fill, while FillItemsRemove is raised
                    ' only when the trim dropped something.
                    RaiseEvent FillItemAdd(loNewActivityUpdate)

                    If loRemoveActivityUpdates.Count > 0 Then
                        RaiseEvent FillItemsRemove(loRemoveActivityUpdates)
                    End If

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Ignores text that is empty or all spaces; otherwise the same item goes into both the
        ''' message list and the order list under one key.
        ''' </summary>
        Private Sub AddTextActivity(ByVal psText As String, ByVal pblnImportant As Boolean)
            Try
                Dim loNewActivityUpdate As AccountActivityItem = Nothing
                If Trim(psText) <> "" Then
                    loNewActivityUpdate = New AccountActivityItem(psText, pblnImportant, Me.GetNextSeqNumber, AccountActivityType.Message)
                    Me.mslMessage.Add(loNewActivityUpdate.SeqTime.SeqID, loNewActivityUpdate)
                    ' Sharing the item means an order view shows messages in time order among its
                    ' orders.
                    mslOrder.Add(loNewActivityUpdate.SeqTime.SeqID, loNewActivityUpdate)
                    Dim loRemoveItems As New System.Collections.ArrayList
                    Dim loRemoveOrderItems As New System.Collections.ArrayList

                    'Need to Remove Any Records that exceed the Max Items
                    If Me.mslMessage.Count > miMaxItems Then
                        Dim liCount As Integer = 0
                        For Each loRemoveItem As AccountActivityItem In mslMessage.Values
                            loRemoveItems.Add(loRemoveItem)
                            'Max - Count = 0 , where to 0 we want to <=
                            liCount = liCount + 1
                            If liCount > (mslMessage.Count - miMaxItems - 1) Then Exit For
                        Next
                    End If

                    'Need to Remove Any Records that exceed the Max Items
                    If mslOrder.Count > miMaxItems Then
                        Dim liCount As Integer = 0
                        For Each loRemoveItem As AccountActivityItem In mslOrder.Values
                            loRemoveOrderItems.Add(loRemoveItem)
                            'Max - Count = 0 , where to 0 we want to <=
                            liCount = liCount + 1
                            If liCount > (mslOrder.Count - miMaxItems - 1) Then Exit For
                        Next
                    End If
                    ' Each list is trimmed by its own count, so a message may leave the order list
                    ' while it stays in the message list, or the other way round.
                    For Each loRemoveItem As AccountActivityItem In loRemoveItems
                        Me.mslMessage.Remove(loRemoveItem.SeqTime.SeqID)
                    Next
                    For Each loRemoveItem As AccountActivityItem In loRemoveOrderItems
                        Me.mslOrder.Remove(loRemoveItem.SeqTime.SeqID)
                    Next

                    ' Both add events are raised before either remove event.
                    RaiseEvent MessageItemAdd(loNewActivityUpdate)
                    RaiseEvent OrderItemAdd(loNewActivityUpdate)

                    If loRemoveItems.Count > 0 Then
                        RaiseEvent MessageItemsRemove(loRemoveItems)
                    End If

                    If loRemoveOrderItems.Count > 0 Then
                        RaiseEvent OrderItemsRemove(loRemoveOrderItems)
                    End If

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Logs spreader text only in the spreader list, with the same blank check, key rule and
        ''' trimming as messages.
        ''' </summary>
        Private Sub AddSpreaderActivity(ByVal psText As String, ByVal pblnImportant As Boolean)
            Try
                Dim loNewActivityUpdate As AccountActivityItem = Nothing
                If Trim(psText) <> "" Then
                    loNewActivityUpdate = New AccountActivityItem(psText, pblnImportant, Me.GetNextSeqNumber, AccountActivityType.Spreader)
                    Me.mslSpreader.Add(loNewActivityUpdate.SeqTime.SeqID, loNewActivityUpdate)
                    Dim loRemoveItems As New ArrayList

                    'Need to Remove Any Records that exceed the Max Items
                    If Me.mslSpreader.Count > miMaxItems Then
                        Dim liCount As Integer = 0
                        For Each loRemoveItem As AccountActivityItem In mslSpreader.Values
                            loRemoveItems.Add(loRemoveItem)
                            'Max - Count = 0 , where to 0 we want to <=
                            liCount = liCount + 1
                            If liCount > (mslSpreader.Count - miMaxItems - 1) Then Exit For
                        Next
                    End If

                    For Each loRemoveItem As AccountActivityItem In loRemoveItems
                        Me.mslSpreader.Remove(loRemoveItem.SeqTime.SeqID)

                    Next
                    RaiseEvent SpreaderItemAdd(loNewActivityUpdate)

                    If loRemoveItems.Count > 0 Then
                        RaiseEvent SpreaderItemsRemove(loRemoveItems)
                    End If

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub
        ''' <summary>
        ''' Activity on the global account and on account groups is not logged: they pass on their
        ''' members' orders and fills, which their own accounts log.
        ''' </summary>
        Private Shared Function IsLogged(ByVal poAccount As Account) As Boolean
            Return poAccount.Type <> Account.AccountType.Global AndAlso poAccount.Type <> Account.AccountType.Group
        End Function
        ''' <summary>
        ''' Only accounts passing IsLogged are logged, and an update with no list is ignored.
        ''' </summary>
        Private Sub OnOrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moAccounts.OrderUpdate
            If IsLogged(e.Account) Then
                If Not e.UpdateList Is Nothing Then
                    AddOrderActivity(e.Account, e.UpdateList)
                End If
            End If
        End Sub
        Private Sub OnOrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moAccounts.OrderAdded
            ' Added orders follow the same path as updates, and the same accounts are skipped here
            ' too.
            If IsLogged(poAccount) Then
                If poOrders IsNot Nothing Then
                    AddOrderActivity(poAccount, poOrders)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Logs the whole order as a fill row; the trade argument is not used, and the fill shown
        ''' is the order's last trade.
        ''' </summary>
        Private Sub OnOrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moAccounts.OrderFill
            If IsLogged(poAccount) Then
                If (Not poOrder Is Nothing) Then
                    AddOrderFillActivity(poOrder)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Logs the orders the accounts already hold, and the fill of each filled one, so a window
        ''' opened during the day lists the day so far.
        ''' </summary>
        Friend Sub AddExistingActivity()
            ' With no account list there is nothing to log.
            If moAccounts Is Nothing Then Exit Sub
            ' Holds the host's read lock for the whole walk over accounts, positions and orders;
            ' the Finally block releases it even on an exception.
            modMain.GlobalCore.Host.EnterReadLock("AccountActivity::AddExistingActivity", -1)
            Try
                For Each loAccount As Account In moAccounts
                    If Not IsLogged(loAccount) Then Continue For
                    For Each loPosition As Position In loAccount.Positions
                        Dim loOrders As New OrderList.UpdateList(loAccount, loPosition.Market)
                        ' The orders are read from Clone.Values and gathered into one batch per
                        ' position, so each position raises one OrderItemsAdd.
                        For Each loOrder As Order In loPosition.Orders.Clone.Values
                            loOrders.Add(loOrder)
                        Next
                        If loOrders.Count = 0 Then Continue For
                        ' Each call adds the orders again under new keys, so calling this twice
                        ' lists every order twice.
                        AddOrderActivity(loAccount, loOrders)
                        For Each loOrder As Order In loOrders
                            ' After the order rows, a fill row is added for each order with at
                            ' least one trade, giving fill rows later keys than their orders.
                            If loOrder.Trades.Trades.Count > 0 Then AddOrderFillActivity(loOrder)
                        Next
                    Next
                Next
            Finally
                modMain.GlobalCore.Host.ExitLock("AccountActivity::AddExistingActivity")
            End Try
        End Sub
        ''' <summary>
        ''' Core notification text is logged as a message, mirrored into the order list.
        ''' </summary>
        Private Sub OnCoreNotification(ByVal psText As String, ByVal pbImportant As Boolean)
            AddTextActivity(psText, pbImportant)
        End Sub
        Private Sub OnCoreSpreaderNotification(ByVal psText As String, ByVal pbImportant As Boolean)
            AddSpreaderActivity(psText, pbImportant)
        End Sub
        Public Function GetFillItems() As AccountActivityItem()
            ' Returns a snapshot ordered oldest first; an empty list gives a zero-length array,
            ' and later adds do not change the returned array.
            Dim laItems(mslFill.Count - 1) As AccountActivityItem
            mslFill.Values.CopyTo(laItems, 0)
            Return laItems
        End Function
        Public Function GetOrderItems() As AccountActivityItem()
            Dim laItems(mslOrder.Count - 1) As AccountActivityItem
            mslOrder.Values.CopyTo(laItems, 0)
            Return laItems
        End Function
        Public Function GetMessageItems() As AccountActivityItem()
            Dim laItems(mslMessage.Count - 1) As AccountActivityItem
            mslMessage.Values.CopyTo(laItems, 0)
            Return laItems
        End Function
        Public Function GetSpreaderItems() As AccountActivityItem()
            Dim laItems(mslSpreader.Count - 1) As AccountActivityItem
            mslSpreader.Values.CopyTo(laItems, 0)
            Return laItems
        End Function

#Region " IDisposable Support "
        ''' <summary>
        ''' Detaches from the core so the object stops receiving order and notification events; the
        ''' stored lists are left as they are.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not (modMain.GlobalCore Is Nothing) Then
                ' Clearing the WithEvents field removes the three account handlers.
                Me.moAccounts = Nothing
                RemoveHandler modMain.GlobalCore.Notification, AddressOf Me.OnCoreNotification
                ' Mirrors the constructor's role check so the spreader handler is removed only
                ' when it was attached.
                If (modMain.GlobalCore.Host.UserData.InRoleStrategy) Then
                    RemoveHandler modMain.GlobalCore.SpreaderNotification, AddressOf Me.OnCoreSpreaderNotification
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
