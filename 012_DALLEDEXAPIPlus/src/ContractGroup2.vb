''' <summary>
''' Keeps a group of contracts with no duplicates, stored in a dictionary keyed by UniqueKey for
''' lookup and in a list that keeps the order they were given in. The group re-raises each
''' contract's trade, snapshot and update events as its own. It also answers each contract's
''' subscription-needed query by asking for trades while the group is subscribed. Subscribing hands
''' every contract to a ContractListMarketsLoader; when the loader calls back, each contract it
''' passes is subscribed, chart data is requested if a callback was given, and MarketListsComplete
''' is raised. Dispose unsubscribes the contracts, detaches the handlers and drops the dictionary,
''' so Count and Contains then report 0 and False.
''' </summary>
Public Class ContractGroup2:Implements IDisposable

#Region "Constructor"
  Public ReadOnly Host As Host
  ''' <summary>
  ''' If two contracts share a UniqueKey, the first one is kept and the later one is skipped. For
  ''' example, [A, B, A2] where A2 has A's key gives the order A, B. Handlers are attached once for
  ''' each kept contract, so no event is forwarded twice.
  ''' </summary>
  Sub New(poHost As Host,poContracts As List(Of Contract))
    Host=poHost
    For Each ldContract In poContracts
      If Not moContracts.ContainsKey(ldContract.UniqueKey) Then
        moContracts.Add(ldContract.UniqueKey,ldContract)
        moContractsOrdered.Add(ldContract)
        AddHandler ldContract.ContractSnapshot,AddressOf Me.OnContractSnapshot
        AddHandler ldContract.ContractTrade,AddressOf Me.OnContractTrade
        AddHandler ldContract.ContractSubscriptionNeeded,AddressOf Me.OnContractSubscriptionNeeded
        AddHandler ldContract.ContractUpdate,AddressOf Me.OnContractUpdate
      End If
    Next
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' The flag is set first so that a loader callback still waiting to run skips subscribing
    ' contracts into a disposed group.
    mblnIsDisposed = True

    If moContracts IsNot Nothing Then

      moChartDataCallback = Nothing 'release any callback reference

      ' This runs while moContracts is still set, because UnsubscribeTradeFeed does nothing when
      ' the dictionary is Nothing.
      UnsubscribeTradeFeed()

      For Each loContract In moContracts.Values
        RemoveHandler loContract.ContractSnapshot, AddressOf Me.OnContractSnapshot
        RemoveHandler loContract.ContractTrade, AddressOf Me.OnContractTrade
        RemoveHandler loContract.ContractSubscriptionNeeded, AddressOf Me.OnContractSubscriptionNeeded
        RemoveHandler loContract.ContractUpdate, AddressOf Me.OnContractUpdate
      Next
      ' With the dictionary set to Nothing, the guard above stops a second Dispose from repeating
      ' the work.
      moContracts = Nothing
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Returns the first contract in constructor order, or Nothing when no contracts were given.
  ''' </summary>
  Public Function GetFirstContract() As Contract
    If moContractsOrdered IsNot Nothing AndAlso moContractsOrdered.Count > 0 Then
      Return moContractsOrdered(0)
    End If
    Return Nothing
  End Function

#Region "Contracts list Methods"
  Public Function GetContracts() As List(Of Contract)
    ' A new list is returned each time, so callers can change it without touching the group's
    ' ordered list.
    Dim loContracts As New List(Of Contract)
    'NEED to retrun IN ORDER
    If moContractsOrdered IsNot Nothing Then
      loContracts.AddRange(moContractsOrdered)
    End If

    Return loContracts
  End Function
#End Region

