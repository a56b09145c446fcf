' Keeps a SignalR hub connection to the account data endpoint open. It sends queued outbound
' messages to the hub and passes decoded inbound messages to subscribers. Connect starts a
' background loop (OnConnectionThread) that builds the connection through EstablishConnection
' whenever none exists and polls the hub's "isReady". When the hub is ready, the loop drains
' moPendingMessages through DoSendMessage. Inbound payloads reach ParseMessage through the
' "ReceiveMessage" handler, are decoded and reassembled, and are pushed into moReceiveQueue, whose
' own thread raises Messages. The loop, the hub callbacks and the public methods all share
' moHubConnection and mbShouldBeConnected, and a pair of generation counters ensures that only the
' most recently started loop keeps running.
Imports T4.Definitions
Imports DALLEDEX.Messages
Imports System.Collections.Concurrent
Imports System.Threading
Imports Microsoft.AspNetCore.Http.Connections
Imports Microsoft.AspNetCore.Http.Connections.Client
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging
Imports DALLEDEX.Connections

Public Class AccountDataStreamingHost : Implements IDisposable
    ''' <summary>
    ''' Raised from EstablishConnection after StartAsync succeeds, so it is raised again on every
    ''' reconnect.
    ''' </summary>
    Friend Event Connected()
    ''' <summary>
    ''' Raised only by the connection loop, once a closed connection has stayed down for more than 5
    ''' seconds.
    ''' </summary>
    Friend Event Disconnected()
    ''' <summary>
    ''' Raised on the receive queue's thread with a batch of messages, never on the hub callback
    ''' thread.
    ''' </summary>
    Friend Event Messages(poMessage As IEnumerable(Of Message))

    ''' <summary>
    ''' Decouples hub callbacks from subscribers: ParseMessage only enqueues, and OnReceiveQueue
    ''' raises Messages.
    ''' </summary>
    Private moReceiveQueue As EventQueue(Of Message)
    Private WithEvents moHost As Host
    ''' <summary>
    ''' Created in Connect only when connection logging is configured; otherwise Nothing, which is
    ''' why every use goes through ?.
    ''' </summary>
    Private moConnectionLog As ConnectionLog

    Private ReadOnly URI As String
    ''' <summary>
    ''' The desired state: Connect sets it, and Dispose and any non-transient Disconnect clear it.
    ''' The loop exits once it is False.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    Private moConnectionThread As Thread
    Private moHubConnection As HubConnection
    ''' <summary>
    ''' Outbound messages waiting to be sent. SendMessage only enqueues here, and a failed send is
    ''' put back at the tail, so retries can fall behind newer messages.
    ''' </summary>
    Private moPendingMessages As New ConcurrentQueue(Of Message)
    ''' <summary>
    ''' Holds the pieces of MsgPartitioned messages until a complete message can be returned.
    ''' </summary>
    Private oPartUtil As New DALLEDEX.Messages.PartitionUtil
    ''' <summary>
    ''' Checked before each new connection is built, and its token is passed to StartAsync.
    ''' </summary>
    Private cts = New CancellationTokenSource()
    ''' <summary>
    ''' Date.MinValue means no disconnect is waiting to be reported; OnConnectionClosed sets the
    ''' close time.
    ''' </summary>
    Private mdtDisconnectedTime As Date = Date.MinValue
    ''' <summary>
    ''' Read only by the once-a-minute report in OnConnectionThread.
    ''' </summary>
    Private moSubscriptionCounts As New ConcurrentDictionary(Of String, Integer)
    ''' <summary>
    ''' Generation counters: Connect bumps "wanted", and each loop takes its number from "started".
    ''' A loop keeps running only while its number equals "wanted", so a second Connect retires the
    ''' older loop.
    ''' </summary>
    Private miConnectionLoopsWanted As Integer = 0
    Private miConnectionLoopsStarted As Integer = 0

    
    Public Sub New(poHost As Host)
        moHost = poHost
        URI = UrlUtil.Combine(moHost.BaseUrl, "accountdata/signalr")
        moReceiveQueue = New EventQueueLockFreeThread(Of Message)("AccountDataStreamingHostReceive", AddressOf OnReceiveQueue)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleared before disconnecting, so a running loop exits instead of rebuilding the
        ' connection.
        mbShouldBeConnected = False
        Try
            Disconnect()
        Catch ex As Exception
            Tracing.Trace($"AccountDataStreamingHost.Dispose(), Error on Dispose: {ex}")
        End Try
        ' Failures while closing the log are swallowed so the receive queue is still disposed.
        Try
            If moConnectionLog IsNot Nothing Then
                moConnectionLog.Close()
                moConnectionLog.Dispose()
                moConnectionLog = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If moReceiveQueue IsNot Nothing Then
                moReceiveQueue.JoinAndDispose()
                moReceiveQueue = Nothing
            End If
        Catch ex As Exception
            Tracing.Trace($"AccountDataStreamingHost.Dispose(), Error disposing receive queue: {ex}")
        End Try
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reports False both when there is no connection and when it is in any state other
            ' than Connected, such as Connecting or Reconnecting.
            If moHubConnection Is Nothing OrElse moHubConnection.State <> HubConnectionState.Connected Then
                Return False
            End If
            Return True
        End Get
    End Property
    ''' <summary>
    ''' With pbTransient True, mbShouldBeConnected stays set and the loop builds a new connection on
    ''' its next pass. The loop uses this after a failed isReady call.
    ''' </summary>
    Public Sub Disconnect(Optional pbTransient As Boolean = False)
        If pbTransient = False Then
            mbShouldBeConnected = False
        End If
        If moHubConnection IsNot Nothing Then
            InfoTrace("AccountDataStreamingHost.Disconnect(), Disconnecting from the streaming host.")
            Try
                ' Handlers are detached first so the connection being torn down cannot call
                ' OnConnectionClosed or ParseMessage.
                RemoveHandler moHubConnection.Closed, AddressOf OnConnectionClosed
                moHubConnection.Remove("ReceiveMessage")
            Catch ex As Exception
                Tracing.Trace($"Error disposing connection: {ex.Message}")
            End Try
            Try
                ' Blocks the caller until the dispose completes.
                moHubConnection.DisposeAsync.AsTask.Wait()
            Catch ex As Exception
                Tracing.Trace($"Error disposing connection: {ex.Message}")
            Finally
                moHubConnection = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Called by the client when the connection closes. It clears moHubConnection so the loop's
    ''' next pass reconnects, and it stamps the close time that drives the delayed Disconnected
    ''' event.
    ''' </summary>
    Private Function OnConnectionClosed(ex As Exception) As Task
        ErrorTrace($"AccountDataStreamingHost.OnConnectionClosed(), Connection closed: {ex}")
        AccountDataStreamingDiagnostics.Log.Disconnect()
        Try
            moHubConnection.DisposeAsync.AsTask.Wait()
        Catch
        Finally
            moHubConnection = Nothing
        End Try
        mdtDisconnectedTime = Date.Now
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Always returns True. The message is only queued here, and the connection loop sends it later
    ''' once the hub reports ready.
    ''' </summary>
    Public Function SendMessage(poMessage As Message) As Boolean
        moPendingMessages.Enqueue(poMessage)

        Return True
    End Function

    ''' <summary>
    ''' One "ReceiveMessage" payload can carry several encoded messages. Each one is counted, logged
    ''' and queued in arrival order.
    ''' </summary>
    Private Sub ParseMessage(data As Byte())
        Dim miCount As Integer = 0

        MessageEncoding.DecodeMessages(data).ForEach(
            Sub(oMsg As Message)
                AccountDataStreamingDiagnostics.Log.MessageReceived(oMsg.Bytes.Length)
                AccountDataStreamingMessageTypeDiagnostics.Log.MessageReceived(oMsg.MessageType, oMsg.Bytes.Length)
                miCount += 1
                If TypeOf oMsg Is MsgPartitioned Then
                    ' AddMessage returns Nothing until every piece has arrived. Only the
                    ' reassembled message is logged and queued, not the pieces.
                    Dim msg = oPartUtil.AddMessage(oMsg)
                    If msg IsNot Nothing Then
                        moConnectionLog?.LogMessage(msg, LogMessageType.Receive, msg.Bytes)
                        moReceiveQueue.Enqueue(msg)
                    End If
                Else
                    moConnectionLog?.LogMessage(oMsg, LogMessageType.Receive, oMsg.Bytes)
                    moReceiveQueue.Enqueue(oMsg)
                End If
            End Sub)

        ' Reports how many messages the payload held against its byte length.
        AccountDataStreamingDiagnostics.Log.ReportMessagePack(miCount, data.Length)
    End Sub
    Private Sub OnReceiveQueue(poMsgs As IEnumerable(Of Message))
        ' Exceptions from subscribers are caught so the receive queue's thread keeps running.
        Try
            RaiseEvent Messages(poMsgs)
        Catch ex As Exception
            ErrorTrace("AccountDataStreamingHost.SendAPIMessage(), Error: {0}", ex)
        End Try
    End Sub

    Private Async Function OnConnectionThread() As Task
        Dim mdtLastReport As Date = Date.Now
        ' This loop's generation number, compared against miConnectionLoopsWanted on every pass.
        Dim miLoop As Integer = Interlocked.Increment(miConnectionLoopsStarted)
        ' Exits once Disconnect or Dispose clears mbShouldBeConnected, or a later Connect starts a
        ' newer loop; a pass already in progress finishes first.
        While mbShouldBeConnected AndAlso miLoop = Volatile.Read(miConnectionLoopsWanted)
            ' The connection is Nothing at startup, after OnConnectionClosed, after a transient
            ' Disconnect, and after a failed connection attempt.
            If mbShouldBeConnected AndAlso moHubConnection Is Nothing Then
                Try
                    Await EstablishConnection()
                Catch ex As Exception
                    ErrorTrace($"AccountDataStreamingHost.OnConnectionTimer(), Failed to connect to streaming host: {ex}")
                End Try
            End If
            ' Checked again because Disconnect or a newer Connect may have run while the
            ' connection attempt was awaited.
            If Not mbShouldBeConnected OrElse miLoop <> Volatile.Read(miConnectionLoopsWanted) Then Exit While
            ' Paces the loop at roughly ten passes a second when nothing else is happening.
            Thread.Sleep(100)
            If IsConnected Then
                Dim isReady As Boolean
                Try
                    ' Blocks on a round trip to the hub. Any failure drops the connection as
                    ' transient, so the next pass reconnects.
                    isReady = moHubConnection.InvokeAsync(Of Boolean)("isReady", CancellationToken.None).Result
                Catch ex As Exception
                    ErrorTrace($"AccountDataStreamingHost.OnConnectionTimer(), Error invoking on the Hub. Dropping and restarting the connection.")
                    Disconnect(True)
                    Thread.Sleep(200)
                    isReady = False
                End Try
                If isReady Then
                    Dim miCount As Integer = 0
                    ' Each pass sends at most 200 messages or runs for at most 10 seconds, so the
                    ' ready and stop checks keep running. For example, 450 pending messages go out
                    ' as 200, 200 and then 50 over three passes.
                    Dim miMaxPerLoop As Integer = 200
                    Dim mdtStart As Date = Date.Now
                    While moPendingMessages.IsEmpty = False AndAlso miCount < miMaxPerLoop
                        If Date.Now.Subtract(mdtStart).TotalSeconds >= 10 Then Exit While
                        Dim moMessage As Message = Nothing
                        If moPendingMessages.TryDequeue(moMessage) Then
                            Await DoSendMessage(moMessage)
                            miCount += 1
                        End If
                    End While
                Else
                    InfoTrace($"AccountDataStreamingHost.OnConnectionTimer(), Hub is not ready, waiting.")
                End If
            Else
                ' Do not raise a disconnected event that another thread will reconnect quickly.  Only raise it if the connection has stayed disconnected quite a while.
                If mdtDisconnectedTime <> Date.MinValue Then
                    ' A close seen 3 seconds ago raises nothing. Once more than 5 seconds pass
                    ' without a reconnect, the event is raised once and the stamp is reset, so it
                    ' is not raised again until the next close.
                    If Date.Now.Subtract(mdtDisconnectedTime).TotalSeconds > 5 Then
                        RaiseEvent Disconnected()
                        mdtDisconnectedTime = Date.MinValue
                    End If
                End If
            End If
            ' Logs the request counts at most once every 60 seconds.
            If Date.Now.Subtract(mdtLastReport).TotalSeconds > 60 Then
                mdtLastReport = Date.Now
                InfoTrace($"AccountDataStreamingHost.OnConnectionTimer(), *** Requests ***")
                For Each item In moSubscriptionCounts
                    InfoTrace($"AccountDataStreamingHost.OnConnectionTimer(), {item.Key,20}: {item.Value}")
                Next
            End If
        End While

        InfoTrace("AccountDataStreamingHost.OnConnectionTimer(), Connection thread exiting.")
    End Function
    ''' <summary>
    ''' Detaches the connection's callbacks, so it can no longer call ParseMessage or
    ''' OnConnectionClosed, then disposes and clears it.
    ''' </summary>
    Private Sub DropHubConnection()
        If moHubConnection IsNot Nothing Then
            RemoveHandler moHubConnection.Closed, AddressOf OnConnectionClosed
            moHubConnection.Remove("ReceiveMessage")
            Try
                moHubConnection.DisposeAsync.AsTask.Wait()
            Catch
            Finally
                moHubConnection = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Called by the loop whenever no connection exists. On failure it leaves moHubConnection as
    ''' Nothing, so the loop retries on a later pass.
    ''' </summary>
    Public Async Function EstablishConnection() As Task
        ' The old connection is dropped first.
        DropHubConnection()
        If Not cts.IsCancellationRequested Then
            InfoTrace($"AccountDataStreamingHost.EstablishConnection(), Establishing Connection to Hub at: {URI}")
            moHubConnection = New HubConnectionBuilder() _
                .WithUrl(URI, Sub(opts)
                                  ' The client asks for a token when connecting. If no token can
                                  ' be obtained, the exception fails StartAsync and lands in the
                                  ' Catch below.
                                  opts.AccessTokenProvider = Async Function()
                                                                 Dim token As String = Nothing
                                                                 Try
                                                                     token = Await moHost.GetAuthTokenAsync()
                                                                 Catch ex As Exception
                                                                     Tracing.ErrorTrace($"Failed to get auth token: {ex.Message}")
                                                                 End Try

                                                                 If token Is Nothing Then
                                                                     Throw New InvalidOperationException("Failed to retrieve auth token.")
                                                                 End If
                                                                 Return token
                                                             End Function

                                  opts.Headers.Add("Accept", "application/json")
                                  ' Allows buffered messages of up to 32 * 1024 * 1024 =
                                  ' 33,554,432 bytes.
                                  opts.ApplicationMaxBufferSize = 32 * 1024 * 1024
                              End Sub) _
                .AddMessagePackProtocol() _
                .ConfigureLogging(Sub(logging)
                                      logging.SetMinimumLevel(LogLevel.Information)
                                      logging.AddConsole()
                                  End Sub) _
                .Build()

            ' Registered before StartAsync so that no payload arriving right after the connection
            ' opens is missed.
            moHubConnection.On(Of Byte())("ReceiveMessage", Sub(msg) ParseMessage(msg))

            AddHandler moHubConnection.Closed, AddressOf OnConnectionClosed
            ' The client pings the server every 30 seconds to keep the connection alive.
            moHubConnection.KeepAliveInterval = TimeSpan.FromSeconds(30)

            Try
                Await moHubConnection.StartAsync(cts.Token)

                InfoTrace($"AccountDataStreamingHost.EstablishConnection(), Connected: {URI}, Connection Id: {moHubConnection.ConnectionId}")
                Dim moMsg As New MsgNotification
                moMsg.Text = "AccountDataStreamingHost Connection Ready"
                ' Sent through the receive queue so subscribers see the notice in order with data
                ' messages.
                moReceiveQueue.Enqueue(moMsg)
                RaiseEvent Connected()
            Catch ex As Exception
                ErrorTrace($"AccountDataStreamingHost.EstablishConnection(), Connection failed: {ex.Message}")
                Dim moMsg As New MsgNotification
                moMsg.Text = "AccountDataStreamingHost Connection error - reconnecting."
                moReceiveQueue.Enqueue(moMsg)
                ' Discards the half-built connection so the loop sees Nothing and tries again.
                DropHubConnection()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Encodes the message and invokes the hub's "Subscribe" method with the bytes. A response that
    ''' is Nothing or unsuccessful is only logged; only an exception puts the message back in the
    ''' queue.
    ''' </summary>
    Private Async Function DoSendMessage(poMessage As Message) As Task
        Try
            poMessage.Unprepared()
            Dim data As Byte() = DALLEDEX.Messages.MessageEncoding.EncodeMessage(poMessage)


            moConnectionLog?.LogMessage(poMessage, LogMessageType.Send, poMessage.Bytes)

            Dim moResponse = Await moHubConnection.InvokeAsync(Of SubscribeResponse)("Subscribe", data, CancellationToken.None)

            If moResponse Is Nothing Then
                ErrorTrace("AccountDataStreamingHost.DoSendMessage(), Subscribe request failed due to invalid response received from hub service. " & poMessage.ToXML)
            Else
                If moResponse.Success Then
                    InfoTrace($"AccountDataStreamingHost.DoSendMessage(), Subscribe request succeeded: {moResponse}, {poMessage.ToXML}")
                Else
                    InfoTrace($"AccountDataStreamingHost.DoSendMessage(), Subscribe request failed: {moResponse}, {poMessage.ToXML}")
                End If
            End If
        Catch ex As Exception
            ErrorTrace($"AccountDataStreamingHost.DoSendMessage(), Error: {ex}")
            ' Put back at the tail of the queue, to be retried on a later pass once the hub is
            ' ready again.
            moPendingMessages.Enqueue(poMessage)
        End Try
    End Function

    Public Sub Connect()
        ' Does nothing while a connection is already wanted, so repeated calls start no extra
        ' loops.
        If Not mbShouldBeConnected Then
            Dim mnConnectionLogs As Integer = 0
            ' A missing or non-numeric setting leaves the count at 0.
            Integer.TryParse(System.Configuration.ConfigurationManager.AppSettings("ConnectionLog"), mnConnectionLogs)
            If mnConnectionLogs <> 0 OrElse moHost.ConnectionLogsEnable OrElse moHost.ConnectionLogsAccountEnable Then
                Dim msLogPath = ""
                Try
                    Dim lsDataPath As String = System.Configuration.ConfigurationManager.AppSettings("DataPath")
                    Dim lsDataPathAbsolute As String = System.Configuration.ConfigurationManager.AppSettings("DataPathAbsolute")
                    ' DataPath takes precedence over DataPathAbsolute.
                    If lsDataPath <> "" Then
                        lsDataPath = lsDataPath.Replace("%CommonApplicationData%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                        lsDataPath = lsDataPath.Replace("%LocalApplicationData%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                        Dim msServerType = Trim(System.Configuration.ConfigurationManager.AppSettings("ServerType"))
                        ' %ServerType% is replaced with the trimmed ServerType setting.
                        lsDataPath = lsDataPath.Replace("%ServerType%", msServerType)
                        If Not OSUtil.IsWindows Then
                            ' On non-Windows systems, backslashes become slashes and "Trace" is
                            ' joined with no trailing separator.
                            msLogPath = IO.Path.Combine(lsDataPath.Replace("\"c, "/"c), "Trace")
                        Else
                            ' On Windows, trailing backslashes are trimmed and "\Trace\" is
                            ' appended, so "D:\Data\" becomes "D:\Data\Trace\".
                            msLogPath = lsDataPath.TrimEnd("\") & "\Trace\"
                        End If
                    ElseIf lsDataPathAbsolute <> "" Then
                        msLogPath = lsDataPathAbsolute
                    End If
                Catch ex As Exception
                End Try
                ' Any log from an earlier Connect is closed before it is replaced.
                If moConnectionLog IsNot Nothing Then
                    moConnectionLog.Close()
                    moConnectionLog.Dispose()
                End If
                moConnectionLog = New ConnectionLog("T4Screen-AccountStream", msLogPath, True, True, True, True, connectionLogBatchWaitTime:=5, connectionLogBatchMinimum:=5, connectionLogWatchdogWaitSeconds:=7)
            End If
            mbShouldBeConnected = True
            ' Bumped before the new loop starts, so the new loop's number matches and any older
            ' loop exits on its next check.
            Interlocked.Increment(miConnectionLoopsWanted)
            ' The Async Sub returns at its first await, so this thread ends quickly and the loop
            ' itself runs on the thread pool through Task.Run.
            moConnectionThread = New Thread(
                Async Sub()
                    Await Task.Run(Async Function()
                                       Await OnConnectionThread()
                                   End Function)
                End Sub)
            moConnectionThread.IsBackground = True
            moConnectionThread.Name = "AccountDataStreamingHost Connection Thread"
            moConnectionThread.Start()
        End If
    End Sub

End Class
