' Keeps a TCP connection to a trace broker open and forwards selected trace messages over it as
' framed, sequenced, checksummed binary messages. The constructor starts a one-second timer, and
' OnTimer drives everything periodic: connection attempts through OnConnectRequest, Socket_Connect
' and StartSocket, heartbeat sends, the receive-silence check and draining of held incoming
' messages. Outgoing data flows WriteLine → SendMessage → OnSendMessage, which appends frames to a
' shared write stream emptied by a chain of Socket_Write callbacks; batches that cannot be sent
' wait in moQueue until RaiseConnected calls SendQueue. Incoming bytes flow Socket_Read →
' ProcessBuffer → ProcessMessage → ReceiveMessage. Send, receive and protocol errors all go
' through RaiseDisconnected, which drops the socket so the timer reconnects, as long as
' mbShouldBeConnected stays true until Dispose.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections.Generic
Imports System.Configuration

Friend Class TraceConnection
  Implements IDisposable

  Private Const mcBeginString As String = "8=DALLEDEX|"
  ''' <summary>
  ''' Byte form of the frame marker, written at the start of every outgoing frame and compared at
  ''' the start of every incoming one.
  ''' </summary>
  Private mbBeginString() As Byte = System.Text.Encoding.ASCII.GetBytes(mcBeginString)

  Private msFilename As String
  ''' <summary>
  ''' Holds batches that SendMessage could not deliver; SendQueue drains it after each successful
  ''' connect.
  ''' </summary>
  Private moQueue As LockFreeQueue = New LockFreeQueue()
  ''' <summary>
  ''' Re-entry guard for WriteLine; it is a plain flag, not a lock.
  ''' </summary>
  Private mbWriting As Boolean = False
  Private mbSendingQueue As Boolean = False
  Private msHostAddress As String
  Private moTimer As Threading.Timer
  Private moSocket As Socket
  Private Const mciReadBufferSize As Integer = 100000
  Private Const mciWriteBufferSize As Integer = 100000
  ''' <summary>
  ''' Receive target for every BeginReceive; its bytes are copied into moReadStream before the next
  ''' receive reuses it.
  ''' </summary>
  Private mbReadBuffer(mciReadBufferSize) As Byte
  Private mbWriteBuffer(mciWriteBufferSize) As Byte
  Private moWriter As System.IO.BinaryWriter
  Private moReader As System.IO.BinaryReader
  Private moWriteStream As System.IO.MemoryStream
  Private moReadStream As System.IO.MemoryStream
  ''' <summary>
  ''' Stops a second OnConnectRequest from opening another socket while a BeginConnect is still
  ''' pending; cleared in Socket_Connect or on a failed setup.
  ''' </summary>
  Private mbConnecting As Boolean = False
  ''' <summary>
  ''' Sequence counters, reset to zero by StartSocket on each new connection; outgoing frames carry
  ''' mlSeqSend and incoming frames must match mlSeqRec.
  ''' </summary>
  Private mlSeqSend As Long = 0
  Private mlSeqRec As Long = 0
  Private moConfig As TraceConfiguration
  Private mbConnected As Boolean = False
  Private mdLastConnectionAttempt As Date
  Private mdLastHeartbeatAttempt As Date
  Private mdLastMsgSentTime As Date
  Private mdLastMsgReceivedTime As Date
  ''' <summary>
  ''' True from construction until Close; while it is true, OnTimer keeps reconnecting and read
  ''' failures are reported as disconnects.
  ''' </summary>
  Private mbShouldBeConnected As Boolean = False

  Private mbReadyForMessages As Boolean = False
  ''' <summary>
  ''' Incoming non-heartbeat messages held while ReadyForMessages is false or earlier ones are still
  ''' waiting, so they are raised in arrival order.
  ''' </summary>
  Private moPendingMessages As Queue = New Queue()

  Private miPendingHeartbeats As Integer = 0
  Private miHeartbeatInterval As Integer
  ''' <summary>
  ''' Multiplied by the heartbeat interval to give the receive-silence limit in OnTimer.
  ''' </summary>
  Private miMaxPendingHeartbeats As Integer
  Private miPingTime As Integer = 0
  ''' <summary>
  ''' Once more than this many messages are held in moPendingMessages, ReceiveMessage drops the
  ''' connection.
  ''' </summary>
  Private miMaxNotReadyMessages As Integer
  ''' <summary>
  ''' Resolved once per instance and stamped on each forwarded trace message.
  ''' </summary>
  Private ReadOnly msMachineName As String = System.Net.Dns.GetHostEntry("localhost").HostName
  Private ReadOnly msServerType As String = Trim(ConfigurationManager.AppSettings("ServerType"))

  ''' <summary>
  ''' Upper-case categories that WriteLine forwards; other categories pass only when the message is
  ''' flagged for cloud logging.
  ''' </summary>
  Private ReadOnly msBroadcastCategories As HashSet(Of String)

  Public Sub New(ByVal psPathFile As String, ByVal psInstance As String,
                 ByVal poConfig As TraceConfiguration)
    Try
      moConfig = poConfig
      mbShouldBeConnected = True

      ' The configured timer value sets the heartbeat period, the minimum gap between connection
      ' attempts and, times three, the silence limit.
      miHeartbeatInterval = poConfig.Timer
      miMaxPendingHeartbeats = 3
      miMaxNotReadyMessages = 100

      ' ensure all trace files from this process have the same name
      Dim lsProductName As String = Diagnostics.Process.GetCurrentProcess().Id.ToString
      Dim lsInstancePrefix As String = ""
      If psInstance <> "" Then
        lsInstancePrefix = psInstance & "_"
      End If

      ' Worked example: path "C:\logs\app", instance "A" and process id 1234 give
      ' "C:\logs\app_A_1234"; an empty instance drops the "A_" part.
      msFilename = String.Format("{0}_{1}{2}", psPathFile, lsInstancePrefix, lsProductName)
      ' The first tick is immediate, and mdLastConnectionAttempt still holds its default date, so
      ' the first connection attempt starts right away; later ticks come every 1000 ms.
      moTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 0, 1000)

      msBroadcastCategories = New HashSet(Of String)
      msBroadcastCategories.Add("EMAIL")
      msBroadcastCategories.Add("SUPPORT")
      msBroadcastCategories.Add("TXTMSG")
      msBroadcastCategories.Add("ERROR")
      msBroadcastCategories.Add("WARNING")
      msBroadcastCategories.Add("SQLERROR")
      msBroadcastCategories.Add("SQLWARNING")

    Catch ex As Exception
      Trace.WriteLine("TraceConnection::New Error: " & ex.ToString, "Trace")
    End Try
  End Sub

#Region " IDisposable implementation "

  Public Sub Dispose() Implements IDisposable.Dispose
    Close()
  End Sub

  Private Sub Close()
    ' Cleared before the timer and socket are torn down so a read callback that fails during the
    ' shutdown does not report a disconnect.
    mbShouldBeConnected = False

    If Not moTimer Is Nothing Then
      moTimer.Dispose()
      moTimer = Nothing
    End If

    Try
      Disconnect()
    Catch ex As Exception
      ' do nothing
    End Try
  End Sub

#End Region

#Region " WriteLine "

  ''' <summary>
  ''' Filters a batch of trace messages, stamps identity fields on the ones kept, and sends them as
  ''' one MessageArray; if the send fails, the whole batch goes to moQueue.
  ''' </summary>
  Public Sub WriteLine(ByVal poList As System.Collections.ICollection)
    Dim lMsg As MessageArray

    Try

      ' A call that arrives while another is still inside this block returns without sending or
      ' queueing its messages.
      If Not mbWriting Then
        mbWriting = True

        lMsg = New MessageArray

        ' Every element must be a MsgTraceMessage; any other type throws, and the catch block
        ' resets the guard.
        For Each loMsg As MsgTraceMessage In poList
          ' The category is upper-cased before the lookup, so matching is case-insensitive.
          If msBroadcastCategories.Contains(loMsg.Category.ToUpper()) OrElse
              loMsg.IsCloudLogging Then
            'Never trace anything out that was sent by SimpleRemoteTrace
            'We need to stop this helping trace issues back into itself from overcoming the original issue
            If (InStr(loMsg.Message, msHostAddress, CompareMethod.Text) = 0 AndAlso loMsg.Time.Ticks > 0) OrElse
              loMsg.IsCloudLogging Then
              ' Each forwarded message gets a fresh id plus this process's server type, machine
              ' name and trace file name.
              loMsg.MessageID = System.Guid.NewGuid().ToString
              loMsg.ServerType = msServerType
              loMsg.MachineName = msMachineName
              loMsg.TraceFile = msFilename
              lMsg.Add(loMsg)
            End If
          End If
        Next

        If lMsg.Count > 0 Then
          If Not SendMessage(lMsg) Then
            moQueue.Enqueue(lMsg)
          End If
        End If

        mbWriting = False
      End If

    Catch ex As Exception
      mbWriting = False
      Trace.WriteLine("TraceConnection::WriteLine Error: " & ex.ToString, "Trace")
    End Try

  End Sub

  ''' <summary>
  ''' Resends queued batches in their original order; RaiseConnected calls it right after a
  ''' connection comes up.
  ''' </summary>
  Private Sub SendQueue()
    Dim loColl As ICollection

    Try
      If Not mbSendingQueue Then
        mbSendingQueue = True

        ' DequeueAll empties the queue in one call, so a batch that fails here is enqueued again
        ' behind any batches WriteLine added in the meantime.
        loColl = moQueue.DequeueAll

        If Not loColl Is Nothing AndAlso loColl.Count > 0 Then
          ' Sending stops at the first failure; that batch and the rest are queued again.
          Dim lbFailed As Boolean = False
          For Each lMsg As Message In loColl
            If lbFailed OrElse Not SendMessage(lMsg) Then
              lbFailed = True
              moQueue.Enqueue(lMsg)
            End If
          Next
        End If

        mbSendingQueue = False
      End If

    Catch ex As Exception
      mbSendingQueue = False
      Trace.WriteLine("TraceConnection::SendQueue Error: " & ex.ToString, "Trace")
    End Try

  End Sub

#End Region

#Region " Connect / Disconnect "

  ''' <summary>
  ''' Closes the socket and discards both buffers and their reader and writer, so StartSocket must
  ''' create new ones before any further send or receive.
  ''' </summary>
  Private Sub Disconnect()
    Try
      If moSocket IsNot Nothing Then
        Try
          ' Shutdown is only attempted on a connected socket; any failure while closing is ignored
          ' so the remaining cleanup still runs.
          If moSocket.Connected Then
            moSocket.Shutdown(SocketShutdown.Both)
          End If
          moSocket.Close()
        Catch ex As Exception
          ' DO NOTHING
        End Try

        ' Clearing the field makes a late Socket_Connect callback skip EndConnect.
        moSocket = Nothing
      End If

      If moWriter IsNot Nothing Then
        moWriter.Close()
        moWriter = Nothing
      End If

      If moWriteStream IsNot Nothing Then
        moWriteStream.Close()
        moWriteStream = Nothing
      End If

      If moReader IsNot Nothing Then
        moReader.Close()
        moReader = Nothing
      End If

      If moReadStream IsNot Nothing Then
        moReadStream.Close()
        moReadStream = Nothing
      End If

    Catch ex As Exception
      ' DO NOTHING
    End Try
  End Sub

#End Region

#Region " Send "

  ''' <summary>
  ''' Returns False without touching the socket while disconnected, which makes callers queue the
  ''' message; a send error disconnects and also returns False.
  ''' </summary>
  Private Function SendMessage(ByVal poMessage As Message) As Boolean
    Dim lbResult As Boolean

    If mbConnected Then
      lbResult = False

      Try
        lbResult = OnSendMessage(poMessage)

        If lbResult Then
          ' A successful send pushes back the next heartbeat, because OnTimer only sends one after
          ' a full interval with no outgoing traffic.
          mdLastMsgSentTime = HighResolutionDateTime.Now
        End If

      Catch ex As Exception
        Trace.WriteLine("TraceConnection::SendMessage Error: " & ex.ToString, "Trace")
        RaiseDisconnected("Error sending message")
      End Try

      Return lbResult
    Else
      Return False
    End If
  End Function

#End Region

#Region " Timer "

  ''' <summary>
  ''' Runs on a thread-pool thread every second; the steps run in order: drain held messages,
  ''' reconnect if needed, then check liveness.
  ''' </summary>
  Private Sub OnTimer(ByVal state As Object)
    Try
      If mbReadyForMessages AndAlso moPendingMessages.Count > 0 Then
        SyncLock moPendingMessages.SyncRoot
          Do While moPendingMessages.Count > 0
            RaiseMessage(CType(moPendingMessages.Dequeue(), Message))
          Loop
        End SyncLock
      End If

      ' Example with Timer = 5000: while disconnected, a new attempt starts at most once every 5
      ' seconds.
      If mbShouldBeConnected AndAlso Not mbConnected Then
        If HighResolutionDateTime.Now > mdLastConnectionAttempt.AddMilliseconds(miHeartbeatInterval) Then
          miPendingHeartbeats = 0
          mdLastConnectionAttempt = HighResolutionDateTime.Now
          OnConnectRequest()
        End If
      End If

      If mbConnected AndAlso (miMaxPendingHeartbeats > 0) Then
        ' With Timer = 5000 and three allowed heartbeats, 15 seconds without any received frame
        ' forces a disconnect.
        If mdLastMsgReceivedTime.AddMilliseconds(miMaxPendingHeartbeats * miHeartbeatInterval) < HighResolutionDateTime.Now Then
          ' Too long since last message received from broker
          RaiseDisconnected("OnTimer: Too long since last message received")

        ElseIf mdLastMsgSentTime.AddMilliseconds(miHeartbeatInterval) < HighResolutionDateTime.Now Then
          ' The heartbeat itself is throttled to one per interval; mdLastHeartbeatAttempt only
          ' moves when the send succeeds.
          If mdLastHeartbeatAttempt.AddMilliseconds(miHeartbeatInterval) < HighResolutionDateTime.Now Then
            Dim loMessage As MsgHeartbeat

            loMessage = New MsgHeartbeat
            loMessage.TimeStamp = HighResolutionDateTime.Now.Ticks
            loMessage.LastPingTime = miPingTime

            If SendMessage(loMessage) Then
              mdLastHeartbeatAttempt = HighResolutionDateTime.Now
            End If
          End If
        End If
      End If

    Catch ex As Exception
      Trace.WriteLine("TraceConnection::OnTimer Error: " & ex.ToString, "Trace")
      RaiseDisconnected("OnTimer [" & msHostAddress & "] Error: " & ex.ToString)

    End Try
  End Sub

#End Region

#Region " Raise Events "

  ''' <summary>
  ''' Both timestamps are reset before the connected flag is set, so the silence check does not fire
  ''' on stale times from an earlier connection.
  ''' </summary>
  Private Sub RaiseConnected()
    mdLastMsgSentTime = HighResolutionDateTime.Now
    mdLastMsgReceivedTime = HighResolutionDateTime.Now
    mbConnected = True
    ' mbConnected must already be True here, because SendMessage refuses to send while it is
    ' False.
    SendQueue()
  End Sub

  ''' <summary>
  ''' Clearing mbConnected makes OnTimer start a new attempt once the heartbeat interval has passed
  ''' since the last one.
  ''' </summary>
  Private Sub RaiseDisconnected(ByVal psReason As String)
    mbConnected = False
    Disconnect()
  End Sub

#End Region

#Region " Accepting a Socket "

  ''' <summary>
  ''' Option failures are swallowed so that a platform which rejects an option does not abort the
  ''' connection setup.
  ''' </summary>
  Private Sub SetSocketOption(ByVal poSocket As Socket,
                              ByVal penLevel As SocketOptionLevel,
                              ByVal penName As SocketOptionName,
                              ByVal piValue As Integer)
    Try
      poSocket.SetSocketOption(penLevel, penName, piValue)

    Catch ex As Exception
      ' Ignore this - just means its a linux socket
    End Try
  End Sub

  ''' <summary>
  ''' Resolves the configured "host:port", creates and tunes a TCP socket, and starts an
  ''' asynchronous connect that finishes in Socket_Connect.
  ''' </summary>
  Private Sub OnConnectRequest()
    Dim lsIPAddress As String
    Dim liPort As Integer
    Dim laIPAddress As System.Net.IPAddress
    Dim loEndPoint As System.Net.IPEndPoint
    Dim lsParts As String() ' 0 = IP address, 1 = port

    If Not mbConnecting Then
      Try
        mbConnecting = True
        msHostAddress = moConfig.HostAddress
        lsParts = Split(msHostAddress, ":")
        lsIPAddress = lsParts(0)
        ' A HostAddress without a ":port" part, or a non-numeric port, throws here and ends in the
        ' catch path below.
        liPort = Convert.ToInt32(lsParts(1))

        ' Only IPv4 addresses are requested; if none is found, Nothing is returned and the
        ' IPEndPoint constructor throws, which leads to the same catch path.
        laIPAddress = GetHostIPAddress(lsIPAddress, Sockets.AddressFamily.InterNetwork)
        loEndPoint = New System.Net.IPEndPoint(laIPAddress, liPort)

        moSocket = New Socket(laIPAddress.AddressFamily, Sockets.SocketType.Stream, Sockets.ProtocolType.Tcp)

        ' Sets 65535-byte kernel send and receive buffers.
        SetSocketOption(moSocket, SocketOptionLevel.Socket, SocketOptionName.SendBuffer, 65535)
        SetSocketOption(moSocket, SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, 65535)

        ' CPD-44 - allow urgent data to be disabled
        If UCase(ConfigurationManager.AppSettings("DisableUrgent")) <> "TRUE" Then
          ' These options are applied unless the DisableUrgent app setting is "TRUE", compared
          ' case-insensitively; -1 is a non-zero value and switches each option on.
          SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.NoDelay, -1)
          SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.BsdUrgent, -1)
          SetSocketOption(moSocket, SocketOptionLevel.Tcp, SocketOptionName.Expedited, -1)
        End If

        moSocket.BeginConnect(loEndPoint, New AsyncCallback(AddressOf Socket_Connect), Nothing)

      Catch ex As Exception
        Trace.WriteLine("TraceConnection::OnConnectRequest Error: " & ex.ToString, "Trace")
        RaiseDisconnected("Error: " & ex.ToString)
        ' The flag is reset only after RaiseDisconnected so the next timer tick can try again.
        mbConnecting = False
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns a literal IP address as parsed; otherwise resolves the name through DNS and returns
  ''' the first address of the requested family, or Nothing when there is none.
  ''' </summary>
  Protected Function GetHostIPAddress(ByVal psIPAddress As String, ByVal penAddressFamily As AddressFamily) As System.Net.IPAddress
    Dim laIPAddress As System.Net.IPAddress = Nothing
    If Net.IPAddress.TryParse(psIPAddress, laIPAddress) = False Then
      'Read in all attached DNS names and use the first one of the requested family.
      Dim laAddresses() As System.Net.IPAddress = System.Net.Dns.GetHostAddresses(psIPAddress)
      Dim laAddressList As New RandomArrayList(Of System.Net.IPAddress)
      Dim lAddress As System.Net.IPAddress
      For Each lAddress In laAddresses
        If lAddress.AddressFamily = penAddressFamily Then
          laAddressList.Add(lAddress)
          Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & psIPAddress & _
                          " has available ip of " & lAddress.ToString, "Trace")
        End If
      Next
      If laAddressList.Count > 0 Then
        laIPAddress = laAddressList(0)
        Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & psIPAddress & _
                        " returning ip " & laIPAddress.ToString, "Trace")
      Else
        Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & psIPAddress & _
                        " has NO available ip!", "ERROR")
      End If
    Else
      Trace.WriteLine("TraceConnection::GetHostIPAddress DNS of " & psIPAddress & _
                      " returning ip " & laIPAddress.ToString, "Trace")
    End If
    Return laIPAddress
  End Function

  ''' <summary>
  ''' Completes the connect and starts the socket; on failure it disconnects. Either way it clears
  ''' mbConnecting so the timer may retry.
  ''' </summary>
  Private Sub Socket_Connect(ByVal ar As IAsyncResult)
    If moSocket IsNot Nothing Then
      Try
        moSocket.EndConnect(ar)
        StartSocket()
      Catch ex As Exception
        Trace.WriteLine("TraceConnection::Socket_Connect Error: " & ex.ToString, "Trace")
        RaiseDisconnected("Error: " & ex.ToString)
      End Try
    End If

    mbConnecting = False
  End Sub

#End Region

#Region " Socket handling "

  ''' <summary>
  ''' The streams and the reader and writer must exist before RaiseConnected, because SendQueue
  ''' writes frames into moWriteStream right away.
  ''' </summary>
  Private Sub StartSocket()
    moWriteStream = New System.IO.MemoryStream
    moReadStream = New System.IO.MemoryStream

    moWriter = New System.IO.BinaryWriter(moWriteStream, System.Text.Encoding.UTF8)
    moReader = New System.IO.BinaryReader(moReadStream, System.Text.Encoding.UTF8)
    mlSeqSend = 0
    mlSeqRec = 0

    RaiseConnected()

    ' Posts the first receive only after the connection is marked up; each Socket_Read posts the
    ' next one.
    moSocket.BeginReceive(mbReadBuffer, 0, mciReadBufferSize, SocketFlags.None, New AsyncCallback(AddressOf Socket_Read), Nothing)
  End Sub

  ''' <summary>
  ''' A zero-byte result means the peer closed the connection; otherwise the bytes are appended to
  ''' moReadStream, complete frames are processed, and another receive is posted.
  ''' </summary>
  Private Sub Socket_Read(ByVal ar As IAsyncResult)
    Dim liRead As Integer

    Try
      liRead = moSocket.EndReceive(ar)

      If liRead < 1 Then
        If mbShouldBeConnected Then
          RaiseDisconnected("Socket_Read: No bytes read - Connection closed")
        End If

      Else
        ' The lock is shared with ProcessBuffer, which rewrites the stream while it compacts it.
        SyncLock moReadStream
          moReadStream.Seek(0, IO.SeekOrigin.End)
          moReadStream.Write(mbReadBuffer, 0, liRead)
        End SyncLock

        ProcessBuffer()

        moSocket.BeginReceive(mbReadBuffer, 0, mciReadBufferSize, SocketFlags.None, New AsyncCallback(AddressOf Socket_Read), Nothing)
      End If

    Catch ex As Exception
      If mbShouldBeConnected Then
        Trace.WriteLine("TraceConnection::Socket_Read Error: " & ex.ToString, "Trace")
        RaiseDisconnected("Socket_Read Error: " & ex.ToString)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Parses as many complete frames as moReadStream holds, always reading from offset 0, and
  ''' removes each parsed frame from the front of the stream.
  ''' </summary>
  Private Sub ProcessBuffer()
    Dim lsBeginString As String
    Dim lbBytes() As Byte
    Dim liMsgType As Short
    Dim liMsgVer As Short
    Dim liMsgLen As Integer
    Dim liHashCode As Integer
    Dim liMyHashCode As Integer
    Dim llSeq As Long
    Dim laTempBytes() As Byte
    Dim liRead As Integer

    Try
      Do While moReadStream.Length > 0
        ' Read the next message
        SyncLock moReadStream
          ' Read the message header
          moReadStream.Seek(0, IO.SeekOrigin.Begin)
          ' Frame layout: marker bytes, Int64 sequence, Int16 type, Int16 version, Int32 payload
          ' length, the payload, then an Int32 checksum; 27 header bytes plus the payload plus 4,
          ' so a 10-byte payload makes a 41-byte frame.
          lsBeginString = System.Text.Encoding.UTF8.GetString(moReader.ReadBytes(mbBeginString.Length))
          If lsBeginString.Length < mcBeginString.Length Then
            ' Not a complete message yet
            Exit Do
          ElseIf String.Compare(lsBeginString, mcBeginString, False) <> 0 Then
            RaiseDisconnected("ProcessBuffer: Begin string [8=DALLEDEX|] expected, but [" & lsBeginString & "] received")
          End If

          ' If the header is cut short here, ReadInt64 throws; the empty catch block at the end
          ' leaves the bytes in place, and the next Socket_Read parses them again from offset 0.
          llSeq = moReader.ReadInt64()
          If llSeq <> mlSeqRec Then
            RaiseDisconnected("ProcessBuffer: Sequence number [" & mlSeqRec & "] expected, but [" & llSeq & "] received")
          End If

          liMsgType = moReader.ReadInt16()
          liMsgVer = moReader.ReadInt16()
          liMsgLen = moReader.ReadInt32()

          ' ReadBytes returns fewer bytes than asked when the payload has not fully arrived; the
          ' partial frame stays in the stream until more data is appended.
          lbBytes = moReader.ReadBytes(liMsgLen)
          If lbBytes.Length < liMsgLen Then
            ' Not a complete message yet
            Exit Do
          End If

          liHashCode = moReader.ReadInt32()
          liMyHashCode = CalcChecksum(lbBytes)
          If liHashCode <> liMyHashCode Then
            RaiseDisconnected("ProcessBuffer Hash code [" & liHashCode & "] does not match calculated hash [" & liMyHashCode & "]")
            Exit Do
          End If

          ' The expected sequence moves only after a frame passes its checksum.
          mlSeqRec = llSeq + 1

          ' When the frame used up the whole stream, it is emptied; otherwise the remaining bytes
          ' are copied to offset 0 so the next pass starts at the next frame.
          If moReadStream.Length = moReadStream.Position Then
            moReadStream.SetLength(0)

          Else
            ' A VB array declared with n as its upper bound has n+1 elements, so only the liRead
            ' bytes actually read are written back.
            ReDim laTempBytes(Convert.ToInt32(moReadStream.Length - moReadStream.Position))
            liRead = moReadStream.Read(laTempBytes, 0, laTempBytes.Length)
            moReadStream.SetLength(0)
            moReadStream.Write(laTempBytes, 0, liRead)
          End If
        End SyncLock

        ' Called outside the lock so that handling a message does not hold up Socket_Read
        ' appending new data.
        ProcessMessage(liMsgType, liMsgVer, lbBytes)
      Loop

    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Create a message object, fill it in, and pass it to the higher level.
  ''' </summary>
  ''' <param name="piMsgType">The message type.</param>
  ''' <param name="piMsgVer">The message version.</param>
  ''' <param name="pbData">The data portion of the message.</param>
  ''' <returns>True if the message is processed.</returns>
  Private Function ProcessMessage(ByVal piMsgType As Short, ByVal piMsgVer As Short, ByVal pbData() As Byte) As Boolean
    Dim loMessage As Message

    Try
      ' The factory maps the type and version to a message object; Nothing for an unknown pair
      ' drops the connection.
      loMessage = Message.GetMessageFromMessageType(piMsgType, piMsgVer)
      If Not loMessage Is Nothing Then
        loMessage.Bytes = pbData
        ProcessMessage = True
        ReceiveMessage(loMessage)
      Else
        RaiseDisconnected("ProcessMessage: Unrecognised message type: " & CInt(piMsgType))
        ProcessMessage = False
      End If
    Catch ex As Exception
      Trace.WriteLine("TraceConnection::ProcessMessage Error: " & ex.ToString, "Trace")
      RaiseDisconnected("ProcessMessage [" & msHostAddress & "] Error: " & ex.ToString)
    End Try
  End Function

  ''' <summary>
  ''' Every received frame counts as proof of life for the OnTimer silence check; heartbeat types
  ''' are handled here, and all other messages are passed on immediately or held.
  ''' </summary>
  Protected Sub ReceiveMessage(ByVal poMessage As Message)
    mdLastMsgReceivedTime = HighResolutionDateTime.Now

    Dim lbHandled As Boolean = False

    Select Case poMessage.MessageType
      Case MessageType.Heartbeat
        ProcessHeartbeat(poMessage)
        lbHandled = True
      Case MessageType.HeartbeatResponse
        ProcessHeartbeatResponse(poMessage)
        lbHandled = True
    End Select

    If Not lbHandled Then
      ' This is not a message handled by the connection object, 
      ' so raise it to the higher level.
      Dim lbRaiseImmediately As Boolean = False
      ' Fast path without the lock; the decision is checked again under the lock so a message
      ' cannot overtake ones already held.
      If mbReadyForMessages AndAlso moPendingMessages.Count = 0 Then
        lbRaiseImmediately = True
      Else
        SyncLock moPendingMessages.SyncRoot
          If Not mbReadyForMessages OrElse moPendingMessages.Count > 0 Then
            moPendingMessages.Enqueue(poMessage)
            lbRaiseImmediately = False
          Else
            lbRaiseImmediately = True
          End If
        End SyncLock

        ' With the limit of 100, the 101st held message triggers the disconnect.
        If moPendingMessages.Count > miMaxNotReadyMessages Then
          Disconnect()
          RaiseDisconnected("ReceiveMessage: Exceeded MaxNotReadyMessage limit")
        End If
      End If

      If lbRaiseImmediately Then
        RaiseMessage(poMessage)
      End If
    End If
  End Sub

  Private Sub RaiseMessage(ByVal poMessage As Message)

  End Sub


  ''' <summary>
  ''' Send a message to the Trace Broker.
  ''' </summary>
  ''' <param name="poMessage">The message to send.</param>
  ''' <remarks>This method will queue the message if needed.</remarks>
  Private Function OnSendMessage(ByVal poMessage As Message) As Boolean
    Dim liBufferPos As Integer
    Dim liResult As Integer

    Try
      ' The lock keeps frame appends here separate from the buffer shifting done in Socket_Write.
      SyncLock moWriteStream

        ' Store the current length of the buffer
        moWriteStream.Seek(0, System.IO.SeekOrigin.End)
        ' The length before the append shows whether a send is already in progress: non-zero means
        ' a Socket_Write chain will pick up the new bytes.
        liBufferPos = Convert.ToInt32(moWriteStream.Length)

        moWriter.Write(mbBeginString)
        ' Each frame takes the next sequence number, starting from 0 on every connection.
        moWriter.Write(mlSeqSend) : mlSeqSend += 1
        moWriter.Write(CType(poMessage.MessageType, Short))
        moWriter.Write(poMessage.MessageVersion)
        moWriter.Write(poMessage.Length)
        moWriter.Write(poMessage.Bytes)
        moWriter.Write(CalcChecksum(poMessage.Bytes))

        ' If the buffer was empty, write now
        If liBufferPos = 0 Then
          liResult = Convert.ToInt32(moWriteStream.Length) - liBufferPos
          moWriteStream.Seek(liBufferPos, System.IO.SeekOrigin.Begin)
          ' Starts the send chain with up to the write buffer's size taken from the start of the
          ' stream.
          liResult = moWriteStream.Read(mbWriteBuffer, 0, mbWriteBuffer.Length)
          moSocket.BeginSend(mbWriteBuffer, 0, liResult, SocketFlags.None, New AsyncCallback(AddressOf Socket_Write), Nothing)
        End If
      End SyncLock

      ' True means the frame was buffered and a send started or was already running, not that the
      ' peer received it.
      Return True

    Catch ex As Exception
      Trace.WriteLine("TraceConnection::OnSendMessage Error: " & ex.ToString, "Trace")
      RaiseDisconnected("OnSendMessage Error: " & ex.ToString())
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Drops the sent prefix from moWriteStream; if bytes remain, including frames appended during
  ''' the send, it shifts them to offset 0 and sends again. Example: 82 buffered bytes and 41 sent
  ''' leave 41 to send next.
  ''' </summary>
  Private Sub Socket_Write(ByVal ar As IAsyncResult)
    Dim liSent As Integer
    Dim liRead As Integer
    Dim laTempBytes() As Byte
    Try
      liSent = moSocket.EndSend(ar)
      If liSent < 1 Then
        RaiseDisconnected("Socket_Write: No bytes written - Connection Closed")
      Else
        SyncLock moWriteStream
          ' The chain ends only when a send clears the whole buffer, which lets the next
          ' OnSendMessage start a new one.
          If liSent = moWriteStream.Length Then
            ' All data sent - clear the buffer
            moWriteStream.SetLength(0)

          Else
            ' Move any remaining data to beginning of buffer
            moWriteStream.Seek(liSent, System.IO.SeekOrigin.Begin)
            ReDim laTempBytes(Convert.ToInt32(moWriteStream.Length) - liSent)
            liRead = moWriteStream.Read(laTempBytes, 0, laTempBytes.Length)
            moWriteStream.SetLength(0)
            moWriteStream.Write(laTempBytes, 0, liRead)

            ' Read as much as possible out of the buffer into the byte array
            moWriteStream.Seek(0, System.IO.SeekOrigin.Begin)
            liRead = moWriteStream.Read(mbWriteBuffer, 0, mbWriteBuffer.Length)

            ' Write the bytes to the socket
            moSocket.BeginSend(mbWriteBuffer, 0, liRead, SocketFlags.None, New AsyncCallback(AddressOf Socket_Write), Nothing)
          End If
        End SyncLock
      End If

    Catch ex As Exception
      Trace.WriteLine("TraceConnection::Socket_Write Error: " & ex.ToString, "Trace")
      RaiseDisconnected("Socket_Write Error: " & ex.ToString)
    End Try
  End Sub
