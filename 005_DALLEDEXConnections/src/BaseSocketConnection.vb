' Runs a TCP connection over a socket, either dialled out from a "host:port" setting or wrapped
' around a socket that was already accepted, and turns the byte stream into messages for the base
' connection. Connecting, receiving and sending all work through asynchronous callbacks.
' Socket_Connect calls StartSocket once the socket is connected. StartSocket then starts a receive
' loop that appends bytes to moReadStream and lets the derived ProcessBufferImp consume whole
' messages, after which consumed bytes are trimmed. Reading only starts once ReadyForMessages is
' True, and StartSocket is guarded by SyncCtl and mbSocketStarted so the loop starts at most once
' per socket; OnDisconnectRequest clears that state.
Option Explicit On
Option Strict On

Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Configuration

Public MustInherit Class BaseSocketConnection

  Inherits BaseConnection

#Region " Public Methods & Properties "

  ''' <summary>
  ''' Client side, where the socket is created later by OnConnectRequest. The buffer sizes are
  ''' stored here so SetSocketOptions can apply them to that socket. A missing
  ''' BeginListenBeforeRaisingConnected setting falls back to the string "False", and CBool throws
  ''' on any value that isn't a boolean string.
  ''' </summary>
  Protected Sub New(poConfig As ConnectionSvrConfiguration.ConnectionServer, psDisconnectTrace As String, pbSendDisconnectMessage As Boolean, Optional piReadBufferSize As Integer = 250000, Optional piWriteBufferSize As Integer = 100000)

    ' Client Constructor
    MyBase.New(poConfig, False, psDisconnectTrace)
    miReadBufferSize = piReadBufferSize
    miWriteBufferSize = piWriteBufferSize
    msHostAddress = poConfig("HostAddress")
    mbSendDisconnectMessage = pbSendDisconnectMessage
    mblnBeginListenBeforeRaisingConnected = CBool(If(Config("BeginListenBeforeRaisingConnected"), "False"))

  End Sub

  ''' <summary>
  ''' Server side, wrapping a socket that is already connected. No buffer sizes are passed, so the
  ''' field defaults of 250000 and 100000 apply. StartSocket here only begins reading if
  ''' ReadyForMessages is already True; otherwise the ReadyForMessages setter starts it later. On
  ''' any failure the base is disposed and the exception is rethrown to the caller.
  ''' </summary>
  Protected Sub New(poSocket As Socket, poConfig As ConnectionSvrConfiguration.ConnectionServer, psDisconnectTrace As String, pbSendDisconnectMessage As Boolean)

    ' Server Constructor
    MyBase.New(poConfig, True, psDisconnectTrace)
    mbSendDisconnectMessage = pbSendDisconnectMessage

    Try
      moSocket = poSocket
      Dim loIPEndPoint As IPEndPoint = CType(moSocket.RemoteEndPoint, IPEndPoint)
      Dim lsHostName As String = DALLEDEX.T4NameResolver.NameResolver.GetCachedHostName(loIPEndPoint.Address.ToString)
      ' The host address is the cached name for the remote IP plus the remote port, for example
      ' "name:5000".
      msHostAddress = lsHostName & ":" & loIPEndPoint.Port
      mblnBeginListenBeforeRaisingConnected = CBool(If(Config("BeginListenBeforeRaisingConnected"), "False"))
      SetSocketOptions(moSocket)
      StartSocket()

    Catch ex As Exception
      Trace.WriteLine("BaseSocketConnection::New " & GetDescription() & " " & "Error: " & ex.ToString, GetDisconnectErrorCatagory())
      MyBase.Dispose()
      Throw ex
    End Try

  End Sub

#End Region

