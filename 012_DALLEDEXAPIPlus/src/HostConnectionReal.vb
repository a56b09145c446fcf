' Keeps one live link to the host for a given driver mode, building, rebuilding and tearing down a
' Connection and passing its events up to the HostConnection base. Start sets the
' should-be-connected flag and calls SetupConnection, which disposes any old link under the host's
' write lock, picks a server and connects. On connect, Heartbeat mode runs a heartbeat exchange
' and every other mode sends a master login, whose response sets the logged-in flag that gates
' SendMessage. Failed connects and unexpected disconnects loop back into SetupConnection, while
' Stop and Dispose clear the flag so that loop builds nothing further.
Imports DALLEDEX.Messages
Imports DALLEDEX.Connections

Friend Class HostConnectionReal
    Inherits HostConnection

    Private menMode As DriverMode
    Private WithEvents moConnection As Connection
    Private moSvrConfig As List(Of ConnectionSvrConfiguration.ConnectionServer)
    ''' <summary>
    ''' Index of the server SetupNormalConnection used last; starting at -1 makes the first pick
    ''' index 0.
    ''' </summary>
    Private miLastSvrConfig As Integer = -1
    Dim msSpecificServer As String
    Dim msDescription As String
    Dim mbDisconnecting As Boolean = False
    Private moHost As Host
    Private mbLoggedIn As Boolean = False
    ''' <summary>
    ''' Heartbeat counters are never reset in this class, so they accumulate across reconnects;
    ''' miHeartbeatTime is the sum of round-trip ticks over all responses.
    ''' </summary>
    Private miHeartbeatSent As Integer = 0
    Private miHeartbeatReceived As Integer = 0
    Private miHeartbeatTime As Long = 0
    ''' <summary>
    ''' True from Start until Stop or Dispose; SetupConnection and the Disconnected handler only
    ''' build a new link while it is set.
    ''' </summary>
    Private mbShouldBeConnected As Boolean = False
    ''' <summary>
    ''' Consecutive failed connect attempts, reset on a successful connect; drives the back-off in
    ''' moConnection_ConnectFailed.
    ''' </summary>
    Private mlConnectFailedCount As Long = 0
    Private mbIsDisposed As Boolean = False
    Private mbConnectionLogEnable As Boolean = False

    Public Overrides ReadOnly Property Mode() As DriverMode
        Get
            Return menMode
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return msDescription
        End Get
    End Property

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            If moConnection Is Nothing Then
                Return False
            Else
                Return moConnection.IsConnected
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property IsLoggedIn() As Boolean
        Get
            ' Checking the connection first makes this read False whenever no connection object
            ' exists, whatever the flag holds.
            If moConnection Is Nothing Then
                Return False
            Else
                Return mbLoggedIn
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property HostAddress() As String
        Get
            If moConnection Is Nothing Then
                Return ""
            Else
                Return moConnection.HostAddress
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property HeartbeatsDropped() As Integer
        Get
            ' Sent minus answered, e.g. 5 sent and 4 answered gives 1.
            Return miHeartbeatSent - miHeartbeatReceived
        End Get
    End Property

    Public Overrides ReadOnly Property HeartbeatSpeed() As Long
        Get
            ' Average round trip in ticks, e.g. 50,000 ticks over 5 responses gives 10,000;
            ' Math.Max keeps the divisor at least 1 so no responses yields 0 instead of a division
            ' by zero.
            Return miHeartbeatTime / Math.Max(1, miHeartbeatReceived)
        End Get
    End Property

    Public Overrides Function RemoteTime() As Date
        ' With no connection, the local high-resolution clock stands in for the remote one.
        If moConnection Is Nothing Then
            Return HighResolutionDateTime.Now
        Else
            Return moConnection.RemoteTime()
        End If
    End Function

    Public Overrides Function RemoteTime(ByVal pdTime As Date) As Date
        If moConnection Is Nothing Then
            Return HighResolutionDateTime.Now
        Else
            Return moConnection.RemoteTime(pdTime)
        End If
    End Function

    Public Overrides Property ConnectionLogsEnable() As Boolean
        Get
            Return mbConnectionLogEnable
        End Get
        Set(ByVal value As Boolean)
            mbConnectionLogEnable = value
        End Set
    End Property

    Friend Sub New(ByVal poHost As Host, ByVal penMode As DriverMode, ByVal poSvr As ConnectionSvrConfiguration, Optional ByVal psSpecificServer As String = "")
        moHost = poHost
        menMode = penMode

        ' The randomized list is fetched once, so its order is fixed for this object's life and
        ' the round-robin walks that order.
        moSvrConfig = poSvr.GetRandomizedBestInternetProviderList()
        msSpecificServer = psSpecificServer
    End Sub

    Public Overrides Sub Dispose()
        ' Repeated Dispose calls do nothing; clearing mbShouldBeConnected before Disconnect keeps
        ' a Disconnected event raised during teardown from starting a new link.
        If mbIsDisposed = False Then
            mbIsDisposed = True
            mbShouldBeConnected = False
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' penLoginResult is only passed to Disconnect as the result reported for the session being
    ''' closed. The host write lock is held for the whole rebuild and released in Finally, even when
    ''' the exception below is thrown.
    ''' </summary>
    Private Sub SetupConnection(Optional ByVal pbAdmin As Boolean = False, Optional ByVal penLoginResult As Messages.LoginResult = Messages.LoginResult.ConnectFail)
        If mbIsDisposed = True Then
            ErrorTrace("HostConnectionReal.SetUpConnection(), Object has been disposed.")
            Exit Sub
        End If

        ' -- Create Connection -- throw exception if moConnection is set incorrectly.
        moHost.EnterWriteLock("HostConnectionReal::SetupConnection", -1)
        Try
            ' The old link is always torn down first, so calling this with mbShouldBeConnected
            ' cleared simply disconnects.
            Disconnect(penLoginResult)

            If mbShouldBeConnected Then
                ' A specific server name applies only in Streaming and LastRequest modes; other
                ' modes ignore it and rotate through the list.
                If (menMode = DriverMode.Streaming Or menMode = DriverMode.LastRequest) AndAlso msSpecificServer <> "" Then
                    SetupSpecificConnection()
                Else
                    SetupNormalConnection()
                End If

                ' Nothing here means setup produced no connection, for example an empty server
                ' list in SetupNormalConnection.
                If moConnection IsNot Nothing Then
                    moConnection.Name = String.Format("{0}-{1}", moHost.UserData.AppName, menMode)
                    moConnection.Batching = Connection.BatchSetting.DelayedAndBatched

                    ' Settings
                    moConnection.ReadyForMessages = True
                    mbDisconnecting = False

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnectionReal::SetupConnection Connection Created: {0}, {1}, {2}", moConnection.Name, moConnection.SessionID, moConnection.HostAddress), "T4APIPlus")

                    ' Connect is called last, after name, batching and message readiness are set
                    ' on the new connection.
                    moConnection.Connect()
                Else
                    Trace.WriteLine("HostConnectionReal::SetupConnection No Connection Created", "Error")

                    Throw New Exception("No connection could be created")
                End If
            End If

        Finally
            moHost.ExitLock("HostConnectionReal::SetupConnection")
        End Try
    End Sub

    ''' <summary>
    ''' Matches the server description case-insensitively; moConnection is Nothing on entry because
    ''' Disconnect cleared it, so the check below sees only this loop's result. With no match, an
    ''' SSL connection is built treating the name as the host address.
    ''' </summary>
    Private Sub SetupSpecificConnection()
        For Each oServer In moSvrConfig
            If UCase(oServer.Description) = UCase(msSpecificServer) Then
                moConnection = Connection.CreateConnection(oServer, False)
                Exit For
            End If
        Next
        If moConnection Is Nothing Then
            Dim oHashTable As New Hashtable
            oHashTable.Add("Type", "SSLConnection")
            oHashTable.Add("HostAddress", msSpecificServer)
            oHashTable.Add("Log", ConnectionLogsEnable.ToString())

            moConnection = Connection.CreateConnection(oHashTable, False)
        End If
    End Sub

    Private Sub SetupNormalConnection()

        If moSvrConfig.Count > 0 Then
            ' Round-robin: with 3 servers the index goes 0, 1, 2, then 3 wraps to 0, so each retry
            ' after a failure moves to the next server.
            miLastSvrConfig += 1
            If miLastSvrConfig >= moSvrConfig.Count Then miLastSvrConfig = 0
            Dim oServer = moSvrConfig.Item(miLastSvrConfig)

            oServer.Add("Log", ConnectionLogsEnable.ToString())
            moConnection = Connection.CreateConnection(oServer, False)

            ' Description reflects the last server chosen this way; a specific connection leaves
            ' it unchanged.
            msDescription = oServer.Description
        Else
            Trace.WriteLine("HostConnectionReal::SetupNormalConnection No Connections to choose from", "Error")
        End If
    End Sub

    Private Sub moConnection_Connected(ByVal poConnection As DALLEDEX.Connections.Connection) Handles moConnection.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnectionReal::moConnection_Connected [{0}] {1}", moConnection.HostAddress, menMode), "T4APIPlus")

        ' Clearing the count here ends any back-off started by earlier failures.
        mlConnectFailedCount = 0
        OnConnected()

        ' Heartbeat mode skips the master login and starts the heartbeat exchange instead.
        Select Case menMode
            Case DriverMode.Heartbeat
                SendHeartbeat()
                Exit Sub
        End Select

        LoginMaster()
    End Sub


    Private Sub moConnection_ConnectFailed(ByVal poConnection As DALLEDEX.Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        Trace.WriteLine(String.Format("HostConnectionReal::moConnection_ConnectFailed [{0}] {1}", moConnection.HostAddress, menMode), "Error")

        ' Back-off: failures 1 to 5 retry at once, 6 to 60 wait 1 s, beyond 60 wait 5 s, each
        ' sleep blocking the thread that raised the event. pbRetry is left alone; the retry is
        ' SetupConnection itself.
        mlConnectFailedCount += 1
        If mlConnectFailedCount > 60 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnectionReal::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 5s", moConnection.HostAddress, menMode, mlConnectFailedCount), "T4APIPlus")
            Threading.Thread.Sleep(5000)
        ElseIf mlConnectFailedCount > 5 Then
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnectionReal::moConnection_ConnectFailed [{0}] {1}, FailCount: {2}, Sleeping for 1s", moConnection.HostAddress, menMode, mlConnectFailedCount), "T4APIPlus")
            Threading.Thread.Sleep(1000)
        End If


        SetupConnection()
        Exit Sub
    End Sub

    Private Sub moConnection_Disconnected(ByVal poConnection As DALLEDEX.Connections.Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        Trace.WriteLine(String.Format("HostConnectionReal::moConnection_Disconnected [{0}] {1}", poConnection.HostAddress, menMode), "Error")

        ' Login is cleared on every disconnect; a new link is built only while still wanted and
        ' not disposed.
        mbLoggedIn = False

        If mbShouldBeConnected AndAlso mbIsDisposed = False Then
            OnDisconnected(psReason)

            SetupConnection()
        End If
    End Sub

    Private Sub moConnection_Message(ByVal poConnection As DALLEDEX.Connections.Connection, ByVal poMessage As DALLEDEX.Messages.Message) Handles moConnection.Message
        ' Login and heartbeat responses are consumed here; everything else goes to the base
        ' through OnMessage.
        Select Case poMessage.MessageType
            Case MessageType.LoginMasterResponse
                ProcessLoginResponse(poMessage)

            Case MessageType.Heartbeat
                ProcessHeartbeatResponse(poMessage)

            Case Else
                OnMessage(poMessage)
        End Select
    End Sub

    Private Sub moConnection_Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean) Handles moConnection.Verify
        ' The subject's first part, up to its first comma, is its CN: "CN=*.hostauth.example, O=...".
        ' The pattern takes the wildcard names (*.hostauth.example, *.sim.hostauth.example) and any
        ' host of the domain.
        Dim lsCN As String = psRemoteName.Split(","c)(0)
        If lsCN Like "CN=*.hostauth.example" = False Then

            Exit Sub
        End If
        ' pbValid is only ever set to True here. When the CN names no host of the domain, it is
        ' left as the caller passed it, whatever the target domain is.
        pbValid = True
    End Sub


#Region " Send Message "

    Public Overrides Function SendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        If moConnection Is Nothing Then
            Trace.WriteLine(String.Format("HostConnectionReal::SendMessage {0} No Connection to send message: {1}", menMode.ToString(), poMessage.MessageType.ToString()), "T4APIPlus")
            Return False
        End If

        ' Before login only login, connection and two-factor message types pass, letting the login
        ' exchange run on a fresh link; anything else is traced and returns False.
        If mbLoggedIn = True OrElse (poMessage.MessageType = MessageType.Login OrElse poMessage.MessageType = MessageType.LoginMaster OrElse poMessage.MessageType = MessageType.LoginResponse2) OrElse poMessage.MessageType = MessageType.Connection OrElse poMessage.MessageType = MessageType.Fa2logon OrElse poMessage.MessageType = MessageType.TwoFactorAuthentication Then
            Return moConnection.SendMessage(poMessage)
        Else
            Trace.WriteLine(String.Format("HostConnectionReal::SendMessage [{0}] {1} Not logged in so cannot send message: {2}", moConnection.HostAddress, menMode.ToString(), poMessage.MessageType.ToString()), "T4APIPlus")
            Return False
        End If
    End Function

#End Region

    Public Overrides Sub Disconnect(Optional ByVal penLoginResult As Messages.LoginResult = Messages.LoginResult.ConnectFail)
        ' When logged in, a MsgLoginResponse2 carrying penLoginResult is sent before disposing.
        ' Exceptions from the send and from Dispose are swallowed so moConnection always ends up
        ' Nothing.
        mbDisconnecting = True

        moHost.EnterWriteLock("HostConnectionReal::Disconnect", -1)
        Try
            If moConnection IsNot Nothing Then
                Try
                    If moConnection.IsConnected Then
                        If mbLoggedIn Then
                            Dim oLR2 As New DALLEDEX.Messages.MsgLoginResponse2
                            oLR2.UserID = "" ' We are assuming that this will feedback with the proper userid
                            oLR2.Result = penLoginResult
                            Me.SendMessage(oLR2)
                        End If
                    End If
                Catch e As Exception
                End Try
                ' Cleared before Dispose so that later sends are refused.
                mbLoggedIn = False

                Try
                    moConnection.Dispose()
                Catch e As Exception
                End Try

                moConnection = Nothing
            End If
        Finally
            moHost.ExitLock("HostConnectionReal::Disconnect")
        End Try
    End Sub

    Public Overrides Sub Start()
        If mbIsDisposed = True Then
            ErrorTrace("HostConnectionReal.Start(), Object has been disposed.")
            Exit Sub
        End If

        ' Set before SetupConnection, which builds nothing while the flag is False.
        mbShouldBeConnected = True
        SetupConnection()
    End Sub

    Public Overrides Sub [Stop]()
        ' Cleared before Disconnect so the Disconnected handler does not reconnect.
        mbShouldBeConnected = False
        Disconnect()
    End Sub

    Public Overrides Sub FailAndRetry()
        ' Closes the current session reporting LoginFailCannotConnect, then reconnects if the
        ' object is still meant to be connected.
        SetupConnection(False, LoginResult.LoginFailCannotConnect)
    End Sub

#Region " Login Master "

    Private Sub LoginMaster()
        ' The login message comes from the master user's data; SendMessage lets it through
        ' although not yet logged in.
        Dim oLoginMsg = moHost.UserData.MasterUser.GetLoginMaster()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("HostConnectionReal::LoginMaster [{0}] {1} User: {2}\{3}", moConnection.HostAddress, menMode, oLoginMsg.Firm, oLoginMsg.Username), "Warning")
        SendMessage(oLoginMsg)
    End Sub

    Private Sub ProcessLoginResponse(ByVal poMessage As DALLEDEX.Messages.Message)
        Dim oLoginResponse As MsgLoginResponse2 = CType(poMessage, MsgLoginResponse2)

        ' A response for another user name is not this connection's login and is forwarded as an
        ' ordinary message.
        If oLoginResponse.UserName = moHost.UserData.Username Then
            If oLoginResponse.Result = LoginResult.Success Then
                mbLoggedIn = True
            Else
                mbLoggedIn = False
            End If
            ' The base is told of the response on success and failure alike; a failed login then
            ' drops the link. That Disconnect sends no MsgLoginResponse2, since the flag is
            ' already False.
            OnLoginMasterSuccess(oLoginResponse)
            If mbLoggedIn = False Then
                Disconnect()
            End If
        Else
            OnMessage(poMessage)
        End If
    End Sub

#End Region

#Region " Heartbeat "

    Private Sub SendHeartbeat()
        Dim oHeart As New MsgHeartbeat
        ' The response carries back a timestamp that is subtracted from the current ticks on
        ' arrival, which yields the round trip.
        oHeart.TimeStamp = HighResolutionDateTime.Now.Ticks

        If SendMessage(oHeart) Then
            ' Only sends that SendMessage accepted are counted.
            miHeartbeatSent += 1
        End If
    End Sub

    Private Sub ProcessHeartbeatResponse(ByVal poMessage As DALLEDEX.Messages.Message)
        Dim oHeart As MsgHeartbeatResponse = CType(poMessage, MsgHeartbeatResponse)

        ' Math.Max keeps a negative difference from lowering the total.
        miHeartbeatTime += Math.Max(0, HighResolutionDateTime.Now.Ticks - oHeart.TimeStamp)
        miHeartbeatReceived += 1

        ' Ping-pong: each response triggers the next heartbeat until five have been sent, e.g. the
        ' response to the fifth calls OnHeartbeatingComplete.
        If miHeartbeatSent < 5 Then
            SendHeartbeat()
        Else
            OnHeartbeatingComplete()
        End If
    End Sub

#End Region

End Class
