Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' TLS link without framing: whatever bytes are buffered become one MsgRawData, as
''' SocketConnectionRaw does over plain TCP.
''' </summary>
Public Class SSLConnectionRaw
    Inherits BaseSSLConnection

    ''' <summary>
    ''' Batching is turned off here and in the accepted-socket constructor below, so both forms of
    ''' the raw link behave the same.
    ''' </summary>
    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig, "Error", False, 100000, 100000)
        Me.Batching = BatchSetting.None
    End Sub

    ''' <summary>
    ''' SSLConnectionRawSvr.OnAccept uses this constructor for each client, passing the certificate
    ''' its listener loaded.
    ''' </summary>
    Friend Sub New(ByVal poSocket As Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As X509Certificate)
        MyBase.New(poSocket, poConfig, poCertificate, "T4Connection", False)
        Me.Batching = BatchSetting.None
    End Sub

    ''' <summary>
    ''' The message's bytes go out exactly as they are, with no frame around them. Before the link
    ''' is ready the call returns False. After an error has been handed to
    ''' StandardDisconnectOnError, the function ends without a Return and so yields False.
    ''' </summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        If Not Me.ReadyForMessages Then Return False
        Try
            Return OnSendMessageImp(poMessage.Bytes)
        Catch ex As Exception
            StandardDisconnectOnError("SSLConnectionRaw::OnSendMessage", "Error", ex)
        End Try
    End Function

    ''' <summary>
    ''' Everything buffered becomes one MsgRawData, and the read position moves to the end so those
    ''' bytes count as consumed. A call therefore never splits or joins messages by content: each
    ''' chunk of bytes read is passed up as one message. Any exception makes it report False.
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            Dim loMsg As New DALLEDEX.Messages.MsgRawData(Me.moReadStream.ToArray)
            Me.moReadStream.Seek(0, System.IO.SeekOrigin.End)
            ReceiveMessage(loMsg, loMsg.Bytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class

''' <summary>
''' Base of the listeners below: HostAddress "host:port[:cert[:password]]", bound to the host's
''' address (all interfaces when the host is empty). Each accepted socket is handed to
''' OnAccept, which returns the connection to raise, or Nothing.
''' </summary>
Public MustInherit Class BaseSocketListenerSvr
    Inherits ConnectionSvr

    ''' <summary>
    ''' The listening socket is shared by OnListen, OnStopListening and Socket_Accept, and Nothing
    ''' here means the listener has stopped.
    ''' </summary>
    Private moSocket As Socket
    Private mbIsListening As Boolean = False
    ''' <summary>
    ''' OnListen sets this only when NeedsCertificate is true, and the subclasses' OnAccept reads
    ''' it.
    ''' </summary>
    Protected moCertificate As X509Certificate = Nothing

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    ''' <summary>True when the HostAddress must name a certificate.</summary>
    Protected Overridable ReadOnly Property NeedsCertificate As Boolean
        Get
            Return False
        End Get
    End Property

    Protected MustOverride Function OnAccept(ByVal poSocket As Socket) As Connection

    ''' <summary>
    ''' Example: a HostAddress of ":9000" splits into "" and "9000", so the socket binds to
    ''' IPAddress.Any on port 9000. With a certificate, "host:9443:name:pw" gives port 9443,
    ''' certificate "name" and password "pw".
    ''' </summary>
    Protected Overrides Function OnListen() As Boolean
        Dim lsHostAddress As String = Config.Item("HostAddress")
        Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(Me.GetType.Name & "::OnListen Going to Listen on " & lsHostAddress, "T4Connection")
            Dim lasParts() As String = Split(lsHostAddress, ":")
            ' At least three parts are needed when a certificate is required, and the password is
            ' optional.
            If lasParts.Length < If(NeedsCertificate, 3, 2) Then
                Throw New ApplicationException(String.Format("HostAddress '{0}' is not in the expected format of <IP Address>:<Port>{1}", lsHostAddress, If(NeedsCertificate, ":<Cert>[:<Password>]", "")))
            End If
            Dim liPort As Integer = Convert.ToInt32(lasParts(1))
            If NeedsCertificate Then
                moCertificate = CertificateUtil.GetCertificate(lasParts(2), If(lasParts.Length > 3, lasParts(3), ""))
                ' A missing certificate does not stop the listener: the OnAccept overrides then
                ' close every client they receive.
                If moCertificate Is Nothing Then Tracing.EmailTrace(Me.GetType.Name & ".OnListen(), No SSL certificate found")
            End If
            Dim loAddress As IPAddress = If(lasParts(0) = "", IPAddress.Any, DALLEDEX.T4NameResolver.NameResolver.GetHostIPAddress(lasParts(0)))
            moSocket = New Socket(loAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
            moSocket.Bind(New IPEndPoint(loAddress, liPort))
            moSocket.Listen(1000)
            ' Only one accept is outstanding at a time, and Socket_Accept starts the next one.
            moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
            mbIsListening = True
        Catch ex As Exception
            Trace.WriteLine(Me.GetType.Name & "::OnListen [" & lsHostAddress & "] Error: " & ex.ToString, "EMail")
            mbIsListening = False
            Try
                If moSocket IsNot Nothing Then moSocket.Close()
            Catch
            Finally
                moSocket = Nothing
            End Try
        End Try
        Return mbIsListening
    End Function

    Protected Overrides Sub OnStopListening()
        Try
            ' The field is cleared before Close. Closing completes the pending accept, and
            ' Socket_Accept then finds Nothing and does not start another accept.
            Dim loSocket As Socket = moSocket
            moSocket = Nothing
            If loSocket IsNot Nothing Then loSocket.Close()
        Catch
        End Try
        mbIsListening = False
    End Sub

    Public Overrides ReadOnly Property IsListening As Boolean
        Get
            Return mbIsListening
        End Get
    End Property

    ''' <summary>
    ''' This runs as the completion callback of BeginAccept.
    ''' </summary>
    Private Sub Socket_Accept(ByVal ar As IAsyncResult)
        Dim loListener As Socket = moSocket
        Try
            If loListener Is Nothing Then Exit Sub
            Dim loSocket As Socket = loListener.EndAccept(ar)
            ' Once ShouldBeListening is false, a socket that was still accepted is closed instead
            ' of being handed to OnAccept.
            If ShouldBeListening Then
                Dim loConn As Connection = OnAccept(loSocket)
                If loConn IsNot Nothing Then RaiseConnection(loConn)
            Else
                loSocket.Close()
            End If
        Catch ex As Exception
            ' Closing the listener makes EndAccept throw, so the error is traced only while the
            ' listener should still be running.
            If ShouldBeListening Then Trace.WriteLine(Me.GetType.Name & "::Socket_Accept Error: " & ex.ToString, "Error")
        Finally
            ' The next accept is started in Finally, so a failed accept or a throwing OnAccept
            ' does not end the listener. This happens only after OnAccept has returned.
            If ShouldBeListening AndAlso moSocket IsNot Nothing Then
                Try
                    moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                Catch ex As Exception
                    Trace.WriteLine(Me.GetType.Name & "::Socket_Accept Error: " & ex.ToString, "Error")
                End Try
            End If
        End Try
    End Sub

End Class

''' <summary>TLS listener raising an SSLConnection for each client.</summary>
Public Class SSLConnectionSvr
    Inherits BaseSocketListenerSvr

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    Protected Overrides ReadOnly Property NeedsCertificate As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function OnAccept(ByVal poSocket As Socket) As Connection
        ' With no certificate loaded, each client is closed at once and no connection is raised.
        If moCertificate Is Nothing Then
            Trace.WriteLine("SSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
            poSocket.Close()
            Return Nothing
        End If
        Return New SSLConnection(poSocket, Config, moCertificate)
    End Function
End Class

''' <summary>TLS listener raising an unframed SSLConnectionRaw for each client.</summary>
Public Class SSLConnectionRawSvr
    Inherits BaseSocketListenerSvr

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    Protected Overrides ReadOnly Property NeedsCertificate As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides Function OnAccept(ByVal poSocket As Socket) As Connection
        If moCertificate Is Nothing Then
            Trace.WriteLine("SSLConnectionRawSvr::Socket_Accept No Certificate is loaded", "Error")
            poSocket.Close()
            Return Nothing
        End If
        Return New SSLConnectionRaw(poSocket, Config, moCertificate)
    End Function
End Class

''' <summary>
''' Answers each HTTP request on its port with "200 OK", so a client can test that the port is
''' reachable (through a proxy too). No connection is raised.
''' </summary>
Public Class WebTestConnectionSvr
    Inherits BaseSocketListenerSvr

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    ''' <summary>
    ''' Content-Length 2 matches the "OK" body. WebRedirectConnectionSvr overrides this method to
    ''' send its own reply.
    ''' </summary>
    Protected Overridable Function GetResponse(ByVal psRequest As String) As String
        Return "HTTP/1.0 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK"
    End Function

    Protected Overrides Function OnAccept(ByVal poSocket As Socket) As Connection
        ' The reply runs on the thread pool so that a slow client does not delay the next accept.
        ' Returning Nothing means no connection is raised.
        Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(poSocket))
        Return Nothing
    End Function

    Private Sub Answer(ByVal poSocket As Socket)
        Try
            ' Receive waits at most 5 seconds, and the request is only what the first read of up
            ' to 8,192 bytes returns. A timeout throws, is traced at info level, and the socket is
            ' still closed in Finally.
            poSocket.ReceiveTimeout = 5000
            Dim lbBuffer(8191) As Byte
            Dim liRead As Integer = poSocket.Receive(lbBuffer)
            Dim lsRequest As String = System.Text.Encoding.ASCII.GetString(lbBuffer, 0, liRead)
            poSocket.Send(System.Text.Encoding.ASCII.GetBytes(GetResponse(lsRequest)))
            poSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
            If goSwitchTrace.TraceInfo Then Trace.WriteLine(Me.GetType.Name & "::Answer Error: " & ex.Message, "T4Connection")
        Finally
            poSocket.Close()
        End Try
    End Sub
End Class

''' <summary>
''' Answers each HTTP request with a permanent redirect to the same host and path over https.
''' </summary>
Public Class WebRedirectConnectionSvr
    Inherits WebTestConnectionSvr

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    Protected Overrides Function GetResponse(ByVal psRequest As String) As String
        Dim lsLines() As String = Split(psRequest, vbCrLf)
        Dim lsPath As String = "/"
        Dim lsParts() As String = Split(lsLines(0), " ")
        If lsParts.Length > 1 Then lsPath = lsParts(1)
        Dim lsHost As String = Split(Config.Item("HostAddress"), ":")(0)
        For Each lsLine As String In lsLines
            ' A later Host line replaces an earlier one. The port is dropped, so the redirect goes
            ' to the default https port.
            If lsLine.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then lsHost = Split(lsLine.Substring(5).Trim, ":")(0)
        Next
        Return "HTTP/1.0 301 Moved Permanently" & vbCrLf & "Location: https://" & lsHost & lsPath & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
    End Function
End Class
