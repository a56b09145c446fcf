Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Messages
Imports Xunit

''' <summary>
''' 012 (DALLEDEX.APIPlus, the client API): the market rules the API and the front-end share.
''' </summary>
Public Class APIPlusTests

    <Fact>
    Public Sub GetExpiryDate_CodeFormGivesMonthCodeAndYear()
        Assert.Equal("Z24", MarketUtil.GetExpiryDate(20241220, ExpiryDisplayMode.Code))
        ' A month contract (day 00 or yyyymm) and a January expiry.
        Assert.Equal("F25", MarketUtil.GetExpiryDate(20250100, ExpiryDisplayMode.Code))
        Assert.Equal("M27", MarketUtil.GetExpiryDate(202706, ExpiryDisplayMode.Code))
        Assert.Equal("", MarketUtil.GetExpiryDate(0, ExpiryDisplayMode.Code))
    End Sub

    <Fact>
    Public Sub DepthSubscribeAtLeast_KeepsACurrentFeedThatAlreadyCarriesTrades()
        ' Trades asked for while subscribed to book and trades: nothing to change.
        Assert.Equal(DepthBuffer.Book_Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Trades, DepthBuffer.Book_Trades))
        ' Not subscribed: the requirement is what gets subscribed.
        Assert.Equal(DepthBuffer.Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Trades, DepthBuffer.None))
        ' A trades-only feed does not give a book.
        Assert.Equal(DepthBuffer.Book_Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, DepthBuffer.Trades))
        Assert.Equal(DepthLevels.All, MarketUtil.DepthSubscribeAtLeast(DepthLevels.Level1, DepthLevels.All))
    End Sub

    <Fact>
    Public Sub IsEMiniContract_ReadsTheDescriptionInEitherSpelling()
        Assert.True(MarketUtil.IsEMiniContract("E-mini S&P 500"))
        Assert.True(MarketUtil.IsEMiniContract("Emini Nasdaq"))
        Assert.False(MarketUtil.IsEMiniContract("Crude Oil"))
        Assert.False(MarketUtil.IsEMiniContract(Nothing))
    End Sub

    ''' <summary>
    ''' A contract's option settings go to the server as key/values: a Double saved under a culture with a
    ''' decimal comma reads back as the same number.
    ''' </summary>
    <Fact>
    Public Sub KeyValues_DoubleSavedUnderADecimalCommaCultureReadsBack()
        Dim loType As Type = GetType(Host).Assembly.GetType("DALLEDEX.APIPlus.KeyValues")
        Dim loSaved As Object = Activator.CreateInstance(loType)
        loType.GetMethod("AddOrUpdateValue").MakeGenericMethod(GetType(Double)).Invoke(loSaved, {"SlideIntervalPercentage", 0.0125})
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.AppendChild(loDoc.CreateElement("KeyValues"))
        Dim loCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            loType.GetMethod("SaveSettings").Invoke(loSaved, {loNode, False})
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
        Dim loLoaded As Object = Activator.CreateInstance(loType)
        loType.GetMethod("LoadSettings").Invoke(loLoaded, {loNode})
        Dim loArgs As Object() = {"SlideIntervalPercentage", 0.0}
        Assert.True(CBool(loType.GetMethods().Single(Function(m) m.Name = "TryGetValue" AndAlso m.GetParameters().Length = 2).MakeGenericMethod(GetType(Double)).Invoke(loLoaded, loArgs)))
        Assert.Equal(0.0125, CDbl(loArgs(1)))
    End Sub

    ''' <summary>A strategy's generated ID reads back into the same legs, details holding the separators included.</summary>
    <Fact>
    Public Sub MarketIDGenerator_GeneratedIDReadsBackLegForLeg()
        Dim oGen As New MarketIDGenerator(StrategyType.None, "CME_EqOp", "ES")
        oGen.Legs.Add(New MarketIDGenerator.Leg("CME_EqOp", "ES", 20270618, ContractType.Option, "C 5250", 1, "0.5", New Price(110.25D)))
        oGen.Legs.Add(New MarketIDGenerator.Leg("CME_Eq", "ES", 20270618, ContractType.Future, "OPT=1;PC=2:x|y", -2, "", Nothing))
        Assert.True(oGen.Generate())
        Assert.StartsWith("X", oGen.MarketID)

        Dim oRead As New MarketIDGenerator(oGen.MarketID)
        Assert.Equal("CME_EqOp", oRead.ExchangeID)
        Assert.Equal("ES", oRead.ContractID)
        Assert.Equal(2, oRead.Legs.Count)
        Assert.Equal(ContractType.Option, oRead.Legs(0).ContractType)
        Assert.Equal(20270618, oRead.Legs(0).ExpiryDate)
        Assert.Equal("C 5250", oRead.Legs(0).Details)
        Assert.Equal("0.5", oRead.Legs(0).LegDelta)
        Assert.Equal(110.25D, oRead.Legs(0).LegPrice.Value.Value)
        Assert.Equal("CME_Eq", oRead.Legs(1).ExchangeID)
        Assert.Equal("OPT=1;PC=2:x|y", oRead.Legs(1).Details)
        Assert.Equal(-2, oRead.Legs(1).LegVolume)
        Assert.False(oRead.Legs(1).LegPrice.HasValue)
        ' A strategy has no readable server form; no legs, no ID.
        Assert.Equal("", oRead.GetOldFormatID())
        Assert.False(New MarketIDGenerator(StrategyType.None, "CME_Eq", "ES").Generate())
    End Sub

    ''' <summary>One outright leg gives the server's readable ID; an ID of that form decodes to no legs.</summary>
    <Fact>
    Public Sub MarketIDGenerator_OutrightOldFormatIsTheServersReadableID()
        Dim oGen As New MarketIDGenerator(StrategyType.None, "CME_EqOp", "ES")
        oGen.Legs.Add(New MarketIDGenerator.Leg("CME_EqOp", "ES", 20270618, ContractType.Option, "C 5250", 1, "", Nothing))
        Assert.True(oGen.Generate())
        Assert.Equal("XCME_EqOp ES (M27) C 5250", New MarketIDGenerator(oGen.MarketID).GetOldFormatID())

        Dim oPlain As New MarketIDGenerator("XCME_Eq ES (M27)")
        Assert.Equal(0, oPlain.Legs.Count)
        Assert.Equal("", oPlain.GetOldFormatID())
    End Sub

    ''' <summary>The chart cache's newest exchange generation, which it sends the server, is the latest date, not the greatest month-first text.</summary>
    <Fact>
    Public Sub ChartDataCacheManager_MaxGenerationIsTheLatestOfTheExchanges()
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        Try
            Dim oCache As New ChartDataCacheManager(sFile, ChartDataCacheManager.CacheMode.Enabled)
            Dim oMsg As New MsgChartCacheGeneration With {.ExchangeGenerations = New List(Of MsgChartCacheGeneration.ExchangeGeneration)}
            oMsg.ExchangeGenerations.Add(New MsgChartCacheGeneration.ExchangeGeneration With {.ExchangeID = "CME_Eq", .Generation = #12/15/2025 08:00:00#})
            oMsg.ExchangeGenerations.Add(New MsgChartCacheGeneration.ExchangeGeneration With {.ExchangeID = "CME_Gr", .Generation = #1/10/2026 08:00:00#})
            oCache.PurgeExpiredCacheGenerations(oMsg)
            Assert.Equal(#1/10/2026 08:00:00#, oCache.RetrieveMaxCacheGeneration())
        Finally
            IO.File.Delete(sFile)
        End Try
    End Sub

    ''' <summary>A stored series whose first expiry holds no data still reads the series, profile and key values of the expiries after it.</summary>
    <Fact>
    Public Sub SeriesMessageInfo_AnEmptyExpiryLeavesTheOtherExpiriesSettings()
        Dim oInfo As New SeriesMessageInfo("S1", "STANDIN", MarketDataStorageType.User, "CME_EqOp", "ES", New List(Of MsgUserContractData.ExpiryItem) From {
            New MsgUserContractData.ExpiryItem With {.ExpiryDate = 20270618, .Data = ""},
            New MsgUserContractData.ExpiryItem With {.ExpiryDate = 20270917, .Data = "<ModelSeries Name=""Manual""><Profile Expiry=""20270917""><KeyValues Vol=""0.2""/></Profile></ModelSeries>"}})
        Assert.Equal("Manual", oInfo.Name)
        Assert.True(oInfo.HasProfileSettings)
        Assert.Equal("0.2", oInfo.KeyValueSettings.Attributes("Vol").Value)
    End Sub

    ''' <summary>The JSON server list (login/servers) read by ServerConfigurationClient into the API configuration.</summary>
    <Fact>
    Public Sub ServerConfigurationClient_LoadsTheJsonServerList()
        Dim oProbe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oProbe.Start()
        Dim iPort As Integer = CType(oProbe.LocalEndpoint, Net.IPEndPoint).Port
        oProbe.Stop()
        Using oListener As New Net.HttpListener
            oListener.Prefixes.Add($"http://127.0.0.1:{iPort}/")
            oListener.Start()
            Dim sAsked As String = Nothing
            Dim oServe = Task.Run(Sub()
                                      Dim oContext = oListener.GetContext()
                                      sAsked = oContext.Request.Url.PathAndQuery
                                      Dim bBody = Text.Encoding.UTF8.GetBytes(
                                          "{""URL"":""http://127.0.0.1/"",""UTCDate"":""2025 1 2""," &
                                          """Connections"":{""Main"":{""Type"":""SocketConnection"",""HostAddress"":""127.0.0.1:9001"",""Compress"":true}}," &
                                          """ChartDataConnections"":{""Chart"":[{""HostAddress"":""127.0.0.1:9002""},{""HostAddress"":""127.0.0.1:9003""}]}}")
                                      oContext.Response.OutputStream.Write(bBody, 0, bBody.Length)
                                      oContext.Response.Close()
                                  End Sub)
            Dim oConfig = DirectCast(Activator.CreateInstance(GetType(APIConfiguration), True), APIConfiguration)
            Dim oClient As New ServerConfigurationClient($"http://127.0.0.1:{iPort}/", "STANDIN", "APIPlusTests", CInt(APIServerType.Simulator), oConfig, Nothing)
            oClient.Request("trader")
            oServe.Wait()

            Assert.Equal($"/login/servers?firm=STANDIN&user=trader&app=APIPlusTests&sys={CInt(APIServerType.Simulator)}", sAsked)
            Assert.Equal("http://127.0.0.1/", oConfig.URL)
            Assert.Equal(1, oConfig.Connections.Count)
            Assert.Equal("Main", oConfig.Connections(0).Description)
            Assert.Equal("SocketConnection", oConfig.Connections(0)("Type"))
            Assert.Equal("127.0.0.1:9001", oConfig.Connections(0)("HostAddress"))
            Assert.Equal("True", oConfig.Connections(0)("Compress"))
            ' An array gives one server per item.
            Assert.Equal(2, oConfig.ChartDataConnections.Count)
            Assert.Equal("127.0.0.1:9003", oConfig.ChartDataConnections(1)("HostAddress"))
        End Using
    End Sub

    ''' <summary>A TLS peer's certificate: its CN is one of the host's names, not a longer name that starts with one, and the target's domain alone accepts nothing.</summary>
    <Fact>
    Public Sub HostConnectionReal_VerifyMatchesTheCertificatesWholeCN()
        Dim oType As Type = GetType(Host).Assembly.GetType("DALLEDEX.APIPlus.HostConnectionReal")
        Dim oConnection As Object = Runtime.Serialization.FormatterServices.GetUninitializedObject(oType)
        Dim oVerify As Reflection.MethodInfo = oType.GetMethod("moConnection_Verify", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim Verify = Function(sRemote As String) As Boolean
                         Dim aArgs As Object() = {sRemote, "live.hostauth.example", False}
                         oVerify.Invoke(oConnection, aArgs)
                         Return CBool(aArgs(2))
                     End Function
        Assert.True(Verify("CN=*.hostauth.example, O=Host Auth, C=US"))
        Assert.True(Verify("CN=live.hostauth.example"))
        Assert.False(Verify("CN=*.hostauth.example.other.test, O=Other"))
        Assert.False(Verify("CN=other.test, O=Other"))
    End Sub

#If APIPLUS_HOST Then
    ' The Host login tests against the stand-in trading server (APIPLUS_HOST is defined in
    ' VBTests.vbproj).

    ''' <summary>The stand-in trading server (stubs/TradingServer), its server list on BestInternetProvider's default address.</summary>
    Friend Shared Function StartStandInServer() As Object
        ' A front-end test session may hold the port.
        FrontEndSession.Shutdown()
        Dim sDir As String = IO.Path.GetDirectoryName(New Uri(GetType(APIPlusTests).Assembly.CodeBase).LocalPath)
        Do Until IO.Directory.Exists(IO.Path.Combine(sDir, "stubs", "TradingServer"))
            sDir = IO.Path.GetDirectoryName(sDir)
        Loop
        Dim oAssembly = Reflection.Assembly.LoadFrom(IO.Path.Combine(sDir, "stubs", "TradingServer", "bin", "Debug", "TradingServer.exe"))
        Dim oData = oAssembly.GetType("TradingServer.ServerData").GetMethod("Load", {GetType(String)}).Invoke(Nothing, {IO.Path.Combine(sDir, "stubs", "TradingServer", "TradingServerData.xml")})
        Dim oServer = Activator.CreateInstance(oAssembly.GetType("TradingServer.Server"), oData)
        oServer.Start(8088, 0)
        Return oServer
    End Function

    Private Shared Function WaitFor(poCheck As Func(Of Boolean), Optional piMilliseconds As Integer = 20000) As Boolean
        Dim dEnd As Date = Date.UtcNow.AddMilliseconds(piMilliseconds)
        Do Until poCheck()
            If Date.UtcNow > dEnd Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub Host_LogsIn_GetsTheServersData_SubscribesDepthAndTrades()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            Dim enFailure As LoginResult? = Nothing
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            AddHandler oHost.LoginFailure, Sub(r) enFailure = r
            Assert.True(WaitFor(Function() bLoggedIn OrElse enFailure.HasValue), "no login answer")
            Assert.True(bLoggedIn, "login failed: " & enFailure.ToString)

            ' The exchanges, contracts and accounts the server sent are in the host's lists.
            Assert.True(WaitFor(Function() oHost.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "contract ES missing")
            Assert.True(WaitFor(Function() oHost.MarketData.Exchanges("NYMEX") IsNot Nothing), "exchange NYMEX missing")
            Assert.True(WaitFor(Function() oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001") IsNot Nothing AndAlso oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001").Complete), "account SI-1001 not complete")
            ' The accounts come one after another: SI-1002 may follow SI-1001's snapshot.
            Assert.True(WaitFor(Function() oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001002") IsNot Nothing), "account SI-1002 missing")

            ' A depth subscription receives the book.
            Dim oLoader As MarketLoader = oHost.MarketData.GetMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", False)
            Assert.True(WaitFor(Function() oLoader.Complete AndAlso oLoader.Market IsNot Nothing), "market not loaded")
            Dim oMarket As Market = oLoader.Market
            ' The server's OrderTypes mask: the plain types it takes, no implied orders.
            Assert.True(oMarket.IsOrderTypeSupported(OrderType.Limit) AndAlso oMarket.IsOrderTypeSupported(OrderType.StopLimit) AndAlso oMarket.IsOrderTypeSupported(OrderType.MaxShow), "order types " & oMarket.OrderTypes)
            Assert.False(oMarket.IsOrderTypeSupported(OrderType.Implied))
            Assert.Equal("ES (M27)", oMarket.SymbolDisplay)
            Dim oDepth As MarketDepth = Nothing
            AddHandler oMarket.MarketDepthUpdate, Sub(m, d) oDepth = d
            oMarket.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All)
            Assert.True(WaitFor(Function() oDepth IsNot Nothing AndAlso oDepth.Bids.Count > 0 AndAlso oDepth.Offers.Count > 0), "no book")

            ' A bid below the market works; revised to the offer it fills and the account is long one.
            Dim oAccount As Account = oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
            Dim oOrder As Order = Nothing
            Dim bFilled As Boolean = False
            AddHandler oAccount.OrderAdded, Sub(a, p, orders)
                                                For Each o As Order In orders
                                                    oOrder = o
                                                Next
                                            End Sub
            AddHandler oAccount.OrderFill, Sub(a, p, o, t) bFilled = True
            Dim oBid As Price = oDepth.Bids.GetByIndex(0).Price.Value
            Dim oOffer As Price = oDepth.Offers.GetByIndex(0).Price.Value
            Dim oSubmit As OrderSubmit = oHost.AccountData.OrderSubmit(OrderSource.Unknown)
            oSubmit.Add(oAccount, oMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, oBid.AddIncrements(oMarket, -8))
            ' A normal limit order is one the market takes (as an order ticket checks before sending).
            Assert.True(oSubmit.IsValid(), "order not valid: " & oSubmit(0).ValidationMessages.FirstMessageText)
            Assert.Equal(OrderSendResult.Success, oSubmit.Submit())
            Assert.True(WaitFor(Function() oOrder IsNot Nothing AndAlso oOrder.Status = OrderStatus.Working), "order not working")
            ' Revise-to-market turned on with offers in the book tells its listeners the market price is there, and
            ' gives no instant-trigger notice.
            Dim oToMarket As OrderReviseAction = oHost.AccountData.OrderRevise().Add(oOrder)
            Dim iToMarketNotices As Integer = 0
            Dim iTriggerNotices As Integer = 0
            AddHandler oToMarket.ReviseToMarketPriceChanged, Sub(a) Threading.Interlocked.Increment(iToMarketNotices)
            AddHandler oToMarket.InstantTriggerChanged, Sub(a) Threading.Interlocked.Increment(iTriggerNotices)
            oToMarket.ReviseToMarket = True
            Assert.True(iToMarketNotices > 0, "no revise-to-market notice")
            Assert.Equal(0, iTriggerNotices)
            Dim oRevise As OrderRevise = oHost.AccountData.OrderRevise()
            oRevise.Add(oOrder, 1, oOffer, Nothing, Nothing, oOrder.Activation, 0, 0)
            oRevise.Revise()
            Assert.True(WaitFor(Function() bFilled), "no fill")
            Assert.True(WaitFor(Function() oAccount.Positions(oMarket) IsNot Nothing AndAlso oAccount.Positions(oMarket).Net = 1), "position not long one")
            ' The order's fills at a price, merged twice into one aggregate (as overlapping lists may be), count once.
            Dim oFills As TradeAggregate = oOrder.Trades.AggregateList.Values(0)
            Dim oMerged As New TradeAggregate(oAccount, oMarket, oFills.Price, oOrder.BuySell, 0)
            oMerged.TryAdd(oFills)
            oMerged.TryAdd(oFills)
            Assert.Equal(1, oMerged.Volume)
            Assert.Equal(oFills.VolumeCurrentDay, oMerged.VolumeCurrentDay)

            ' A new position reads its average open price before any other figure.
            Dim oFresh As Position = CType(Activator.CreateInstance(GetType(PositionReal), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {oHost, oAccount, oMarket}, Nothing), Position)
            Assert.Equal(Price.Zero, oFresh.AverageOpenPrice.Value)
            ' A fill built locally has a trade ID of its own, as the order's fill aggregates key them by it.
            Dim oLocal As Trade = CType(GetType(TradeData).GetMethod("Add", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oOrder.Trades, {1, oOffer, 0, Date.Now, "L-1", Date.Now, "", "", Date.Today}), Trade)
            Assert.Equal($"{oOrder.UniqueID}_{oOrder.Trades.Trades.Count}_T", oLocal.TradeID)
            oOrder.Trades.Update()

            ' On an account that is not a test account, a calendar spread's position, implied from its legs, counts its day
            ' buys from them as it does its day sells.
            CType(GetType(AccountReal).GetField("moDetails", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oAccount), MsgAccountDetails).Mode = AccountMode.Clearing
            Dim oSpreadLoader As MarketLoader = oHost.MarketData.GetMarket("NYMEX", "CL", "XNYMEX CL (N27-Q27)", False)
            Assert.True(WaitFor(Function() oSpreadLoader.Complete AndAlso oSpreadLoader.Market IsNot Nothing), "spread not loaded")
            Dim oSpread As PositionReal = CType(Activator.CreateInstance(GetType(PositionReal), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {oHost, oAccount, oSpreadLoader.Market}, Nothing), PositionReal)
            GetType(PositionReal).GetMethod("ProcessPosition", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oSpread, {New MsgAccountPosition2 With {.DayBuys = 2, .DaySells = 2}})
            Assert.True(oSpread.IsImplied)
            Assert.Equal(0, oSpread.DayNet)

            ' The chart cache gives back the active market of a past trade date with the type of the data cached for it.
            Dim oES As Contract = oHost.MarketData.GetContract("CME_Eq", "ES")
            Dim dtPast As Date = oES.GetTradeDate().AddDays(-1)
            Dim sCacheFile As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
            Try
                Dim oCache As New ChartDataCacheManager(sCacheFile, ChartDataCacheManager.CacheMode.Enabled)
                oCache.CacheActiveMarketData({New ChartDataCacheManager.ActiveMarket(dtPast, oES, "XCME_Eq ES (M27)", -1)})
                oCache.CacheChartBatchData("CME_Eq", "ES", "", ChartDataType.Trade, Date.MinValue, Date.MinValue, New DALLEDEX.T4Chart.DateRange(dtPast, dtPast),
                                           {New MsgChartDataBatch.MarketData With {.MarketID = "XCME_Eq ES (M27)", .TradeDate = dtPast, .DataFormat = ChartDataFormat.Bin}}, Date.Now)
                Dim oActive As ChartDataCacheManager.ActiveMarket = oCache.RetrieveActiveMarketData(oES, ChartDataType.Trade, dtPast.AddDays(-7), dtPast).Single()
                Assert.Equal("XCME_Eq ES (M27)", oActive.MarketID)
                Assert.Equal(CInt(ChartDataType.Trade), oActive.DataType)
            Finally
                IO.File.Delete(sCacheFile)
            End Try
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The RTD server's market subscriber (RTDHost's MarketSubscriptionItem) with the buffer the Excel add-in asks
    ''' for: the market subscribes that buffer as its book and trades feed, and the depth that feed brings reaches
    ''' the subscriber (the add-in's prices stayed "--" until a later client got a snapshot).
    ''' </summary>
    <Fact>
    Public Sub Host_RTDMarketSubscription_GetsTheDepthOfTheFeedItsMarketSubscribes()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            Assert.True(WaitFor(Function() bLoggedIn AndAlso oHost.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no login")
            Dim oLoader As MarketLoader = oHost.MarketData.GetMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", False)
            Assert.True(WaitFor(Function() oLoader.Complete AndAlso oLoader.Market IsNot Nothing), "market not loaded")
            Dim oItem As New MarketSubscriptionItem(oLoader.Market, DepthBuffer.DefaultPricePreferenceChanged, DepthLevels.One)
            Dim oDepth As MarketDepth = Nothing
            AddHandler oItem.MarketDepthUpdate, Sub(m, d, bIdentChanged) oDepth = d
            oItem.DepthSubscribe()
            Assert.True(WaitFor(Function() oDepth IsNot Nothing AndAlso oDepth.Bids.Count > 0 AndAlso oDepth.Offers.Count > 0), "no depth update")
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' A book with implied trades (Top_BookImplied_Trades) is the plain book plus the contract's trade feed: the
    ''' market takes the trade feed, and keeps it when another listener of the market raises the book it needs.
    ''' </summary>
    <Fact>
    Public Sub Host_ImpliedTradesBufferTakesTheContractTradeFeed()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            Assert.True(WaitFor(Function() bLoggedIn AndAlso oHost.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no login")
            Dim oLoader As MarketLoader = oHost.MarketData.GetMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", False)
            Assert.True(WaitFor(Function() oLoader.Complete AndAlso oLoader.Market IsNot Nothing), "market not loaded")
            Dim oMarket As Market = oLoader.Market
            oMarket.DepthSubscribe(DepthBuffer.Top_BookImplied_Trades)
            Assert.Equal(DepthBuffer.Top_Book_Trades, oMarket.DepthBuffer)
            Assert.True(oMarket.TradeFeed, "no trade feed")
            AddHandler oMarket.MarketCheckSubscription, AddressOf NeedsTheWholeBook
            oMarket.DepthSubscribe(DepthBuffer.Top_BookImplied_Trades, DepthLevels.All)
            Assert.Equal(DepthBuffer.Book_Trades, oMarket.DepthBuffer)
            Assert.True(oMarket.TradeFeed, "trade feed dropped")
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    Private Shared Sub NeedsTheWholeBook(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, penDepthBuffer)
    End Sub

    ''' <summary>A stop-limit order that triggers and fills keeps its own limit price, not its stop's.</summary>
    <Fact>
    Public Sub Host_StopLimitOrderFills_KeepsItsLimitPrice()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            Assert.True(WaitFor(Function() bLoggedIn AndAlso oHost.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no login")
            Assert.True(WaitFor(Function() oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001") IsNot Nothing AndAlso oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001").Complete), "account not complete")
            Dim oAccount As Account = oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
            Dim oLoader As MarketLoader = oHost.MarketData.GetMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", False)
            Assert.True(WaitFor(Function() oLoader.Complete AndAlso oLoader.Market IsNot Nothing), "market not loaded")
            Dim oMarket As Market = oLoader.Market
            Dim oDepth As MarketDepth = Nothing
            AddHandler oMarket.MarketDepthUpdate, Sub(m, d) oDepth = d
            oMarket.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All)
            Assert.True(WaitFor(Function() oDepth IsNot Nothing AndAlso oDepth.Offers.Count > 0), "no book")

            ' A buy stop at the offer triggers at once and fills there, under its limit two ticks higher.
            Dim oOrder As Order = Nothing
            Dim bFilled As Boolean = False
            AddHandler oAccount.OrderAdded, Sub(a, p, orders)
                                                For Each o As Order In orders
                                                    oOrder = o
                                                Next
                                            End Sub
            AddHandler oAccount.OrderFill, Sub(a, p, o, t) bFilled = True
            Dim oStop As Price = oDepth.Offers.GetByIndex(0).Price.Value
            Dim oLimit As Price = oStop.AddIncrements(oMarket, 2)
            Dim oSubmit As OrderSubmit = oHost.AccountData.OrderSubmit(OrderSource.Unknown)
            oSubmit.Add(oAccount, oMarket, BuySell.Buy, PriceType.StopLimit, TimeType.Normal, 1, oLimit, oStop)
            Assert.Equal(OrderSendResult.Success, oSubmit.Submit())
            Assert.True(WaitFor(Function() bFilled), "no fill")
            Assert.Equal(PriceType.Limit, oOrder.PriceType)
            Assert.Equal(oLimit, oOrder.CurrentLimitPrice.Value)
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    ''' <summary>When the server goes away, an account's listeners get one more update as it goes incomplete.</summary>
    <Fact>
    Public Sub Host_ServerGone_AccountListenersHearOfTheDisconnect()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            Assert.True(WaitFor(Function() oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001") IsNot Nothing AndAlso oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001").Complete), "account not complete")
            Dim oAccount As Account = oHost.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
            Dim bDisconnected As Boolean = False
            Dim bHeard As Boolean = False
            AddHandler oHost.LoginFailure, Sub(r) bDisconnected = bDisconnected OrElse r = LoginResult.Disconnected
            AddHandler oAccount.AccountUpdate, Sub(a, p) bHeard = bHeard OrElse bDisconnected
            oServer.Dispose()
            Assert.True(WaitFor(Function() bDisconnected), "no disconnect")
            Assert.True(WaitFor(Function() bHeard), "no account update")
            Assert.False(oAccount.Complete)
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Host_TwoFactorReplySentBeforeLogin_CompletesTheLogin()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            Dim bAsked As Boolean = False
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "secure", "secure123")
            Dim oThisHost As Host = oHost
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            AddHandler oHost.TwoFactorAuthentication, Sub(poMsg)
                                                          bAsked = True
                                                          poMsg.AuthorizationToken = "246810"
                                                          poMsg.AuthorizationType = TwoFactorAuthorizationType.Email
                                                          poMsg.Unprepared()
                                                          oThisHost.SendMessage(poMsg, False)
                                                      End Sub
            Assert.True(WaitFor(Function() bLoggedIn), "no login")
            Assert.True(bAsked)
        Finally
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    ''' <summary>The replay command a client sends to start a recorded session's playback.</summary>
    Private Class MsgReplayCommand
        Inherits Message
        Public Sub New()
            MyBase.New(MessageType.ReplayCommand, MessageCategory.Misc)
        End Sub
    End Class

    ''' <summary>
    ''' A recorded session replayed: the client's replay command, sent before any login reply (which only the playback
    ''' brings), starts the playback, and the recorded login reply reaches the connection's listeners.
    ''' </summary>
    <Fact>
    Public Sub HostConnectionReplay_ReplayCommandBeforeTheLoginReply_PlaysTheRecording()
        Dim oServer = StartStandInServer()
        Dim oHost As Host = Nothing
        Dim oReplay As HostConnection = Nothing
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "t4replay_" & Guid.NewGuid().ToString("N"))
        Try
            Dim bLoggedIn As Boolean = False
            oHost = New Host(APIServerType.Simulator, "APIPlusTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            Assert.True(WaitFor(Function() bLoggedIn), "no login")

            ' A recording that holds the server's login reply.
            IO.Directory.CreateDirectory(sDir)
            Dim oReply As New MsgLoginResponse2 With {.Result = LoginResult.Success}
            Using oWriter As New IO.BinaryWriter(IO.File.Create(IO.Path.Combine(sDir, "session.T4ConnectionLog")))
                Dim oRecord As New DALLEDEX.Connections.ConnectionLogRecord With {.Time = Date.UtcNow, .Type = DALLEDEX.Connections.LogMessageType.Receive,
                    .MessageType = CShort(oReply.MessageType), .MessageVersion = oReply.MessageVersion, .Data = oReply.Bytes}
                oRecord.Write(oWriter)
            End Using

            oReplay = CType(Activator.CreateInstance(GetType(HostConnection).Assembly.GetType("DALLEDEX.APIPlus.HostConnectionReplay"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {oHost, DriverMode.Replay, sDir}, Nothing), HostConnection)
            Dim bConnected As Boolean = False
            Dim oPlayed As MsgLoginResponse2 = Nothing
            AddHandler oReplay.Connected, Sub(c) bConnected = True
            AddHandler oReplay.LoginMasterSuccess, Sub(c, m) oPlayed = m
            oReplay.Start()
            Assert.True(WaitFor(Function() bConnected), "replay not connected")
            oReplay.SendMessage(New MsgReplayCommand)
            Assert.True(WaitFor(Function() oPlayed IsNot Nothing), "the recorded login reply was not played")
            Assert.Equal(LoginResult.Success, oPlayed.Result)
        Finally
            If oReplay IsNot Nothing Then oReplay.Dispose()
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
            If IO.Directory.Exists(sDir) Then IO.Directory.Delete(sDir, True)
        End Try
    End Sub
#End If

End Class
