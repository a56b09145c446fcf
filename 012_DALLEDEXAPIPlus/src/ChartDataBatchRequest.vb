' Collects chart data for a whole contract or a single market over a range of trade dates. It
' merges days from an optional local disk cache with batch responses requested from the server.
' For contract requests, the constructor subscribes to the outright and expired-outright market
' lists, and ProcessRequest blocks on moQueueLock until both have reported. ProcessRequest then
' sends server requests for the ranges the cache does not cover and waits. Responses arrive on the
' event-raising thread through MarketData_ChartDataBatchResponse, which queues them and pulses the
' lock; the waiting thread drains the queue through ProcessMessage, which re-requests missing
' leading days, writes past days to the cache and keeps one record per trade date. ProcessRequest
' is meant to run once, ChartDataComplete reports the final Complete or Failed status, and Data is
' available only after Complete.
Option Strict On
Option Explicit On

Imports System.Threading
''' <summary>
''' One instance serves exactly one request. The full constructors give it a new GUID string as its
''' ID, and the shorter overloads chain into them.
''' </summary>
Friend Class ChartDataBatchRequest
    Implements IChartDataRequest

    ''' <summary>
    ''' Timeout in milliseconds for each Monitor.Wait in the response loop (55000 ms is 55 seconds).
    ''' The wait starts again after every pulse, so it limits the silence between responses, not the
    ''' total time of the request.
    ''' </summary>
    Private ReadOnly MaxQueueWaitTime As Integer = 55000

    Private ReadOnly moMarket As Market
    Private ReadOnly moContract As Contract
    Private ReadOnly moMarketData As MarketData
    Private ReadOnly menDataType As ChartDataType
    Private ReadOnly moRequestedDates As DateRange
    ''' <summary>
    ''' Starts empty and widens as cached ranges and server responses are merged in. It can cover
    ''' less than moRequestedDates when a response is dropped for exceeding limits or the request
    ''' fails.
    ''' </summary>
    Private moProcessedDates As DateRange = DateRange.Empty
    Private ReadOnly mdtSessionStartTime As Date
    Private ReadOnly mdtSessionEndTime As Date
    Private ReadOnly menRequestingApplication As ChartDataRequestApplication
    Private ReadOnly msRequestID As String
    ''' <summary>
    ''' Stays Pending until ProcessRequest starts, is InProgress while waiting, and ends as Complete
    ''' or Failed.
    ''' </summary>
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    Private msFailMessage As String = String.Empty
    ''' <summary>
    ''' Filled from the request timer in ProcessRequest's Finally block, whatever the outcome.
    ''' </summary>
    Private miRequestProcessTimeMS As Decimal = 0
    ''' <summary>
    ''' Holds one record per trade date. When the same date arrives more than once, from the cache
    ''' or from several responses, the record with the larger TTV value is kept.
    ''' </summary>
    Private moMarketDataHash As New Dictionary(Of Date, DALLEDEX.Messages.MsgChartDataBatch.MarketData) ' Key: TradeDate

    ''' <summary>
    ''' Starts with the requested contract over an unbounded range (Date.MinValue to Date.MaxValue).
    ''' ExpiredOutrightMarkets_MarketListComplete adds related contracts with their own narrower
    ''' date spans.
    ''' </summary>
    Private moRequestContracts As New List(Of ContractSpec)
    ''' <summary>
    ''' Market lists whose completion is still awaited; ProcessRequest does not continue until this
    ''' is empty. Only the contract constructor fills it, so market requests never wait here.
    ''' </summary>
    Private moPendingMarketFilters As New List(Of MarketList) ' For 'Outright' market request
    ''' <summary>
    ''' Maps a market ID to its Market for GetMarket. Later assignments for the same ID overwrite
    ''' earlier ones, and values are cast back to Market on retrieval.
    ''' </summary>
    Private moMarkets As New Hashtable
    ''' <summary>
    ''' Maps each outstanding server request ID to the trade-date range it asked for. The request
    ''' completes once every entry, including retries, has been removed.
    ''' </summary>
    Private moPendingChartDataRequests As New Dictionary(Of String, ServerBatchRequest) ' Key: RequestId
    ''' <summary>
    ''' Written by the response handler and drained by ProcessRequest, both only while holding
    ''' moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue()
    ''' <summary>
    ''' Guards the queue, the pending-request and market maps, the request contract list and the
    ''' status. It is also the Monitor object used for Wait and PulseAll between the handlers and
    ''' ProcessRequest.
    ''' </summary>
    Private ReadOnly moQueueLock As New Object
    ''' <summary>
    ''' Built on the first read of Data after completion and returned again on later reads.
    ''' </summary>
    Private moMarketBarData As MarketChartData = Nothing
    ''' <summary>
    ''' Nothing when disk caching is not enabled in configuration; every cache step checks for this.
    ''' </summary>
    Private moLocalCache As ChartDataCacheManager

    ''' <summary>
    ''' Contract constructor. The request spans every market of the contract, so it starts loading
    ''' the outright and expired-outright market lists whose IDs GetMarket will resolve. The time
    ''' arguments define an intraday session; the shorter overloads pass Nothing, which becomes
    ''' Date.MinValue and means no session.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penRequestingApplication As ChartDataRequestApplication)
        msRequestID = System.Guid.NewGuid.ToString()
        moContract = poContract
        moMarketData = poContract.Host.MarketData
        menDataType = penDataType
        moRequestContracts.Add(New ContractSpec(moContract.ExchangeID, moContract.ContractID, Date.MinValue, Date.MaxValue))
        moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        mdtSessionStartTime = pdtStartTime
        mdtSessionEndTime = pdtEndTime
        menRequestingApplication = penRequestingApplication

        ' A reversed range returns before the cache is set up and before any market list is
        ' hooked. With no pending market lists, ProcessRequest repeats this check and fails the
        ' request without waiting.
        If Not moRequestedDates.IsNormal Then
            Tracing.ErrorTrace("ChartDataBatchRequest.New(), Invalid date range: Request end date preceeds request start date. Contract: {0}, DataType: {1}, Dates: {2}", poContract.ContractID, penDataType, moRequestedDates)
            Return
        End If

        ' Setup local cache if configured and enabled
        If ChartDataCacheManager.GetConfiguredDiskCacheEnabled Then
            moLocalCache = New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache, ChartDataCacheManager.CacheMode.Enabled)
        Else
            moLocalCache = Nothing
        End If


        ' Begin loading markets to filter data based on market behavior
        moContract.Host.EnterReadLock("ChartDataBatchRequest::New", -1)
        ' The host read lock taken just before is held while the market lists are read and their
        ' events hooked. Finally releases it even if reading a list throws.
        Try
            ' Load any outright markets for the requested contract
            Dim oOutrightMarkets As MarketList = moContract.OutrightMarkets
            ' The handler is attached before Complete is tested, so a list that finishes in
            ' between still reports through the event. A list that is already complete is handled
            ' by the direct call below.
            AddHandler oOutrightMarkets.MarketListComplete, AddressOf OutrightMarkets_MarketListComplete
            ' Registering the list makes ProcessRequest wait until the completion handler removes
            ' it.
            moPendingMarketFilters.Add(oOutrightMarkets)

            ' handle case where market list is already complete
            If oOutrightMarkets.Complete Then OutrightMarkets_MarketListComplete(oOutrightMarkets)


            ' Load any expired-outright markets for the requested contract
            Dim oExpiredOutrightMarkets As MarketList = moContract.ExpiredOutrightMarkets
            ' Same pattern for expired outright markets. This handler also adds related contracts,
            ' so moRequestContracts can grow before ProcessRequest reads it.
            AddHandler oExpiredOutrightMarkets.MarketListComplete, AddressOf ExpiredOutrightMarkets_MarketListComplete
            moPendingMarketFilters.Add(oExpiredOutrightMarkets)

            ' handle case where market list is already complete
            If oExpiredOutrightMarkets.Complete Then ExpiredOutrightMarkets_MarketListComplete(oExpiredOutrightMarkets)
        Finally
            moContract.Host.ExitLock("ChartDataBatchRequest::New")
        End Try

    End Sub

    ''' <summary>
    ''' Overload without session times. Both become Date.MinValue, which ProcessRequest treats as no
    ''' session.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penRequestingApplication As ChartDataRequestApplication)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, penRequestingApplication)
    End Sub

    ''' <summary>
    ''' Same as the full contract constructor, then subscribes the supplied callback to
    ''' ChartDataComplete.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingApplication)
        AddHandler ChartDataComplete, poCallback
    End Sub

    ''' <summary>
    ''' Contract overload with a callback but no session times.
    ''' </summary>
    Friend Sub New(ByVal poContract As Contract, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, penRequestingApplication, poCallback)
    End Sub

    ''' <summary>
    ''' Market constructor. Only this market is registered for GetMarket and no market lists are
    ''' awaited, so ProcessRequest never blocks on market loading. The server and cache calls still
    ''' use the parent contract's IDs plus this market's ID.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penRequestingApplication As ChartDataRequestApplication)
        msRequestID = System.Guid.NewGuid.ToString()
        moMarket = poMarket
        moContract = poMarket.Contract
        moMarketData = moContract.Host.MarketData
        menDataType = penDataType
        moRequestContracts.Add(New ContractSpec(moContract.ExchangeID, moContract.ContractID, Date.MinValue, Date.MaxValue))
        moRequestedDates = New DateRange(pdtStartDate, pdtEndDate)
        mdtSessionStartTime = pdtStartTime
        mdtSessionEndTime = pdtEndTime
        mdtSessionStartTime = pdtStartTime
        mdtSessionStartTime = pdtStartTime
        menRequestingApplication = penRequestingApplication

        ' Same early exit as the contract constructor. Here it also skips registering the market,
        ' so GetMarket returns Nothing for every ID.
        If Not moRequestedDates.IsNormal Then
            Tracing.ErrorTrace("ChartDataBatchRequest(), Invalid date range: Request end date preceeds request start date. Contract: {0}, DataType: {1}, Dates: {2}", moContract.ContractID, penDataType, moRequestedDates)
            Return
        End If


        ' Setup local cache if configured and enabled
        If ChartDataCacheManager.GetConfiguredDiskCacheEnabled Then
            moLocalCache = New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache, ChartDataCacheManager.CacheMode.Enabled)
        Else
            moLocalCache = Nothing
        End If


        ' Setup requested market for filter ID matching
        moMarkets(moMarket.MarketID) = moMarket

    End Sub

    ''' <summary>
    ''' Market overload without session times; both become Date.MinValue.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penRequestingApplication As ChartDataRequestApplication)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, penRequestingApplication)
    End Sub

    ''' <summary>
    ''' Same as the full market constructor, then subscribes the supplied callback to
    ''' ChartDataComplete.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingApplication)
        AddHandler ChartDataComplete, poCallback
    End Sub

    ''' <summary>
    ''' Market overload with a callback but no session times.
    ''' </summary>
    Friend Sub New(ByVal poMarket As Market, ByVal penDataType As ChartDataType, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poMarket, penDataType, pdtStartDate, pdtEndDate, Nothing, Nothing, penRequestingApplication, poCallback)
    End Sub

    ''' <summary>
    ''' Raised once by a processing run, on the thread that called ProcessRequest, whether the run
    ''' succeeds, fails or times out. A rejected repeat call returns without raising it.
    ''' </summary>
    Public Event ChartDataComplete As IChartDataRequest.ChartDataCompleteEventHandler Implements IChartDataRequest.ChartDataComplete

    Public ReadOnly Property Status As ChartDataRequestStatus Implements IChartDataRequest.Status
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property Market As Market Implements IChartDataRequest.Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property Contract As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property RequestedDataType As ChartDataType Implements IChartDataRequest.RequestedDataType
        Get
            Return menDataType
        End Get
    End Property

    Public ReadOnly Property RequestID As String Implements IChartDataRequest.RequestID
        Get
            Return msRequestID
        End Get
    End Property

    Public ReadOnly Property StatusMessage As String Implements IChartDataRequest.StatusMessage
        Get
            Return msFailMessage
        End Get
    End Property

    Public ReadOnly Property TradeDatesRequested As DateRange Implements IChartDataRequest.TradeDatesRequested
        Get
            Return moRequestedDates
        End Get
    End Property

    Public ReadOnly Property TradeDatesProcessed As DateRange Implements IChartDataRequest.TradeDatesProcessed
        Get
            Return moProcessedDates
        End Get
    End Property

    Public ReadOnly Property RequestedStartTime As Date Implements IChartDataRequest.RequestedStartTime
        Get
            Return mdtSessionStartTime
        End Get
    End Property

    Public ReadOnly Property RequestedEndTime As Date Implements IChartDataRequest.RequestedEndTime
        Get
            Return mdtSessionEndTime
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until the status is Complete. On the first call it copies the per-date
    ''' records, sorts them by trade date, and wraps them with the host's trade-summary settings;
    ''' later calls return the same object.
    ''' </summary>
    Public ReadOnly Property Data As MarketChartData Implements IChartDataRequest.Data
        Get
            ' Do not return data until the request is complete
            If menStatus <> ChartDataRequestStatus.Complete Then Return Nothing

            If moMarketBarData Is Nothing Then
                Dim oDataList As New List(Of DALLEDEX.Messages.MsgChartDataBatch.MarketData)
                For Each oMarketData As DALLEDEX.Messages.MsgChartDataBatch.MarketData In moMarketDataHash.Values
                    oDataList.Add(oMarketData)
                Next
                oDataList.Sort(New MarketDataComparer) 'order by TradeDate

                moMarketBarData = New MarketChartDataReal(oDataList, menDataType, moMarketData.Host.Settings.TradeSummary)
            End If
            Return moMarketBarData
        End Get
    End Property

    ''' <summary>
    ''' Counts distinct trade dates gathered so far from the cache and the server, so it can change
    ''' while the request is in progress.
    ''' </summary>
    Public ReadOnly Property TradeDaysProcessed As Integer Implements IChartDataRequest.TradeDaysProcessed
        Get
            Return moMarketDataHash.Count
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime As Decimal Implements IChartDataRequest.TotalProcessTime
        Get
            Return miRequestProcessTimeMS
        End Get
    End Property

    ''' <summary>
    ''' Looks up a market registered by the market constructor or by the list-completion handlers,
    ''' and returns Nothing for unknown IDs. For a contract request, the map fills only after the
    ''' market lists complete.
    ''' </summary>
    Public Function GetMarket(ByVal psMarketID As String) As Market Implements IChartDataRequest.GetMarket
        If moMarkets.ContainsKey(psMarketID) Then
            Return CType(moMarkets(psMarketID), Market)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Takes one ignored Object argument so it can be passed where a callback of that shape is
    ''' expected, such as a thread-pool work item.
    ''' </summary>
    Friend Sub ProcessRequest(state As Object)
        ProcessRequest()
    End Sub
    ''' <summary>
    ''' Runs the whole request on the calling thread and blocks until it ends. It validates, waits
    ''' for market lists, reads the cache, sends server requests for uncovered ranges, then handles
    ''' queued responses. It stops when every server request is answered, when a response fails the
    ''' request, or when a wait times out with requests still outstanding.
    ''' </summary>
    Friend Sub ProcessRequest()

        ' Ensure the data cache has been validated
        moMarketData.ValidateChartDataCache()

        ' Ensure call to this method occurs only once
        ' A request instance can not be used more than one time
        If menStatus <> ChartDataRequestStatus.Pending Then
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", msRequestID, menStatus)
            Return
        End If
        ' Set before any waiting, so any later call is rejected by the check above.
        menStatus = ChartDataRequestStatus.InProgress

        ' A session exists only when a start time was given and it differs from the end time. For
        ' example, 08:30 and 15:15 log as "08:30 to 15:15", while two Nothing values log "None".
        ' The times are passed to the cache and the server either way.
        Dim bHasSession As Boolean = mdtSessionStartTime <> Date.MinValue AndAlso mdtSessionStartTime <> mdtSessionEndTime
        Dim sSession As String

        If bHasSession Then
            sSession = String.Format("{0:HH:mm} to {1:HH:mm}", mdtSessionStartTime, mdtSessionEndTime)
        Else
            sSession = String.Format("None")
        End If

        If moMarket IsNot Nothing Then
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Processing 'Market' request: ExchangeID: {1}, ContractID: {2}, MarketID: {3}, DataType: {4}, Dates: {5}, Session: {6} ...", msRequestID, moMarket.Exchange.ExchangeID, moMarket.Contract.ContractID, moMarket.MarketID, menDataType, moRequestedDates, sSession)
        Else
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Processing 'Contract' request: ExchangeID: {1}, ContractID: {2}, DataType: {3}, Dates: {4}, Session: {5} ...", msRequestID, moContract.ExchangeID, moContract.ContractID, menDataType, moRequestedDates, sSession)
        End If

        ' Validate request values
        If Not moRequestedDates.IsNormal Then
            ' Fails before the timer starts and before the response event is hooked. The event is
            ' raised right here because this return lies outside the Try whose Finally raises it
            ' otherwise.
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Invalid request date range."

            ' Signal request completion
            RaiseEvent ChartDataComplete(Me)
            Return
        End If

        ' Start request timer
        Dim oTimer As New PerformanceTimer(True)

        ' Request cannot proceed until market meta-data has finished loading
        SyncLock moQueueLock
            ' The count is re-tested after each wake because each list pulses separately; after
            ' the outright list reports, one list may still be pending. Monitor.Wait releases
            ' moQueueLock while blocked so the completion handlers, which take the same lock, can
            ' run.
            Do While moPendingMarketFilters.Count > 0
                Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Waiting for markets to load.", msRequestID)
                Monitor.Wait(moQueueLock)
            Loop
        End SyncLock
        Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, {1} Markets loaded, proceeding with request.", msRequestID, moMarkets.Count)

        ' Hooked after market loading and before any server request is sent. Finally removes it.
        ' Responses meant for other requests are ignored by the handler's pending-ID check.
        AddHandler moMarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse

        ' Custom processing to handle when market has an Id that is forced to empty string
        Dim sChartDataMarketId As String = String.Empty

        ' For a contract request the market ID stays empty, and the cache and server calls receive
        ' it in that form.
        If moMarket IsNot Nothing Then
            sChartDataMarketId = moMarket.MarketID
        End If

        ' Any exception below marks the request Failed. Finally unhooks the response event,
        ' records the elapsed time and raises ChartDataComplete, including after the early Returns
        ' inside this block.
        Try
            ' Begin processing request
            Dim aoCachedDates As New List(Of DateRange)

            ' Process all contracts in request
            SyncLock moQueueLock
                ' The whole send loop runs under moQueueLock. A response that arrives before its
                ' ID is added to moPendingChartDataRequests therefore waits in the handler until
                ' the lock is released, and by then the ID is registered.
                For Each oContract As ContractSpec In moRequestContracts

                    ' Check the local cache
                    Dim aoContractCachedDates As New List(Of DateRange)
                    ' Cached ranges are kept per contract to trim that contract's server ranges,
                    ' and also gathered across all contracts to build moProcessedDates later.
                    If moLocalCache IsNot Nothing Then
                        ' Retrieve list of daterange that has been cached for the request parameters
                        aoContractCachedDates = moLocalCache.RetrieveBatchDateRanges(oContract.ExchangeID, oContract.ContractID, sChartDataMarketId, menDataType, mdtSessionStartTime, mdtSessionEndTime, moRequestedDates)
                        aoCachedDates.AddRange(aoContractCachedDates)
                    End If

                    ' Compute ranges of data that must be requested from the server
                    Dim aoServerDates As List(Of DateRange) = ComputeServerRequestDateRange(aoContractCachedDates, oContract.ActiveDates, moRequestedDates)
                    ' Send request for needed data
                    For Each oTradeDateRange As DateRange In aoServerDates

                        ' Send the request to the server
                        Dim sRequestID As String = moMarketData.RequestChartDataBatch(oContract.ExchangeID, oContract.ContractID, sChartDataMarketId, menDataType, oTradeDateRange.StartDate, oTradeDateRange.EndDate, mdtSessionStartTime, mdtSessionEndTime, menRequestingApplication)
                        ' One failed send fails the whole request. Finally still raises completion
                        ' for it.
                        If String.IsNullOrEmpty(sRequestID) Then
                            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Failed to send request to server.", msRequestID)
                            menStatus = ChartDataRequestStatus.Failed
                            msFailMessage = "Failed to send request to server."
                            Return
                        Else
                            ' Track request details
                            moPendingChartDataRequests.Add(sRequestID, New ServerBatchRequest(sRequestID, oTradeDateRange))
                            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), Batch data request sent to server, ReqID: {0}, E: {1}, C: {2}, M: [{3}], Dt: {4}, Dates: {5}", sRequestID, oContract.ExchangeID, oContract.ContractID, sChartDataMarketId, menDataType, oTradeDateRange)
                        End If
                    Next
                Next

                ' Retrieve available data from the cache 
                If moLocalCache IsNot Nothing Then
                    ' Cached days are merged after the server requests have been sent, while the
                    ' lock is still held. A day that the server also returns later is settled by
                    ' the same TTV comparison.
                    For Each oContract As ContractSpec In moRequestContracts
                        Dim aoTickData As List(Of DALLEDEX.Messages.MsgChartDataBatch.MarketData) = moLocalCache.RetrieveBatchData(oContract.ExchangeID, oContract.ContractID, sChartDataMarketId, menDataType, mdtSessionStartTime, mdtSessionEndTime, moRequestedDates)
                        Dim nDayCount As Integer = 0
                        For Each oTickData As DALLEDEX.Messages.MsgChartDataBatch.MarketData In aoTickData
                            Dim oExistingTickData As DALLEDEX.Messages.MsgChartDataBatch.MarketData = Nothing

                            If moMarketDataHash.TryGetValue(oTickData.TradeDate, oExistingTickData) Then
                                ' Keeps the record with the higher TTV value, as ProcessMessage
                                ' does for server data.
                                If oExistingTickData.TTV < oTickData.TTV Then moMarketDataHash(oTickData.TradeDate) = oTickData
                            Else
                                moMarketDataHash.Add(oTickData.TradeDate, oTickData)
                            End If
                            nDayCount += 1
                        Next
                        Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), Retrieved {0} days from local cache, E: {1}, C: {2}, M: [{3}], Dt: {4}, Dates: {5}", nDayCount, oContract.ExchangeID, oContract.ContractID, sChartDataMarketId, menDataType, moRequestedDates)
                    Next

                    ' Determine final processed daterange from data stored in local cache
                    For Each cached As DateRange In aoCachedDates
                        ' Each cached range is clipped to the request before it widens
                        ' moProcessedDates. For example, a request for days 1 to 10 and a cached
                        ' range of days 0 to 5 contribute days 1 to 5.
                        moProcessedDates = moProcessedDates.Expanded(DateRange.Intersection(moRequestedDates, cached))
                    Next

                End If

                ' Handle the case where everything requested is already in the cache
                If moPendingChartDataRequests.Count = 0 Then
                    ' No pending server requests means the cache covered every range, or the
                    ' request lay outside every contract's active dates. Marking Complete here
                    ' skips the wait loop, possibly with no data at all.
                    menStatus = ChartDataRequestStatus.Complete
                End If

                ' Wait for response from the server
                Do While menStatus = ChartDataRequestStatus.InProgress
                    ' Waiting releases moQueueLock so the response handler can queue messages. The
                    ' call returns False if no pulse arrives within MaxQueueWaitTime.
                    Dim bWait As Boolean = Monitor.Wait(moQueueLock, MaxQueueWaitTime)

                    ' Handle CASE: The wait timed-out
                    If Not bWait Then

                        ' Handle CASE: The timeout has occured without receiving any response
                        If moResponseQueue.Count = 0 Then

                            ' Handle CASE: The request did not receive its final response
                            If moPendingChartDataRequests.Count <> 0 Then
                                ' A timeout with an empty queue and unanswered server requests
                                ' fails the request. A timeout that finds queued messages falls
                                ' through and processes them.
                                Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Request TIMEOUT.", msRequestID)
                                menStatus = ChartDataRequestStatus.Failed
                                msFailMessage = "Request timed out waiting for a response from the server."
                                Return
                            End If
                            ' With nothing pending, the loop ends and the check after it settles
                            ' the final status.
                            Exit Do

                        End If
                    End If

                    ' Handle CASE: Data is received
                    ' Process all messages in the message queue
                    Do While moResponseQueue.Count > 0
                        ' The cast is needed because the queue is untyped; only the response
                        ' handler enqueues, and it enqueues only these batch messages.
                        Dim oMessage As DALLEDEX.Messages.MsgChartDataBatch = CType(moResponseQueue.Dequeue(), DALLEDEX.Messages.MsgChartDataBatch)
                        ' ProcessMessage may add a retry request as well as remove the answered
                        ' one. The pending count is therefore checked only after the whole queue
                        ' has been drained.
                        ProcessMessage(oMessage)

                        ' If a message was determined to cause a failure, stop processing immediately 
                        If menStatus = ChartDataRequestStatus.Failed Then
                            ' Any messages still queued are left unprocessed once the request has
                            ' failed.
                            Exit Do
                        End If
                    Loop

                    ' Handle the case where all response messages have been processed
                    ' and the final data point has been received
                    If moPendingChartDataRequests.Count = 0 Then
                        ' Complete only when every ID, retries included, has been cleared. For
                        ' example, two ranges sent plus one retry added leave three IDs to clear.
                        menStatus = ChartDataRequestStatus.Complete
                        Exit Do
                    End If

                Loop

                ' Any exit from the loop that leaves the status InProgress becomes a failure, with
                ' a generic message unless one was already set.
                If menStatus = ChartDataRequestStatus.InProgress Then
                    menStatus = ChartDataRequestStatus.Failed
                    If String.IsNullOrEmpty(msFailMessage) Then msFailMessage = "Request failed."
                End If
            End SyncLock
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Error during processing: {1}", msRequestID, ex)
            ' The exception is logged with the request ID, and callers see only the generic
            ' message.
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Request failed."

        Finally
            ' Unhooks from moContract.Host.MarketData, which is the same object every constructor
            ' stores in moMarketData.
            RemoveHandler moContract.Host.MarketData.ChartDataBatchResponse, AddressOf MarketData_ChartDataBatchResponse
            ' The elapsed time includes the wait for market lists as well as server round trips.
            miRequestProcessTimeMS = oTimer.StopMilliseconds
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessRequest(), {0}, Request complete. Status: {1}, Process Time: {2:N0}ms", msRequestID, menStatus, miRequestProcessTimeMS)

            ' Signal request completion
            RaiseEvent ChartDataComplete(Me)
        End Try

    End Sub

    ''' <summary>
    ''' Process a response matching this request from the server
    '''  - checks if the data range multi-message response is complete
    '''  - makes additional requests to server if needed
    '''  - manages data caching
    ''' </summary>
    Private Sub ProcessMessage(ByVal poMsg As DALLEDEX.Messages.MsgChartDataBatch)

        ' Handle CASE: notification that there is a problem with the request
        If poMsg.Status = ChartRequestStatus.Failed Then
            ' A server-side failure of any one sub-request fails the whole request, and the caller
            ' stops draining the queue.
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed. MarketID: {2}", msRequestID, poMsg.RequestID, poMsg.MarketID)
            menStatus = ChartDataRequestStatus.Failed
            Return
        End If

        ' Handle CASE: respond has no permission
        If poMsg.Status = ChartRequestStatus.NoPermission Then
            ' The only ProcessMessage failure that sets StatusMessage.
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request {1} failed - No Permission. MarketID: {2}", msRequestID, poMsg.RequestID, poMsg.MarketID)
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."
            Return
        End If

        ' Locate request ID from server batch request list
        Dim oServerRequest As ServerBatchRequest = Nothing
        ' The handler queues only IDs that are pending. However, two messages with the same ID can
        ' both be queued before either is processed, and the second then finds no entry here.
        If Not moPendingChartDataRequests.TryGetValue(poMsg.RequestID, oServerRequest) Then
            Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Unable to locate request details for server response {1}. MarketID: {2}", msRequestID, poMsg.RequestID, poMsg.MarketID)
            menStatus = ChartDataRequestStatus.Failed
            Return
        End If

        ' Check if the server batch response is the result of a day range
        If poMsg.Status <> ChartRequestStatus.CacheMissLimitExceeded AndAlso Not oServerRequest.RequestDates.Equals(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd)) Then
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data received for TradeDates: {1:MM/dd/yyyy} to {2:MM/dd/yyyy}, Requested: {3}", msRequestID, poMsg.TradeDateStart, poMsg.TradeDateEnd, oServerRequest.RequestDates)

            ' Find missing start date
            Dim oRetryDates As New DateRange(oServerRequest.RequestDates.StartDate, poMsg.TradeDateStart.AddDays(-1))

            If oRetryDates.IsNormal Then
                ' Make additional request for missing fragment
                Dim sNewRequestId As String = moMarketData.RequestChartDataBatch(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID, poMsg.DataType, oRetryDates.StartDate, oRetryDates.EndDate, mdtSessionStartTime, mdtSessionEndTime, menRequestingApplication)
                If String.IsNullOrEmpty(sNewRequestId) Then
                    Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Failed to send request to server. MarketID: {1}", poMsg.RequestID, poMsg.MarketID)
                    menStatus = ChartDataRequestStatus.Failed
                    Return
                Else
                    ' Track request details
                    moPendingChartDataRequests.Add(sNewRequestId, New ServerBatchRequest(sNewRequestId, oRetryDates))

                End If
            Else
                Tracing.ErrorTrace("ChartDataBatchRequest.ProcessMessage(), Unable to request additional data.")
                menStatus = ChartDataRequestStatus.Failed
                Return

            End If

        Else
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data received for TradeDates: {1:MM/dd/yyyy} to {2:MM/dd/yyyy}, NoCache: {3}", msRequestID, poMsg.TradeDateStart, poMsg.TradeDateEnd, (((poMsg.Flags And ChartDataResponseMessageFlags.NoCache) = ChartDataResponseMessageFlags.NoCache)))

        End If

        ' Remove server request from pending automatically for each response
        moPendingChartDataRequests.Remove(poMsg.RequestID)

        ' If the batch data points received exceeds the maximum return data point thresholds, no more data will be received, so this request can never complete.
        If poMsg.Status = ChartRequestStatus.CacheMissLimitExceeded Then
            ' After removing its ID, a limit-exceeded response is dropped: no dates are marked
            ' processed and no data is stored. The request can still finish Complete with fewer
            ' days than it asked for.
            Tracing.InfoTrace("ChartDataBatchRequest.ProcessMessage(), {0}, Chart data request exceeds allowable data limits.", msRequestID)
            Return
        End If

        ' Track processed dates
        moProcessedDates = moProcessedDates.Expanded(New DateRange(poMsg.TradeDateStart, poMsg.TradeDateEnd))

        ' Check if caching is enabled for this request
        If (poMsg.Flags And ChartDataResponseMessageFlags.NoCache) <> ChartDataResponseMessageFlags.NoCache Then

            ' Check if the local cache is enabled
            If moLocalCache IsNot Nothing Then

                ' Find complete range of data to cache
                Dim oCacheablePeriod As DateRange = DateRange.Empty

                ' Write Tick Data to local cache
                Dim aoDataSet As New List(Of DALLEDEX.Messages.MsgChartDataBatch.MarketData)

                ' Cache Historical Data - Determine range of the data series that is cachable
                For Each oSetItem As DALLEDEX.Messages.MsgChartDataBatch.MarketData In poMsg.BatchData
                    ' Determine if the current day is cachable
                    If moContract.GetTradeDate > oSetItem.TradeDate Then
                        ' Only days strictly before the contract's current trade date go to the
                        ' disk cache, so the current day is left out of every cached period
                        ' written here.
                        aoDataSet.Add(oSetItem)
                        ' Expand the cache date range to include this Item
                        oCacheablePeriod = oCacheablePeriod.Expanded(oSetItem.TradeDate)
                    End If
                Next

                ' If the time span of the data set is not large enough to cache, don't cache it
                If Not oCacheablePeriod.IsEmpty AndAlso poMsg.TradeDateStart < oCacheablePeriod.StartDate Then
                    ' The cached period is stretched back to the response's start date, so leading
                    ' days that returned no records also count as cached. It is not stretched
                    ' forward. For example, a response for days 1 to 10 holding past data for days
                    ' 3 to 9 caches days 1 to 9.
                    oCacheablePeriod = oCacheablePeriod.Expanded(poMsg.TradeDateStart)
                End If

                ' Store the data set in the cache
                If Not oCacheablePeriod.IsEmpty AndAlso aoDataSet.Count > 0 Then
                    ' Stored with the message's own IDs, session times and cache generation date
                    ' rather than with this request's fields.
                    moLocalCache.CacheChartBatchData(poMsg.ExchangeID, poMsg.ContractID, poMsg.MarketID, poMsg.DataType, poMsg.SessionStartTime, poMsg.SessionEndTime, oCacheablePeriod, aoDataSet, poMsg.CacheGenerationDate)
                End If

            End If
        End If

        ' Process received messages for any new data available to the request
        For Each oMarketData As DALLEDEX.Messages.MsgChartDataBatch.MarketData In poMsg.BatchData

            ' Store highest TTV data version for each TradeDate in the batch
            Dim oExstingMarketData As DALLEDEX.Messages.MsgChartDataBatch.MarketData = Nothing
            ' Runs for responses flagged NoCache as well, so that flag affects only the disk copy
            ' and not the returned data.
            If moMarketDataHash.TryGetValue(oMarketData.TradeDate, oExstingMarketData) Then

                If oExstingMarketData.TTV < oMarketData.TTV Then
                    moMarketDataHash(oMarketData.TradeDate) = oMarketData
                End If

            Else
                moMarketDataHash.Add(oMarketData.TradeDate, oMarketData)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Clips the request to the contract's active dates, then removes each cached range from every
    ''' remaining piece in turn, using what DateRange.Remove leaves. For example, a request for days
    ''' 1 to 10 with cached days 3 to 4 and 8 to 9 goes from 1 to 10, to 1 to 2 and 5 to 10, to 1 to
    ''' 2, 5 to 7 and 10.
    ''' </summary>
    Private Function ComputeServerRequestDateRange(ByVal poCacheRanges As List(Of DateRange), ByVal poContractRange As DateRange, ByVal poRequestRange As DateRange) As List(Of DateRange)
        Dim oServerRequestRanges As New List(Of DateRange)
        poRequestRange = DateRange.Intersection(poRequestRange, poContractRange)
        ' A request with no overlap with the contract's active dates produces no server requests
        ' for that contract.
        If poRequestRange.IsEmpty Then Return oServerRequestRanges
        oServerRequestRanges.Add(poRequestRange)

        For Each oExclusion As DateRange In poCacheRanges
            Dim oNewDateRanges As New List(Of DateRange)
            For Each oServerRange As DateRange In oServerRequestRanges
                oNewDateRanges.AddRange(DateRange.Remove(oServerRange, oExclusion))
            Next
            oServerRequestRanges = oNewDateRanges
        Next

        ' Return server request ranges
        Return oServerRequestRanges
    End Function

    ''' <summary>
    ''' Runs under moQueueLock, either from the list's event or directly from the constructor. It
    ''' copies the contract's current outright markets rather than iterating the list it was passed,
    ''' then wakes ProcessRequest to re-test the pending list count.
    ''' </summary>
    Private Sub OutrightMarkets_MarketListComplete(ByVal poMarketList As MarketList)
        SyncLock moQueueLock
            Tracing.InfoTrace("ChartDataBatchRequest.OutrightMarkets_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded.", poMarketList.ExchangeID, poMarketList.ContractID, poMarketList.Count)

            ' remove handler
            RemoveHandler poMarketList.MarketListComplete, AddressOf OutrightMarkets_MarketListComplete
            moPendingMarketFilters.Remove(poMarketList)

            ' Load markets
            For Each oMarket As Market In moContract.OutrightMarkets
                moMarkets(oMarket.MarketID) = oMarket
            Next
            Monitor.PulseAll(moQueueLock)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same steps as the outright handler, and it also pulls in related contracts whose spans
    ''' overlap the requested dates.
    ''' </summary>
    Private Sub ExpiredOutrightMarkets_MarketListComplete(ByVal poMarketList As MarketList)
        SyncLock moQueueLock
            Tracing.InfoTrace("ChartDataBatchRequest.ExpiredOutrightMarkets_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded.", poMarketList.ExchangeID, poMarketList.ContractID, poMarketList.Count)

            ' remove handler
            RemoveHandler poMarketList.MarketListComplete, AddressOf ExpiredOutrightMarkets_MarketListComplete
            moPendingMarketFilters.Remove(poMarketList)

            ' Load markets
            For Each oMarket As Market In moContract.ExpiredOutrightMarkets
                moMarkets(oMarket.MarketID) = oMarket
            Next

            ' (TTAPI-660) Handle case where linked contracts of type continuation are present
            For Each oRelation As ContractRelation In moContract.Relations.GetChartDataRelations
                ' Relations whose contract the host does not know are skipped.
                Dim oRelationContract As Contract = moContract.Host.MarketData.GetContract(oRelation.ExchangeID, oRelation.ContractID)

                If oRelationContract IsNot Nothing Then
                    Dim oRelationContractDates As New DateRange(oRelation.StartDate, oRelation.EndDate)
                    If moRequestedDates.Intersects(oRelationContractDates) Then
                        ' Add contract active dates to contract request list 
                        moRequestContracts.Add(New ContractSpec(oRelation.ExchangeID, oRelation.ContractID, oRelation.StartDate, oRelation.EndDate))

                        ' Load outright markets for relational contract if contract end date is not prior to current time 
                        If oRelation.EndDate >= moContract.Host.RemoteTime Then
                            For Each oMarket As Market In oRelationContract.OutrightMarkets
                                moMarkets(oMarket.MarketID) = oMarket
                            Next
                        End If

                        ' Load expired outright markets for relational contract
                        For Each oMarket As Market In oRelationContract.ExpiredOutrightMarkets
                            moMarkets(oMarket.MarketID) = oMarket
                        Next
                    End If
                End If
            Next

            ' Wakes ProcessRequest, which leaves its wait only once both market lists are gone.
            Monitor.PulseAll(moQueueLock)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Handles responses from the shared MarketData on the thread that raises the event. Messages
    ''' whose ID is not pending belong to other requests and are ignored. Matching ones stop that
    ''' sub-request's timer for round-trip logging and are queued for ProcessRequest to handle.
    ''' </summary>
    Private Sub MarketData_ChartDataBatchResponse(ByVal poMsg As DALLEDEX.Messages.MsgChartDataBatch)
        SyncLock moQueueLock
            Dim oServerRequest As ServerBatchRequest = Nothing
            If moPendingChartDataRequests.TryGetValue(poMsg.RequestID, oServerRequest) Then
                Dim nRoundTripTimeMS As Decimal = oServerRequest.Timer.StopMilliseconds
                Tracing.InfoTrace("ChartDataBatchRequest.MarketData_ChartDataBatchResponse(), RequestID: {0}, Round-Trip time: {1:N2}ms", poMsg.RequestID, nRoundTripTimeMS)

                moResponseQueue.Enqueue(poMsg)

                ' Cause response thread to wake up and process queue
                Monitor.PulseAll(moQueueLock)
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Orders records by ascending trade date for Data. The records come from a map keyed by date,
    ''' so no two compare equal.
    ''' </summary>
    Public Class MarketDataComparer
        Implements IComparer(Of DALLEDEX.Messages.MsgChartDataBatch.MarketData)

        Public Function Compare(ByVal oMktData1 As DALLEDEX.Messages.MsgChartDataBatch.MarketData, ByVal oMktData2 As DALLEDEX.Messages.MsgChartDataBatch.MarketData) As Integer Implements IComparer(Of DALLEDEX.Messages.MsgChartDataBatch.MarketData).Compare
            ' Relies on Date.CompareTo, giving negative, zero or positive results.
            Return oMktData1.TradeDate.CompareTo(oMktData2.TradeDate)
        End Function

    End Class

    ''' <summary>
    ''' Contains specification of Exchange / Contract ID for request
    ''' </summary>

    Public Class ContractSpec
        Public ReadOnly ContractID As String
        Public ReadOnly ExchangeID As String
        ''' <summary>
        ''' The dates this contract applies to. The requested contract uses the full Date range, so
        ''' only related contracts narrow the server ranges.
        ''' </summary>
        Public ReadOnly ActiveDates As DateRange
        Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdtStartDate As Date, ByVal pdtEndDate As Date)
            ExchangeID = psExchangeID
            ContractID = psContractID
            ActiveDates = New DateRange(pdtStartDate, pdtEndDate)
        End Sub
    End Class


End Class
