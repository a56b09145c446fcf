' AccountList keeps every account known to the host, indexed by account ID in a concurrent
' dictionary and in insertion order in a list, and routes each incoming message to the account it
' names. Account-details messages create real accounts on first sight. Group accounts are created
' on request or loaded from XML, and saved back to XML. Every account's events are subscribed to
' when it is added and re-raised here, so consumers listen to one object. A background thread
' started in the constructor asks each account for its UPL once a second until Dispose stops it.
Imports DALLEDEX.Messages
Imports T4.Connection
Imports System.Threading
Imports System.Xml
Imports System.Collections.Concurrent


Public Class AccountList
    Implements IEnumerable(Of Account), IDisposable

#Region "Events"

    Public Event AccountDetails(ByVal poAccount As Account)
    Public Event AccountComplete(ByVal poAccount As Account)
    Public Event AccountUpdate(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)
    Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
    Public Event PositionUpdate(ByVal poPositions As PositionUpdateList, ByVal pbPNLUpdate As Boolean)
    Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
    Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
    Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
    Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
    Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)

#End Region

    Private moHost As Host

    ''' <summary>
    ''' Decides membership. GetOrAdd in the private Add keeps one instance per account ID even when
    ''' two threads add the same ID at once.
    ''' </summary>
    Private moHash As ConcurrentDictionary(Of String, Account) = New ConcurrentDictionary(Of String, Account)

    ''' <summary>
    ''' Holds the same accounts as moHash in the order they were added, for index access and
    ''' enumeration. Add and GetEnumerator lock on this list itself.
    ''' </summary>
    Private moList As List(Of Account) = New List(Of Account)

    Private moUPLThread As Threading.Thread

    ''' <summary>
    ''' Polled by OnUPLThread as its loop condition. It is separate from disposedValue, which only
    ''' guards against running Dispose twice.
    ''' </summary>
    Private mbDisposed As Boolean = False

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

#Region "Constructors"

    ''' <summary>
    ''' The UPL thread starts here, before any account exists. Its first passes simply enumerate an
    ''' empty list.
    ''' </summary>
    Friend Sub New(poHost As Host)
        moHost = poHost
        moUPLThread = ThreadUtil.CreateThread(AddressOf OnUPLThread, "AccountList::UPL", True)
        moUPLThread.Start()
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' A second Dispose call does nothing. The thread is stopped only on the disposing path.
        If Not Me.disposedValue Then
            If disposing Then
                ' The flag is set before StopThread so that the loop condition in OnUPLThread is
                ' already false when the thread is stopped.
                mbDisposed = True
                ThreadUtil.StopThread(moUPLThread)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region "Connection data"

    Friend Sub InitialiseConnectionData()
        ' Iterates the dictionary, not the list. Group accounts are skipped because only
        ' AccountReal carries connection data.
        For Each moAcc As Account In moHash.Values
            If moAcc.Type = Account.AccountType.Real Then
                DirectCast(moAcc, AccountReal).InitialiseConnectionData()
            End If
        Next
    End Sub

    Friend Sub DeInitialiseConnectionData()
        For Each moAcc As Account In moHash.Values
            If moAcc.Type = Account.AccountType.Real Then
                DirectCast(moAcc, AccountReal).DeInitialiseConnectionData()
            End If
        Next
    End Sub

#End Region

