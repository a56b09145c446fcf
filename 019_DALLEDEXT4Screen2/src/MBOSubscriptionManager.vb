''' <summary>
''' Keeps track of which markets want their MBO depth and keeps each market's MBO subscription and
''' event handlers in step with that. Markets maps each market to whether it should be subscribed.
''' UpdateMarketList and UnsubscribeAll work out the wanted state and pass each entry through
''' UpdateMBOSubscription, which updates the map, attaches or detaches the market's handlers, calls
''' DepthSubscribeMBO and raises MBOMarketUpdate with the market's current book. Later MBO updates
''' from subscribed markets are re-raised as MBOMarketUpdate, and subscription checks are answered
''' from Markets. Dispose unsubscribes everything and then empties the map.
''' </summary>
Public Class MBOSubscriptionManager
	Implements IDisposable

	Public Event MBOMarketUpdate(poMarket As APIPlus.Market, poMBO As APIPlus.MarketByOrder)

	Public ReadOnly Markets As Dictionary(Of APIPlus.Market, Boolean) = New Dictionary(Of APIPlus.Market, Boolean)

	Public Sub UnsubscribeAll()
		' All returns True when every value is False or the map is empty, so the loop only runs
		' when at least one market is still subscribed.
		If (Not Markets.Values.All(Function(b) (Not b))) Then ' Check to see something needs to be unsubscribed
			' The loop runs over a copy because UpdateMBOSubscription writes to Markets, and
			' changing a dictionary while enumerating its Keys throws.
			Dim oMarketUpdate As New Dictionary(Of APIPlus.Market, Boolean)(Markets)
			For Each oMarket As APIPlus.Market In oMarketUpdate.Keys
				UpdateMBOSubscription(oMarket, False)
			Next
		End If
	End Sub

	Public Sub UpdateMarketList(updateMarkets As Dictionary(Of APIPlus.Market, Boolean))
		'set all not in updateMarkets to false
		Dim oMarketUpdate As New Dictionary(Of APIPlus.Market, Boolean)(Markets)
		' Markets left out of the new list stay in the map as False, so they are unsubscribed
		' rather than dropped. For example, Markets {A:True, B:True} with an update of {B:True,
		' C:True} becomes {A:False, B:True, C:True}.
		oMarketUpdate.Keys.Except(updateMarkets.Keys).ToList().ForEach(Sub(k) oMarketUpdate(k) = False)

		'set all new Markets to update true
		updateMarkets.ForEach(Sub(kvp) oMarketUpdate(kvp.Key) = kvp.Value)

		'if dictionaries are different, then update MBO Subscription
		If (Not Markets.SequenceEqual(oMarketUpdate)) Then
			oMarketUpdate.ForEach(Sub(kvp)
									  UpdateMBOSubscription(kvp.Key, kvp.Value)
								  End Sub)
		End If
	End Sub

	Private Sub UpdateMBOSubscription(poMarket As APIPlus.Market, pbSubscribe As Boolean)
		' If the exact pair is already stored, nothing has changed, so a subscribed market never
		' gets its handlers attached twice.
		If (Markets.Contains(New KeyValuePair(Of APIPlus.Market, Boolean)(poMarket, pbSubscribe))) Then Return ' No change so exit

		Markets(poMarket) = pbSubscribe
		If (pbSubscribe) Then
			AddHandler poMarket.MarketByOrderUpdate, AddressOf Market_MBOUpdate
			AddHandler poMarket.MarketCheckSubscriptionMBO, AddressOf Market_MBOCheckSubscription
		Else
			RemoveHandler poMarket.MarketByOrderUpdate, AddressOf Market_MBOUpdate
			RemoveHandler poMarket.MarketCheckSubscriptionMBO, AddressOf Market_MBOCheckSubscription
		End If
		poMarket.DepthSubscribeMBO(pbSubscribe)
		RaiseEvent MBOMarketUpdate(poMarket, poMarket.GetMarketByOrder())
	End Sub

	Private Sub Market_MBOUpdate(poMarket As APIPlus.Market, poMBO As APIPlus.MarketByOrder)
		RaiseEvent MBOMarketUpdate(poMarket, poMBO)
	End Sub

	Private Sub Market_MBOCheckSubscription(poMarket As APIPlus.Market, ByRef poArgs As APIPlus.MarketCheckSubscriptionMBOEventArgs)
		Dim bSubscribe As Boolean = False
		' A market that is not in the map leaves bSubscribe False and is reported as not wanting
		' MBO.
		Markets.TryGetValue(poMarket, bSubscribe)
		poArgs.SubscribeMBO(bSubscribe)
	End Sub

#Region "IDisposable Support"
	Private disposedValue As Boolean

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		If Not Me.disposedValue Then
			' Unsubscribing while the map is still filled detaches the handlers before the map is
			' cleared.
			If disposing Then
				'unsubscribe
				UnsubscribeAll()
				Markets.Clear()
			End If
			Me.disposedValue = True
		End If
	End Sub
	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region

End Class
