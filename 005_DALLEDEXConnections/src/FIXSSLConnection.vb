Imports System.Net.Sockets

Imports DALLEDEX.Messages


Public Class FIXSSLConnection
	Inherits BaseSSLConnection

	''' <summary>
	''' Passed to ProcessMessage as the version of every received frame.
	''' </summary>
	Protected menFixMessageVersion As FIXUtil.FixMessageVersion
	''' <summary>
	''' Written at the very start of each outgoing frame, so it must include the "8=" tag.
	''' </summary>
	Protected msFixBegingString As String = "8=FIX.4.2"

	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig, "EMail", False, 1000000, 100000)
		Batching = BatchSetting.None
	End Sub

	''' <summary>
	''' Wraps a socket that has already been accepted. FIXSSLConnectionSvr reaches it through
	''' FIXSSLConnection2, passing in the server's certificate.
	''' </summary>
	Friend Sub New(ByVal poSocket As Socket, _
				   ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
				   ByVal poCertificate As System.Security.Cryptography.X509Certificates.X509Certificate)

		MyBase.New(poSocket, poConfig, poCertificate, "T4Connection", False)

	End Sub

	Public Property FixMessageVersion() As FIXUtil.FixMessageVersion
		Get
			Return menFixMessageVersion
		End Get
		Set(ByVal Value As FIXUtil.FixMessageVersion)
			menFixMessageVersion = Value
		End Set
	End Property

	Public Property FixBeginString() As String
		Get
			Return msFixBegingString
		End Get
		Set(ByVal Value As String)
			msFixBegingString = Value
		End Set
	End Property

	Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
		Try

			Dim lsFixMessageString As String = FIXUtil.MsgTypeToFIX(poMessage.MessageType)

			' A message with no FIX type string is not sent, and the function returns False.
			If lsFixMessageString <> "" Then

				Dim loSB As New System.Text.StringBuilder
				loSB.Append(Me.msFixBegingString) 'begin string
				loSB.Append(ASCIIControlCharConstants.SOH)
				loSB.Append("9=") 'body (data) length
				' Tag 9 counts everything after its own SOH up to the checksum: "35=" (3 bytes),
				' the type, one SOH and the body. For example, type D with a 50-byte body gives
				' 9=55.
				loSB.Append(poMessage.Bytes.Length + lsFixMessageString.Length + 4)
				loSB.Append(ASCIIControlCharConstants.SOH)
				loSB.Append("35=") 'msg type
				loSB.Append(lsFixMessageString)
				loSB.Append(ASCIIControlCharConstants.SOH)
				' The body is appended as ASCII text directly after the type's SOH, with no
				' separator added.
				loSB.Append(System.Text.ASCIIEncoding.ASCII.GetString(poMessage.Bytes))

				Dim lsBodyString As String = loSB.ToString

				' The checksum covers all the text built so far, begin string included. The 10=
				' field is appended after it.
				Dim lsChecksumString As String = FIXUtil.CalcChecksum(lsBodyString)
				lsBodyString &= "10=" & lsChecksumString & ASCIIControlCharConstants.SOH

				If goSwitchTrace.TraceVerbose Then
					Trace.WriteLine("FIXSSLConnection::OnSendMessage " & GetDescription() & " " & lsBodyString, "T4Connection")
				End If

				Return MyBase.OnSendMessageImp(System.Text.ASCIIEncoding.ASCII.GetBytes(lsBodyString))

			End If


		Catch ex As Exception
			StandardDisconnectOnError("FIXSSLConnection::OnSendMessage", "Error", ex)
		End Try

	End Function

	''' <summary>
	''' Reads one FIX frame, the inverse of OnSendMessage: the 35 tag gives the message type,
	''' and the payload after it becomes the message body.
	''' </summary>
	Protected Overrides Function ProcessBufferImp() As Boolean
		Try
			Dim lsFixType As String = Nothing
			Dim lbBody() As Byte = Nothing
			Dim lsError As String = Nothing
			' A result of 0 returns False. A result of -1 also traces the error text and
			' disconnects. Any other result dispatches the frame.
			Select Case ExchangeFraming.ReadFIXFrame(Me.moReadStream, lsFixType, lbBody, lsError)
				Case 0
					Return False
				Case -1
					Trace.WriteLine("FIXSSLConnection::ProcessBufferImp " & GetDescription() & " " & lsError, "Error")
					RaiseDisconnected("ProcessBufferImp: " & lsError)
					Return False
			End Select
			If goSwitchTrace.TraceVerbose Then Trace.WriteLine("FIXSSLConnection::ProcessBufferImp " & GetDescription() & " 35=" & lsFixType, "T4Connection")
			Dim lenType As MessageType? = ExchangeFraming.FindMessageType(Function(t) FIXUtil.MsgTypeToFIX(t) = lsFixType)
			' An unknown FIX type goes on as type -1, which ProcessMessage reports as unrecognised.
			ProcessMessage(If(lenType.HasValue, CShort(lenType.Value), CShort(-1)), CShort(Me.menFixMessageVersion), lbBody)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
