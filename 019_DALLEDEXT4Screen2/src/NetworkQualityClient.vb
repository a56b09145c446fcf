' Measures network quality by timing beacon messages from a remote monitor over an SSL connection
' and reporting a rolling average. Connect resets the client clock, the timing batch and the
' averager. Each beacon then compares the server's gap between beacons with the client's gap
' between receipts and feeds the difference to TheAverager. It also queues raw timestamps, which
' are sent back in batches of 100. Disconnect marks the drop as expected, so only unexpected drops
' raise Disconnected, and other connection outcomes are relayed as the class's own events.
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages

Public Class NetworkQualityClient

    Public Class TheAverager
        Private _total As Long = 0
        Private _count As Integer = 0
        Private _times As LinkedList(Of Long) = New LinkedList(Of Long)

        Public Sub Clear()
            _total = 0
            _count = 0
            _times.Clear()
        End Sub

        ''' <summary>
        ''' Returns Nothing until the first Add. The mean is taken as an absolute value, so a
        ''' negative average drift is reported as its magnitude.
        ''' </summary>
        Public Function Performance() As PerformanceData
            Dim data As PerformanceData = Nothing

            If _count <> 0 Then
                data = New PerformanceData With {.Average = CLng(Math.Abs(_total / _count))}
            End If

            Return data
        End Function

        ''' <summary>
        ''' Keeps a sliding window. Once the list reaches 100 entries, the oldest is subtracted and
        ''' dropped, so the list length and _count both settle at 99. For example, the 100th value
        ''' pushes out the 1st, and the average then covers values 2 to 100.
        ''' </summary>
        Public Sub Add(ByVal time As Long)
            _total += time
            _times.AddLast(time)
            If _times.Count >= 100 Then
                _total -= _times.First.Value
                _times.RemoveFirst()
            Else
                _count += 1
            End If
        End Sub
    End Class

    Public Class PerformanceData
        Public Property Average As Long
    End Class

    Public Event Connected as EventHandler
    Public Event Disconnected as EventHandler
    Public Event ConnectionFailed as EventHandler
    Public Event Message As EventHandler(of PerformanceData)

    Friend WithEvents Connection as Connection

    Private _averager as TheAverager = New TheAverager()
    Private _timingData As List(Of MsgNetworkMonitorTimingResponse.TimingData) = New List(Of MsgNetworkMonitorTimingResponse.TimingData)(100)
    Private _now as DateTime
    Private _expectingDisconnect As Boolean
    
    ''' <summary>
    ''' Picks one of two hosts at random, since Next(0,2) yields 0 or 1, then builds the SSL
    ''' connection through the connection factory from a settings table.
    ''' </summary>
    Public Sub New
        Dim nqsHost As String
        If ((New Random).Next(0,2) Mod 2 = 0) Then
            nqsHost = "nqs01.quality.example" 
        Else
            nqsHost = "nqs02.quality.example"
        End If
        Dim nqsPort As Integer = 443
        Dim config As Hashtable = New Hashtable
        config.Add("Type", "SSLConnection")
        config.Add("HostAddress", $"{nqsHost}:{nqsPort}")
        Connection = Connection.CreateConnection(config)
    End Sub
    
#Region "Control"
    Public Sub Connect()
        _now = DateTime.UtcNow
        _timingData.Clear()
        _averager.Clear()
        ' Messages are accepted only while this flag is set, and Disconnect clears it again.
        Connection.ReadyForMessages = True
        Connection.Connect
    End Sub
    
    Public Sub Disconnect
        If Connection.IsConnected Then
            Connection.SendMessage(New MsgDisconnecting)
            _expectingDisconnect = True
        End If
        Connection.ReadyForMessages = False
        Connection.Disconnect
    End Sub
#End Region

#Region "Connection Event Handlers"
    
    Private Sub OnMessage(poConnection As Connection, poMessage As Message) Handles Connection.Message
        If TypeOf poMessage Is MsgNetworkMonitorBeacon Then
            Dim beacon As MsgNetworkMonitorBeacon = poMessage
            Dim now As DateTime = DateTime.UtcNow
            ' Server interval minus client interval. For example, beacons stamped 1,000,000 ticks
            ' apart but received 1,200,000 ticks apart give -200,000.
            Dim time As Long = beacon.Now.Ticks - beacon.Last.Ticks - (now.Ticks - _now.Ticks)
            _averager.Add(time)
            Dim timeData As MsgNetworkMonitorTimingResponse.TimingData = New MsgNetworkMonitorTimingResponse.TimingData
            timeData.ServerLast = beacon.Last
            timeData.ServerNow = beacon.Now
            timeData.ClientLast = _now
            timeData.ClientNow = now
            _timingData.Add(timeData)
            ' Raw timestamps are sent back 100 at a time, and the list is emptied before the send
            ' so the next batch starts fresh.
            If _timingData.Count >= 100 Then
                Dim response As New MsgNetworkMonitorTimingResponse
                response.Data = _timingData.ToArray
                _timingData.Clear
                poConnection.SendMessage(response)
            End If
            ' This must come after the timing record, which needs the previous receipt time as
            ' ClientLast. The first beacon after Connect measures from the moment Connect was
            ' called.
            _now = now
            RaiseEvent Message(Me, _averager.Performance())
        End If
    End Sub
    
    Private Sub OnConnect(poConnection As Connection) Handles Connection.Connected
        _expectingDisconnect = False
        poConnection.SendMessage(New MsgConnecting())
        RaiseEvent Connected(Me, Nothing)
    End Sub
    
    Private Sub OnDisconnect(poConnection As Connection, psReason As String, ByRef pbRetry As Boolean) Handles Connection.Disconnected
        ' Drops started by Disconnect raise nothing. OnConnect clears the flag for the next
        ' session.
        If Not _expectingDisconnect
            RaiseEvent Disconnected(Me, Nothing)
        End If
    End Sub
    
    Sub OnConnectionFailed(poConnection as Connection, psReason As String, ByRef pbRetry As Boolean) Handles Connection.ConnectFailed
        RaiseEvent ConnectionFailed(Me, Nothing)
    End Sub 
#End Region
End Class
