''' <summary>
''' Fetches per-market TTV values for one contract and one trade day. It sends a single request
''' through the contract host's market data layer, then blocks the calling thread until the reply
''' arrives, fails, or goes quiet for too long. ProcessRequest subscribes to ContractDataResponse,
''' sends the request, records the returned ID and waits on moQueueLock.
''' MarketData_ContractDataResponse runs on whatever thread raises the event, queues matching
''' replies and pulses the waiter, which drains them through ProcessMessage to fill Data.
''' ProcessRequest works once per instance, and ChartDataComplete fires at the end whatever the
''' outcome, after Status, StatusMessage and TotalProcessTime are set.
''' </summary>
Public Class ChartDataMarketVolumeRequest
    ''' <summary>
    ''' Limits each single wait for a pulse, not the whole request: every reply restarts the 30000
    ''' ms window, so a request times out only after 30 seconds with no reply at all.
    ''' </summary>
    Private ReadOnly MaxQueueWaitTime As Integer = 30000 'ms  

    ''' <summary>
    ''' One result entry: a market ID paired with its TTV value, copied from a MarketData element of
    ''' the server reply; the Friend constructor means only this assembly builds them.
    ''' </summary>
    Public Class MarketTTV
        Public ReadOnly MarketID As String
        Public ReadOnly TTV As Integer

        Friend Sub New(ByVal psMarketId As String, ByVal piTTv As Integer)
            Me.MarketID = psMarketId
            Me.TTV = piTTv
        End Sub
    End Class


#Region "Member Variables"
    Private ReadOnly msRequestID As String
    Private ReadOnly moContract As Contract
    Private ReadOnly mdtTradeDate As Date
    ''' <summary>
    ''' Moves Pending to Processing to Complete or Failed; only ProcessRequest and ProcessMessage
    ''' change it, and the Pending check there makes the request single-use.
    ''' </summary>
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    ''' <summary>
    ''' Stays empty on success; ProcessMessage may set a specific text ("No Permission.") which the
    ''' generic fallbacks in ProcessRequest do not overwrite.
    ''' </summary>
    Private msFailMessage As String = String.Empty
    ''' <summary>
    ''' Elapsed milliseconds from the PerformanceTimer, set in the Finally block so it is filled on
    ''' success, failure and exception alike.
    ''' </summary>
    Private miProcessTimeMS As Decimal = 0

    ''' <summary>
    ''' Request IDs returned by the market data layer that still await a reply, stored as both key
    ''' and value; the event handler uses it to drop replies for other requests, and an empty table
    ''' marks completion.
    ''' </summary>
    Private moPendingChartDataRequests As New Hashtable
    ''' <summary>
    ''' Hands replies from the event thread to the waiting ProcessRequest thread; it and the table
    ''' above are touched only while holding moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue
    ''' <summary>
    ''' Serves both as the mutual-exclusion lock and as the Monitor wait/pulse object between the
    ''' two threads.
    ''' </summary>
    Private ReadOnly moQueueLock As New Object
#End Region

#Region "Constructor"
    Friend Sub New(poContract As Contract, ByVal pdtTradeDate As Date)
        msRequestID = Guid.NewGuid.ToString
        moContract = poContract
        ' Keeps only the date part, so 3:45 PM on a given day becomes midnight; ProcessMessage
        ' compares reply dates to this value with exact equality.
        mdtTradeDate = New Date(pdtTradeDate.Year, pdtTradeDate.Month, pdtTradeDate.Day, 0, 0, 0)
    End Sub

    Friend Sub New(poContract As Contract, ByVal pdtTradeDate As Date, ByVal poCallback As ChartDataCompleteEventHandler)
        Me.New(poContract, pdtTradeDate)
        ' The callback is registered before ProcessRequest can run, so it cannot miss the single
        ' ChartDataComplete raise.
        AddHandler ChartDataComplete, poCallback
    End Sub
#End Region

