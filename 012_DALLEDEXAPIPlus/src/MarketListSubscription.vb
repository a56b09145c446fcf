''' <summary>
''' Holds a set of markets keyed by market ID and, while subscribed, asks each one for depth at one
''' shared buffer and level setting, passing matching depth updates on as its own event. Subscribe
''' stores the setting and sets a flag, so markets added later by Include or SetRange are subscribed
''' with the same setting; UnSubscribe clears the flag and releases every market. Each method that
''' changes the list or the setting runs under one SyncController lock, and errors inside are
''' traced, not thrown, except for null arguments. Dispose marks the object first, so handlers still
''' attached return early.
''' </summary>
Public Class MarketListSubscription
    Implements IDisposable
    Implements IEnumerable(Of Market)

#Region " Events "
    ''' <summary>
    ''' Raised only for updates whose change buffer passes the IsDepthBufferSet check against this
    ''' list's buffer in OnMarketDepthUpdate.
    ''' </summary>
    Public Event MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth)
    Public Event MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
#End Region

#Region " Declarations "
    ''' <summary>
    ''' Keyed by Market.MarketID; adding a market whose ID is already present is skipped rather than
    ''' replacing the entry.
    ''' </summary>
    Private moMarketList As New Dictionary(Of String, Market)
    ''' <summary>
    ''' A single lock guards the dictionary and the subscription fields; SetRange, Subscribe, Remove
    ''' and Clear take it again through SubscribeMarket or UnSubscribeMarket while already holding
    ''' it.
    ''' </summary>
    Private mSyncController As New SyncController("MarketListSubscription.Monitor_Subscriptions")
    ''' <summary>
    ''' Replaced by Subscribe before any market is subscribed; UnSubscribe sets it to zero.
    ''' </summary>
    Private mDepthBuffer As DepthBuffer = DepthBuffer.ChangeL1 Or DepthBuffer.ChangeL2
    Private mDepthLevels As DepthLevels = DepthLevels.One
    ''' <summary>
    ''' True between Subscribe and UnSubscribe; decides whether Include and SetRange subscribe the
    ''' markets they add.
    ''' </summary>
    Private mblnSubscribe As Boolean = False
    ''' <summary>
    ''' Set once by Dispose; the event handlers read it without taking the lock.
    ''' </summary>
    Private mblnIsDisposed As Boolean = False
#End Region

#Region " Dictionary Overrides "
    Public Function ContainsKey(ByVal key As String) As Boolean
        Return moMarketList.ContainsKey(key)
    End Function

#Region " IEnumerable Implementation "
    ' Implements the IEnumerable of this collection object
    Public Function GetEnumerator() As IEnumerator(Of Market) Implements IEnumerable(Of Market).GetEnumerator
        ' Enumerates the live dictionary without the lock, so changing the list while enumerating
        ' makes the .NET enumerator throw.
        Return moMarketList.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moMarketList.Values.GetEnumerator
    End Function

#End Region

    ' Adds markets from provided dictionary
    Public Sub SetRange(ByVal markets As Dictionary(Of String, Market))
        ' Null is rejected before the lock; a failure later on is traced and swallowed, which can
        ' leave the list only partly updated.
        If markets Is Nothing Then Throw New Exception("MarketListSubscription::SetRange market list cannot be nothing.")

        Try
            mSyncController.EnterLock("MarketListSubscription::SetRange")

            ' Differences are gathered first because the dictionary cannot be changed while its
            ' values are being enumerated.
            Dim newMarkets As List(Of Market) = New List(Of Market), oldMarkets As List(Of Market) = New List(Of Market)

            'Find all unsubscribing markets
            For Each m As Market In moMarketList.Values
                ' Example: current {A, B} and new {B, C} put A in oldMarkets and C in newMarkets,
                ' while B keeps its handlers and subscription unchanged.
                If Not markets.ContainsKey(m.MarketID) Then
                    oldMarkets.Add(m)
                End If
            Next

            'Find all new markets
            For Each m As Market In markets.Values
                If Not moMarketList.ContainsKey(m.MarketID) Then
                    newMarkets.Add(m)
                End If
            Next

            'Remove all unsubscribing markets
            For Each m In oldMarkets
                RemoveHandler m.MarketCheckSubscription, AddressOf Me.OnMarketCheckSubscription
                RemoveHandler m.MarketDepthUpdate, AddressOf Me.OnMarketDepthUpdate
                ' Zero buffer and zero levels withdraw this list's depth request, the same call
                ' UnSubscribeMarket makes.
                m.DepthSubscribe(CType(0, DepthBuffer), CType(0, DepthLevels))
                moMarketList.Remove(m.MarketID)
            Next

            'Add all new markets (and subscribe)
            For Each m As Market In newMarkets
                If mblnSubscribe Then SubscribeMarket(m)
                moMarketList.Add(m.MarketID, m)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::SetRange")
        End Try
    End Sub

    ' Add a market to the subscription
    Public Sub Include(ByVal market As Market)
        If market Is Nothing Then Throw New Exception("MarketListSubscription::Include market cannot be nothing.")

        Try
            mSyncController.EnterLock("MarketListSubscription::Include")

            ' An ID already in the list makes the call do nothing, even when a different Market
            ' object is passed.
            If Not moMarketList.ContainsKey(market.MarketID) Then
                If mblnSubscribe Then SubscribeMarket(market)

                moMarketList.Add(market.MarketID, market)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::Include")
        End Try
    End Sub

    ' Removes a market from the subscription
    Public Overloads Sub Remove(ByVal marketid As String)
        Try
            mSyncController.EnterLock("MarketListSubscription::Remove")

            Dim moResult As Market = Nothing

            ' An ID not in the list is ignored.
            If moMarketList.TryGetValue(marketid, moResult) Then
                UnSubscribeMarket(moResult)

                moMarketList.Remove(marketid)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::Remove")
        End Try
    End Sub

    ' Removes all markets from the list
    Public Sub Clear()
        Try
            mSyncController.EnterLock("MarketListSubscription::Clear")

            ' Only the markets are released; the subscribed flag and setting stay, so later
            ' additions are still subscribed.
            For Each moMarket In moMarketList.Values
                UnSubscribeMarket(moMarket)
            Next

            moMarketList.Clear()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::Clear")
        End Try
    End Sub
