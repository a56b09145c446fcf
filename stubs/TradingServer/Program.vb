' Stand-in trading server (stands in for the trading server these machines lack): a plain console
' program. Start: mono TradingServer.exe [--http PORT] [--tcp PORT] [--data FILE]; the defaults come
' from App.config: HttpPort 8088 (where 008's BestInternetProvider looks when the client sets no
' ServerListURL), TcpPort 18081, DataFile TradingServerData.xml beside the exe. With another HTTP
' port, set the client's appSettings ServerListURL to http://127.0.0.1:PORT. Saved user settings
' are kept in SettingsFolder (UserSettings beside the exe), one folder a user.

Public Module Program

    Public Function Main(args As String()) As Integer
        Dim oSettings = Configuration.ConfigurationManager.AppSettings
        Dim iHttpPort As Integer = CInt(If(oSettings("HttpPort"), "8088"))
        Dim iTcpPort As Integer = CInt(If(oSettings("TcpPort"), "18081"))
        Dim sDataFile As String = If(oSettings("DataFile"), "TradingServerData.xml")
        For i As Integer = 0 To args.Length - 2
            Select Case args(i).ToLowerInvariant
                Case "--http" : iHttpPort = CInt(args(i + 1))
                Case "--tcp" : iTcpPort = CInt(args(i + 1))
                Case "--data" : sDataFile = args(i + 1)
            End Select
        Next
        If Not Path.IsPathRooted(sDataFile) AndAlso Not File.Exists(sDataFile) Then
            sDataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sDataFile)
        End If

        Trace.Listeners.Add(New ConsoleTraceListener)
        Dim oServer As New Server(ServerData.Load(sDataFile)) With {
            .SettingsFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(oSettings("SettingsFolder"), "UserSettings"))}
        oServer.Start(iHttpPort, iTcpPort)
        Console.WriteLine("Stand-in trading server: server list " & oServer.BaseUrl & "/Servers/GetServers.aspx, trading 127.0.0.1:" & oServer.TcpPort & ". Ctrl+C stops it.")

        Dim oStop As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               oStop.Set()
                                           End Sub
        oStop.WaitOne()
        oServer.Stop()
        Return 0
    End Function

End Module