#Region "Subscription/UnSubscription Methods"
  Public Sub SubscribeTradeFeed()
    ' With no callback, contracts are only subscribed and no chart data is requested.
    SubscribeTradeFeedAndHistory(Nothing, Nothing)
  End Sub

  Public Sub SubscribeTradeFeedAndHistory(penRequestingApplication As ChartDataRequestApplication, poCallback As IChartDataRequest.ChartDataCompleteEventHandler)

    ' The flag is set before loading starts, so any subscription-needed query raised during the
    ' load already gets trades added.
    mbTradeSubscribed = True
    moChartDataCallback = poCallback
    menChartDataRequestApplication = penRequestingApplication

    moContractListsMarketsLoader = New ContractListMarketsLoader(
    Sub(contractlist As List(Of Contract))
      ' The loader reference is cleared below whether or not the group was disposed.
      If Not mblnIsDisposed Then
        Try
          For Each loContract In contractlist
            loContract.Subscribe(False, True)
            If moChartDataCallback IsNot Nothing Then
              loContract.BeginRequestConsolidatedChartData(loContract.GetTradeDate, menChartDataRequestApplication, moChartDataCallback)
            End If
          Next
          ' This is raised only if every contract was subscribed without an exception; on failure
          ' the error is logged instead.
          RaiseEvent MarketListsComplete()
        Catch ex As Exception
          Tracing.ErrorTrace(String.Format("ContractGroup::ContractMarketsComplete Error: {0}",ex.ToString))
        End Try
      End If

      moContractListsMarketsLoader = Nothing
    End Sub)

    ' Contracts are queued in dictionary order, not in the ordered list's order.
    For Each loContract In moContracts.Values
      moContractListsMarketsLoader.Add(loContract)
    Next

    moContractListsMarketsLoader.Load()
  End Sub

  Public Sub UnsubscribeTradeFeed()

    Try
      If moContracts Is Nothing = False Then
        Trace.WriteLine("ContractGroup2::UnsubscribeTradeFeed Unsubscribing " & moContracts.Count & " contracts.")
        ' Clearing the flag stops OnContractSubscriptionNeeded from forcing trades on later
        ' queries.
        mbTradeSubscribed = False
        For Each loContract In moContracts.Values
          Trace.WriteLine("ContractGroup2::UnsubscribeTradeFeed Unsubscribing Contract: " & loContract.Display.Description(True))
          loContract.Unsubscribe()
        Next
      End If
    Catch ex As Exception
      Tracing.ErrorTrace(String.Format("ContractGroup::UnsubscribeTradeFeed Error: {0}", ex.ToString))
    End Try

  End Sub

#End Region

#Region "Event pass through"
  Private Sub OnContractTrade(poContract As Contract,poData As ContractTradeData)
    RaiseEvent ContractTrade(poContract,poData)
  End Sub
  ''' <summary>
  ''' This only ever sets pbTrades to True and never clears it, and it leaves pbQuotes untouched.
  ''' Values set by other handlers therefore survive.
  ''' </summary>
  Private Sub OnContractSubscriptionNeeded(poContract As Contract,ByRef pbQuotes As Boolean,ByRef pbTrades As Boolean)
    If mbTradeSubscribed Then
      pbTrades=True
    End If
  End Sub
  Private Sub OnContractUpdate(poContract As Contract)
    RaiseEvent ContractUpdate(poContract)
  End Sub
  Private Sub OnContractSnapshot(poContract As Contract,poData As ContractSnapshotData)
    RaiseEvent ContractSnapshot(poContract,poData)
  End Sub
#End Region

#Region "Contract group method && properties"

  Public Function Contains(poContract As Contract) As Boolean
    ' Matches on UniqueKey, the same key the constructor used to remove duplicates.
    Return moContracts Is Nothing=False AndAlso moContracts.ContainsKey(poContract.UniqueKey)
  End Function

  Public ReadOnly Property Count As Integer
    Get
      If moContracts Is Nothing Then
        Return 0
      Else
        Return moContracts.Count
      End If
    End Get
  End Property
#End Region

#Region "EventHandlers"

#End Region

#Region "Variables"
  Private mblnIsDisposed As Boolean=False
  Private mbTradeSubscribed As Boolean=False
  Private moChartDataCallback As IChartDataRequest.ChartDataCompleteEventHandler

  Private menChartDataRequestApplication As ChartDataRequestApplication
  Private moContractListsMarketsLoader As ContractListMarketsLoader
#End Region

#Region "Structures"
  Private moContracts As New Dictionary(Of String,Contract)
  ''' <summary>
  ''' Holds the contracts in constructor order. Dispose does not clear it, so GetContracts and
  ''' GetFirstContract still return contracts after disposal.
  ''' </summary>
  Private moContractsOrdered As New List(Of Contract)
#End Region

#Region "Events"
  Public Event ContractUpdate(poContract As Contract)
  Public Event ContractSnapshot(poContract As Contract,poData As ContractSnapshotData)
  Public Event ContractTrade(poContract As Contract,poData As ContractTradeData)
  ''' <summary>This event is raised when loading the markets is completed (all the markets loaded)</summary>
  Public Event MarketListsComplete()
#End Region

End Class
