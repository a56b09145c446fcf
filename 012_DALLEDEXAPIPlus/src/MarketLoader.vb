' Resolves one market of a contract from the host's market data and reports the outcome through
' the MarketLoaded and MarketLoadFailed events or, when a loaded callback was supplied, through
' the loaded and failed callbacks. InitMarkets fetches the contract. It then resolves at once if
' the contract's market list is already complete, or waits for the list's completion event, which
' leads into the same MarketsLoaded resolution. Complete is set before each notification.
' MarketLoaderSyncList polls Complete on a timer so it can start queued MarketLoaderSync instances
' one at a time, and those instances defer InitMarkets until Init is called.
Imports System.Threading
Imports T4Definitions.T4

Public Class MarketLoader

    Event MarketLoaded(ByVal poMarketLoader As MarketLoader)
    Event MarketLoadFailed(ByVal poMarketLoader As MarketLoader)

    Protected moHost As Host
    Protected msExchangeID, msContractID, msMarketID, msMarketDetails As String
    Protected mbAllowAlternate As Boolean
    ''' <summary>
    ''' WithEvents means that assigning the contract's list in InitMarkets also connects
    ''' moMarkets_MarketListComplete to that list.
    ''' </summary>
    Protected WithEvents moMarkets As MarketList
    Protected moMarket As Market
    Protected mbComplete As Boolean = False
    ''' <summary>
    ''' Used only when the exact market ID is not in the list; when set, the details search is
    ''' skipped.
    ''' </summary>
    Private mfAlternateComparer As Predicate(Of Market) = Nothing
    Protected moTag As Object
    ''' <summary>
    ''' When this is not Nothing, both outcomes go to the callbacks instead of the events; the
    ''' failed callback receives the exchange, contract and market IDs.
    ''' </summary>
    Protected mfnLoaded As Action(Of Market)
    Protected mfnFailed As Action(Of String, String, String)

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property MarketDetails() As String
        Get
            Return msMarketDetails
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Complete() As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public ReadOnly Property Tag() As Object
        Get
            Return moTag
        End Get
    End Property

    ''' <summary>
    ''' Leaves every field unset; MarketLoaderSync calls this implicitly and fills the fields
    ''' itself.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Starts loading at once, so the outcome can be reported before the constructor returns when
    ''' the contract is missing or its market list is already complete.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal psMarketDetails As String, ByVal pbAllowAlternate As Boolean, Optional ByVal poTag As Object = Nothing)

        moHost = poHost
        msExchangeID = psExchangeID
        msContractID = psContractID
        msMarketID = psMarketID
        msMarketDetails = psMarketDetails
        mbAllowAlternate = pbAllowAlternate
        moTag = poTag

        InitMarkets()

    End Sub

    'Synchronous callbacks.
    Friend Sub New(host As Host, exchangeid As String, contractid As String, marketid As String,
                   ByRef onloaded As Action(Of Market), ByRef onfailed As Action(Of String, String, String))
        moHost = host
        msExchangeID = exchangeid
        msContractID = contractid
        msMarketID = marketid
        msMarketDetails = ""
        mbAllowAlternate = False
        moTag = Nothing
        mfnLoaded = onloaded
        mfnFailed = onfailed

        InitMarkets()
    End Sub

    ''' <summary>
    ''' mbAllowAlternate is forced to False here, so the predicate is the only alternate rule and
    ''' the GetFirstMarket fallback never runs.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal psMarketDetails As String, ByVal pfAlternateComparer As Predicate(Of Market), Optional ByVal poTag As Object = Nothing)

        moHost = poHost
        msExchangeID = psExchangeID
        msContractID = psContractID
        msMarketID = psMarketID
        msMarketDetails = psMarketDetails
        mfAlternateComparer = pfAlternateComparer
        mbAllowAlternate = False
        moTag = poTag

        InitMarkets()

    End Sub

    Protected Sub InitMarkets()

        Try

            ' Every later step needs the contract; a missing contract and a thrown exception both
            ' end as a completed failure.
            Dim lContract As Contract = moHost.MarketData.GetContract(msExchangeID, msContractID)

            If Not lContract Is Nothing Then

                ' Example: exchange "CME_X" whose contract reports "DLCME_X" turns a market ID
                ' "CME_A" into "DLCME_A", so the lookup uses the contract's own prefix.
                If lContract.ExchangeID = "DL" & msExchangeID Then

                    msMarketID = msMarketID.Replace("CME_", "DLCME_")
                    msMarketID = msMarketID.Replace("ICE_", "DLICE_")

                End If

                moMarkets = lContract.Markets
                ' If the list is not complete yet, MarketsLoaded runs later from the list's
                ' completion event instead.
                If moMarkets.Complete Then
                    MarketsLoaded()
                End If
            Else
                Trace.WriteLine($"MarketLoader::InitMarkets [{msExchangeID}], [{msContractID}], [{msMarketID}]: Contract was not loaded.", "Warning")
                ' Complete is set before notifying, so handlers and the queue poller already see
                ' the loader as finished.
                mbComplete = True
                ' The mode is chosen by whether the loaded callback exists, not the failed one.
                If mfnLoaded Is Nothing Then
                    RaiseEvent MarketLoadFailed(Me)
                Else
                    mfnFailed(msExchangeID, msContractID, msMarketID)
                End If
            End If

        Catch ex As Exception

            ' Any exception, including a Nothing host or market data, is reported as a failure
            ' instead of propagating.
            Trace.WriteLine($"MarketLoader::InitMarkets [{msExchangeID}], [{msContractID}], [{msMarketID}] Error: {ex.ToString()}", "Error")
            mbComplete = True
            If mfnLoaded Is Nothing Then
                RaiseEvent MarketLoadFailed(Me)
            Else
                mfnFailed(msExchangeID, msContractID, msMarketID)
            End If

        End Try

    End Sub

    Private Sub MarketsLoaded()

        moMarket = moMarkets.Item(msMarketID)

        ' The predicate scans markets in Sorted order and takes the first match; details are
        ' ignored on this path.
        If moMarket Is Nothing AndAlso Not mfAlternateComparer Is Nothing Then

            For Each lMarket As Market In moMarkets.Sorted
                If mfAlternateComparer(lMarket) = True Then
                    moMarket = lMarket
                    Exit For
                End If
            Next

        ElseIf Not msMarketDetails = "" Then

            ' An exact match whose Details differ from the requested details is discarded. For
            ' example, ID "A" with details "x" against a market whose details are "y" falls
            ' through to the first sorted market whose details are "x".
            If moMarket Is Nothing OrElse moMarket.Details <> msMarketDetails Then

                moMarket = Nothing

                For Each lMarket As Market In moMarkets.Sorted
                    If lMarket.Details = msMarketDetails Then
                        moMarket = lMarket

                        Trace.WriteLine($"MarketLoader::MarketsLoaded [{msExchangeID}], [{msContractID}], [{msMarketID}], [{msMarketDetails}]: Using market based off details: [{moMarket.MarketID}, {moMarket.InternalDescription}].", "T4APIPlus")

                        Exit For
                    End If
                Next
            End If
        End If

        ' Restores the exact-ID match when the details search found nothing, so details only ever
        ' override the exact match and never erase it.
        If moMarket Is Nothing Then
            moMarket = moMarkets.Item(msMarketID)
        End If

        If moMarket Is Nothing Then
            ' Only the first constructor can set this flag, and the fallback is tried only for a
            ' non-empty list.
            If mbAllowAlternate = True Then
                If moMarkets.Count > 0 Then
                    moMarket = moMarkets.GetFirstMarket(StrategyType.None, True, msMarketDetails)
                End If
            End If
        End If

        If moMarket Is Nothing Then
            Trace.WriteLine($"MarketLoader::MarketsLoaded [{msExchangeID}], [{msContractID}], [{msMarketID}], [{msMarketDetails}]: Market was not found in market list for contract.", "Warning")
            mbComplete = True
            If mfnLoaded Is Nothing Then
                RaiseEvent MarketLoadFailed(Me)
            Else
                mfnFailed(msExchangeID, msContractID, msMarketID)
            End If
        Else
            mbComplete = True
            If mfnLoaded Is Nothing Then
                RaiseEvent MarketLoaded(Me)
            Else
                mfnLoaded(moMarket)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs the same resolution once a list that was incomplete at InitMarkets finishes loading.
    ''' </summary>
    Private Sub moMarkets_MarketListComplete(ByVal poMarketList As MarketList) Handles moMarkets.MarketListComplete

        MarketsLoaded()

    End Sub

