' Presents a market's traded volume, stored per price, as a read-only list that changes only when
' the owner calls FlushQueue. The constructor subscribes the market to the trade-volume depth
' buffer. Event handlers enqueue single trades and whole volume messages on a lock-free queue.
' FlushQueue applies them in arrival order, either updating the per-price volume or replacing it
' with a copy of the message. Items can be read by position or by price, and each read wraps the
' stored entry in a new MarketTradeVolumeItem. Dispose detaches the events and resets the
' subscription.
Imports DALLEDEX.Messages

''' <summary>
''' Provides read only access to total trade volume 
''' </summary>
Public Class MarketTradeVolume
	Implements IList(Of MarketTradeVolumeItem)
	Implements IDisposable

	' T4

	Private moHost As Host
	Private WithEvents moMarket As Market
	Private moVolume As MsgMarketTradeVolumeD
	''' <summary>
	''' Buffers event objects until FlushQueue. After construction, moVolume is replaced or updated
	''' only there.
	''' </summary>
	Private moQueue As New LockFreeQueue


	' Properties

	Default Public Overloads Property Item(index As Integer) As MarketTradeVolumeItem Implements System.Collections.Generic.IList(Of MarketTradeVolumeItem).Item
		Get
			' The position is taken from the Values of the price-keyed list, so the index follows
			' that list's own ordering.
			Dim loYV As MsgMarketTradeVolumeD.TradeVolume = Me.moVolume.GetList.Values(index)
			If (loYV Is Nothing) Then
				Return Nothing
			Else
				' Each read builds a new item object, so Contains and IndexOf compare items by
				' value.
				Return New MarketTradeVolumeItem(Me.Market, loYV)
			End If
		End Get
		Set(value As MarketTradeVolumeItem)
			' The setter and every other mutating IList member throw NotSupportedException.
			Throw New NotSupportedException
		End Set
	End Property

	''' <summary>
	''' Counts price entries, not individual trades.
	''' </summary>
	Public ReadOnly Property Count As Integer Implements System.Collections.Generic.IList(Of MarketTradeVolumeItem).Count
		Get
			Return Me.moVolume.GetList.Count
		End Get
	End Property

	Public ReadOnly Property IsReadOnly As Boolean Implements IList(Of MarketTradeVolumeItem).IsReadOnly
		Get
			Return True
		End Get
	End Property

	' IList

	Public Sub Add(item As MarketTradeVolumeItem) Implements IList(Of MarketTradeVolumeItem).Add
		Throw New NotSupportedException
	End Sub

	Public Sub Clear() Implements IList(Of MarketTradeVolumeItem).Clear
		Throw New NotSupportedException
	End Sub

	''' <summary>
	''' Scans the list in order using SameItem. Unlike the history list, a Nothing argument is
	''' allowed and matches only a Nothing entry.
	''' </summary>
	Public Overloads Function Contains(item As MarketTradeVolumeItem) As Boolean Implements IList(Of MarketTradeVolumeItem).Contains
		For liIndex As Integer = 0 To (Me.Count - 1)
			If (SameItem(item, Me.Item(liIndex))) Then
				Return True
			End If
		Next
		Return False
	End Function

	Public Sub CopyTo(array() As MarketTradeVolumeItem, arrayIndex As Integer) Implements IList(Of MarketTradeVolumeItem).CopyTo
		If (array Is Nothing) Then Throw New ArgumentException("Array is null.")
		If (arrayIndex < 0) Then Throw New ArgumentOutOfRangeException("Index must be non-negative and smaller than the size of the array.")
		' The same bounds rule as the history list applies: arrayIndex plus Count must fit within
		' the array length.
		If ((arrayIndex + Me.Count) > array.Length) Then Throw New ArgumentException("The number of elements in the collection is greater than the space available in the destination array from the arrayIndex.")
		For liIndex As Integer = 0 To (Me.Count - 1)
			array(liIndex + arrayIndex) = Me.Item(liIndex)
		Next
	End Sub

	Public Overloads Function Remove(item As MarketTradeVolumeItem) As Boolean Implements IList(Of MarketTradeVolumeItem).Remove
		Throw New NotSupportedException
	End Function

	Public Overloads Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MarketTradeVolumeItem) Implements System.Collections.Generic.IList(Of MarketTradeVolumeItem).GetEnumerator
		Return New MarketTradeVolumeEnumerator(Me)
	End Function

	Public Function IndexOf(item As MarketTradeVolumeItem) As Integer Implements IList(Of MarketTradeVolumeItem).IndexOf
		For liIndex As Integer = 0 To (Me.Count - 1)
			If (SameItem(item, Me.Item(liIndex))) Then
				Return liIndex
			End If
		Next
		Return -1
	End Function

	Private Shared Function SameItem(poA As MarketTradeVolumeItem, poB As MarketTradeVolumeItem) As Boolean
		' Two Nothing values count as equal, and one Nothing counts as different. Otherwise Market
		' must be the same instance, and price, volume and time must all match.
		If (poA Is Nothing) OrElse (poB Is Nothing) Then Return (poA Is poB)
		Return (poA.Market Is poB.Market) AndAlso poA.Price.Equals(poB.Price) AndAlso (poA.Volume = poB.Volume) AndAlso (poA.Time = poB.Time)
	End Function

	Public Sub Insert(index As Integer, item As MarketTradeVolumeItem) Implements IList(Of MarketTradeVolumeItem).Insert
		Throw New NotSupportedException
	End Sub

	Public Sub RemoveAt(index As Integer) Implements IList(Of MarketTradeVolumeItem).RemoveAt
		Throw New NotSupportedException
	End Sub


	' IEnumerable

	Public Overloads Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		Return New MarketTradeVolumeEnumerator(Me)
	End Function


	' Enumerator Class

	Private Class MarketTradeVolumeEnumerator
		Implements IEnumerator(Of MarketTradeVolumeItem)

		Private moMarketTradeVolume As MarketTradeVolume
		''' <summary>
		''' Starts before the first item, so MoveNext must be called before Current.
		''' </summary>
		Private miCurrent As Integer = -1

		Public Sub New(ByVal collection As MarketTradeVolume)
			moMarketTradeVolume = collection
		End Sub

		Public ReadOnly Property Current() As MarketTradeVolumeItem Implements IEnumerator(Of MarketTradeVolumeItem).Current
			Get
				' Count is re-read on each access, so a FlushQueue during enumeration is visible.
				If (miCurrent >= 0) AndAlso (miCurrent < moMarketTradeVolume.Count) Then
					Return moMarketTradeVolume.Item(miCurrent)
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
			' Stays at Count once reached, so later calls keep returning False.
			If miCurrent < moMarketTradeVolume.Count Then miCurrent += 1
			Return (miCurrent < moMarketTradeVolume.Count)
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

	Public Function GetByIndex(index As Integer) As MarketTradeVolumeItem
		Dim loTradeVolume = Me.moVolume.GetList.Values(index)
		If (loTradeVolume Is Nothing) Then
			Return Nothing
		Else
			Return New MarketTradeVolumeItem(Me.Market, loTradeVolume)
		End If
	End Function

	''' <summary>
	''' Looks up the entry by its Price key. An absent price returns Nothing rather than throwing.
	''' </summary>
	Public Function GetByPrice(poPrice As Price) As MarketTradeVolumeItem
		Dim loTradeVolume As MsgMarketTradeVolumeD.TradeVolume = Nothing
		Me.moVolume.GetList.TryGetValue(poPrice, loTradeVolume)
		If (loTradeVolume Is Nothing) Then
			Return Nothing
		Else
			Return New MarketTradeVolumeItem(Me.Market, loTradeVolume)
		End If
	End Function

	''' <summary>
	''' A missing message is replaced by an empty one so that reads work before the first flush.
	''' </summary>
	Friend Sub New(poHost As Host, poMarket As Market, poMsg As MsgMarketTradeVolumeD)
		Me.moHost = poHost
		Me.moVolume = poMsg
		If Me.moVolume Is Nothing Then Me.moVolume = New MsgMarketTradeVolumeD
		Me.moMarket = poMarket
		Me.moMarket.DepthSubscribe(DepthBuffer.TradeVolume, DepthLevels.BestOnly)
	End Sub

	Private Sub moMarket_MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
		' Feeds the buffer being checked through DepthSubscribeAtLeast with TradeVolume, so this
		' collection's requirement survives in the ByRef result.
		penDepthBuffer = Me.Market.DepthSubscribeAtLeast(DepthBuffer.TradeVolume, penDepthBuffer)
	End Sub

	Private Sub moMarket_MarketDepthTrade(poMarket As Market, poTrade As MarketTrade) Handles moMarket.MarketDepthTrade
		' Uses the same filter as the trade history: spread entries, zero total volume and
		' non-positive last volume are not queued.
		If Not (poTrade.DueToSpread) AndAlso (poTrade.TotalTradedVolume <> 0) AndAlso (poTrade.LastTrade.Volume > 0) Then
			Me.moQueue.Enqueue(poTrade)
		End If
	End Sub

	Private Sub moMarket_MarketTradeVolume(poMarket As Market, poTradeVolume As MsgMarketTradeVolumeD) Handles moMarket.MarketTradeVolume
		Me.moQueue.Enqueue(poTradeVolume)
	End Sub

	''' <summary>
	''' Returns True if anything was dequeued, including objects of neither handled type, and False
	''' for an empty queue.
	''' </summary>
	Public Function FlushQueue() As Boolean
		Dim lbUpdated As Boolean = False
		Dim loArray = Me.moQueue.DequeueAll
		If (loArray IsNot Nothing) Then
			For Each loItem In loArray
				If (loItem.GetType Is GetType(MarketTrade)) Then
					Dim loTrade As MarketTrade = CType(loItem, MarketTrade)
					' A missing price becomes the default Price. The message's queue is flushed at
					' once so each trade is applied in order.
					Me.moVolume.QueueUpdateTrade(loTrade.LastTrade.Price.GetValueOrDefault, loTrade.LastTrade.Volume, loTrade.Time, True)
					Me.moVolume.FlushQueue()

				ElseIf (loItem.GetType Is GetType(MsgMarketTradeVolumeD)) Then
					Dim loMsg As MsgMarketTradeVolumeD = CType(loItem, MsgMarketTradeVolumeD)
					' Replaces all per-price volumes with a copy built from the message's version
					' and bytes.
					Me.moVolume = New MsgMarketTradeVolumeD(loMsg.MessageVersion, loMsg.Bytes)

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
					' Setting the WithEvents field to Nothing first detaches the handlers, so no
					' new events are queued. Leftover queued objects are then discarded.
					Me.moMarket = Nothing
					loMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.BestOnly)
					Me.moQueue.DequeueAll()
				End If
			End If
		End If
		' Set even when disposing is False, so repeated calls do nothing.
		Me.disposedValue = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class

''' <summary>
''' An individual trade volume item.
''' </summary>
Public Class MarketTradeVolumeItem

	''' <summary>
	''' Public here, and compared by reference in SameItem.
	''' </summary>
	Public ReadOnly Market As Market
	Private moItem As MsgMarketTradeVolumeD.TradeVolume

	Friend Sub New(poMarket As Market, poItem As MsgMarketTradeVolumeD.TradeVolume)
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

End Class