#Region " Protected Methods "

  ''' <summary>
  ''' mbConnecting blocks overlapping connect attempts. It is cleared in Socket_Connect when the
  ''' attempt finishes, or here when setup throws.
  ''' </summary>
  Protected Overrides Sub OnConnectRequest()

    If Not mbConnecting Then
      Try
        mbConnecting = True
        msHostAddress = Config("HostAddress")
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " " & "Connecting...", "T4Connection")
        ' The address must split on ":" into exactly two parts, so "host:5000" gives host "host"
        ' and port 5000. A value with more colons, such as an IPv6 literal, throws here, and a
        ' non-numeric port makes Convert.ToInt32 throw. Both cases end in the catch below.
        Dim lsParts() As String = Split(msHostAddress, ":")
        If lsParts.Length <> 2 Then
          Throw New ApplicationException(String.Format("HostAddress '{0}' is not in the expected format of <IP Address>:<Port>.", msHostAddress))
        Else
          Dim lsHost As String = lsParts(0)
          Dim liPort As Integer = Convert.ToInt32(lsParts(1))
          Dim loIPAddress As IPAddress = DALLEDEX.T4NameResolver.NameResolver.GetHostIPAddress(lsHost)
          Dim loIPEndPoint As New IPEndPoint(loIPAddress, liPort)
          ' The socket uses the resolved address's family, so IPv4 and IPv6 results both work.
          moSocket = New Socket(loIPAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
          SetSocketOptions(moSocket)
          moSocket.BeginConnect(loIPEndPoint, AddressOf Socket_Connect, Nothing)
        End If
      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " " & "Error: " & ex.ToString, "Error")
        ' Disconnected is raised on a new thread, so the caller of OnConnectRequest is not
        ' re-entered by disconnect handlers.
        RaiseDisconnectedThread("Error: " & ex.Message) 'run as new thread
        mbConnecting = False
      End Try
    Else
      If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::OnConnectRequest " & GetDescription() & " " & "Connection already in progress", "T4Connection")
    End If

  End Sub

  ''' <summary>
  ''' Starts an asynchronous send and returns True as soon as it is queued; Socket_Write finishes
  ''' the send. If the socket is Nothing, nothing is sent but True is still returned. If an
  ''' exception is handled by StandardDisconnectOnError, the function falls through and returns the
  ''' default False.
  ''' </summary>
  Protected Function OnSendMessageImp(poBytes() As Byte) As Boolean

    Try
      Dim loWriteState As New WriteState
      loWriteState.Socket = moSocket
      loWriteState.Buffer = poBytes
      ' The trace only reports sends at least as large as the configured send buffer size.
      If goSwitchTrace.TraceInfo AndAlso poBytes.Length >= miWriteBufferSize Then
        Trace.WriteLine("BaseSocketConnection::OnSendMessageImp " & GetDescription() & " " & "Send data size: " & poBytes.Length & " >= write buffer: " & miWriteBufferSize, "T4Connection")
      End If
      If moSocket IsNot Nothing Then
        moSocket.BeginSend(loWriteState.Buffer, 0, loWriteState.Buffer.Length, SocketFlags.None, AddressOf Socket_Write, loWriteState)
      End If
      ' The send heartbeat is reset when the send is queued, not when it completes.
      ResetSendHeartbeat()
      Return True
    Catch ex As Exception
      StandardDisconnectOnError("BaseSocketConnection::OnSendMessageImp", "Error", ex)
    End Try

  End Function

  ''' <summary>
  ''' ExpectingDisconnect is set first so that errors raised while tearing down can be recognised as
  ''' expected. Shutdown and Close each have their own Try, so a failure in one does not skip the
  ''' other.
  ''' </summary>
  Protected Overrides Sub OnDisconnectRequest()

    Try
      ExpectingDisconnect = True
      SendComplete(False)

      If moSocket IsNot Nothing Then
        If mbSendDisconnectMessage Then
          ' Only try this if we were previously connected (i.e. not in a pubsub broadcast type session).

          Try
            If moSocket.Connected Then
              Dim loMsgDisc As New DALLEDEX.Messages.MsgDisconnecting
              OnSendMessage(loMsgDisc)
              ' The short pause gives the queued disconnect message a chance to leave before
              ' Shutdown closes the send side.
              Threading.Thread.Sleep(10)
            End If

          Catch ex As Exception
            ' Ignore any exceptions while disconnecting. The client connection may already have disconnected.
          End Try

        End If

        Try
          If moSocket IsNot Nothing Then
            moSocket.Shutdown(SocketShutdown.Both)
          End If
        Catch ex As Exception
          ' Ignore any exceptions while disconnecting. The client connection may already have disconnected.
        End Try

        Try
          If moSocket IsNot Nothing Then
            moSocket.Close()
          End If
        Catch ex As Exception
          ' Ignore any exceptions while disconnecting. The client connection may already have disconnected.
        End Try

        moSocket = Nothing

      End If
      If moReadStream IsNot Nothing Then
        moReadStream.Close()
        moReadStream = Nothing
      End If

    Catch ex As Exception
      Trace.WriteLine("BaseSocketConnection::OnDisconnectRequest " & GetDescription() & " " & "Error: " & ex.ToString, "Error")
    Finally
      ' These are cleared even after an error, so a later StartSocket can start fresh on a new
      ' socket and a new read stream.
      mbSocketStarted = False
      moSocket = Nothing
      moReadStream = Nothing
    End Try

  End Sub

#End Region

#Region " Properties "

  ''' <summary>
  ''' StartSocket is only called when the value actually changes, and it does nothing unless the new
  ''' value is True. A connection created before it was ready therefore starts reading at the moment
  ''' it becomes ready.
  ''' </summary>
  Public Overrides Property ReadyForMessages As Boolean
    Get
      Return MyBase.ReadyForMessages
    End Get
    Set(ByVal value As Boolean)
      Try
        If MyBase.ReadyForMessages <> value Then
          MyBase.ReadyForMessages = value
          StartSocket()
        End If
      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::ReadyForMessages " & GetDescription() & " " & "Error: " & ex.ToString, "Error")
        RaiseDisconnected("Error: " & ex.Message)
      End Try
    End Set
  End Property