End Class

''' <summary>
''' Purpose of this class is to provide some syncronous means to create and initialize T4 Market Objects, without needing to call Event stuffings. It also can allow you to call-back methods for success or failure of these calls.
''' </summary>
Public Class MarketLoaderSync
    Inherits MarketLoader

    ''' <summary>
    ''' Reported by Initialized; Init calls InitMarkets only while this is False.
    ''' </summary>
    Private mblnInitialized As Boolean = False

    ''' <summary>
    ''' Unlike the base constructor with the same parameters, this one does not call InitMarkets, so
    ''' nothing is fetched until Init runs; this lets the queue decide when loading starts.
    ''' </summary>
    Friend Sub New(host As Host, exchangeid As String, contractid As String, marketid As String,
                   ByRef onloaded As Action(Of Market), ByRef onfailed As Action(Of String, String, String))

        moHost = host
        msExchangeID = exchangeid
        msContractID = contractid
        msMarketID = marketid

        'Copy of prior initialization.
        msMarketDetails = ""
        mbAllowAlternate = False
        moTag = Nothing
        mfnLoaded = onloaded
        mfnFailed = onfailed

    End Sub

    Sub Init()
        If Not mblnInitialized Then
            InitMarkets()
        End If
    End Sub

    ReadOnly Property Initialized As Boolean
        Get
            Return mblnInitialized
        End Get
    End Property