#End Region

#Region "Pending Messages"
  ''' <summary>
  ''' Setting this only changes the flag; messages held while it was False are raised on the next
  ''' OnTimer tick.
  ''' </summary>
  Public Overridable Property ReadyForMessages() As Boolean
    Get
      Return mbReadyForMessages
    End Get
    Set(ByVal value As Boolean)
      If mbReadyForMessages <> value Then
        mbReadyForMessages = value
      End If
    End Set
  End Property
#End Region

#Region " Heartbeat "

  ''' <summary>
  ''' Heartbeat frames from the broker need no reply here; receiving one has already refreshed the
  ''' liveness timestamp.
  ''' </summary>
  Private Sub ProcessHeartbeat(ByVal poMessage As Message)
    ' do nothing
  End Sub

  Private Sub ProcessHeartbeatResponse(ByVal poMessage As Message)
    ' do nothing
  End Sub

#End Region

#Region " CalcChecksum "
  ''' <summary>
  ''' XORs the bytes from index 0 up to, but not including, the highest index into one byte, so the
  ''' result is always 0–255. Example: {1, 2, 4} gives 1 Xor 2 = 3. An empty or one-byte array gives
  ''' 0. Sender and receiver both use this function, so changing its range changes the value on the
  ''' wire.
  ''' </summary>
  Private Function CalcChecksum(ByVal pbBytes() As Byte) As Integer
    Dim lbChar As Byte
    Dim liLoop As Integer

    lbChar = 0
    For liLoop = 0 To pbBytes.GetUpperBound(0) - 1
      lbChar = lbChar Xor pbBytes(liLoop)
    Next liLoop

    Return Convert.ToInt32(lbChar)
  End Function
#End Region

End Class
