' Runs one consolidated chart request for a single contract and trade day against the host's
' market data service, blocking the calling thread until the answer arrives, fails or times out.
' ProcessRequest subscribes to the response event, asks the server for data, records the returned
' server ID as pending, and waits on moQueueLock. The event handler queues matching messages and
' pulses that lock. ProcessMessage handles each dequeued message: it clears the message's pending
' ID and builds the result. Once ProcessRequest has attached its handler, every outcome ends in
' its Finally block, which removes the handler, stores the elapsed time and raises
' ChartDataComplete once.
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Permissions
Imports DALLEDEX.Messages

Public Class ConsolidatedChartDataRequest
    Implements IChartDataRequest

#Region "Members"
    ''' <summary>
    ''' Upper bound in milliseconds on each single Monitor.Wait, copied into MaxQueueWaitTime by the
    ''' constructor. Any pulse starts a fresh wait, so a request that keeps receiving messages 20
    ''' seconds apart never times out, while 30 seconds of silence does.
    ''' </summary>
    Private Const MAX_QUEUE_WAIT_TIME As Integer = 30000 '30 seconds
    Private ReadOnly MaxQueueWaitTime As Integer
    Private ReadOnly moContract As Contract
    Private ReadOnly mdtTradeDate As DateTime
    ''' <summary>
    ''' Client-side GUID whose first eight characters, upper-cased, start the log tag in
    ''' mRequestDescr. It is not the ID the server returns; that one lives in
    ''' moPendingChartDataRequests.
    ''' </summary>
    Private msRequestID As String
    Private mRequestDescr As String
    Private menRequestingApplication As ChartDataRequestApplication
    ''' <summary>
    ''' The processing loop runs only while this stays Pending. Every path through the Try block
    ''' leaves it Completed or Failed, either directly or through the checks after the loop and in
    ''' the Catch.
    ''' </summary>
    Private menStatus As ChartDataRequestStatus = ChartDataRequestStatus.Pending
    ''' <summary>
    ''' Set only in the NoPermission case, so StatusMessage stays empty for timeouts, server
    ''' failures and date mismatches.
    ''' </summary>
    Private msFailMessage As String = String.Empty
    ''' <summary>
    ''' Assigned in the Finally block from the performance timer, so it reads 0 until ProcessRequest
    ''' has ended.
    ''' </summary>
    Private miProcessTimeMS As Decimal = 0
    ''' <summary>
    ''' Keys are server request IDs, and each value repeats its key. An entry is added after the
    ''' server call and removed when ProcessMessage sees its response, so an empty table means every
    ''' expected answer has arrived.
    ''' </summary>
    Private moPendingChartDataRequests As New Hashtable
    ''' <summary>
    ''' Filled by the response handler and drained by ProcessRequest; both sides touch it only while
    ''' holding moQueueLock.
    ''' </summary>
    Private moResponseQueue As New Queue(Of MsgChartConsolidatedData)
    ''' <summary>
    ''' Guards the queue and the pending table, and is also the Monitor object that ProcessRequest
    ''' waits on and the handler pulses.
    ''' </summary>
    Private ReadOnly moQueueLock As New Object
    ''' <summary>
    ''' Stays Nothing until a successful message for the requested trade date is accepted, so Data
    ''' returns Nothing for failed or unfinished requests.
    ''' </summary>
    Private moConsolidatedChartData As ConsolidatedChartData = Nothing

    Friend Sub New( _
    ByVal poContract As Contract, _
    ByVal pdtTradeDate As DateTime, _
    ByVal penRequestingApplication As ChartDataRequestApplication)
        MyBase.New()
        msRequestID = System.Guid.NewGuid.ToString()
        ' Log tag made of the GUID prefix, exchange ID, contract ID and trade date; it appears in
        ' every trace line of this request.
        mRequestDescr = String.Format("[{0} {1}-{2} {3:MM/dd/yyyy}]", _
        msRequestID.Substring(0, 8).ToUpper, _
        poContract.ExchangeID, _
        poContract.ContractID, _
        pdtTradeDate)
        Tracing.InfoTrace("ConsolidatedChartDataRequest.New(), {0}, New ConsolidatedChartDataRequest", mRequestDescr)
        moContract = poContract
        ' Drops the time of day, so an afternoon value asks for that day at midnight.
        ' ProcessMessage compares this exact value with each message's TradeDate, so the server's
        ' date must also carry no time part to match.
        mdtTradeDate = New Date(pdtTradeDate.Year, pdtTradeDate.Month, pdtTradeDate.Day, 0, 0, 0)
        menRequestingApplication = penRequestingApplication
        Me.MaxQueueWaitTime = MAX_QUEUE_WAIT_TIME
    End Sub

    Friend Sub New( _
    ByVal poContract As Contract, _
    ByVal pdtTradeDate As DateTime, _
    ByVal penRequestingApplication As ChartDataRequestApplication, _
    ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler)
        Me.New(poContract, pdtTradeDate, penRequestingApplication)

        ' Subscribed before ProcessRequest can run, so the callback receives the single
        ' ChartDataComplete raised in its Finally block.
        AddHandler Me.ChartDataComplete, poCallback
    End Sub


    Public Event ChartDataComplete As IChartDataRequest.ChartDataCompleteEventHandler Implements IChartDataRequest.ChartDataComplete

