''' -----------------------------------------------------------------------------
''' Scope:  Public
''' 
''' Description:  
''' Abstract base class for a generic Trading host connection controller
''' </summary>
''' -----------------------------------------------------------------------------
Public MustInherit Class ConnectionSvr
    Implements IDisposable

    ''' <summary>
    ''' Derived servers raise this through RaiseConnection; the sender is always this server
    ''' instance.
    ''' </summary>
    Public Event Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)
    ''' <summary>
    ''' Description and Source are passed ByRef, so a handler can change them, and the change
    ''' reaches the caller of RaiseConnectionError.
    ''' </summary>
    Public Event ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)
    Private moConfig As ConnectionSvrConfiguration.ConnectionServer
    ''' <summary>
    ''' Records what was last asked for, not the socket state: it is set before OnListen or
    ''' OnStopListening runs, so it keeps the request even if those fail. IsListening gives the
    ''' actual state.
    ''' </summary>
    Private mbShouldBeListening As Boolean
    Public MustOverride ReadOnly Property IsListening() As Boolean
    Protected MustOverride Function OnListen() As Boolean
    Protected MustOverride Sub OnStopListening()

    ' -----------------------------------------------------------------------------
    ' Name:   Sub New  
    '
    ' Description:  
    'Save config info
    ' </summary>
    ' -----------------------------------------------------------------------------
    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        moConfig = poConfig
    End Sub
    ''' <summary>
    ''' Disposing only stops listening. Any failure is swallowed so that teardown never throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' Dispose of this connection object
        Try
            StopListening()
        Catch ex As Exception
            ' Nothing I can do - dying anyway
        End Try
    End Sub

    ' -----------------------------------------------------------------------------
    ' Name:   StartListening  
    '
    ' <returns>Boolean</returns>
    ' -----------------------------------------------------------------------------
    Public Function StartListening() As Boolean
        Try
            ' The flag is set before OnListen, so ShouldBeListening reads True even when the
            ' derived listen returns False or throws.
            mbShouldBeListening = True
            ' Implemented in inherited class
            Return OnListen()

        Catch ex As Exception
            ' After logging, the function reaches its end without a Return, so the caller gets the
            ' Boolean default, False.
            Trace.WriteLine("ConnectionSvr::StartListening Error: " & ex.ToString, "Error")
        End Try
    End Function

    ' -----------------------------------------------------------------------------
    ' Name:   StopListening  
    ' -----------------------------------------------------------------------------
    Public Sub StopListening()
        Try
            ' The flag is cleared first, so ShouldBeListening reads False even if OnStopListening
            ' throws, and that exception is swallowed here.
            mbShouldBeListening = False
            ' Implemented in inherited class
            OnStopListening()
        Catch ex As Exception
            ' Nothing I can do - dying anyway
        End Try
    End Sub

    Public ReadOnly Property ShouldBeListening() As Boolean
        Get
            Return mbShouldBeListening
        End Get
    End Property

    ''' <summary>
    ''' This is Protected, so only derived servers can announce a new connection, and listeners
    ''' never raise it themselves.
    ''' </summary>
    Protected Sub RaiseConnection(ByVal poConnection As Connection)
        ' Raise the event to anyobject listening out for it
        RaiseEvent Connection(Me, poConnection)
    End Sub
    ''' <summary>
    ''' Any edits that handlers make to Description or Source come back to the derived server
    ''' through these ByRef parameters.
    ''' </summary>
    Protected Sub RaiseConnectionError(ByRef Description As String, ByRef Source As String)
        ' Raise the event to anyobject listening out for it
        RaiseEvent ConnectionError(Me, Description, Source)
    End Sub


    ' -----------------------------------------------------------------------------
    ' Name:   Config  
    ' 
    ' Description:  
    ' Wrap the config object
    ' </summary>
    ' -----------------------------------------------------------------------------
    Public ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
        Get
            Return moConfig
        End Get
    End Property

    ' -----------------------------------------------------------------------------
    ' Name:   CreateConnectionSvr  
    '
    ' Description:  
    ' Create the connection server for the configured type
    ' </summary>
    ' -----------------------------------------------------------------------------
    Public Shared Function CreateConnectionSvr(ByVal poConSvr As ConnectionSvrConfiguration.ConnectionServer) As ConnectionSvr
        Dim oConn As ConnectionSvr = Nothing

        ' The configured Type is matched without regard to case, because both sides are
        ' upper-cased. For example, "sslconnectionsvr" selects SSLConnectionSvr.
        Select Case UCase(poConSvr("Type"))
            Case UCase("SocketConnectionSvr")
                oConn = New SocketConnectionSvr(poConSvr)


            Case UCase("SocketConnectionRawSvr")
                oConn = New SocketConnectionRawSvr(poConSvr)


            Case UCase("FIXSSLConnectionSvr")
                oConn = New FIXSSLConnectionSvr(poConSvr)

            Case UCase("SSLConnectionSvr")
                oConn = New SSLConnectionSvr(poConSvr)


            Case UCase("SSLConnectionRawSvr")
                oConn = New SSLConnectionRawSvr(poConSvr)


            Case UCase("WebTestConnectionSvr")
                oConn = New WebTestConnectionSvr(poConSvr)

            Case UCase("WebRedirectConnectionSvr")
                oConn = New WebRedirectConnectionSvr(poConSvr)

            ' An unknown type is only traced. oConn stays Nothing, so callers must check the
            ' result before using it.
            Case Else
                Trace.WriteLine("ConnectionSvr::CreateConnectionSvr Error: Type [" & poConSvr("Type") & "] not recognised", "Error")
        End Select

        ' The result is Nothing for any Type not listed above. Otherwise it is a new server that
        ' has not started listening until StartListening is called.
        Return oConn
    End Function
End Class
