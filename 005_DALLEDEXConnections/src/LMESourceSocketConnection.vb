' Sends and receives LME Source frames over a plain socket, all little-endian. Every frame starts
' with a 16-byte header: UInt16 size, type byte, flags byte, UInt32 sequence number and UInt64
' nanosecond time. Heartbeats stop at that header. Other messages add a UInt16 LME size and a
' UInt16 LME type code before the body. On receive, ProcessBufferImp parses the same layout,
' records each sequence number and maps the LME type code back to a message type.
Imports DALLEDEX.Messages

Public Class LMESourceSocketConnection
    Inherits BaseSocketConnection

    ''' <summary>
    ''' Sequence number for non-heartbeat messages. It starts at 0 and rises by one for each message
    ''' sent.
    ''' </summary>
    Private miSendSeq As UInt32 = 0

    ''' <summary>
    ''' Holds the sequence number of the last frame read, whether heartbeat or message.
    ''' </summary>
    Private miLastRecvSeqNum As Long = 0

    ''' <summary>
    ''' While this has no value, heartbeats carry sequence 0. Once it has a value, each heartbeat
    ''' uses it and then advances it.
    ''' </summary>
    Private miHeartbeatSeq As Nullable(Of UInt32) = Nothing

    Friend Sub New(ByVal poconfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poconfig, "Error", False, 250000, 100000)
        Batching = BatchSetting.None
    End Sub

    Protected Overrides Function OnSendMessage(ByVal poMessage As Message) As Boolean

        Try

            ' Both heartbeat types share the fixed 16-byte frame with type byte 0.
            If poMessage.MessageType = MessageType.Heartbeat OrElse poMessage.MessageType = MessageType.LMESourceHeartbeat Then
                Using loStream As New IO.MemoryStream(16)
                    Using loWriter As New IO.BinaryWriter(loStream)
                        'Message Size
                        loWriter.Write(CUShort(16))

                        'MessageType
                        loWriter.Write(CByte(0))

                        'MessageFlags
                        loWriter.Write(CByte(0))

                        ' Adding 1 to a Nullable with no value leaves it with no value, so the
                        ' sequence stays 0 until a value is assigned.
                        Dim luiSeqNum As UInt32 = 0
                        If miHeartbeatSeq.HasValue Then
                            luiSeqNum = miHeartbeatSeq.Value
                            miHeartbeatSeq += 1
                        End If

                        loWriter.Write(luiSeqNum)
                        Trace.WriteLine("LMESourceSocketConnection.OnSendMessage(), Sending heartbeat SeqNum: " & luiSeqNum.ToString(), "T4Connection")

                        Dim loEngineUtc As DateTime = HighResolutionDateTime.UtcNow
                        Dim loEpoch As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        Dim loDiff As TimeSpan = loEngineUtc.Subtract(loEpoch)

                        ' Nanoseconds since 1970 are derived from a Double of milliseconds, so
                        ' precision below a microsecond or so is lost. For example, 1.5 ms becomes
                        ' 1500000.
                        Dim liNanosecTime As ULong = CULng(loDiff.TotalMilliseconds * 1000000)
                        loWriter.Write(liNanosecTime)

                    End Using
                    Return OnSendMessageImp(loStream.ToArray())
                End Using
            Else

                Dim lhMsgBytes() As Byte = poMessage.Bytes
                ' The frame is 20 bytes of headers plus the body. For example, a 30-byte body
                ' gives a size of 50 and an LME size of 34.
                Using loStream As New IO.MemoryStream(20 + lhMsgBytes.Length)
                    Using loWriter As New IO.BinaryWriter(loStream)

                        'Message Size
                        loWriter.Write(CUShort(20 + lhMsgBytes.Length))

                        'MessageType
                        loWriter.Write(CByte(1))

                        'MessageFlags
                        loWriter.Write(CByte(0))

                        'Seq Num
                        loWriter.Write(miSendSeq)
                        Trace.WriteLine("LMESourceSocketConnection.OnSendMessage(), Sending message (" & poMessage.MessageType.ToString() & ") with Seq: " & miSendSeq.ToString(), "T4Connection")
                        ' The sequence number is advanced as soon as it is written. A send that
                        ' fails later still uses up the number.
                        miSendSeq += 1UI

                        'Engine Timestamp - use local clock for send timestamp
                        Dim loEngineUtc As DateTime = HighResolutionDateTime.UtcNow
                        Dim loEpoch As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        Dim loDiff As TimeSpan = loEngineUtc.Subtract(loEpoch)

                        ' This is the same millisecond-to-nanosecond conversion as for heartbeats,
                        ' taken from the local clock at send time.
                        Dim liNanosecTime As ULong = CULng(loDiff.TotalMilliseconds * 1000000)
                        loWriter.Write(liNanosecTime)

                        'LME Message Size
                        loWriter.Write(CUShort(4 + lhMsgBytes.Length))

                        'LME MessageType
                        loWriter.Write(CType(Messages.LMESource.GetLMESourceMessageTypeCodeFromMessageType(poMessage.MessageType), UShort))

                        loWriter.Write(lhMsgBytes, 0, lhMsgBytes.Length)
                    End Using

                    Return OnSendMessageImp(loStream.ToArray())
                End Using

            End If


        Catch ex As Exception
            StandardDisconnectOnError("LMESourceSocketConnection::OnSendMessage", "Error", ex)
        End Try

    End Function


    ''' <summary>
    ''' Reads one LME Source frame, the inverse of OnSendMessage: UInt16 size, type (0 heartbeat,
    ''' 1 message), flags, UInt32 sequence, UInt64 time; a message adds UInt16 size and UInt16
    ''' type before its body.
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' Waits until a full 16-byte header is buffered.
            If Me.moReadStream.Position + 16 > Me.moReadStream.Length Then Return False
            Dim llStart As Long = Me.moReadStream.Position
            Dim loReader As New IO.BinaryReader(Me.moReadStream)
            Dim liSize As Integer = loReader.ReadUInt16()
            ' A size under 16 cannot hold the header, so the connection is dropped.
            If liSize < 16 Then
                RaiseDisconnected("ProcessBufferImp: LME Source size [" & liSize & "] shorter than its header")
                Return False
            End If
            ' The size counts the whole frame from its first byte. For example, a size of 50 needs
            ' 50 bytes from llStart.
            If llStart + liSize > Me.moReadStream.Length Then Return False
            Dim liType As Byte = loReader.ReadByte()
            loReader.ReadByte() 'Flags
            miLastRecvSeqNum = loReader.ReadUInt32()
            loReader.ReadUInt64() 'Engine time
            ' Only type 0 is treated as a heartbeat. Every other type value is read as a message
            ' with the extra 4 bytes of LME header.
            If liType = 0 Then
                ProcessMessage(CShort(MessageType.LMESourceHeartbeat), 0, New Byte() {})
            Else
                loReader.ReadUInt16() 'LME Message Size
                Dim liLMEType As Integer = loReader.ReadUInt16()
                ' The body is whatever remains of the frame after the 20 header bytes, so the LME
                ' size field is not used.
                Dim lbBody() As Byte = loReader.ReadBytes(CInt(llStart + liSize - Me.moReadStream.Position))
                ' Code 0 stands for "no LME Source form", so it matches no type.
                Dim lenType As MessageType? = If(liLMEType = 0, Nothing, ExchangeFraming.FindMessageType(Function(t) Convert.ToInt32(Messages.LMESource.GetLMESourceMessageTypeCodeFromMessageType(t)) = liLMEType))
                ProcessMessage(If(lenType.HasValue, CShort(lenType.Value), CShort(-1)), 0, lbBody)
            End If
            ' Moves to the exact end of the frame, whatever was read, so the next call starts at
            ' the next frame.
            Me.moReadStream.Position = llStart + liSize
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
