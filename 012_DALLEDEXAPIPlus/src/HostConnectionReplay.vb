' Plays recorded connection logs through the HostConnection interface instead of talking to a live
' host. The nested ReplayLog gathers log files from a folder and creates a named thread in
' Connect. It raises Connected on a thread-pool thread and starts its thread only when a Login or
' ReplayCommand is sent. The outer class reacts to Connected: in Replay mode it runs heartbeat
' round trips, otherwise it sends the master login. Incoming messages are routed by type, and
' login results set mbLoggedIn, which gates outgoing messages. Start sets mbShouldBeConnected
' before building the ReplayLog; Stop and Dispose clear it and tear down under the host's write
' lock.
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.IO.Directory
Imports System.Configuration
Imports Newtonsoft.Json
Imports DALLEDEX.Messages

Friend Class HostConnectionReplay
  Inherits HostConnection

  ''' <summary>
  ''' Chooses what follows Connected: DriverMode.Replay runs the heartbeat sequence, and any other
  ''' mode sends the master login.
  ''' </summary>
  Private menMode As DriverMode
  Private WithEvents moConnection As ReplayLog
  Private msReplayPath As String
  Private msDescription As String
  Private mbDisconnecting As Boolean = False
  Private moHost As Host
  ''' <summary>
  ''' Set only from a login response's Result and cleared on disconnect; SendMessage uses it to
  ''' decide which message types may pass.
  ''' </summary>
  Private mbLoggedIn As Boolean = False
  ''' <summary>
  ''' Together these feed HeartbeatsDropped (sent minus received) and HeartbeatSpeed (summed
  ''' round-trip ticks divided by responses).
  ''' </summary>
  Private miHeartbeatSent As Integer = 0
  Private miHeartbeatReceived As Integer = 0
  Private miHeartbeatTime As Long = 0
  ''' <summary>
  ''' SetupConnection builds a ReplayLog only while this is True; Start sets it, Stop and Dispose
  ''' clear it.
  ''' </summary>
  Private mbShouldBeConnected As Boolean = False
  Private mbIsDisposed As Boolean = False

  Partial Private Class ReplayLog
    Implements IDisposable

    ''' <summary>
    ''' Both file patterns are merged into one list and sorted by path text, so the two kinds
    ''' interleave in name order.
    ''' </summary>
    Private msFiles As New List(Of String)
    ''' <summary>
    ''' Stays -1 until a file is selected; HostAddress returns an empty string for any index outside
    ''' msFiles.
    ''' </summary>
    Private miCurrentFile As Integer = -1
    Private moThread As Thread
    Private miReplaySpeed As Integer = 1
    Private mdSkipDepthUntil As Date = New Date(0)

    Public Event Connected()
    Public Event ConnectFailed(ByVal psReason As String)
    Public Event Disconnected(ByVal psReason As String)
    Public Event Message(ByVal poMessage As DALLEDEX.Messages.Message)

    Public Sub New(psReplayPath As String)
      Integer.TryParse(ConfigurationManager.AppSettings("ReplaySpeed"), miReplaySpeed)
      Date.TryParse(ConfigurationManager.AppSettings("ReplaySkipDepthUntil"), mdSkipDepthUntil)

      ' GetFiles searches only the top folder, and a missing folder makes it throw, so
      ' construction fails.
      msFiles.AddRange(GetFiles(psReplayPath, "*.T4ConnectionLog"))
      msFiles.AddRange(GetFiles(psReplayPath, "*.t4zip"))
      msFiles.Sort()
    End Sub

    Public Sub Connect()
      ' The thread is only created here; SendMessage starts it later, so IsConnected is True
      ' before anything is read.
      moThread = ThreadUtil.CreateThread(AddressOf Me.OnThread, "ReplayLog")
      ' Queued to the thread pool so Connected fires after Connect returns, on another thread; by
      ' then SetupConnection has assigned moConnection, so handlers can read HostAddress.
      ThreadPool.QueueUserWorkItem(AddressOf Me.RaiseConnected)
    End Sub
    Private Sub RaiseConnected(state As Object)
      RaiseEvent Connected()
    End Sub

    Public ReadOnly Property IsConnected As Boolean
      Get
        Return moThread IsNot Nothing
      End Get
    End Property

    Public ReadOnly Property HostAddress As String
      Get
        If miCurrentFile >= 0 AndAlso miCurrentFile < msFiles.Count Then
          Return msFiles(miCurrentFile)
        Else
          Return ""
        End If
      End Get
    End Property

    Public Function SendMessage(poMessage As DALLEDEX.Messages.Message) As Boolean
      Select Case poMessage.MessageType
        Case MessageType.ReplayCommand, MessageType.Login
          ' The replay thread is created in Connect but only started here, when a ReplayCommand
          ' or the client's login arrives, so playback waits until the client asks for it.
          If (moThread.ThreadState And ThreadState.Unstarted) <> 0 Then moThread.Start()
      End Select
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      ' Repeated Dispose calls skip StopThread once disposedValue is set.
      If Not Me.disposedValue Then
        If disposing Then
          ThreadUtil.StopThread(moThread)
        End If
      End If
      Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
    End Sub
#End Region
  End Class

  ''' <summary>
  ''' Only stores settings; no ReplayLog exists until Start calls SetupConnection.
  ''' </summary>
  Friend Sub New(poHost As Host, penMode As DriverMode, psReplayPath As String)
    moHost = poHost
    menMode = penMode
    msReplayPath = psReplayPath
  End Sub

  ''' <summary>
  ''' mbIsDisposed makes later calls no-ops and makes Start and SetupConnection return early.
  ''' </summary>
  Public Overrides Sub Dispose()
    If Not mbIsDisposed Then
      mbIsDisposed = True
      mbShouldBeConnected = False
      Disconnect()
    End If
  End Sub

  ''' <summary>
  ''' The new ReplayLog is assigned to moConnection before Connect, so the Connected handler, which
  ''' runs asynchronously, finds it set.
  ''' </summary>
  Private Sub SetupConnection(Optional pbAdmin As Boolean = False, Optional penLoginResult As LoginResult = LoginResult.Offline)
    If mbIsDisposed Then
      Tracing.ErrorTrace("HostConnectionReplay.SetUpConnection(), Object has been disposed.")
      Return
    End If
    If mbShouldBeConnected Then
      moConnection = New ReplayLog(msReplayPath)
      moConnection.Connect()
    End If
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread; OnConnected is reported before the heartbeat or login exchange
  ''' starts.
  ''' </summary>
  Private Sub moConnection_Connected() Handles moConnection.Connected
    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine(String.Format("HostConnectionReplay::moConnection_Connected [{0}] {1}", moConnection.HostAddress, menMode), "T4APIPlus")
    End If
    OnConnected()
    Select Case menMode
      Case DriverMode.Replay
        SendHeartbeat()
      Case Else
        LoginMaster()
    End Select
  End Sub

  Private Sub moConnection_ConnectFailed(psReason As String) Handles moConnection.ConnectFailed
    Trace.WriteLine(String.Format("HostConnectionReplay::moConnection_ConnectFailed [{0}] {1}", moConnection.HostAddress, menMode), "Error")
  End Sub

  Private Sub moConnection_Disconnected(psReason As String) Handles moConnection.Disconnected
    Trace.WriteLine(String.Format("HostConnectionReplay::moConnection_Disconnected [{0}] {1}", moConnection.HostAddress, menMode), "Error")
    mbLoggedIn = False
  End Sub
  ''' <summary>
  ''' Compressed and MessageArray messages recurse into this method, so a login response inside an
  ''' array still reaches ProcessLoginResponse. UserSettings get the host's username written in
  ''' before forwarding.
  ''' </summary>
  Private Sub moConnection_Message(poMessage As DALLEDEX.Messages.Message) Handles moConnection.Message
    Select Case poMessage.MessageType
      Case MessageType.LoginMasterResponse
        ProcessLoginResponse(poMessage)
      Case MessageType.Heartbeat
        ProcessHeartbeatResponse(poMessage)
      Case MessageType.None
        ' Ignore this message
      Case MessageType.UserSettings
        DirectCast(poMessage, MsgUserSettings).Username = moHost.UserData.Username
        OnMessage(poMessage)
      Case MessageType.Compressed
        moConnection_Message(DirectCast(poMessage, MsgCompressed).Message)
      Case MessageType.MessageArray
        For Each loMessage As DALLEDEX.Messages.Message In CType(poMessage, MessageArray)
          moConnection_Message(loMessage)
        Next
      Case Else
        OnMessage(poMessage)
    End Select
  End Sub
  ''' <summary>
  ''' Example: a Login message passes before login and starts the replay thread; any other type
  ''' outside the list returns False and is traced until a successful login response arrives.
  ''' </summary>
  Public Overrides Function SendMessage(poMessage As Message) As Boolean
    If moConnection Is Nothing Then
      Trace.WriteLine(String.Format("HostConnectionReplay::SendMessage {0} No Connection to send message: {1}", menMode, poMessage.MessageType.ToString), "T4APIPlus")
      Return False
    End If
    ' Before login, only heartbeat, login, replay-command, user-settings and None messages may pass.
    If mbLoggedIn OrElse poMessage.MessageType = MessageType.Heartbeat OrElse poMessage.MessageType = MessageType.Login OrElse poMessage.MessageType = MessageType.ReplayCommand OrElse poMessage.MessageType = MessageType.UserSettings OrElse poMessage.MessageType = MessageType.None Then
      Return moConnection.SendMessage(poMessage)
    Else
      Trace.WriteLine(String.Format("HostConnectionReplay::SendMessage [{0}] {1} Not logged in so cannot send message: {2}", moConnection.HostAddress, menMode, poMessage.MessageType.ToString), "T4APIPlus")
      Return False
    End If
  End Function

  ''' <summary>
  ''' The logout message is sent while mbLoggedIn is still True, because SendMessage blocks types
  ''' outside the pre-login list once it is cleared. Errors from sending or disposing are swallowed
  ''' so moConnection is always cleared, and the lock is released in Finally.
  ''' </summary>
  Public Overrides Sub Disconnect(Optional ByVal penLoginResult As LoginResult = LoginResult.ConnectFail)
    mbDisconnecting = True
    moHost.EnterWriteLock("HostConnectionReplay::Disconnect", -1)
    Try
      If moConnection IsNot Nothing Then
        Try
          If moConnection.IsConnected AndAlso mbLoggedIn Then
            Dim loLogoutMessage As New MsgLoginResponse2
            loLogoutMessage.UserID = ""
            loLogoutMessage.Result = penLoginResult
            SendMessage(loLogoutMessage)
          End If
        Catch ex As Exception
        End Try
        mbLoggedIn = False
        Try
          moConnection.Dispose()
        Catch ex As Exception
        End Try
        moConnection = Nothing
      End If
    Finally
      moHost.ExitLock("HostConnectionReplay::Disconnect")
    End Try
  End Sub

  Public Overrides Sub Start()
    If mbIsDisposed Then
      Tracing.ErrorTrace("HostConnectionReplay.Start(), Object has been disposed.")
      Return
    End If
    mbShouldBeConnected = True
    SetupConnection()
  End Sub

  ''' <summary>
  ''' Unlike Dispose, this leaves the object reusable, so Start can build a fresh ReplayLog.
  ''' </summary>
  Public Overrides Sub [Stop]()
    mbShouldBeConnected = False
    Disconnect()
  End Sub
  ''' <summary>
  ''' Has an effect only while mbShouldBeConnected is True and the object is not disposed.
  ''' </summary>
  Public Overrides Sub FailAndRetry()
    SetupConnection(False, LoginResult.Reconnect)
  End Sub

  ''' <summary>
  ''' The login goes through SendMessage, where the Login type is allowed before login and starts
  ''' the replay thread.
  ''' </summary>
  Private Sub LoginMaster()
    Dim loLoginMaster As MsgLogin = moHost.UserData.MasterUser.GetLoginMaster
    If goSwitchTrace.TraceInfo Then
      Trace.WriteLine(String.Format("HostConnectionReplay::LoginMaster [{0}] {1} User: {2}\{3}", moConnection.HostAddress, menMode, loLoginMaster.Firm, loLoginMaster.Username), "Warning")
    End If
    SendMessage(loLoginMaster)
  End Sub

  ''' <summary>
  ''' mbLoggedIn is set before OnLoginMasterSuccess so handlers see the new IsLoggedIn value; a
  ''' failed result disconnects only after they are notified.
  ''' </summary>
  Private Sub ProcessLoginResponse(poMessage As Message)
    With DirectCast(poMessage, MsgLoginResponse2)
      .UserName = moHost.UserData.Username
      If .Result = LoginResult.Success Then
        mbLoggedIn = True
      Else
        mbLoggedIn = False
      End If
      OnLoginMasterSuccess(DirectCast(poMessage, MsgLoginResponse2))
      If Not mbLoggedIn Then
        Disconnect()
      End If
    End With
  End Sub

  ''' <summary>
  ''' The sent count grows only when SendMessage reports True, which keeps HeartbeatsDropped tied to
  ''' messages that went out.
  ''' </summary>
  Private Sub SendHeartbeat()
    Dim loMsg As New MsgHeartbeat
    loMsg.TimeStamp = HighResolutionDateTime.Now.Ticks
    If SendMessage(loMsg) Then
      miHeartbeatSent += 1
    End If
  End Sub
  ''' <summary>
  ''' Each response triggers the next heartbeat until five have been sent; the fifth response ends
  ''' the sequence with OnHeartbeatingComplete. Negative round trips count as zero.
  ''' </summary>
  Private Sub ProcessHeartbeatResponse(poMessage As Message)
    With CType(poMessage, MsgHeartbeatResponse)
      miHeartbeatTime += Math.Max(0, HighResolutionDateTime.Now.Ticks - .TimeStamp)
      miHeartbeatReceived += 1
      If miHeartbeatSent < 5 Then
        SendHeartbeat()
      Else
        OnHeartbeatingComplete()
      End If
    End With
  End Sub

  Public Overrides ReadOnly Property Mode As DriverMode
    Get
      Return menMode
    End Get
  End Property

  Public Overrides ReadOnly Property Description As String
    Get
      Return msDescription
    End Get
  End Property

  ''' <summary>
  ''' True as soon as SetupConnection assigns moConnection, even before the Connected event.
  ''' </summary>
  Public Overrides ReadOnly Property IsConnected As Boolean
    Get
      Return moConnection IsNot Nothing
    End Get
  End Property

  Public Overrides ReadOnly Property IsLoggedIn As Boolean
    Get
      If moConnection Is Nothing Then
        Return False
      End If
      Return mbLoggedIn
    End Get
  End Property

  Public Overrides ReadOnly Property HostAddress As String
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' Example: 5 sent and 4 received gives 1.
  ''' </summary>
  Public Overrides ReadOnly Property HeartbeatsDropped As Integer
    Get
      Return miHeartbeatSent - miHeartbeatReceived
    End Get
  End Property
  ''' <summary>
  ''' Math.Max keeps the divisor at least 1, so with no responses this returns 0; e.g. 50,000 ticks
  ''' over 5 responses gives 10,000 ticks (1 ms).
  ''' </summary>
  Public Overrides ReadOnly Property HeartbeatSpeed As Long
    Get
      Return Convert.ToInt64(miHeartbeatTime / CDbl(Math.Max(1, miHeartbeatReceived)))
    End Get
  End Property

  ''' <summary>
  ''' Both overloads return local high-resolution time, and this one ignores pdTime.
  ''' </summary>
  Public Overrides Function RemoteTime() As Date
    Return HighResolutionDateTime.Now
  End Function
  Public Overrides Function RemoteTime(ByVal pdTime As Date) As Date
    Return HighResolutionDateTime.Now
  End Function

End Class
