' Frames DALLEDEX messages over an SSL stream in a fixed binary layout. The layout is a 32-bit
' sequence, a 16-bit type, a 16-bit version, a 32-bit body length, the body bytes and a 32-bit
' additive checksum. OnSendMessage writes this layout and ProcessBufferImp reads it back, and both
' use CalcChecksum. Sequence counters in each direction start at 0 and are reset by
' StartSocketImp. The receiver dispatches only the next expected number and disconnects on a gap
' or a checksum mismatch.
Imports T4.Exceptions

''' <summary>Socket-based Messaging Start Of Packet sent across socket to delineate messages</summary>
Public Class SSLConnection
    Inherits BaseSSLConnection

    ''' <summary>
    ''' Next sequence number to send and to expect. Unlike NtKNConnection2, the first frame here
    ''' carries 0.
    ''' </summary>
    Private miSeqSend As Integer = 0
    Private miSeqRec As Integer = 0

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig, "Error", True, 100000, 100000)
    End Sub
    Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal poCertificate As System.Security.Cryptography.X509Certificates.X509Certificate)
        MyBase.New(poSocket, poConfig, poCertificate, "T4Connection", True)
    End Sub
    ''' <summary>Start the socket</summary>
    Protected Overrides Sub StartSocketImp()
        miSeqSend = 0
        miSeqRec = 0
    End Sub

    ''' <summary>
    ''' Adds the bytes as unsigned values, stopping one short of the upper bound, so the last byte
    ''' is not counted. {1, 2, 3} gives 3, and bodies of zero or one byte give 0. The sender and the
    ''' receiver must compute it the same way.
    ''' </summary>
    Private Function CalcChecksum(ByVal pbBytes() As Byte) As Integer
        Dim liHash As Integer = 0
        For I As Integer = 0 To pbBytes.GetUpperBound(0) - 1
            liHash += Convert.ToInt32(pbBytes(I))
        Next
        Return liHash
    End Function
    ''' <summary>
    ''' Writes one frame, the inverse of ProcessBufferImp: sequence, type, version, body length,
    ''' body and checksum.
    ''' </summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        If Not Me.ReadyForMessages Then Return False
        Try
            Dim lbMsgBody() As Byte = poMessage.Bytes
            ' The extra 16 bytes cover the 12-byte header plus the 4-byte checksum.
            Dim loStream As New System.IO.MemoryStream(lbMsgBody.Length + 16)
            Dim loWriter As New System.IO.BinaryWriter(loStream)
            loWriter.Write(Me.miSeqSend)
            loWriter.Write(CShort(poMessage.MessageType))
            ' The receiver reads this field back with ReadInt16, so it occupies two bytes in the
            ' frame.
            loWriter.Write(poMessage.MessageVersion)
            loWriter.Write(lbMsgBody.Length)
            loWriter.Write(lbMsgBody)
            loWriter.Write(CalcChecksum(lbMsgBody))
            ' Advanced once the frame is built, before the send result is known.
            Me.miSeqSend += 1
            Return OnSendMessageImp(loStream.ToArray)
        Catch ex As Exception
            StandardDisconnectOnError("SSLConnection::OnSendMessage", "Error", ex)
        End Try
    End Function

    ''' <summary>Process the next buffer of data from the stream</summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' 12 = 4-byte sequence + 2-byte type + 2-byte version + 4-byte length.
            If Me.moReadStream.Position + 12 > Me.moReadStream.Length Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Header", "T4Connection")
                Return False
            End If
            Dim loReader As New System.IO.BinaryReader(Me.moReadStream, System.Text.Encoding.UTF8)

            Dim liSequence As Integer = loReader.ReadInt32()
            Dim lsMessageType As Short = loReader.ReadInt16()
            Dim lsProtocolVersion As Short = loReader.ReadInt16()
            Dim liBodyLength As Integer = loReader.ReadInt32()
            ' The body and its trailing 4-byte checksum must both be buffered before either is
            ' read.
            If Me.moReadStream.Position + liBodyLength + 4 > Me.moReadStream.Length Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Packet", "T4Connection")
                Return False
            End If
            Dim lbMsgBody() As Byte = loReader.ReadBytes(liBodyLength)
            If lbMsgBody.Length < liBodyLength Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Packet", "T4Connection")
                Return False
            End If
            Dim liCheckSum As Integer = loReader.ReadInt32()

            Dim liCheck As Integer = CalcChecksum(lbMsgBody)
            If liCheckSum <> liCheck Then
                Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Hash code [" & liCheckSum & "] does not match calculated hash [" & liCheck & "]", "Warning")
                RaiseDisconnected("ProcessBufferImp Hash code [" & liCheckSum & "] does not match calculated hash [" & liCheck & "]")
                Return False
            End If

            ' In-order frames are dispatched. Older ones are logged and skipped with True
            ' returned, and newer ones disconnect.
            If liSequence = Me.miSeqRec Then
                Me.miSeqRec = liSequence + 1
                ProcessMessage(lsMessageType, lsProtocolVersion, lbMsgBody)
            ElseIf liSequence > Me.miSeqRec Then
                ' These two sequence values are logged under T4Connection instead of Error; the
                ' connection is dropped either way.
                If liSequence = 542393671 OrElse liSequence = 1414745936 Then
                    Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & miSeqRec & "] expected, but [" & liSequence & "] received", "T4Connection")
                Else
                    Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & miSeqRec & "] expected, but [" & liSequence & "] received", "Error")
                End If
                RaiseDisconnected("ProcessBufferImp: Sequence number [" & miSeqRec & "] expected, but [" & liSequence & "] received")
                Return False
            ElseIf liSequence < Me.miSeqRec Then
                Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & miSeqRec & "] expected, but old [" & liSequence & "] received", "Warning")
            End If

            Return True
        Catch ex As Exception
            ' Exceptions are logged and the connection is dropped.
            Trace.WriteLine("SSLConnection::ProcessBufferImp " & Me.GetDescription & " " & ex.ToString, "Error")
            RaiseDisconnected("ProcessBufferImp: " & ex.Message)
            Return False
        End Try
    End Function

End Class
