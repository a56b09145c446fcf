' Keeps a keyed collection of account subscription items and re-raises their account, notification
' and position events as its own, so consumers subscribe once to the list rather than to each
' item. Add stores an item, attaches forwarding handlers and, for an already complete account,
' replays its details and, if subscribed, its state and positions; Remove and Clear detach those
' handlers. The forwarding handlers drop events once the list is disposed, and update and position
' events pass only while the item is subscribed.
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Linq
Imports System.Collections.Concurrent
Imports Microsoft.VisualBasic
Imports System.Web
Imports T4.StratDefinitions

Public Class RTDAccountList
    Implements System.IDisposable
    Implements System.Collections.Generic.IEnumerable(Of AccountSubscriptionItem)
#Region "Fields"

    ''' <summary>
    ''' Keyed by the item key; Clear replaces the whole dictionary, so any holder of the old
    ''' reference keeps seeing the old set.
    ''' </summary>
    Private moAccountList As ConcurrentDictionary(Of String, AccountSubscriptionItem)

    ''' <summary>
    ''' Set once by Dispose and checked by all four forwarding handlers before they raise anything.
    ''' </summary>
    Private mblnIsDisposed As Boolean

#End Region

#Region "Constructors/Initialisers"

    Public Sub New()
        Me.moAccountList = New ConcurrentDictionary(Of String, AccountSubscriptionItem)
    End Sub

#End Region

#Region "Events"

    Public Event AccountDetails(ByVal account As AccountSubscriptionItem)
    Public Event AccountUpdate(ByVal account As AccountSubscriptionItem, ByVal duetoposition As Boolean)
    Public Event AccountNotify(ByVal account As AccountSubscriptionItem, ByVal text As String, ByVal important As Boolean)
    Public Event PositionUpdate(ByVal account As AccountSubscriptionItem, ByVal position As Position)

#End Region

    Public Function ContainsKey(ByVal key As String) As Boolean
        ' The key is lowercased before lookup, so it matches only entries whose stored key is
        ' already lowercase; Add and Remove use keys exactly as given.
        Return moAccountList.ContainsKey(key.ToLower())
    End Function

    Public Function TryGetValue(ByVal key As String, ByRef value As AccountSubscriptionItem) As Boolean
        Return moAccountList.TryGetValue(key.ToLower(), value)
    End Function

    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of AccountSubscriptionItem) Implements System.Collections.Generic.IEnumerable(Of AccountSubscriptionItem).GetEnumerator
        ' Both enumerators iterate the dictionary's current values, in no order the dictionary
        ' defines.
        Return moAccountList.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return moAccountList.Values.GetEnumerator
    End Function
#Region "Manage Subscription List"
    'handle adding of accounts to the list
    Public Sub Add(ByVal item As AccountSubscriptionItem)
        ' This check sits outside the Try, so a null item throws to the caller instead of being
        ' traced.
        If item Is Nothing Then Throw New System.Exception("RTDAccountList::Account cannot be nothing.")
        ' TryAdd fails on a duplicate key, keeping the existing item and attaching no second set
        ' of handlers and replaying nothing.
        Try
            'add account to internal list if not already contained
            If Me.moAccountList.TryAdd(item.Key, item) Then
                'handle events
                AddHandler item.AccountDetails, AddressOf OnAccountDetails
                AddHandler item.AccountUpdate, AddressOf OnAccountUpdate
                AddHandler item.AccountNotify, AddressOf OnAccountNotify
                AddHandler item.PositionUpdate, AddressOf OnPositionUpdate
                ' Replay for a late subscriber: a complete, subscribed account with three
                ' positions raises five events, namely details, one update with duetoposition
                ' False, and one PositionUpdate per position.
                If item.Account.Complete Then
                    'signal account details for already existing account
                    RaiseEvent AccountDetails(item)
                    If item.Subscribed Then
                        'if the new subscription is already subscribed return values.
                        RaiseEvent AccountUpdate(item, False)
                        'try to retrieve the current positions
                        For Each position As Position In item.Account.Positions
                            RaiseEvent PositionUpdate(item, position)
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Exceptions, including ones thrown by consumers of the replayed events, are traced
            ' and swallowed; an item already added stays in the list with its handlers attached.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    'removes account from the list in case the account is unsubscribed
    Public Sub Remove(ByVal accountnumber As String)
        Try
            'remove account from internal list if contained
            Dim removeditem As AccountSubscriptionItem = Nothing
            ' The account number is not lowercased here, and a key that is absent leaves the list
            ' unchanged.
            If Me.moAccountList.TryRemove(accountnumber, removeditem) Then
                'disconnect events
                RemoveHandler removeditem.AccountDetails, AddressOf OnAccountDetails
                RemoveHandler removeditem.AccountUpdate, AddressOf OnAccountUpdate
                RemoveHandler removeditem.AccountNotify, AddressOf OnAccountNotify
                RemoveHandler removeditem.PositionUpdate, AddressOf OnPositionUpdate
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


#End Region

#Region "Event passing of underlying items"
    ''' <summary>
    ''' The disposed check comes first, so nothing reaches consumers after Dispose even though the
    ''' items keep these handlers attached.
    ''' </summary>
    Private Sub OnAccountUpdate(account As AccountSubscriptionItem, duetoposition As Boolean)
        If mblnIsDisposed Then Exit Sub
        If account.Subscribed Then 'only propagate event if subscribed
            RaiseEvent AccountUpdate(account, duetoposition)
        End If
    End Sub

    ''' <summary>
    ''' Details and notifications are forwarded whatever the subscription state; only disposal
    ''' blocks them.
    ''' </summary>
    Private Sub OnAccountDetails(account As AccountSubscriptionItem)
        If mblnIsDisposed Then Exit Sub
        RaiseEvent AccountDetails(account)
    End Sub

    Private Sub OnAccountNotify(ByVal account As AccountSubscriptionItem, ByVal text As String, ByVal important As Boolean)
        If mblnIsDisposed Then Exit Sub
        RaiseEvent AccountNotify(account, text, important)
    End Sub

    Private Sub OnPositionUpdate(account As AccountSubscriptionItem, position As Position)
        If mblnIsDisposed Then Exit Sub
        If account.Subscribed Then 'only propagate event if subscribed
            RaiseEvent PositionUpdate(account, position)
        End If
    End Sub

#End Region

#Region "Clear Dictionary"
    Public Sub Clear()
        Dim oldaccountlist As ConcurrentDictionary(Of String, AccountSubscriptionItem)
        'exchange dictionary to avoid locking
        oldaccountlist = Me.moAccountList
        ' Swapping in a fresh dictionary first means concurrent Add calls land in the new set
        ' while the old items are detached below.
        Me.moAccountList = New ConcurrentDictionary(Of String, AccountSubscriptionItem)

        'prepare deregistration of removed items
        Dim removeditems As New List(Of AccountSubscriptionItem)
        ' Copies the old values so the detach loop works on a fixed list.
        removeditems.AddRange(oldaccountlist.Values)

        For Each removeditem As AccountSubscriptionItem In removeditems
            'remove events
            RemoveHandler removeditem.AccountDetails, AddressOf OnAccountDetails
            RemoveHandler removeditem.AccountUpdate, AddressOf OnAccountUpdate
            RemoveHandler removeditem.AccountNotify, AddressOf OnAccountNotify
            RemoveHandler removeditem.PositionUpdate, AddressOf OnPositionUpdate
        Next

    End Sub

#End Region

#Region "IDisposable Support"

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not mblnIsDisposed Then
                mblnIsDisposed = True
                ' Only empties the dictionary without detaching item handlers, so the flag set
                ' just above is what silences forwarding.
                Me.moAccountList.Clear()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

End Class
