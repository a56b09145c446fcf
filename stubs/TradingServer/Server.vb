' Stand-in trading server (stands in for the trading server these machines lack): the server
' itself. It listens on 127.0.0.1 only: the server list over HTTP, the trading connection through
' the project's own Connections (SocketConnectionSvr, "8=T4|" frames) carrying the project's own
' Messages. Every answer is computed from what the client sends and from the server's state.

Public Class Server
    Implements IDisposable

    Public ReadOnly Data As ServerData
    Public ReadOnly Books As New Dictionary(Of String, MarketBook)
    Public ReadOnly Accounts As New Dictionary(Of String, AccountState)
    ''' <summary>Saved user settings: user name → file name → XML.</summary>
    Public ReadOnly UserSettings As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>A folder that keeps the saved user settings between runs (one folder a user); Nothing keeps them in memory only.</summary>
    Public SettingsFolder As String
    ''' <summary>One lock for all of the server's state.</summary>
    Public ReadOnly SyncRoot As New Object
    ''' <summary>When the server started: its trade record (the chart data it answers) holds nothing before.</summary>
    Public ReadOnly Started As Date = Date.UtcNow

    Private moHttp As ServerListHttp
    Private WithEvents moListener As ConnectionSvr
    Private ReadOnly moSessions As New List(Of ClientSession)
    Private moTimer As Threading.Timer
    Private miOrderID As Integer
    Private miHttpPort As Integer
    Private miTcpPort As Integer

    Public Sub New(poData As ServerData)
        Data = poData
        Dim iSeed As Integer = 1
        For Each oMarket In poData.Markets.Values
            Books(oMarket.MarketID) = New MarketBook(oMarket, iSeed)
            iSeed += 1
        Next
        For Each oAccount In poData.Accounts.Values
            Accounts(oAccount.AccountID) = New AccountState(oAccount)
        Next
    End Sub

    Public ReadOnly Property TcpPort As Integer
        Get
            Return miTcpPort
        End Get
    End Property

    ''' <summary>The URL the client's server-list setting points at.</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Return "http://127.0.0.1:" & miHttpPort
        End Get
    End Property

    ''' <summary>Starts both listeners on 127.0.0.1; a port of 0 takes a free one.</summary>
    Public Sub Start(piHttpPort As Integer, piTcpPort As Integer)
        ' A port found free can be taken by another socket before the listener binds it: a free port is looked for
        ' again when that happens.
        For iTry As Integer = 1 To If(piTcpPort = 0, 5, 1)
            miTcpPort = If(piTcpPort = 0, FreePort(), piTcpPort)
            Dim oConfig As New Hashtable From {
                {"Type", "SocketConnectionSvr"},
                {"HostAddress", "127.0.0.1:" & miTcpPort},
                {"Timer", "30000"},
                {"MaxPendingHeartbeats", "3"}}
            moListener = ConnectionSvr.CreateConnectionSvr(New ConnectionSvrConfiguration.ConnectionServer(oConfig))
            If moListener.StartListening() Then Exit For
            moListener.Dispose()
            moListener = Nothing
        Next
        If moListener Is Nothing Then Throw New InvalidOperationException("Cannot listen on 127.0.0.1:" & miTcpPort)
        moHttp = New ServerListHttp(piHttpPort, miTcpPort, Data)
        moHttp.Start()
        miHttpPort = moHttp.Port
        If SettingsFolder IsNot Nothing AndAlso Directory.Exists(SettingsFolder) Then
            For Each sUserFolder In Directory.GetDirectories(SettingsFolder)
                For Each sFile In Directory.GetFiles(sUserFolder)
                    GetUserSettings(Path.GetFileName(sUserFolder))(Path.GetFileName(sFile)) = File.ReadAllText(sFile)
                Next
            Next
        End If
        moTimer = New Threading.Timer(AddressOf OnTick, Nothing, Data.TickMilliseconds, Data.TickMilliseconds)
        Trace.WriteLine("TradingServer listening: " & BaseUrl & "/Servers/GetServers.aspx, TCP 127.0.0.1:" & miTcpPort, "TradingServer")
    End Sub

    Private Shared Function FreePort() As Integer
        Dim oProbe As New TcpListener(IPAddress.Loopback, 0)
        oProbe.Start()
        Dim iPort As Integer = CType(oProbe.LocalEndpoint, IPEndPoint).Port
        oProbe.Stop()
        Return iPort
    End Function

    Private Sub moListener_Connection(poSvr As ConnectionSvr, poConnection As DALLEDEX.Connections.Connection) Handles moListener.Connection
        Dim oSession As New ClientSession(Me, poConnection)
        SyncLock SyncRoot
            moSessions.Add(oSession)
        End SyncLock
        poConnection.RespondToHeartbeats = True
        poConnection.ReadyForMessages = True
    End Sub

    ''' <summary>A user's saved settings by file name.</summary>
    Friend Function GetUserSettings(psUsername As String) As Dictionary(Of String, String)
        Dim oFiles As Dictionary(Of String, String) = Nothing
        If Not UserSettings.TryGetValue(psUsername, oFiles) Then
            oFiles = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            UserSettings(psUsername) = oFiles
        End If
        Return oFiles
    End Function

    Friend Sub SaveUserSettings(psUsername As String, psFilename As String, psSettings As String)
        Dim sName As String = Path.GetFileName(psFilename)
        GetUserSettings(psUsername)(sName) = psSettings
        If SettingsFolder IsNot Nothing Then
            Dim sFolder As String = Path.Combine(SettingsFolder, Path.GetFileName(psUsername))
            Directory.CreateDirectory(sFolder)
            File.WriteAllText(Path.Combine(sFolder, sName), psSettings)
        End If
    End Sub

    Friend Sub RemoveSession(poSession As ClientSession)
        SyncLock SyncRoot
            moSessions.Remove(poSession)
        End SyncLock
    End Sub

    Friend Function NextExchangeOrderID() As String
        miOrderID += 1
        Return "SI" & miOrderID.ToString("000000")
    End Function

    Friend Function Sessions() As List(Of ClientSession)
        Return moSessions.ToList
    End Function

    ''' <summary>Moves every market a step and sends what changed to the sessions that follow it.</summary>
    Private Sub OnTick(state As Object)
        Try
            SyncLock SyncRoot
                For Each oBook In Books.Values
                    Dim oTrades = oBook.Move()
                    PublishMarket(oBook, oTrades)
                Next
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine("TradingServer::OnTick Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Sends a market's new depth and trades to its subscribers, and the order updates, positions and
    ''' account updates its fills cause to the sessions of the accounts concerned. Called under SyncRoot.
    ''' </summary>
    Friend Sub PublishMarket(poBook As MarketBook, poTrades As List(Of BookTrade))
        For Each oSession In moSessions
            oSession.SendMarketUpdate(poBook, poTrades)
        Next
        For Each oGroup In poTrades.Where(Function(t) t.Order IsNot Nothing).GroupBy(Function(t) t.Order.AccountID)
            Dim oAccount = Accounts(oGroup.Key)
            For Each oTrade In oGroup
                oAccount.GetPosition(poBook.Market).ApplyFill(oTrade.Order.BuySell, oTrade.Price, oTrade.Volume)
                ClientSession.RecordHistory(oTrade.Order, If(oTrade.Order.Fills.TakeWhile(Function(f) f IsNot oTrade).Sum(Function(f) f.Volume) + oTrade.Volume = oTrade.Order.Volume, OrderChange.Filled, OrderChange.PartialFill), "", oTrade)
            Next
            Dim oOrders = oGroup.Select(Function(t) t.Order).Distinct.ToList
            For Each oSession In moSessions
                If oSession.FollowsAccount(oGroup.Key) Then oSession.SendFills(oAccount, poBook, oOrders, oGroup.ToList)
            Next
            ' A fill of an OCO order cancels the other orders submitted with it.
            For Each oOther In oOrders.Where(Function(o) o.OcoGroup IsNot Nothing).SelectMany(Function(o) o.OcoGroup).Where(Function(o) o.WorkingVolume > 0 AndAlso Not oOrders.Contains(o)).ToList
                oOther.Session.PullOrder(oAccount, oOther, OrderChange.Cancelled, "OCO: another order of the group filled")
            Next
            ' A fill of an Auto OCO entry sets its exits working.
            oOrders.ForEach(Sub(o) o.Session.FollowEntry(oAccount, o))
        Next
    End Sub

    Public Sub [Stop]()
        If moTimer IsNot Nothing Then moTimer.Dispose() : moTimer = Nothing
        If moListener IsNot Nothing Then moListener.StopListening() : moListener.Dispose() : moListener = Nothing
        For Each oSession In Sessions()
            oSession.Close()
        Next
        If moHttp IsNot Nothing Then moHttp.Dispose() : moHttp = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class
