' Keeps the firms known to one host, built from accounts and firm-detail messages, and re-raises
' the order, position and account events of each firm's group account through one set of events on
' the list. Both loaders add a firm only when its key is new, using GetOrAdd so one instance per
' key survives. The mbSubscribed flag links the loaders to Subscribe and Unsubscribe: firms added
' while it is set are subscribed and wired at once, and Subscribe catches up firms added before.
Imports DALLEDEX.Messages

Public Class FirmList

    Private moHost As Host
    ''' <summary>
    ''' Firms keyed by each Firm's iu value; GetOrAdd keeps one Firm per key even when loads
    ''' overlap.
    ''' </summary>
    Private moHash As New Concurrent.ConcurrentDictionary(Of String, Firm)
    ''' <summary>
    ''' True between Subscribe and Unsubscribe; decides whether a newly added firm is subscribed and
    ''' wired on arrival.
    ''' </summary>
    Private mbSubscribed As Boolean = False

    ''' <summary>
    ''' Raised by LoadFirm only for a newly added firm, and by LoadUpdateFirm for every non-empty
    ''' message, new firm or not.
    ''' </summary>
    Public Event FirmUpdate(ByVal poFirmList As FirmList, ByVal poFirm As Firm)
    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub

    ''' <summary>
    ''' Returns Nothing when no firm is stored under the key; the argument is matched against keys
    ''' taken from Firm.iu.
    ''' </summary>
    Default Public ReadOnly Property Find(ByVal firm As String) As Firm
        Get
            Dim loFirm As Firm = Nothing
            moHash.TryGetValue(firm, loFirm)
            Return loFirm
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the stored Firm objects, not their keys, in no defined order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return moHash.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Accounts with an empty Firm are skipped, and a firm already stored causes no subscription
    ''' and no event.
    ''' </summary>
    Friend Sub LoadFirm(ByVal poAccount As Account)
        If poAccount.Firm <> "" Then
            Dim loFirm As New Firm(moHost, poAccount.Firm)
            Dim loAlreadyRegisteredFirm As Firm = Nothing
            ' GetOrAdd returns the stored firm if the key exists, otherwise stores and returns
            ' loFirm; the reference check tells which happened, so a discarded duplicate is never
            ' subscribed.
            loAlreadyRegisteredFirm = moHash.GetOrAdd(loFirm.iu, loFirm)
            If Object.ReferenceEquals(loAlreadyRegisteredFirm, loFirm) Then
                ' Subscribe only walks firms present when it runs, so a firm arriving later must
                ' subscribe here.
                If mbSubscribed Then
                    loFirm.Subscribe()
                    If loFirm.Group IsNot Nothing Then
                        AddHandlers(loFirm.Group)
                    End If
                End If
                RaiseEvent FirmUpdate(Me, loFirm)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Unlike LoadFirm, details are applied and FirmUpdate raised even for an existing firm. For
    ''' two messages naming the same firm, the first adds, subscribes if needed and applies details;
    ''' the second only applies details to the stored Firm.
    ''' </summary>
    Public Sub LoadUpdateFirm(ByVal msgFirmDetails As MsgFirmDetails)
        If msgFirmDetails.Firm <> "" Then
            Dim loFirm As New Firm(moHost, msgFirmDetails.Firm)
            Dim loAlreadyRegisteredFirm As Firm = Nothing
            loAlreadyRegisteredFirm = moHash.GetOrAdd(loFirm.iu, loFirm)
            If Object.ReferenceEquals(loAlreadyRegisteredFirm, loFirm) Then
                If mbSubscribed Then
                    loFirm.Subscribe()
                    If loFirm.Group IsNot Nothing Then
                        AddHandlers(loFirm.Group)
                    End If
                End If
            End If
            ' Uses the stored instance, which is loFirm only when it was just added.
            loAlreadyRegisteredFirm.SetDetails(msgFirmDetails)
            RaiseEvent FirmUpdate(Me, loAlreadyRegisteredFirm)
        End If
    End Sub
    Public Sub Subscribe()
        ' Set before the loop so loaders running meanwhile subscribe their own new firms; the
        ' IsSubscribed check skips any already subscribed.
        mbSubscribed = True
        For Each loFirm As Firm In moHash.Values
            If Not loFirm.IsSubscribed Then
                loFirm.Subscribe()
                If loFirm.Group IsNot Nothing Then
                    AddHandlers(loFirm.Group)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the flag, then detaches the relay handlers from each group and unsubscribes every
    ''' firm whether or not it was subscribed; removing a handler never added has no effect.
    ''' </summary>
    Public Sub Unsubscribe()
        mbSubscribed = False
        For Each loFirm As Firm In moHash.Values
            If loFirm.Group IsNot Nothing Then
                RemoveHandlers(loFirm.Group)
            End If
            loFirm.Unsubscribe()
        Next
    End Sub

    ''' <summary>
    ''' These mirror the events of each firm's group account; the private handlers below re-raise
    ''' them unchanged so consumers attach once to the list.
    ''' </summary>
    Public Event AccountDetails(ByVal poAccount As Account)
    Public Event AccountComplete(ByVal poAccount As Account)
    Public Event AccountUpdate(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)
    Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Public Event PositionUpdate(ByVal poPositions As AccountList.PositionUpdateList)
    Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(sender As Object, e As OrderUpdateEventArgs)
    Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
    Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
    Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)

    ''' <summary>
    ''' Wires all eleven relayed account events to this list; RemoveHandlers detaches the same
    ''' eleven.
    ''' </summary>
    Private Sub AddHandlers(ByVal poAccount As Account)
        AddHandler poAccount.OrderFill, AddressOf OrderFillHandler
        AddHandler poAccount.OrderFillLeg, AddressOf OrderFillLegHandler
        AddHandler poAccount.OrderAdded, AddressOf OrderAddedHandler
        AddHandler poAccount.OrderRemoved, AddressOf OrderRemovedHandler
        AddHandler poAccount.OrderUpdate, AddressOf OrderUpdateHandler
        AddHandler poAccount.AccountNotify, AddressOf AccountNotifyHandler
        AddHandler poAccount.AccountComplete, AddressOf AccountCompleteHandler
        AddHandler poAccount.AccountDetails, AddressOf AccountDetailsHandler
        AddHandler poAccount.AccountUpdate, AddressOf AccountUpdateHandler
        AddHandler poAccount.PositionUpdate, AddressOf PositionUpdateHandler
        AddHandler poAccount.OrderPerformance, AddressOf OrderPerformanceHandler
    End Sub
    Private Sub RemoveHandlers(ByVal poAccount As Account)
        RemoveHandler poAccount.OrderFill, AddressOf OrderFillHandler
        RemoveHandler poAccount.OrderFillLeg, AddressOf OrderFillLegHandler
        RemoveHandler poAccount.OrderAdded, AddressOf OrderAddedHandler
        RemoveHandler poAccount.OrderRemoved, AddressOf OrderRemovedHandler
        RemoveHandler poAccount.OrderUpdate, AddressOf OrderUpdateHandler
        RemoveHandler poAccount.AccountNotify, AddressOf AccountNotifyHandler
        RemoveHandler poAccount.AccountComplete, AddressOf AccountCompleteHandler
        RemoveHandler poAccount.AccountDetails, AddressOf AccountDetailsHandler
        RemoveHandler poAccount.AccountUpdate, AddressOf AccountUpdateHandler
        RemoveHandler poAccount.PositionUpdate, AddressOf PositionUpdateHandler
        RemoveHandler poAccount.OrderPerformance, AddressOf OrderPerformanceHandler
    End Sub
    Private Sub AccountCompleteHandler(ByVal poAccount As Account)
        RaiseEvent AccountComplete(poAccount)
    End Sub
    Private Sub AccountDetailsHandler(ByVal poAccount As Account)
        RaiseEvent AccountDetails(poAccount)
    End Sub
    Private Sub AccountUpdateHandler(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)
        RaiseEvent AccountUpdate(poAccount, pbDueToPosition)
    End Sub
    ''' <summary>
    ''' An account reports one position per call, but the list's event carries a PositionUpdateList,
    ''' so each call wraps the single account and position pair in a fresh list.
    ''' </summary>
    Private Sub PositionUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position)
        Dim loQueue As New AccountList.PositionUpdateList
        loQueue.Add(poAccount, poPosition)
        RaiseEvent PositionUpdate(loQueue)
    End Sub
    Private Sub AccountNotifyHandler(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
        RaiseEvent AccountNotify(poAccount, psText, pbImportant)
    End Sub
    Private Sub OrderAddedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderAdded(poAccount, poPosition, poOrders)
    End Sub
    Private Sub OrderUpdateHandler(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
        RaiseEvent OrderUpdate(sender, e)
    End Sub
    Private Sub OrderRemovedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderRemoved(poAccount, poPosition, poOrders)
    End Sub
    Private Sub OrderFillHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
        RaiseEvent OrderFill(poAccount, poPosition, poOrder, poTrade)
    End Sub
    Private Sub OrderFillLegHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        RaiseEvent OrderFillLeg(poAccount, poPosition, poOrder, poTradeLeg)
    End Sub
    Private Sub OrderPerformanceHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)
        RaiseEvent OrderPerformance(poAccount, poPosition, poOrders, penResponse)
    End Sub
End Class
