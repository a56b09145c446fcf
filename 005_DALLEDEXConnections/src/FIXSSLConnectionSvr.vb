' Accepts incoming FIX connections over SSL. OnListen parses HostAddress, loads the certificate,
' binds and listens, and posts one asynchronous accept. Socket_Accept wraps each accepted socket
' in a FIXSSLConnection2, hands it on with RaiseConnection, and posts the next accept.
' OnStopListening closes the listening socket. The socket and certificate fields are shared
' between these steps.
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

Public Class FIXSSLConnectionSvr
	Inherits ConnectionSvr


	''' <summary>
	''' The listening socket. It is Nothing before OnListen succeeds and after a failure or a stop.
	''' </summary>
	Private moSocket As Socket
	Private mbIsListening As Boolean = False
	''' <summary>
	''' Loaded in OnListen. Without it, accepted sockets are closed instead of being wrapped.
	''' </summary>
	Private moCertificate As X509Certificate = Nothing

	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig)
	End Sub

	Protected Overrides Function OnListen() As Boolean

		Dim lsHostAddress As String = Config.Item("HostAddress")

		Try
			If goSwitchTrace.TraceInfo Then
				Trace.WriteLine("FIXSSLConnectionSvr::OnListen Going to Listen on " & lsHostAddress, "T4Connection")
			End If

			' HostAddress has the form host:port:certificate[:password]. For example,
			' ":9000:server.pfx" binds all interfaces on port 9000 with no password.
			Dim lsaConnectionParams() As String = Split(lsHostAddress, ":")

			' Fewer than three parts cannot name a certificate, so listening fails through the
			' catch below.
			If lsaConnectionParams.Length() < 3 Then
				Throw New ApplicationException(String.Format("HostAddress '{0}' is not in the expected format of <IP Address>:<Port>:<Cert>[:<Password>]", lsHostAddress))
			End If

			Dim lsIPAddress As String = lsaConnectionParams(0)
			Dim liPort As Integer = Convert.ToInt32(lsaConnectionParams(1))
			Dim lsCertFile As String = lsaConnectionParams(2)
			Dim lsCertPassword As String = ""

			If lsaConnectionParams.Length > 3 Then
				lsCertPassword = lsaConnectionParams(3)
			End If

			' A missing certificate does not stop listening. It only emails a trace, and each
			' connection is then refused in Socket_Accept.
			Me.moCertificate = CertificateUtil.GetCertificate(lsCertFile, lsCertPassword)
			If Me.moCertificate IsNot Nothing Then
				Tracing.InfoTrace(String.Format("FIXSSLConnectionSvr.OnListen(), Using certificate '{0}'", lsCertFile))
			Else
				Tracing.EmailTrace("FIXSSLConnectionSvr.OnListen(), No SSL certificate found")
			End If

			' Binds the given host's address, or all interfaces when the host is empty.
			Dim loAddress As IPAddress = If(lsIPAddress = "", IPAddress.Any, DALLEDEX.T4NameResolver.NameResolver.GetHostIPAddress(lsIPAddress))
			Dim loEndPoint As New IPEndPoint(loAddress, liPort)
			Me.moSocket = New Socket(loAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
			Me.moSocket.Bind(loEndPoint)
			' Allows up to 1000 pending connections before accept. Only one BeginAccept is
			' outstanding at a time.
			Me.moSocket.Listen(1000)
			Me.moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)

			If goSwitchTrace.TraceInfo Then
				Trace.WriteLine("FIXSSLConnectionSvr::OnListen Listening on " & lsHostAddress, "T4Connection")
			End If

			' Set only after bind, listen and the first accept have all succeeded.
			Me.mbIsListening = True


		Catch ex As Exception
			Trace.WriteLine("FIXSSLConnectionSvr::OnListen [" & lsHostAddress & "] Error: " & ex.ToString, "EMail")
			Me.mbIsListening = False
			' Any error closes and clears the socket so that a later OnListen starts fresh, and
			' the function returns False.
			Try
				If Me.moSocket IsNot Nothing Then
					Me.moSocket.Close()
				End If
			Catch ex2 As Exception
			Finally
				Me.moSocket = Nothing
			End Try

		End Try

		Return Me.mbIsListening

	End Function

	''' <summary>
	''' Closing the socket ends the pending accept. Socket_Accept then fails inside its Try, and the
	''' failure is not traced because listening has stopped.
	''' </summary>
	Protected Overrides Sub OnStopListening()
		If goSwitchTrace.TraceInfo Then
			Trace.WriteLine("FIXSSLConnectionSvr::OnStopListening", "T4Connection")
		End If

		Try
			If Me.moSocket IsNot Nothing Then
				Me.moSocket.Close()
				Me.moSocket = Nothing
			End If
		Catch ex As Exception

		End Try
		Me.mbIsListening = False

	End Sub


	Public Overrides ReadOnly Property IsListening() As Boolean
		Get
			Return Me.mbIsListening
		End Get
	End Property

	''' <summary>
	''' Completes one accept and decides what happens to the new socket. The Finally posts the next
	''' accept only while the server should still be listening, which keeps exactly one accept in
	''' flight.
	''' </summary>
	Private Sub Socket_Accept(ByVal ar As IAsyncResult)

		Try
			If goSwitchTrace.TraceInfo Then
				Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection", "T4Connection")
			End If
			Dim loSocket As Socket = Me.moSocket.EndAccept(ar)

			' After a stop, a socket that arrives late is closed rather than handed on.
			If ShouldBeListening() Then
				If loSocket IsNot Nothing Then
					If Me.moCertificate IsNot Nothing Then

						' The SSL wrapper takes the server's certificate, so every accepted
						' connection uses the same one.
						Dim loConnection As Connection = New FIXSSLConnection2(loSocket, Config, Me.moCertificate)

						If goSwitchTrace.TraceInfo Then
							Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept New Connection from " & loConnection.HostAddress, "T4Connection")
						End If
						Me.RaiseConnection(loConnection)
					Else
						Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Certificate is loaded", "Error")
						loSocket.Close()
					End If
				Else
					Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept No Socket was obtained", "Error")
				End If
			ElseIf loSocket IsNot Nothing Then
				loSocket.Close()
			End If


		Catch ex As Exception

			If ShouldBeListening() Then
				Trace.WriteLine("FIXSSLConnectionSvr::Socket_Accept Error: " & ex.ToString, "T4Connection")
			End If

		Finally
			If ShouldBeListening() Then
				Me.moSocket.BeginAccept(New AsyncCallback(AddressOf Socket_Accept), Nothing)
			End If
		End Try

	End Sub

End Class
