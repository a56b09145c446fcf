' Host builds every data store, opens the server connection on a short timer after construction,
' and funnels every inbound message into OnReceiveQueue. Those messages come from the main
' connection, the market data streaming host, the spreader host, and locally created order and
' automation updates. OnReceiveQueue dispatches each one to the owning data object by message type
' while holding the shared write lock. When the UseReceiveQueue app setting is "0", or the
' connection-only constructor is used, no queue thread exists and messages are dispatched inline
' on the thread that raised them. Outbound traffic goes through SendMessage, which sends
' subscription and news requests to the streaming host for users in the quote streaming role and
' everything else to the main connection. A login success initialises Settings and then the data
' objects in a fixed order, while a disconnect tears down only the data fed by the connection that
' dropped.
Imports System.Threading
Imports System.Text
Imports System.Drawing
Imports DALLEDEX.Messages
Imports T4.Api
Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.IO
Imports T4.Utils
Imports System.Web
Imports System.Timers
Imports DALLEDEX.APIPlus.Automation
Imports System.Data.SQLite


''' <summary>
''' Host is the main entry point for the API. 
''' It keeps an instance of each Data type and connection host to access the API Server.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly AccountData As AccountData
    Public ReadOnly MarketData As MarketData
    Public ReadOnly NewsData As NewsData
    Public ReadOnly UserData As UserData
    ''' <summary>
    ''' Holds automation tasks; the dispatcher hands it AutomationUpdate messages, including those
    ''' injected by AddNewAutomationTask.
    ''' </summary>
    Public ReadOnly AlertData As AutomationData
    Public ReadOnly RTDHost As RTDHost
    Public ReadOnly CurrencyData As CurrencyList
    Public ReadOnly Settings As Settings
    ''' <summary>
    ''' Message counters incremented by the dispatcher for account, order and market updates.
    ''' </summary>
    Friend ReadOnly Performance As Performance
    Public ReadOnly PerformanceMonitor As PerformanceMonitor

    Public Event LoginFailure(penReason As LoginResult)
    Public Event LoginSuccess()
    Public Event TwoFactorAuthentication(poMsg As Msg2FactorAuthentication)
    Public Event Notification(psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String)
    Public Event AuthenticationToken(poMsg As MsgAuthenticationTokenResponse)


    ''' <summary>
    ''' Main server connection; Nothing before the login timer fires, after Disconnect, and whenever
    ''' sends must fail fast with False.
    ''' </summary>
    Dim WithEvents moConMain As HostConnection
    ''' <summary>
    ''' Receive queue thread; when Nothing, every entry point calls OnReceiveQueue directly on the
    ''' raising thread instead of enqueueing.
    ''' </summary>
    Dim moReceiveQueue As EventQueue
    ''' <summary>
    ''' Cached result of GetDataPath; empty until the first successful resolution.
    ''' </summary>
    Dim mstrDataPath As String

    ''' <summary>
    ''' Counts messages that arrived more than 30000 ms late over the life of this Host; it decides
    ''' between a reconnect and a forced ServerTimeOut login response.
    ''' </summary>
    Dim mlAPIMessageBacklogFailedCount As Long = 0
   
    ''' <summary>
    ''' One-shot timer that starts the connection about 100 ms after the first constructor, so the
    ''' constructor returns before any connection event is raised.
    ''' </summary>
    Dim WithEvents moLoginTimer As System.Timers.Timer
    ''' <summary>
    ''' Repeating 30 second timer that uploads newly recorded missing resource keys; only created
    ''' for Live and Paper servers.
    ''' </summary>
    Dim WithEvents moResourceTimer As System.Timers.Timer

    Dim WithEvents moSpreaderHost As SpreaderHost = Nothing
    ''' <summary>
    ''' Separate connection for quote streaming; its disconnects are tagged StreamingHost=True so
    ''' only market data is torn down.
    ''' </summary>
    Dim WithEvents moMarketDataStreamingHost As MarketDataStreamingHost = Nothing

    ''' <summary>
    ''' Queue thread used by DelaySendMessage so callers can hand off a send without waiting on the
    ''' connection.
    ''' </summary>
    Private moDelayedSendQueue As EventQueue

    ''' <summary>
    ''' Comes from the user's quote streaming role, and it decides both where SendMessage routes
    ''' subscriptions and which data ProcessDisconnected tears down.
    ''' </summary>
    Public ReadOnly Property UseMarketDataStreaming As Boolean
        Get
            Return UserData.InRoleQuoteStreaming
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            If moConMain Is Nothing Then Return False
            Return moConMain.IsConnected

        End Get
    End Property

    Public ReadOnly Property MarketDataStreamingIsConnected As Boolean
        Get
            ' Reports True when there is no streaming host, as with the connection-only
            ' constructor, so its absence is not treated as a dropped connection.
            If moMarketDataStreamingHost Is Nothing Then Return True
            Return moMarketDataStreamingHost.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Server-adjusted time from the main connection, falling back to the local high resolution
    ''' clock when no connection exists.
    ''' </summary>
    Public Function RemoteTime() As DateTime
        If moConMain Is Nothing Then Return HighResolutionDateTime.Now
        Return moConMain.RemoteTime()
    End Function

    ''' <summary>
    ''' Converts the given time via the main connection, or returns the local high resolution clock
    ''' when there is no connection.
    ''' </summary>
    Public Function RemoteTime(pdTime As DateTime) As DateTime
        If moConMain Is Nothing Then Return HighResolutionDateTime.Now
        Return moConMain.RemoteTime(pdTime)
    End Function

    Public Property SpreaderHost As SpreaderHost
        Get
            Return moSpreaderHost
        End Get
        Set(value As SpreaderHost)
            moSpreaderHost = value
        End Set
    End Property

    ''' <summary>
    ''' Set only for the duration of OnMasterLoginSuccess, including the inline processing of the
    ''' login's embedded messages, and cleared in its Finally block.
    ''' </summary>
    Private mbProcessingMasterLoginSuccess As Boolean = False
    Friend ReadOnly Property ProcessingMasterLoginSuccess As Boolean
        Get
            Return mbProcessingMasterLoginSuccess
        End Get
    End Property

    Dim mbConnectionLogsEnable As Boolean = False
    ''' <summary>
    ''' Persisted per server type in the registry on every set; the constructor reads it back and
    ''' SetupConnections copies it to each new connection before Start.
    ''' </summary>
    Public Property ConnectionLogsEnable As Boolean
        Get
            Return mbConnectionLogsEnable
        End Get
        Set(value As Boolean)
            mbConnectionLogsEnable = value
            SetRegString("ConnectionLogs", mbConnectionLogsEnable.ToString())
        End Set
    End Property

    'Threading
    Private ReadOnly moSyncCtl As New SyncController("T4APIPlus.Host")

    ''' <summary>
    ''' Callers must pair each Enter call with ExitLock using the same tag.
    ''' </summary>
    Public Sub EnterWriteLock(psTag As String, Optional piTimeout As Integer = -1)
        moSyncCtl.EnterWriteLock(psTag, -1)
    End Sub

    Public Sub EnterReadLock(psTag As String, Optional piTimeout As Integer = -1)
        moSyncCtl.EnterReadLock(psTag, -1)
    End Sub

    Private Sub EnterLock(psTag As String)
        moSyncCtl.EnterLock(psTag)
    End Sub

    Public Sub ExitLock(psTag As String)
        moSyncCtl.ExitLock(psTag)
    End Sub

    ''' <summary>
    ''' Opens a real connection: it verifies the native dependencies, creates the settings and data
    ''' objects, then starts the login timer. Any exception disposes whatever was created and is
    ''' rethrown, so a caller never receives a half-built Host.
    ''' </summary>
    Public Sub New(penServer As APIServerType, psAppName As String, psAppLicense As String, psFirm As String, psUsername As String, psPassword As String, Optional psNewPassword As String = "")
        Try
            CheckInstall(penServer)

            Dim lstrAppName As String
            Dim lstrSpecificServer As String
            ' For the ADMIN firm (any case), psAppName may carry a server after a pipe;
            ' "MyApp|Srv2" gives app name "MyApp" and specific server "Srv2". Otherwise the whole
            ' name is used and no specific server is set.
            Dim lastrName() As String = Split(psAppName, "|")
            If UCase(psFirm) = "ADMIN" AndAlso lastrName.GetUpperBound(0) > 0 Then
                ' The app name is cut to at most 30 characters in both branches.
                lstrAppName = Left(lastrName(0), 30)
                lstrSpecificServer = lastrName(1)
            Else
                lstrAppName = Left(psAppName, 30)
                lstrSpecificServer = ""
            End If

            UserData = New UserData(Me, penServer, lstrAppName, psAppLicense, psFirm, psUsername, psPassword, psNewPassword)
            ' Settings must exist before GetRegString on the next line, because registry values
            ' are scoped by Settings.ServerType.
            Settings = New Settings(Me, penServer, lstrSpecificServer)

            ' A missing or unparsable registry value leaves connection logging off.
            Boolean.TryParse(GetRegString("ConnectionLogs"), mbConnectionLogsEnable)

            Dim useReceiveQueue As String
            useReceiveQueue = ConfigurationManager.AppSettings("UseReceiveQueue")
            ' A missing key reads as Nothing, which VB compares as an empty string, so only an
            ' explicit "0" disables the receive queue thread.
            If useReceiveQueue <> "0" Then
                moReceiveQueue = New EventQueueLockFreeThread("APIPlusHostReceive", New EventQueue.OnMessages(AddressOf OnReceiveQueue))
            End If
            moDelayedSendQueue = New EventQueueLockFreeThread("APIPlusHostDelayedSend", New EventQueue.OnMessages(AddressOf OnDelaySendQueue))

            Performance = New Performance(Me)
            CurrencyData = New CurrencyList()
            MarketData = New MarketData(Me)
            ' The streaming host is always created here; whether it connects depends on the user's
            ' role at login.
            moMarketDataStreamingHost = New MarketDataStreamingHost(Me)
            RTDHost = New RTDHost(Me)
            AccountData = New AccountData(Me)
            NewsData = New NewsData(Me)
            AlertData = New AutomationData(Me)
            PerformanceMonitor = New PerformanceMonitor(Me)

            moLoginTimer = New System.Timers.Timer
            moLoginTimer.Interval = 100
            moLoginTimer.AutoReset = False
            moLoginTimer.Start()

            ' Resource reporting runs only against Live and Paper servers.
            Select Case Settings.ServerType
                Case APIServerType.Live, APIServerType.Paper
                    moResourceTimer = New System.Timers.Timer
                    moResourceTimer.Interval = 30000
                    moResourceTimer.AutoReset = True
                    moResourceTimer.Start()

            End Select
        Catch ex As Exception
            Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Wraps an existing connection, as used by test tooling: only Performance, MarketData and
    ''' PerformanceMonitor are created, there is no receive or delayed-send queue, and every other
    ''' data field stays Nothing.
    ''' </summary>
    Public Sub New(poConn As HostConnection)
        Try
            Performance = New Performance(Me)
            MarketData = New MarketData(Me)
            PerformanceMonitor = New PerformanceMonitor(Me)
            moConMain = poConn
        Catch ex As Exception
            Dispose()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Runs once on a timer thread. It blocks connecting when a new version is required, warns when
    ''' the local date is more than three days from the server date, and then connects.
    ''' </summary>
    Private Sub moLoginTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles moLoginTimer.Elapsed
        moLoginTimer.Stop()
        moLoginTimer.Dispose()
        moLoginTimer = Nothing

        ' A required upgrade is reported as a login failure and no connection is attempted.
        If Settings.NewVersionRequired = True Then
            OnMasterLoginFailure(LoginResult.NewVersionRequired)
            Return
        End If

        ' Zero ticks means the configuration carries no server date, so the check is skipped.
        If Me.Settings.Config IsNot Nothing AndAlso Me.Settings.Config.ServerDate.Ticks > 0 Then
            ' With a server date of day 10, local dates from day 7 to day 13 pass and day 14
            ' raises the warning notification, but login still proceeds.
            If HighResolutionDateTime.Today > Me.Settings.Config.ServerDate.AddDays(3) OrElse _
               HighResolutionDateTime.Today < Me.Settings.Config.ServerDate.AddDays(-3) Then
                Trace.WriteLine(String.Format("Host::moLoginTimer_Elapsed Local date [{0:dd MMM yyyy}] is more than 3 days different from server date [{1:dd MMM yyyy}]", HighResolutionDateTime.Today, Me.Settings.Config.ServerDate), "Warning")
                RaiseEvent Notification(String.Format("Your clock date [{0:dd MMM yyyy}] is different from the server date [{1:dd MMM yyyy}]. You may not be able to login or may experience problems. Please correct your computer's clock.", HighResolutionDateTime.Today, Me.Settings.Config.ServerDate), True, "", "")
            End If
        End If

        SetupConnections()
    End Sub

    ''' <summary>
    ''' Fails fast with a descriptive exception if the compression library or an in-memory SQLite
    ''' database cannot be used, then computes the fingerprint and initialises provider selection
    ''' before any connection is made.
    ''' </summary>
    Private Sub CheckInstall(penServer As APIServerType)
        Try
            Dim lbHello() As Byte = ASCIIEncoding.ASCII.GetBytes("Hello World")
            Dim lbGoodBye() As Byte = ZipUtil.CompressBytes(lbHello, 1000)
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: zlib1.dll not found or working. Note: This file has different versions with the same name for x86 and x64 environments.", ex)
        End Try

        Try
            Dim lo As New SQLiteConnection
            lo.ConnectionString = "Data Source=:memory:;New=True;Compress=False;Synchronous=Off;UTF8Encoding=False;Version=3"
            lo.Open()
            lo.Close()
            lo.Dispose()
        Catch ex As Exception
            Throw New Exception("Host::CheckInstall Error: System.Data.SQLite.40.DLL not found or working. Note: This file has different with the same name versions for x86 and x64 environments.", ex)
        End Try

        CalcFingerPrint(False, penServer = APIServerType.LiveSim)
        BestInternetProvider.Init()
    End Sub

    ''' <summary>
    ''' Stops the timers and side hosts first, drains the delayed-send queue while the main
    ''' connection still exists, then disconnects, joins the receive queue and disposes the data
    ''' stores. All errors are swallowed so Dispose can also run from the constructors' failure
    ''' paths with fields still Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If moResourceTimer IsNot Nothing Then
                moResourceTimer.Stop()
                moResourceTimer.Dispose()
                moResourceTimer = Nothing
            End If
            If moSpreaderHost IsNot Nothing Then moSpreaderHost.Dispose()
            If moMarketDataStreamingHost IsNot Nothing Then moMarketDataStreamingHost.Dispose()
            If moDelayedSendQueue IsNot Nothing Then
                ' Joined before Disconnect clears moConMain; a queued send processed after that
                ' point would find no connection and return False.
                moDelayedSendQueue.JoinAndDispose()
                moDelayedSendQueue = Nothing
            End If
            Disconnect()
            ' Joined after Disconnect so no new connection messages can be enqueued while it
            ' drains.
            If moReceiveQueue IsNot Nothing Then moReceiveQueue.JoinAndDispose()

            If MarketData IsNot Nothing Then MarketData.Dispose()
            If AccountData IsNot Nothing Then AccountData.Dispose()
            If Performance IsNot Nothing Then Performance.Dispose()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Always replaces any existing connection. A configured replay log takes priority over a live
    ''' server, and a specific server (from the ADMIN app name) narrows the live connection.
    ''' </summary>
    Private Sub SetupConnections()
        Disconnect()
        If String.IsNullOrWhiteSpace(Settings.ReplayConnectionLog) = False Then
            moConMain = New HostConnectionReplay(Me, DriverMode.Live, Settings.ReplayConnectionLog)
            ' Logging must be set before Start so the first traffic is covered.
            moConMain.ConnectionLogsEnable = Me.ConnectionLogsEnable
            moConMain.Start()
        Else
            If Settings.SpecificServer <> "" Then
                moConMain = New HostConnectionReal(Me, DriverMode.Live, Settings.Config.Connections, Settings.SpecificServer)
                moConMain.ConnectionLogsEnable = Me.ConnectionLogsEnable
                moConMain.Start()

            Else
                moConMain = New HostConnectionReal(Me, DriverMode.Live, Settings.Config.Connections, "")
                moConMain.ConnectionLogsEnable = Me.ConnectionLogsEnable
                moConMain.Start()
            End If

        End If
    End Sub

    Private Sub moConMain_Connected(poCon As HostConnection) Handles moConMain.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("Host::moConMain_Connected Connected", "T4APIPlus")

    End Sub

    ''' <summary>
    ''' Converts the drop into a MsgDisconnecting and sends it through the same receive path as
    ''' data, so the teardown is ordered after messages already queued and runs under the write
    ''' lock.
    ''' </summary>
    Private Sub moConMain_Disconnected(poCon As HostConnection, psReason As String) Handles moConMain.Disconnected

        Tracing.ErrorTrace(String.Format("Host.moConMain_Disconnected(), Reason: {0}", psReason))
        Dim loMsg As New MsgDisconnecting
        loMsg.TagData.Tag("HostConnection") = poCon
        loMsg.TagData.Tag("Reason") = psReason
        loMsg.TagData.Tag("StreamingHost") = False
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {loMsg})
        Else
            moReceiveQueue.Enqueue(loMsg)
        End If

    End Sub

    ''' <summary>
    ''' Every branch raises LoginFailure(Disconnected). With quote streaming, a streaming drop
    ''' clears only market data, and a main connection drop clears account, news and monitor data
    ''' but keeps market data, which the streaming host still feeds. Without streaming, all four are
    ''' cleared.
    ''' </summary>
    Private Sub ProcessDisconnected(poMessage As MsgDisconnecting)
        EnterWriteLock("Host::ProcessDisconnected")
        Try
            ' Main connection drops tag this False and streaming drops tag it True.
            Dim lbStreamingServer As Boolean = poMessage.TagData.Tag("StreamingHost")

            If Me.UseMarketDataStreaming = True Then
                If lbStreamingServer = True Then
                    RaiseEvent LoginFailure(LoginResult.Disconnected)
                    MarketData.DeInitialiseConnectionData()
                Else
                    RaiseEvent LoginFailure(LoginResult.Disconnected)
                    AccountData.DeInitialiseConnectionData()
                    NewsData.DeInitialiseConnectionData()
                    PerformanceMonitor.DeInitialiseConnectionData()
                End If
            Else
                RaiseEvent LoginFailure(LoginResult.Disconnected)
                Me.AccountData.DeInitialiseConnectionData()
                Me.MarketData.DeInitialiseConnectionData()
                Me.NewsData.DeInitialiseConnectionData()
                PerformanceMonitor.DeInitialiseConnectionData()
            End If

        Finally
            ExitLock("Host::ProcessDisconnected")
        End Try
    End Sub

    ''' <summary>
    ''' Tags the login response with its connection and routes it like any other message, either
    ''' queued or inline.
    ''' </summary>
    Private Sub moConMain_LoginMasterSuccess(poCon As HostConnection, poMessage As MsgLoginResponse2) Handles moConMain.LoginMasterSuccess
        poMessage.TagData.Tag("HostConnection") = poCon
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {poMessage}) ' for MTA automated test tools.  See "TestAPI"
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Under quote streaming, market data is initialised here once the streaming host connects,
    ''' rather than in OnMasterLoginSuccess.
    ''' </summary>
    Private Sub moMarketDataStreamingHost_Connected() Handles moMarketDataStreamingHost.Connected
        Tracing.InfoTrace("Host.moMarketDataStreamingHost_Connected()")
        MarketData.InitialiseConnectionData()
    End Sub

    ''' <summary>
    ''' Routed as a MsgDisconnecting tagged StreamingHost=True so ProcessDisconnected tears down
    ''' only market data.
    ''' </summary>
    Private Sub moMarketDataStreamingHost_Disconnected() Handles moMarketDataStreamingHost.Disconnected
        Tracing.ErrorTrace("Host.moMarketDataStreamingHost_Disconnected()")
        Dim loMsg As New MsgDisconnecting
        loMsg.TagData.Tag("StreamingHost") = True
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {loMsg})
        Else
            moReceiveQueue.Enqueue(loMsg)
        End If
    End Sub

    Friend Sub OnMasterLoginFailure(penReason As LoginResult)
        RaiseEvent LoginFailure(penReason)
    End Sub

    ''' <summary>
    ''' Initialises Settings from the login response and then dispatches its embedded messages
    ''' synchronously through OnReceiveQueue on this thread, so they are applied before the data
    ''' objects initialise. After that, market data is initialised now or deferred to the streaming
    ''' host's Connected event, followed by account, user, news and monitor data and the RTD host.
    ''' LoginSuccess is raised only if none of this throws.
    ''' </summary>
    Friend Sub OnMasterLoginSuccess(poMessage As Message)
        Dim loMsg As MsgLoginResponse2 = DirectCast(poMessage, MsgLoginResponse2)

        Try
            mbProcessingMasterLoginSuccess = True
            'Internal
            Settings.InitialiseConnectionData(loMsg)
            ' The embedded messages bypass the receive queue, so they are processed before this
            ' method continues.
            OnReceiveQueue(loMsg.Messages)

            If Me.UseMarketDataStreaming Then
                moMarketDataStreamingHost.Connect()
            Else
                'Regular
                'Create rows for each security
                MarketData.InitialiseConnectionData()
            End If

            'Regular Initialise Sequence
            AccountData.InitialiseConnectionData()
            UserData.InitialiseConnectionData()
            NewsData.InitialiseConnectionData()
            PerformanceMonitor.InitialiseConnectionData()

            ' RTD is always initialised, but only started when EnableRTDServer is already set;
            ' otherwise the property setter starts it later.
            RTDHost.Initialise()
            If EnableRTDServer Then
                RTDHost.Start()
            End If

        Finally
            mbProcessingMasterLoginSuccess = False
        End Try

        'Internal Login
        RaiseEvent LoginSuccess()

    End Sub

    Dim mblnEnableRTDServer As Boolean = False
    ''' <summary>
    ''' Takes effect immediately if the RTD host exists; before then the value is stored and applied
    ''' during login.
    ''' </summary>
    Public Property EnableRTDServer As Boolean
        Get
            Return mblnEnableRTDServer
        End Get
        Set(value As Boolean)
            mblnEnableRTDServer = value
            If RTDHost IsNot Nothing Then
                If mblnEnableRTDServer = True Then
                    RTDHost.Start()
                Else
                    RTDHost.Stop()
                End If
            End If
        End Set
    End Property

    Friend Sub RTDRefresh()
        If RTDHost IsNot Nothing Then
            RTDHost.RefreshDepth()
        End If
    End Sub

    ''' <summary>
    ''' Tags each message with its source connection so handlers can tell which connection it came
    ''' from.
    ''' </summary>
    Private Sub moConMain_Message(poCon As HostConnection, poMessage As Message) Handles moConMain.Message
        poMessage.TagData.Tag("HostConnection") = poCon
        If moReceiveQueue Is Nothing Then
            If Tracing.TraceVerbose Then Trace.WriteLine(String.Format("Host::moConMain_Message No QueueId|Type:{0}", poMessage.MessageType.ToString()), "Host")
            OnReceiveQueue(New Message() {poMessage})
        Else
            moReceiveQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches a batch one message at a time, taking and releasing the write lock per message so
    ''' other threads can interleave between messages. Each message's age is checked before
    ''' dispatch, and one failing handler is traced without stopping the rest of the batch.
    ''' </summary>
    Private Sub OnReceiveQueue(poMsgs As ICollection)
        Dim swatchParse As New PerformanceTimer(True)
        Dim lintMessagesReceived As Integer = 0

        For Each poMessage As Message In poMsgs
            'May not need to start the loop over since if it was a master login that failed we wouldn't continue to get messages......
            EnterWriteLock("Host::OnReceiveQueue")
            Try
                Try
                    lintMessagesReceived += 1

                    ' The tag age is treated as milliseconds, matching the ms units in the trace
                    ' text.
                    Dim lTimeFromAPIData As Double = CType(poMessage.TagAge, Double)

                    ' Over 30 seconds late counts as a backlog. The first five such events force
                    ' the connection to fail and retry, and from the sixth on a ServerTimeOut
                    ' login response is built and fed to UserData. For example, a 45000 ms message
                    ' with the count at 2 raises it to 3 and triggers a retry.
                    If lTimeFromAPIData > 30000 Then
                        Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}, disconnecting.", poMessage.MessageType, lTimeFromAPIData, lintMessagesReceived), "Error")
                        mlAPIMessageBacklogFailedCount += 1
                        If mlAPIMessageBacklogFailedCount > 5 Then
                            Dim loLogin As New MsgLoginResponse2
                            loLogin.Result = LoginResult.ServerTimeOut
                            loLogin.UserID = UserData.UserID
                            loLogin.UserName = UserData.Username
                            loLogin.TagDataCopyFrom(poMessage)
                            UserData.ProcessLoginResponse(loLogin)
                        Else
                            If moConMain IsNot Nothing Then
                                moConMain.FailAndRetry()
                            End If
                        End If
                        ' The rest of the batch is abandoned; the Finally block still releases the
                        ' lock for this message.
                        Exit For
                    ElseIf lTimeFromAPIData > 1000 Then
                        Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMessage.MessageType, lTimeFromAPIData, lintMessagesReceived), "Warning")
                    ElseIf lTimeFromAPIData > 10 Then
                        If goSwitchTrace.TraceInfo Then
                            Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMessage.MessageType, lTimeFromAPIData, lintMessagesReceived), "T4APIPlus")
                        End If
                    ElseIf lTimeFromAPIData > 1 Then
                        If goSwitchTrace.TraceVerbose Then
                            Trace.WriteLine(String.Format("Host::OnReceiveQueue Message [{0}] Delayed: {1:0.0}ms, BatchIndex: {2}", poMessage.MessageType, lTimeFromAPIData, lintMessagesReceived), "T4APIPlus")
                        End If
                    End If

                    Select Case poMessage.MessageType
                        Case MessageType.ControlDisconnecting
                            ProcessDisconnected(DirectCast(poMessage, MsgDisconnecting))

                        Case MessageType.Authenticationtokenresponse
                            ProcessAuthenticationTokenMessage(DirectCast(poMessage, MsgAuthenticationTokenResponse))

                        Case MessageType.Fa2logon, MessageType.TwoFactorAuthentication
                            Process2FactorAuthenticationMessage(DirectCast(poMessage, Msg2FactorAuthentication))

                        Case MessageType.LoginResponse
                            UserData.ProcessLoginResponse(poMessage)

                        Case MessageType.changePassword, MessageType.ChangePasswordResponse
                            UserData.ProcessChangePasswordResponse(poMessage)

                        Case MessageType.Notification
                            ProcessNotification(poMessage)

                        Case MessageType.ClientEnterpriseResponse, MessageType.FirmDetails
                            ProcessFirmDetails(poMessage)

                        Case MessageType.UserPermission, MessageType.Userload_QD, MessageType.UserSettings, MessageType.UserAccounts
                            UserData.Message(poMessage)

                        Case MessageType.Account, MessageType.LoadAcct, MessageType.Accountinfo, MessageType.Mtm, MessageType.MtmByMarketPos, MessageType.MtmByMarketCash, MessageType.BuyingPower, MessageType.LoadAcctD_QD,
                             MessageType.AccountSnapshot, MessageType.AccountGroupSnapshot, MessageType.AccountDetails, MessageType.AccountDetails2,
                             MessageType.AccountUpdate2, MessageType.AccountPosition2, MessageType.AccountDayChange, MessageType.AccountNotify
                            AccountData.Message(poMessage)
                            Performance.IncrementAccountUpdates()

                        Case MessageType.AddOrder, MessageType.DeleteOrder, MessageType.OrderHistList,
                             MessageType.OrderUpdateMultiD, MessageType.OrderHistory2, MessageType.OrderPerformance3
                            AccountData.Message(poMessage)
                            Performance.IncrementOrderUpdates()

                        Case MessageType.Marketupdate
                            MarketData.Message(poMessage)
                            Performance.IncrementMarketUpdates()

                        Case MessageType.Markets, MessageType.MarketlistResponse, MessageType.Refdata_QD, MessageType.Trade_QD, MessageType.Broadcast_QD, MessageType.CashChartRefresh_QD, MessageType.Trade_QD_heartbeat, MessageType.BroadcastQuote_QD
                            'QuoteStreaming
                            MarketData.Message(poMessage)
                            Performance.IncrementMarketUpdates()

                        Case MessageType.MarketStatistics, MessageType.Bookupdate,
                             MessageType.MarketDepth, MessageType.MarketDepthTrade, MessageType.MarketSettlement, MessageType.MarketHighLow,
                             MessageType.MarketPriceLimits, MessageType.MarketTradeVolume, MessageType.MarketTradeHistory, MessageType.MarketSnapshot,
                             MessageType.MarketByOrderSnapshot, MessageType.MarketByOrderUpdate, MessageType.MarketByOrderReject,
                             MessageType.MarketDepthSubscribeReject, MessageType.MarketDetailsReport
                            MarketData.Message(poMessage)
                            Performance.IncrementMarketUpdates()

                        Case MessageType.QuoteReq, MessageType.QuoteMove, MessageType.QuoteTrades
                            'TradingPremium
                            MarketData.Message(poMessage)
                            Performance.IncrementMarketUpdates()

                        ' Favourites and option chain responses go to market data without touching
                        ' the update counters.
                        Case MessageType.ExchangeList_FavouritesResponse, MessageType.MarketList_FavouritesResponse
                            MarketData.Message(poMessage)

                        Case MessageType.OptionSpread_QC, MessageType.OptionChain_QC, MessageType.OptionChain_QC_heartbeat
                            MarketData.Message(poMessage)

                        Case MessageType.Snapshot
                            MarketData.Message(poMessage)

                        Case MessageType.ContractDetails2, MessageType.ContractDetailsD, MessageType.ContractDetailsMulti, MessageType.ContractDetailsMultiD,
                             MessageType.ContractQuoteD, MessageType.ContractTradeD2, MessageType.ContractSkew2, MessageType.ContractStrategySkew2,
                             MessageType.ContractSnapshotResponseD, MessageType.ChartContractData
                            ' Contract detail messages go straight to the exchange list inside
                            ' MarketData.
                            MarketData.Exchanges.Message(poMessage)

                        Case MessageType.Sysstat, MessageType.SysstatDetail, MessageType.SysstatCache,
                             MessageType.TraceMessageMulti, MessageType.TracePerformanceMulti, MessageType.TracePortStatusMulti
                            PerformanceMonitor.Message(poMessage)

                        Case MessageType.Managedelivery, MessageType.Newsstory, MessageType.Fullnewsstory, MessageType.Removenewsstory, MessageType.Newsdirectory,
                             MessageType.eMsgNewsCategoryList, MessageType.eMsgNewsStory, MessageType.eMsgNewsIndicator, MessageType.eMsgNewsComplete, MessageType.eMsgNewsIndicatorList
                            NewsData.Message(poMessage)

                        Case MessageType.Ordertradehistoryresponse
                            ProcessOrderTradeHistoryResponse(poMessage)

                        Case MessageType.Timeandsalesresponse
                            MarketData.Message(poMessage)

                        Case MessageType.AccountCurrency
                            CurrencyData.ProcessAccountCurrency(poMessage)

                        Case MessageType.AutomationUpdate
                            AlertData.Message(poMessage)

                        Case MessageType.FirmSpecifications, MessageType.FirmPermissions
                            MarketData.Message(poMessage)

                        ' Any type not listed here is handed to MarketData.
                        Case Else
                            MarketData.Message(poMessage)
                    End Select
                Catch ex As Exception
                    System.Diagnostics.Trace.WriteLine(String.Format("Host::OnReceiveQueue Error: {0}", ex.ToString()), "Error")
                End Try
            Finally
                ExitLock("Host::OnReceiveQueue")
            End Try
        Next

        ' Times the whole batch: over 1000 ms is a warning, and shorter durations are traced only
        ' when info or verbose tracing is enabled.
        Dim lPerfData As Decimal = swatchParse.StopMilliseconds
        If lPerfData > 1000 Then
            Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", swatchParse.ElapsedMilliseconds, lintMessagesReceived), "Warning")
        ElseIf swatchParse.ElapsedMilliseconds > 1 Then
            If goSwitchTrace.TraceInfo Then
                Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", swatchParse.ElapsedMilliseconds, lintMessagesReceived), "Timing")
            End If
        Else
            If goSwitchTrace.TraceVerbose Then
                Trace.WriteLine(String.Format("Host::OnReceiveQueue Duration: {0:0.0}ms, BatchCount: {1}", swatchParse.ElapsedMilliseconds, lintMessagesReceived), "Timing")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns False without sending when there is no main connection. For users in the quote
    ''' streaming role, market subscription, news and refresh requests go to the streaming host, and
    ''' everything else goes to the main connection.
    ''' </summary>
    Public Function SendMessage(poMessage As Message, Optional pbCompressed As Boolean = False) As Boolean
        If moConMain Is Nothing Then
            Dim lstrTraceType As String = "Error"
            Select Case poMessage.MessageType
                ' Sends that routinely occur without a connection are traced at a lower category
                ' than Error.
                Case MessageType.confnewsdir, MessageType.getnews, MessageType.ReQuoteStop
                    lstrTraceType = "T4APIPlus"
            End Select
            Trace.WriteLine(String.Format("Host::SendMessage No Connection to send message: {0}", poMessage.MessageType.ToString()), lstrTraceType)

            Return False
        End If

        Select Case poMessage.MessageType
            Case MessageType.addmarket, MessageType.removemarket, MessageType.confnewsdir, MessageType.getnews, MessageType.Refresh_QD
                If UseMarketDataStreaming Then
                    Return moMarketDataStreamingHost.SendMessage(poMessage)
                End If
        End Select

        Return moConMain.SendMessage(poMessage)
    End Function

    ''' <summary>
    ''' Hands the message to the delayed-send thread; it is silently dropped when that queue does
    ''' not exist, as with the connection-only constructor or after Dispose.
    ''' </summary>
    Friend Sub DelaySendMessage(poMessage As Message)
        If moDelayedSendQueue IsNot Nothing Then
            moDelayedSendQueue.Enqueue(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the delayed-send thread and sends in queue order; each send's result is discarded.
    ''' </summary>
    Private Sub OnDelaySendQueue(poMsgs As ICollection)

        For Each loMsg As Message In poMsgs
            SendMessage(loMsg, False)
        Next
    End Sub

    ''' <summary>
    ''' Stop and Dispose are guarded separately so a failing Stop still lets Dispose run and the
    ''' field is cleared. The RTD host is disposed as well, and it is re-initialised on the next
    ''' login success.
    ''' </summary>
    Friend Sub Disconnect()
        If moConMain IsNot Nothing Then
            Try
                moConMain.Stop()
            Catch ex As Exception
            End Try
            Try
                moConMain.Dispose()
            Catch
            End Try
            moConMain = Nothing
        End If

        If RTDHost IsNot Nothing Then
            Try
                RTDHost.Dispose()
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Spreader batches go through the receive path as one range, keeping their order.
    ''' </summary>
    Private Sub moSpreaderHost_Message(poMessages() As Message) Handles moSpreaderHost.Messages
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(poMessages)
        Else
            moReceiveQueue.EnqueueRange(poMessages)
        End If


    End Sub

    Private Sub Process2FactorAuthenticationMessage(poMessage As Msg2FactorAuthentication)
        RaiseEvent TwoFactorAuthentication(poMessage)
    End Sub

    Private Sub ProcessAuthenticationTokenMessage(poMessage As MsgAuthenticationTokenResponse)
        RaiseEvent AuthenticationToken(poMessage)
    End Sub

    Private Sub ProcessNotification(poMessage As Message)
        Dim loNotification As MsgNotification = CType(poMessage, MsgNotification)
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::ProcessNotification Text: {0}, Important: {1}, ExchangeID: {2}, MarketID: [{3}]", loNotification.Text, loNotification.Important, loNotification.ExchangeID, loNotification.MarketID), "T4APIPlus")

        RaiseEvent Notification(loNotification.Text, loNotification.Important, loNotification.ExchangeID, loNotification.MarketID)
    End Sub

    Private Sub ProcessFirmDetails(poMessage As Message)
        Dim loMsg As MsgFirmDetails = CType(poMessage, MsgFirmDetails)

        AccountData.ProcessFirmDetails(loMsg)
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("Host::ProcessFirmDetails  Firm: {0}", loMsg.Firm), "T4APIPlus")

    End Sub

    ''' <summary>
    ''' A response without an account ID belongs to the user and goes to UserData; otherwise
    ''' AccountData handles it.
    ''' </summary>
    Private Sub ProcessOrderTradeHistoryResponse(poMessage As Message)
        Dim loMsg As MsgOrderTradeHistoryResponse = CType(poMessage, MsgOrderTradeHistoryResponse)

        If String.IsNullOrWhiteSpace(loMsg.AccountID) Then
            UserData.Message(poMessage)
        Else
            AccountData.Message(poMessage)
        End If
    End Sub

    ''' <summary>
    ''' Wraps locally created orders in one MsgOrderUpdateMultiD, tagging each update with its
    ''' OrderReal. The message goes through the receive path, so AccountData applies it under the
    ''' write lock and in order with server updates.
    ''' </summary>
    Friend Sub AddNewOrders(psAccountID As String, psMarketID As String, poOrders As OrderList.UpdateList)
        Dim loMsg As New MsgOrderUpdateMultiD()
        loMsg.AccountID = psAccountID
        loMsg.MarketID = psMarketID
        For Each loOrder As OrderReal In poOrders
            loOrder.MsgOrderUpdate.TagData.Tag("OrderReal") = loOrder
            loMsg.List.Add(loOrder.MsgOrderUpdate)
        Next

        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {loMsg})
        Else
            moReceiveQueue.Enqueue(loMsg)
        End If
    End Sub

    ''' <summary>
    ''' Tags the task's update message with the task itself and routes it through the receive path,
    ''' where it is dispatched by its message type.
    ''' </summary>
    Public Sub AddNewAutomationTask(poUserTask As DALLEDEX.APIPlus.Automation.IAutomationTask)
        Dim loMsg As MsgAutomationUpdate = poUserTask.UpdateMessage
        loMsg.TagData.Tag("IAutomationTask") = poUserTask
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {loMsg})
        Else
            moReceiveQueue.Enqueue(loMsg)
        End If
    End Sub

    ''' <summary>
    ''' Streaming host messages share the receive path and write lock with main connection messages.
    ''' </summary>
    Private Sub moMarketDataStreamingHost_Message(poMessages As Message) Handles moMarketDataStreamingHost.Messages
        If moReceiveQueue Is Nothing Then
            OnReceiveQueue(New Message() {poMessages}) ' for MTA automated test tools.  See "TestAPI"
        Else
            moReceiveQueue.Enqueue(poMessages)
        End If
    End Sub

    ''' <summary>
    ''' Shows the login form, choosing the beta or standard form from Settings.IsBeta, and returns
    ''' whatever Host the form produces. Any exception is traced and shown in a message box, and
    ''' Nothing is returned.
    ''' </summary>
    Public Shared Function Login(penServer As APIServerType, psAppName As String, psAppLicense As String, Optional psTitle As String = "", Optional psPrompt As String = "", Optional psFirm As String = "", Optional psUsername As String = "") As Host
        Dim loHost As Host
        Try
            CalcFingerPrint(True, penServer = APIServerType.LiveSim)
            BestInternetProvider.Init()

            If Settings.IsBeta Then
                Dim lfrm As New frmLogin2
                loHost = lfrm.Display(penServer, psAppName, psAppLicense, psTitle, psPrompt, psFirm, psUsername, False)
                lfrm.Dispose()
                lfrm = Nothing
            Else
                Dim lfrm As New frmLogin
                loHost = lfrm.Display(penServer, psAppName, psAppLicense, psTitle, psPrompt, psFirm, psUsername, False)
                lfrm.Dispose()
                lfrm = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine("Host::Login Error: " & ex.ToString, "Error")
            MsgBox(ResourceManager.GetResourceString(GetType(Host), "Error occurred while logging in") & ": " & ex.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString(GetType(Host), "Login Error"))
            loHost = Nothing
        End Try

        Return loHost
    End Function

    ''' <summary>
    ''' If the disclaimer form throws, the error is traced and True is returned, so a display
    ''' failure does not block the caller.
    ''' </summary>
    Public Function ShowDisclaimer(Optional psTitle As String = "") As Boolean
        Dim lblnRetrunCode As Boolean
        Try
            Dim lfrm As New frmDisclaimer
            lblnRetrunCode = lfrm.Display(Me, psTitle)
            lfrm.Dispose()
            lfrm = Nothing
        Catch ex As Exception
            Trace.WriteLine("Host::ShowDisclaimer Error: " & ex.ToString, "Error")
            lblnRetrunCode = True
        End Try

        Return lblnRetrunCode

    End Function

    Public Sub ShowReleaseNotes()
        Try
            modGlobal.ShowReleaseNotes(Me, False)
        Catch ex As Exception
            Trace.WriteLine("Host::ShowReleaseNotes Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the data folder once and caches it. The DataPath setting may use
    ''' %CommonApplicationData%, %LocalApplicationData% and %ServerType% placeholders; with
    ''' ServerType "Paper", "%LocalApplicationData%\App\%ServerType%\" becomes the local application
    ''' data folder plus "\App\Paper". Without the setting, the common application data folder is
    ''' used.
    ''' </summary>
    Public Function GetDataPath() As String
        Try
            If mstrDataPath = "" Then
                Dim lstrDataPath As String = Trim(ConfigurationManager.AppSettings("DataPath"))
                If lstrDataPath <> "" Then
                    lstrDataPath = lstrDataPath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd(Path.DirectorySeparatorChar))
                    lstrDataPath = lstrDataPath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd(Path.DirectorySeparatorChar))
                    Dim lstrServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                    lstrDataPath = lstrDataPath.Replace("%ServerType%", lstrServerType)
                    ' The trailing separator is trimmed so callers can append their own.
                    lstrDataPath = lstrDataPath.TrimEnd(Path.DirectorySeparatorChar)
                Else
                    lstrDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd(Path.DirectorySeparatorChar)
                End If

                mstrDataPath = lstrDataPath
                Return mstrDataPath
            Else
                Return mstrDataPath
            End If

        Catch ex As Exception
            ' On error "" is returned and nothing is cached, so the next call tries again.
            Trace.WriteLine(String.Format("Host::GetDataPath: [{0}]", ex.ToString), "Error")
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Reads a value scoped to the current server type; errors are traced and "" is returned, which
    ''' callers must treat as unset.
    ''' </summary>
    Public Function GetRegString(ByVal name As String) As String
        Dim value As String = ""
        Try
            value = modGlobal.GetRegString(name, Settings.ServerType)
        Catch ex As Exception
            Trace.WriteLine("Host::GetRegString Error: " & ex.ToString, "Error")
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Writes a value scoped to the current server type; errors are traced and not rethrown.
    ''' </summary>
    Public Sub SetRegString(ByVal name As String, ByVal value As String)
        Try
            modGlobal.SetRegString(name, value, Settings.ServerType)
        Catch ex As Exception
            Trace.WriteLine("Host::SetRegString Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Runs every 30 seconds. While connected, it moves every newly recorded missing resource key
    ''' into one message, removing each key from the shared collection as it goes, and sends the
    ''' message only when it holds at least one key. While disconnected, keys stay in the collection
    ''' for a later tick.
    ''' </summary>
    Private Sub moResourceTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles moResourceTimer.Elapsed
        If IsConnected Then

            Dim loMsg As New MsgMissingResource

            For Each loResource As ResourceManager.MissingResource In ResourceManager.NewMissingResources.Values
                loMsg.Resources.Add(loResource.Key())
                Dim lResource As ResourceManager.MissingResource = Nothing
                ResourceManager.NewMissingResources.TryRemove(loResource.Key(), lResource)
            Next

            If loMsg.Resources.Count > 0 Then
                SendMessage(loMsg, False)
            End If
        End If

    End Sub
End Class