#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the status of this request.
    ''' </summary>
    Public ReadOnly Property Status() As ChartDataRequestStatus Implements IChartDataRequest.Status
        Get
            Return menStatus
        End Get
    End Property

    ''' <summary>Gets the <see cref="Contract">Contract</see> under studies.
    ''' </summary>
    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    ''' <summary>Gets the ID of the request.</summary>
    Public ReadOnly Property RequestID() As String Implements IChartDataRequest.RequestID
        Get
            Return msRequestID
        End Get
    End Property

    ''' <summary>Gets a message with the reason for the failure, if status = <see cref="ChartDataRequestStatus.Failed">Failed</see>.</summary>
    Public ReadOnly Property StatusMessage() As String Implements IChartDataRequest.StatusMessage
        Get
            Return msFailMessage
        End Get
    End Property

#Region "Needs Review"
    ''' <summary>Gets the TradeDate of the request.
    ''' <para>***The Run.TradeDate (Settlement Date) is not known until all the data has been received from the server.</para>
    ''' </summary>
    Public ReadOnly Property TradeDate() As DateTime
        Get
            Return mdtTradeDate
        End Get
    End Property

    Public ReadOnly Property Data() As MarketChartData Implements IChartDataRequest.Data
        Get
            ' Nothing until ProcessMessage accepts a successful message for the requested date.
            Return moConsolidatedChartData
        End Get
    End Property
#End Region

#End Region