#End Region

#Region " Private/Protected Methods "

  ''' <summary>
  ''' The buffer sizes come from the fields, so the server constructor gets the defaults. The
  ''' DisableUrgent check is case-insensitive: any value other than "TRUE" keeps the extra Tcp-level
  ''' options.
  ''' </summary>
  Private Sub SetSocketOptions(ByVal poSocket As Socket)
    SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, miWriteBufferSize)
    SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, miReadBufferSize)
    SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 1000)
    SetSocketOption(poSocket, SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 1000)
    'by design disable the urgentpoll code which was pinging half-closed connections via "OutOfBand"
    If Not UCase(ConfigurationManager.AppSettings("DisableUrgent")) = "TRUE" Then
      SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.Debug, -1)
      SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
      SetSocketOption(poSocket, SocketOptionLevel.Tcp, SocketOptionName.AcceptConnection, -1)
    End If
  End Sub
  ''' <summary>
  ''' Failed options are swallowed and only traced at info level, so an option the platform rejects
  ''' does not stop the connection.
  ''' </summary>
  Private Sub SetSocketOption(ByVal poSocket As Socket, ByVal penLevel As SocketOptionLevel, ByVal penName As SocketOptionName, ByVal piValue As Integer)
    Try
      poSocket.SetSocketOption(penLevel, penName, piValue)
    Catch ex As Exception
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::SetSocketOption " & GetDescription() & " " & "Level: [" & penLevel.ToString & "], Name: [" & penName.ToString & "], Error: " & ex.ToString, "T4Connection")
    End Try
  End Sub

  ''' <summary>
  ''' Can be reached from the server constructor, Socket_Connect and the ReadyForMessages setter,
  ''' possibly on different threads. The lock plus mbSocketStarted makes sure only one of them
  ''' starts the receive loop.
  ''' </summary>
  Protected Sub StartSocket()

    If moSocket IsNot Nothing Then
      Try
        ' Address lookup happens outside the lock, and a failure only leaves the remote and local
        ' address strings unset.
        Dim loIPEndPoint As IPEndPoint = CType(moSocket.RemoteEndPoint, IPEndPoint)
        Dim lsHostName As String = DALLEDEX.T4NameResolver.NameResolver.GetCachedHostName(loIPEndPoint.Address.ToString)
        msRemoteAddress = lsHostName & ":" & loIPEndPoint.Port
        loIPEndPoint = CType(moSocket.LocalEndPoint, IPEndPoint)
        msLocalAddress = DALLEDEX.T4NameResolver.NameResolver.GetCachedHostName(loIPEndPoint.Address.ToString) & ":" & loIPEndPoint.Port

      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " " & "Error getting local and remote addresses: " & ex.ToString, "T4Connection")
      End Try

      SyncCtl.EnterLock("BaseSocketConnection::StartSocket")
      Try
        If ReadyForMessages Then
          If Not mbSocketStarted Then
            ' Only start the socket if it hasn't been started already.
            If goSwitchTrace.TraceInfo Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " " & "Starting Socket", "T4Connection")
            ' Blocking mode is needed because Socket_Read and Socket_Write use synchronous Receive
            ' and Send calls for the remainder of the data. Those calls are bounded by the 1000 ms
            ' timeouts set in SetSocketOptions.
            moSocket.Blocking = True
            ' A fresh stream is created before any receive is posted, so Socket_Read never appends
            ' to leftover bytes from an earlier socket.
            moReadStream = New MemoryStream
            ResetReceiveHeartbeat()
            ' Runs before any receive is posted, so derived setup finishes before data arrives.
            StartSocketImp()

            ' Read anything that is already waiting and start reading in the background...
            Dim loReadState As New ReadState(moSocket, miReadBufferSize)
            ' When the flag is True, data can arrive and be processed before Connected handlers
            ' run. When it is False, the handlers run first and reading begins afterwards.
            If mblnBeginListenBeforeRaisingConnected Then
              moSocket.BeginReceive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None, AddressOf Socket_Read, loReadState)
            End If
            RaiseConnected()
            If Not mblnBeginListenBeforeRaisingConnected Then
              moSocket.BeginReceive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None, AddressOf Socket_Read, loReadState)
            End If

            ' Set only after everything above succeeds. If something throws, the flag stays False
            ' and the exception propagates to the caller after the lock is released.
            mbSocketStarted = True
          Else
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " " & "Skipping Start as already started", "T4Connection")
          End If

        Else
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " " & "Skipping Start as not ready", "T4Connection")
        End If

      Finally
        SyncCtl.ExitLock("BaseSocketConnection::StartSocket")
      End Try

    Else
      If goSwitchTrace.TraceVerbose Then Trace.WriteLine("BaseSocketConnection::StartSocket " & GetDescription() & " " & "Skipping Start as no socket", "T4Connection")
    End If

  End Sub

  Protected Overridable Sub StartSocketImp()
    ' Virtual function for derived classes to start reading from the remote end.
  End Sub

  ''' <summary>
  ''' Called repeatedly by ProcessBuffer with moReadStream positioned at the first unconsumed byte.
  ''' It should advance Position past each whole message it handles and return False when the
  ''' remaining bytes are not enough to go further.
  ''' </summary>
  Protected MustOverride Function ProcessBufferImp() As Boolean

  ''' <summary>
  ''' If moSocket is already Nothing, a disconnect happened during the attempt and the result is
  ''' ignored. mbConnecting is cleared either way. EndConnect throws on a refused or failed
  ''' connection, which raises Disconnected.
  ''' </summary>
  Private Sub Socket_Connect(ByVal ar As IAsyncResult)

    If moSocket IsNot Nothing Then
      Try
        moSocket.EndConnect(ar)
        StartSocket()
      Catch ex As ObjectDisposedException
        RaiseDisconnected("Socket_Connect Error: " & ex.Message)
      Catch ex As System.NullReferenceException
        RaiseDisconnected("Socket_Connect Error: " & ex.Message)
      Catch ex As Exception
        Trace.WriteLine("BaseSocketConnection::Socket_Connect " & GetDescription() & " " & "Error: " & ex.ToString, "Warning")
        RaiseDisconnected("Error: " & ex.Message)
      End Try
    End If

    mbConnecting = False

  End Sub

  ''' <summary>
  ''' A zero-byte receive means the peer closed the connection, so it is turned into an exception
  ''' that ends in StandardDisconnectOnError. The ReadState buffer is reused for every receive on
  ''' this socket.
  ''' </summary>
  Private Sub Socket_Read(ByVal ar As IAsyncResult)

    If moSocket IsNot Nothing Then
      Dim liBytesRead As Integer
      Try

        liBytesRead = moSocket.EndReceive(ar)
        ResetReceiveHeartbeat()
        If liBytesRead < 1 Then Throw New Exception("No bytes read - Connection closed")
        If goSwitchTrace.TraceInfo AndAlso liBytesRead >= miReadBufferSize Then
          Trace.WriteLine("BaseSocketConnection::Socket_Read " & GetDescription() & " " & "Receive data size: " & liBytesRead & " >= read buffer: " & miReadBufferSize & ", Available: " & moSocket.Available, "T4Connection")
        End If

        ' Process the current bytes read and then check for more data...
        Dim loReadState As ReadState = CType(ar.AsyncState, ReadState)
        moReadStream.Seek(0, SeekOrigin.End)
        moReadStream.Write(loReadState.Buffer, 0, liBytesRead)

        'Read the remaining bytes on the socket before doing any processing...
        ' Wait a maximum of 1 millisecond for more data to become available.

        Dim loPerformanceTimer As New PerformanceTimer(True)
        Dim liIterations As Integer = 0
        While moSocket.Available > 0 AndAlso loPerformanceTimer.StopMilliseconds() < 1
          liIterations += 1
          If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} BytesAvailable: {1}, Timer: {2}, Iteration: {3}", GetDescription(), moSocket.Available, loPerformanceTimer.ElapsedMilliseconds, liIterations), "T4Connection")
          ' Available is above zero, so this blocking Receive returns without waiting. Each piece
          ' is appended at the end of the stream, after any bytes still unconsumed from earlier
          ' reads.
          Dim liExtra As Integer = moSocket.Receive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None)
          ResetReceiveHeartbeat()
          If liExtra < 1 Then Throw New Exception("No bytes read - Connection closed")
          moReadStream.Seek(0, SeekOrigin.End)
          moReadStream.Write(loReadState.Buffer, 0, liExtra)
          liBytesRead += liExtra
        End While

        ' The next receive is posted only after processing. Reads on one socket are therefore
        ' never processed concurrently, and processing that disconnects (setting moSocket to
        ' Nothing) ends the loop.
        ProcessBuffer()
        If moSocket IsNot Nothing Then
          moSocket.BeginReceive(loReadState.Buffer, 0, loReadState.Buffer.Length, SocketFlags.None, AddressOf Socket_Read, loReadState)
        End If
      Catch ex As OutOfMemoryException
        ' Raise a more meaningful error and an email trace
        Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Read {0} BytesRead: {1}, moReadStream.Length: {2}, Error: {3}", GetDescription(), liBytesRead, moReadStream.Length, ex.ToString), "EMail")
        RaiseDisconnected("Socket_Read Error: " & ex.Message)

      Catch ex As ObjectDisposedException
        RaiseDisconnected("Socket_Read Error: " & ex.Message)
      Catch ex As System.NullReferenceException
        RaiseDisconnected("Socket_Read Error: " & ex.Message)
      Catch ex As Exception
        StandardDisconnectOnError("BaseSocketConnection::Socket_Read", "Error", ex)
      End Try

    End If ' Socket <> Nothing

  End Sub

  ''' <summary>
  ''' EndSend may report fewer bytes than the buffer holds. The rest is pushed with blocking Send
  ''' calls starting at the offset reached so far; for example, with 100000 bytes and 60000 written,
  ''' the loop sends the last 40000. A result of zero is treated as a closed connection.
  ''' </summary>
  Private Sub Socket_Write(ByVal ar As IAsyncResult)
    Dim liBytesWritten As Integer = 0
    Try
      If moSocket IsNot Nothing Then
        liBytesWritten = moSocket.EndSend(ar)
      End If

      If liBytesWritten < 1 Then Throw New Exception("No bytes written - Connection closed")
      Dim loWriteState As WriteState = CType(ar.AsyncState, WriteState)

      ' Write the remaining bytes on the socket...
      While liBytesWritten < loWriteState.Buffer.Length
        Dim liBytes As Integer = moSocket.Send(loWriteState.Buffer, liBytesWritten, loWriteState.Buffer.Length - liBytesWritten, SocketFlags.None)
        If liBytes < 1 Then Throw New Exception("No bytes written - Connection closed")
        liBytesWritten += liBytes
      End While

      ' The timer starts when OnSendMessageImp builds the WriteState, so this duration covers
      ' queueing as well as sending.
      If loWriteState.Timer.ElapsedMilliseconds > 1 Then
        Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} Length: {1:#,###,##0}, Duration: {2:#,##0}ms", GetDescription(), loWriteState.Buffer.Length, loWriteState.Timer.ElapsedMilliseconds), "Warning")
      End If

      If ar.CompletedSynchronously Then
        ' Raise SendComplete on a different thread otherwise it can break the interactive connection
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(Sub(state) SendComplete(True)))
      Else
        SendComplete(True)
      End If

    Catch ex As OutOfMemoryException
      ' Raise a more meaningful error and an email trace
      Trace.WriteLine(String.Format("BaseSocketConnection::Socket_Write {0} BytesWritten: {1}, Error: {2}", GetDescription(), liBytesWritten, ex.ToString), "EMail")
      RaiseDisconnected("Socket_Written Error: " & ex.Message)

    Catch ex As ObjectDisposedException
      RaiseDisconnected("Socket_Write Error: " & ex.Message)
    Catch ex As System.NullReferenceException
      RaiseDisconnected("Socket_Write Error: " & ex.Message)
    Catch ex As Exception
      StandardDisconnectOnError("BaseSocketConnection::Socket_Write", "Error", ex)
    End Try

  End Sub
  ''' <summary>
  ''' Consumes as many whole messages as ProcessBufferImp can handle, then keeps only the unconsumed
  ''' tail. For example, with Length 100 and lbyteRead 60, the array is declared with upper bound 40
  ''' (41 bytes), Read returns the 40 remaining bytes, and the stream is rewritten to hold just
  ''' those 40. Socket_Read seeks to the end before appending, so the position left here does not
  ''' matter.
  ''' </summary>
  Private Sub ProcessBuffer()

    Try
      Dim lbyteRead As Long = 0

      ' Check to see whether we have read enough to read the message header...
      moReadStream.Seek(0, SeekOrigin.Begin)
      ' The null check matters because a message handler may disconnect, and that clears
      ' moReadStream.
      While moReadStream IsNot Nothing AndAlso moReadStream.Length > lbyteRead

        If Not ProcessBufferImp() Then Exit While
        If moReadStream IsNot Nothing Then
          lbyteRead = moReadStream.Position
        End If

      End While

      ' Clear out any bytes already processed
      If lbyteRead > 0 AndAlso moReadStream IsNot Nothing Then
        If moReadStream.Length = lbyteRead Then
          moReadStream.SetLength(0)
        Else
          moReadStream.Seek(lbyteRead, SeekOrigin.Begin)
          Dim lbytes(Convert.ToInt32(moReadStream.Length - lbyteRead)) As Byte
          Dim liBytes As Integer = moReadStream.Read(lbytes, 0, lbytes.Length)
          moReadStream.SetLength(0)
          moReadStream.Write(lbytes, 0, liBytes)
        End If

        ' Raised only when at least one byte was consumed in this pass.
        RaiseMessageBatchComplete()
      End If

    Catch ex As Exception
      StandardDisconnectOnError("BaseSocketConnection::ProcessBuffer", "Error", ex)
    End Try

  End Sub

  ''' <summary>
  ''' Unknown types return False. On the server side they also disconnect the peer; a client keeps
  ''' the connection. The result is set to True before ReceiveMessage, so an exception inside it is
  ''' traced and the function still returns True.
  ''' </summary>
  Protected Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Boolean

    Try
      ' Process the message
      ' Note: For derived classes, before calling this, they must check if they recognise the message first.
      Dim loMsg As DALLEDEX.Messages.Message = DALLEDEX.Messages.Message.GetMessageFromMessageType(piMsgType, piMsgVer, pbData)
      If loMsg IsNot Nothing Then
        ProcessMessage = True
        ReceiveMessage(loMsg, pbData, piMsgVer)
      Else
        Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " " & "Unrecognised message type: " & piMsgType, "Error")
        If Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type: " & piMsgType)
        Return False

      End If

    Catch ex As Exception
      Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " " & "Error: " & ex.ToString, "Error")

    End Try

  End Function

  ''' <summary>
  ''' Same handling for an already-built message, where Nothing counts as an unrecognised type.
  ''' </summary>
  Protected Function ProcessMessage(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean

    Try
      ' Process the message
      ' Note: For derived classes, before calling this, they must check if they recognise the message first.
      If poMessage IsNot Nothing Then
        ProcessMessage = True
        ReceiveMessage(poMessage, poMessage.Bytes)
      Else
        Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " " & "Unrecognised message type.", "Error")
        If Server Then RaiseDisconnected("ProcessMessage: Unrecognised message type.")
        Return False
      End If

    Catch ex As Exception
      Trace.WriteLine("BaseSocketConnection::ProcessMessage " & GetDescription() & " " & "Error: " & ex.ToString, "Error")
    End Try

  End Function

#End Region

#Region " Private Classes "

  ''' <summary>
  ''' Carried through BeginSend to Socket_Write. The timer starts at construction and is used for
  ''' the slow-send warning.
  ''' </summary>
  Private Class WriteState
    Public Socket As Socket
    Public Buffer() As Byte
    Public ReadOnly Timer As New PerformanceTimer(True)
  End Class

  ''' <summary>
  ''' Carried through BeginReceive to Socket_Read. One instance is created per started socket and
  ''' then reused for every receive.
  ''' </summary>
  Private Class ReadState
    Public Socket As Socket
    Public Buffer() As Byte

    Public Sub New(poSocket As Socket, piReadBufferSize As Integer)
      Socket = poSocket
      ReDim Buffer(piReadBufferSize) ' i.e., create an array of piReadBufferSize+1 bytes
      ' A ReadState object is created when starting to read the socket.
      ' It is passed back in to the ar.AsyncState object when data is read.
      ' This class allocates the buffer to read data into.
    End Sub
  End Class

#End Region

#Region " Private Data "

  ''' <summary>
  ''' These defaults only matter for the server constructor; the client constructor overwrites them
  ''' with its parameters.
  ''' </summary>
  Private miReadBufferSize As Integer = 250000
  Private miWriteBufferSize As Integer = 100000
  Private mblnBeginListenBeforeRaisingConnected As Boolean = False

  Private moSocket As Socket
  ''' <summary>
  ''' Holds received bytes that have not been consumed yet. It is Protected so that ProcessBufferImp
  ''' in derived classes can read from it and advance its Position.
  ''' </summary>
  Protected moReadStream As MemoryStream

  ''' <summary>
  ''' True from the start of OnConnectRequest until Socket_Connect finishes or setup fails.
  ''' </summary>
  Private mbConnecting As Boolean = False
  ''' <summary>
  ''' Guards against starting the receive loop twice on one socket; cleared in OnDisconnectRequest.
  ''' </summary>
  Private mbSocketStarted As Boolean = False
  Private mbSendDisconnectMessage As Boolean

#End Region

End Class
