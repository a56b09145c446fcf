' Passes Liffe XDP traffic through a plain socket unchanged: message bytes are sent as they are,
' and all received bytes are delivered as one raw data message.
Imports System.Net.Sockets

Imports DALLEDEX.Messages


Public Class LiffeXDPSocketConnection
    Inherits BaseSocketConnection

    Friend Sub New(ByVal poconfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poconfig, "Error", False, 250000, 100000)
        Batching = BatchSetting.None
    End Sub

    ''' <summary>
    ''' Sends the bytes with no framing. On an exception it disconnects and returns False, the
    ''' Boolean default.
    ''' </summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean
        Try

            Return OnSendMessageImp(poMessage.Bytes)

        Catch ex As Exception
            StandardDisconnectOnError("LiffeXDPSocketConnection::OnSendMessage", "Error", ex)
        End Try
    End Function

    ''' <summary>
    ''' No framing: whatever bytes are buffered become one MsgRawData, as in SocketConnectionRaw.
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' ToArray takes every byte in the stream, including any before the current read
            ' position.
            Dim loMsg As New DALLEDEX.Messages.MsgRawData(Me.moReadStream.ToArray)
            Me.moReadStream.Seek(0, System.IO.SeekOrigin.End)
            ReceiveMessage(loMsg, loMsg.Bytes)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
