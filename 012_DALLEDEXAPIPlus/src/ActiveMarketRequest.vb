' Finds the most traded outright market of a contract for one trade date by asking the host's
' market data service for trade volume data and keeping the market with the highest TTV. The
' constructor subscribes to the contract's outright and expired outright market lists, which fill
' a MarketID table. ProcessRequest then waits for both lists to complete, sends one volume request
' for the contract and one for each qualifying relation, and waits for the answers. Answers arrive
' through the ContractDataResponse event and are queued under a shared lock; Monitor pulses on
' that lock wake the waiting worker. When the worker finishes, ChartDataComplete is raised, and a
' Complete result may also be written to the chart data disk cache.
Imports System.Threading
Imports DALLEDEX.APIPlus.ChartDataCacheManager
Imports DALLEDEX.Messages
Public Class ActiveMarketRequest

    ''' <summary>
    ''' Raised by ProcessRequest, both on the failed market-list wait and whenever its Try block
    ''' exits, on the thread that ran ProcessRequest.
    ''' </summary>
    Public Event ChartDataComplete(poRequest As ActiveMarketRequest)

    ''' <summary>
    ''' Milliseconds, as passed to Monitor.Wait. It limits each wait for market lists or responses
    ''' before the request checks whether to give up.
    ''' </summary>
    Private Const MAX_QUEUE_WAIT_TIME As Integer = 30000
    Private ReadOnly MaxQueueWaitTime As Integer
    Private moContract As Contract
    Private mdtTradeDate As DateTime
    Private msRequestID As String
    Private mRequestDescr As String
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.NotComplete
    Private msFailMessage As String = String.Empty
    Private miProcessTimeMS As Decimal = 0
    ''' <summary>
    ''' Maps MarketID to Market for the contract's outright and expired outright markets plus those
    ''' of related contracts. Only markets found here can become the active market. Entries are set
    ''' through the indexer, so a MarketID seen twice just overwrites its entry.
    ''' </summary>
    Private moMarkets As New Hashtable
    ''' <summary>
    ''' Request IDs that ProcessRequest sent and that have not been answered yet, stored as both key
    ''' and value. The request completes when this table empties.
    ''' </summary>
    Private moPendingChartDataRequests As New Hashtable
    ''' <summary>
    ''' Running maximum kept by ProcessMessage across all responses. It keeps its initial values if
    ''' no known market reports a positive TTV.
    ''' </summary>
    Private mActiveMarketID As String = String.Empty
    Private mActiveMarketTTV As Integer = 0
    ''' <summary>
    ''' Filled by MarketData_ContractDataResponse and drained by ProcessRequest. Every access holds
    ''' moQueueLock, which is also the Monitor that both sides wait on and pulse.
    ''' </summary>
    Private moResponseQueue As New Queue
    Private ReadOnly moQueueLock As New Object
    Private mbChartDataCacheEnabled As Boolean = False
    Private msChartDataCacheFilename As String = ""

    Friend Sub New(ByVal poContract As Contract,
                   ByVal pdtTradeDate As DateTime)

        'Create unique ID for this request
        msRequestID = Guid.NewGuid.ToString
        ' Log prefix made of the first 8 GUID characters in upper case, the exchange and contract
        ' IDs and the trade date, so trace lines from concurrent requests can be told apart.
        mRequestDescr = String.Format("[{0} {1}-{2} {3:MM/dd/yyyy}]",
                                      msRequestID.Substring(0, 8).ToUpper,
                                      poContract.ExchangeID,
                                      poContract.ContractID,
                                      pdtTradeDate)

        Tracing.InfoTrace("ActiveMarketRequest.New(), {0}, New ActiveMarketRequest", mRequestDescr)

        'Init the request
        moContract = poContract
        ' Drops the time of day so the relation range test and the equality test against a
        ' response's TradeDate compare dates only. For example, 14:30 on a day becomes midnight of
        ' that day.
        mdtTradeDate = New DateTime(pdtTradeDate.Year, pdtTradeDate.Month, pdtTradeDate.Day, 0, 0, 0)

        MaxQueueWaitTime = MAX_QUEUE_WAIT_TIME

        'Is the active market request filling the chart data disk cache?
        mbChartDataCacheEnabled = ChartDataCacheManager.GetConfiguredDiskCacheEnabled
        msChartDataCacheFilename = ChartDataCacheManager.GetConfiguredDiskCache

        ' The host read lock is held while subscribing and reading each list's Complete flag. The
        ' Finally releases it even if a handler throws.
        moContract.Host.EnterReadLock("ActiveMarketRequest::New", -1)
        Try
            'Listen to the markets events
            Dim loMarketList As MarketList = moContract.OutrightMarkets
            AddHandler loMarketList.MarketListComplete, AddressOf OutrightMarkets_MarketListComplete
            ' Subscribing before checking Complete means a list that finishes in between is still
            ' seen. A second run of the handler would only reassign the same entries, and each
            ' handler detaches itself on its first run.
            If loMarketList.Complete Then
                'We won't always get the complete event if the list was already complete
                OutrightMarkets_MarketListComplete(loMarketList)
            End If

            loMarketList = moContract.ExpiredOutrightMarkets
            AddHandler loMarketList.MarketListComplete, AddressOf ExpiredOutrightMarkets_MarketListComplete
            If loMarketList.Complete Then
                'We won't always get the complete event if the list was already complete
                ExpiredOutrightMarkets_MarketListComplete(loMarketList)
            End If

        Finally
            moContract.Host.ExitLock("ActiveMarketRequest::New")
        End Try


    End Sub

    Friend Sub New(ByVal poContract As Contract,
                   ByVal pdtTradeDate As DateTime,
                   ByVal poCallback As ChartDataCompleteEventHandler)

        Me.New(poContract, pdtTradeDate)

        ' Same setup as the other constructor, with poCallback attached to ChartDataComplete
        ' before ProcessRequest can raise it.
        AddHandler Me.ChartDataComplete, poCallback

    End Sub

    Public ReadOnly Property Status() As ChartDataRequestStatus
        Get
            Return menStatus
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    Public ReadOnly Property RequestID() As String
        Get
            Return msRequestID
        End Get
    End Property

    Public ReadOnly Property StatusMessage() As String
        Get
            Return msFailMessage
        End Get
    End Property

    Public ReadOnly Property TradeDate() As Date
        Get
            Return mdtTradeDate
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            ' Returns Nothing until the request is Complete. After that it returns the market
            ' chosen by ProcessMessage, or Nothing if that ID is not in moMarkets.
            If menStatus <> ChartDataRequestStatus.Complete Then Return Nothing

            If moMarkets.ContainsKey(mActiveMarketID) Then
                Return moMarkets(mActiveMarketID)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime() As Decimal
        Get
            Return miProcessTimeMS
        End Get
    End Property

    ''' <summary>
    ''' The single Object parameter fits the shape of WaitCallback; the argument is ignored.
    ''' </summary>
    Friend Sub ProcessRequest(ByVal state As Object)
        ProcessRequest()
    End Sub

    ''' <summary>
    ''' Runs the whole request on the calling thread and blocks it. Results are reported through
    ''' Status, StatusMessage, Market and the ChartDataComplete event rather than through a return
    ''' value.
    ''' </summary>
    Friend Sub ProcessRequest()

        moContract.Host.MarketData.ValidateChartDataCache()

        Dim lswDuration As New PerformanceTimer(True)

        ' Monitor.Wait releases moQueueLock while waiting, which lets the market list handlers
        ' take the lock, fill moMarkets and call PulseAll. A pulse that does not finish both lists
        ' just loops back, so the wait limit restarts with each wake-up.
        SyncLock moQueueLock

            'While contract and expired outright markets list is NOT complete...

            While Not (moContract.Markets.Complete AndAlso moContract.ExpiredOutrightMarkets.Complete)
                'Wait for all markets to load.
                Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Waiting for markets to load.", mRequestDescr)
                ' On timeout the loop exits before the Try, so the response handler is never
                ' attached on this path.
                If Not Monitor.Wait(moQueueLock, MAX_QUEUE_WAIT_TIME) Then

                    ' A False result from Wait only means no pulse arrived in time. The lists are
                    ' checked once more because they may have completed without a pulse reaching
                    ' this wait.
                    If Not (moContract.Markets.Complete AndAlso moContract.ExpiredOutrightMarkets.Complete) Then
                        'If still not complete, then stop waiting (request will fail)

                        Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), {0}, Timed out waiting for markets to load, failing the request.", mRequestDescr)
                        menStatus = ChartDataRequestStatus.Failed
                        Exit While
                    End If
                End If
            End While

        End SyncLock

        ' Detaches the list handlers here because a list that never completed leaves its handler
        ' attached.
        If menStatus = ChartDataRequestStatus.Failed Then
            RemoveHandler moContract.OutrightMarkets.MarketListComplete, AddressOf OutrightMarkets_MarketListComplete
            RemoveHandler moContract.ExpiredOutrightMarkets.MarketListComplete, AddressOf ExpiredOutrightMarkets_MarketListComplete
            miProcessTimeMS = lswDuration.StopMilliseconds
            RaiseEvent ChartDataComplete(Me)
            Return
        End If

        Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, {1} Markets loaded, proceeding with request.", mRequestDescr, moMarkets.Count)

        ' Attached before any request is sent, so no matching response can be raised before this
        ' object listens for it.
        AddHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse

        Try

            Dim ldtToday As Date = HighResolutionDateTime.Now()
            'only compare by date
            ldtToday = New Date(ldtToday.Year, ldtToday.Month, ldtToday.Day, 0, 0, 0, 0)

            ' The lock is held while each request is sent and its ID recorded. A response raised
            ' on another thread therefore blocks in MarketData_ContractDataResponse until
            ' Monitor.Wait below releases the lock, and by then its ID is in the pending table.
            SyncLock moQueueLock

                Dim lsRequestID As String = Contract.Host.MarketData.RequestMarketTradeVolumeData(Contract.ExchangeID,
                                                                                                 Contract.ContractID,
                                                                                                 mdtTradeDate)

                ' An empty ID means the request could not be made. Exit Sub still runs the
                ' Finally, so the handler is detached and ChartDataComplete is raised with Failed.
                If lsRequestID = String.Empty Then
                    menStatus = ChartDataRequestStatus.Failed
                    Exit Sub
                End If
                'Keep track of this pending request
                moPendingChartDataRequests.Add(lsRequestID, lsRequestID)
                'Request older data from related contracts
                Dim loRelation As ContractRelation

                For Each loRelation In moContract.Relations
                    ' Only relations of the same contract type with priority 0, whose inclusive
                    ' StartDate-to-EndDate range holds the trade date, get their own request. Each
                    ' one adds one more pending ID.
                    If Contract.ContractType = loRelation.ContractType AndAlso
                                                loRelation.Priority = 0 Then

                        'Only request rel data if we are using the relationship
                        If mdtTradeDate >= loRelation.StartDate AndAlso
                           mdtTradeDate <= loRelation.EndDate Then

                            lsRequestID = Contract.Host.MarketData.RequestMarketTradeVolumeData(loRelation.ExchangeID,
                                                                                          loRelation.ContractID,
                                                                                          mdtTradeDate)

                            If lsRequestID = String.Empty Then
                                menStatus = ChartDataRequestStatus.Failed
                                Exit Sub
                            End If
                            'Keep track of this pending request
                            moPendingChartDataRequests.Add(lsRequestID, lsRequestID)
                        End If
                    End If
                Next

                'Now we will process our response queue, waiting for each request to respond
                While menStatus = ChartDataRequestStatus.NotComplete

                    Dim lbMonitorPulseReceived As Boolean
                    ' Returns True when a pulse from MarketData_ContractDataResponse woke the
                    ' worker, and False after MaxQueueWaitTime with no pulse. Either way the lock
                    ' is held again on return.
                    lbMonitorPulseReceived = Monitor.Wait(moQueueLock, MaxQueueWaitTime)

                    If Not lbMonitorPulseReceived Then

                        ' A timeout with an empty queue fails the request only if answers are
                        ' still owed. With nothing pending, the loop ends and the status check
                        ' after it decides the result.
                        If moResponseQueue.Count = 0 Then

                            If moPendingChartDataRequests.Count > 0 Then

                                ' Still some requests pending, so, fail the active market request.

                                Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), {0}, Request TIMEOUT.",
                                                   mRequestDescr)

                                menStatus = ChartDataRequestStatus.Failed

                                Exit Sub

                            Else
                                Exit While

                            End If
                        End If

                    End If

                    'One or more responses to process
                    While (moResponseQueue.Count > 0)

                        'Process each message
                        Dim loMsg As MsgChartContractData = CType(moResponseQueue.Dequeue, MsgChartContractData)
                        ' Any response that ProcessMessage rejects fails the whole request,
                        ' including one with the wrong trade date or a status other than Complete.
                        ' The rest of the queue is then left unprocessed.
                        If Not ProcessMessage(loMsg) Then
                            menStatus = ChartDataRequestStatus.Failed
                            Exit While
                        End If

                    End While

                    ' Example: the contract plus one relation gives two pending IDs. The first
                    ' response drops the count to 1 and the loop waits again; the second drops it
                    ' to 0 and the request becomes Complete.
                    If menStatus = ChartDataRequestStatus.NotComplete AndAlso moPendingChartDataRequests.Count = 0 Then

                        ' Not waiting for any more messages, so, the request
                        ' is complete.

                        menStatus = ChartDataRequestStatus.Complete

                        Exit While

                    End If

                End While

                ' Handles leaving the loop through the timeout branch with nothing pending, so
                ' that exit ends as Failed rather than NotComplete.
                If menStatus = ChartDataRequestStatus.NotComplete Then
                    menStatus = ChartDataRequestStatus.Failed
                End If

            End SyncLock

            'Add to this service's chart data disk cache?
            If (menStatus = ChartDataRequestStatus.Complete) _
                AndAlso (mbChartDataCacheEnabled) Then
                ' Yup, add data to chart data disk cache.

                Dim loCacheManager As ChartDataCacheManager = New ChartDataCacheManager(msChartDataCacheFilename,
                                            ChartDataCacheManager.CacheMode.Enabled)

                'Add active market in case active series was not used
                loCacheManager.CacheActiveMarketData(
                    New ChartDataCacheManager.ActiveMarket() {New ChartDataCacheManager.ActiveMarket(mdtTradeDate,
                                                                                                     moContract,
                                                                                                     mActiveMarketID,
                                                                                                     -1)})

            End If


        Catch ex As Exception
            ' Errors are logged and not rethrown. The status keeps whatever value it had, which
            ' can still be NotComplete if the exception came before a final status was set.
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessRequest(), {0}, Error during processing: {1}",
                               mRequestDescr, ex.ToString)


        Finally

            ' Runs on every exit from the Try, including the Exit Sub statements, so this object
            ' stops receiving responses before listeners are told the request ended.
            RemoveHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse

            miProcessTimeMS = lswDuration.StopMilliseconds
            Tracing.InfoTrace("ActiveMarketRequest.ProcessRequest(), {0}, Request completed. Status: {1}, Process Time: {2:N0}ms",
                              mRequestDescr, menStatus, miProcessTimeMS)
            RaiseEvent ChartDataComplete(Me)
        End Try

    End Sub

    ''' <summary>
    ''' Handles one response and returns False if the request must fail. The ID is removed from the
    ''' pending table first, so a failed or rejected response still counts as answered. Only the
    ''' Failed and NoPermission statuses set menStatus here; for other rejections the caller sets
    ''' Failed.
    ''' </summary>
    Private Function ProcessMessage(ByVal poMsg As MsgChartContractData) As Boolean

        If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
            moPendingChartDataRequests.Remove(poMsg.RequestID)
        End If

        If poMsg.Status = ChartRequestStatus.Failed Then
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed.",
                               mRequestDescr, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed

            Return False
        End If

        If poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.",
                               mRequestDescr, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."

            Return False
        End If

        If poMsg.Status <> ChartRequestStatus.Complete Then
            Tracing.ErrorTrace("ActiveMarketRequest.ProcessContractDataMessage(), {0}, Contract data failure received for TradeDate: {1:MM/dd/yyyy}",
                               mRequestDescr, poMsg.TradeDate)
            Return False
        End If

        Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), {0}, Contract data received for TradeDate: {1:MM/dd/yyyy}",
                          mRequestDescr, poMsg.TradeDate)

        ' Exact DateTime comparison against the midnight value, so a response date that carries a
        ' time part is also rejected.
        If mdtTradeDate <> poMsg.TradeDate Then

            ' wrong trade date, so, skip.

            Tracing.InfoTrace("ActiveMarketRequest.ProcessContractDataMessage(), {0}, Recieved contract data response for the wrong trade date. TradeDate Requested: {1:MM/dd/yyyy}, TradeDate Recieved: {2:MM/dd/yyyy}",
                              mRequestDescr, mdtTradeDate, poMsg.TradeDate)
            Return False

        End If

        ' Keeps the known market with the largest positive TTV across all responses. Example: A
        ' 500, B 800, C 800, D 900 not in moMarkets gives B, because D is unknown and C does not
        ' strictly beat B's 800.
        For Each loMsgMkt As MsgChartContractData.MarketData In poMsg.Markets
            If loMsgMkt.TTV > 0 AndAlso (mActiveMarketTTV = 0 OrElse
                                         loMsgMkt.TTV > mActiveMarketTTV) AndAlso
               moMarkets.Contains(loMsgMkt.MarketID) Then

                'Track the current Active Outright
                mActiveMarketID = loMsgMkt.MarketID
                mActiveMarketTTV = loMsgMkt.TTV
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs under moQueueLock, either from the constructor or from the list's own event. It
    ''' detaches itself so it runs once per subscription, copies markets into moMarkets and wakes
    ''' ProcessRequest's first wait so it can recheck completeness.
    ''' </summary>
    Private Sub OutrightMarkets_MarketListComplete(ByVal poMarketList As MarketList)
        SyncLock moQueueLock
            Tracing.InfoTrace("ActiveMarketRequest.OutrightMarkets_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded.",
                              poMarketList.ExchangeID,
                              poMarketList.ContractID,
                              poMarketList.Count)
            RemoveHandler poMarketList.MarketListComplete, AddressOf OutrightMarkets_MarketListComplete
            Dim loMarket As Market
            ' Reads moContract.OutrightMarkets rather than poMarketList, so the contract's current
            ' list is what gets copied.
            For Each loMarket In moContract.OutrightMarkets
                moMarkets.Item(loMarket.MarketID) = loMarket

            Next
            Monitor.PulseAll(moQueueLock)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Follows the same pattern as OutrightMarkets_MarketListComplete, and also pulls markets from
    ''' the related contracts returned by GetChartDataRelations, so responses for those contracts
    ''' can name a market known here.
    ''' </summary>
    Private Sub ExpiredOutrightMarkets_MarketListComplete(ByVal poMarketList As MarketList)
        SyncLock moQueueLock
            Tracing.InfoTrace("ActiveMarketRequest.ExpiredOutrightMarkets_MarketListComplete(), Markets recieved for Exchg: {0}, Contract: {1}. {2} market loaded.",
                              poMarketList.ExchangeID,
                              poMarketList.ContractID,
                              poMarketList.Count)
            RemoveHandler poMarketList.MarketListComplete, AddressOf ExpiredOutrightMarkets_MarketListComplete

            'If the Contract has been replaced for the specified ContractType, then this event maybe
            'be received after its replacement. Ensure the Markets events are triggered from
            'the current Contracts in the Relations.
            Dim loMarket As Market

            For Each loMarket In moContract.ExpiredOutrightMarkets
                moMarkets.Item(loMarket.MarketID) = loMarket
            Next

            Dim loRelation As ContractRelation

            For Each loRelation In moContract.Relations.GetChartDataRelations()

                Dim loRelContract As Contract = moContract.Host.MarketData.GetContract(loRelation.ExchangeID, loRelation.ContractID)

                ' Relations whose contract the host cannot find are skipped. Outright markets are
                ' added only while the relation's EndDate has not passed the host's remote time;
                ' expired outright markets are added either way.
                If loRelContract IsNot Nothing Then
                    'In case the contract has inactivate (expire) since starting this active market request

                    If loRelation.EndDate >= moContract.Host.RemoteTime() Then

                        'The Markets will already be complete since we are listing to the Contract's Market list, so
                        'no need to handle the event.
                        For Each loMarket In loRelContract.OutrightMarkets
                            moMarkets.Item(loMarket.MarketID) = loMarket
                        Next

                    End If

                    'Also add Expired Markets for this updated Contract
                    For Each loMarket In loRelContract.ExpiredOutrightMarkets
                        moMarkets.Item(loMarket.MarketID) = loMarket
                    Next

                End If
            Next
            Monitor.PulseAll(moQueueLock)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The event may carry responses for other requests that use the same MarketData object. Only
    ''' IDs still pending here are queued, so late or repeated answers to an ID already handled are
    ''' dropped. PulseAll wakes ProcessRequest's response loop.
    ''' </summary>
    Private Sub MarketData_ContractDataResponse(ByVal poMsg As DALLEDEX.Messages.MsgChartContractData)
        SyncLock moQueueLock
            If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
                moResponseQueue.Enqueue(poMsg)
                Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock
    End Sub

End Class
