' Frames messages over plain TCP and accepts incoming peers. SocketConnection prefixes each
' message with the five ASCII bytes 8=T4|, then a 64-bit sequence, 16-bit type and version, and a
' 32-bit body length, then the body and a 32-bit XOR checksum. SocketConnectionRaw sends and
' receives bytes with no framing. SocketConnectionSvr and SocketConnectionRawSvr bind a listening
' socket from the HostAddress setting and keep an asynchronous accept pending. They wrap each
' accepted socket as a SocketConnection or SocketConnectionRaw respectively and pass it to
' RaiseConnection.
Imports T4.Exceptions

''' <summary>Socket-based Messaging Start Of Packet sent across socket to delineate messages</summary>
Public Class SocketConnection
    Inherits BaseSocketConnection

    Private Const mcBeginString As String = "8=T4|"
    ''' <summary>
    ''' Byte form of the marker. Its length sizes the header checks and the read in
    ''' ProcessBufferImp.
    ''' </summary>
    Private mbBeginString As Byte() = System.Text.Encoding.ASCII.GetBytes(mcBeginString)
    ''' <summary>
    ''' Next sequence number to send and to expect, both 64-bit and starting at 0; StartSocketImp
    ''' resets them.
    ''' </summary>
    Private mlSeqSend As Long = 0
    Private mlSeqRec As Long = 0

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig, "Error", True, 250000, 100000)
    End Sub
    Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poSocket, poConfig, "Error", True)
    End Sub
    ''' <summary>Start the socket</summary>
    Protected Overrides Sub StartSocketImp()
        mlSeqSend = 0
        mlSeqRec = 0
    End Sub

    ''' <summary>
    ''' XOR of every byte except the last, held in a Byte, so the result is always 0 to 255.
    ''' {&amp;H0F, &amp;HF0, &amp;H01} gives &amp;HFF (255), and bodies of zero or one byte give 0.
    ''' </summary>
    Private Function CalcChecksum(ByVal pbBytes() As Byte) As Integer
        Dim lbHash As Byte = 0
        For I As Integer = 0 To pbBytes.GetUpperBound(0) - 1
            lbHash = lbHash Xor pbBytes(I)
        Next
        Return System.Convert.ToInt32(lbHash)
    End Function
    ''' <summary>
    ''' Writes one frame, the inverse of ProcessBufferImp: marker, sequence, type, version, body
    ''' length, body and checksum.
    ''' </summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        If Not Me.ReadyForMessages Then Return False
        Try
            Dim lbMsgBody() As Byte = poMessage.Bytes
            ' The extra 20 bytes cover the 16 header bytes after the marker plus the 4-byte
            ' checksum.
            Dim loStream As New System.IO.MemoryStream(lbMsgBody.Length + Me.mbBeginString.Length + 20)
            Dim loWriter As New System.IO.BinaryWriter(loStream)
            loWriter.Write(Me.mbBeginString)
            ' Written as Int64 because mlSeqSend is Long; ProcessBufferImp reads it with ReadInt64
            ' to match.
            loWriter.Write(Me.mlSeqSend)
            loWriter.Write(CShort(poMessage.MessageType))
            loWriter.Write(poMessage.MessageVersion)
            loWriter.Write(lbMsgBody.Length)
            loWriter.Write(lbMsgBody)
            loWriter.Write(CalcChecksum(lbMsgBody))
            ' Advanced once the frame is built, before the send result is known.
            Me.mlSeqSend += 1
            Return OnSendMessageImp(loStream.ToArray)
        Catch ex As Exception
            StandardDisconnectOnError("SocketConnection::OnSendMessage", "Error", ex)
        End Try
    End Function

    ''' <summary>Process the next buffer of data from the stream</summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' 16 = 8-byte sequence + 2-byte type + 2-byte version + 4-byte length, so the whole
            ' 21-byte header must be buffered first.
            If Me.moReadStream.Position + Me.mbBeginString.Length + 16 > Me.moReadStream.Length Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Header", "T4Connection")
                Return False ' We haven't received a complete message header yet
            End If
            Dim loReader As New System.IO.BinaryReader(Me.moReadStream, System.Text.Encoding.UTF8)
            Dim lsBeginString As String = System.Text.Encoding.UTF8.GetString(loReader.ReadBytes(Me.mbBeginString.Length))
            ' Decoding gives fewer characters than the marker only when bytes are missing. Any
            ' other difference, compared case-sensitively, drops the connection.
            If lsBeginString.Length < mcBeginString.Length Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Begin String", "T4Connection")
                Return False ' We haven't received a complete message header yet
            ElseIf String.Compare(lsBeginString, mcBeginString, False) <> 0 Then
                Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Begin string [8=T4|] expected, but [" & lsBeginString & "] received", "Error")
                RaiseDisconnected("ProcessBufferImp: Begin string [8=T4|] expected, but [" & lsBeginString & "] received")
                Return False
            End If

            Dim llSequence As Long = loReader.ReadInt64()
            Dim lsMessageType As Short = loReader.ReadInt16()
            Dim lsProtocolVersion As Short = loReader.ReadInt16()
            Dim liBodyLength As Integer = loReader.ReadInt32()
            ' The body and its 4-byte checksum must both be present before the body is read.
            If Me.moReadStream.Position + liBodyLength + 4 > Me.moReadStream.Length Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Packet", "T4Connection")
                Return False ' We haven't received a complete message
            End If
            Dim lbMsgBody() As Byte = loReader.ReadBytes(liBodyLength)
            If lbMsgBody.Length < liBodyLength Then
                If goSwitchTrace.TraceVerbose Then Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Incomplete Packet", "T4Connection")
                Return False ' We haven't received a complete message
            End If
            Dim liCheckSum As Integer = loReader.ReadInt32()

            Dim liCheck As Integer = CalcChecksum(lbMsgBody)
            If liCheckSum <> liCheck Then
                ' A mismatch is logged under EMail, except calculated 0 against 33554432, which is
                ' logged as Warning. Both cases disconnect.
                Dim lsType As String = "EMail"
                If liCheck = 0 AndAlso liCheckSum = 33554432 Then lsType = "Warning"

                Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Hash code [" & liCheckSum & "] does not match calculated hash [" & liCheck & "]", lsType)
                RaiseDisconnected("ProcessBufferImp Hash code [" & liCheckSum & "] does not match calculated hash [" & liCheck & "]")
                Return False
            End If

            ' Only the exact next number is dispatched. A higher number disconnects; a lower one
            ' is logged as old and skipped, with True returned.
            If llSequence = Me.mlSeqRec Then
                Me.mlSeqRec = llSequence + 1
                ProcessMessage(lsMessageType, lsProtocolVersion, lbMsgBody)
            ElseIf llSequence > Me.mlSeqRec Then
                Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & mlSeqRec & "] expected, but [" & llSequence & "] received", "Error")
                RaiseDisconnected("ProcessBufferImp: Sequence number [" & mlSeqRec & "] expected, but [" & llSequence & "] received")
                Return False
            ElseIf llSequence < Me.mlSeqRec Then
                Trace.WriteLine("SocketConnection::ProcessBufferImp " & Me.GetDescription & " Sequence number [" & mlSeqRec & "] expected, but old [" & llSequence & "] received", "Warning")
            End If

            Return True
        Catch ex As Exception
            ' Exceptions are logged and disconnect the connection.
            StandardDisconnectOnError("SocketConnection::ProcessBufferImp", "Error", ex)
            Return False
        End Try
    End Function

End Class

''' <summary>Socket-based Messaging Start Of Packet sent across socket to delineate messages</summary>
Public Class SocketConnectionRaw
    Inherits BaseSocketConnection

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig, "Error", False, 250000, 100000)

        Me.Batching = BatchSetting.None
    End Sub
    Friend Sub New(ByVal poSocket As System.Net.Sockets.Socket, ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poSocket, poConfig, "Error", False)

        Me.Batching = BatchSetting.None
    End Sub

