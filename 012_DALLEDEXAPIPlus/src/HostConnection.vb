''' <summary>
''' One connection of the Host to a server (or to a recorded log): the common face of
''' HostConnectionReal and HostConnectionReplay. Events are raised through the On… methods.
''' </summary>
Public MustInherit Class HostConnection
    Implements IDisposable

    ''' <summary>
    ''' Derived classes cannot raise these events directly, because Visual Basic lets only the
    ''' declaring class use RaiseEvent; they call the protected On… methods below instead, and every
    ''' event passes the connection itself as its first argument.
    ''' </summary>
    Public Event Connected(ByVal poCon As HostConnection)
    Public Event Disconnected(ByVal poCon As HostConnection, ByVal psReason As String)
    Public Event Message(ByVal poCon As HostConnection, ByVal poMessage As DALLEDEX.Messages.Message)
    Public Event LoginMasterSuccess(ByVal poCon As HostConnection, ByVal poMessage As MsgLoginResponse2)
    Public Event HeartbeatingComplete(ByVal poCon As HostConnection)

    Protected Sub OnConnected()
        RaiseEvent Connected(Me)
    End Sub

    ''' <summary>
    ''' The reason text goes to listeners unchanged and may be any string the derived class
    ''' supplies.
    ''' </summary>
    Protected Sub OnDisconnected(ByVal psReason As String)
        RaiseEvent Disconnected(Me, psReason)
    End Sub

    Protected Sub OnMessage(ByVal poMessage As DALLEDEX.Messages.Message)
        RaiseEvent Message(Me, poMessage)
    End Sub

    Protected Sub OnLoginMasterSuccess(ByVal poMessage As MsgLoginResponse2)
        RaiseEvent LoginMasterSuccess(Me, poMessage)
    End Sub

    Protected Sub OnHeartbeatingComplete()
        RaiseEvent HeartbeatingComplete(Me)
    End Sub

    ''' <summary>
    ''' These members carry no state here; each derived connection gives its own value.
    ''' </summary>
    Public MustOverride ReadOnly Property Mode() As DriverMode
    Public MustOverride ReadOnly Property Description() As String
    Public MustOverride ReadOnly Property IsConnected() As Boolean
    Public MustOverride ReadOnly Property IsLoggedIn() As Boolean
    Public MustOverride ReadOnly Property HostAddress() As String
    Public MustOverride ReadOnly Property HeartbeatsDropped() As Integer
    Public MustOverride ReadOnly Property HeartbeatSpeed() As Long
    ''' <summary>
    ''' Two overloads: one without an argument and one that takes a given time.
    ''' </summary>
    Public MustOverride Function RemoteTime() As Date
    Public MustOverride Function RemoteTime(ByVal pdTime As Date) As Date
    ''' <summary>
    ''' Backing field for the default ConnectionLogsEnable, which keeps the setting for derived
    ''' classes that do not override it.
    ''' </summary>
    Private mbConnectionLogsEnable As Boolean

    ''' <summary>Whether the connection writes connection logs; kept here for connections with none.</summary>
    Public Overridable Property ConnectionLogsEnable() As Boolean
        Get
            Return mbConnectionLogsEnable
        End Get
        Set(ByVal value As Boolean)
            mbConnectionLogsEnable = value
        End Set
    End Property
    Public MustOverride Function SendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
    ''' <summary>
    ''' When no result is passed, the disconnect is reported as LoginResult.ConnectFail.
    ''' </summary>
    Public MustOverride Sub Disconnect(Optional ByVal penLoginResult As LoginResult = LoginResult.ConnectFail)
    Public MustOverride Sub Start()
    Public MustOverride Sub [Stop]()
    Public MustOverride Sub FailAndRetry()
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

End Class
