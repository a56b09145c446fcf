''' <summary>
''' Keeps a thread-safe set of market subscriptions keyed by exchange, contract and market IDs, and
''' re-raises each item's depth and settlement events as its own. Add stores an item only when its
''' key is new, then attaches handlers and starts its depth feed; Remove takes the item out and
''' undoes both steps. Clear swaps in an empty dictionary before unsubscribing the old items.
''' Dispose sets a flag that stops further relaying and then clears. Apart from a null item passed
''' to Add, errors are traced rather than thrown.
''' </summary>
Public Class RTDMarketListSubscription
    Implements IEnumerable(Of MarketSubscriptionItem)
    Implements IDisposable

    Public Event MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth, ByVal pblnIdentChanged As Boolean)
    Public Event MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
    Public Event MarketDetails(ByVal poMarket As Market)

    ''' <summary>
    ''' The key is the tuple (ExchangeID, ContractID, MarketID); tuples compare component by
    ''' component, so two items with the same three IDs share one key.
    ''' </summary>
    Private moMarketList As New Concurrent.ConcurrentDictionary(Of Tuple(Of String, String, String), MarketSubscriptionItem)
    ''' <summary>
    ''' Set only by Dispose and never reset; both event relays check it.
    ''' </summary>
    Private mblnIsDisposed As Boolean

#Region "PublicInterface"

    Public ReadOnly Property Count() As Integer
        Get
            Return moMarketList.Count
        End Get
    End Property


    Public Function ContainsKey(ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String) As Boolean
        Return moMarketList.ContainsKey(Tuple.Create(Of String, String, String)(exchangeid, contractid, marketid))
    End Function


    Function TryGetValue(ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String, ByRef value As MarketSubscriptionItem) As Boolean
        Return moMarketList.TryGetValue(Tuple.Create(Of String, String, String)(exchangeid, contractid, marketid), value)
    End Function


    Public Function GetEnumerator() As IEnumerator(Of MarketSubscriptionItem) Implements IEnumerable(Of MarketSubscriptionItem).GetEnumerator
        ' ConcurrentDictionary.Values returns a snapshot, so enumeration does not fail if items
        ' are added or removed meanwhile.
        Return moMarketList.Values.GetEnumerator()
    End Function


    Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moMarketList.Values.GetEnumerator()
    End Function


    Public Sub Add(ByVal market As MarketSubscriptionItem)
        If (market Is Nothing) Then
            Throw (New Exception("RTDMarketListSubscription::Market cannot be nothing."))
        End If
        Try
            With market
                ' TryAdd returns False for an existing key, so a second item with the same IDs is
                ' silently ignored and never subscribed; the first one stays.
                If moMarketList.TryAdd(Tuple.Create(Of String, String, String)(.ExchangeID, .ContractID, .MarketID), market) Then
                    SubscribeMarket(market)
                End If
            End With
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    Public Sub Remove(ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String)
        Try
            Dim lobjMarket As MarketSubscriptionItem = Nothing
            ' Unsubscription runs only when the key was present; an unknown key does nothing.
            If moMarketList.TryRemove(Tuple.Create(Of String, String, String)(exchangeid, contractid, marketid), lobjMarket) Then
                Me.UnSubscribeMarket(lobjMarket)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Public Sub Clear()
        Try
            Dim oMarketList As Concurrent.ConcurrentDictionary(Of Tuple(Of String, String, String), MarketSubscriptionItem) = moMarketList
            ' Swapping first means Adds that happen during the loop go into the new map and are
            ' not unsubscribed by it.
            moMarketList = New Concurrent.ConcurrentDictionary(Of Tuple(Of String, String, String), MarketSubscriptionItem)
            Dim marketArray As New List(Of MarketSubscriptionItem)
            ' Copying the old values into a list fixes the set of items the loop walks.
            marketArray.AddRange(oMarketList.Values)
            For Each market As MarketSubscriptionItem In marketArray
                ' Here the feed is stopped before handlers are detached, so updates raised while
                ' unsubscribing can still be relayed unless Dispose has set the flag.
                market.DepthUnsubscribe()
                RemoveHandler market.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
                RemoveHandler market.MarketSettlement, AddressOf OnMarketSettlement
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


#End Region

#Region "Protected Interface"
    Private Sub OnMarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth, ByVal pblnIdentChanged As Boolean)
        ' Events that arrive after Dispose are dropped.
        If (mblnIsDisposed) Then
            Return
        End If
        RaiseEvent MarketDepthUpdate(poMarket, poDepth, pblnIdentChanged)
    End Sub


    Private Sub OnMarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
        If (mblnIsDisposed) Then
            Return
        End If
        RaiseEvent MarketSettlement(poMarket, poSettlement)
    End Sub


    Private Sub SubscribeMarket(ByVal market As MarketSubscriptionItem)
        Try
            If Not market Is Nothing Then
                ' RemoveHandler does nothing when the handler is not attached, so removing first
                ' keeps a resubscribed item from relaying each event twice.
                RemoveHandler market.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
                RemoveHandler market.MarketSettlement, AddressOf OnMarketSettlement
                AddHandler market.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
                AddHandler market.MarketSettlement, AddressOf OnMarketSettlement
                market.DepthSubscribe()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    Private Sub UnSubscribeMarket(ByVal market As MarketSubscriptionItem)
        Try
            If Not market Is Nothing Then
                ' Detaching before DepthUnsubscribe keeps anything the item raises while
                ' unsubscribing from reaching this class's listeners.
                RemoveHandler market.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
                RemoveHandler market.MarketSettlement, AddressOf OnMarketSettlement
                market.DepthUnsubscribe()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Public Overridable Shadows Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not mblnIsDisposed Then
                ' Setting the flag before Clear suppresses events fired while items unsubscribe,
                ' and makes any later Dispose call a no-op.
                mblnIsDisposed = True
                Me.Clear()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

End Class