#Region "Write Message Methods"
    ''' <summary>
    ''' Sends the message bytes unchanged, with no marker, sequence or checksum.
    ''' </summary>
    Protected Overrides Function OnSendMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        If Not Me.ReadyForMessages Then Return False
        Try
            Return OnSendMessageImp(poMessage.Bytes)
        Catch ex As Exception
            StandardDisconnectOnError("SocketConnectionRaw::OnSendMessage", "Error", ex)
        End Try
    End Function
#End Region

#Region "Receive Message Methods"
    ''' <summary>Process the next buffer of data from the stream</summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
        Try
            ' The whole read buffer, from the start of the stream rather than the current
            ' position, becomes one MsgRawData, so no message boundaries are kept. The seek then
            ' moves the position past all of it.
            Dim loMsg As New DALLEDEX.Messages.MsgRawData(Me.moReadStream.ToArray)
            Me.moReadStream.Seek(0, System.IO.SeekOrigin.End)
            ReceiveMessage(loMsg, loMsg.Bytes)
            Return True
        Catch ex As Exception
            ' Failures return False with no logging or disconnect.
            Return False
        End Try
    End Function
#End Region

End Class

''' <summary>Socket-based Messaging Start Of Packet sent across socket to delineate messages</summary>
Public Class SocketConnectionRawSvr
    Inherits ConnectionSvr

    ''' <summary>
    ''' Listening socket. It is Nothing until OnListen succeeds and again after OnStopListening or a
    ''' failed OnListen.
    ''' </summary>
    Private moSocket As System.Net.Sockets.Socket
    Private mbIsListening As Boolean = False

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    ''' <summary>Override to Handle Listen on Socket</summary>
    Protected Overrides Function OnListen() As Boolean
        ' Expects "host:port". The socket binds to that host's address only, and to every
        ' interface when the host is empty (":9000"). A value with no colon throws, and
        ' OnListen returns False.
        Dim lsHostAddress As String = Config.Item("HostAddress")
        Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionRawSvr::OnListen Going to Listen on " & lsHostAddress, "T4Connection")
            Dim lasHostDesc() As String = Split(lsHostAddress, ":")
            Dim lsHost As String = lasHostDesc(0)
            Dim liPort As Integer = Convert.ToInt32(lasHostDesc(1))
            ' Named hosts go through NameResolver, and the socket's address family below follows
            ' the resolved address.
            Dim loAddress As System.Net.IPAddress = If(lsHost = "", System.Net.IPAddress.Any, DALLEDEX.T4NameResolver.NameResolver.GetHostIPAddress(lsHost))
            Dim loEndpoint As New System.Net.IPEndPoint(loAddress, liPort)

            Me.moSocket = New System.Net.Sockets.Socket(loAddress.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            Me.moSocket.Bind(loEndpoint)
            Me.moSocket.Listen(1000)
            ' Starts the accept chain. Socket_Accept re-arms it from its Finally block, so a
            ' single accept is pending at a time.
            Me.moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionRawSvr::OnListen Listening on " & lsHostAddress, "T4Connection")
            Me.mbIsListening = True
        Catch ex As Exception
            Trace.WriteLine("SocketConnectionRawSvr::OnListen [" & lsHostAddress & "] Error: " & ex.ToString, "Error")
            Me.mbIsListening = False
            ' Cleanup errors are swallowed, so the original failure is the one logged and False is
            ' returned.
            Try
                If Me.moSocket IsNot Nothing Then Me.moSocket.Close()
            Catch loErr As Exception

            Finally
                Me.moSocket = Nothing
            End Try

        End Try
        Return Me.mbIsListening
    End Function

    ''' <summary>Override to handle Stop Listening</summary>
    Protected Overrides Sub OnStopListening()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionRawSvr::OnStopListening", "T4Connection")

        Try
            If Me.moSocket IsNot Nothing Then
                Me.moSocket.Close()
                Me.moSocket = Nothing
            End If
        Catch ex As Exception

        End Try
        Me.mbIsListening = False
    End Sub

    ''' <summary>Returns True if the service is listening, otherwise False.</summary>
    Public Overrides ReadOnly Property IsListening() As Boolean
        Get
            Return Me.mbIsListening
        End Get
    End Property

    ''' <summary>
    ''' Completion callback for BeginAccept. A socket accepted after ShouldBeListening turns False
    ''' is closed instead of wrapped. Errors are logged only while listening is wanted, so the
    ''' exception EndAccept raises on a socket closed by OnStopListening passes silently.
    ''' </summary>
    Private Sub Socket_Accept(ar As System.IAsyncResult)
        Try
            Dim loSocket As System.Net.Sockets.Socket = Me.moSocket.EndAccept(ar)
            If ShouldBeListening Then
                If loSocket IsNot Nothing Then
                    Dim loConn As Connection = New SocketConnectionRaw(loSocket, Config)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept New Connection from " & loConn.HostAddress, "T4Connection")
                    RaiseConnection(loConn)
                Else
                    Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept No Socket was obtained", "Error")
                End If
            ElseIf loSocket IsNot Nothing Then
                loSocket.Close()
            End If
        Catch ex As Exception
            If ShouldBeListening Then
                Trace.WriteLine("SocketConnectionRawSvr::Socket_Accept Error: " & ex.ToString, "Error")
            End If
        Finally
            ' Re-arming in Finally keeps accepting after both successful and failed accepts.
            If ShouldBeListening Then
                Me.moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
            End If
        End Try
    End Sub
End Class

''' <summary>Socket-based Messaging Start Of Packet sent across socket to delineate messages</summary>
Public Class SocketConnectionSvr
    Inherits ConnectionSvr

    Private moSocket As System.Net.Sockets.Socket
    Private mbIsListening As Boolean = False

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
        MyBase.New(poConfig)
    End Sub

    ''' <summary>Override to Handle Listen on Socket</summary>
    Protected Overrides Function OnListen() As Boolean
        ' Same host:port parsing and binding as SocketConnectionRawSvr.OnListen, except that
        ' failures are logged under EMail.
        Dim lsHostAddress As String = Config.Item("HostAddress")
        Try
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionSvr::OnListen Going to Listen on " & lsHostAddress, "T4Connection")
            Dim lasHostDesc() As String = Split(lsHostAddress, ":")
            Dim lsHost As String = lasHostDesc(0)
            Dim liPort As Integer = Convert.ToInt32(lasHostDesc(1))
            Dim loAddress As System.Net.IPAddress = If(lsHost = "", System.Net.IPAddress.Any, DALLEDEX.T4NameResolver.NameResolver.GetHostIPAddress(lsHost))
            Dim loEndpoint As New System.Net.IPEndPoint(loAddress, liPort)

            Me.moSocket = New System.Net.Sockets.Socket(loAddress.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
            Me.moSocket.Bind(loEndpoint)
            Me.moSocket.Listen(1000)
            Me.moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)

            If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionSvr::OnListen Listening on " & lsHostAddress, "T4Connection")
            Me.mbIsListening = True
        Catch ex As Exception
            Trace.WriteLine("SocketConnectionSvr::OnListen [" & lsHostAddress & "] Error: " & ex.ToString, "EMail")
            Me.mbIsListening = False
            Try
                If Me.moSocket IsNot Nothing Then
                    ' moSocket is cleared before Close, so the accept callback that Close
                    ' completes sees Nothing and neither calls EndAccept nor re-arms.
                    Dim loSocket As System.Net.Sockets.Socket = Me.moSocket
                    Me.moSocket = Nothing
                    loSocket.Close()
                End If
            Catch loErr As Exception

            Finally
                Me.moSocket = Nothing
            End Try

        End Try
        Return Me.mbIsListening
    End Function

    ''' <summary>Override to handle Stop Listening</summary>
    Protected Overrides Sub OnStopListening()
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionSvr::OnStopListening", "T4Connection")

        Try
            If Me.moSocket IsNot Nothing Then
                ' Cleared before Close for the same reason as in OnListen: Socket_Accept then
                ' stops its chain.
                Dim loSocket As System.Net.Sockets.Socket = Me.moSocket
                Me.moSocket = Nothing
                loSocket.Close()
            End If
        Catch ex As Exception

        End Try
        Me.mbIsListening = False
    End Sub

    ''' <summary>Returns True if the service is listening, otherwise False.</summary>
    Public Overrides ReadOnly Property IsListening() As Boolean
        Get
            Return Me.mbIsListening
        End Get
    End Property

    Private Sub Socket_Accept(ar As System.IAsyncResult)
        Try
            Dim loSocket As System.Net.Sockets.Socket = Nothing
            ' Once listening has stopped, moSocket is Nothing, so EndAccept is skipped and
            ' loSocket stays Nothing.
            If Me.moSocket IsNot Nothing Then loSocket = Me.moSocket.EndAccept(ar)
            If ShouldBeListening Then
                If loSocket IsNot Nothing Then
                    ' Accepted peers get the framed SocketConnection, not the raw variant.
                    Dim loConn As Connection = New SocketConnection(loSocket, Config)
                    If goSwitchTrace.TraceInfo Then Trace.WriteLine("SocketConnectionSvr::Socket_Accept New Connection from " & loConn.HostAddress, "T4Connection")
                    RaiseConnection(loConn)
                Else
                    Trace.WriteLine("SocketConnectionSvr::Socket_Accept No Socket was obtained", "Error")
                End If
            ElseIf loSocket IsNot Nothing Then
                loSocket.Close()
            End If
        Catch ex As Exception
            If ShouldBeListening Then
                Trace.WriteLine("SocketConnectionSvr::Socket_Accept Error: " & ex.ToString, "Error")
            End If
        Finally
            ' Re-arms only while a listening socket still exists. A failed re-arm is logged and
            ' ends the accept chain, since nothing else calls BeginAccept again.
            If ShouldBeListening AndAlso Me.moSocket IsNot Nothing Then
                Try
                    Me.moSocket.BeginAccept(AddressOf Socket_Accept, Nothing)
                Catch ex As Exception
                    Trace.WriteLine("SocketConnectionSvr::Socket_Accept Error: " & ex.ToString, "Error")
                End Try
            End If
        End Try
    End Sub
End Class
