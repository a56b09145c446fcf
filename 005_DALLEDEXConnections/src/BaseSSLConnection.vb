' Runs one TLS-encrypted TCP connection, either as a client that dials the configured "host:port"
' (directly or through the system HTTP proxy) or as a server wrapping an already accepted socket
' with a certificate. Both routes meet in StartSocket, which begins the TLS handshake once the
' connection is ready for messages; the handshake callback then calls CompleteStartSocket, which
' sets up the read buffer and starts the read loop. Socket_Read appends decrypted bytes to
' moReadStream, and ProcessBuffer lets subclasses pull whole messages out through
' ProcessBufferImp. Sends go out as asynchronous writes on the same SslStream, and
' OnDisconnectRequest tears everything down so the connection can be started again.
#Const TRACE = True
Imports DALLEDEX.Messages
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports System.Configuration
Imports System.Net.NetworkInformation
Imports System.Xml
Imports System.Threading.ThreadPool
Imports DALLEDEX.T4NameResolver

Public MustInherit Class BaseSSLConnection
    Inherits BaseConnection

    ''' <summary>
    ''' Per-read state passed to BeginRead. One instance is reused for every read on a connection,
    ''' so its buffer is filled again on each pass.
    ''' </summary>
    Private Class ReadState
        Public SSLStream As SslStream
        Public Buffer As Byte()

        Public Sub New(ByVal poSslStream As SslStream, ByVal piReadBufferSize As Integer)
            SSLStream = poSslStream
            ' ReDim takes the upper bound, so the buffer has piReadBufferSize + 1 elements (100000
            ' gives 100001 bytes), and each BeginRead asks for all of them.
            ReDim Buffer(piReadBufferSize)
        End Sub

    End Class

    ''' <summary>
    ''' Per-write state. moWriteState keeps the connection's SslStream, and each send builds its own
    ''' instance so its length and timer belong to that one write.
    ''' </summary>
    Private Class WriteState
        Public SSLStream As SslStream
        Public Length As Long
        Public ReadOnly Timer As PerformanceTimer

        Public Sub New()
            Timer = New PerformanceTimer(True)
        End Sub

    End Class


    ''' <summary>
    ''' Used both as the socket's ReceiveBuffer option and as the size of the ReadState buffer.
    ''' </summary>
    Private miReadBufferSize As Int32 = 100000
    Private miWriteBufferSize As Int32 = 100000
    ''' <summary>
    ''' Holds the SslStream once StartSocket has created it; the read state and every send take the
    ''' stream from here, and disconnect sets it to Nothing.
    ''' </summary>
    Private moWriteState As WriteState
    Private moSocket As Socket

    ''' <summary>
    ''' Collects decrypted bytes that have not been processed yet. Socket_Read appends at the end,
    ''' subclasses read messages from the current Position, and ProcessBuffer cuts off whatever has
    ''' been consumed.
    ''' </summary>
    Protected moReadStream As MemoryStream
    ''' <summary>
    ''' Stops a second OnConnectRequest while one is running; it is cleared when the proxy step
    ''' fails or succeeds, in Socket_Connect, or in the handshake callbacks.
    ''' </summary>
    Private mbConnecting As Boolean = False
    ''' <summary>
    ''' Set inside the SyncCtl lock in StartSocket so the handshake is started only once per socket;
    ''' cleared by disconnect or a failed CompleteStartSocket.
    ''' </summary>
    Private mbSocketStarted As Boolean = False
    Private mbSendDisconnectMessage As Boolean

    ''' <summary>
    ''' When set, StartSocket authenticates as the TLS server with this certificate; when Nothing,
    ''' it authenticates as the client.
    ''' </summary>
    Private moCertificate As X509Certificate

    ''' <summary>
    ''' Outbound (client) form: nothing is opened here, and OnConnectRequest dials the "host:port"
    ''' stored from the HostAddress config item.
    ''' </summary>
    Protected Sub New(poConfig As ConnectionSvrConfiguration.ConnectionServer, psDisconnectTrace As String, pbSendDisconnectMessage As Boolean, Optional piReadBufferSize As Integer = 100000, Optional piWriteBufferSize As Integer = 100000)
        MyBase.New(poConfig, False, psDisconnectTrace)

        miReadBufferSize = piReadBufferSize
        miWriteBufferSize = piWriteBufferSize
        msHostAddress = poConfig.Item("HostAddress")
        mbSendDisconnectMessage = pbSendDisconnectMessage
    End Sub

    ''' <summary>
    ''' Inbound form for a socket that has already been accepted; the certificate makes this side
    ''' the TLS server, and StartSocket begins the handshake at once if the connection is already
    ''' ready for messages.
    ''' </summary>
    Protected Sub New(poSocket As Socket, poConfig As ConnectionSvrConfiguration.ConnectionServer, poCertificate As X509Certificate, psDisconnectTrace As String, pbSendDisconnectMessage As Boolean)
        MyBase.New(poConfig, True, psDisconnectTrace)

        mbSendDisconnectMessage = pbSendDisconnectMessage
        moCertificate = poCertificate
        Try
            moSocket = poSocket
            ' -- Get Addresses for errors
            Dim hostEndPoint As System.Net.IPEndPoint = moSocket.RemoteEndPoint
            Dim hostName As String = NameResolver.GetCachedHostName(hostEndPoint.Address.ToString())
            ' Stores the resolved peer name and port so that error traces can say which peer
            ' failed.
            msHostAddress = hostName & ":" & hostEndPoint.Port
            SetSocketOptions(moSocket)
            StartSocket()
        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::New " & GetDescription() & " Error: " & ex.ToString(), GetDisconnectErrorCatagory)
            ' On any failure the base object is disposed and the exception is raised again, so the
            ' caller never gets back a half-built connection.
            MyBase.Dispose()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Client-side connect. Whether or not a proxy is used, the final step is StartSocket on
    ''' moSocket, which begins the TLS handshake.
    ''' </summary>
    Protected Overrides Sub OnConnectRequest()
        If Not mbConnecting Then
            Dim loProxySocket As Socket = Nothing
            Try
                mbConnecting = True

                msHostAddress = Config("HostAddress")
                If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting...", "T4Connection")

                ' HostAddress must be "host:port", e.g. "server:443" gives host "server" and port
                ' 443; a missing port raises in lsHAParts(1), and the catch below reports it as a
                ' disconnect.
                Dim lsHAParts() As String = Split(msHostAddress, ":")
                Dim lsHostAddress As String = lsHAParts(0)
                Dim liPort As Integer = Convert.ToInt32(lsHAParts(1))

                ' The system proxy is looked up with an http URI built from the host name only,
                ' because IWebProxy lookups need a Uri.
                Dim loProxy As IWebProxy = WebRequest.GetSystemWebProxy()
                loProxy.Credentials = CredentialCache.DefaultCredentials

                If loProxy Is Nothing OrElse loProxy.IsBypassed(New Uri("http://" & lsHostAddress)) Then
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " No Proxy Needed for " & lsHostAddress, "T4Connection")
                    ' -- No Proxy Server needed
                    ' -- Get IP Address for Host
                    Dim loIPAddress As IPAddress = NameResolver.GetHostIPAddress(lsHostAddress)
                    Dim loIPE As New System.Net.IPEndPoint(loIPAddress, liPort)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " DNS of " & lsHostAddress & " resolved to " & loIPAddress.ToString(), "T4Connection")

                    moSocket = New Socket(loIPAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                    SetSocketOptions(moSocket)

                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Calling BeginConnect", "T4Connection")
                    ' Direct route is asynchronous: Socket_Connect finishes the connect, calls
                    ' StartSocket and clears mbConnecting.
                    moSocket.BeginConnect(loIPE, AddressOf Socket_Connect, Nothing)

                Else
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Proxy is Needed for " & lsHostAddress, "T4Connection")
                    ' -- Proxy Server is Needed
                    ' -- Connect to the proxy server
                    Dim loProxyURI As Uri = loProxy.GetProxy(New Uri("http://" & lsHostAddress))
                    ' -- Get IP Address for Host
                    Dim loIPAddress As IPAddress = NameResolver.GetHostIPAddress(loProxyURI.Host)
                    Dim loIPE As New System.Net.IPEndPoint(loIPAddress, loProxyURI.Port)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connecting to Proxy Server: " & _
                                loProxyURI.Host & ":" & loProxyURI.Port, "T4Connection")
                    loProxySocket = New Socket(loIPAddress.AddressFamily, _
                                       SocketType.Stream, _
                                       ProtocolType.Tcp)
                    SetSocketOptions(loProxySocket)

                    ' Proxy route is synchronous: connect to the proxy, send an HTTP CONNECT for
                    ' the real host and port, and read one reply.
                    loProxySocket.Connect(loIPE)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connected to Proxy Server", "T4Connection")

                    ' -- Send a CONNECT command to the proxy server to initiate a connect to
                    ' -- the host server
                    Dim lsProxyProps As String = "CONNECT " & lsHostAddress & ":" & liPort & " HTTP/1.0" & vbCrLf & _
                        "Content-Type: application/octet-stream" & vbCrLf & _
                        "Cache-Control: no-cache" & vbCrLf & "Pragma: no-cache" & vbCrLf
                    ' The extra CRLF adds the blank line that ends the HTTP header block.
                    lsProxyProps = lsProxyProps & vbCrLf
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Sending Proxy Connect request: " & lsProxyProps, "T4Connection")
                    loProxySocket.Send(Encoding.ASCII.GetBytes(lsProxyProps))
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Waiting for response from Proxy Server", "T4Connection")

                    Dim loProxyData(1000) As Byte
                    Dim liNumBytesReceived As Integer
                    ' A single Receive of at most 1001 bytes is taken as the whole proxy reply;
                    ' the 1000 ms ReceiveTimeout set in SetSocketOptions bounds the wait.
                    liNumBytesReceived = loProxySocket.Receive(loProxyData)
                    Dim lsProxyResponse As String = Encoding.ASCII.GetString(loProxyData, 0, liNumBytesReceived)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Response from Proxy Server: " & lsProxyResponse, "T4Connection")

                    ' Success is any reply containing " 200 ", such as "HTTP/1.0 200 Connection
                    ' established"; the tunnel socket then becomes moSocket and TLS runs through
                    ' it.
                    If InStr(lsProxyResponse, " 200 ") > 0 Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Established", "T4Connection")
                        moSocket = loProxySocket
                        StartSocket()
                        mbConnecting = False

                    Else
                        Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection Failed", "Error")
                        loProxySocket.Close()
                        RaiseDisconnectedThread("Connection Failed")
                        mbConnecting = False
                    End If
                End If

            Catch eX As Exception
                Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Error: " & eX.ToString(), "Error")
                ' Closes the proxy socket only if it was not already handed over to moSocket, so a
                ' socket that is in use is left open.
                If loProxySocket IsNot Nothing AndAlso loProxySocket IsNot moSocket Then loProxySocket.Close()
                RaiseDisconnectedThread("Error: " & eX.Message)
                mbConnecting = False
            End Try
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::OnConnectRequest " & GetDescription() & " Connection already in progress", "T4Connection")
        End If
    End Sub

    ''' <summary>
    ''' Starts one asynchronous write of the whole byte array on the shared SslStream and returns
    ''' True right away; Socket_Write finishes it. On an exception it disconnects and returns False,
    ''' the function's default value.
    ''' </summary>
    Protected Function OnSendMessageImp(ByVal poBytes() As Byte) As Boolean
        Try
            If goSwitchTrace.TraceInfo AndAlso poBytes.Length >= miWriteBufferSize Then
                Trace.WriteLine("BaseSSLConnection::OnSendMessageImp " & GetDescription() & " Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "T4Connection")
            End If
            Dim loWriteState As New WriteState()
            loWriteState.SSLStream = moWriteState.SSLStream
            loWriteState.Length = poBytes.Length
            moWriteState.SSLStream.BeginWrite(poBytes, 0, poBytes.Length, AddressOf Socket_Write, loWriteState)
            ' Called after the write is queued, so the heartbeat timer counts from the last send
            ' that was started.
            ResetSendHeartbeat()
            Return True
        Catch ex As Exception
            StandardDisconnectOnError("BaseSSLConnection::OnSendMessageImp", "Error", ex)
        End Try
    End Function

    ''' <summary>
    ''' Teardown. Each step has its own Try so that a failure in one step never skips the next one,
    ''' and the Finally resets the state so a later StartSocket can begin again.
    ''' </summary>
    Protected Overrides Sub OnDisconnectRequest()
        Try
            ' Set before anything is closed so that errors raised by the closing steps belong to a
            ' disconnect that was asked for.
            ExpectingDisconnect = True

            SendComplete(False)

            If moSocket IsNot Nothing Then
                If mbSendDisconnectMessage Then
                    Try
                        If moSocket.Connected Then
                            Dim loDisconnecting As New MsgDisconnecting
                            OnSendMessage(loDisconnecting)
                            ' Gives the asynchronous write of the disconnect message a short
                            ' moment before the SslStream under it is closed.
                            Thread.Sleep(10)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Try
                    If moWriteState IsNot Nothing AndAlso moWriteState.SSLStream IsNot Nothing Then
                        moWriteState.SSLStream.Close()
                    End If
                Catch ex As Exception

                End Try
                Try
                    moSocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception

                End Try
                Try
                    moSocket.Close()
                Catch ex As Exception

                End Try
                moSocket = Nothing
                If moWriteState IsNot Nothing Then
                    moWriteState.SSLStream = Nothing
                    moWriteState = Nothing
                End If
            End If
            If moReadStream IsNot Nothing Then
                moReadStream.Close()
                moReadStream = Nothing
            End If

        Catch ex As Exception
            Trace.WriteLine("BaseSSLConnection::OnDisconnectRequest " & GetDescription() & " Error: " & ex.ToString(), "Error")
        Finally
            mbSocketStarted = False
            moSocket = Nothing
            moReadStream = Nothing
            moWriteState = Nothing
        End Try
    End Sub

    Public Overrides Property ReadyForMessages() As Boolean
        Get
            Return MyBase.ReadyForMessages
        End Get
        Set(ByVal value As Boolean)
            ' Changing the value calls StartSocket. Setting it True lets a socket that is
            ' connected but waiting start its handshake; setting it False makes StartSocket skip.
            Try
                If MyBase.ReadyForMessages <> value Then
                    MyBase.ReadyForMessages = value
                    StartSocket()
                End If
            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::ReadyForMessages " & GetDescription() & " Error: " & ex.ToString(), GetDisconnectErrorCatagory)
                RaiseDisconnected("Error: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Applied to every socket before use. The 1000 ms timeouts only affect synchronous calls such
    ''' as the proxy Connect/Send/Receive, not the asynchronous TLS reads and writes.
    ''' </summary>
    Private Sub SetSocketOptions(ByVal poSocket As Socket)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, miWriteBufferSize)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, miReadBufferSize)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
        SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1000)

        ' -- Turn on the "Urgent" buffer flag on TCP level
        ' -- This seems to speed up the transmission time
        If UCase(ConfigurationManager.AppSettings("DisableUrgent")) <> "TRUE" Then
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, -1)
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
            SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
        End If

    End Sub

    ''' <summary>
    ''' Each option is set on its own; a failure is only traced when TraceInfo is on, so an option
    ''' the platform rejects never stops the connection.
    ''' </summary>
    Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, ByVal penName As SocketOptionName, ByVal piValue As Integer)
        Try
            poSocket.SetSocketOption(penLevel, penName, piValue)
        Catch eX As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::SetSocketOption " & GetDescription() & " Level: [" & penLevel.ToString() & "], Name: [" & penName.ToString() & "], Error: " & eX.ToString(), "T4Connection")
        End Try
    End Sub

    ''' <summary>
    ''' Begins the TLS handshake if there is a socket, the connection is ready for messages, and the
    ''' handshake has not already been started. It is called from both constructors, both connect
    ''' routes and the ReadyForMessages setter, so these checks keep it from starting twice.
    ''' </summary>
    Protected Sub StartSocket()
        If moSocket IsNot Nothing Then
            Try
                Dim hostEndPoint As System.Net.IPEndPoint = moSocket.RemoteEndPoint
                Dim hostName As String = NameResolver.GetCachedHostName(hostEndPoint.Address.ToString())
                msRemoteAddress = hostName & ":" & hostEndPoint.Port
                hostEndPoint = moSocket.LocalEndPoint
                hostName = NameResolver.GetCachedHostName(hostEndPoint.Address.ToString())
                ' Getting the endpoint names is kept apart from the handshake: failing to resolve
                ' them is only traced.
                msLocalAddress = hostName & ":" & hostEndPoint.Port

            Catch ex As Exception
                Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Error getting local and remote addresses: " & ex.ToString(), "T4Connection")
            End Try
            ' The lock makes the ReadyForMessages and mbSocketStarted check and the set happen as
            ' one step between threads.
            SyncCtl.EnterLock("BaseSSLConnection::StartSocket")
            Try
                If ReadyForMessages Then
                    If Not mbSocketStarted Then
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Starting Socket", "T4Connection")
                        mbSocketStarted = True
                        ' SslStream needs a socket in blocking mode, and NetworkStream needs it
                        ' too.
                        moSocket.Blocking = True
                        moWriteState = New WriteState
                        If moCertificate IsNot Nothing Then
                            moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False)
                            ' SslProtocols.None lets the operating system choose the protocol; no
                            ' client certificate is required and revocation is not checked.
                            ' SSL_AuthenticateAsServer goes on from here.
                            moWriteState.SSLStream.BeginAuthenticateAsServer(moCertificate, False, SslProtocols.None, False, AddressOf SSL_AuthenticateAsServer, moWriteState)
                        Else
                            moWriteState.SSLStream = New SslStream(New NetworkStream(moSocket), False, AddressOf SSL_RemoteCertificateValidationCallback)
                            ' The name used to check the server certificate is the host part of
                            ' msHostAddress, e.g. "server" from "server:443".
                            Dim lsHostName As String = Split(msHostAddress, ":")(0)
                            moWriteState.SSLStream.BeginAuthenticateAsClient(lsHostName, Nothing, SslProtocols.None, False, AddressOf SSL_AuthenticateAsClient, moWriteState)
                        End If
                    Else
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as already started", "T4Connection")
                    End If
                Else
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as not ready", "T4Connection")
                End If
            Finally
                SyncCtl.ExitLock("BaseSSLConnection::StartSocket")
            End Try
        Else
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSSLConnection::StartSocket " & GetDescription() & " Skipping Start as no socket", "T4Connection")
        End If
    End Sub

    ''' <summary>
    ''' Runs after a successful handshake. The order matters: a new empty read stream, then the
    ''' heartbeat reset, then the subclass hook, then the first read, and only then Connected, so no
    ''' data can arrive before the stream and the subclass are ready.
    ''' </summary>
    Private Sub CompleteStartSocket()
        Try
            moReadStream = New MemoryStream()

            ResetReceiveHeartbeat()

            StartSocketImp()

            ' Reads and writes share the one SslStream held in moWriteState.
            Dim loState As New ReadState(moWriteState.SSLStream, miReadBufferSize)
            loState.SSLStream.BeginRead(loState.Buffer, 0, loState.Buffer.Length, AddressOf Socket_Read, loState)

            RaiseConnected()
            ' Also set in StartSocket when the handshake begins. A failure anywhere above
            ' marks the socket as not started again.
            mbSocketStarted = True
        Catch ex As Exception
            mbSocketStarted = False
            Trace.WriteLine("BaseSSLConnection::CompleteStartSocket " & GetDescription() & " Error: " & ex.ToString(), "Error")
            RaiseDisconnected("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Hook for subclasses, called after the read stream exists and before the first read is
    ''' started.
    ''' </summary>
    Protected Overridable Sub StartSocketImp()
    End Sub

    ''' <summary>
    ''' Ends the server handshake and goes on to CompleteStartSocket. Each failure becomes a
    ''' Disconnected event; IO, authentication and invalid-operation errors are traced under the
    ''' connection category, others under Error.
    ''' </summary>
    Private Sub SSL_AuthenticateAsServer(ar As IAsyncResult)
        Const lcProcedureName As String = "BaseSSLConnection::SSL_AuthenticateAsServer"
        Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)

        If Not loWriteState Is Nothing AndAlso Not loWriteState.SSLStream Is Nothing Then
            Try
                loWriteState.SSLStream.EndAuthenticateAsServer(ar)
                CompleteStartSocket()
            Catch eX As IOException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() &
                                  " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)
            Catch eX As AuthenticationException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() & " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)
            Catch eX As InvalidOperationException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() & " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)

            Catch eX As Exception
                Trace.WriteLine(lcProcedureName & " " & GetDescription() &
                                  " Error: " & eX.ToString(), "Error")
                RaiseDisconnected("Error: " & eX.Message)
            End Try
        End If
        mbConnecting = False
    End Sub

    ''' <summary>
    ''' Client counterpart. The check is on the moWriteState field, so if a disconnect has already
    ''' cleared it, the callback does nothing but clear mbConnecting.
    ''' </summary>
    Private Sub SSL_AuthenticateAsClient(ar As IAsyncResult)
        Const lcProcedureName As String = "BaseSSLConnection::SSL_AuthenticateAsClient"
        If moWriteState IsNot Nothing AndAlso moWriteState.SSLStream IsNot Nothing Then
            Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)

            Try
                loWriteState.SSLStream.EndAuthenticateAsClient(ar)
                CompleteStartSocket()
            Catch eX As IOException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() &
                                  " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)
            Catch eX As AuthenticationException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() & " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)
            Catch eX As InvalidOperationException
                Trace.WriteLine(lcProcedureName & " " & GetDescription() & " Error: " & eX.ToString(), "T4Connection")
                RaiseDisconnected("Error: " & eX.Message)

            Catch eX As Exception
                Trace.WriteLine(lcProcedureName & " " & GetDescription() &
                                  " Error: " & eX.ToString(), "Error")
                RaiseDisconnected("Error: " & eX.Message)
            End Try
        End If
        mbConnecting = False
    End Sub

    ''' <summary>
    ''' Accepts the server certificate only when there are no policy errors at all, e.g. a name
    ''' mismatch or an untrusted chain rejects it.
    ''' </summary>
    Private Function SSL_RemoteCertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal penPolicyErrors As SslPolicyErrors) As Boolean
        Return penPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Finishes the direct connect. If disconnect has already cleared moSocket, it only clears
    ''' mbConnecting.
    ''' </summary>
    Private Sub Socket_Connect(ByVal ar As IAsyncResult)
        If moSocket IsNot Nothing Then
            Try
                moSocket.EndConnect(ar)
                StartSocket()
            Catch eX As ObjectDisposedException
                RaiseDisconnected("Socket_Connect Error: " & eX.Message)
            Catch eX As NullReferenceException
                RaiseDisconnected("Socket_Connect Error: " & eX.Message)
            Catch eX As Exception
                Trace.WriteLine("BaseSSLConnection::Socket_Connect " & GetDescription() & " Error: " & eX.ToString, "Warning")
                RaiseDisconnected("Error: " & eX.Message)
            End Try
        End If
        mbConnecting = False
    End Sub

    ''' <summary>
    ''' Read loop: each finished read appends to moReadStream, processes any whole messages, and
    ''' starts the next read with the same ReadState.
    ''' </summary>
    Private Sub Socket_Read(ByVal ar As IAsyncResult)
        Dim liBytesRead As Int32
        Try
            Dim loState As ReadState = CType(ar.AsyncState, ReadState)

            liBytesRead = loState.SSLStream.EndRead(ar)
            ' Any completion, even one of zero bytes, counts as receive activity for the
            ' heartbeat.
            ResetReceiveHeartbeat()
            If liBytesRead < 1 Then
                ' Zero bytes means the peer closed the TLS stream; throwing sends it to
                ' StandardDisconnectOnError below.
                Throw New Exception("No bytes read - Connection closed")
            End If
            ' A read that fills the buffer means more data was waiting; the trace shows how much
            ' the socket still holds.
            If goSwitchTrace.TraceInfo AndAlso liBytesRead >= miReadBufferSize Then
                Trace.WriteLine("BaseSSLConnection::Socket_Read " & GetDescription() & " Receive data size: " & liBytesRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "T4Connection")
            End If
            ' ProcessBuffer may leave Position anywhere, so the write goes to the end to append
            ' after bytes not yet processed.
            moReadStream.Seek(0, SeekOrigin.End)
            moReadStream.Write(loState.Buffer, 0, liBytesRead)
            ProcessBuffer()
            If loState.SSLStream IsNot Nothing Then
                loState.SSLStream.BeginRead(loState.Buffer, 0, loState.Buffer.Length, AddressOf Socket_Read, loState)
            End If
        Catch eX As OutOfMemoryException
            ' OutOfMemory is traced under the "EMail" category with the sizes involved before
            ' disconnecting.
            Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Read {0} BytesRead: {1}, moReadStream.Length: {2}, Error: {3}", GetDescription(), liBytesRead, moReadStream.Length, eX.ToString), "EMail")
            RaiseDisconnected("Socket_Read Error: " & eX.Message)
        Catch eX As ObjectDisposedException
            RaiseDisconnected("Socket_Read Error: " & eX.Message)
        Catch eX As NullReferenceException
            RaiseDisconnected("Socket_Read Error: " & eX.Message)
        Catch eX As Exception
            StandardDisconnectOnError("BaseSSLConnection::Socket_Read", "Error", eX)
        End Try
    End Sub

    ''' <summary>
    ''' Finishes a write, traces any write that took more than 1 ms by the WriteState's own timer,
    ''' then signals SendComplete.
    ''' </summary>
    Private Sub Socket_Write(ByVal ar As IAsyncResult)
        Try
            Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)
            loWriteState.SSLStream.EndWrite(ar)

            If loWriteState.Timer.ElapsedMilliseconds > 1 Then
                Trace.WriteLine($"BaseSSLConnection::Socket_Write {GetDescription()} Length: {loWriteState.Length:#,###,##0}, Duration: {loWriteState.Timer.ElapsedMilliseconds:#,##0}ms", "Warning")
            End If
            ' A write that finished synchronously is still on the thread that called BeginWrite,
            ' so SendComplete is queued to the thread pool instead of running nested inside that
            ' call.
            If ar.CompletedSynchronously Then
                ThreadPool.QueueUserWorkItem(AddressOf SendComplete)
            Else
                SendComplete()
            End If
        Catch eX As OutOfMemoryException
            Trace.WriteLine(String.Format("BaseSSLConnection::Socket_Write {0} Error: {1}", GetDescription(), eX.ToString), "EMail")
            RaiseDisconnected("Socket_Written Error: " & eX.Message)
        Catch eX As ObjectDisposedException
            RaiseDisconnected("Socket_Write Error: " & eX.Message)
        Catch eX As NullReferenceException
            RaiseDisconnected("Socket_Write Error: " & eX.Message)
        Catch eX As Exception
            StandardDisconnectOnError("BaseSSLConnection::Socket_Write", "Error", eX)
        End Try
    End Sub

    ''' <summary>
    ''' Pulls whole messages out of moReadStream from the start, then keeps only the bytes that were
    ''' not consumed. Each ProcessBufferImp call that returns True must have read one message and
    ''' moved Position; False means the rest is incomplete and waits for the next read.
    ''' </summary>
    Private Sub ProcessBuffer()
        Try
            Dim llLastPos As Long = 0
            moReadStream.Seek(0, SeekOrigin.Begin)
            Do While moReadStream.Length > llLastPos
                ' moReadStream is checked again because a message handler may disconnect, which
                ' sets it to Nothing.
                If moReadStream Is Nothing OrElse Not ProcessBufferImp() Then
                    Exit Do
                End If
                llLastPos = moReadStream.Position
            Loop
            ' -- Remove processed messages from the start of the stream
            If llLastPos > 0 AndAlso moReadStream IsNot Nothing Then
                ' -- More data to receive - Move it to the start of the stream
                If moReadStream.Length = llLastPos Then
                    ' -- No more to proccess - start from the beggining
                    moReadStream.SetLength(0)
                Else
                    ' -- More to proccess - Remove the start processed data
                    moReadStream.Seek(llLastPos, SeekOrigin.Begin)
                    ' The array is one element longer than the bytes left over, so liRead, not
                    ' lbData.Length, is written back. Example: length 150 and llLastPos 100 give
                    ' 51 elements, Read returns 50, and those 50 bytes become the new stream.
                    Dim lbData(Convert.ToInt32(moReadStream.Length - llLastPos)) As Byte
                    Dim liRead As Int32 = moReadStream.Read(lbData, 0, lbData.Length)
                    moReadStream.SetLength(0)
                    moReadStream.Write(lbData, 0, liRead)
                End If
                ' Raised only when at least one message was consumed in this pass.
                RaiseMessageBatchComplete()
            End If

        Catch eX As Exception
            StandardDisconnectOnError("BaseSSLConnection::ProcessBuffer", "Error", eX)
        End Try
    End Sub

    ''' <summary>
    ''' Subclass parser: read one message from moReadStream at its Position, return True if one was
    ''' taken, False if more data is needed.
    ''' </summary>
    Protected MustOverride Function ProcessBufferImp() As Boolean

    ''' <summary>
    ''' Builds a Message from its type, version and payload through the Message factory and passes
    ''' it on. An unknown type returns False and, on the server side only, disconnects; an exception
    ''' is traced and returns False, the default.
    ''' </summary>
    Protected Function ProcessMessage(ByVal piMsgType As Int16, ByVal piMsgVer As Int16, ByVal pbData() As Byte) As Boolean
        Try
            Dim loMsg As Message = DALLEDEX.Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)
            If loMsg IsNot Nothing Then
                ProcessMessage = True
                ReceiveMessage(loMsg, pbData, piMsgVer)
            Else
                Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type: " & piMsgType, "Error")
                If Server Then
                    RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
                End If
                ProcessMessage = False
            End If
        Catch eX As Exception
            Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & eX.ToString(), "Error")
        End Try
    End Function

    ''' <summary>
    ''' Same as above for a message that is already built, passing its own Bytes as the raw data.
    ''' </summary>
    Protected Function ProcessMessage(ByVal poMessage As Message) As Boolean
        Try
            If poMessage IsNot Nothing Then
                ProcessMessage = True
                ReceiveMessage(poMessage, poMessage.Bytes)
            Else
                Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Unrecognised message type.", "Error")
                If Server Then
                    RaiseDisconnected("ProcessMessage: Unrecognised message type.")
                End If
                ProcessMessage = False
            End If
        Catch eX As Exception
            Trace.WriteLine("BaseSSLConnection::ProcessMessage " & GetDescription() & " Error: " & eX.ToString(), "Error")
        End Try
    End Function

End Class
