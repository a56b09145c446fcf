' Sends and receives Eurex ETI messages over a plain socket. Each outgoing body gets a
' little-endian header with its total length and template ID. Incoming frames are parsed with the
' same layout, and the template is mapped back to a message type for ProcessMessage. ETIVersion
' decides whether the header is 8 or 16 bytes in both directions, so it must be set before traffic
' starts.
Imports System.Net.Sockets

Imports DALLEDEX.Messages

Public Class EurexETISocketConnection
	Inherits BaseSocketConnection

	''' <summary>
	''' 1 means the 8-byte header. Every other value means the 16-byte header, which adds a zero
	''' UInt64.
	''' </summary>
	Public ETIVersion As Short = 1

	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig, "Error", False, 250000, 100000)
		Batching = BatchSetting.None
	End Sub

	Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean

		' If the base is not ready for messages, nothing is sent and the result is False.
		If MyBase.ReadyForMessages Then


			Try

				Dim lhMs As New System.IO.MemoryStream
				Dim lhBw As New System.IO.BinaryWriter(lhMs)

				' An out-of-range template value makes Convert.ToUInt16 throw, and the catch then
				' disconnects.
				Dim lshTemplateId As UInt16 = Convert.ToUInt16(DALLEDEX.Messages.EurexETI.GetTemplateForMessageType(poMessage.MessageType))

				Select Case ETIVersion
					Case 1
						' Example: a 100-byte body gives a length of 108, since the length
						' includes the 4+2+2 header bytes.
						lhBw.Write(Convert.ToUInt32(poMessage.Bytes.Length + 8))
						lhBw.Write(lshTemplateId)
						lhBw.Write(Convert.ToUInt16(0)) 'Flags

					Case Else 'GMS II and Erix
						' Here the length adds 16 for the longer header: a 100-byte body gives
						' 116.
						lhBw.Write(Convert.ToUInt32(poMessage.Bytes.Length + 16))
						lhBw.Write(lshTemplateId)
						lhBw.Write(Convert.ToUInt64(0))
						lhBw.Write(Convert.ToUInt16(0)) 'Flags

				End Select

				lhBw.Write(poMessage.Bytes)

				Return MyBase.OnSendMessageImp(lhMs.ToArray)

			Catch ex As Exception
				MyBase.StandardDisconnectOnError("EurexETISocketConnection::OnSendMessage", "Error", ex)
			End Try

		End If

	End Function

	''' <summary>
	''' Reads one ETI frame, the inverse of OnSendMessage: the UInt32 length counts the 8-byte
	''' (version 1) or 16-byte header, and the template ID gives the message type.
	''' </summary>
	Protected Overrides Function ProcessBufferImp() As Boolean
		Try
			Dim liHeader As Integer = If(ETIVersion = 1, 8, 16)
			' Returns False while fewer header bytes than needed remain past the current position.
			If Me.moReadStream.Position + liHeader > Me.moReadStream.Length Then Return False
			Dim loReader As New System.IO.BinaryReader(Me.moReadStream)
			Dim llLength As Long = loReader.ReadUInt32()
			Dim liTemplateId As Integer = loReader.ReadUInt16()
			If ETIVersion <> 1 Then loReader.ReadUInt64()
			loReader.ReadUInt16() 'Flags
			' A length shorter than the header is malformed, so the connection is closed with a
			' reason.
			If llLength < liHeader Then
				RaiseDisconnected("ProcessBufferImp: ETI length [" & llLength & "] shorter than its header")
				Return False
			End If
			' The body size is the length minus the header. Example: version 2 with a length of
			' 116 needs 100 more buffered bytes.
			If Me.moReadStream.Position + llLength - liHeader > Me.moReadStream.Length Then Return False
			Dim lbBody() As Byte = loReader.ReadBytes(CInt(llLength - liHeader))
			' Template 0 stands for "no ETI form", so it matches no type.
			Dim lenType As MessageType? = If(liTemplateId = 0, Nothing, ExchangeFraming.FindMessageType(Function(t) Convert.ToInt32(DALLEDEX.Messages.EurexETI.GetTemplateForMessageType(t)) = liTemplateId))
			' ETIVersion is passed on as the version argument. Unknown templates are dispatched as
			' type -1.
			ProcessMessage(If(lenType.HasValue, CShort(lenType.Value), CShort(-1)), ETIVersion, lbBody)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