#Region "Message Handler"

    ''' <summary>
    ''' Dispatches on MessageType. Types not listed fall through silently. AccountDetails and
    ''' AccountDetails2 share one handler, which unwraps the newer form. ProcessAccountSnapshot
    ''' calls back into this method for each message it contains.
    ''' </summary>
    Friend Sub Message(ByVal poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.AccountSnapshot
                ProcessAccountSnapshot(poMessage)

            Case MessageType.AccountGroupSnapshot
                ProcessAccountGroupSnapshot(poMessage)

            Case MessageType.AccountDetails, MessageType.AccountDetails2
                ProcessAccountDetails(poMessage)

            Case MessageType.AccountUpdate2
                ProcessAccountUpdate(poMessage)
            Case MessageType.AccountPosition2
                ProcessAccountPosition(poMessage)
            Case MessageType.AccountDayChange
                ProcessAccountDayChange(poMessage)
            Case MessageType.AccountNotify
                ProcessAccountNotify(poMessage)

            Case MessageType.OrderUpdateMultiD
                ProcessOrderUpdate(poMessage)
            Case MessageType.OrderHistory2
                ProcessOrderHistory(poMessage)
            Case MessageType.OrderPerformance3
                ProcessOrderPerformance(poMessage)
            Case MessageType.OrderTradeHistoryResponse
                ProcessOrderTradeHistoryResponse(poMessage)
        End Select
    End Sub

#End Region

#Region "Processing Snapshot Messages"

    Private Sub ProcessAccountSnapshot(ByVal poMessage As Message)
        ' The implicit conversion from Message relies on the MessageType case in Message having
        ' already selected this type.
        Dim moSnapshot As MsgAccountSnapshot = poMessage
        Dim moAcc As Account = Me(moSnapshot.AccountID)

        ' The account must already exist, normally from an earlier details message. If it does
        ' not, none of the contained messages are processed at all, only the error is logged.
        If moAcc IsNot Nothing Then
            'Process the actual message.
            Dim moMessage As Message
            ' Each contained message is dispatched as if it had arrived on its own. The loop runs
            ' before ProcessAccountComplete, so the completion event follows all of the snapshot's
            ' updates.
            For Each moMessage In moSnapshot
                Message(moMessage)
            Next
            'This will raise the AccountComplete event when all the updates are done
            DirectCast(moAcc, AccountReal).ProcessAccountComplete()
        Else
            Trace.WriteLine("AccountList::ProcessAccountSnapshot Account [" & moSnapshot.AccountID & "] not found.", "Error")
        End If

    End Sub

    Private Sub ProcessAccountGroupSnapshot(ByVal poMessage As Message)
        Dim moSnapshot As MsgAccountGroupSnapshot = poMessage

        ' The same group snapshot is handed to every listed account. Missing or non-real IDs are
        ' logged and skipped without stopping the loop.
        For Each moAccID As String In moSnapshot.AccountList
            Dim moAcc As Account = Me(moAccID)
            If moAcc IsNot Nothing Then
                If moAcc.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
                    DirectCast(moAcc, AccountReal).ProcessAccountGroupSnapshot(moSnapshot)
                Else
                    Trace.WriteLine("AccountList::ProcessAccountGroupSnapshot Account [" & moAccID & "] is not real!" & Environment.NewLine & moSnapshot.ToXML, "Error")
                End If
            Else
                Trace.WriteLine("AccountList::ProcessAccountGroupSnapshot Account [" & moAccID & "] not found.", "Error")
            End If
        Next
    End Sub

#End Region

#Region "Account Information"

    ''' <summary>
    ''' The only path in this class that creates real accounts from the message stream. A details
    ''' message for a known ID reuses the existing instance, so repeated details refresh it rather
    ''' than duplicate it.
    ''' </summary>
    Private Sub ProcessAccountDetails(ByVal poMessage As Message)
        Dim moDetails As MsgAccountDetails

        ' Details2 wraps a plain MsgAccountDetails in its Details property. Both branches leave
        ' moDetails holding the same shape.
        If poMessage.MessageType = MessageType.AccountDetails2 Then
            moDetails = DirectCast(poMessage, MsgAccountDetails2).Details
            Debug.WriteLine("ProcessAccountDetails " & DirectCast(poMessage, MsgAccountDetails2).Details.AccountID)
        Else
            moDetails = poMessage
            Debug.WriteLine("ProcessAccountDetails " & DirectCast(poMessage, MsgAccountDetails).AccountID)

        End If

        ' Add returns the existing account when the ID is already registered, and in that case the
        ' Account value passed here is not applied by Add.
        Dim moAccount As Account = Add(moDetails.AccountID, moDetails.Account)
        DirectCast(moAccount, AccountReal).ProcessAccountDetails(moDetails)

        ' Firm loading runs after ProcessAccountDetails, so it sees the account with its details
        ' already applied.
        moHost.AccountData.Firms.LoadFirm(moAccount)

        ' Raised after firm loading, so listeners see the account with its firm data loaded.
        RaiseEvent AccountDetails(moAccount)
    End Sub

    Private Sub ProcessAccountUpdate(ByVal poMessage As Message)
        Dim moMessage As MsgAccountUpdate2 = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            ' Unlike most of the handlers below, this one checks the account type before casting
            ' and logs non-real accounts.
            If moAcc.Type = DALLEDEX.APIPlus.Account.AccountType.Real Then
                DirectCast(moAcc, AccountReal).ProcessAccountUpdate(moMessage)
            Else
                Trace.WriteLine("AccountList::ProcessAccountUpdate Account [" & moMessage.AccountID & "] is not real!" & Environment.NewLine & moMessage.ToXML, "Error")
            End If
        Else
            Trace.WriteLine("AccountList::ProcessAccountUpdate Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    ''' <summary>
    ''' This and the following handlers share one pattern: find the account by ID, hand the typed
    ''' message to AccountReal, or log when the ID is unknown. None of them create accounts.
    ''' </summary>
    Private Sub ProcessAccountPosition(ByVal poMessage As Message)
        Dim moMessage As MsgAccountPosition2 = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessAccountPosition(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessAccountPosition Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessAccountDayChange(ByVal poMessage As Message)
        Dim moMessage As MsgAccountDayChange = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessAccountDayChange(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessAccountDayChange Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessAccountNotify(ByVal poMessage As Message)
        Dim moMessage As MsgAccountNotify = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessAccountNotify(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessAccountNotify Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

#End Region

#Region "Process Orders"

    Private Sub ProcessOrderUpdate(ByVal poMessage As Message)
        Dim moMessage As MsgOrderUpdateMultiD = poMessage
        Debug.WriteLine("ProcessOrderUpdate " & moMessage.AccountID)
        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessOrderUpdate(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessOrderUpdate Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessOrderPerformance(ByVal poMessage As Message)

        Dim moMessage As MsgOrderPerformance3 = poMessage

        Dim moAcc As Account = Me(moMessage.AccountID)

        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessOrderPerformance(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessOrderPerformance Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessOrderHistory(ByVal poMessage As Message)
        Dim moMessage As MsgOrderHistory2 = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)
        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessOrderHistory(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessOrderHistory Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

    Private Sub ProcessOrderTradeHistoryResponse(ByVal poMessage As Message)
        Dim moMessage As MsgOrderTradeHistoryResponse = poMessage
        Dim moAcc As Account = Me(moMessage.AccountID)
        If moAcc IsNot Nothing Then
            DirectCast(moAcc, AccountReal).ProcessOrderTradeHistoryResponse(moMessage)
        Else
            Trace.WriteLine("AccountList::ProcessOrderTradeHistoryResponse Account [" & moMessage.AccountID & "] not found.", "Error")
        End If
    End Sub

#End Region

#Region "UPL"

    ''' <summary>
    ''' Each pass builds one fresh PositionUpdateList that is shared by all accounts in that pass.
    ''' An account whose CalculateUPLAsync returns True triggers PositionUpdate with pbPNLUpdate
    ''' True. For example, if accounts A and B both return True, the event fires twice, both times
    ''' with the same list object, which B's call may have added to after A's event.
    ''' </summary>
    Private Sub OnUPLThread()
        While mbDisposed = False
            Try
                Dim moUpdateList As New PositionUpdateList
                ' For Each over Me goes through GetEnumerator, which iterates a copy of moList, so
                ' accounts added during the pass do not disturb it.
                For Each moAcc As Account In Me
                    If moAcc.CalculateUPLAsync(moUpdateList) Then
                        RaiseEvent PositionUpdate(moUpdateList, True)
                    End If
                Next

            Catch ex As Exception
                Trace.WriteLine("AccountList::OnUPLThread Error: " & ex.ToString, "Error")
            End Try

            ' The one-second sleep follows every pass, so after Dispose sets mbDisposed the loop
            ' may take up to that long to see it.
            Threading.Thread.Sleep(1000)
        End While
    End Sub

    ''' <summary>
    ''' Carries the account/position pairs for one PositionUpdate event. The constructor and Add are
    ''' Friend, so only this assembly can build or fill a list.
    ''' </summary>
    Public Class PositionUpdateList
        Private moCol As New ArrayList

        ''' <summary>
        ''' Immutable pair naming one position that changed and the account that holds it.
        ''' </summary>
        Public Class PositionUpdate
            Public ReadOnly Account As Account
            Public ReadOnly Position As Position
            Friend Sub New(ByVal poAccount As Account, ByVal poPosition As Position)
                Me.Account = poAccount
                Me.Position = poPosition
            End Sub
        End Class

        Friend Sub New()
        End Sub

        Friend Sub Add(ByVal poAccount As Account, ByVal poPosition As Position)
            moCol.Add(New PositionUpdate(poAccount, poPosition))
        End Sub

        ''' <summary>
        ''' Index is zero-based in order of Add. An index out of range throws from the underlying
        ''' ArrayList.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As PositionUpdate
            Get
                Return DirectCast(moCol(index), PositionUpdate)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        Public Function GetEnumerator() As System.Collections.IEnumerator
            Return moCol.GetEnumerator
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Runs under the host's write lock. Events raised here fire before the Finally releases it, so
    ''' AccountDetails handlers run with the lock still held.
    ''' </summary>
    Public Function CreateNewGroup(psAccount As String, psDescription As String) As AccountGroup
        moHost.EnterWriteLock("AccountList::CreateNewGroup", -1)

        Try
            ' A new GUID, upper-cased, becomes the group's account ID, so a created group does not
            ' reuse an existing ID in practice.
            Dim psAccountID As String = UCase(System.Guid.NewGuid().ToString())
            Dim acctGroup As New AccountGroup(moHost, psAccountID, psAccount, psDescription)
            Add(acctGroup)
            RaiseEvent AccountDetails(acctGroup)

            Return acctGroup

        Finally
            moHost.ExitLock("AccountList::CreateNewGroup")
        End Try
    End Function

#Region "Account List"

    ''' <summary>
    ''' Get-or-create for real accounts. When the ID exists, the existing account is returned and
    ''' the name arguments are ignored.
    ''' </summary>
    Friend Function Add(psAccountID As String, psAccount As String, Optional psAccountName As String = "", Optional psDisplayName As String = "") As Account
        Add = Me(psAccountID)

        If Add Is Nothing Then
            Add = New AccountReal(moHost, psAccountID, psAccount, psAccountName, psDisplayName)
            ' The private overload may return a different instance than the one just built, if
            ' another thread registered the same ID between the lookup and this call. The returned
            ' one is the instance to use.
            Add = Me.Add(Add)
        End If
    End Function

    ''' <summary>
    ''' Registers an account unless its ID is already taken, and always returns the instance that
    ''' ends up in the dictionary.
    ''' </summary>
    Private Function Add(ByVal poAccount As Account) As Account
        'Adding another thread that is using multiple threads
        'So pevent thread cross over
        Dim moAcc As Account = Nothing

        moAcc = moHash.GetOrAdd(poAccount.AccountID, poAccount)

        ' Reference comparison: only the caller whose instance won GetOrAdd appends it to moList
        ' and subscribes to it. A losing duplicate is neither listed nor wired, so list and
        ' dictionary keep the same members.
        If moAcc Is poAccount Then
            SyncLock moList
                moList.Add(poAccount)
            End SyncLock
            AddHandlers(poAccount)
        End If

        Return moAcc
    End Function

    ''' <summary>
    ''' Subscribes to eleven account events. Each is routed to a forwarder below that re-raises it
    ''' as this class's event with the same arguments.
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

    ''' <summary>
    ''' Returns Nothing for an unknown ID, which is why every Process method checks the result. A
    ''' Nothing ID makes TryGetValue throw ArgumentNullException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal AccountID As String) As Account
        Get

            Dim mo As Account = Nothing
            moHash.TryGetValue(AccountID, mo)
            Return mo
        End Get
    End Property

    ''' <summary>
    ''' Positions follow insertion order. The list is read without taking its lock.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As Account
        Get
            Return moList(piIndex)
        End Get
    End Property

    Public Function Contains(ByVal AccountID As String) As Boolean
        Return moHash.ContainsKey(AccountID)
    End Function

    ''' <summary>
    ''' Counts the list, which matches the dictionary because only the private Add writes either
    ''' one.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' Copies the list under its lock and enumerates the copy. Callers such as the UPL thread can
    ''' iterate while other threads add accounts.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Account) Implements System.Collections.Generic.IEnumerable(Of Account).GetEnumerator
        SyncLock moList
            Return New List(Of Account)(moList).GetEnumerator
        End SyncLock
    End Function

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

#End Region

#Region "Event handler - to be improved with intermediate receiving class"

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
    ''' Wraps the single position in a new list and raises with pbPNLUpdate False. That flag
    ''' distinguishes it from the UPL thread's batches, which pass True.
    ''' </summary>
    Private Sub PositionUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position)
        ' this should never happen with the APIPlus model
        ' position updates are calculated separately
        Dim moList As PositionUpdateList = New PositionUpdateList
        moList.Add(poAccount, poPosition)
        RaiseEvent PositionUpdate(moList, False)
    End Sub

    Private Sub AccountNotifyHandler(ByVal poAccount As Account, psText As String, pbImportant As Boolean)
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

    Private Sub OrderPerformanceHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, penResponse As ResponsePending)
        RaiseEvent OrderPerformance(poAccount, poPosition, poOrders, penResponse)
    End Sub