#Region "Public Interface"
    ''' <summary>
    ''' Raised once, from the Finally block of ProcessRequest on the processing thread, for success,
    ''' failure, timeout and exception; not raised when a repeated call is rejected.
    ''' </summary>
    Public Event ChartDataComplete(ByVal poRequest As ChartDataMarketVolumeRequest)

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


    Public ReadOnly Property TradeDate As Date
        Get
            Return mdtTradeDate
        End Get
    End Property

    Public ReadOnly Property TotalProcessTime() As Decimal
        Get
            Return miProcessTimeMS
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until a successful reply; each successful ProcessMessage replaces the whole
    ''' array rather than appending.
    ''' </summary>
    Private marrData() As MarketTTV
    Public ReadOnly Property Data() As MarketTTV()
        Get
            Return marrData
        End Get
    End Property
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Matches the one-state-argument callback shape such as a thread pool work item; the state is
    ''' ignored.
    ''' </summary>
    Friend Sub ProcessRequest(ByVal poState As Object)
        ProcessRequest()
    End Sub

    Friend Sub ProcessRequest()
        ' A second call leaves the first outcome untouched and returns before the Try, so no event
        ' is raised and no handler is attached.
        If menStatus <> ChartDataRequestStatus.Pending Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, ProcessRequest() must only be called one time for the life of the request. Status: {1}", _
                               msRequestID, menStatus)
            Exit Sub
        End If
        Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Processing request, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", _
                          msRequestID, moContract.ContractID, mdtTradeDate)
        menStatus = ChartDataRequestStatus.Processing
        Dim lotimer As New PerformanceTimer(True)

        'Add the event handler.
        AddHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
        Try
            ' The lock is held while sending and recording the ID; a reply raised on another
            ' thread blocks in MarketData_ContractDataResponse until Monitor.Wait releases the
            ' lock, by which time its ID is in the pending table.
            SyncLock moQueueLock
                Dim lsRequestID As String = moContract.Host.MarketData.RequestMarketTradeVolumeData(moContract.ExchangeID, moContract.ContractID, mdtTradeDate)
                ' An empty ID means nothing was sent; Exit Sub still runs the Finally block, so
                ' the handler is removed and ChartDataComplete fires with Failed.
                If lsRequestID = String.Empty Then 'Something went wrong.
                    menStatus = ChartDataRequestStatus.Failed
                    msFailMessage = "Failed to send request to server."
                    Exit Sub
                End If
                moPendingChartDataRequests.Add(lsRequestID, lsRequestID)
                While menStatus = ChartDataRequestStatus.Processing
                    If Not menStatus = ChartDataRequestStatus.Processing Then Exit While
                    Dim lbPulsed As Boolean
                    ' Wait releases moQueueLock so the event handler can enqueue, and reacquires
                    ' it before returning; True means a pulse arrived, False means the window
                    ' passed.
                    lbPulsed = Threading.Monitor.Wait(moQueueLock, MaxQueueWaitTime)
                    If Not lbPulsed Then 'Timeout waiting to be pulsed 
                        ' On a timeout with replies already queued, the code falls through and
                        ' processes them instead of failing.
                        If moResponseQueue.Count = 0 Then  'Still nothing to process
                            If moPendingChartDataRequests.Count > 0 Then
                                Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Request TIMEOUT.", msRequestID)
                                menStatus = ChartDataRequestStatus.Failed
                                msFailMessage = "Request timed out waiting for a response from the server."
                                Exit Sub
                            Else
                                ' A timeout with nothing queued and nothing pending leaves the
                                ' loop still Processing, which the check after the loop turns into
                                ' Failed.
                                Exit While
                            End If
                        End If
                    End If
                    ' All queued replies are drained in one pass. The first failing reply ends
                    ' the request as Failed.
                    While moResponseQueue.Count > 0
                        ' Only MsgChartContractData objects are enqueued, by the event handler, so
                        ' the cast holds.
                        Dim loMsg As DALLEDEX.Messages.MsgChartContractData = DirectCast(moResponseQueue.Dequeue, DALLEDEX.Messages.MsgChartContractData)
                        If Not ProcessMessage(loMsg) Then
                            menStatus = ChartDataRequestStatus.Failed
                            If String.IsNullOrEmpty(msFailMessage) Then msFailMessage = "Request failed at the server."
                            Exit Sub
                        End If
                    End While
                    ' Only one ID is sent, so the first accepted reply empties the table and
                    ' completes the request.
                    If moPendingChartDataRequests.Count = 0 Then
                        menStatus = ChartDataRequestStatus.Complete
                        Exit While
                    End If
                End While
                ' Only the timeout exit reaches here still Processing; Complete passes through
                ' unchanged.
                If menStatus = ChartDataRequestStatus.Processing Then
                    menStatus = ChartDataRequestStatus.Failed
                    If String.IsNullOrEmpty(msFailMessage) Then msFailMessage = "Request failed."
                End If
            End SyncLock
        Catch ex As Exception
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessRequest(), {0}, Error during processing: {1}", _
                              msRequestID, ex)
            ' Any exception inside the lock, including from the send call or a reply's contents,
            ' ends as Failed with the generic message, replacing any specific one.
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "Request failed."
        Finally
            'Remove the event handler.
            RemoveHandler moContract.Host.MarketData.ContractDataResponse, AddressOf MarketData_ContractDataResponse
            ' Handler removal above and this timing run on every exit after the Pending check,
            ' including the early Exit Sub statements inside the lock.
            miProcessTimeMS = lotimer.StopMilliseconds
            Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessRequest(, {0}), Process Time: {1:N0}ms, Trade Date: {2:MM/dd/yyyy}, ContractID: {3}", _
                                msRequestID, miProcessTimeMS, mdtTradeDate, moContract.ContractID)
            ' Raised after all state is final, so handlers can read Status, StatusMessage, Data
            ' and TotalProcessTime directly.
            RaiseEvent ChartDataComplete(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only for a Success reply with the requested trade date; any False makes
    ''' ProcessRequest mark the request Failed. The reply's ID is removed first, so even a rejected
    ''' reply counts as answered.
    ''' </summary>
    Private Function ProcessMessage(ByVal poMsg As DALLEDEX.Messages.MsgChartContractData) As Boolean
        If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then moPendingChartDataRequests.Remove(poMsg.RequestID)
        If poMsg.Status = ChartRequestStatus.RequestFailed Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed.", _
                               msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            Return False
        End If
        If poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", _
                               msRequestID, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."
            Return False
        End If
        ' Other non-success statuses, like RequestFailed above, set no message, leaving
        ' ProcessRequest to supply "Request failed at the server."
        If poMsg.Status <> ChartRequestStatus.Success Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data request failed, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", _
                               msRequestID, moContract.ContractID, poMsg.TradeDate)
            Return False
        End If
        Tracing.InfoTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Contract data received, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}", _
                          msRequestID, moContract.ContractID, poMsg.TradeDate)
        ' A reply whose TradeDate carries a time of day does not equal the midnight value built in
        ' the constructor and is rejected.
        If mdtTradeDate <> poMsg.TradeDate Then
            Tracing.ErrorTrace("ChartDataMarketVolumeRequest.ProcessMessage(), {0}, Recieved contract data response for the wrong trade date. TradeDate Requested: {1:MM/dd/yyyy}, TradeDate Recieved: {2:MM/dd/yyyy}", _
                                 msRequestID, mdtTradeDate, poMsg.TradeDate)
            Return False
        End If

        ' Builds a fresh list in the reply's market order; an empty Markets collection yields an
        ' empty array rather than Nothing.
        Dim llst As New List(Of MarketTTV)
        For Each loMark As DALLEDEX.Messages.MsgChartContractData.MarketData In poMsg.Markets
            llst.Add(New MarketTTV(loMark.MarketID, loMark.TTV))
        Next
        marrData = llst.ToArray

        Return True
    End Function

    ''' <summary>
    ''' Runs on the thread raising ContractDataResponse; replies whose ID is not pending here are
    ''' dropped without being queued.
    ''' </summary>
    Private Sub MarketData_ContractDataResponse(poMsg As DALLEDEX.Messages.MsgChartContractData)
        SyncLock moQueueLock
            If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
                moResponseQueue.Enqueue(poMsg)
                ' Wakes the thread blocked in Monitor.Wait, which resumes once this SyncLock
                ' exits.
                Threading.Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock
    End Sub
#End Region

End Class
