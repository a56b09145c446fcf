' Presents a market's trade history as a read-only list that is filled from market events but
' changes only when the owner calls FlushQueue. The constructor subscribes the market to the
' trade-history depth buffer. The event handlers then enqueue single trades and whole history
' messages on a lock-free queue. FlushQueue applies them in arrival order, either appending a
' trade or replacing the history with a copy of the message. Each read wraps the stored entry in a
' new MarketTradeHistoryItem, so items are compared by value. Dispose detaches the events and
' resets the subscription.
Imports DALLEDEX.Messages


''' <summary>
''' Provides read only access to total trade history.
''' </summary>
Public Class MarketTradeHistory
	Implements IList(Of MarketTradeHistoryItem)
	Implements IDisposable


	' T4

	Private moHost As Host
	Private WithEvents moMarket As Market
	Private moHistory As MsgMarketTradeHistoryD
	''' <summary>
	''' Holds MarketTrade and MsgMarketTradeHistoryD objects between event delivery and FlushQueue.
	''' After construction, moHistory is replaced or updated only inside FlushQueue.
	''' </summary>
	Private moQueue As New LockFreeQueue


	' Properties

	Default Public Overloads Property Item(index As Integer) As MarketTradeHistoryItem Implements IList(Of MarketTradeHistoryItem).Item
		Get
			' A Nothing entry yields Nothing rather than an exception. Each read creates a new
			' wrapper.
			Dim loYV As MsgMarketTradeHistoryD.TradeHistory = Me.moHistory.GetList(index)
			If (loYV Is Nothing) Then
				Return Nothing
			Else
				Return New MarketTradeHistoryItem(Me.Market, loYV)
			End If
		End Get
		Set(value As MarketTradeHistoryItem)
			' Every mutating IList member throws NotSupportedException, because the content
			' changes only through FlushQueue.
			Throw New NotSupportedException
		End Set
	End Property

	Public ReadOnly Property Count As Integer Implements IList(Of MarketTradeHistoryItem).Count
		Get
			Return Me.moHistory.GetList.Count
		End Get
	End Property

	Public ReadOnly Property IsReadOnly As Boolean Implements IList(Of MarketTradeHistoryItem).IsReadOnly
		Get
			Return True
		End Get
	End Property


	' IList

	Public Sub Add(item As MarketTradeHistoryItem) Implements IList(Of MarketTradeHistoryItem).Add
		Throw New NotSupportedException
	End Sub

	Public Sub Clear() Implements IList(Of MarketTradeHistoryItem).Clear
		Throw New NotSupportedException
	End Sub

	''' <summary>
	''' Scans the list in order, comparing with MarketTradeHistoryItem.Equals on price, volume and
	''' time. The item must not be Nothing, because Equals is called on it.
	''' </summary>
	Public Overloads Function Contains(item As MarketTradeHistoryItem) As Boolean Implements IList(Of MarketTradeHistoryItem).Contains
		For liIndex As Integer = 0 To (Me.Count - 1)
			If (item.Equals(Me.Item(liIndex))) Then
				Return True
			End If
		Next
		Return False
	End Function

	Public Sub CopyTo(array() As MarketTradeHistoryItem, arrayIndex As Integer) Implements IList(Of MarketTradeHistoryItem).CopyTo
		If (array Is Nothing) Then Throw New ArgumentException("Array is null.")
		If (arrayIndex < 0) Then Throw New ArgumentOutOfRangeException("Index must be non-negative and smaller than the size of the array.")
		' For example, copying a Count of 5 at arrayIndex 2 needs a length of 7, so a 6-element
		' array is rejected before anything is written.
		If ((arrayIndex + Me.Count) > array.Length) Then Throw New ArgumentException("The number of elements in the collection is greater than the space available in the destination array from the arrayIndex.")
		For liIndex As Integer = 0 To (Me.Count - 1)
			array(liIndex + arrayIndex) = Me.Item(liIndex)
		Next
	End Sub

	Public Overloads Function Remove(item As MarketTradeHistoryItem) As Boolean Implements IList(Of MarketTradeHistoryItem).Remove
		Throw New NotSupportedException
	End Function

	Public Overloads Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MarketTradeHistoryItem) Implements IList(Of MarketTradeHistoryItem).GetEnumerator
		Return New MarketTradeHistoryEnumerator(Me)
	End Function

	Public Function IndexOf(item As MarketTradeHistoryItem) As Integer Implements IList(Of MarketTradeHistoryItem).IndexOf
		For liIndex As Integer = 0 To (Me.Count - 1)
			If (item.Equals(Me.Item(liIndex))) Then
				Return liIndex
			End If
		Next
		Return -1
	End Function

	Public Sub Insert(index As Integer, item As MarketTradeHistoryItem) Implements IList(Of MarketTradeHistoryItem).Insert
		Throw New NotSupportedException
	End Sub

	Public Sub RemoveAt(index As Integer) Implements IList(Of MarketTradeHistoryItem).RemoveAt
		Throw New NotSupportedException
	End Sub


	' IEnumerable

	Public Overloads Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return New MarketTradeHistoryEnumerator(Me)
	End Function


	' Enumerator Class

	Private Class MarketTradeHistoryEnumerator
		Implements IEnumerator(Of MarketTradeHistoryItem)

		Private moMarketTradeHistory As MarketTradeHistory
		''' <summary>
		''' Starts before the first item, so Current is invalid until MoveNext has been called.
		''' </summary>
		Private miCurrent As Integer = -1

		Public Sub New(ByVal collection As MarketTradeHistory)
			moMarketTradeHistory = collection
		End Sub

		Public ReadOnly Property Current() As MarketTradeHistoryItem Implements IEnumerator(Of MarketTradeHistoryItem).Current
			Get
				' Count is re-read on each access, so a FlushQueue between calls changes what the
				' enumerator sees.
				If (miCurrent >= 0) AndAlso (miCurrent < moMarketTradeHistory.Count) Then
					Return moMarketTradeHistory.Item(miCurrent)
				Else
					Throw New InvalidOperationException
				End If
			End Get
		End Property

		Private ReadOnly Property IEnumerator_Current() As Object Implements IEnumerator.Current
			Get
				Return Me.Current
			End Get
		End Property

		Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
			' Stops advancing once it equals Count, so calls after the end keep returning False.
			If miCurrent < moMarketTradeHistory.Count Then miCurrent += 1
			Return (miCurrent < moMarketTradeHistory.Count)
		End Function

		Public Sub Reset() Implements IEnumerator.Reset
			Throw New NotSupportedException
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class


	' IDisposable

	Private disposedValue As Boolean = False        ' To detect redundant calls

	Public ReadOnly Property IsDisposed As Boolean
		Get
			Return Me.disposedValue
		End Get
	End Property

	Public ReadOnly Property Host As Host
		Get
			Return Me.moHost
		End Get
	End Property

	Public ReadOnly Property Market As Market
		Get
			Return Me.moMarket
		End Get
	End Property

	Public Function GetByIndex(index As Integer) As MarketTradeHistoryItem
		Dim loTradeHistory = Me.moHistory.GetList(index)
		If (loTradeHistory Is Nothing) Then
			Return Nothing
		Else
			Return New MarketTradeHistoryItem(Me.Market, loTradeHistory)
		End If
	End Function

	''' <summary>
	''' A missing message is replaced by an empty one so that Count and Item work before the first
	''' FlushQueue.
	''' </summary>
	Friend Sub New(poHost As Host, poMarket As Market, poMsg As MsgMarketTradeHistoryD)
		Me.moHost = poHost
		Me.moHistory = poMsg
		If Me.moHistory Is Nothing Then Me.moHistory = New MsgMarketTradeHistoryD
		Me.moMarket = poMarket
		Me.moMarket.DepthSubscribe(DepthBuffer.TradeHistory, DepthLevels.BestOnly)
	End Sub

	Private Sub moMarket_MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
		' Passes the buffer the market is checking through DepthSubscribeAtLeast with
		' TradeHistory, so this collection's requirement is kept in the ByRef result.
		penDepthBuffer = Me.Market.DepthSubscribeAtLeast(DepthBuffer.TradeHistory, penDepthBuffer)
	End Sub

	Private Sub moMarket_MarketDepthTrade(poMarket As Market, poTrade As MarketTrade) Handles moMarket.MarketDepthTrade
		' Only ordinary trades with a nonzero total and a positive last volume are queued. Spread
		' entries are ignored.
		If Not (poTrade.DueToSpread) AndAlso (poTrade.TotalTradedVolume <> 0) AndAlso (poTrade.LastTrade.Volume > 0) Then
			Me.moQueue.Enqueue(poTrade)
		End If
	End Sub

	Private Sub moMarket_MarketTradeHistory(poMarket As Market, poTradeHistory As MsgMarketTradeHistoryD) Handles moMarket.MarketTradeHistory
		Me.moQueue.Enqueue(poTradeHistory)
	End Sub

	''' <summary>
	''' Returns True when at least one object was dequeued, even one of neither handled type.
	''' Returns False when the queue was empty.
	''' </summary>
	Public Function FlushQueue() As Boolean
		Dim lbUpdated As Boolean = False
		Dim loArray = Me.moQueue.DequeueAll
		If (loArray IsNot Nothing) Then
			For Each loItem In loArray
				' This is an exact type test, so a subclass of either type matches neither branch.
				If (loItem.GetType Is GetType(MarketTrade)) Then
					Dim loTrade As MarketTrade = CType(loItem, MarketTrade)
					' A last trade without a price is recorded at the default Price. The history's
					' own queue is flushed immediately so that each trade is applied before the
					' next item.
					Me.moHistory.QueueUpdateTrade(loTrade.LastTrade.Price.GetValueOrDefault, loTrade.LastTrade.Volume, loTrade.Time)
					Me.moHistory.FlushQueue()

				ElseIf (loItem.GetType Is GetType(MsgMarketTradeHistoryD)) Then
					Dim loMsg As MsgMarketTradeHistoryD = CType(loItem, MsgMarketTradeHistoryD)
					' The history is rebuilt from the message's version and bytes instead of
					' keeping the event's object.
					Me.moHistory = New MsgMarketTradeHistoryD(loMsg.MessageVersion, loMsg.Bytes)

				End If
				lbUpdated = True
			Next
		End If
		Return lbUpdated
	End Function


	' IDisposable

	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			If disposing Then
				If Me.moMarket IsNot Nothing Then ' Not already disposed.
					Dim loMarket = Me.moMarket
					' Clearing the WithEvents field first detaches the handlers, so no events are
					' enqueued during or after the unsubscribe. The queue is then drained and its
					' contents discarded.
					Me.moMarket = Nothing
					loMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.BestOnly)
					Me.moQueue.DequeueAll()
				End If
			End If
		End If
		' Set even when disposing is False, so later calls do nothing.
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class

''' <summary>
''' An individual trade history item.
''' </summary>
Public Class MarketTradeHistoryItem

	Private ReadOnly Market As Market
	Private moItem As MsgMarketTradeHistoryD.TradeHistory

	Friend Sub New(poMarket As Market, poItem As MsgMarketTradeHistoryD.TradeHistory)
		Me.Market = poMarket
		Me.moItem = poItem
	End Sub

	Public ReadOnly Property Price As Price
		Get
			Return Me.moItem.Price
		End Get
	End Property

	Public ReadOnly Property Volume As Integer
		Get
			Return Me.moItem.Volume
		End Get
	End Property

	Public ReadOnly Property Time As DateTime
		Get
			Return Me.moItem.Time
		End Get
	End Property

	Public Overrides Function Equals(obj As Object) As Boolean
		If (obj Is Nothing) OrElse Not (TypeOf (obj) Is MarketTradeHistoryItem) Then
			Return False
		Else
			Dim loItem As MarketTradeHistoryItem = CType(obj, MarketTradeHistoryItem)
			' Market is not part of the comparison.
			Return (Me.Price.Equals(loItem.Price)) AndAlso (Me.Volume = loItem.Volume) AndAlso (Me.Time = loItem.Time)
		End If
	End Function

End Class
