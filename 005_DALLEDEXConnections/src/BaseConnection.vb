' Manages one peer connection on top of a transport supplied by derived classes, through
' OnConnectRequest, OnDisconnectRequest and OnSendMessage. Outgoing messages are cloned and passed
' to a send queue, which calls OnSendQueue; that path batches or compresses them according to
' Batching and waits for SendComplete before the queue releases more. Incoming messages enter
' through ReceiveMessage, which handles heartbeats, connection settings, batches and compressed
' messages and raises the rest to handlers. Timer callbacks from goThread drive client reconnects,
' heartbeat sends, receive-timeout disconnects and the usage log once a minute. Failures go
' through StandardDisconnectOnError and RaiseDisconnected, which reset state and report
' Disconnected or ConnectFailed events.
Option Explicit On
#Const TRACE = True
Imports System.Threading
Imports System.Net.Sockets
Imports System.Diagnostics
Imports System.Configuration
Imports System.Linq

Imports DALLEDEX
Imports DALLEDEX.Connections.ConnectionSvrConfiguration
Imports DALLEDEX.Messages

Public MustInherit Class BaseConnection
    Inherits DALLEDEX.Connections.Connection

    ''' <summary>
    ''' Connection settings from the configuration; the constructor and later code read "Timer",
    ''' "MaxPendingHeartbeats", "MaxReceiveQueueDelay", the send queue limits and the logging flag
    ''' from it.
    ''' </summary>
    Private moConfig As ConnectionServer
    ''' <summary>
    ''' HostAddress keeps this marker until a derived class sets msHostAddress, and
    ''' GetDisconnectErrorCatagory compares against it to keep traces for never-addressed
    ''' connections at the quieter category.
    ''' </summary>
    Private Const mcsUninitialisedIP As String = "<uninitialised>"
    Protected msHostAddress As String = mcsUninitialisedIP
    Protected msLocalAddress As String
    Protected msRemoteAddress As String
    ''' <summary>
    ''' Local session identifier: a new GUID for each instance, in upper case. SendMessage stamps it
    ''' into outgoing ConnectionSettings messages.
    ''' </summary>
    Private msSessionID As String = UCase(Guid.NewGuid.ToString)
    ''' <summary>
    ''' Filled from the peer's ConnectionSettings message; an absent value is stored as "" and never
    ''' as Nothing.
    ''' </summary>
    Private msRemoteSessionID As String = ""
    ''' <summary>
    ''' Holds -1 until a ConnectionSettings message arrives from the peer.
    ''' </summary>
    Private menRemoteApplication As Application = -1
    Private msRemoteServerName As String = ""
    Private msRemoteProcessID As String = ""
    Private msName As String
    ''' <summary>
    ''' Intent flag, separate from mbConnected. Servers start with it set; clients get it from
    ''' Connect, and Disconnect or a handler refusing reconnection clears it. OnConnectTimer and
    ''' StandardDisconnectOnError both read it.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    ''' <summary>
    ''' Actual link state, set only in RaiseConnected and cleared in RaiseDisconnected.
    ''' RaiseDisconnected uses it to choose between Disconnected and ConnectFailed events.
    ''' </summary>
    Private mbConnected As Boolean = False
    ''' <summary>
    ''' Re-entry guard for RaiseDisconnected. While it is set, heartbeat and reconnect processing
    ''' are suspended.
    ''' </summary>
    Private mbDisconnecting As Boolean = False
    Private mbDisposing As Boolean = False
    Private mbServer As Boolean
    Private miPendingHeartbeats As Integer = 0
    Private moLog As ConnectionLog
    Private mbReadyForMessages As Boolean = False
    Private moHeartbeatPT As PerformanceTimer
    ''' <summary>
    ''' Current interval. A peer whose debugger is attached, or the local debug switch, raises it to
    ''' ten times the base value.
    ''' </summary>
    Private miHeartbeatInterval As Integer  ' Milliseconds
    ''' <summary>
    ''' Interval as configured, kept so each ConnectionSettings message can recompute the current
    ''' interval from scratch instead of multiplying again.
    ''' </summary>
    Private miBaseHeartbeatInterval As Integer  ' Milliseconds
    ''' <summary>
    ''' Starting at tick 0 makes the first reconnect attempt pass the interval check in
    ''' OnConnectTimer at once.
    ''' </summary>
    Private mdLastConnectionAttempt As Date = New Date(0)
    Private mdLastHeartbeatAttempt As Date = New Date(0)
    Private mdLastMsgSentTime As Date
    Private mdLastMsgReceivedTime As Date
    Private mdLastDataReceivedTime As Date
    Private mlServerTimeDiff As Long = 0 ' Add this to the local time to get the server time [Local + Offset = Server]
    Private mbExpectingDisconnect As Boolean = False
    Private mbRespondToHeartbeats As Boolean = False
    Private msDisconnectTrace As String = "Error"

    ' Bandwidth Counters
    Private mlMsgSent As Long = 0
    ''' <summary>
    ''' Counters without "Total" cover the current usage window and are cleared by LogUsage. The
    ''' "Total" counters cover the current connection and are cleared by RaiseConnected.
    ''' </summary>
    Private mlMsgSentTotal As Long = 0
    Private mlDataSent As Long = 0
    Private mlDataSentTotal As Long = 0
    Private mlMsgReceived As Long = 0
    Private mlMsgReceivedTotal As Long = 0
    Private mlDataReceived As Long = 0
    Private mlDataReceivedTotal As Long = 0
    ''' <summary>
    ''' Count and size here are the largest values seen since the last LogUsage. The peak fields are
    ''' never cleared in this class.
    ''' </summary>
    Private mlSendQueueCount As Long = 0
    Private mlSendQueuePeakCount As Long = 0
    Private mlSendQueueSize As Long = 0
    Private mlSendQueuePeakSize As Long = 0
    ''' <summary>
    ''' Start of the current usage window. OnHeartbeatTimer calls LogUsage once this is more than a
    ''' minute old.
    ''' </summary>
    Private mdLastUsageTime As Date = HighResolutionDateTime.Now
    ''' <summary>
    ''' Zero ticks means not connected. LogUsage writes nothing while it is zero.
    ''' </summary>
    Private mdConnectTime As Date = New Date(0)

    ''' <summary>
    ''' Either a self-threaded bounded queue or a pass-through queue, chosen by "BypassSendQueue".
    ''' Dispose releases it and sets it to Nothing.
    ''' </summary>
    Private moSendQueue As EventQueueBaseConnection
    Private moReceiveQueue As EventQueue

    ''' <summary>
    ''' None makes the send queue hand over one message per callback. Every other setting lets the
    ''' queue release its whole backlog at once.
    ''' </summary>
    Private menBatching As BatchSetting = BatchSetting.None
    Protected ReadOnly SyncCtl As New SyncController("T4Connections.Connection")
    ' Performance Monitoring
    Private moPerfBatchTimer As PerformanceTimer
    ''' <summary>
    ''' Count and byte total of messages raised since the batch timer started.
    ''' RaiseMessageBatchCompleteImp reports them and then clears them.
    ''' </summary>
    Private miPerfBatchCount As Integer
    Private miPerfBatchLength As Integer

    ''' <summary>
    ''' Both counters go up once per OnHeartbeatTimer call and are cleared by ResetReceiveHeartbeat
    ''' and ResetSendHeartbeat. The receive counter decides the data timeout; the send counter
    ''' decides when to send a heartbeat.
    ''' </summary>
    Private miHeartbeatReceiveCounter As Integer
    Private miHeartbeatSendCounter As Integer
    ''' <summary>
    ''' Guards StandardDisconnectOnError against re-entry, since the SendComplete and
    ''' RaiseDisconnected calls inside it can fail back into it.
    ''' </summary>
    Private mbInStandardDisconnectOnError As Boolean = False

    ''' <summary>
    ''' Derived classes start the transport here. Only OnConnectTimer calls it, and only for
    ''' clients.
    ''' </summary>
    Protected MustOverride Sub OnConnectRequest()
    Protected MustOverride Sub OnDisconnectRequest()
    ''' <summary>
    ''' Returns whether the transport accepted the message. A False result makes OnSendQueueImp
    ''' throw, which then disconnects.
    ''' </summary>
    Protected MustOverride Function OnSendMessage(ByVal poMessage As Message) As Boolean

    Friend Sub New(ByVal poConfig As ConnectionServer, ByVal pbServer As Boolean, ByVal psDisconnectTrace As String)
        MyBase.New()
        mbServer = pbServer
        mbShouldBeConnected = pbServer
        moConfig = poConfig
        msName = poConfig.Description
        ' Heartbeat interval in milliseconds, taken from the "Timer" setting.
        miHeartbeatInterval = Convert.ToInt32(Config.Item("Timer"))
        Dim lbDebugHeartbeat As Boolean = False
        ' The debug heartbeat switch is read from application settings first and from the
        ' connection config only if that did not give True. It takes effect only while a debugger
        ' is attached; for example, a Timer of 1000 becomes 10000 ms.
        Boolean.TryParse(ConfigurationManager.AppSettings.Get("ConnectionDebugHeartbeat"), lbDebugHeartbeat)
        If lbDebugHeartbeat = False Then Boolean.TryParse(Config.Item("ConnectionDebugHeartbeat"), lbDebugHeartbeat)
        If lbDebugHeartbeat = True AndAlso Debugger.IsAttached = True Then
            miHeartbeatInterval *= 10
        End If
        ' Base value is captured after the debug multiplier, so later ConnectionSettings resets
        ' keep it.
        miBaseHeartbeatInterval = miHeartbeatInterval
        msDisconnectTrace = psDisconnectTrace
        Dim lbBypassSendQueue As Boolean = False
        ' An unparsable or missing "BypassSendQueue" leaves the value False, which selects the
        ' bounded self-threaded queue with its count and memory limits.
        Boolean.TryParse(Config.Item("BypassSendQueue"), lbBypassSendQueue)
        If lbBypassSendQueue = False Then
            moSendQueue = New EventQueueSelfThreadMessage(AddressOf OnSendQueue, Convert.ToInt32(Config.Item("MaxSendQueueMessages")), Convert.ToInt64(Config.Item("MaxSendQueueMemory")))
        Else
            moSendQueue = New EventQueueNoQueue(AddressOf OnSendQueue)
        End If

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::New " & GetDescription() & ", Server: " & pbServer, "T4Connection")

        ' Message logging is enabled by the connection's own "Log" flag or globally by the
        ' "ConnectionLog" app setting of "-1".
        If CBool(poConfig.Item("Log")) OrElse ConfigurationManager.AppSettings.Item("ConnectionLog") = "-1" Then
            moLog = New ConnectionLog(moConfig, SessionID, msName, pbServer, 0)
        End If

        ' Registers with goThread; Dispose undoes this with RemoveConnection.
        goThread.AddConnection(Me)
    End Sub

    Public Overrides Sub Dispose()
        ' mbDisposing also blocks RaiseDisconnected while teardown runs, so the Disconnect call
        ' below raises no Disconnected event from this path.
        If Not mbDisposing Then
            mbDisposing = True
            Try
                Trace.WriteLine("Connection::Dispose " & GetDescription() & ", Removing Connection", "T4Connection")
                ' The connection leaves goThread before it is disconnected and before its queue
                ' and log are released.
                goThread.RemoveConnection(Me)
                Disconnect()
                If moSendQueue IsNot Nothing Then
                    moSendQueue.Dispose()
                    moSendQueue = Nothing
                End If

                If moLog IsNot Nothing Then
                    moLog.Dispose()
                    moLog = Nothing
                End If

                ' Writes the usage line while mdConnectTime is still set, if it is set at all.
                LogUsage()
            Catch ex As Exception
                Try
                    Trace.WriteLine("Connection::Dispose " & GetDescription() & ", Error: " & ex.ToString, "T4Connection")
                Catch ' Ignore
                End Try
            End Try
            ' Clearing the flag at the end lets Dispose run again later.
            mbDisposing = False
        End If
    End Sub

    ''' <summary>
    ''' Only records intent. For clients, the actual connect happens on a later OnConnectTimer tick
    ''' once the throttling interval allows it.
    ''' </summary>
    Public Overrides Sub Connect()
        If goSwitchTrace.TraceVerbose Then
            With Me
                Trace.WriteLine("Connection::Connect " & GetDescription & "", "T4Connection")
            End With
        End If

        mbShouldBeConnected = True
    End Sub

    Public Overrides Sub Disconnect()
        ' Clearing intent first means that errors raised while the transport closes go down the
        ' quiet branch of StandardDisconnectOnError and raise no Disconnected event. It also stops
        ' OnConnectTimer from reconnecting.
        mbShouldBeConnected = False
        Try
            OnDisconnectRequest()
        Catch
        End Try
        mbExpectingDisconnect = False
    End Sub

    ''' <summary>
    ''' Returns False without queuing unless the link is up and ReadyForMessages is set. It returns
    ''' True once the message is queued, which does not mean it has been sent.
    ''' </summary>
    Public Overrides Function SendMessage(ByVal poMessage As Message) As Boolean
        If IsConnected Then
            If ReadyForMessages Then
                ' Outgoing connection settings always carry this instance's session ID. When the
                ' ID is replaced, the message is marked unprepared so the new value takes effect.
                If poMessage.MessageType = MessageType.ConnectionSettings Then
                    Dim loConStr As MsgConnectionSettings = TryCast(poMessage, MsgConnectionSettings)
                    If loConStr IsNot Nothing Then
                        With loConStr
                            If .SessionID <> SessionID Then
                                .SessionID = SessionID
                                .Unprepared()
                            End If
                        End With
                    End If
                End If
                ' The queue receives the clone from CreateBinaryClone, not the caller's message
                ' object.
                Dim loClone As MsgBinaryClone = poMessage.CreateBinaryClone()

                Try
                    ' The bounded queue throws when its count or memory limit would be exceeded.
                    ' That raises a backlog error event and tears the connection down.
                    moSendQueue.Enqueue(loClone)
                Catch ex As Exception
                    RaiseEventSendBacklogError(Me, ex.Message)
                    StandardDisconnectOnError("Connection::SendMessage", "Error", ex)
                    Return False
                End Try

                If moSendQueue IsNot Nothing Then
                    ' Records the highest queue depth since the last LogUsage and across the
                    ' connection's life. The pass-through queue always reports 0.
                    mlSendQueueCount = Math.Max(mlSendQueueCount, moSendQueue.Count)
                    mlSendQueuePeakCount = Math.Max(mlSendQueuePeakCount, moSendQueue.Count)
                    mlSendQueueSize = Math.Max(mlSendQueueSize, moSendQueue.Size)
                    mlSendQueuePeakSize = Math.Max(mlSendQueuePeakSize, moSendQueue.Size)
                End If
                Return True
            Else
                If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::SendMessage {0} ReadyForMessages=False", GetDescription()), "T4Connection")
                Return False
            End If
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::SendMessage {0} IsConnected=False", GetDescription()), "T4Connection")
            Return False
        End If
    End Function

    Public Overrides Function SendMessage(ByVal poMessages As ICollection) As Boolean
        ' Wraps the collection in one MessageArray so it travels as a single queued item.
        Dim loMsgArray As New MessageArray(poMessages)
        Return SendMessage(CType(loMsgArray, Message))
    End Function

    Private Sub OnSendQueue(ByVal poMsgs As ICollection)
        OnSendQueueImp(poMsgs)
    End Sub

    ''' <summary>
    ''' Send-queue callback. It sends according to Batching and records statistics for each
    ''' successful send. A failed send becomes an exception, which the Catch turns into a
    ''' disconnect. The queue hands over nothing more until SendComplete reaches CallbackComplete,
    ''' and this method does not call SendComplete after a successful send.
    ''' </summary>
    Private Function OnSendQueueImp(ByVal poMsgs As ICollection) As Boolean
        Dim lbRes As Boolean = True

        Try
            Dim loPerf As New PerformanceTimer(True)
            Dim liSize As Integer = 0
            Dim liCount As Integer = 0
            If mbConnected Then
                Select Case Batching
                    Case BatchSetting.Any
                        ' Any: the whole collection is compressed into one message, so one network
                        ' send covers the batch.
                        Dim loMsg As Message = MsgCompressed.Compress(poMsgs)
                        lbRes = OnSendMessage(loMsg)
                        If lbRes Then
                            ' Update statistics
                            liSize += loMsg.Length
                            liCount += 1
                            LogSend(loMsg)
                        End If

                    Case BatchSetting.AnyNoCompression, BatchSetting.DelayedAndBatched
                        ' Several messages go as one uncompressed MessageArray. A single message
                        ' goes on its own, and only the first non-Nothing item is sent.
                        If poMsgs.Count > 1 Then
                            Dim loMsgs As New MessageArray
                            loMsgs.AddRange(poMsgs)
                            lbRes = OnSendMessage(loMsgs)
                            If lbRes Then
                                ' Update statistics
                                liSize += CType(loMsgs, Message).Length
                                liCount += 1
                                LogSend(CType(loMsgs, Message))
                            End If
                        Else
                            For Each loMsg As Message In poMsgs
                                If loMsg IsNot Nothing Then
                                    lbRes = OnSendMessage(loMsg)
                                    If lbRes Then
                                        ' Update statistics
                                        liSize += loMsg.Length
                                        liCount += 1
                                        LogSend(loMsg)
                                    End If
                                    Exit For
                                End If
                            Next
                        End If

                    Case Else
                        ' Unbatched: each message is sent separately and lbRes is overwritten each
                        ' time, so the result reflects the last message sent.
                        For Each loMsg As Message In poMsgs
                            If loMsg IsNot Nothing Then
                                lbRes = OnSendMessage(loMsg)
                                If lbRes Then
                                    ' Update statistics
                                    liSize += loMsg.Length
                                    liCount += 1
                                    LogSend(loMsg)
                                End If
                            End If
                        Next
                End Select

                If lbRes Then
                    ' Statistics count network sends, so a compressed or array batch adds 1 to the
                    ' message count whatever the number of messages it contains.
                    LogMsgSent(liCount, liSize, loPerf.StopMilliseconds)
                Else
                    Throw New Exception("Failed to send message")
                End If
            Else
                Trace.WriteLine("Connection::OnSendQueueImp " & GetDescription() & " Failed to send message as not connected", "T4Connection")
                ' Not connected: the False tells the queue to stop handing out messages instead of
                ' sending the next one.
                SendComplete(False)
            End If
        Catch ex As Exception
            StandardDisconnectOnError("Connection::OnSendQueueImp", "Failed to send message", ex)
        End Try

        Return lbRes
    End Function

    Protected Sub SendComplete()
        SendComplete(True)
    End Sub

    ''' <summary>
    ''' Thread pool form of SendComplete().
    ''' </summary>
    Protected Sub SendComplete(ByVal state As Object)
        SendComplete(True)
    End Sub

    ''' <summary>
    ''' Releases the send queue for its next callback (True) or stops it (False). After Dispose the
    ''' queue is Nothing, so the call only writes a trace.
    ''' </summary>
    Protected Sub SendComplete(ByVal pbContinue As Boolean)
        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::SendComplete Continue: " & pbContinue.ToString & ", " & GetDescription(), "T4Connection")
        If moSendQueue IsNot Nothing Then
            moSendQueue.CallbackComplete(pbContinue)
        Else
            Trace.WriteLine("Connection::SendComplete No SendQueue!: " & pbContinue.ToString & ", " & GetDescription(), "T4Connection")
        End If
    End Sub

    ''' <summary>
    ''' Entry point for derived classes once a frame is decoded. It uses message version 0 for
    ''' logging.
    ''' </summary>
    Protected Sub ReceiveMessage(ByVal poMessage As Message, ByVal pbData As Byte())
        ReceiveMessage(poMessage, pbData, 0)
    End Sub

    Protected Sub ReceiveMessage(ByVal poMessage As Message, ByVal pbData As Byte(), ByVal piMsgVer As Short)
        ' Marks the last message arrival, then logs the raw bytes before dispatch, so the log
        ' holds the received form even of compressed or batched messages.
        mdLastMsgReceivedTime = HighResolutionDateTime.Now
        LogReceive(poMessage, pbData, piMsgVer)
        ReceiveMessageImp(poMessage, False)
    End Sub

    ''' <summary>
    ''' Dispatches one message. Batches and compressed messages recurse into their contents, and the
    ''' batch timer started here measures the time spent in handlers. The delay check applies only
    ''' when a receive queue exists and the caller asks for it.
    ''' </summary>
    Private Sub ReceiveMessageImp(ByVal poMessage As Message, ByVal pbCheckDelay As Boolean)
        Dim lbProcess As Boolean = True
        ' First Check the message time stamp against max delay queue limit.

        If moReceiveQueue IsNot Nothing Then
            If pbCheckDelay Then
                Dim ldDelay As Double = poMessage.TagAge
                ' Delay bands in milliseconds: above MaxReceiveQueueDelay it disconnects and drops
                ' the message, above 1000 it warns, above 10 it writes an info trace and above 1 a
                ' verbose trace. For example, an age of 250 with a limit of 5000 gives an info
                ' trace.
                If ldDelay > Convert.ToInt32(moConfig.Item("MaxReceiveQueueDelay")) Then
                    Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms longer than MaxReceiveQueueDelay: {3}, disconnecting.", GetDescription, poMessage.MessageType, ldDelay, moConfig.Item("MaxReceiveQueueDelay")), "Error")
                    StandardDisconnectOnError("Connection::ReceiveMessageImp", String.Format("Message [{0}] Delayed: {1:0.0}ms longer than MaxReceiveQueueDelay: {2}", poMessage.MessageType, ldDelay, moConfig.Item("MaxReceiveQueueDelay")), Nothing)
                    lbProcess = False
                ElseIf ldDelay > 1000 Then
                    Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription, poMessage.MessageType, ldDelay), "Warning")
                ElseIf ldDelay > 10 Then
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription, poMessage.MessageType, ldDelay), "T4Connection")
                ElseIf ldDelay > 1 Then
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::ReceiveMessageImp {0} Message [{1}] Delayed: {2:0.0}ms", GetDescription, poMessage.MessageType, ldDelay), "T4Connection")
                End If
            End If
        End If

        If lbProcess Then
            ' The Message delay is within limits, so process it.
            If moPerfBatchTimer Is Nothing Then moPerfBatchTimer = New PerformanceTimer(True)

            Select Case poMessage.MessageType
                Case MessageType.Heartbeat
                    ProcessHeartbeat(poMessage)
                Case MessageType.HeartbeatResponse
                    ProcessHeartbeatResponse(poMessage)
                Case MessageType.DisconnectAll
                    ' The peer announced a disconnect, so the coming errors are traced at the
                    ' quieter category and OnConnectTimer waits until RaiseDisconnected clears the
                    ' flag.
                    ExpectingDisconnect = True
                Case MessageType.ConnectionSettings
                    Dim loConnectionSettings As MsgConnectionSettings = CType(poMessage, MsgConnectionSettings)
                    ' Recomputed from the base value each time, so repeated settings messages from
                    ' a peer with a debugger attached give ten times the base, not compounding
                    ' powers of ten.
                    miHeartbeatInterval = miBaseHeartbeatInterval
                    If loConnectionSettings.DebuggerIsAttached Then
                        miHeartbeatInterval *= 10
                        InfoTrace(String.Format("Connection::ReceiveMessageImp [{0}] DebuggerIsAttached", GetDescription))
                    End If
                    msRemoteSessionID = loConnectionSettings.SessionID
                    If msRemoteSessionID Is Nothing Then msRemoteSessionID = ""
                    menRemoteApplication = loConnectionSettings.Application
                    msRemoteServerName = loConnectionSettings.ServerName
                    If msRemoteServerName Is Nothing Then msRemoteServerName = ""
                    msRemoteProcessID = loConnectionSettings.ProcessID
                    If msRemoteProcessID Is Nothing Then msRemoteProcessID = ""
                    If moLog IsNot Nothing Then
                        ' The log identifies the peer by its reported server name and falls back
                        ' to HostAddress when the name is empty.
                        Dim lsHost As String = msRemoteServerName
                        If lsHost = "" Then
                            lsHost = HostAddress
                        End If
                        moLog.SetPeerIdentity(msRemoteSessionID, menRemoteApplication, lsHost, msRemoteProcessID)
                    End If
                    RaiseMessage(poMessage)
                Case MessageType.MsgBatch
                    ' Pick up as each message is listed within the Batch.
                    Dim loBatch As MessageArray = CType(poMessage, MessageArray)
                    For Each loChild As Message In loBatch
                        ReceiveMessageImp(loChild, False)
                    Next

                    ' Batch completion is signalled without logging, so the counts from the
                    ' batch's children stay in the current window until the outer caller reports
                    ' them.
                    RaiseMessageBatchCompleteImp(False)

                Case MessageType.MsgCompressed
                    ' Decompresses to a Batch, so treat as a Batch.  The Decompress Message includes Performance logging for both compressed and decompressed length.
                    Dim loCompressed As MsgCompressed = CType(poMessage, MsgCompressed)
                    ' Decompressing yields a message that is dispatched again, usually a batch, so
                    ' its children are raised individually.
                    ReceiveMessageImp(loCompressed.Message, False)

                Case Else
                    RaiseMessage(poMessage)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only the first released message is checked against the delay limits, since later ones in the
    ''' same collection arrived with it. Messages still waiting when the link drops are skipped, and
    ''' one batch-complete report follows.
    ''' </summary>
    Private Sub OnReceiveQueue(ByVal poMsgs As ICollection)
        ' The Queue is now calling back, after releasing a bunch of messages, fiorst ensure delays mnoitored and checked.
        Dim lbCheckDelay As Boolean = True
        For Each loMsg As Message In poMsgs
            If IsConnected Then
                ReceiveMessageImp(loMsg, lbCheckDelay)
                lbCheckDelay = False
            End If
        Next

        RaiseMessageBatchCompleteImp()
    End Sub

    Private Sub RaiseMessage(ByVal poMessage As Message)
        ' Raise the Message to the Foreground in a batch
        ' Accumulate Messages in a Batch performnace summary
        miPerfBatchCount += 1
        miPerfBatchLength += poMessage.Length

        Try
            RaiseEventMessage(Me, poMessage)
        Catch ex As OutOfMemoryException
            Trace.WriteLine(String.Format("Connection::RaiseMessage [{0}], MsgType: {1}, Length: {2}, Error in Message handler: {3}", GetDescription(), poMessage.MessageType, poMessage.Length, ex.ToString), GetDisconnectErrorCatagory)
        Catch ex As Exception
            Trace.WriteLine("Connection::RaiseMessage " & GetDescription & " Error in Message handler: " & ex.ToString, "Error")
        End Try
    End Sub

    Protected Sub RaiseMessageBatchComplete()
        RaiseMessageBatchCompleteImp()
    End Sub

    ''' <summary>
    ''' With pbLog False it does nothing, which leaves nested batch counts accumulating. Otherwise
    ''' it reports duration, count and length, then resets the timer and counters for the next
    ''' batch.
    ''' </summary>
    Private Sub RaiseMessageBatchCompleteImp(Optional pbLog As Boolean = True)
        If pbLog Then
            If miPerfBatchCount > 0 Then
                ' StopMilliseconds ends the timer, and later reads use ElapsedMilliseconds. Over
                ' 1000 ms writes a warning, over 10 ms an info trace, and shorter times a verbose
                ' trace.
                If moPerfBatchTimer.StopMilliseconds > 1000 Then
                    Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Warning")
                ElseIf moPerfBatchTimer.ElapsedMilliseconds > 10 Then
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Timing")
                Else
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::RaiseMessageBatchComplete {0} Duration: {1:0.0}ms, Count: {2}, Length: {3}", GetDescription, moPerfBatchTimer.ElapsedMilliseconds, miPerfBatchCount, miPerfBatchLength), "Timing")
                End If
                LogMsgReceive(miPerfBatchCount, miPerfBatchLength, moPerfBatchTimer.ElapsedMilliseconds)
            End If
            moPerfBatchTimer = Nothing
            miPerfBatchCount = 0
            miPerfBatchLength = 0
        End If
    End Sub

    ''' <summary>
    ''' Common failure path. It stops the send queue and, if the connection should be up, raises a
    ''' disconnect with the reason, adding the socket error code when there is one. Otherwise the
    ''' failure is only traced. Errors inside this method are traced and not rethrown.
    ''' </summary>
    Protected Sub StandardDisconnectOnError(ByVal psMethod As String, ByVal psErrorMessage As String, ByVal poEx As Exception)
        Try
            If goSwitchTrace.TraceVerbose Then
                If poEx Is Nothing Then
                    Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), "T4Connection")
                Else
                    Trace.WriteLine(String.Format("StandardDisconnectOnError {0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
                End If
            End If

            If Not mbInStandardDisconnectOnError Then
                Try
                    mbInStandardDisconnectOnError = True
                    '   Advise
                    SendComplete(False)

                    ' Related Connection Failure messages.
                    If mbShouldBeConnected Then
                        ' An announced disconnect still raises RaiseDisconnected, but its trace
                        ' goes to the info category instead of the disconnect category.
                        If mbExpectingDisconnect Then
                            If goSwitchTrace.TraceInfo Then
                                If poEx Is Nothing Then
                                    Trace.WriteLine(String.Format("{0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), "T4Connection")
                                Else
                                    Trace.WriteLine(String.Format("{0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
                                End If
                            End If
                        Else
                            If poEx Is Nothing Then
                                Trace.WriteLine(String.Format("{0} {1}\n\r{2}", psMethod, GetDescription(), psErrorMessage), GetDisconnectErrorCatagory)
                            Else
                                Trace.WriteLine(String.Format("{0} {1}\n\r{2}: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), GetDisconnectErrorCatagory)
                            End If
                        End If
                        Dim loSocketEx As SocketException = TryCast(poEx, SocketException)
                        ' For example, a reason "Error" with a connection reset becomes "Error
                        ' [ErrorCode: n]", where n is the numeric SocketError value.
                        If loSocketEx IsNot Nothing Then psErrorMessage = String.Format("{0} [ErrorCode: {1}]", psErrorMessage, CInt(loSocketEx.SocketErrorCode))
                        ' Runs synchronously on the failing thread, unlike the thread pool path
                        ' used by the heartbeat timeout.
                        RaiseDisconnected(psErrorMessage)
                    Else
                        If goSwitchTrace.TraceInfo Then
                            If poEx Is Nothing Then
                                Trace.WriteLine(String.Format("{0} {1}\n\r{2} while shouldn't be connected or expecting disconnect", psMethod, GetDescription(), psErrorMessage), "T4Connection")
                            Else
                                Trace.WriteLine(String.Format("{0} {1}\n\r{2} while shouldn't be connected or expecting disconnect: {3}", psMethod, GetDescription(), psErrorMessage, poEx.ToString), "T4Connection")
                            End If
                        End If
                    End If
                Finally
                    mbInStandardDisconnectOnError = False
                End Try
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Connection::StandardDisconnectOnError {0}\n\rError: {1}", GetDescription(), ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Client reconnect tick. A connect is requested only when one is wanted, no link exists, no
    ''' disconnect is in progress or announced, and at least one heartbeat interval has passed since
    ''' the last attempt. For example, with 2000 ms an attempt at time t blocks another until after
    ''' t+2s.
    ''' </summary>
    Friend Sub OnConnectTimer()
        Try

            If Not mbServer AndAlso mbShouldBeConnected AndAlso Not IsConnected AndAlso Not mbDisconnecting AndAlso Not mbExpectingDisconnect AndAlso (HighResolutionDateTime.Now > mdLastConnectionAttempt.AddMilliseconds(miHeartbeatInterval)) Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::OnConnectTimer " & GetDescription() & " Calling OnConnectRequest", "T4Connection")
                ' Heartbeat counters and timestamps are reset before each attempt, so a new link
                ' does not inherit a timeout from the previous one.
                miPendingHeartbeats = 0
                ResetReceiveHeartbeat()
                ResetSendHeartbeat()
                mdLastConnectionAttempt = HighResolutionDateTime.Now
                mbExpectingDisconnect = False
                OnConnectRequest()
            End If
        Catch ex As Exception
            Trace.WriteLine("Connection::OnConnectTimer " & GetDescription() & " Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Derived classes call this to show that data arrived; it restarts the data timeout count.
    ''' </summary>
    Protected Sub ResetReceiveHeartbeat()
        miHeartbeatReceiveCounter = 0
        mdLastDataReceivedTime = HighResolutionDateTime.Now
    End Sub

    Protected Sub ResetSendHeartbeat()
        miHeartbeatSendCounter = 0
        mdLastMsgSentTime = HighResolutionDateTime.Now
    End Sub

    ''' <summary>
    ''' Heartbeat tick. It runs only on a live link with MaxPendingHeartbeats above zero and no
    ''' disconnect in progress or announced. It disconnects when nothing has been received for too
    ''' long and otherwise sends a heartbeat when one is due.
    ''' </summary>
    Friend Sub OnHeartbeatTimer()
        Try
            If IsConnected AndAlso Convert.ToInt32(moConfig.Item("MaxPendingHeartbeats")) > 0 AndAlso Not mbDisconnecting AndAlso Not mbExpectingDisconnect Then
                miHeartbeatReceiveCounter += 1
                miHeartbeatSendCounter += 1
                If ReadyForMessages Then
                    ' The limit is MaxPendingHeartbeats times the interval over 1000, compared
                    ' with the tick count. For example, 3 and 2000 ms give 6, so the seventh tick
                    ' without ResetReceiveHeartbeat disconnects.
                    If miHeartbeatReceiveCounter > (Convert.ToInt32(moConfig.Item("MaxPendingHeartbeats")) * miHeartbeatInterval) / 1000 Then
                        Trace.WriteLine("Connection::OnHeartbeatTimer " & GetDescription() & " Too long since last data received [" & Format(mdLastDataReceivedTime, "dd MMM yyyy HH:mm:ss") & "], Count: " & miHeartbeatReceiveCounter & " - disconnecting", GetDisconnectErrorCatagory)
                        OnDisconnectRequest() ' Force Close here, as Wndows TCP stack may not notice the disconnection for some time.  It does snd fires new conenct, but doesn't do a disconnect.
                        ' The disconnect is raised on the thread pool so this timer callback does
                        ' not wait for Disconnected handlers.
                        RaiseDisconnectedThread("OnHeartbeatTimer: Too long since last data received")
                    Else
                        If IsConnected Then
                            ' Due when the send tick count reaches the interval in seconds (2000
                            ' ms gives 2), or when the last successful attempt is older than one
                            ' interval.
                            If miHeartbeatSendCounter >= (miHeartbeatInterval / 1000) OrElse mdLastHeartbeatAttempt.AddMilliseconds(miHeartbeatInterval) < HighResolutionDateTime.Now Then
                                Dim loMsg As New MsgHeartbeat()
                                ' The local timestamp in ticks lets the receiver compute the clock
                                ' offset in ProcessHeartbeat.
                                loMsg.TimeStamp = HighResolutionDateTime.Now.Ticks
                                Dim lbSent As Boolean = False
                                ' A handler may send the heartbeat itself and set lbSent.
                                ' Otherwise the heartbeat goes through the normal send queue, and
                                ' the attempt time is updated only if queuing succeeded.
                                RaiseEventHeartbeatSendNeeded(Me, loMsg, lbSent)
                                If lbSent Then
                                    mdLastHeartbeatAttempt = HighResolutionDateTime.Now
                                Else
                                    If SendMessage(loMsg) Then mdLastHeartbeatAttempt = HighResolutionDateTime.Now
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Log Usage once a minute, in case the application is closed down.
            If mdLastUsageTime.AddMinutes(1) < HighResolutionDateTime.Now Then LogUsage()
        Catch ex As Exception
            Trace.WriteLine("Connection::OnHeartbeatTimer " & GetDescription() & " Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one usage line for the current window and clears the window counters; the "Total"
    ''' counters are kept. It is silent while a debugger is attached, or when under 1 KB moved each
    ''' way and nothing was queued.
    ''' </summary>
    Private Sub LogUsage()
        If mdConnectTime.Ticks > 0 Then
            Dim lbLog As Boolean = False
            If mlDataSent > 1024 OrElse mlDataReceived > 1024 OrElse mlSendQueueCount > 0 Then lbLog = True
            If Not Debugger.IsAttached Then
                ' Rates assume a one-minute window. For example, 61440 bytes sent gives 60 kb,
                ' divided by 60 is 1, and times 8 is 8 kbit/s. The queue values print as window
                ' maximum over all-time peak.
                If lbLog Then Trace.WriteLine(String.Format("Usage {0} MsgSent: {1:#,###,##0}/{2:#,###,##0}, DataSent: {3:#,###,##0}/{4:#,###,##0}kb, MsgRec: {5:#,###,##0}/{6:#,###,##0}, DataRec: {7:#,###,##0}/{8:#,###,##0}kb, Time Connected: {9}, AvgSent: {10:#,###,##0}kbitsps, AvgRec: {11:#,###,##0}kbitsps, SendQueueCount: {12:#,###,##0}/{13:#,###,##0}, SendQueueSize: {14:#,###,##0}/{15:#,###,##0}kb", GetDescription, mlMsgSent, mlMsgSentTotal, mlDataSent / 1024, mlDataSentTotal / 1024, mlMsgReceived, mlMsgReceivedTotal, mlDataReceived / 1024, mlDataReceivedTotal / 1024, HighResolutionDateTime.Now.Subtract(mdConnectTime), mlDataSent / 1024 / 60 * 8, mlDataReceived / 1024 / 60 * 8, mlSendQueueCount, mlSendQueuePeakCount, mlSendQueueSize / 1024, mlSendQueuePeakSize / 1024), "T4Connection")
            End If
            mdLastUsageTime = HighResolutionDateTime.Now
            mlMsgSent = 0
            mlDataSent = 0
            mlMsgReceived = 0
            mlDataReceived = 0
            mlSendQueueCount = 0
            mlSendQueueSize = 0
        End If
    End Sub

    Protected Sub RaiseConnected()
        ' Called by derived classes once the transport is up. It restarts the heartbeat counts,
        ' the usage window and the per-connection totals before setting mbConnected and raising
        ' Connected.
        ResetSendHeartbeat()
        ResetReceiveHeartbeat()
        mdLastMsgReceivedTime = HighResolutionDateTime.Now
        mdLastUsageTime = HighResolutionDateTime.Now
        mdConnectTime = HighResolutionDateTime.Now

        mlMsgSent = 0
        mlMsgSentTotal = 0
        mlDataSent = 0
        mlDataSentTotal = 0
        mlMsgReceived = 0
        mlMsgReceivedTotal = 0
        mlDataReceived = 0
        mlDataReceivedTotal = 0

        ' The flag is set before the event, so Connected handlers can already send, provided
        ' ReadyForMessages is set.
        mbConnected = True

        RaiseEventConnected(Me)
    End Sub

    Protected Sub RaiseDisconnectedThread(ByVal psReason As String)
        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::RaiseDisconnectedThread " & GetDescription(), "T4Connection")
        ' Raises the disconnect on a thread pool thread, passing the reason as the work item's
        ' state.
        ThreadPool.QueueUserWorkItem(AddressOf RaiseDisconnected, psReason)
    End Sub

    ''' <summary>
    ''' Runs once per disconnect because of mbDisconnecting, and never during Dispose. It closes the
    ''' transport and raises Disconnected or ConnectFailed. A handler that clears lbReconnect stops
    ''' further reconnect attempts.
    ''' </summary>
    Protected Sub RaiseDisconnected(ByVal psReason As Object)
        If Not mbDisconnecting AndAlso Not mbDisposing Then
            mbDisconnecting = True
            Trace.WriteLine(String.Format("Connection::RaiseDisconnected {0} Reason: {1}", GetDescription(), psReason), "T4Connection")

            Try
                LogUsage()
                ' Zero connect time marks the usage window as closed, so later LogUsage calls
                ' write nothing until RaiseConnected.
                mdConnectTime = New Date(0)
                Dim lbReconnect As Boolean = True
                ' A link that was up reports Disconnected. A failed attempt that never reached
                ' RaiseConnected reports ConnectFailed.
                If mbConnected Then
                    mbConnected = False
                    OnDisconnectRequest()
                    RaiseEventDisconnected(Me, CStr(psReason), lbReconnect)
                Else
                    OnDisconnectRequest()
                    RaiseEventConnectFailed(Me, CStr(psReason), lbReconnect)
                End If
                If Not lbReconnect Then
                    mbShouldBeConnected = False
                End If
            Catch ex As Exception
                Trace.WriteLine("Connection::RaiseDisconnected " & GetDescription() & " Error: " & ex.ToString, "Error")
            End Try
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::RaiseDisconnected " & GetDescription() & " Finished", "T4Connection")
            mbDisconnecting = False
            ' Clearing the announced-disconnect flag lets OnConnectTimer try again on a later
            ' tick.
            mbExpectingDisconnect = False
        End If
    End Sub

    ''' <summary>
    ''' Asks handlers to accept the remote name and domain. Unless a handler sets the flag, the
    ''' answer is to reject.
    ''' </summary>
    Protected Function RaiseVerify(ByVal psRemoteName As String, ByVal psDomainName As String) As Boolean
        Dim lbAccept As Boolean = False
        RaiseEventVerify(psRemoteName, psDomainName, lbAccept)
        Return lbAccept
    End Function

    ''' <summary>
    ''' Measures the clock offset from the peer's timestamp and answers the heartbeat if
    ''' RespondToHeartbeats is set. The offset is peer ticks minus local ticks, so a peer 5 seconds
    ''' ahead gives +50,000,000 ticks, which RemoteTime adds back.
    ''' </summary>
    Private Sub ProcessHeartbeat(ByVal poMessage As Message)
        Dim loMsg As MsgHeartbeat = CType(poMessage, MsgHeartbeat)
        Dim liSvrOldDiff As Long = mlServerTimeDiff
        Try
            ' [Server Time Difference] = [Server Time] - [Client Time]
            mlServerTimeDiff = loMsg.TimeStamp - HighResolutionDateTime.Now.Ticks
        Catch
            mlServerTimeDiff = 0
        End Try
        Dim loSvrDiff As New TimeSpan(mlServerTimeDiff)
        Dim loTimeDiffChg As New TimeSpan(mlServerTimeDiff - liSvrOldDiff)

        If Not Debugger.IsAttached Then
            ' Logs when the offset exceeds a day either way, or when it grew by more than 10 ms
            ' since the last heartbeat. A decrease is logged only in verbose mode.
            If Math.Abs(loSvrDiff.TotalDays) > 1 OrElse loTimeDiffChg.TotalMilliseconds > 10 Then
                Trace.WriteLine("Connection::ProcessHeartbeat " & GetDescription() & " TimeDiff: " & loSvrDiff.ToString & ", Change: " & loTimeDiffChg.ToString, "T4Connection")
            ElseIf goSwitchTrace.TraceVerbose Then
                Trace.WriteLine("Connection::ProcessHeartbeat " & GetDescription() & " TimeDiff: " & loSvrDiff.ToString & ", Change: " & loTimeDiffChg.ToString, "T4Connection")
            End If
        End If

        If RespondToHeartbeats Then
            Dim loResponse As New DALLEDEX.Messages.MsgHeartbeatResponse
            ' The response echoes the original timestamp, so the sender can match it to its
            ' heartbeat.
            loResponse.TimeStamp = loMsg.TimeStamp
            SendMessage(loResponse)
        End If
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
    End Sub

    ''' <summary>
    ''' Failures on connections that never got an address, or whose disconnect was announced, go to
    ''' the info category instead of the configured disconnect category, which defaults to "Error".
    ''' </summary>
    Protected Function GetDisconnectErrorCatagory() As String
        If HostAddress = mcsUninitialisedIP OrElse ExpectingDisconnect Then
            Return "T4Connection"
        Else
            Return msDisconnectTrace
        End If
    End Function

    Protected Function GetDescription() As String
        ' Type name with "Connection" removed, case-insensitively; for example, a class named
        ' TcpClientConnection shows as "TcpClient".
        Return String.Format("<desc type=""{0}"" src=""{1}"" dest=""{2}"" id=""{3}"" name=""{4}"" />", Replace(Me.GetType.Name, "Connection", "", 1, -1, CompareMethod.Text), Environment.MachineName, HostAddress, SessionID, Name)
    End Function

    Public Overrides ReadOnly Property HostAddress() As String
        Get
            Return msHostAddress
        End Get
    End Property

    Public Overrides ReadOnly Property LocalAddress() As String
        Get
            Return msLocalAddress
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteAddress() As String
        Get
            Return msRemoteAddress
        End Get
    End Property

    Protected ReadOnly Property Server() As Boolean
        Get
            Return mbServer
        End Get
    End Property

    Friend ReadOnly Property Config() As ConnectionServer
        Get
            Return moConfig
        End Get
    End Property

    Public Overrides ReadOnly Property SessionID() As String
        Get
            Return msSessionID
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteSessionID() As String
        Get
            Return msRemoteSessionID
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteApplication() As Application
        Get
            Return menRemoteApplication
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteServerName As String
        Get
            Return msRemoteServerName
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteProcessID As String
        Get
            Return msRemoteProcessID
        End Get
    End Property

    Public Overrides ReadOnly Property ConnectTime As Date
        Get
            Return mdConnectTime
        End Get
    End Property

    Public Overrides Sub SetLogIdentity(psFirm As String, psUsername As String)
        If moLog IsNot Nothing Then moLog.SetUserIdentity(psFirm, psUsername)
    End Sub

    Public Overrides Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal value As String)
            ' Renames the log only when the name actually changes.
            If msName <> value Then
                msName = value
                If moLog IsNot Nothing Then moLog.Rename(value)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return mbConnected
        End Get
    End Property

    Public Overrides ReadOnly Property ShouldBeConnected() As Boolean
        Get
            Return mbShouldBeConnected
        End Get
    End Property

    Public Overrides ReadOnly Property PendingHeartbeats() As Integer
        Get
            Return miPendingHeartbeats
        End Get
    End Property

    ''' <summary>
    ''' Gate for SendMessage and heartbeat processing. The link can be connected but not ready, and
    ''' SendMessage then returns False.
    ''' </summary>
    Public Overrides Property ReadyForMessages() As Boolean
        Get
            Return mbReadyForMessages
        End Get
        Set(ByVal value As Boolean)
            If mbReadyForMessages <> value Then
                mbReadyForMessages = value
            End If
        End Set
    End Property

    Public Overrides Function RemoteTime() As Date
        ' Estimates the peer's current clock from the last heartbeat offset; the offset is 0 until
        ' a heartbeat arrives.
        Return HighResolutionDateTime.Now.AddTicks(mlServerTimeDiff)
    End Function

    Public Overrides Function RemoteTime(ByVal pdTime As Date) As Date
        Return pdTime.AddTicks(mlServerTimeDiff)
    End Function

    Public Overrides Property ExpectingDisconnect() As Boolean
        Get
            Return mbExpectingDisconnect
        End Get
        Set(ByVal value As Boolean)
            If mbExpectingDisconnect <> value Then
                mbExpectingDisconnect = value
                If mbExpectingDisconnect AndAlso goSwitchTrace.TraceInfo Then Trace.WriteLine("Connection::ExpectingDisconnect " & GetDescription() & "", "T4Connection")
            End If
        End Set
    End Property

    Public Overrides Property RespondToHeartbeats() As Boolean
        Get
            Return mbRespondToHeartbeats
        End Get
        Set(ByVal value As Boolean)
            mbRespondToHeartbeats = value
        End Set
    End Property

    Public Overrides ReadOnly Property MessagesSent() As Long
        Get
            Return mlMsgSentTotal
        End Get
    End Property

    Public Overrides ReadOnly Property MessagesReceived() As Long
        Get
            Return mlMsgReceivedTotal
        End Get
    End Property

    Public Overrides ReadOnly Property BytesSent() As Long
        Get
            Return mlDataSentTotal
        End Get
    End Property

    Public Overrides ReadOnly Property BytesReceived() As Long
        Get
            Return mlDataReceivedTotal
        End Get
    End Property

    Public Overrides ReadOnly Property PeakSendQueueCount() As Long
        Get
            Return mlSendQueuePeakCount
        End Get
    End Property

    Public Overrides ReadOnly Property PeakSendQueueSize() As Long
        Get
            Return mlSendQueuePeakSize
        End Get
    End Property

    Public Overrides ReadOnly Property SendQueueCount() As Long
        Get
            Return mlSendQueueCount
        End Get
    End Property

    Public Overrides ReadOnly Property SendQueueSize() As Long
        Get
            Return mlSendQueueSize
        End Get
    End Property

    ''' <summary>
    ''' Also sets how the send queue releases messages: one per callback for None, the whole backlog
    ''' at once for every other setting.
    ''' </summary>
    Public Overrides Property Batching As BatchSetting
        Get
            Return menBatching
        End Get
        Set(ByVal value As BatchSetting)
            menBatching = value
            If moSendQueue IsNot Nothing Then
                Select Case menBatching
                    Case BatchSetting.None
                        moSendQueue.OneMessagesPerCallback = True
                    Case Else  ' These options mean that any messages that are sitting in the queue, can be batched immediately
                        moSendQueue.OneMessagesPerCallback = False
                End Select
            End If
        End Set
    End Property

#Region " Logging to Event Log "
    Private Sub LogSend(ByVal poMessage As Message)
        ' Logs the form actually sent, such as a compressed or array message, not the individual
        ' messages it contains.
        If moLog IsNot Nothing Then moLog.LogMessage(poMessage, LogMessageType.Send, poMessage.Bytes)
    End Sub

    Private Sub LogSend(ByVal poMsgs As ICollection)
        If moLog IsNot Nothing Then
            For Each loMsg As Message In poMsgs
                moLog.LogMessage(loMsg, LogMessageType.Send, loMsg.Bytes)
            Next
        End If
    End Sub

    Private Sub LogReceive(ByVal poMessage As Message, ByVal pbData As Byte(), ByVal piMsgVer As Short)
        If moLog IsNot Nothing Then moLog.LogMessage(poMessage, LogMessageType.Receive, pbData, piMsgVer)
    End Sub
#End Region

#Region " Performance Monitoring "
    ''' <summary>Update the Pherformance metric counters</summary>
    Public Overrides Sub LogMsgSent(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
        ' Adds to the current usage window and to the per-connection totals, then raises the
        ' performance event for listeners.
        mlMsgSent += piCount
        mlMsgSentTotal += piCount

        mlDataSent += piLength
        mlDataSentTotal += piLength

        RaiseEventMsgSentPerformance(piCount, piLength, pdecMilliseconds)
    End Sub

    Public Overrides Sub LogMsgReceive(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
        mlMsgReceived += piCount
        mlMsgReceivedTotal += piCount

        mlDataReceived += piLength
        mlDataReceivedTotal += piLength

        RaiseEventMsgReceivePerformance(piCount, piLength, pdecMilliseconds)
    End Sub
#End Region

    ''' <summary>
    ''' Send queue contract used by BaseConnection. Size reports queued bytes, and CallbackComplete
    ''' is called when the connection finishes a callback, to release more messages or stop.
    ''' </summary>
    Public MustInherit Class EventQueueBaseConnection
        Inherits EventQueue

        ''' <summary>
        ''' True hands the callback one message at a time. False lets a callback receive every
        ''' message available.
        ''' </summary>
        Public OneMessagesPerCallback As Boolean = True

        Public MustOverride ReadOnly Property Size As Long
        Public MustOverride Sub CallbackComplete(ByVal pbContinue As Boolean)

        Public Sub New(ByVal psName As String, ByVal poCallbacks As EventQueue.OnMessages)
            MyBase.New(psName, poCallbacks)
        End Sub

    End Class

    ''' <summary>
    ''' Pass-through queue. Messages normally go straight to the callback on the caller's thread,
    ''' Count and Size always report 0, and the holding array only comes into play in one-at-a-time
    ''' mode.
    ''' </summary>
    Public Class EventQueueNoQueue
        Inherits EventQueueBaseConnection

        Private moQueue() As Object = {}

        Public Sub New(ByVal poCallbacks As OnMessages)
            MyBase.New("BaseConnection::NoQueue", poCallbacks)
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property Size As Long
            Get
                Return 0
            End Get
        End Property

        Public Overrides Sub Enqueue(ByVal poMsg As Object)
            EnqueueRange({poMsg})
        End Sub

        Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
            If OneMessagesPerCallback Then
                ' In one-at-a-time mode, the first incoming message goes to the callback now, and
                ' moQueue is rebuilt from its own tail plus the incoming collection.
                If poMsgs.Count > 1 OrElse moQueue.Length > 1 Then
                    ' Too much for straight through, so Queue and release the first one.
                    Dim loOut As Message = poMsgs(0)

                    moQueue = moQueue.Skip(1).Concat(poMsgs).ToArray

                    ExecuteCallback({loOut})
                Else
                    ' Only one message in an empty input queue, so go straight to callback.
                    ExecuteCallback(poMsgs)
                End If
            Else
                ' Unqueued callback.
                ExecuteCallback(poMsgs)
            End If
        End Sub

        ''' <summary>
        ''' Callback exceptions are traced and swallowed so the enqueuing caller is not affected.
        ''' </summary>
        Private Sub ExecuteCallback(poMsgs As ICollection)
            Try
                moCallbacks(poMsgs)
            Catch ex As Exception
                Trace.WriteLine(String.Format("Connection::EventQueueNoQueue::ExecuteCallback Error: {0}", ex.ToString), "Error")
            End Try
        End Sub

        Public Overrides Sub CallbackComplete(pbContinue As Boolean)
            ' Only continues while moQueue holds more than one element, taking its first one.
            If pbContinue AndAlso moQueue.Length > 1 Then
                Dim loOut As Message = moQueue(0)
                moQueue = moQueue.Skip(1).ToArray

                ExecuteCallback({loOut})
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Bounded queue with at most one callback outstanding. While mbAsyncThread is set, new
    ''' messages are stored, and each CallbackComplete releases the next one or the whole backlog.
    ''' It throws when the count or byte limits would be exceeded, which SendMessage turns into a
    ''' disconnect.
    ''' </summary>
    Public Class EventQueueSelfThreadMessage
        Inherits EventQueueBaseConnection

        Private moList As New ArrayList
        ''' <summary>
        ''' True from the moment a callback is handed messages until CallbackComplete finds nothing
        ''' left or is told to stop.
        ''' </summary>
        Private mbAsyncThread As Boolean
        Private mlSize As Long = 0
        Private miMaxCount As Integer
        Private mlMaxSize As Long

        Public Sub New(ByVal poCallbacks As EventQueue.OnMessages, ByVal piMaxCount As Integer, ByVal plMaxSize As Long)
            MyBase.New("BaseConnection::SelfThread", poCallbacks)
            miMaxCount = piMaxCount
            mlMaxSize = plMaxSize
        End Sub

        ''' <summary>
        ''' After the base join, waits up to 5 seconds, checking every 5 ms, for queued messages to
        ''' drain while a callback is still outstanding.
        ''' </summary>
        Public Overrides Sub JoinAndDispose()
            MyBase.JoinAndDispose()
            Dim ldMax As Date = HighResolutionDateTime.Now.AddSeconds(5)
            Do While moList.Count > 0 AndAlso mbAsyncThread AndAlso HighResolutionDateTime.Now < ldMax
                Thread.Sleep(5)
            Loop
        End Sub

        Public Overrides Sub Dispose()
            MyBase.Dispose()
        End Sub

        Public Overrides Sub Enqueue(ByVal poMsg As Object)
            EnqueueRange({poMsg})
        End Sub

        Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
            ' Enqueuing and CallbackComplete share the SyncCtl lock, and the callback is invoked
            ' while that lock is held.
            SyncCtl.EnterLock("Connection::EnqueueRange")
            Try
                ' With a callback outstanding, messages wait in the list, keeping order and the
                ' one-callback-at-a-time rule.
                If mbAsyncThread Then
                    ' In a thread, just queue for later
                    QueueMessages(poMsgs)
                ElseIf poMsgs.Count > 1 AndAlso OneMessagesPerCallback Then
                    ' Too much for straight through, so Queue  and release the first one.
                    Dim loOut As New ArrayList
                    Dim loMsgs As New ArrayList
                    For Each loMsg As Message In poMsgs
                        ' Keeps the first message for the callback now and queues the rest,
                        ' subject to the limits.
                        If loOut.Count < 1 Then loOut.Add(loMsg) Else loMsgs.Add(loMsg)
                    Next

                    ' Queuing happens before the callback, so an overflow throws before anything
                    ' is sent.
                    QueueMessages(loMsgs)
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing some [{0}] messages", loOut.Count), "T4Connection")
                    mbAsyncThread = True
                    ExecuteCallback(loOut)
                Else
                    ' Only one message in an empty input queue, so go straight to callback below.
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::EnqueueRange Executing all [{0}] messages", poMsgs.Count), "T4Connection")
                    mbAsyncThread = True
                    ExecuteCallback(poMsgs)
                End If
            Finally
                SyncCtl.ExitLock("Connection::EnqueueRange")
            End Try
        End Sub

        Private Sub QueueMessages(ByVal poMsgs As ICollection)
            ' Check overflow conditions.
            If Count + poMsgs.Count > miMaxCount Then
                Throw New Exception(String.Format("Adding [{0}] messages to [{1}] already queued would exceed max queue count of [{2}]", poMsgs.Count, Count, miMaxCount))
            Else
                Dim llSize As Long = 0
                For Each loMsg As Message In poMsgs
                    llSize += loMsg.Length
                Next

                ' Byte check on the total length of the incoming messages; on success both the
                ' list and mlSize grow together.
                If Size + llSize > mlMaxSize Then
                    Throw New Exception(String.Format("Adding [{0:#,###,##0} bytes] messages to [{1:#,###,##0} bytes] already queued would exceed max queue size of [{2:#,###,##0} bytes]", llSize, Size, mlMaxSize))
                Else
                    mlSize += llSize
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::QueueMessages Adding [{0}, {1:#,###,##0} bytes] messages to [{2}, {3:#,###,##0} bytes] already queued", poMsgs.Count, llSize, Count, Size), "T4Connection")
                    moList.AddRange(poMsgs)
                End If
            End If
        End Sub

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        Public Overrides ReadOnly Property Size As Long
            Get
                Return mlSize
            End Get
        End Property

        Private Sub ExecuteCallback(ByVal poMsgs As ICollection)
            Try
                moCallbacks(poMsgs)
            Catch ex As Exception
                Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::ExecuteCallback Error: {0}", ex.ToString), "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Releases the next message when continuing in one-at-a-time mode, or the whole backlog as
        ''' one collection otherwise, keeping mlSize equal to the bytes still listed. A stop request
        ''' or an empty list clears mbAsyncThread, so the next enqueue calls back directly.
        ''' </summary>
        Public Overrides Sub CallbackComplete(ByVal pbContinue As Boolean)
            SyncCtl.EnterLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
            Try
                If pbContinue Then
                    ' Needs more than one item to take the one-at-a-time path; a single remaining
                    ' item is handed over by the branch below.
                    If moList.Count > 1 AndAlso OneMessagesPerCallback Then
                        ' Get the next item
                        Dim loItem() As Object = {moList.Item(0)}
                        moList.RemoveAt(0)
                        Dim llSize As Long = CType(loItem(0), Message).Length
                        mlSize -= llSize

                        If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing some [{0}, {1:#,###,##0} bytes] messages", loItem.Length, llSize), "T4Connection")
                        mbAsyncThread = True
                        ExecuteCallback(loItem)
                    ElseIf moList.Count > 0 Then
                        ' Not started Calbacks, so create a new Collection, and callback.
                        If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Connection::EventQueueSelfThreadMessage::CallbackComplete Executing all [{0}, {1:#,###,##0} bytes] messages", Count, Size), "T4Connection")
                        ' The list is swapped for a new one before the callback, so messages
                        ' enqueued during the callback collect separately.
                        Dim loMsgs As ArrayList = moList
                        moList = New ArrayList
                        mlSize = 0
                        mbAsyncThread = True
                        ExecuteCallback(loMsgs)
                    Else
                        ' Nothing left to process.
                        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Nothing to process", "T4Connection")
                        mbAsyncThread = False
                    End If
                Else
                    ' Not to process anything
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine("Connection::EventQueueSelfThreadMessage::CallbackComplete Not processing further messages", "T4Connection")
                    ' On a stop request the queued messages stay in the list and mlSize is
                    ' unchanged; only the outstanding-callback flag is cleared.
                    mbAsyncThread = False
                End If
            Finally
                SyncCtl.ExitLock("Connection::EventQueueSelfThreadMessage::CallbackComplete")
            End Try
        End Sub

    End Class

End Class
