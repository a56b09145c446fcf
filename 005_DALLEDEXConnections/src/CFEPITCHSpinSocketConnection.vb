' Carries PITCH traffic over a plain socket with no framing of its own: outgoing messages go out
' as their bytes alone, and incoming bytes are handed on as raw data messages.
Imports System.Net.Sockets

Imports DALLEDEX.Messages


Public Class CFEPITCHSpinSocketConnection
	Inherits BaseSocketConnection
	Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
		MyBase.New(poConfig, "Error", False, 250000, 100000)
		Batching = BatchSetting.None
	End Sub

	''' <summary>
	''' Writes the message bytes exactly as they are, with no header. Any exception disconnects the
	''' connection, and the function then returns False, the Boolean default.
	''' </summary>
	Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
		Try

			Dim lhRawBytes() As Byte = poMessage.Bytes()
			Return Me.OnSendMessageImp(lhRawBytes)
		Catch ex As InvalidCastException
			' Adds an error trace naming the message's type and class before the same disconnect
			' as any other failure.
			Tracing.ErrorTrace("CFEPITCHSpinSocketConnection.OnSendMessage(), [{0}], Message type {1} ({2}) failed to cast to MsgCFEPITCH. This connection can only send/recieve PITCH messages.", GetDescription(), poMessage.MessageType, poMessage.GetType())
			StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", ex)
		Catch ex As Exception
			StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", ex)
		End Try
	End Function
    ''' <summary>
    ''' No framing: whatever bytes are buffered become one MsgRawData, as in SocketConnectionRaw.
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' MemoryStream.ToArray copies the whole stream whatever its Position, so bytes before
            ' the current read position are included as well.
            Dim loMsg As New DALLEDEX.Messages.MsgRawData(Me.moReadStream.ToArray)
            Me.moReadStream.Seek(0, System.IO.SeekOrigin.End)
            ReceiveMessage(loMsg, loMsg.Bytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
