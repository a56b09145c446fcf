' Sends and receives ICE iMpact messages over a plain socket. Each frame is a one-byte type code,
' a big-endian Int16 body length and the body. ICEMessageVersion chooses the code for each message
' type in both directions, so it must be set before traffic starts. Incoming codes are turned back
' into types by searching for a matching code.
Imports System.Net
Imports System.Net.Sockets

Imports DALLEDEX.Messages

Public Class ICEImpactSocketConnection
	Inherits BaseSocketConnection

	''' <summary>
	''' Selects the code table used to send and is passed on as the version of received messages.
	''' </summary>
	Private menICEMessageVersion As Messages.ICEImpact.MessageVersion

	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig, "Error", False, 250000, 100000)
		Batching = BatchSetting.None
	End Sub

	Public Property ICEMessageVersion() As Messages.ICEImpact.MessageVersion
		Get
			Return Me.menICEMessageVersion
		End Get
		Set(ByVal Value As Messages.ICEImpact.MessageVersion)
			Me.menICEMessageVersion = Value
		End Set
	End Property

	Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean


		Try

			Dim lsICEMessageType As String = Messages.ICEImpact.GetICEMessageTypeCodeFromMessageType(poMessage.MessageType, Me.menICEMessageVersion)
			' Types with no code for this version are skipped, and the function returns False.
			If lsICEMessageType = String.Empty Then
				If goSwitchTrace.TraceVerbose Then
					Trace.WriteLine("ICEImpactSocketConnection::OnSendMessage " & GetDescription() & " Attempted to send invalid message type.", "T4Connection")
				End If
				Return False
			End If

			Dim loMemStream As New System.IO.MemoryStream
			Dim loBStream As New System.IO.BinaryWriter(loMemStream)

			' The single ASCII code character becomes one byte at the start of the frame.
			loBStream.Write(lsICEMessageType.Chars(0))
			' A body over 32767 bytes makes CShort throw, which ends in StandardDisconnectOnError.
			Dim lsMessageLength As Short = CShort(poMessage.Bytes.Length)
			' HostToNetworkOrder reverses the bytes so the length goes out big-endian. Big-endian
			' hosts already match.
			If BitConverter.IsLittleEndian Then
				lsMessageLength = IPAddress.HostToNetworkOrder(lsMessageLength)
			End If
			loBStream.Write(lsMessageLength)
			loBStream.Write(poMessage.Bytes)

			Return MyBase.OnSendMessageImp(loMemStream.ToArray)

		Catch ex As Exception
			StandardDisconnectOnError("ICEImpactSocketConnection::OnSendMessage", "Error", ex)
		End Try

	End Function

	''' <summary>
	''' Reads one iMpact frame, the inverse of OnSendMessage: a one-byte type code, the body
	''' length as a big-endian Int16, then the body.
	''' </summary>
	Protected Overrides Function ProcessBufferImp() As Boolean
		Try
			' Needs the type byte and both length bytes before anything is read.
			If Me.moReadStream.Position + 3 > Me.moReadStream.Length Then Return False
			Dim loReader As New System.IO.BinaryReader(Me.moReadStream, System.Text.Encoding.ASCII)
			Dim lsCode As String = Convert.ToChar(loReader.ReadByte())
			' Masking with &HFFFF keeps lengths above 32767 positive. For example, raw -32768
			' becomes 32768.
			Dim liLength As Integer = IPAddress.NetworkToHostOrder(loReader.ReadInt16()) And &HFFFF
			If Me.moReadStream.Position + liLength > Me.moReadStream.Length Then Return False
			Dim lbBody() As Byte = loReader.ReadBytes(liLength)
			' The code is a single character, and a code that no type matches is dispatched as -1.
			Dim lenType As MessageType? = ExchangeFraming.FindMessageType(Function(t) Messages.ICEImpact.GetICEMessageTypeCodeFromMessageType(t, Me.menICEMessageVersion) = lsCode)
			ProcessMessage(If(lenType.HasValue, CShort(lenType.Value), CShort(-1)), CShort(Me.menICEMessageVersion), lbBody)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
