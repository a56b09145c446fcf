' Defines the abstract base for every connection type and a factory that builds one from
' configuration. Subclasses implement connecting, sending, and the status and statistics members.
' They report activity through the protected RaiseEvent helpers, because Visual Basic lets only
' the declaring class raise its events. Several events carry ByRef flags that handlers set to
' answer back, such as whether to retry or whether a peer is valid. The CreateConnection overloads
' turn a dictionary, a server list or a single server entry into one call that chooses the
' concrete class from the entry's Type value.
Option Explicit On
Imports System.Collections
Imports DALLEDEX.Messages

Public MustInherit Class Connection : Implements IDisposable

    'Events
    Public Event Message(ByVal poConnection As Connection, ByVal poMessage As Message)
    Protected Sub RaiseEventMessage(ByVal poConnection As Connection, ByVal poMessage As Message)
        RaiseEvent Message(poConnection, poMessage)
    End Sub

    Public Event Connected(ByVal poConnection As Connection)
    Protected Sub RaiseEventConnected(ByVal poConnection As Connection)
        RaiseEvent Connected(poConnection)
    End Sub

    ''' <summary>
    ''' Handlers may set pbRetry. The raising subclass reads it after RaiseEvent returns, and with
    ''' several handlers the last one to write it decides.
    ''' </summary>
    Public Event Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
    Protected Sub RaiseEventDisconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
        RaiseEvent Disconnected(poConnection, psReason, pbRetry)
    End Sub

    Public Event SendBacklogError(ByVal poConnection As Connection, ByVal psReason As String)
    Protected Sub RaiseEventSendBacklogError(ByVal poConnection As Connection, ByVal psReason As String)
        RaiseEvent SendBacklogError(poConnection, psReason)
    End Sub

    ''' <summary>
    ''' Uses the same ByRef pattern as Disconnected: handlers answer whether to retry after a failed
    ''' connect.
    ''' </summary>
    Public Event ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
    Protected Sub RaiseEventConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean)
        RaiseEvent ConnectFailed(poConnection, psReason, pbRetry)
    End Sub

    ''' <summary>
    ''' Handlers set pbValid to accept or reject the remote name for the domain, and the raising
    ''' subclass reads it once every handler has run.
    ''' </summary>
    Public Event Verify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)
    Protected Sub RaiseEventVerify(ByVal psRemoteName As String, ByVal psDomainName As String, ByRef pbValid As Boolean)
        RaiseEvent Verify(psRemoteName, psDomainName, pbValid)
    End Sub

    Public Event Heartbeat(ByVal poConnection As Connection)
    Protected Sub RaiseEventHeartbeat(ByVal poConnection As Connection)
        RaiseEvent Heartbeat(poConnection)
    End Sub

    ''' <summary>
    ''' pbHandled lets a handler report that it dealt with the heartbeat message; the raising
    ''' subclass reads it after the event returns.
    ''' </summary>
    Public Event HeartbeatSendNeeded(ByVal poConnection As Connection, ByVal poMessage As Message, ByRef pbHandled As Boolean)
    Protected Sub RaiseEventHeartbeatSendNeeded(ByVal poConnection As Connection, ByVal poMessage As Message, ByRef pbHandled As Boolean)
        RaiseEvent HeartbeatSendNeeded(poConnection, poMessage, pbHandled)
    End Sub

    ''' <summary>
    ''' Performance events carry a message count, a length and an elapsed time in milliseconds.
    ''' </summary>
    Public Event MsgReceivePerformance(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
    Protected Sub RaiseEventMsgReceivePerformance(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
        RaiseEvent MsgReceivePerformance(piCount, piLength, pdecMilliseconds)
    End Sub

    Public Event MsgSentPerformance(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
    Protected Sub RaiseEventMsgSentPerformance(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
        RaiseEvent MsgSentPerformance(piCount, piLength, pdecMilliseconds)
    End Sub

    'Interface Methods and Properties
    Public MustOverride Sub Connect()
    Public MustOverride Sub Disconnect()
    Public MustOverride Function SendMessage(ByVal poMessage As Message) As Boolean
    ''' <summary>
    ''' Overload for sending a collection of messages in one call; both SendMessage forms return a
    ''' Boolean result.
    ''' </summary>
    Public MustOverride Function SendMessage(ByVal poMessages As ICollection) As Boolean

    Public MustOverride ReadOnly Property HostAddress() As String
    Public MustOverride ReadOnly Property LocalAddress() As String
    Public MustOverride ReadOnly Property RemoteAddress() As String
    Public MustOverride ReadOnly Property SessionID() As String
    Public MustOverride Property Name() As String
    Public MustOverride ReadOnly Property IsConnected() As Boolean
    Public MustOverride ReadOnly Property ShouldBeConnected() As Boolean
    Public MustOverride ReadOnly Property PendingHeartbeats() As Integer
    Public MustOverride Property ReadyForMessages() As Boolean
    Public MustOverride Function RemoteTime() As Date
    Public MustOverride Function RemoteTime(ByVal pdTime As Date) As Date
    Public MustOverride Property ExpectingDisconnect() As Boolean
    Public MustOverride Property RespondToHeartbeats() As Boolean

    Public MustOverride ReadOnly Property MessagesSent() As Long
    Public MustOverride ReadOnly Property MessagesReceived() As Long
    Public MustOverride ReadOnly Property BytesSent() As Long
    Public MustOverride ReadOnly Property BytesReceived() As Long
    Public MustOverride ReadOnly Property PeakSendQueueCount As Long
    Public MustOverride ReadOnly Property PeakSendQueueSize As Long
    Public MustOverride ReadOnly Property SendQueueCount As Long
    Public MustOverride ReadOnly Property SendQueueSize As Long
    Public MustOverride Property Batching As BatchSetting

    ''' <summary>
    ''' Values are not in declaration order: AnyNoCompression is 3 and DelayedAndBatched is 2.
    ''' Anything that stores these as numbers must use the explicit values, not their positions.
    ''' </summary>
    Public Enum BatchSetting
        None
        Any
        AnyNoCompression = 3
        ''' <summary>
        ''' Messages wait in the send queue while a send is in flight and then go out together
        ''' as one MessageArray, as AnyNoCompression does.
        ''' </summary>
        DelayedAndBatched = 2
    End Enum

    ''' <summary>
    ''' Empty here, so a subclass that holds sockets or other resources releases them only by
    ''' overriding this method.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' Shared count taken from goThread and not tied to any one instance.
    ''' </summary>
    Public Shared Function TotalConnectionCount() As Integer
        Return goThread.ConnectionCount
    End Function

    Public MustOverride Sub LogMsgSent(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)
    Public MustOverride Sub LogMsgReceive(ByVal piCount As Integer, ByVal piLength As Integer, ByVal pdecMilliseconds As Decimal)

    'Virtual Interface Methods and Properties
    Public Overridable ReadOnly Property RemoteSessionID() As String
        Get
            ' Default for subclasses that have no remote session; it is an empty string, not
            ' Nothing.
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property RemoteApplication() As Application
        Get
            Return Application.Unknown
        End Get
    End Property

    Public Overridable ReadOnly Property RemoteServerName() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property RemoteProcessID() As String
        Get
            Return ""
        End Get
    End Property

    Public Overridable ReadOnly Property ConnectTime() As Date
        Get
            ' Nothing for a Date is the type's default minimum value, so callers get that value
            ' instead of a null.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless a subclass overrides it.
    ''' </summary>
    Public Overridable Sub SetLogIdentity(ByVal psFirm As String, ByVal psUsername As String)
    End Sub

    'Factory Method
    Public Shared Function CreateConnection(ByVal poConfig As IDictionary) As Connection
        ' Wraps the dictionary as a single server entry with Application.Unknown and passes it
        ' straight to the type-selecting overload, so no random choice is made.
        Return CreateConnection(New ConnectionSvrConfiguration.ConnectionServer(poConfig, Application.Unknown))
    End Function

    ''' <summary>
    ''' As CreateConnection(IDictionary), with the BypassSendQueue setting given: True sends on the
    ''' caller's thread without the send queue and its limits.
    ''' </summary>
    Public Shared Function CreateConnection(ByVal poConfig As IDictionary, ByVal pbBypassSendQueue As Boolean) As Connection
        ' Same as the overload above, but routed through the one that records BypassSendQueue
        ' first.
        Return CreateConnection(New ConnectionSvrConfiguration.ConnectionServer(poConfig, Application.Unknown), pbBypassSendQueue)
    End Function

    Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbBypassSendQueue As Boolean) As Connection
        ' The flag is stored as the string "True" or "False". A Nothing entry skips the Add, and
        ' the final overload then returns Nothing.
        If poConfig IsNot Nothing Then poConfig.Add("BypassSendQueue", pbBypassSendQueue.ToString)
        Return CreateConnection(poConfig)
    End Function

    Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration) As Connection
        Try
            Dim oServerCfg As ConnectionSvrConfiguration.ConnectionServer = Nothing

            ' With several servers one is picked at random. For example, Count 3 and Rnd 0.7 give
            ' Int(2.1) = 2, the third entry. Rnd stays below 1, so the index stays within 0 to
            ' Count-1.
            If poConfig.Count > 1 Then
                Dim liIndex As Integer

                ' Randomize reseeds the generator from the system timer on each call.
                Randomize()
                liIndex = CType(Int(Rnd() * poConfig.Count), Integer)
                oServerCfg = poConfig.Item(liIndex)
            ElseIf poConfig.Count = 1 Then
                oServerCfg = poConfig.Item(0)
            Else
                ' An empty list is only traced: oServerCfg stays Nothing, and the next call
                ' returns Nothing.
                Trace.WriteLine("Connection::CreateConnection No Connections Available", "Error")
            End If

            ' Resolves to the ConnectionServer overload, because oServerCfg is declared as that
            ' type.
            CreateConnection = CreateConnection(oServerCfg)

        Catch oEx As System.Exception
            Trace.WriteLine("Connection::CreateConnection Error creating connection: " + oEx.ToString(), "Error")
            ' Any exception is traced and becomes a Nothing result, including the one raised when
            ' poConfig itself is Nothing and Count is read.
            Return Nothing
        End Try
    End Function

    Public Shared Function CreateConnection(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer) As Connection
        ' Stays Nothing for a Nothing config or an unrecognised Type, and that is what the caller
        ' receives.
        Dim oConnection As Connection = Nothing

        If Not (poConfig Is Nothing) Then
            Trace.WriteLine($"Connection::CreateConnection Connecting to [{poConfig.Description}]", "T4Connection")

            ' UCase on both sides makes the match case-insensitive, so "sslconnection" selects
            ' SSLConnection.
            Select Case UCase(poConfig.Item("Type"))
                Case UCase("SocketConnection")
                    oConnection = New SocketConnection(poConfig)

                Case UCase("SocketConnectionClassic")
                    ' The classic form reuses SocketConnection. Its only difference is this
                    ' setting, which is written into the caller's configuration object before
                    ' construction.
                    poConfig.Add("BeginListenBeforeRaisingConnected", "-1")
                    oConnection = New SocketConnection(poConfig)

                Case UCase("SocketConnectionRaw")
                    oConnection = New SocketConnectionRaw(poConfig)

                Case UCase("SSLConnection")
                    oConnection = New SSLConnection(poConfig)

                Case UCase("SSLConnectionRaw")
                    oConnection = New SSLConnectionRaw(poConfig)

                Case UCase("FIXSocketConnection")
                    oConnection = New FIXSocketConnection(poConfig)

                Case UCase("FIXSocketConnection2")
                    oConnection = New FIXSocketConnection2(poConfig)

                Case UCase("FIXSSLConnection")
                    oConnection = New FIXSSLConnection(poConfig)

                Case UCase("FIXSSLConnection2")
                    oConnection = New FIXSSLConnection2(poConfig)

                Case UCase("ICEImpactSocketConnection")
                    oConnection = New ICEImpactSocketConnection(poConfig)

                Case UCase("ICEImpactSSLConnection")
                    oConnection = New ICEImpactSSLConnection(poConfig)

                Case UCase("NtKNConnection2")
                    oConnection = New NtKNConnection2(poConfig)

                Case UCase("LiffeXDPSocketConnection")
                    oConnection = New LiffeXDPSocketConnection(poConfig)

                Case UCase("LMESourceSocketConnection")
                    oConnection = New LMESourceSocketConnection(poConfig)

                Case UCase("EurexETISocketConnection")
                    oConnection = New EurexETISocketConnection(poConfig)

                Case UCase("EurexETISSLConnection")
                    oConnection = New EurexETISSLConnection(poConfig)

                Case UCase("CFEPITCHSpinSocketConnection")
                    oConnection = New CFEPITCHSpinSocketConnection(poConfig)

                Case Else
                    ' Unknown types are traced, not thrown, and the result stays Nothing.
                    Trace.WriteLine("Connection::CreateConnection Error: Type [" + poConfig.Item("Type") + "] not recognised", "Error")
            End Select
        End If

        CreateConnection = oConnection
    End Function

    ''' <summary>
    ''' Friend restricts subclassing to this assembly, because a derived constructor outside it
    ''' could not call this one.
    ''' </summary>
    Friend Sub New()
    End Sub

End Class
