Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages
Imports Xunit

''' <summary>
''' Connections (005 + 015): a SocketConnection client and a SocketConnectionSvr listener on
''' 127.0.0.1 with the plain-socket framing, heartbeats, disconnects and the connection log.
''' </summary>
Public Class ConnectionsTests
    Implements IDisposable

    ''' <summary>One side of a link and what it saw.</summary>
    Private Class Side
        ''' <summary>
        ''' Set by Attach; tests reach the live link through this field.
        ''' </summary>
        Public Connection As Connection
        ''' <summary>
        ''' Concurrent queue because the Message event may be raised off the test thread while the
        ''' test polls it through WaitFor.
        ''' </summary>
        Public ReadOnly Received As New ConcurrentQueue(Of Message)
        ''' <summary>
        ''' Incremented with Interlocked in the Disconnected handler; tests compare it to 0 or 1 to
        ''' catch missing or duplicate disconnect reports.
        ''' </summary>
        Public Disconnects As Integer
        ''' <summary>
        ''' Written by both the Disconnected and ConnectFailed handlers, so it holds whichever
        ''' reason came last.
        ''' </summary>
        Public DisconnectReason As String
        ''' <summary>
        ''' Set True on the first Connected event and never reset, so it records that the link came
        ''' up at least once.
        ''' </summary>
        Public Connected As Boolean

        Public Sub Attach(ByVal poConnection As Connection)
            Connection = poConnection
            ' Every message is queued, including any raised ones that are not ConnectionSettings;
            ' SettingsReceived filters later.
            AddHandler poConnection.Message, Sub(c, m) Received.Enqueue(m)
            AddHandler poConnection.Connected, Sub(c) Connected = True
            AddHandler poConnection.Disconnected, Sub(c As Connection, r As String, ByRef retry As Boolean)
                                                      DisconnectReason = r
                                                      ' Clearing retry stops the link from reconnecting,
                                                      ' so a dropped link stays down and the disconnect
                                                      ' count stays exact.
                                                      retry = False
                                                      Interlocked.Increment(Disconnects)
                                                  End Sub
            ' A failed connect records its reason but is not counted in Disconnects and leaves
            ' retry as the link set it.
            AddHandler poConnection.ConnectFailed, Sub(c As Connection, r As String, ByRef retry As Boolean)
                                                       DisconnectReason = r
                                                   End Sub
        End Sub

        Public Function SettingsReceived() As List(Of MsgConnectionSettings)
            ' Takes a snapshot of the queue in arrival order, so repeated calls inside a WaitFor
            ' poll see newly received messages.
            Return Received.OfType(Of MsgConnectionSettings).ToList
        End Function
    End Class

    ''' <summary>
    ''' Everything a test creates is registered here so Dispose can tear it down even when an
    ''' assertion fails midway.
    ''' </summary>
    Private ReadOnly moDisposables As New List(Of IDisposable)
    Private msDir As String

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Reversed so connections added after their listener are disposed before it.
        For Each loItem In Enumerable.Reverse(moDisposables)
            Try
                ' Errors are swallowed so one failing Dispose does not stop the rest or the
                ' directory cleanup.
                loItem.Dispose()
            Catch
            End Try
        Next
        ' The logging switch is shared state; resetting it keeps a logging test from turning on
        ' file logs in later tests.
        ConnectionLogging.FileLoggingEnabled = False
        ' Only the log test sets msDir; the recursive delete removes the zipped log it leaves
        ' behind.
        If msDir IsNot Nothing Then Directory.Delete(msDir, True)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick an unused loopback port; the listener is stopped at once so the
        ' test can bind that port itself.
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim liPort As Integer = CType(loListener.LocalEndpoint, IPEndPoint).Port
        loListener.Stop()
        Return liPort
    End Function

    Private Shared Function WaitFor(ByVal poCheck As Func(Of Boolean), Optional ByVal piMilliseconds As Integer = 10000) As Boolean
        Dim ldEnd As Date = Date.UtcNow.AddMilliseconds(piMilliseconds)
        ' The check runs before the deadline test, so it is evaluated at least once even with a
        ' zero timeout.
        Do Until poCheck()
            ' Returns False instead of throwing so callers can assert with their own message.
            If Date.UtcNow > ldEnd Then Return False
            ' Polls every 20 ms; the default 10000 ms limit gives about 500 checks.
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Shared Function Settings(ByVal psServerName As String) As MsgConnectionSettings
        ' Only ServerName varies, so tests identify messages and their order by it.
        Return New MsgConnectionSettings With {.ServerName = psServerName, .ProcessID = "42", .Application = Application.Unknown}
    End Function

    ''' <summary>
    ''' Starts a SocketConnectionSvr on 127.0.0.1 and connects a SocketConnection client to it;
    ''' returns once both ends are connected.
    ''' </summary>
    Private Function StartLink(ByVal poServer As Side, ByVal poClient As Side, Optional ByVal poExtra As Hashtable = Nothing) As ConnectionSvr
        Dim liPort As Integer = FreePort()
        ' Timer 1000 and MaxPendingHeartbeats 2 are given to both ends, so each side heartbeats on
        ' the same one-second tick.
        Dim loSvr As ConnectionSvr = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"Type", "SocketConnectionSvr"}, {"HostAddress", "127.0.0.1:" & liPort}, {"Timer", "1000"}, {"MaxPendingHeartbeats", "2"}}))
        moDisposables.Add(loSvr)
        ' Runs once per accepted socket; the server side is registered for disposal, attached to
        ' poServer, and opened for messages before anything arrives.
        AddHandler loSvr.Connection, Sub(s, c)
                                         moDisposables.Add(c)
                                         poServer.Attach(c)
                                         c.ReadyForMessages = True
                                     End Sub
        Assert.True(loSvr.StartListening())
        Assert.True(loSvr.IsListening)

        Dim loConfig As New Hashtable From {{"Type", "SocketConnection"}, {"HostAddress", "127.0.0.1:" & liPort}, {"Timer", "1000"}, {"MaxPendingHeartbeats", "2"}}
        ' Extra entries are added to the client configuration or replace its defaults, which is
        ' how the log test adds its logging keys.
        If poExtra IsNot Nothing Then
            For Each loEntry As DictionaryEntry In poExtra
                loConfig(loEntry.Key) = loEntry.Value
            Next
        End If
        Dim loClient As Connection = Connection.CreateConnection(loConfig)
        Assert.IsType(Of SocketConnection)(loClient)
        moDisposables.Add(loClient)
        poClient.Attach(loClient)
        ' Set before Connect so no message arriving on the new link is held back.
        loClient.ReadyForMessages = True
        loClient.Connect()
        ' Both flags are needed: the client's Connected event alone does not prove the listener
        ' has accepted and attached its side.
        Assert.True(WaitFor(Function() poClient.Connected AndAlso poServer.Connected), "link did not come up")
        Return loSvr
    End Function

    <Fact>
    Public Sub ClientAndListenerExchangeMessagesBothWays()
        Dim loServer As New Side, loClient As New Side
        StartLink(loServer, loClient)

        ' An ArrayList sends several messages in one call; the server must still raise them one by
        ' one in list order.
        Assert.True(loClient.Connection.SendMessage(New ArrayList From {Settings("client-1"), Settings("client-2")}))
        Assert.True(loClient.Connection.SendMessage(Settings("client-3")))
        ' Waits for exactly three, so an extra or duplicated settings message would time out the
        ' wait.
        Assert.True(WaitFor(Function() loServer.SettingsReceived.Count = 3))
        Assert.Equal({"client-1", "client-2", "client-3"}, loServer.SettingsReceived.Select(Function(m) m.ServerName).ToArray)
        ' SendMessage stamps the sender's SessionID on a ConnectionSettings sent on its own; it
        ' becomes the peer's RemoteSessionID.
        Assert.Equal(loClient.Connection.SessionID, loServer.Connection.RemoteSessionID)
        ' RemoteServerName follows the latest settings received, so after client-1 to client-3 it
        ' is client-3.
        Assert.Equal("client-3", loServer.Connection.RemoteServerName)

        Assert.True(loServer.Connection.SendMessage(Settings("server")))
        Assert.True(WaitFor(Function() loClient.SettingsReceived.Count = 1))
        Assert.Equal("server", loClient.Connection.RemoteServerName)
        Assert.Equal(loServer.Connection.SessionID, loClient.Connection.RemoteSessionID)
    End Sub

    <Fact>
    Public Sub ListenerGivenAHostBindsThatAddressOnly()
        Dim loServer As New Side, loClient As New Side
        StartLink(loServer, loClient)
        ' HostAddress has the form host:port, so element 1 of the split is the port number.
        Dim liPort As Integer = CInt(Split(loClient.Connection.HostAddress, ":")(1))
        ' 127.0.0.2 is loopback too, but the listener is bound to 127.0.0.1 only.
        Using loOther As New TcpClient
            ' The connect is refused with a SocketException because no listener is bound to that
            ' address and port.
            Assert.ThrowsAny(Of SocketException)(Sub() loOther.Connect(IPAddress.Parse("127.0.0.2"), liPort))
        End Using
    End Sub

    <Fact>
    Public Sub ServerSettingReadByPositionIsTheOneEnumeratedThere()
        ' Only HostAddress is given; the enumeration also includes whatever the configuration
        ' fills in for the keys left out.
        Dim loConfig As New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"HostAddress", "127.0.0.1:1"}})
        Dim liIndex As Integer = 0
        ' Each enumerated value must equal the value read by integer index at the same position,
        ' pinning enumeration order to index order.
        For Each lsValue As String In loConfig
            Assert.Equal(lsValue, loConfig(liIndex))
            liIndex += 1
        Next
    End Sub

    <Fact>
    Public Sub HeartbeatsKeepAnIdleLinkUp()
        Dim loServer As New Side, loClient As New Side
        StartLink(loServer, loClient)
        ' Timer 1000 and MaxPendingHeartbeats 2: silence past 3 s would drop the link.
        Thread.Sleep(6000)
        Assert.Equal(0, loClient.Disconnects)
        Assert.Equal(0, loServer.Disconnects)
        Assert.True(loClient.Connection.IsConnected)
        Assert.True(loServer.Connection.IsConnected)
        ' Heartbeats are consumed by the link and never raised as messages.
        Assert.Empty(loClient.Received)
    End Sub

    <Fact>
    Public Sub SilentPeerIsDisconnectedAfterMaxPendingHeartbeats()
        Dim loServer As New Side, loClient As New Side
        StartLink(loServer, loClient)
        ' The server claims to send its heartbeats but sends nothing.
        AddHandler loServer.Connection.HeartbeatSendNeeded, Sub(c As Connection, m As Message, ByRef handled As Boolean) handled = True
        Dim ldStart As Date = Date.UtcNow
        ' The 8 s wait is longer than the 6 s upper bound below, so a late drop fails on the range
        ' check rather than on the wait.
        Assert.True(WaitFor(Function() loClient.Disconnects > 0, 8000))
        ' More than MaxPendingHeartbeats x Timer (2 s) of silence, counted in whole timer ticks.
        Assert.InRange((Date.UtcNow - ldStart).TotalSeconds, 1.5, 6.0)
    End Sub

    <Fact>
    Public Sub ClosedServerMakesTheClientReportTheDisconnect()
        Dim loServer As New Side, loClient As New Side
        Dim loSvr As ConnectionSvr = StartLink(loServer, loClient)
        ' Stopping the listener first means nothing can accept a new connection after the server
        ' side is disposed.
        loSvr.StopListening()
        loServer.Connection.Dispose()
        ' Waiting for exactly 1 also catches a disconnect reported twice for the same close.
        Assert.True(WaitFor(Function() loClient.Disconnects = 1, 5000))
        Assert.False(loClient.Connection.IsConnected)
        Assert.False(String.IsNullOrEmpty(loClient.DisconnectReason))
    End Sub

    <Fact>
    Public Sub ConnectionLogWrittenDuringTheExchangeReadsBack()
        ' A unique temp directory per run keeps log files from earlier runs out of the GetFiles
        ' match below.
        msDir = Path.Combine(Path.GetTempPath(), "t4connlog_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(msDir)
        ' Set before the link starts so the connection opens its log file while connecting.
        ConnectionLogging.FileLoggingEnabled = True
        Dim loServer As New Side, loClient As New Side
        ' These keys go only to the client, so only the client writes a log.
        StartLink(loServer, loClient, New Hashtable From {{"Log", "True"}, {"LogPath", msDir}, {"LogMisc", "True"}})

        Dim loOut1 As MsgConnectionSettings = Settings("out-1")
        loClient.Connection.SendMessage(loOut1)
        loClient.Connection.SendMessage(Settings("out-2"))
        loClient.Connection.SendMessage(New MsgLogin With {.Firm = "STANDIN", .Username = "trader", .Password = "trade123"})
        ' Waiting for the login as well as both settings makes sure all three sends went out
        ' before the client is renamed and disposed.
        Assert.True(WaitFor(Function() loServer.SettingsReceived.Count = 2 AndAlso loServer.Received.OfType(Of MsgLogin).Any))
        ' The password reaches the peer intact; only the logged copy is masked, as checked further
        ' down.
        Assert.Equal("trade123", loServer.Received.OfType(Of MsgLogin).Single.Password)
        loServer.Connection.SendMessage(Settings("in-1"))
        Assert.True(WaitFor(Function() loClient.SettingsReceived.Count = 1))
        ' Read before disposal; the session ID is part of the log file name and of the header
        ' record.
        Dim lsSessionID As String = loClient.Connection.SessionID
        ' Renaming the connection renames its open log file.
        loClient.Connection.Name = "Renamed"
        ' Disposing the connection closes its log, which zips the file.
        loClient.Connection.Dispose()

        ' The name is built from the new connection name, the role, a wildcard part, then the
        ' session ID, with the zipped log extension.
        Dim lsFiles() As String = Directory.GetFiles(msDir, "Renamed_Client_*_" & lsSessionID & ".T4ConnectionLog.t4zip")
        Assert.Single(lsFiles)
        Dim loRecords As List(Of ConnectionLogRecord) = ConnectionLogRecord.ReadFile(lsFiles(0))

        ' The first record is a header carrying the session ID; later records carry the traffic.
        Assert.True(loRecords(0).IsHeader)
        Assert.Equal(lsSessionID, loRecords(0).SessionID)
        ' Only settings records are picked out, so the login, identity and rename records do not
        ' disturb the send and receive order.
        Dim loSettings = loRecords.Where(Function(r) r.MessageType = CShort(MessageType.ConnectionSettings)).ToList
        ' The client sent two settings and then received one, so the logged directions read Send,
        ' Send, Receive.
        Assert.Equal({LogMessageType.Send, LogMessageType.Send, LogMessageType.Receive}, loSettings.Select(Function(r) r.Type).ToArray)
        Assert.Equal({"out-1", "out-2", "in-1"}, loSettings.Select(Function(r) CType(r.GetMessage(), MsgConnectionSettings).ServerName).ToArray)
        ' The logged data must be the message's own bytes, not a re-encoding of it.
        Assert.Equal(loOut1.Bytes, loSettings(0).Data)
        ' The login goes into the log with its password hidden, as its own GetScrubbedBytes does.
        Dim loLogged As MsgLogin = CType(loRecords.Single(Function(r) r.MessageType = CShort(MessageType.Login)).GetMessage(), MsgLogin)
        Assert.Equal("***", loLogged.Password)
        Assert.Equal("trader", loLogged.Username)
        ' The peer's settings are also logged as its identity.
        Dim loPeer As ConnectionLogRecord = loRecords.Single(Function(r) r.Type = LogMessageType.PeerIdentity)
        ' The identity record carries the peer's session ID and its ServerName, here in-1.
        Assert.Equal(loServer.Connection.SessionID, loPeer.RemoteSessionID)
        Assert.Equal("in-1", loPeer.PeerHostName)
        ' Last is used because more than one rename record may be written; the final one must
        ' carry the new name.
        Assert.Equal("Renamed", loRecords.Last(Function(r) r.Type = LogMessageType.Rename).Name)
        ' The header is skipped; every other record must carry a real timestamp.
        Assert.True(loRecords.Skip(1).All(Function(r) r.Time.Ticks > 0))
    End Sub

    ''' <summary>A plain-socket frame as SocketConnection writes it, with the parts a test may spoil.</summary>
    Private Shared Function Frame(ByVal plSequence As Long, ByVal poMessage As Message, Optional ByVal psMarker As String = "8=T4|", Optional ByVal piChecksumDelta As Integer = 0) As Byte()
        ' The body is the message's own encoded bytes; the frame adds a header and a trailing
        ' checksum around it.
        Dim lbBody() As Byte = poMessage.Bytes
        Dim liChecksum As Integer = 0
        ' The checksum is the XOR of every body byte except the last; a body of one or zero bytes
        ' gives 0.
        For i As Integer = 0 To lbBody.Length - 2
            liChecksum = liChecksum Xor lbBody(i)
        Next
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream)
        ' BinaryWriter writes little-endian: marker bytes, Int64 sequence, Int16 message type, the
        ' message version, Int32 body length, body, Int32 checksum.
        loWriter.Write(System.Text.Encoding.ASCII.GetBytes(psMarker))
        loWriter.Write(plSequence)
        loWriter.Write(CShort(poMessage.MessageType))
        loWriter.Write(poMessage.MessageVersion)
        loWriter.Write(lbBody.Length)
        loWriter.Write(lbBody)
        ' A delta of 1 changes the checksum so the frame fails the listener's check while every
        ' other field stays valid.
        loWriter.Write(liChecksum + piChecksumDelta)
        Return loStream.ToArray
    End Function

    ''' <summary>
    ''' Frames written straight to a listener's socket: a frame with the expected sequence is
    ''' raised, a repeated (old) sequence is dropped without a disconnect, and a wrong marker, a
    ''' wrong checksum or a sequence gap drops the link.
    ''' </summary>
    <Theory>
    <InlineData("ok", False)>
    <InlineData("old", False)>
    <InlineData("marker", True)>
    <InlineData("checksum", True)>
    <InlineData("gap", True)>
    Public Sub ListenerChecksEachFrame(ByVal psCase As String, ByVal pbDisconnects As Boolean)
        Dim loServer As New Side
        Dim liPort As Integer = FreePort()
        ' No Timer or heartbeat settings are given, so the listener uses its defaults.
        Dim loSvr As ConnectionSvr = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"Type", "SocketConnectionSvr"}, {"HostAddress", "127.0.0.1:" & liPort}}))
        moDisposables.Add(loSvr)
        AddHandler loSvr.Connection, Sub(s, c)
                                         moDisposables.Add(c)
                                         loServer.Attach(c)
                                         c.ReadyForMessages = True
                                     End Sub
        Assert.True(loSvr.StartListening())

        Using loClient As New TcpClient
            ' A bare TcpClient stands in for the client so the test controls every byte on the
            ' wire.
            loClient.Connect(IPAddress.Loopback, liPort)
            Assert.True(WaitFor(Function() loServer.Connected))
            Dim loStream As NetworkStream = loClient.GetStream()
            Dim lbFrames As New List(Of Byte)
            Select Case psCase
                ' Sequence 0 is the first one a fresh listener accepts.
                Case "ok" : lbFrames.AddRange(Frame(0, Settings("first")))
                ' Both frames use sequence 0: first is raised, and again is dropped as a repeat of
                ' a sequence already seen.
                Case "old" : lbFrames.AddRange(Frame(0, Settings("first"))) : lbFrames.AddRange(Frame(0, Settings("again")))
                Case "marker" : lbFrames.AddRange(Frame(0, Settings("first"), psMarker:="8=T5|"))
                Case "checksum" : lbFrames.AddRange(Frame(0, Settings("first"), piChecksumDelta:=1))
                ' Sequence 1 arrives where 0 is expected, so the gap drops the link.
                Case "gap" : lbFrames.AddRange(Frame(1, Settings("first")))
            End Select
            ' A last good frame shows whether the link still reads after the frames under test.
            lbFrames.AddRange(Frame(If(psCase = "ok" OrElse psCase = "old", 1, 0), Settings("last")))
            ' All frames go out in one write, so the listener must split them from a single stream
            ' read.
            loStream.Write(lbFrames.ToArray, 0, lbFrames.Count)

            If pbDisconnects Then
                Assert.True(WaitFor(Function() loServer.Disconnects = 1, 5000))
                ' Empty shows the listener stopped reading at the bad frame, since the valid last
                ' frame was never raised.
                Assert.Empty(loServer.SettingsReceived)
            Else
                Assert.True(WaitFor(Function() loServer.SettingsReceived.Count = 2, 5000))
                ' For old this is first then last, with again missing from between them.
                Assert.Equal({"first", "last"}, loServer.SettingsReceived.Select(Function(m) m.ServerName).ToArray)
                Assert.Equal(0, loServer.Disconnects)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sends poMessage over a client link of type psType to a raw listener that echoes every
    ''' frame unchanged; returns the raw frame the listener saw and the message the link read back.
    ''' </summary>
    Private Function EchoThroughRawListener(ByVal psType As String, ByVal poMessage As Message, ByRef pbFrame As Byte()) As Message
        Dim loServer As New Side, loClient As New Side
        Dim liPort As Integer = FreePort()
        ' The raw listener does not parse frames; each read is raised as raw data, which the echo
        ' handler below sends back unchanged.
        Dim loSvr As ConnectionSvr = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"Type", "SocketConnectionRawSvr"}, {"HostAddress", "127.0.0.1:" & liPort}}))
        moDisposables.Add(loSvr)
        AddHandler loSvr.Connection, Sub(s, c)
                                         moDisposables.Add(c)
                                         loServer.Attach(c)
                                         ' Added after Attach, so each incoming chunk is both
                                         ' recorded and echoed.
                                         AddHandler c.Message, Sub(conn, m) conn.SendMessage(m)
                                         c.ReadyForMessages = True
                                     End Sub
        Assert.True(loSvr.StartListening())
        ' Only the link type and address are set; the link's other settings are its defaults plus
        ' this heartbeat setting.
        Dim loConnection As Connection = Connection.CreateConnection(New Hashtable From {{"Type", psType}, {"HostAddress", "127.0.0.1:" & liPort}, {"MaxPendingHeartbeats", "0"}})
        moDisposables.Add(loConnection)
        loClient.Attach(loConnection)
        loConnection.ReadyForMessages = True
        loConnection.Connect()
        Assert.True(WaitFor(Function() loClient.Connected AndAlso loServer.Connected))

        Assert.True(loConnection.SendMessage(poMessage))
        ' Waits for exactly one message read back; Single below then fails if a second one arrives
        ' late.
        Assert.True(WaitFor(Function() loClient.Received.Count = 1, 5000))
        Assert.Equal(0, loClient.Disconnects)
        ' The first raw chunk is taken as the whole frame the link wrote.
        pbFrame = loServer.Received.OfType(Of MsgRawData).First.Data
        Return loClient.Received.Single
    End Function

    ''' <summary>
    ''' The exchange links read back what they write: a FIX frame arrives as the same FIX message
    ''' with the same fields, an ETI frame as the message of its template.
    ''' </summary>
    <Fact>
    Public Sub FIXLinkReadsTheFramesItWrites()
        Dim lbFrame() As Byte = Nothing
        Dim loLogin As MsgFIXLogin = Assert.IsType(Of MsgFIXLogin)(EchoThroughRawListener("FIXSocketConnection", New MsgFIXLogin With {.Username = "trader", .HeartBtInt = "30"}, lbFrame))
        ' A FIX frame opens with the BeginString field, the SOH separator and then the BodyLength
        ' tag.
        Assert.StartsWith("8=FIX.4.2" & ChrW(1) & "9=", System.Text.Encoding.ASCII.GetString(lbFrame))
        Assert.Equal("trader", loLogin.Username)
        ' Fields are compared after the round trip, so writing and reading must use the same tags.
        Assert.Equal("30", loLogin.HeartBtInt)
    End Sub

    <Fact>
    Public Sub ETILinkReadsTheFramesItWrites()
        Dim lbFrame() As Byte = Nothing
        Assert.IsType(Of MsgEurexETIHeartbeat)(EchoThroughRawListener("EurexETISocketConnection", New MsgEurexETIHeartbeat, lbFrame))
        ' Version 1 header: UInt32 length including the 8 header bytes, UInt16 template 10011.
        Assert.Equal(lbFrame.Length, BitConverter.ToInt32(lbFrame, 0))
        Assert.Equal(10011, BitConverter.ToUInt16(lbFrame, 4))
    End Sub

    ''' <summary>
    ''' NtKN text: a value ending in an escaped backslash closes at its own quote, and leading
    ''' spaces and escapes come through as sent.
    ''' </summary>
    <Fact>
    Public Sub NtKNStringValuesKeepTheirEscapes()
        ' In this JSON text, a holds x followed by an escaped backslash, and b holds a space, an
        ' escaped backslash and the letter n.
        Dim loMsg As Xml.XmlNode = NtKNConnection2.GetMsgXML("{""a"":""x\\"",""b"":"" \\n""}").FirstChild
        ' Each field becomes a child node with a Value attribute; the expected values are x plus
        ' one backslash, and space, backslash, n as literal characters.
        Assert.Equal({"x\", " \n"}, loMsg.ChildNodes.Cast(Of Xml.XmlNode).Select(Function(n) n.Attributes("Value").Value).ToArray)
    End Sub

    ''' <summary>
    ''' The default link type is TLS: against a plain-socket listener its handshake fails, and the
    ''' client reports a failed connect (not a disconnect) and is never connected.
    ''' </summary>
    <Fact>
    Public Sub TLSClientReportsAFailedConnectAgainstAPlainListener()
        Dim liPort As Integer = FreePort()
        Dim loSvr As ConnectionSvr = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"Type", "SocketConnectionSvr"}, {"HostAddress", "127.0.0.1:" & liPort}}))
        moDisposables.Add(loSvr)
        ' No Side is attached here; the accepted socket is only registered for disposal.
        AddHandler loSvr.Connection, Sub(s, c)
                                         moDisposables.Add(c)
                                         c.ReadyForMessages = True
                                     End Sub
        Assert.True(loSvr.StartListening())

        ' No Type is given, so the factory picks its default; the assertion below pins that
        ' default to SSLConnection.
        Dim loConnection As Connection = Connection.CreateConnection(New Hashtable From {{"HostAddress", "localhost:" & liPort}})
        Assert.IsType(Of SSLConnection)(loConnection)
        moDisposables.Add(loConnection)
        Dim liFailed As Integer = 0
        Dim lsReason As String = Nothing
        AddHandler loConnection.ConnectFailed, Sub(c As Connection, r As String, ByRef retry As Boolean)
                                                   lsReason = r
                                                   ' Clearing retry stops further attempts, so the
                                                   ' count stays at the first failure.
                                                   retry = False
                                                   Interlocked.Increment(liFailed)
                                               End Sub
        loConnection.ReadyForMessages = True
        loConnection.Connect()
        Assert.True(WaitFor(Function() liFailed > 0, 10000))
        ' The connection never came up, even though the TCP connect itself reached the listener.
        Assert.False(loConnection.IsConnected)
        Assert.False(String.IsNullOrEmpty(lsReason))
    End Sub

    ''' <summary>
    ''' The web listeners answer each HTTP request themselves: the test listener with 200 OK, the
    ''' redirect listener with a permanent redirect to the same host and path over https.
    ''' </summary>
    <Theory>
    <InlineData("WebTestConnectionSvr", "HTTP/1.0 200 OK", Nothing)>
    <InlineData("WebRedirectConnectionSvr", "HTTP/1.0 301 Moved Permanently", "Location: https://example.test/login?x=1")>
    Public Sub WebListenerAnswersHTTP(ByVal psType As String, ByVal psStatus As String, ByVal psLocation As String)
        Dim liPort As Integer = FreePort()
        Dim loSvr As ConnectionSvr = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(New Hashtable From {{"Type", psType}, {"HostAddress", "127.0.0.1:" & liPort}}))
        moDisposables.Add(loSvr)
        Assert.True(loSvr.StartListening())
        Using loClient As New TcpClient
            loClient.Connect(IPAddress.Loopback, liPort)
            Dim loStream As NetworkStream = loClient.GetStream()
            ' The Host header carries port 8080, and the expected Location keeps the host, path
            ' and query but not the port.
            Dim lbRequest() As Byte = System.Text.Encoding.ASCII.GetBytes("GET /login?x=1 HTTP/1.1" & vbCrLf & "Host: example.test:8080" & vbCrLf & vbCrLf)
            loStream.Write(lbRequest, 0, lbRequest.Length)
            ' ReadToEnd returns only once the listener closes the socket, so the test also needs
            ' the listener to close after answering.
            Dim lsResponse As String = New StreamReader(loStream, System.Text.Encoding.ASCII).ReadToEnd()
            ' The request was HTTP/1.1, but the listener answers with an HTTP/1.0 status line.
            Assert.StartsWith(psStatus & vbCrLf, lsResponse)
            If psLocation IsNot Nothing Then Assert.Contains(psLocation & vbCrLf, lsResponse)
        End Using
    End Sub

End Class