#Region "Methods"
    ''' <summary>
    ''' Receives every consolidated data reply the host reports, including replies to other
    ''' requests; only messages whose RequestID is pending here are queued. PulseAll wakes
    ''' ProcessRequest, which regains the lock once this handler leaves its SyncLock.
    ''' </summary>
    Private Sub MarketData_ConsolidatedChartDataResponse(ByVal poMsg As Messages.MsgChartConsolidatedData)
        SyncLock moQueueLock
            If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
                moResponseQueue.Enqueue(poMsg)
                Monitor.PulseAll(moQueueLock)
            End If
        End SyncLock
    End Sub
    Public ReadOnly Property TotalProcessTime() As Decimal Implements IChartDataRequest.TotalProcessTime
        Get
            Return miProcessTimeMS
        End Get
    End Property
    Public ReadOnly Property TradeDatesProcessed() As DateRange Implements IChartDataRequest.TradeDatesProcessed
        Get
            If menStatus = ChartDataRequestStatus.Completed AndAlso moConsolidatedChartData IsNot Nothing Then
                ' Uses the trade date from the server message. For an accepted message it equals
                ' the requested date, because ProcessMessage rejects a mismatch.
                Return New DateRange(moConsolidatedChartData.Message.TradeDate, moConsolidatedChartData.Message.TradeDate)
            Else
                Return DateRange.Empty
            End If
        End Get
    End Property

    Public ReadOnly Property TradeDatesRequested() As DateRange Implements IChartDataRequest.TradeDatesRequested
        Get
            ' A one-day range, with start equal to end, at the midnight value set by the
            ' constructor.
            Return New DateRange(mdtTradeDate, mdtTradeDate)
        End Get
    End Property
    Public ReadOnly Property TradeDaysProcessed() As Integer Implements IChartDataRequest.TradeDaysProcessed
        Get
            If menStatus = ChartDataRequestStatus.Completed AndAlso moConsolidatedChartData IsNot Nothing Then
                ' A completed request covers exactly one trade day.
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Thread processing endpoint for Request.
    ''' </summary>
    ''' <param name="state">Not used in this application thread should
    ''' always be nothing.</param>
    Friend Sub ProcessRequest(ByVal [state] As Object)
        ' The Object parameter lets the other overload serve as a WaitCallback or
        ' ParameterizedThreadStart target; the state is ignored.
        ProcessRequest()
    End Sub

    Friend Sub ProcessRequest()
        Dim oPerformanceTimer As New PerformanceTimer(True)
        Tracing.InfoTrace("ConsolidatedChartDataRequest.ProcessRequest(), {0}, Processing with request.", mRequestDescr)
        ' Subscribed before the server call so that no response is missed. The Finally block
        ' removes it on every exit that follows this line.
        AddHandler moContract.Host.MarketData.ConsolidatedChartDataResponse, AddressOf MarketData_ConsolidatedChartDataResponse
        Try
            ' Register this request with its charts
            SyncLock moQueueLock
                ' Register this request with the chart data request cache for the contract
                Dim sServerRequestID As String = Me.Contract.Host.MarketData.RequestConsolidatedChartData(Me.Contract.ExchangeID, Me.Contract.ContractID, mdtTradeDate, menRequestingApplication)
                ' An empty server ID means the server did not accept the request. Exit Sub still
                ' passes through Finally, which raises the completion event with status Failed.
                If sServerRequestID = String.Empty Then
                    menStatus = ChartDataRequestStatus.Failed
                    Exit Sub
                Else
                    moPendingChartDataRequests.Add(sServerRequestID, sServerRequestID)
                End If

                ' Loop until the status is complete or failed or a thread error occurs
                While menStatus = ChartDataRequestStatus.Pending
                    ' Pending is the only branch, so each pass waits, drains the queue and then
                    ' checks for completion.
                    Select Case menStatus
                        Case ChartDataRequestStatus.Pending
                            ' Wait releases moQueueLock while blocked and takes it back before
                            ' returning. It returns True when pulsed and False when
                            ' MaxQueueWaitTime passes without a pulse.
                            Dim bTimout As Boolean = Monitor.Wait(moQueueLock, MaxQueueWaitTime)
                            If Not bTimout Then
                                ' After a timeout, messages already queued are still processed.
                                ' The request fails here only when nothing is queued and an answer
                                ' is still outstanding.
                                If moResponseQueue.Count = 0 Then
                                    If moPendingChartDataRequests.Count > 0 Then
                                        ' TimeOut!
                                        Tracing.ErrorTrace("ConsolidatedChartDataRequest.ProcessRequest(), {0}, Request TIMEOUT.", mRequestDescr)
                                        menStatus = ChartDataRequestStatus.Failed
                                        Exit Sub
                                    Else
                                        ' Timed out with nothing queued and nothing pending.
                                        ' Leaving the loop keeps status Pending, which the check
                                        ' after the loop turns into Failed.
                                        Exit While
                                    End If
                                End If
                            End If

                            ' Drains every queued message before the completion check. The first
                            ' message ProcessMessage rejects ends the request as Failed, and any
                            ' messages still queued are dropped.
                            While moResponseQueue.Count > 0
                                Dim oMsg As MsgChartConsolidatedData = moResponseQueue.Dequeue
                                ' Process Messages
                                If Not ProcessMessage(oMsg) Then
                                    menStatus = ChartDataRequestStatus.Failed
                                    Exit Sub
                                End If
                            End While
                            ' Success needs an empty pending table; with one server request, that
                            ' means its answer was accepted.
                            If moPendingChartDataRequests.Count = 0 Then
                                menStatus = ChartDataRequestStatus.Completed
                                Exit While
                            End If
                    End Select
                End While
                If menStatus = ChartDataRequestStatus.Pending Then
                    menStatus = ChartDataRequestStatus.Failed
                End If
            End SyncLock
        Catch ex As Exception
            ' The exception is traced and not rethrown. A Pending status becomes Failed, and
            ' Finally still raises the event.
            Tracing.ErrorTrace("ConsolidatedChartDataRequest.ProcessRequest(), {0}, Error during processing: {1}", mRequestDescr, ex.ToString())
            ' A Completed or Failed status set before the exception is kept.
            If menStatus = ChartDataRequestStatus.Pending Then
                menStatus = ChartDataRequestStatus.Failed
            End If
        Finally
            ' Detached before the event is raised, so no further messages are queued for a
            ' finished request.
            RemoveHandler moContract.Host.MarketData.ConsolidatedChartDataResponse, AddressOf MarketData_ConsolidatedChartDataResponse
            miProcessTimeMS = oPerformanceTimer.StopMilliseconds
            Tracing.InfoTrace("ConsolidatedChartDataRequest.ProcessRequest(), {0}, Request completed. Status: {1}, Process Time: {2:N0}ms", mRequestDescr, menStatus, miProcessTimeMS)
            ' Raised on the thread that ran ProcessRequest, after the SyncLock has been released.
            RaiseEvent ChartDataComplete(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Will be called when a message of this type is received.
    ''' </summary>
    ''' <param name="poMsg">A message of this type.</param>
    ''' <returns>Return False to raise the Complete event initially set 
    ''' the state of the request as <b>Failed</b>.</returns>
    Private Function ProcessMessage(ByVal poMsg As Messages.MsgChartConsolidatedData) As Boolean
        ' The ID is removed whatever the message's status, so a failed answer also clears its
        ' pending entry.
        If moPendingChartDataRequests.ContainsKey(poMsg.RequestID) Then
            moPendingChartDataRequests.Remove(poMsg.RequestID)
        End If
        If poMsg.Status = ChartRequestStatus.Failed Then
            Tracing.ErrorTrace("ConsolidatedChartDataRequest.ProcessMessage(), {0}, Contract data request {1} failed.", mRequestDescr, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            Return False
        ElseIf poMsg.Status = ChartRequestStatus.NoPermission Then
            Tracing.ErrorTrace("ConsolidatedChartDataRequest.ProcessMessage(), {0}, Contract data request {1} failed - No Permission.", mRequestDescr, poMsg.RequestID)
            menStatus = ChartDataRequestStatus.Failed
            msFailMessage = "No Permission."
            Return False
        Else
            Select Case poMsg.Status
                ' Any other non-Success status returns False without setting menStatus or a
                ' message; ProcessRequest then marks the request Failed.
                Case Is <> ChartRequestStatus.Success
                    Tracing.ErrorTrace("ConsolidatedChartDataRequest.ProcessContractDataMessage(), {0}, Contract data failure received for TradeDate: {1:MM/dd/yyyy}", mRequestDescr, poMsg.TradeDate)
                    Return False
                Case Else
                    Tracing.InfoTrace("ConsolidatedChartDataRequest.ProcessContractDataMessage(), {0}, Contract data received for TradeDate: {1:MM/dd/yyyy}", mRequestDescr, poMsg.TradeDate)
                    ' Exact DateTime comparison, so a message date that differs only in its time
                    ' part is still rejected.
                    If DateTime.Compare(mdtTradeDate, poMsg.TradeDate) <> 0 Then
                        Tracing.InfoTrace("ConsolidatedChartDataRequest.ProcessContractDataMessage(), {0}, Recieved contract data response for the wrong trade date. TradeDate Requested: {1:MM/dd/yyyy}, TradeDate Recieved: {2:MM/dd/yyyy}", mRequestDescr, mdtTradeDate, poMsg.TradeDate)
                        Return False
                    Else
                        ' Built with the host's TradeSummary setting; a later successful message
                        ' would replace this result.
                        moConsolidatedChartData = New ConsolidatedChartData(poMsg, moContract.Host.Settings.TradeSummary)
                    End If
            End Select
        End If

        Return True
    End Function
#End Region

    Public Function GetMarket(ByVal psMarketID As String) As Market Implements IChartDataRequest.GetMarket
        ' Looks the ID up in the contract's Markets collection; behaviour for an unknown ID is
        ' whatever that collection's indexer does.
        Return moContract.Markets(psMarketID)
    End Function

    ''' <summary>
    ''' Gets the market associated with this request.  Will be nothing if market not applicable.
    ''' </summary>
    Public ReadOnly Property Market() As Market Implements IChartDataRequest.Market
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets requested data type.  Will be ChartDataType.None if data type
    ''' is not applicable.
    ''' </summary>
    Public ReadOnly Property RequestedDataType() As ChartDataType Implements IChartDataRequest.RequestedDataType
        Get
            Return ChartDataType.None
        End Get
    End Property

    Public ReadOnly Property RequestedEndTime() As DateTime Implements IChartDataRequest.RequestedEndTime
        Get
            ' Nothing in a DateTime property yields DateTime.MinValue, not a null reference; the
            ' same holds for RequestedStartTime.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RequestedStartTime() As DateTime Implements IChartDataRequest.RequestedStartTime
        Get
            Return Nothing
        End Get
    End Property
End Class
