Imports System.Net.WebSockets
Imports System.Threading
Imports Microsoft.AspNetCore.SignalR.Client
Imports Microsoft.Extensions.DependencyInjection
Imports DALLEDEX.Messages
Imports System.Collections.Concurrent
Imports System.Threading.Tasks

Public Class MarketDataStreamingHost
    Implements IDisposable

    Friend Event Connected()
    Friend Event Disconnected()
    Friend Event Messages(poMessage As Message)

    Private WithEvents moHost As Host

    Private ReadOnly URI As String
    ''' <summary>
    ''' Connect sets this and the loop in OnConnectionThread runs only while it stays True.
    ''' Dispose and Disconnect with pbTransient False clear it, which stops the reconnect loop.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False 'should we maintain the connection. thread reads this to know whether to disconnect from signalr
    Private moConnectionThread As Thread
    Private mnConnectGeneration As Integer = 0 'incremented by Connect; a loop from an earlier Connect exits when it changes
    Private moHubConnection As HubConnection

    Private moPendingMessages As New ConcurrentQueue(Of Message) 'messages to be sent after connection

    Private moAuthToken As MsgAuthenticationTokenResponse = Nothing
    Private moAuthTokenEvent As New ManualResetEvent(False)

    Private oPartUtil As New PartitionUtil

    ''' <summary>
    ''' EstablishConnection builds no connection once this is cancelled, and the same token is
    ''' passed to StartAsync.
    ''' </summary>
    Private cts = New CancellationTokenSource

    Public Sub New(poHost As Host)
        moHost = poHost
        ' Any server type not listed falls back to the same test URI as Dev.
        Select Case moHost.Settings.ServerType
            Case APIServerType.Sim
                URI = "https://api-sim.broker.example/marketdata/signalr"
            Case APIServerType.Prod
                URI = "https://api.broker.example/marketdata/signalr"
            Case APIServerType.Dev
                URI = "https://api-test.broker.example/marketdata/signalr"
            Case Else
                URI = "https://api-test.broker.example/marketdata/signalr"
        End Select
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The flag is cleared before disconnecting so the loop exits instead of reconnecting.
        mbShouldBeConnected = False
        Try
            Disconnect()
        Catch ex As Exception
            Tracing.Trace($"MarketDataStreamingHost.Dispose(), Error on Dispose: {ex}")
        End Try
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' OnConnectionClosed and Disconnect set the connection to Nothing, so it must be
            ' checked before reading State.
            Return moHubConnection IsNot Nothing AndAlso moHubConnection.State = HubConnectionState.Connected
        End Get
    End Property

    Private mdtDisconnectedTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Used to refresh access to the streaming host. AuthTokens are valid for 5 minutes, we request new ones 10 seconds before expiration.
    ''' </summary>
    Private Function RefreshAuthToken() As Boolean

        'step 1. make sure we have a valid AuthToken (<5m old) from the host
        If moAuthToken IsNot Nothing AndAlso moAuthToken.ExpiresUTC > DateTime.UtcNow.AddSeconds(10) Then
            ' With the 10 second margin, a token expiring in 15 seconds is reused and one
            ' expiring in 8 seconds is replaced.
            Return True 'if auth token is good, nothing to do
        End If

        If moAuthToken Is Nothing Then
            Tracing.InfoTrace("MarketDataStreamingHost.RefreshAuthToken(), No AuthToken. Requesting one.")
        Else
            Tracing.InfoTrace($"MarketDataStreamingHost.RefreshAuthToken(), Existing AuthToken is expired. Requesting a new one. Expires: {moAuthToken.ExpiresUTC.ToLocalTime}")
        End If

        ' The old token is cleared and the event reset before the request goes out. Otherwise
        ' an earlier token or an already signalled event could end the wait below at once.
        moAuthToken = Nothing
        moAuthTokenEvent.Reset()
        moHost.SendMessage(New MsgAuthenticationTokenRequest With {.UserID = moHost.UserData.UserID}, False)

        Tracing.InfoTrace("MarketDataStreamingHost.RefreshAuthToken(), AuthToken request sent to host. Waiting for it to arrive.")
        Dim nTimeoutSeconds As Integer = 5
        ' On timeout the code falls through with moAuthToken still Nothing and returns False,
        ' and the loop retries on its next pass.
        If Not moAuthTokenEvent.WaitOne(TimeSpan.FromSeconds(nTimeoutSeconds)) Then
            Tracing.ErrorTrace($"MarketDataStreamingHost.GetAuthToken(), Timed out waiting for AuthToken after {nTimeoutSeconds} seconds")
        End If

        ' A response that arrives with a FailureReason still counts as a failure.
        If moAuthToken IsNot Nothing AndAlso String.IsNullOrEmpty(moAuthToken.FailureReason) Then
            Tracing.InfoTrace($"MarketDataStreamingHost.moHost_AuthenticationToken(), AuthToken Received, Expires: {moAuthToken.ExpiresUTC.ToLocalTime} CST")
            Return True
        Else
            If moAuthToken IsNot Nothing Then
                Tracing.ErrorTrace($"MarketDataStreamingHost.moHost_AuthenticationToken(), AuthToken request failed: {moAuthToken.FailureReason}")
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' This runs when the host delivers a token response. The token is stored before Set so the
    ''' waiting RefreshAuthToken sees it once it wakes.
    ''' </summary>
    Private Sub moHost_AuthenticationToken(poAuthenticationTokenResponse As MsgAuthenticationTokenResponse) Handles moHost.AuthenticationToken
        moAuthToken = poAuthenticationTokenResponse
        moAuthTokenEvent.Set()
    End Sub

    ''' <summary>
    ''' Disconnect from the host
    ''' </summary>
    ''' <param name="pbTransient">Will it attempt to reconnect. false = normal disconnect. true  = will attempt to reconnect.</param>
    Public Sub Disconnect(Optional pbTransient As Boolean = False)
        ' With pbTransient True the flag stays set, so the loop builds a new connection on its
        ' next pass.
        If pbTransient = False Then
            mbShouldBeConnected = False
        End If
        If moHubConnection IsNot Nothing Then
            Tracing.InfoTrace("MarketDataStreamingHost.Disconnect(), Disconnecting from the streaming host.")
            Try
                ' The Closed handler is removed before disposing so this deliberate close does
                ' not run OnConnectionClosed or record a disconnect time.
                RemoveHandler moHubConnection.Closed, AddressOf OnConnectionClosed
                moHubConnection.Remove("receiveMessage")
            Catch ex As Exception
                Tracing.Trace($"Error disposing connection: {ex.Message}")
            End Try
            Try
                Dim oTask = moHubConnection.DisposeAsync.AsTask
                oTask.Wait()
            Catch ex As Exception
                Tracing.Trace($"Error disposing connection: {ex.Message}")
            Finally
                ' Setting Nothing marks the connection as gone. IsConnected then returns False
                ' and the loop treats it as needing a reconnect.
                moHubConnection = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles an unexpected close. The connection is disposed and cleared so the loop
    ''' reconnects with a fresh token. The recorded time drives the Disconnected event after 5
    ''' seconds.
    ''' </summary>
    Private Function OnConnectionClosed(ex As Exception) As Task
        Tracing.ErrorTrace($"MarketDataStreamingHost.OnConnectionClosed(), Connection closed: {ex}")
        Try
            Dim oTask = moHubConnection.DisposeAsync.AsTask
            oTask.Wait()
        Catch
            'swallow errors
        Finally
            moHubConnection = Nothing
        End Try
        mdtDisconnectedTime = DateTime.Now
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Send a message to the streaming host for forward to Marketdata stream.
    ''' </summary>
    Public Function SendMessage(poMessage As Message) As Boolean
        'place the message in our outgoing queue
        moPendingMessages.Enqueue(poMessage)
        ' Messages are only queued here and True is always returned. They are sent by the loop
        ' once the hub reports it is ready.
        Return True
    End Function

    ''' <summary>
    ''' Parses the incoming data as a message and then sends to the higher layer for consumption.
    ''' </summary>
    ''' <param name="data">The raw data from the connection (binary Message format).</param>
    Private Sub ParseMessage(data As Byte())
        'Parse the messages and forward them
        MessageEncoding.DecodeMessages(data).ForEach(
            Sub(msg)
                If TypeOf msg Is MsgPartitioned Then
                    ' PartitionUtil holds the parts and returns the whole message only when it
                    ' is complete. Nothing means more parts are still pending.
                    Dim fullMsg = oPartUtil.AddMessage(CType(msg, MsgPartitioned))
                    If fullMsg IsNot Nothing Then ForwardMessageToAPIHost(fullMsg)
                Else
                    ForwardMessageToAPIHost(msg)
                End If
            End Sub
        )
    End Sub

    ''' <summary>
    ''' Sends a Message up to the APIHost for processing.
    ''' </summary>
    ''' <param name="poMessage">The message to send</param>
    Protected Sub ForwardMessageToAPIHost(ByVal poMessage As DALLEDEX.Messages.Message)
        ' Handler errors are caught so one failing handler does not stop the rest of a decoded
        ' batch from being forwarded.
        Try
            RaiseEvent Messages(poMessage)
        Catch ex As Exception
            Tracing.ErrorTrace("MarketDataStreamingHost.SendAPIMessage(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts waiting messages from the queue and sends them to the server.
    ''' </summary>
    Private Async Function OnConnectionThread() As Task

        Dim nGeneration As Integer = Volatile.Read(mnConnectGeneration)
        Do While mbShouldBeConnected AndAlso nGeneration = Volatile.Read(mnConnectGeneration)
            'establish a connection
            If mbShouldBeConnected AndAlso moHubConnection Is Nothing Then
                ' A token is fetched before every new connection because the access token
                ' provider reads moAuthToken at connect time. If no token is obtained, no
                ' connection is attempted this pass.
                If RefreshAuthToken() Then
                    Try
                        Await EstablishConnection()
                    Catch ex As Exception
                        Tracing.ErrorTrace($"MarketDataStreamingHost.OnConnectionTimer(), Failed to connect to streaming host: {ex}")
                    End Try
                End If
            End If

            ' The flag is checked again because Disconnect may have cleared it while the
            ' connection was being awaited.
            If Not mbShouldBeConnected OrElse nGeneration <> Volatile.Read(mnConnectGeneration) Then Exit Do

            'wait for the connection to be established or 100ms
            Thread.Sleep(100) 'Sleep because its cleaner than relying on a comm center

            If IsConnected Then
                'make sure the hub is ready to accept subscriptions (it creates connections to the market data services).
                Dim mbHubReady As Boolean
                Try
                    ' A failed isReady call is treated as a dead connection. Disconnect(True)
                    ' drops it but keeps the flag set so the next pass reconnects.
                    mbHubReady = moHubConnection.InvokeAsync(Of Boolean)("isReady").Result
                Catch ex As Exception
                    Tracing.ErrorTrace("MarketDataStreamingHost.OnConnectionTimer(), Error invoking on the Hub. Dropping and restarting the connection.")
                    Disconnect(True)
                    Thread.Sleep(200)
                    mbHubReady = False 'give it another chance.
                End Try
                If mbHubReady Then
                    'hub is ready, send anything in the queue.
                    Dim oTasks As New List(Of Task)
                    Dim nLoop As Integer = 0
                    ' At most 20 messages are sent per pass. For example, 50 queued messages
                    ' go out over three passes as 20, 20 and 10.
                    Dim nLoopStop As Integer = 20
                    Do While Not moPendingMessages.IsEmpty AndAlso nLoop < nLoopStop
                        Dim oPending As Message = Nothing
                        If moPendingMessages.TryDequeue(oPending) Then
                            ' Sends in a batch run at the same time, so their replies may
                            ' complete in any order. DoSendMessage catches its own errors, so
                            ' one failure does not fault the batch.
                            oTasks.Add(DoSendMessage(oPending))
                            nLoop += 1
                        End If
                    Loop
                    ' Each batch finishes before the next pass, so batches never overlap.
                    Await Task.WhenAll(oTasks)
                Else
                    Tracing.InfoTrace("MarketDataStreamingHost.OnConnectionTimer(), Hub is not ready, waiting.")
                    'we wait here for the hub to be ready (thread sleep/loop above).
                    'we do not drop the connection at this time if the host isnt ready, because it is coming up.
                End If
            Else
                'drop the connection if it fails to stay connected for >5 seconds.
                If mdtDisconnectedTime <> DateTime.MinValue AndAlso DateTime.Now.Subtract(mdtDisconnectedTime).TotalSeconds > 5 Then
                    RaiseEvent Disconnected()
                    mdtDisconnectedTime = DateTime.MinValue
                End If
                'wait up to 5 seconds, then loop back and exit (and dispose) this connection
            End If
        Loop

        'if we fell out and disposed the connection then we need to kill this thread.
        'create a new one for the new connection
        Tracing.InfoTrace("MarketDataStreamingHost.OnConnectionTimer(), Connection thread exiting.")

    End Function

    Public Async Function EstablishConnection() As Task
        'This is the timer to establish a connection with the streaming host. 
        'If MDClientConnection is not instantiated or connection is not in a start state (start, connecting, reconnecting), then
        'it will try to connect
        If moHubConnection IsNot Nothing Then
            moHubConnection.Remove("receiveMessage")
            RemoveHandler moHubConnection.Closed, AddressOf OnConnectionClosed
        End If

        If Not cts.IsCancellationRequested Then
            Tracing.InfoTrace($"MarketDataStreamingHost.EstablishConnection(), Establishing Connection to Hub at: {URI}")
            moHubConnection = New HubConnectionBuilder() _
                .WithUrl(URI, Sub(opts)
                                  ' The provider runs when the request is made and returns the
                                  ' current token, or an empty string when there is none.
                                  opts.AccessTokenProvider = Function()
                                                                 Dim oTaskString As Task(Of String) = Nothing
                                                                 If moAuthToken IsNot Nothing Then
                                                                     'token is a JWT string. not OAuth, so we'll just pass it in the header. Its provided as a query string param by default.
                                                                     'The Provider here fires before the request [at the connect disposition]. 
                                                                     oTaskString = Task.FromResult(moAuthToken.Token)
                                                                 Else
                                                                     oTaskString = Task.FromResult(String.Empty)
                                                                 End If
                                                                 Return oTaskString
                                                             End Function
                                  opts.Headers.Add("Accept", "application/json")
                              End Sub) _
            .AddMessagePackProtocol.Build()

            ' Binary frames from the hub are decoded in ParseMessage, which also reassembles
            ' partitioned messages.
            moHubConnection.On(Of Byte())("receiveMessage", AddressOf ParseMessage)
            AddHandler moHubConnection.Closed, AddressOf OnConnectionClosed
            moHubConnection.KeepAliveInterval = TimeSpan.FromSeconds(30)

            Try
                Await moHubConnection.StartAsync(cts.Token)
                Tracing.InfoTrace($"MarketDataStreamingHost.EstablishConnection(), Connected: {URI}")

                Dim oMsg = New MsgNotification
                oMsg.Text = "MarketDataStreamingHost Connection Ready"
                ForwardMessageToAPIHost(oMsg)

                RaiseEvent Connected()

            Catch ex As Exception
                Tracing.ErrorTrace($"MarketDataStreamingHost.EstablishConnection(), Connection failed: {ex.Message}")
                Dim oMsg = New MsgNotification
                oMsg.Text = "MarketDataStreamingHost Connection error - reconnecting."
                ForwardMessageToAPIHost(oMsg)
                'handle websocket connection establishment error
                If moHubConnection IsNot Nothing Then
                    RemoveHandler moHubConnection.Closed, AddressOf OnConnectionClosed
                    moHubConnection.Remove("receiveMessage")
                    Try
                        Dim oTask = moHubConnection.DisposeAsync.AsTask
                        oTask.Wait()
                    Catch ex2 As Exception
                        'swallow spurious exceptions
                    Finally
                        moHubConnection = Nothing
                    End Try
                End If
            End Try
        End If
    End Function

    Private Async Function DoSendMessage(poMessage As Message) As Task
        Try
            poMessage.Unprepared()
            Dim oMessageData = MessageEncoding.EncodeMessage(poMessage)

            ' Only subscription types and SnapshotRequest are sent to the hub. Any other
            ' queued type is dequeued and not sent.
            Select Case poMessage.MessageType
                Case DALLEDEX.Messages.MessageType.Subscribe, DALLEDEX.Messages.MessageType.SpreadSubscribe, DALLEDEX.Messages.MessageType.ImpliedOutrightsSubscribe, DALLEDEX.Messages.MessageType.ScannerSubscribe
                    'Subscriptions are a Message Request with a Message Reply.
                    Dim oMsg As SubscribeResponse = Await moHubConnection.InvokeAsync(Of SubscribeResponse)("subscribe", oMessageData)
                    If oMsg Is Nothing Then
                        Tracing.ErrorTrace($"MarketDataStreamingHost.DoSendMessage(), Subscribe request failed due to invalid response received from hub service. {poMessage.ToXML}")
                    ElseIf oMsg.Success Then
                        Tracing.InfoTrace($"MarketDataStreamingHost.DoSendMessage(), Subscribe request succeeded: {oMsg}, {poMessage.ToXML}")
                    Else
                        Tracing.InfoTrace($"MarketDataStreamingHost.DoSendMessage(), Subscribe request failed: {oMsg}, {poMessage.ToXML}")
                    End If
                Case DALLEDEX.Messages.MessageType.SnapshotRequest
                    Dim oMsg As SnapshotResponse = Await moHubConnection.InvokeAsync(Of SnapshotResponse)("requestSnapshot", oMessageData)
                    If oMsg Is Nothing Then
                        Tracing.ErrorTrace($"MarketDataStreamingHost.DoSendMessage(), Snapshot request failed due to invalid response received from hub service. {poMessage.ToXML}")
                    ElseIf oMsg.Success Then
                        Tracing.InfoTrace($"MarketDataStreamingHost.DoSendMessage(), Snapshot request succeeded: {oMsg}, {poMessage.ToXML}")
                    Else
                        Tracing.InfoTrace($"MarketDataStreamingHost.DoSendMessage(), Snapshot request failed: {oMsg}, {poMessage.ToXML}")
                    End If
                Case Else
                    ' nothing to do 
            End Select

        Catch ex As Exception
            Tracing.ErrorTrace($"MarketDataStreamingHost.DoSendMessage(), Error: {ex}")
        End Try
    End Function

    Public Sub Connect()
        ' While the flag is set a second Connect does nothing, so only one connection loop
        ' runs.
        If mbShouldBeConnected = True Then Exit Sub
        Interlocked.Increment(mnConnectGeneration)
        mbShouldBeConnected = True

        ' The loop itself runs on the thread pool via Task.Run, and this thread only starts
        ' it.
        moConnectionThread = New Thread(
            Async Sub()
                Await Task.Run(
                    Async Function()
                        Await OnConnectionThread()
                    End Function
                )
            End Sub)
        moConnectionThread.IsBackground = True
        moConnectionThread.Name = "MarketDataStreamingHost Connection Thread"
        moConnectionThread.Start()
    End Sub

End Class