#End Region

#Region " Subscriptions "
    ' Subscribes to specific depth/subscription for all markets
    Public Sub Subscribe(ByVal depthbuffer As DepthBuffer, ByVal depthlevels As DepthLevels)
        Try
            mSyncController.EnterLock("MarketListSubscription::Subscribe")

            ' The flag and setting are stored before the loop so SubscribeMarket sends the new
            ' values to every existing market.
            mblnSubscribe = True
            mDepthBuffer = depthbuffer
            mDepthLevels = depthlevels

            For Each moMarket As Market In moMarketList.Values
                SubscribeMarket(moMarket)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::Subscribe")
        End Try
    End Sub

    Private Sub SubscribeMarket(ByVal market As Market)
        Try
            mSyncController.EnterLock("MarketListSubscription::SubscribeMarket")

            If Not market Is Nothing Then
                ' Removing before adding keeps one copy of each handler when a market is
                ' subscribed again, for example by a second Subscribe call.
                RemoveHandler market.MarketCheckSubscription, AddressOf Me.OnMarketCheckSubscription
                RemoveHandler market.MarketDepthUpdate, AddressOf Me.OnMarketDepthUpdate
                AddHandler market.MarketCheckSubscription, AddressOf Me.OnMarketCheckSubscription
                AddHandler market.MarketDepthUpdate, AddressOf Me.OnMarketDepthUpdate

                market.DepthSubscribe(mDepthBuffer, mDepthLevels)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::SubscribeMarket")
        End Try
    End Sub

    ' Unsubscribes from depth/subscription for all markets
    Public Sub UnSubscribe()
        Try
            mSyncController.EnterLock("MarketListSubscription::UnSubscribe")

            mblnSubscribe = False
            ' The buffer goes to zero but levels return to One, unlike the zero levels sent to
            ' each market.
            mDepthBuffer = CType(0, DepthBuffer)
            mDepthLevels = DepthLevels.One

            For Each moMarket As Market In moMarketList.Values
                UnSubscribeMarket(moMarket)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::UnSubscribe")
        End Try
    End Sub

    ''' <summary>
    ''' Releases a market without removing it from the dictionary, so a later Subscribe subscribes
    ''' it again.
    ''' </summary>
    Public Sub UnSubscribeMarket(ByVal market As Market)
        Try
            mSyncController.EnterLock("MarketListSubscription::UnSubscribeMarket")

            If Not market Is Nothing Then
                RemoveHandler market.MarketCheckSubscription, AddressOf Me.OnMarketCheckSubscription
                RemoveHandler market.MarketDepthUpdate, AddressOf Me.OnMarketDepthUpdate
                market.DepthSubscribe(CType(0, DepthBuffer), CType(0, DepthLevels))
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::UnSubscribeMarket")
        End Try
    End Sub
#End Region

#Region " Event Handlers "
    Private Sub OnMarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        If mblnIsDisposed Then Return

        Try
            mSyncController.EnterLock("MarketListSubscription::OnMarketCheckSubscription")

            ' Each ByRef value becomes what DepthSubscribeAtLeast returns for this list's value
            ' and the incoming one, so this list's request is folded into the market's check.
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(Me.mDepthBuffer, penDepthBuffer)
            penDepthLevels = poMarket.DepthSubscribeAtLeast(Me.mDepthLevels, penDepthLevels)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            mSyncController.ExitLock("MarketListSubscription::OnMarketCheckSubscription")
        End Try
    End Sub

    Private Sub OnMarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth)
        If mblnIsDisposed Then Return

        ' Updates whose change buffer does not pass the check against this list's buffer are
        ' dropped.
        If poMarket.IsDepthBufferSet(Me.mDepthBuffer, poDepth.ChangeBuffer) Then
            RaiseEvent MarketDepthUpdate(poMarket, poDepth)
        End If
    End Sub

    Private Sub OnMarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
        If mblnIsDisposed Then Return

        ' Passed on with no filtering.
        RaiseEvent MarketSettlement(poMarket, poSettlement)
    End Sub
#End Region

#Region " Dispose "
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Setting the flag before UnSubscribe makes handlers fired during the release return
            ' early; a second Dispose does nothing.
            If Not mblnIsDisposed Then
                mblnIsDisposed = True

                UnSubscribe()

                If Not moMarketList Is Nothing Then moMarketList.Clear()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

End Class
