' Groups a position's time-activated orders into buckets, one per time interval, so that held buy
' and sell orders and their working volumes can be queried or pulled by submit time. A submit time
' is floored to a multiple of the interval and formatted into a string ID; moHA keeps the buckets
' by that ID, and moOrders maps each held order's UniqueID to the bucket that holds it. The
' Position's order events feed AddOrder, UpdateOrder and RemoveOrder. Each event collects the
' buckets it touched in a TimeActUpdates and raises TimeActUpdate only if one changed.
' PositionComplete rebuilds everything under the host write lock and raises TimeActRefresh.
Imports System.Collections


Public Class PositionTimeActOrders
	Implements IDisposable


	''' <summary>
	''' Carries the de-duplicated set of buckets that changed during one position event; a bucket
	''' emptied by the event is still included even though it has already left moHA.
	''' </summary>
	Public Delegate Sub TimeActUpdateEventHandler(poTimeActUpdates As TimeActUpdates)
	Public Event TimeActUpdate As TimeActUpdateEventHandler

	''' <summary>
	''' Signals that every bucket was rebuilt from the position's order list, so listeners should
	''' re-read rather than apply a delta.
	''' </summary>
	Public Delegate Sub TimeActRefreshEventHandler()
	Public Event TimeActRefresh As TimeActRefreshEventHandler

	''' <summary>
	''' Members count up from Sec = 1, so Year is 6.
	''' </summary>
	Public Enum TimeResolutionType
		Sec = 1
		Min
		Hour
		Day
		Month
		Year
	End Enum


	Private moHost As Host
	Private WithEvents moPosition As Position
	Private moTimeInterval As TimeSpan

	''' <summary>
	''' Buckets keyed by interval ID; a bucket is dropped from here as soon as it has no buys and no
	''' sells.
	''' </summary>
	Private moHA As New HashArrayList
	''' <summary>
	''' UniqueID to bucket, for held orders only; a missing entry tells UpdateOrder to treat the
	''' order as new.
	''' </summary>
	Private moOrders As New HashArrayList


	''' <summary>
	''' The WithEvents field is assigned before InitOrders, so the position's handlers are live from
	''' here on; the TimeActRefresh raised during construction reaches no handler because none can
	''' be attached yet.
	''' </summary>
	Friend Sub New(poHost As Host, poPosition As Position, poTimeInterval As TimeSpan)
		moHost = poHost
		moPosition = poPosition
		moTimeInterval = poTimeInterval
		InitOrders()
	End Sub


	Private Sub InitOrders()
		moHost.EnterWriteLock("PositionTimeActOrders::InitOrders")

		Try
			' Both maps are cleared together so that no UniqueID can point at a bucket that is no
			' longer in moHA.
			moOrders.Clear()
			moHA.Clear()

			Dim loUpdates As New TimeActUpdates
			Dim loOrder As Order

			For Each loOrder In moPosition.Orders
				AddOrder(loOrder, loUpdates)
			Next

			' The collected updates are discarded; after a rebuild, listeners get only the refresh
			' event.
			RaiseEvent TimeActRefresh()

		Finally
			moHost.ExitLock("PositionTimeActOrders::InitOrders")

		End Try

	End Sub


	Private Sub moPosition_OrderAdded(poPosition As Position, poOrders As OrderList.UpdateList) Handles moPosition.OrderAdded

		Dim loUpdates As New TimeActUpdates

		For i As Integer = 0 To poOrders.Count - 1
			Dim loOrder As Order = poOrders(i)
			' Only held or initialised time-activated orders go on; UpdateOrder adds any order not
			' yet tracked.
			If (loOrder.Status = OrderStatus.Held Or loOrder.Status = OrderStatus.Initialised) AndAlso loOrder.Activation.Type = ActivationType.Time Then
				UpdateOrder(loOrder, loUpdates)
			End If
		Next

		If loUpdates.Count > 0 Then
			RaiseEvent TimeActUpdate(loUpdates)
		End If

	End Sub


	Private Sub moPosition_OrderUpdate(sender As Object, e As OrderUpdateEventArgs) Handles moPosition.OrderUpdate
		Dim loUpdate As New TimeActUpdates
		' Every order in the list is passed on, tracked or not; for untracked orders, AddOrder
		' applies its own activation-type check.
		For Each loOrder As Order In e.UpdateList
			UpdateOrder(loOrder, loUpdate)
		Next

		If loUpdate.Count > 0 Then RaiseEvent TimeActUpdate(loUpdate)

	End Sub


	Private Sub moPosition_OrderRemoved(poPosition As Position, poOrders As OrderList.UpdateList) Handles moPosition.OrderRemoved

		Dim loUpdates As New TimeActUpdates

		' Only orders present in moOrders change anything; the rest are ignored by RemoveOrder.
		For Each loOrder As Order In poOrders
			RemoveOrder(loOrder, loUpdates)
		Next

		If loUpdates.Count > 0 Then
			RaiseEvent TimeActUpdate(loUpdates)
		End If


	End Sub

	Private Sub moPosition_PositionComplete(poPosition As Position) Handles moPosition.PositionComplete
		InitOrders()
	End Sub


	Default Public ReadOnly Property Item(index As Integer) As TimeActOrders
		Get
			Return moHA(index)
		End Get
	End Property

	Default Public ReadOnly Property Item(TimeIntervalID As String) As TimeActOrders
		Get
			Return moHA(TimeIntervalID)
		End Get
	End Property


	''' <summary>
	''' Floors the date to this object's interval first, so any time within an interval finds the
	''' same bucket.
	''' </summary>
	Default Public ReadOnly Property Item(pDate As Date) As TimeActOrders
		Get
			Return moHA(GetIntervalID(pDate))
		End Get
	End Property

	Public ReadOnly Property Count As Integer
		Get
			Return moHA.Count
		End Get
	End Property


	Public Function GetEnumerator() As IEnumerator
		Return moHA.GetEnumerator()
	End Function


	Public Sub CopyTo(array As Array, index As Integer)
		moHA.CopyTo(array, index)
	End Sub


	Public ReadOnly Property IsSynchronized As Boolean
		Get
			Return moHA.IsSynchronized
		End Get
	End Property

	Public Function GetDateAtResolution(pDate As DateTime) As DateTime
		GetDateAtResolution = GetDateAtResolution(pDate, moTimeInterval)
	End Function

	''' <summary>
	''' Floors the ticks to a whole multiple of the interval. Example: with a one-minute interval
	''' (600,000,000 ticks), 10:15:42 becomes 10:15:00. A zero interval yields NaN, which
	''' Convert.ToInt64 rejects with an exception.
	''' </summary>
	Public Shared Function GetDateAtResolution(pDate As DateTime, pTimeInterval As TimeSpan) As DateTime
		Return New DateTime(Convert.ToInt64(Int(pDate.Ticks / pTimeInterval.Ticks) * pTimeInterval.Ticks))
	End Function

	Public Function GetIntervalID(pDate As DateTime) As String
		GetIntervalID = GetIntervalID(pDate, moTimeInterval)
	End Function

	''' <summary>
	''' Two dates in the same interval give the same ID, and that ID is the key used in moHA.
	''' </summary>
	Public Shared Function GetIntervalID(pDate As DateTime, pTimeInterval As TimeSpan) As String
		Return FormatDate(GetDateAtResolution(pDate, pTimeInterval))
	End Function

	''' <summary>
	''' Skips orders that are not time-activated or have no submit time. For a held order it gets or
	''' creates the bucket, adds the order and records it in moOrders. Otherwise Update only removes
	''' the order, and a bucket left empty is dropped again.
	''' </summary>
	Private Sub AddOrder(poOrder As Order, poUpdates As TimeActUpdates)

		If poOrder.Activation.Type = ActivationType.Time AndAlso poOrder.Activation.SubmitTime.Ticks > 0 Then

			Dim loActOrders As TimeActOrders = Nothing
			Try
				loActOrders = CreateTimeActOrders(poOrder.Activation.SubmitTime)
				loActOrders.Update(poOrder)
				If poOrder.Status = OrderStatus.Held Then
					moOrders.Add(loActOrders, poOrder.UniqueID)
				Else
					' Setting loActOrders to Nothing makes poUpdates.Add ignore it, so a non-held
					' order produces no update.
					CheckTimeIntervalNeeded(loActOrders)
					loActOrders = Nothing
				End If
			Catch ex As Exception
				' After a failure, whatever bucket was obtained before the exception is still
				' passed to poUpdates.Add.
				Trace.WriteLine("PositionTimeActOrders::AddOrder Error: " & ex.ToString, "Error")
			End Try

			poUpdates.Add(loActOrders)
		End If

	End Sub


	''' <summary>
	''' Only whole seconds appear in the ID, so intervals shorter than a second can share one ID.
	''' </summary>
	Public Shared Function FormatDate(pDate As Date) As String
		FormatDate = Format(pDate, "dd MMM yyyy HH:mm:ss")
	End Function


	''' <summary>
	''' For a tracked order whose submit time now falls in another interval, it leaves the old
	''' bucket, which is dropped if empty, and joins a new or existing bucket; moOrders is re-keyed,
	''' and both buckets are reported. Within the same interval, the bucket reports only a real
	''' change, and an order that is no longer held stops being tracked.
	''' </summary>
	Private Sub UpdateOrder(poOrder As Order, poUpdates As TimeActUpdates)

		Dim loTimeActOrders As TimeActOrders = moOrders(poOrder.UniqueID)

		If Not loTimeActOrders Is Nothing Then
			Dim ldNewTime As Date = poOrder.Activation.SubmitTime

			' Same computation as GetIntervalID, compared with the ID of the bucket that currently
			' holds the order.
			If FormatDate(GetDateAtResolution(ldNewTime)) <> loTimeActOrders.IntervalID Then
				loTimeActOrders.Remove(poOrder)
				poUpdates.Add(loTimeActOrders)

				CheckTimeIntervalNeeded(loTimeActOrders)

				loTimeActOrders = CreateTimeActOrders(ldNewTime)
				loTimeActOrders.Update(poOrder)
				poUpdates.Add(loTimeActOrders)

				moOrders.Remove(poOrder.UniqueID)
				moOrders.Add(loTimeActOrders, poOrder.UniqueID)
			Else
				If loTimeActOrders.Update(poOrder) Then
					' The order has already left the bucket inside Update, so only the tracking
					' entry remains to be removed.
					If poOrder.Status <> OrderStatus.Held Then moOrders.Remove(poOrder.UniqueID)

					poUpdates.Add(loTimeActOrders)

					CheckTimeIntervalNeeded(loTimeActOrders)

				End If
			End If

		Else
			' Untracked orders take the same path as the initial load.
			AddOrder(poOrder, poUpdates)
		End If

	End Sub


	''' <summary>
	''' The bucket is reported even when the removal empties it, so listeners can clear that
	''' interval.
	''' </summary>
	Private Sub RemoveOrder(poOrder As Order, poUpdates As TimeActUpdates)

		Dim loTimeActOrders As TimeActOrders = moOrders(poOrder.UniqueID)

		If Not (loTimeActOrders Is Nothing) Then

			loTimeActOrders.Remove(poOrder)
			poUpdates.Add(loTimeActOrders)
			CheckTimeIntervalNeeded(loTimeActOrders)
			moOrders.Remove(poOrder.UniqueID)

		End If


	End Sub

	''' <summary>
	''' Only buckets with no buys and no sells leave moHA; the object can still sit in an update set
	''' and be read by listeners.
	''' </summary>
	Private Sub CheckTimeIntervalNeeded(poTimeActOrders As TimeActOrders)

		If poTimeActOrders.Buys.Count = 0 AndAlso poTimeActOrders.Sells.Count = 0 Then
			If moHA.Contains(poTimeActOrders.IntervalID) Then
				moHA.Remove(poTimeActOrders.IntervalID)
			End If
		End If

	End Sub


	Public Function GetTimeActOrders(pDate As DateTime) As TimeActOrders
		GetTimeActOrders = Me(GetIntervalID(pDate))
	End Function

	''' <summary>
	''' Get-or-create by interval ID. A new bucket keeps the unrounded date it was created with, but
	''' its ID is still the floored one.
	''' </summary>
	Private Function CreateTimeActOrders(pDate As DateTime) As TimeActOrders

		CreateTimeActOrders = Me(GetIntervalID(pDate))
		If CreateTimeActOrders Is Nothing Then
			CreateTimeActOrders = New TimeActOrders(pDate, moTimeInterval)
			moHA.Add(CreateTimeActOrders, CreateTimeActOrders.IntervalID)
		End If

	End Function


	''' <summary>
	''' Returns 0 when no bucket exists for the date's interval.
	''' </summary>
	Public Function GetHeldBuyVolume(pDate As DateTime) As Integer

		Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

		If Not loTimeActOrders Is Nothing Then
			GetHeldBuyVolume = loTimeActOrders.BuyVolume
		End If

	End Function


	Public Function GetHeldSellVolume(pDate As DateTime) As Integer

		Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

		If Not loTimeActOrders Is Nothing Then
			GetHeldSellVolume = loTimeActOrders.SellVolume
		End If

	End Function


	''' <summary>
	''' Gathers held orders from all buckets, buys before sells within each bucket, and returns
	''' Nothing rather than an empty list when there are none.
	''' </summary>
	Public Function GetHeldBuysAndSells() As ArrayList

		moHost.EnterWriteLock("PositionTimeActOrders::GetHeldBuysAndSells")

		Try
			GetHeldBuysAndSells = New ArrayList
			Dim loTimeActOrder As TimeActOrders

			For Each loTimeActOrder In moHA
				For Each loBuy As TimeActOrder In loTimeActOrder.Buys
					GetHeldBuysAndSells.Add(loBuy.Order)
				Next
				For Each loSell As TimeActOrder In loTimeActOrder.Sells
					GetHeldBuysAndSells.Add(loSell.Order)
				Next
			Next

			If GetHeldBuysAndSells.Count <= 0 Then GetHeldBuysAndSells = Nothing

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldBuysAndSells")

		End Try

	End Function


	''' <summary>
	''' Returns Nothing when the date's interval has no bucket; the function ends without a Return
	''' on that path.
	''' </summary>
	Public Function GetHeldBuysAndSells(pDate As DateTime) As ArrayList

		moHost.EnterReadLock("PositionTimeActOrders::GetHeldBuysAndSells")

		Try
			Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)
			If Not loTimeActOrders Is Nothing Then

				Dim loOrders As New ArrayList

				For iOrder As Integer = 0 To loTimeActOrders.Buys.Count - 1
					Dim loOrder As TimeActOrder = loTimeActOrders.Buys(iOrder)
					loOrders.Add(loOrder.Order)
				Next

				For iOrder As Integer = 0 To loTimeActOrders.Sells.Count - 1
					Dim loOrder As TimeActOrder = loTimeActOrders.Sells(iOrder)
					loOrders.Add(loOrder.Order)
				Next

				Return loOrders
			End If

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldBuysAndSells")

		End Try

	End Function

	Public Function GetHeldBuys(pDate As DateTime) As ArrayList

		moHost.EnterReadLock("PositionTimeActOrders::GetHeldBuys")

		Try
			Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

			If Not loTimeActOrders Is Nothing Then

				Dim loOrders As New ArrayList
				For iOrder As Integer = 0 To loTimeActOrders.Buys.Count - 1
					Dim loOrder As TimeActOrder = loTimeActOrders.Buys(iOrder)
					loOrders.Add(loOrder.Order)
				Next

				Return loOrders

			End If

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldBuys")

		End Try

	End Function


	''' <summary>
	''' Like the parameterless GetHeldBuysAndSells but buys only, under a read lock; an empty result
	''' becomes Nothing.
	''' </summary>
	Public Function GetHeldBuys() As ArrayList

		moHost.EnterReadLock("PositionTimeActOrders::GetHeldBuys")

		Try
			GetHeldBuys = New ArrayList
			Dim loTimeActOrder As TimeActOrders

			For Each loTimeActOrder In moHA
				For iBuy As Integer = 0 To loTimeActOrder.Buys.Count - 1
					Dim loBuy As TimeActOrder = loTimeActOrder.Buys(iBuy)
					GetHeldBuys.Add(loBuy.Order)
				Next
			Next

			If GetHeldBuys.Count <= 0 Then GetHeldBuys = Nothing

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldBuys")

		End Try

	End Function


	Public Function GetHeldSells(pDate As DateTime) As ArrayList

		moHost.EnterReadLock("PositionTimeActOrders::GetHeldSells")

		Try
			Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

			If Not loTimeActOrders Is Nothing Then

				Dim loOrders As New ArrayList
				For iOrder As Integer = 0 To loTimeActOrders.Sells.Count - 1
					Dim loOrder As TimeActOrder = loTimeActOrders.Sells(iOrder)
					loOrders.Add(loOrder.Order)
				Next

				Return loOrders

			End If

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldBuys")

		End Try

	End Function


	''' <summary>
	''' Sells counterpart of GetHeldBuys(), also returning Nothing when no sells are held.
	''' </summary>
	Public Function GetHeldSells() As ArrayList

		moHost.EnterReadLock("PositionTimeActOrders::GetHeldSells")

		Try
			GetHeldSells = New ArrayList
			Dim loTimeActOrder As TimeActOrders

			For Each loTimeActOrder In moHA
				For iSell As Integer = 0 To loTimeActOrder.Sells.Count - 1
					Dim loSell As TimeActOrder = loTimeActOrder.Sells(iSell)
					GetHeldSells.Add(loSell.Order)
				Next
			Next

			If GetHeldSells.Count <= 0 Then GetHeldSells = Nothing

		Finally
			moHost.ExitLock("PositionTimeActOrders::GetHeldSells")

		End Try

	End Function


	''' <summary>
	''' Buys and sells are pulled in two separate revisions, each under its own write lock. With And
	''' (not AndAlso), the sells are pulled even if the buy pull returns False.
	''' </summary>
	Public Function Pull() As Boolean

		Pull = PullHeldBuys()
		Pull = Pull And PullHeldSells()

	End Function

	Public Function Pull(pDate As Date) As Boolean

		Pull = PullHeldBuys(pDate)
		Pull = Pull And PullHeldSells(pDate)

	End Function

	''' <summary>
	''' Any value other than BuySell.Buy is treated as sell.
	''' </summary>
	Public Function Pull(penBuySell As BuySell) As Boolean

		If penBuySell = BuySell.Buy Then
			Return PullHeldBuys()
		Else
			Return PullHeldSells()
		End If

	End Function

	Public Function Pull(pDate As Date, penBuySell As BuySell) As Boolean

		If penBuySell = BuySell.Buy Then
			Return PullHeldBuys(pDate)
		Else
			Return PullHeldSells(pDate)
		End If

	End Function

	''' <summary>
	''' Queues a revise action for each held buy in the date's bucket and then calls Pull on the
	''' revision, even when there is no bucket and nothing was added. Returns True unless an
	''' exception propagates, and the lock is released either way.
	''' </summary>
	Private Function PullHeldBuys(pDate As Date) As Boolean

		moHost.EnterWriteLock("PositionTimeActOrders::PullHeldBuys")

		Try
			Dim loRevision As PositionRevision = moPosition.Revision()
			Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

			If Not loTimeActOrders Is Nothing Then
				For Each loTimeActOrder As TimeActOrder In loTimeActOrders.Buys
					loRevision.Add(New OrderReviseAction(moHost, loTimeActOrder.Order))
				Next
			End If

			loRevision.Pull()
			Return True
		Finally
			moHost.ExitLock("PositionTimeActOrders::PullHeldBuys")

		End Try

	End Function

	Private Function PullHeldSells(pDate As Date) As Boolean

		moHost.EnterWriteLock("PositionTimeActOrders::PullHeldSells")

		Try
			Dim loRevision As PositionRevision = moPosition.Revision()
			Dim loTimeActOrders As TimeActOrders = GetTimeActOrders(pDate)

			If Not loTimeActOrders Is Nothing Then
				For Each loTimeActOrder As TimeActOrder In loTimeActOrders.Sells
					loRevision.Add(New OrderReviseAction(moHost, loTimeActOrder.Order))
				Next
			End If

			loRevision.Pull()
			Return True
		Finally
			moHost.ExitLock("PositionTimeActOrders::PullHeldSells")

		End Try

	End Function

	Private Function PullHeldBuys() As Boolean

		moHost.EnterWriteLock("PositionTimeActOrders::PullHeldBuys")

		Try
			Dim loRevision As PositionRevision = moPosition.Revision()

			' Walks every bucket in moHA, so all held buys for the position go into one revision.
			For Each loTimeActOrders As TimeActOrders In moHA
				For Each loTimeActOrder As TimeActOrder In loTimeActOrders.Buys
					loRevision.Add(New OrderReviseAction(moHost, loTimeActOrder.Order))
				Next
			Next

			loRevision.Pull()
			Return True

		Finally
			moHost.ExitLock("PositionTimeActOrders::PullHeldBuys")

		End Try

	End Function

	Private Function PullHeldSells() As Boolean

		moHost.EnterWriteLock("PositionTimeActOrders::PullHeldSells")

		Try
			Dim loRevision As PositionRevision = moPosition.Revision()

			For Each loTimeActOrders As TimeActOrders In moHA
				For Each loTimeActOrder As TimeActOrder In loTimeActOrders.Sells
					loRevision.Add(New OrderReviseAction(moHost, loTimeActOrder.Order))
				Next
			Next

			loRevision.Pull()
			Return True

		Finally
			moHost.ExitLock("PositionTimeActOrders::PullHeldSells")

		End Try

	End Function


	Public ReadOnly Property Position As Position
		Get
			Return moPosition
		End Get
	End Property


	''' <summary>
	''' A set of buckets keyed by interval ID, built during one position event and handed to
	''' TimeActUpdate handlers.
	''' </summary>
	Public Class TimeActUpdates

		Private moHA As New HashArrayList

		Friend Sub New()
		End Sub

		''' <summary>
		''' Nothing is ignored, and a later bucket with an ID already present is not added, so the
		''' first instance is kept.
		''' </summary>
		Friend Sub Add(poTimeActOrders As TimeActOrders)
			If Not poTimeActOrders Is Nothing Then
				If Not moHA.Contains(poTimeActOrders.IntervalID) Then
					moHA.Add(poTimeActOrders, poTimeActOrders.IntervalID)
				End If
			End If
		End Sub

		Default Public ReadOnly Property Item(index As Integer) As TimeActOrders
			Get
				Return moHA(index)
			End Get
		End Property

		Default Public ReadOnly Property Item(TimeIntervalID As String) As TimeActOrders
			Get
				Return moHA(TimeIntervalID)
			End Get
		End Property

		Public Function Contains(TimeIntervalID As String) As Boolean
			Contains = moHA.Contains(TimeIntervalID)
		End Function

		Public ReadOnly Property Count As Integer
			Get
				Count = moHA.Count
			End Get
		End Property

		Public Function GetEnumerator() As IEnumerator
			Return moHA.GetEnumerator()
		End Function

	End Class

	''' <summary>
	''' One interval's held orders, split by side and keyed by UniqueID, with running totals of
	''' working volume that are kept by adding deltas rather than by summing again.
	''' </summary>
	Public Class TimeActOrders

		Private moBuys As New HashArrayList
		Private moSells As New HashArrayList
		Private miBuyVolume As Integer = 0
		Private miSellVolume As Integer = 0
		Private moTimeInterval As TimeSpan
		''' <summary>
		''' The date the bucket was created with, not floored; IntervalID floors it again on every
		''' read.
		''' </summary>
		Dim mDate As DateTime


		Friend Sub New(pDate As DateTime, pTimeInterval As TimeSpan)
			mDate = pDate
			moTimeInterval = pTimeInterval
		End Sub


		Public ReadOnly Property IntervalID As String
			Get
				Return GetIntervalID(mDate, moTimeInterval)
			End Get
		End Property


		''' <summary>
		''' Returns True when the bucket's contents or volumes changed. A non-held order is removed,
		''' and True is returned even if it was not present. A held order that is not time-activated
		''' returns False.
		''' </summary>
		Friend Function Update(poOrder As Order) As Boolean

			If poOrder.Status <> OrderStatus.Held Then
				'Remove non held order
				Remove(poOrder)
				Update = True
			ElseIf poOrder.Activation.Type = ActivationType.Time Then

				Dim loTimeActOrder As TimeActOrder
				If poOrder.BuySell = BuySell.Buy Then
					loTimeActOrder = moBuys(poOrder.UniqueID)
				Else
					loTimeActOrder = moSells(poOrder.UniqueID)
				End If

				If Not loTimeActOrder Is Nothing Then
					' Applies only the difference. Example: a buy held at 100 whose working volume
					' is now 60 gives -40, so BuyVolume drops by 40; an unchanged volume gives 0
					' and no update.
					Dim liUpdate As Integer = loTimeActOrder.Update(poOrder)
					If liUpdate <> 0 Then
						If poOrder.BuySell = BuySell.Buy Then
							miBuyVolume += liUpdate
						Else
							miSellVolume += liUpdate
						End If

						Update = True
					End If
				Else
					If poOrder.BuySell = BuySell.Buy Then
						miBuyVolume += poOrder.WorkingVolume
						' The side is taken from the order's BuySell at this moment, and Remove
						' later looks up the same side.
						moBuys.Add(New TimeActOrder(poOrder, mDate), poOrder.UniqueID)
					Else
						miSellVolume += poOrder.WorkingVolume
						moSells.Add(New TimeActOrder(poOrder, mDate), poOrder.UniqueID)
					End If
					Update = True
				End If
			End If

		End Function

		''' <summary>
		''' Subtracts the volume last recorded for the order, not its current working volume, so the
		''' totals stay equal to the sum of the entries.
		''' </summary>
		Friend Sub Remove(poOrder As Order)

			Dim loTimeActOrder As TimeActOrder

			If poOrder.BuySell = BuySell.Buy Then
				loTimeActOrder = moBuys(poOrder.UniqueID)
			Else
				loTimeActOrder = moSells(poOrder.UniqueID)
			End If

			If Not loTimeActOrder Is Nothing Then
				Dim liVolume As Integer = -loTimeActOrder.HeldVolume

				If liVolume <> 0 Then
					If poOrder.BuySell = BuySell.Buy Then
						miBuyVolume += liVolume
					Else
						miSellVolume += liVolume
					End If

				End If

				If poOrder.BuySell = BuySell.Buy Then
					moBuys.Remove(poOrder.UniqueID)
				Else
					moSells.Remove(poOrder.UniqueID)
				End If

			End If


		End Sub

		Public ReadOnly Property BuyVolume As Integer
			Get
				Return miBuyVolume
			End Get
		End Property

		Public ReadOnly Property SellVolume As Integer
			Get
				Return miSellVolume
			End Get
		End Property

		Public ReadOnly Property Buys As HashArrayList
			Get
				Return moBuys
			End Get
		End Property

		Public ReadOnly Property Sells As HashArrayList
			Get
				Return moSells
			End Get
		End Property

		Public ReadOnly Property [Date] As Date
			Get
				Return mDate
			End Get
		End Property

	End Class

	''' <summary>
	''' One held order as seen by its bucket, with the working volume recorded at the last update so
	''' the next change can be turned into a delta.
	''' </summary>
	Public Class TimeActOrder

		Private moOrder As Order
		Private miHeldVolume As Integer
		Dim mDate As DateTime

		Friend Sub New(poOrder As Order, pDate As DateTime)
			moOrder = poOrder
			miHeldVolume = moOrder.WorkingVolume
			mDate = pDate
		End Sub

		''' <summary>
		''' Returns new minus previous working volume and then stores the new value; a second call
		''' with no change returns 0.
		''' </summary>
		Friend Function Update(poOrder As Order) As Integer
			Update = poOrder.WorkingVolume - miHeldVolume
			miHeldVolume = poOrder.WorkingVolume
		End Function

		Public ReadOnly Property Order As Order
			Get
				Return moOrder
			End Get
		End Property

		Public ReadOnly Property HeldVolume As Integer
			Get
				Return miHeldVolume
			End Get
		End Property

		Public ReadOnly Property [date] As Date
			Get
				Return mDate
			End Get
		End Property

	End Class


#Region "IDisposable"


	''' <summary>
	''' Setting the WithEvents field to Nothing detaches the Handles methods from the position, so
	''' later order events no longer reach this object.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		moPosition = Nothing
	End Sub

#End Region

End Class