#End Region

#Region "Account Table Group Support"
    ''' <summary>
    ''' Runs under the host's write lock. Only element children named "Gp" are loaded. Other
    ''' elements, text and comments are ignored.
    ''' </summary>
    Public Sub GroupsFromXML(poNode As XmlNode)
        moHost.EnterWriteLock("AccountList::GroupsFromXML", -1)
        Try
            For Each poNodeX As XmlNode In poNode.ChildNodes

                If poNodeX.NodeType = XmlNodeType.Element Then
                    Select Case poNodeX.Name
                        Case "Gp"
                            LoadGroup(poNodeX)
                    End Select
                End If
            Next
        Finally
            moHost.ExitLock("AccountList::GroupsFromXML")
        End Try
    End Sub

    Private Sub LoadGroup(poNode As XmlNode)
        ' A missing ID attribute yields the supplied default.
        Dim psAccountID As String = XMLUtil.GetAttribute(poNode, "ID", "")
        Dim acctGroup As AccountGroup = New AccountGroup(moHost, psAccountID, "", "")
        acctGroup.LoadGroup(poNode)
        ' When the ID is already registered, Add keeps the existing account and the group loaded
        ' here is discarded.
        Add(acctGroup)
    End Sub

    ''' <summary>
    ''' Rebuilds the AGL child from scratch. Any previous AGL is removed first and a new one is
    ''' attached only if at least one non-deleted group exists. With no groups, the old AGL is
    ''' removed and nothing takes its place.
    ''' </summary>
    Public Sub SaveSettings(node As XmlNode)
        If node Is Nothing Then Exit Sub

        Dim aglNode As XmlNode = node.SelectSingleNode("AGL")

        If aglNode IsNot Nothing Then
            node.RemoveChild(aglNode)
        End If

        aglNode = node.OwnerDocument.CreateElement("AGL")

        ' Reads from the dictionary, so the order of saved groups is not guaranteed to match the
        ' order in which they were added.
        For Each acc In Me.moHash.Values
            ' Deleted groups stay in the collection but are left out of the saved XML, so they do
            ' not come back on the next GroupsFromXML.
            If acc.Type = Account.AccountType.Group And acc.Deleted = False Then

                Dim acctGroup As AccountGroup = acc
                ' SaveGroup gets the owner document so the node it creates belongs to that
                ' document and can be appended under AGL.
                Dim groupNode = acctGroup.SaveGroup(node.OwnerDocument)
                aglNode.AppendChild(groupNode)
            End If
        Next
        If aglNode.HasChildNodes Then
            node.AppendChild(aglNode)
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose(disposing) on any call. The UPL thread never reads it, since it polls
    ''' mbDisposed instead.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

#End Region
End Class