End Class

''' <summary>
''' Loads markets one after another: Add enqueues a deferred loader, and each timer tick starts the
''' next loader once the current one reports Complete.
''' </summary>
Public Class MarketLoaderSyncList

    Private moQueue As New Collections.Concurrent.ConcurrentQueue(Of MarketLoaderSync)

    Private moLoading As MarketLoaderSync = Nothing

    ''' <summary>
    ''' Elapsed fires every 50 ms on thread-pool threads while the timer runs, so callbacks started
    ''' by Init run on those threads.
    ''' </summary>
    Private WithEvents moTimer As New Timers.Timer(50)

    Public Sub New()

    End Sub

    Public Sub Add(host As Host, exchangeid As String, contractid As String, marketid As String,
                       ByRef onloaded As Action(Of Market), ByRef onfailed As Action(Of String, String, String))

        Dim lblnSolo As Boolean = (moQueue.Count = 0)

        Dim loader As New MarketLoaderSync(host, exchangeid, contractid, marketid, onloaded, onfailed)

        Trace.WriteLine($"MarketLoaderSyncList::Add Adding ExchangeID: {exchangeid} ContractID: {contractid} MarketID: {marketid}")

        moQueue.Enqueue(loader)

        ' Restarts polling if the timer was stopped after the queue drained.
        moTimer.Start()

    End Sub

    Private Sub moTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles moTimer.Elapsed

        ' Only one loader is in flight at a time; a loader waiting for its market list blocks the
        ' queue until its list completes.
        If moLoading Is Nothing OrElse moLoading.Complete Then

            If moQueue.TryDequeue(moLoading) Then
                If Not moLoading.Initialized Then
                    moLoading.Init()
                Else
                    ' This should not happen but if it does, it means you have attempted to initialize twice.
                End If
            End If

        End If

        ' Stops polling once the queue is drained. The IsEmpty recheck restarts the timer if an
        ' Add enqueued and called Start between the Count test and Stop.
        If moQueue.Count = 0 Then
            moTimer.Stop()
            If Not moQueue.IsEmpty Then moTimer.Start()
        End If

    End Sub

End Class
