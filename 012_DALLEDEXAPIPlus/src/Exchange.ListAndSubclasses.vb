' Keeps the exchanges the host can reach, keyed by exchange ID, and routes incoming contract and
' market-data messages to the right one. ExchangeList builds ExchangeReal entries from login or
' exchange-detail messages. It re-raises each real exchange's contract events through its own
' events and hands each contract message to the matching ExchangeReal, which passes it on to its
' contract list. ExchangeSynthetic has fixed or role-derived properties and a contract list built
' on first use. The two loader classes wait for the market lists of one or many contracts to
' report complete, then invoke a caller-supplied callback once.
Option Explicit On
Option Strict On
Imports System.Collections.Concurrent

''' <summary>
''' ExchangeList - lists all exchanges contracts can be accessed for
''' Accessor is T4APIHost.Exchanges
''' </summary>
Public Class ExchangeList

    ''' <summary>
    ''' Raised after an exchange is added or its details are processed; the list passes itself and
    ''' the affected exchange.
    ''' </summary>
    Public Delegate Sub ExchangeUpdateEventHandler(poExchangeList As ExchangeList, poExchange As Exchange)

    Public Event ExchangeUpdate As ExchangeUpdateEventHandler

    ''' <summary>
    ''' Contract events from every hooked real exchange are re-raised through the three events
    ''' below, so a subscriber attaches once here instead of to each exchange.
    ''' </summary>
    Public Delegate Sub ContractSeriesUpdateEventHandler(contract As Contract, series As ModelSeriesBase)
    Public Event ContractSeriesUpdate As ContractSeriesUpdateEventHandler

    Public Delegate Sub ContractUserDataUpdateEventHandler(contract As Contract)
    Public Event ContractUserDataUpdate As ContractUserDataUpdateEventHandler

    Public Delegate Sub ContractSeriesChangedEventHandler(contract As Contract, e As ContractSeriesChangedEventArgs)
    Public Event ContractSeriesChanged As ContractSeriesChangedEventHandler

    ''' <summary>
    ''' Relay targets attached by HookContractEvents; each raises the matching list-level event with
    ''' the same arguments unchanged.
    ''' </summary>
    Private Sub ContractSeriesUpdateHandler(contract As Contract, series As ModelSeriesBase)
        RaiseEvent ContractSeriesUpdate(contract, series)
    End Sub

    Private Sub ContractUserDataUpdateHandler(contract As Contract)
        RaiseEvent ContractUserDataUpdate(contract)
    End Sub

    Private Sub ContractSeriesChangedHandler(contract As Contract, e As ContractSeriesChangedEventArgs)
        RaiseEvent ContractSeriesChanged(contract, e)
    End Sub

    ''' <summary>
    ''' Host given at construction; ExchangeReal entries created by this list receive it too.
    ''' </summary>
    Private moHost As Host

    ''' <summary>
    ''' Accessor to refernece to the host class
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="poHost"></param>
    ''' <remarks></remarks>
    Friend Sub New(poHost As Host)
        moHost = poHost
    End Sub


    ''' <summary>
    ''' Keyed by exchange ID with the default, case-sensitive string comparison; the concurrent
    ''' dictionary lets additions and lookups come from different threads.
    ''' </summary>
    Private moHash As New ConcurrentDictionary(Of String, Exchange)

    ''' <summary>
    ''' Accessor for Exchange.</summary>
    ''' <param name="ExchangeID">ID of the exchange to return</param>
    ''' <returns>Returns the exchange object or nothing if the exchange object is not found.
    ''' Readonly,</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ExchangeID As String) As Exchange
        Get
            ' TryGetValue leaves oExchange as Nothing when the ID is absent, so a miss returns
            ' Nothing instead of throwing; a Nothing ID does throw from the dictionary.
            Dim oExchange As Exchange = Nothing
            moHash.TryGetValue(ExchangeID, oExchange)
            Return oExchange
        End Get
    End Property

    Default Public ReadOnly Property Item(ExchangeID As String, pbCaseInsensitive As Boolean) As Exchange
        Get
            ' Tries the exact key first and scans only on a miss with the flag set, upper-casing
            ' both sides. Example: a request for "ABC" misses, then matches stored key "Abc"
            ' because both upper-case to "ABC". If two keys differ only by case, the first met in
            ' enumeration order wins.
            Dim oContract As Exchange = Nothing
            moHash.TryGetValue(ExchangeID, oContract)
            If oContract Is Nothing AndAlso pbCaseInsensitive Then
                Dim lsKey As String = ExchangeID.ToUpper
                For Each oItem In moHash
                    If oItem.Key.ToUpper = lsKey Then Return oItem.Value
                Next
            End If
            Return oContract
        End Get
    End Property

    ''' <summary>
    ''' Query to test if an Exchange is available
    ''' </summary>
    ''' <param name="ExchangeID">ID of the exchange</param>
    ''' <returns>True if the exchange exists in the list</returns>
    ''' <remarks></remarks>
    Public Function Contains(ExchangeID As String) As Boolean
        ' Exact, case-sensitive test; unlike the two-argument Item there is no case-insensitive
        ' fallback.
        Return moHash.ContainsKey(ExchangeID)
    End Function

    ''' <summary>
    ''' Accessor for the count of all exchanges
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Count As Integer
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Implement getenumerator to allow for each support
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        ' Yields Exchange values rather than key-value pairs, so For Each over the list sees
        ' exchanges directly.
        Return moHash.Values.GetEnumerator
    End Function

    ''' <summary>
    ''' Get a complete list of exchanges sorted.
    ''' </summary>
    ''' <returns>List of exchanges in sorted order</returns>
    ''' <remarks></remarks>
    Public Function GetSortedList() As ArrayList
        ' Copies the values into a fresh ArrayList, so sorting with ExchangeComparer leaves the
        ' dictionary untouched and callers may change the returned list.
        Dim oArrayList As New ArrayList
        For Each oExchange As Exchange In moHash.Values
            oArrayList.Add(oExchange)
        Next
        oArrayList.Sort(New ExchangeComparer)
        Return oArrayList
    End Function

    ''' <summary>
    ''' Add an exchange
    ''' </summary>
    ''' <param name="poExchange"></param>
    ''' <remarks></remarks>
    Public Sub Add(poExchange As Exchange)
        ' TryAdd returns False when the ID is already stored, so a duplicate is ignored: the
        ' stored exchange stays, nothing is hooked and no update is raised.
        If moHash.TryAdd(poExchange.ExchangeID, poExchange) Then
            ' Only real exchanges are hooked; a synthetic exchange is stored and announced, but
            ' its contract events are not forwarded.
            If poExchange.Type = MarketType.Real Then HookContractEvents(poExchange)
            RaiseEvent ExchangeUpdate(Me, poExchange)
        End If
    End Sub

    ''' <summary>
    ''' Forwards a real exchange's contract events. Any handlers already attached are removed
    ''' first, so an exchange met again is hooked once.
    ''' </summary>
    Private Sub HookContractEvents(poExchange As Exchange)
        ' RemoveHandler does nothing when the handler is not attached, so removing before adding
        ' leaves exactly one subscription per event, even when this runs on every details message
        ' for the same exchange.
        RemoveHandler poExchange.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
        RemoveHandler poExchange.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
        RemoveHandler poExchange.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
        AddHandler poExchange.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
        AddHandler poExchange.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
        AddHandler poExchange.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
    End Sub

    ''' <summary>
    ''' Register the incoming message to create the exchange
    ''' </summary>
    ''' <param name="poEx"></param>
    ''' <remarks></remarks>
    Friend Sub ProcessExchangeDetails(poEx As DALLEDEX.Messages.MsgLoginResponse2.Exchange)
        ' Errors are traced and swallowed, so one bad exchange entry does not propagate to the
        ' caller.
        Try
            ' Create barebones entry
            Dim oExchange As Exchange = moHash.GetOrAdd(poEx.ExchangeID, New ExchangeReal(moHost, poEx))
            ' The ExchangeReal argument is built on every call; when the ID is already stored,
            ' GetOrAdd returns the stored exchange and the new instance is discarded, keeping
            ' existing subscribers and contracts. The details are then applied to whichever
            ' exchange was returned.
            If oExchange.Type = MarketType.Real Then
                HookContractEvents(oExchange)
                DirectCast(oExchange, ExchangeReal).ProcessExchangeDetails(poEx)
            End If
            ' Raised for new and existing entries alike, so subscribers see each details message.
            RaiseEvent ExchangeUpdate(Me, oExchange)
        Catch oEX As Exception
            Trace.WriteLine(String.Format("ExchangeList::ProcessExchangeDetails Error : {0}", oEX.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Receive and process the incoming message
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <remarks></remarks>
    Friend Sub ProcessExchangeDetails(poMessage As DALLEDEX.Messages.Message)
        Try
            ' A message of any other class makes DirectCast throw, and the Catch below traces it.
            Dim oExchangeMsg As DALLEDEX.Messages.MsgExchangeDetails2 = DirectCast(poMessage, DALLEDEX.Messages.MsgExchangeDetails2)
            ' Create barebones entry
            Dim oExchange As Exchange = moHash.GetOrAdd(oExchangeMsg.ExchangeID, New ExchangeReal(moHost, oExchangeMsg))
            ' Same pattern as the login overload, but for a stored real exchange
            ' ExchangeReal.ProcessExchangeDetails refreshes only Description and Disabled.
            If oExchange.Type = MarketType.Real Then
                HookContractEvents(oExchange)
                DirectCast(oExchange, ExchangeReal).ProcessExchangeDetails(oExchangeMsg)
            End If
            RaiseEvent ExchangeUpdate(Me, oExchange)
        Catch oEX As Exception
            Trace.WriteLine(String.Format("ExchangeList::ProcessExchangeDetails Error : {0}", oEX.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Handles messages from Host.Message for:
    ''' MsgChartContractDataRequest, MsgChartContractData
    ''' MsgContractDetails2
    ''' MsgContractQuote, MsgContractTrade2</summary>
    ''' <param name="poMessage">Message</param>
    ''' <remarks></remarks>
    Friend Sub Message(poMessage As DALLEDEX.Messages.Message)
        Try
            Dim oMessage As DALLEDEX.Messages.Message = poMessage
            ' Wrapper types carry the real message in their Message property; unwrapping first
            ' lets the ID lookup below and ExchangeReal.Message see the inner ContractDetails2 or
            ' ContractDetailsMulti type.
            Select Case oMessage.MessageType
                Case Messages.MessageType.ContractDetailsD
                    oMessage = DirectCast(oMessage, Messages.MsgContractDetailsD).Message
                Case Messages.MessageType.ContractDetailsMultiD
                    oMessage = DirectCast(oMessage, Messages.MsgContractDetailsMultiD).Message
            End Select

            Dim lsExchangeID As String = ""
            ' And find out which exchange id we need
            Select Case oMessage.MessageType
                Case Messages.MessageType.ContractDetails2
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractDetails2).ExchangeID
                Case Messages.MessageType.ContractDetailsMulti
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractDetailsMulti).ExchangeID
                Case Messages.MessageType.ChartContractData
                    lsExchangeID = DirectCast(oMessage, Messages.MsgChartContractData).ExchangeID
                Case Messages.MessageType.ChartContractDataRequest
                    lsExchangeID = DirectCast(oMessage, Messages.MsgChartContractDataRequest).ExchangeID
                Case Messages.MessageType.ContractSnapshotResponseD
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractSnapshotResponseD).ExchangeID
                Case Messages.MessageType.ContractTrade2D
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractTradeD2).ExchangeID
                Case Messages.MessageType.ContractQuoteD
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractQuoteD).ExchangeID
                Case Messages.MessageType.ContractSkew2
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractSkew2).ExchangeID
                Case Messages.MessageType.ContractStrategySkew2
                    lsExchangeID = DirectCast(oMessage, Messages.MsgContractSkew2).ExchangeID
            End Select


            ' Uses the exact, case-sensitive lookup, with no case-insensitive fallback.
            Dim oExchange As Exchange = Me.Item(lsExchangeID)

            ' Messages for unknown or synthetic exchanges are traced and dropped; only
            ' ExchangeReal has a Message method to receive them.
            If oExchange IsNot Nothing AndAlso oExchange.Type = MarketType.Real Then
                DirectCast(oExchange, ExchangeReal).Message(oMessage)
            Else
                Trace.WriteLine("ExchangeList::Message Exchange not found: " + lsExchangeID, "T4APIPlus")
            End If

        Catch oEX As Exception
            Trace.WriteLine(String.Format("ExchangeList::Message Error : {0}", oEX.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Fans out to every stored exchange, real and synthetic. There is no exception handling here,
    ''' so an exception from one exchange stops the loop for the rest.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        For Each oExchange As Exchange In moHash.Values
            oExchange.InitialiseConnectionData()
        Next
    End Sub

    ''' <summary>
    ''' Counterpart of InitialiseConnectionData, walking the same set of exchanges.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        For Each oExchange As Exchange In moHash.Values
            oExchange.DeInitialiseConnectionData()
        Next
    End Sub
End Class

''' <summary>
''' A real exchange
''' </summary>
''' <remarks>
''' </remarks>
Public Class ExchangeReal
    Inherits Exchange

    ''' <summary>
    ''' Server details backing most properties; it starts as a new empty object and is filled or
    ''' replaced by the constructors and ProcessExchangeDetails.
    ''' </summary>
    Private moDetails As New DALLEDEX.Messages.MsgLoginResponse2.Exchange
    ''' <summary>
    ''' Set once in each constructor and not reassigned elsewhere in the class, so the handlers
    ''' wired there stay attached for the exchange's life.
    ''' </summary>
    Private moContracts As ContractList

    Public Overrides ReadOnly Property ExchangeID As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return moDetails.Description
        End Get
    End Property

    ''' <summary>
    ''' Accessor to determine if the exchange is enabled
    ''' </summary>
    ''' <value></value>
    ''' <returns>True if enabled</returns>
    ''' <remarks>OBSOLETE</remarks>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            ' Inverts the server's Disabled flag.
            Return Not moDetails.Disabled
        End Get
    End Property

    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public Overrides ReadOnly Property UDS As Boolean
        Get
            Return moDetails.UDS
        End Get
    End Property

    Public Overrides ReadOnly Property ClearingExchange As String
        Get
            Return moDetails.ClearingExchange
        End Get
    End Property

    ''' <summary>
    ''' Accessor to the list of contracts for this exchange
    ''' </summary>
    ''' <value></value>
    ''' <returns>List of contracts</returns>
    ''' <remarks>ContractList for this exchange</remarks>
    Public Overrides ReadOnly Property Contracts As ContractList
        Get
            Return moContracts
        End Get
    End Property

    Public Overrides ReadOnly Property MarketDataType As MarketDataType
        Get
            Return moDetails.MarketDataType
        End Get
    End Property

    ''' <summary>
    ''' Constructor used to create a new exchange
    ''' </summary>
    ''' <param name="poHost">Reference to the host object</param>
    ''' <param name="poDetails">MsgExchangeDetails2 object</param>
    ''' <remarks></remarks>
    Friend Sub New(poHost As Host, poDetails As DALLEDEX.Messages.MsgExchangeDetails2)
        ' Host, used below to build the contract list, is the inherited property, read after
        ' MyBase.New has been given poHost.
        MyBase.New(poHost, MarketType.Real)
        ' Copies five fields one at a time; ClearingExchange and MarketDataType are not copied and
        ' keep whatever the new details object starts with.
        moDetails.ExchangeID = poDetails.ExchangeID
        moDetails.Description = poDetails.Description
        moDetails.ContractType = poDetails.ContractType
        moDetails.Disabled = poDetails.Disabled
        moDetails.UDS = poDetails.UDS
        moContracts = New ContractListReal(Host, Me)
        If moContracts IsNot Nothing Then
            ' Contract-list events go to handlers inherited from Exchange. ExchangeList then hooks
            ' the exchange's own events, forming a chain from contract list to exchange to list.
            AddHandler moContracts.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
            AddHandler moContracts.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
            AddHandler moContracts.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
        End If
    End Sub

    ''' <summary>
    ''' Constructor used to create a new exchange
    ''' </summary>
    ''' <param name="poHost">Reference to the host object</param>
    ''' <param name="poDetails">MsgLoginResponse2.Exchange object</param>
    ''' <remarks></remarks>
    Friend Sub New(poHost As Host, poDetails As DALLEDEX.Messages.MsgLoginResponse2.Exchange)
        MyBase.New(poHost, MarketType.Real)
        ' Login details are assigned whole, so every detail-backed property, including
        ' ClearingExchange and MarketDataType, comes from this object.
        moDetails = poDetails
        moContracts = New ContractListReal(Host, Me)
        If moContracts IsNot Nothing Then
            AddHandler moContracts.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
            AddHandler moContracts.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
            AddHandler moContracts.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
        End If
    End Sub

    ''' <summary>
    ''' Handles messages from ExchangeList.Message for:
    ''' MsgChartContractDataRequest, MsgChartContractData
    ''' MsgContractDetails2
    ''' MsgContractQuote, MsgContractTrade2
    ''' </summary>
    ''' <param name="poMessage"></param>
    ''' <remarks></remarks>
    Friend Sub Message(poMessage As DALLEDEX.Messages.Message)
        ' Contract details messages need the cast to reach the ContractListReal-specific methods.
        ' Quote, trade, skew and snapshot messages go through the general Contracts.Message. Any
        ' other type falls through with no effect.
        Select Case poMessage.MessageType
            Case Messages.MessageType.ContractDetails2
                DirectCast(moContracts, ContractListReal).ProcessContractDetails(poMessage)

            Case Messages.MessageType.ContractDetailsMulti
                DirectCast(moContracts, ContractListReal).ProcessContractDetailsMulti(poMessage)

            Case Messages.MessageType.ContractQuoteD,
                 Messages.MessageType.ContractTrade2D,
                 Messages.MessageType.ContractSkew2,
                 Messages.MessageType.ContractSnapshotResponseD,
                 Messages.MessageType.ContractStrategySkew2

                Contracts.Message(poMessage)

        End Select
    End Sub

    ''' <summary>
    ''' Receive and process the incoming message
    ''' </summary>
    ''' <param name="poMessage">Incoming message</param>
    ''' <remarks></remarks>
    Friend Sub ProcessExchangeDetails(poMessage As DALLEDEX.Messages.MsgExchangeDetails2)
        ' Only Description and Disabled are refreshed; ID, contract type and the remaining details
        ' keep their earlier values.
        moDetails.Description = poMessage.Description
        moDetails.Disabled = poMessage.Disabled
    End Sub

    ''' <summary>
    ''' Receive and process the incoming message
    ''' </summary>
    ''' <param name="poDetails">Incoming Exchange.object</param>
    ''' <remarks></remarks>
    Friend Sub ProcessExchangeDetails(poDetails As DALLEDEX.Messages.MsgLoginResponse2.Exchange)
        ' Replaces the whole details object, so all detail-backed properties follow the latest
        ' login response.
        moDetails = poDetails
    End Sub

End Class

''' <summary>
''' Synthetic Exchange
''' </summary>
''' <remarks></remarks>
Public Class ExchangeSynthetic
    Inherits Exchange

    ''' <summary>
    ''' ID and description are fixed at construction; nothing else in the class changes them.
    ''' </summary>
    Private msExchangeID As String
    Private msDescription As String
    Private moContracts As ContractList


    Public Overrides ReadOnly Property ExchangeID As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return msDescription
        End Get
    End Property

    ''' <summary>
    ''' Accessor to the exchange contracts
    ''' </summary>
    ''' <value></value>
    ''' <returns>Contract list synthetic</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property Contracts As ContractList
        Get
            ' Built on first access rather than in the constructor; later reads return the same
            ' list.
            If moContracts Is Nothing Then moContracts = New ContractListSynthetic(Host, Me)
            Return moContracts
        End Get
    End Property

    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property MarketDataType As MarketDataType
        Get
            ' Read from the user's role on each access, so the result follows a change in that
            ' role without rebuilding the exchange.
            If Host.UserData.InRoleStrategyQuotes Then
                Return MarketDataType.RealTime
            Else
                Return MarketDataType.Delayed
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return ContractType.Synthetic
        End Get
    End Property


    ''' <summary>
    ''' Not valid for this market
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property UDS As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Not valid for this market
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ClearingExchange As String
        Get
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Create this exchange
    ''' </summary>
    ''' <param name="poHost">Host</param>
    ''' <param name="psExchangeID">Exchange id</param>
    ''' <param name="psDescription">Description</param>
    ''' <remarks>Only called within T4APIPlus namespace</remarks>
    Friend Sub New(poHost As Host, psExchangeID As String, psDescription As String)
        ' No contract-list events are wired here, and ExchangeList.Add does not hook synthetic
        ' exchanges, so their contract events are not forwarded through the list.
        MyBase.New(poHost, MarketType.Synthetic)
        msExchangeID = psExchangeID
        msDescription = psDescription
    End Sub
End Class

''' <summary>
''' Collects contracts, then on Load waits until the market list of each has reported complete and
''' invokes the caller's callback once with the whole collection.
''' </summary>
Public Class ContractListMarketsLoader

    ''' <summary>
    ''' The dictionary, keyed by UniqueKey, removes duplicates and feeds the unordered callback; the
    ''' list keeps the order in which contracts were added for the ordered callback.
    ''' </summary>
    Private moContractList As New Dictionary(Of String, Contract)
    Private moContractListOrdered As New List(Of Contract)
    ''' <summary>
    ''' Keys of contracts whose market lists have not yet completed during the current load.
    ''' </summary>
    Private moUnloadedContracts As New HashSet(Of String)
    Private mblnLoading As Boolean = False
    Private mblnLoaded As Boolean = False
    Private mactLoadComplete As System.Action(Of Dictionary(Of String, Contract))
    Private mactLoadCompleteOrdered As System.Action(Of List(Of Contract))

    ''' <summary>
    ''' Each constructor sets only one of the two callbacks, so completion passes either the
    ''' dictionary or the ordered list, matching the overload chosen.
    ''' </summary>
    Public Sub New(loadcomplete As System.Action(Of Dictionary(Of String, Contract)))
        If loadcomplete Is Nothing Then Throw New Exception("ContractListMarketsLoader::New LoadComplete action can not be nothing.")
        mactLoadComplete = loadcomplete
    End Sub

    Public Sub New(loadcomplete As System.Action(Of List(Of Contract)))
        If loadcomplete Is Nothing Then Throw New Exception("ContractListMarketsLoader::New LoadComplete action can not be nothing.")
        mactLoadCompleteOrdered = loadcomplete
    End Sub

    Public Sub Add(contract As Contract)
        ' Adding is refused while a load is running; once completion clears the flag, Add works
        ' again.
        If mblnLoading Then Throw New Exception("ContractListMarketsLoader::Add Contracts can not be added after load has been called.")
        If contract IsNot Nothing Then
            ' Nothing and repeated UniqueKeys are ignored, so the first contract with a key is
            ' kept and the ordered list holds no duplicates.
            If Not moContractList.ContainsKey(contract.UniqueKey) Then
                moContractList(contract.UniqueKey) = contract
                moContractListOrdered.Add(contract)
            End If
        End If
    End Sub

    Private Sub MarketListCompleteHandler(poMarketList As MarketList)
        ' Unsubscribes first, so each market list is counted once even if it reports complete
        ' again.
        RemoveHandler poMarketList.MarketListComplete, AddressOf MarketListCompleteHandler
        moUnloadedContracts.Remove(poMarketList.GetContract.UniqueKey)
        ' mblnLoaded stops a second callback if another handler runs after the pending set is
        ' already empty.
        If Not mblnLoaded AndAlso moUnloadedContracts.Count = 0 Then
            mblnLoaded = True
            mblnLoading = False
            If mactLoadComplete IsNot Nothing Then mactLoadComplete.Invoke(moContractList)
            If mactLoadCompleteOrdered IsNot Nothing Then mactLoadCompleteOrdered.Invoke(moContractListOrdered)
        End If
    End Sub

    ''' <summary>
    ''' With no contracts added, the pending set stays empty and no handler runs, so the callback is
    ''' not invoked and the loader stays in the loading state.
    ''' </summary>
    Public Sub Load()
        If mblnLoading Then Throw New Exception("ContractListMarketsLoader::Load Load can not be called while in the process of loading.")
        mblnLoaded = False
        mblnLoading = True
        ' Every key is made pending before any handler is attached. Example: with contracts A and
        ' B, where A's list is already complete, adding keys one at a time would let A's handler
        ' see an empty set and call back before B loaded; filling the set first leaves B pending.
        For Each oContract As Contract In moContractList.Values
            moUnloadedContracts.Add(oContract.UniqueKey)
        Next
        For Each oContract As Contract In moContractList.Values
            AddHandler oContract.Markets.MarketListComplete, AddressOf MarketListCompleteHandler
            Dim oML As MarketList = oContract.Markets
            ' An already complete list is counted at once by calling the handler directly, so when
            ' every list is complete the load finishes, and calls back, before Load returns.
            If oML.Complete Then
                MarketListCompleteHandler(oML)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Waits for a single contract's market list to complete, then passes that contract to the
''' callback.
''' </summary>
Public Class ContractMarketsLoader

    Private mblnLoading As Boolean = False
    Private mactLoadComplete As System.Action(Of Contract)
    Private moContract As Contract

    Public Sub New(contract As Contract, loadcomplete As System.Action(Of Contract))
        If loadcomplete Is Nothing Then Throw New Exception("ContractMarketsLoader::New LoadComplete action can not be nothing.")
        If contract Is Nothing Then Throw New Exception("ContractMarketsLoader::New Contract can not be nothing.")
        mactLoadComplete = loadcomplete
        moContract = contract
        ' Subscribes in the constructor, not in Load, so a completion that arrives before Load is
        ' called still invokes the callback.
        AddHandler moContract.Markets.MarketListComplete, AddressOf MarketListCompleteHandler
    End Sub

    Private Sub MarketListCompleteHandler(poMarketList As MarketList)
        ' The callback runs before the flag is cleared, so calling Load from inside it throws.
        ' After this first completion the handler is detached, and later completions do not call
        ' back.
        mactLoadComplete.Invoke(poMarketList.GetContract)
        RemoveHandler poMarketList.MarketListComplete, AddressOf MarketListCompleteHandler
        mblnLoading = False
    End Sub

    Public Sub Load()
        If mblnLoading Then Throw New Exception("ContractMarketsLoader::Load Load can not be called while in the process of loading.")
        mblnLoading = True
        Dim oML As MarketList = moContract.Markets
        ' If the list is already complete, the handler runs here and the callback fires before
        ' Load returns; otherwise it comes from the constructor's subscription, if that is still
        ' attached.
        If oML.Complete Then
            MarketListCompleteHandler(oML)
        End If
    End Sub
End Class
