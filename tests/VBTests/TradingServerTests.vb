Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Threading
Imports DALLEDEX
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages
Imports Xunit

''' <summary>
''' The stand-in trading server (stubs/TradingServer), started in-process on free loopback ports and
''' driven the way the client drives it: the server list over HTTP, then a SocketConnection client
''' carrying the project's messages. The server's assembly is loaded from its build output
''' (stubs/TradingServer/bin/Debug/TradingServer.exe); its data file is the one in stubs/TradingServer.
''' </summary>
Public Class TradingServerTests
    Implements IDisposable

    ''' <summary>
    ''' Market ID of the outright that Submit, Position and most tests trade; the tests match it
    ''' exactly against the MarketID fields the server sends back.
    ''' </summary>
    Private Const ES As String = "XCME_Eq ES (M27)"

    ''' <summary>
    ''' Loaded once in the constructor; every server type is reached from it by name, and its
    ''' members are called late-bound through Object.
    ''' </summary>
    Private ReadOnly moAssembly As Reflection.Assembly
    ''' <summary>
    ''' The data object of the server started in the constructor; the last two tests take markets
    ''' from it to build their own books without going through a connection.
    ''' </summary>
    Private ReadOnly moData As Object
    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own server
    ''' with fresh books, passwords and stored settings.
    ''' </summary>
    Private ReadOnly moServer As Object
    ''' <summary>
    ''' Every client that Connect makes, kept so Dispose can close each connection after the test.
    ''' </summary>
    Private ReadOnly moClients As New List(Of Client)

    ''' <summary>A client link and every message it received (multi-messages as they came).</summary>
    Private Class Client
        ''' <summary>
        ''' Set by Connect before any handler is attached or Connect is called.
        ''' </summary>
        Public Connection As DALLEDEX.Connections.Connection
        ''' <summary>
        ''' Filled by the connection's Message event while the test reads it. ConcurrentQueue allows
        ''' enumerating while items are added, and its enumerator works on a snapshot. Messages are
        ''' never removed, so later lookups still see earlier messages.
        ''' </summary>
        Public ReadOnly Received As New ConcurrentQueue(Of Message)
        ''' <summary>
        ''' Set only by the Connected event handler; Connect waits on it.
        ''' </summary>
        Public Connected As Boolean

        ''' <summary>
        ''' Polls every 20 ms until a received message of type T passes the check, and fails the
        ''' test once piMilliseconds (10 s by default) pass. The result is the earliest match in
        ''' arrival order, so calling it again with the same check returns the same message. Tests
        ''' that expect a second reply of one type count the messages, or exclude the first in the
        ''' check.
        ''' </summary>
        Public Function [Get](Of T As Message)(Optional poCheck As Func(Of T, Boolean) = Nothing, Optional piMilliseconds As Integer = 10000) As T
            Dim oFound As T = Nothing
            Assert.True(WaitFor(Function()
                                    ' The lambda writes the match into oFound, so the value found
                                    ' by the last successful poll is the one returned.
                                    oFound = Received.OfType(Of T).FirstOrDefault(Function(m) poCheck Is Nothing OrElse poCheck(m))
                                    Return oFound IsNot Nothing
                                End Function, piMilliseconds), "no " & GetType(T).Name & " arrived")
            Return oFound
        End Function

        ''' <summary>The order updates of one kind for one order, from every MsgOrderUpdateMultiD so far.</summary>
        Public Function Updates(Of T As MsgOrderUpdateBaseD)(psUniqueID As String) As List(Of T)
            ' Only updates carried directly in a MsgOrderUpdateMultiD count; updates inside a
            ' MsgAccountSnapshot are not seen here. The result is an empty list when nothing
            ' matches, which tests use to assert that no fill happened.
            Return Received.OfType(Of MsgOrderUpdateMultiD).SelectMany(Function(m) m.List.OfType(Of T)).Where(Function(u) u.UniqueID = psUniqueID).ToList
        End Function

        ''' <summary>
        ''' Same polling as Get, with a fixed 10 s timeout, over Updates. The first MsgOrderUpdateD
        ''' for an ID is the answer to its submission. Later changes such as DeleteSuccess or
        ''' Cancelled have to be picked out with a check on Change.
        ''' </summary>
        Public Function WaitUpdate(Of T As MsgOrderUpdateBaseD)(psUniqueID As String, Optional poCheck As Func(Of T, Boolean) = Nothing) As T
            Dim oFound As T = Nothing
            Assert.True(WaitFor(Function()
                                    oFound = Updates(Of T)(psUniqueID).FirstOrDefault(Function(u) poCheck Is Nothing OrElse poCheck(u))
                                    Return oFound IsNot Nothing
                                End Function), "no " & GetType(T).Name & " for " & psUniqueID)
            Return oFound
        End Function
    End Class

    ''' <summary>
    ''' Finds the repository, loads the server assembly and starts one server for the whole test.
    ''' </summary>
    Public Sub New()
        Dim sRoot As String = RepositoryRoot()
        ' LoadFrom needs the server project built in Debug first; if the file is missing, the
        ' constructor throws and every test fails.
        moAssembly = Reflection.Assembly.LoadFrom(Path.Combine(sRoot, "stubs", "TradingServer", "bin", "Debug", "TradingServer.exe"))
        ' The books stand still (one move an hour), so every price below follows from the orders alone.
        moServer = StartServer(3600000)
        ' Late-bound property read; the object is kept for the book tests.
        moData = moServer.Data
    End Sub

    ''' <summary>A server on free loopback ports over the data file, its books moving every piTickMilliseconds.</summary>
    Private Function StartServer(piTickMilliseconds As Integer, Optional psSettingsFolder As String = Nothing) As Object
        ' Calls the static Load(String) through reflection, with Nothing as the target, on the
        ' data file in the source tree.
        Dim oData = moAssembly.GetType("TradingServer.ServerData").GetMethod("Load", {GetType(String)}).Invoke(Nothing, {Path.Combine(RepositoryRoot(), "stubs", "TradingServer", "TradingServerData.xml")})
        ' Set on the data before the server is created from it. An hour keeps the books still in
        ' most tests; the moving-book test passes 50.
        oData.TickMilliseconds = piTickMilliseconds
        Dim oServer = Activator.CreateInstance(moAssembly.GetType("TradingServer.Server"), oData)
        ' Nothing for the constructor's server. The settings test gives a temporary folder so a
        ' later server can read what an earlier one saved.
        oServer.SettingsFolder = psSettingsFolder
        ' The zeros go with the free ports in the summary. Tests never assume a port; they read
        ' TcpPort and BaseUrl back after the start.
        oServer.Start(0, 0)
        Return oServer
    End Function

    ''' <summary>
    ''' Runs after each test. Each client's Dispose is wrapped so that one failure neither stops the
    ''' others from closing nor skips stopping the server. Servers a test starts itself are stopped
    ''' in that test's own Finally.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each oClient In moClients
            Try
                oClient.Connection.Dispose()
            Catch
            End Try
        Next
        moServer.Stop()
    End Sub

    Private Shared Function RepositoryRoot() As String
        ' CodeBase is a file URI, so it goes through Uri.LocalPath to become a path. The walk
        ' starts at the test assembly's folder and climbs until it finds stubs\TradingServer. If
        ' no ancestor has it, GetDirectoryName of the root returns Nothing and Path.Combine
        ' throws.
        Dim sDir As String = Path.GetDirectoryName(New Uri(GetType(TradingServerTests).Assembly.CodeBase).LocalPath)
        Do Until Directory.Exists(Path.Combine(sDir, "stubs", "TradingServer"))
            sDir = Path.GetDirectoryName(sDir)
        Loop
        Return sDir
    End Function

    ''' <summary>
    ''' Checks before sleeping, so a condition that already holds returns at once. It polls every 20
    ''' ms (about 500 polls for the 10 s default) and returns False rather than throwing, so callers
    ''' wrap it in Assert.True with their own message.
    ''' </summary>
    Private Shared Function WaitFor(poCheck As Func(Of Boolean), Optional piMilliseconds As Integer = 10000) As Boolean
        Dim dEnd As Date = Date.UtcNow.AddMilliseconds(piMilliseconds)
        Do Until poCheck()
            If Date.UtcNow > dEnd Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>The server list as the client fetches it at login.</summary>
    Private Function GetServerList() As Xml.XmlDocument
        ' WebClient is disposed by Using. DownloadString is a plain HTTP GET, and LoadXml throws
        ' if the body is not XML.
        Using oWeb As New WebClient
            Dim oDoc As New Xml.XmlDocument
            ' BaseUrl only exists once the server has started, so this can only run after the
            ' constructor.
            oDoc.LoadXml(oWeb.DownloadString(CStr(moServer.BaseUrl) & "/Servers/GetServers.aspx?firm=STANDIN&user=trader&app=Test&sys=0"))
            Return oDoc
        End Using
    End Function

    ''' <summary>Connects a client to the connection the server list names (or to the address given).</summary>
    Private Function Connect(Optional psHostAddress As String = Nothing) As Client
        If psHostAddress Is Nothing Then psHostAddress = CType(GetServerList().SelectSingleNode("/T4API/Connections/*"), Xml.XmlElement).GetAttribute("HostAddress")
        Dim oClient As New Client
        ' CreateConnection reads its settings from a Hashtable of strings, numbers included.
        oClient.Connection = DALLEDEX.Connections.Connection.CreateConnection(New Hashtable From {
            {"Type", "SocketConnection"}, {"HostAddress", psHostAddress}, {"Timer", "30000"}, {"MaxPendingHeartbeats", "3"}})
        ' Both handlers are attached before Connect, so neither the Connected event nor the first
        ' messages can be missed.
        AddHandler oClient.Connection.Message, Sub(c, m) oClient.Received.Enqueue(m)
        AddHandler oClient.Connection.Connected, Sub(c) oClient.Connected = True
        ' Registered before connecting, so Dispose still closes it if the connect assertion below
        ' fails.
        moClients.Add(oClient)
        oClient.Connection.ReadyForMessages = True
        oClient.Connection.Connect()
        ' Fails the test with "no connection" after 10 s.
        Assert.True(WaitFor(Function() oClient.Connected), "no connection")
        Return oClient
    End Function

    Private Function Login(psUser As String, psPassword As String) As Client
        Dim oClient = Connect()
        ' Does not wait for the answer, so the refusal and two-factor tests can see what comes
        ' instead. AutoAccountSubscribe brings the MsgUserAccounts and MsgAccountSnapshot that the
        ' first test reads. UserSettingsFile ".ZIP" brings the settings zip that the settings
        ' tests read.
        oClient.Connection.SendMessage(New MsgLogin With {.Firm = "STANDIN", .AppName = "Test", .Username = psUser, .Password = psPassword, .AutoAccountSubscribe = True, .UserSettingsFile = ".ZIP", .APISystem = APISystem.T4Plus})
        Return oClient
    End Function

    Private Function LoggedIn() As Client
        Dim oClient = Login("trader", "trade123")
        ' A later Get for MsgLoginResponse2 on this client returns this same response.
        Assert.Equal(LoginResult.Success, oClient.Get(Of MsgLoginResponse2)().Result)
        Return oClient
    End Function

    ''' <summary>
    ''' Returns the first depth for the market. Received is never cleared, so a second call on the
    ''' same client and market would return that same first depth, not a fresh one.
    ''' </summary>
    Private Shared Function Depth(poClient As Client, psMarketID As String) As MsgMarketDepthD
        ' As the client sends it: the buffer and levels, no Subscribe flag.
        poClient.Connection.SendMessage(New MsgMarketDepthSubscribe With {.ExchangeID = "CME_Eq", .ContractID = "ES", .MarketID = psMarketID, .DepthBuffer = DepthBuffer.Smart, .DepthLevels = DepthLevels.All})
        Return poClient.Get(Of MsgMarketDepthD)(Function(m) m.MarketID = psMarketID)
    End Function

    ''' <summary>
    ''' Sends one order per message and returns the ID unchanged. The default account is the
    ''' trader's first; the secure user logs in to 1003 alone, which is what the NOT-MINE rejection
    ''' relies on.
    ''' </summary>
    Private Shared Function Submit(poClient As Client, psUniqueID As String, penSide As BuySell, piVolume As Integer, penType As PriceType, Optional pdLimit As Decimal? = Nothing, Optional penTime As TimeType = TimeType.Day, Optional psAccountID As String = "00000000-0000-0000-0000-000000001001") As String
        Dim oMsg As New MsgOrderSubmission2 With {.AccountID = psAccountID, .ExchangeID = "CME_Eq", .MarketID = ES}
        oMsg.Orders.Add(New MsgOrderSubmission2.Order With {.UniqueID = psUniqueID, .BuySell = penSide, .Volume = piVolume, .PriceType = penType, .TimeType = penTime,
            .LimitPrice = If(pdLimit.HasValue, New Price(pdLimit.Value), CType(Nothing, Price?))})
        poClient.Connection.SendMessage(oMsg)
        Return psUniqueID
    End Function

    <Fact>
    Public Sub ClientLogsInSeesMarketsAndDepthAndTradesAgainstTheBook()
        ' Uses the server list the same way the client does at login.
        Dim oList = GetServerList()
        Assert.NotNull(oList.SelectSingleNode("/T4API/NewVersion[@MinVersion]"))
        Dim oMain = CType(oList.SelectSingleNode("/T4API/Connections/*"), Xml.XmlElement)
        Assert.Equal("SocketConnection", oMain.GetAttribute("Type"))
        ' The host address must carry the port the server actually bound, since Start was given 0.
        Assert.Equal("127.0.0.1:" & CStr(moServer.TcpPort), oMain.GetAttribute("HostAddress"))

        Dim oClient = Login("trader", "trade123")
        Dim oLogin = oClient.Get(Of MsgLoginResponse2)()
        Assert.Equal(LoginResult.Success, oLogin.Result)
        Assert.Equal("trader", oLogin.Username)
        Assert.Equal("STANDIN", oLogin.Firm)
        Assert.Contains(oLogin.Exchanges, Function(e) e.ExchangeID = "CME_Eq")
        Assert.Equal(ContractType.Option, oClient.Get(Of MsgContractDetails2)(Function(c) c.ExchangeID = "CME_EqOp").ContractType)
        ' Assert.Equal on arrays compares element by element, so the two accounts must come in
        ' this order.
        Assert.Equal({"00000000-0000-0000-0000-000000001001", "00000000-0000-0000-0000-000000001002"}, oClient.Get(Of MsgUserAccounts)().Accounts.ToArray)
        ' Single fails if the snapshot holds no account update, or more than one.
        Assert.Equal(250000D, oClient.Get(Of MsgAccountSnapshot)(Function(m) m.AccountID = "00000000-0000-0000-0000-000000001001").List.OfType(Of MsgAccountUpdate2).Single.Balance)

        oClient.Connection.SendMessage(New MsgMarketFilterRequest With {.ExchangeID = "CME_Eq", .ContractID = "ES"})
        Dim oMarkets = oClient.Get(Of MsgMarketDetailsMulti)()
        Dim oDetails = oMarkets.List.OfType(Of MsgMarketDetails).ToList
        ' The order is checked as well: the two outrights first, then the calendar spread.
        Assert.Equal({"XCME_Eq ES (M27)", "XCME_Eq ES (U27)", "XCME_Eq ES (M27-U27)"}, oDetails.Select(Function(d) d.MarketID).ToArray)
        Assert.Equal(0.25D, oDetails(0).MinPriceIncrement.Value)

        ' Taken before any order, so the book is the one in the data file.
        Dim oDepth = Depth(oClient, ES).GetDepth
        Dim dBestOffer As Decimal = oDepth.Offers(0).Price.Value
        Assert.True(oDepth.Bids(0).Price.Value < dBestOffer)

        ' A buy limited at the best offer is marketable: it fills at the book's price.
        Submit(oClient, "ORD-1", BuySell.Buy, 1, PriceType.Limit, dBestOffer + 1D)
        ' The first MsgOrderUpdateD for the ID is the answer to its submission.
        Dim oAck = oClient.WaitUpdate(Of MsgOrderUpdateD)("ORD-1")
        Assert.Equal(OrderChange.SubmitSuccess, oAck.Change)
        Dim oFill = oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("ORD-1")
        Assert.Equal(1, oFill.Volume)
        ' The limit is one point above the offer. For example, with an offer of 5000.00 the limit
        ' is 5001.00, and the fill may be at any price up to it.
        Assert.True(oFill.Price.Value <= dBestOffer + 1D)
        Assert.Equal(OrderStatus.Finished, oFill.Status)
        ' Waits for a position with one buy, since the account may report the position before the
        ' fill reaches it.
        Dim oPosition = oClient.Get(Of MsgAccountPosition2)(Function(p) p.MarketID = ES AndAlso p.Buys = 1)
        Assert.Equal(0, oPosition.Sells)
        Assert.Equal(oFill.Price.Value, oPosition.AverageOpenPrice(Nothing).Value)
        ' The trade shows in the market's trades and in its high and low.
        Assert.Equal(oFill.Price, oClient.Get(Of MsgMarketDepthTradeD)().LastTradePrice)
        Assert.Equal(oFill.Price, oClient.Get(Of MsgMarketHighLowD)().HighPrice)

        ' A later login is told the position's market before the account snapshot that holds the position.
        Dim oNext = LoggedIn()
        Dim oSnapshot = oNext.Get(Of MsgAccountSnapshot)(Function(m) m.AccountID = "00000000-0000-0000-0000-000000001001")
        ' Copied after the snapshot has arrived, so the index search below runs over a fixed list
        ' that contains it.
        Dim oReceived = oNext.Received.ToList
        Dim iDetails As Integer = oReceived.FindIndex(Function(m) TypeOf m Is MsgMarketDetails AndAlso CType(m, MsgMarketDetails).MarketID = ES)
        ' The range is 0 to one before the snapshot's index. It fails both when FindIndex returns
        ' -1 (no details for ES) and when the details come after the snapshot.
        Assert.InRange(iDetails, 0, oReceived.IndexOf(oSnapshot) - 1)
        ' The snapshot holds the day's orders that are done too, with their fills.
        Dim oDone = oSnapshot.List.OfType(Of MsgOrderUpdateMultiD).SelectMany(Function(m) m.List.OfType(Of MsgOrderUpdateD)).Single(Function(o) o.UniqueID = "ORD-1")
        Assert.Equal(oFill.Price, oDone.Trades.Single.Price)
    End Sub

    ''' <summary>
    ''' Waits for a position update of the account in ES that passes the check; an earlier update
    ''' that fails the check is skipped.
    ''' </summary>
    Private Shared Function Position(poClient As Client, psAccountID As String, poCheck As Func(Of MsgAccountPosition2, Boolean)) As MsgAccountPosition2
        Return poClient.Get(Of MsgAccountPosition2)(Function(p) p.AccountID = psAccountID AndAlso p.MarketID = ES AndAlso poCheck(p))
    End Function

    <Fact>
    Public Sub LoginIsRefusedForAWrongPasswordOrAnotherFirm()
        ' A wrong password and an unknown user both get BadLogin.
        Dim oWrong = Login("trader", "wrong")
        Assert.Equal(LoginResult.BadLogin, oWrong.Get(Of MsgLoginResponse2)().Result)
        Dim oUnknown = Login("nobody", "trade123")
        Assert.Equal(LoginResult.BadLogin, oUnknown.Get(Of MsgLoginResponse2)().Result)

        Dim oFirm = Connect()
        ' A firm the server does not know gets FirmNotConfigured, even with the right user and
        ' password.
        oFirm.Connection.SendMessage(New MsgLogin With {.Firm = "OTHER", .Username = "trader", .Password = "trade123"})
        Assert.Equal(LoginResult.FirmNotConfigured, oFirm.Get(Of MsgLoginResponse2)().Result)

        ' Nothing but a login is answered before one succeeds.
        oWrong.Connection.SendMessage(New MsgMarketFilterRequest With {.ExchangeID = "CME_Eq", .ContractID = "ES"})
        ' An absence cannot be waited for, so a fixed pause gives the server time to answer if it
        ' were going to.
        Thread.Sleep(500)
        Assert.Empty(oWrong.Received.OfType(Of MsgMarketDetailsMulti))
    End Sub

    <Fact>
    Public Sub TwoFactorLoginWaitsForTheRightCode()
        Dim oClient = Login("secure", "secure123")
        ' The server's first reply asks for a code instead of sending a login response.
        Dim oAsk = oClient.Get(Of Msg2FactorAuthentication)()
        Assert.Empty(oClient.Received.OfType(Of MsgLoginResponse2))

        ' Echoes the request type and delivery method of the ask, with a code the server does not
        ' accept.
        oClient.Connection.SendMessage(New Msg2FactorAuthentication With {.Username = "secure", .RequestType = oAsk.RequestType, .DeliveryMethod = oAsk.DeliveryMethod, .AuthorizationToken = "000000"})
        ' Two messages: the ask, and the server's reply to the refused code. The reply carries a
        ' different request type, and still no login response comes.
        Assert.True(WaitFor(Function() oClient.Received.OfType(Of Msg2FactorAuthentication).Count = 2))
        Assert.NotEqual(oAsk.RequestType, oClient.Received.OfType(Of Msg2FactorAuthentication).Last.RequestType)
        Assert.Empty(oClient.Received.OfType(Of MsgLoginResponse2))

        ' The server accepts this code. The login then completes with the secure user's single
        ' account.
        oClient.Connection.SendMessage(New Msg2FactorAuthentication With {.Username = "secure", .RequestType = oAsk.RequestType, .DeliveryMethod = oAsk.DeliveryMethod, .AuthorizationToken = "246810"})
        Dim oLogin = oClient.Get(Of MsgLoginResponse2)()
        Assert.Equal(LoginResult.Success, oLogin.Result)
        Assert.Equal({"00000000-0000-0000-0000-000000001003"}, oClient.Get(Of MsgUserAccounts)().Accounts.ToArray)
    End Sub

    <Fact>
    Public Sub LoginGrantsTraderTheRolesTheFrontEndChecksAndSecureNone()
        ' Get returns the response LoggedIn already checked, so its Roles are the trader's.
        Dim sTrader As String = LoggedIn().Get(Of MsgLoginResponse2)().Roles
        Dim oSecure = Login("secure", "secure123")
        Dim oAsk = oSecure.Get(Of Msg2FactorAuthentication)()
        oSecure.Connection.SendMessage(New Msg2FactorAuthentication With {.Username = "secure", .RequestType = oAsk.RequestType, .DeliveryMethod = oAsk.DeliveryMethod, .AuthorizationToken = "246810"})
        Dim sSecure As String = oSecure.Get(Of MsgLoginResponse2)().Roles
        ' As 012's User.IsInRole reads them: each role between pipes.
        For Each sRole In {"ANTS1", "ANTSEditor", "Strategy", "StrategyQuotes", "QueueOrders"}
            ' The pipes stop a role from matching inside a longer name; without them "ANTS1" would
            ' also match a role such as "ANTS10".
            Assert.Contains("|" & sRole & "|", sTrader)
            Assert.DoesNotContain("|" & sRole & "|", sSecure)
        Next
    End Sub

    <Fact>
    Public Sub PasswordChangeNeedsTheOldPasswordAndHoldsForTheNextLogin()
        Dim oClient = LoggedIn()
        ' A wrong current password is refused with BadLogin, and nothing changes.
        oClient.Connection.SendMessage(New MsgChangePassword With {.Password = "wrong", .NewPassword = "fresh456"})
        Assert.Equal(LoginResult.BadLogin, oClient.Get(Of MsgChangePasswordResponse)().Result)
        oClient.Connection.SendMessage(New MsgChangePassword With {.Password = "trade123", .NewPassword = "fresh456"})
        ' Waits for a second response, because Get would return the first, refused one again.
        Assert.True(WaitFor(Function() oClient.Received.OfType(Of MsgChangePasswordResponse).Count = 2))
        Assert.Equal(LoginResult.Success, oClient.Received.OfType(Of MsgChangePasswordResponse).Last.Result)

        ' New logins on the same server: the old password now fails and the new one works.
        Assert.Equal(LoginResult.BadLogin, Login("trader", "trade123").Get(Of MsgLoginResponse2)().Result)
        Assert.Equal(LoginResult.Success, Login("trader", "fresh456").Get(Of MsgLoginResponse2)().Result)
    End Sub

    <Fact>
    Public Sub UserSettingsAreStoredAndReturned()
        Dim oClient = LoggedIn()
        ' The first login has nothing stored, so the zip arrives with no bytes.
        Assert.Empty(oClient.Get(Of MsgUserSettings)(Function(m) m.Filename = ".ZIP").FileData)
        oClient.Connection.SendMessage(New MsgUserSettings With {.Filename = "Workspace.xml", .Settings = "<Workspace Windows=""3"" />"})
        ' A MsgUserSettings carrying no settings text gets the stored file back; Get finds the
        ' reply by its file name.
        oClient.Connection.SendMessage(New MsgUserSettings With {.Filename = "Workspace.xml", .Settings = ""})
        Assert.Equal("<Workspace Windows=""3"" />", oClient.Get(Of MsgUserSettings)(Function(m) m.Filename = "Workspace.xml").Settings)

        ' The next login gets every stored file in the zip.
        Dim oAgain = LoggedIn()
        Dim oZip = oAgain.Get(Of MsgUserSettings)(Function(m) m.Filename = ".ZIP")
        ' The zip is read from memory. Assert.Single fails if more than one file was stored.
        Using oArchive As New IO.Compression.ZipArchive(New MemoryStream(oZip.FileData))
            Dim oEntry = Assert.Single(oArchive.Entries)
            Assert.Equal("Workspace.xml", oEntry.Name)
            Assert.Equal("<Workspace Windows=""3"" />", New StreamReader(oEntry.Open).ReadToEnd)
        End Using
    End Sub

    <Fact>
    Public Sub SavedUserSettingsOutliveARestartWhenGivenAFolder()
        ' A unique folder under the temp path, so runs never share saved settings.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "TradingServerTests-" & Guid.NewGuid.ToString("N"))
        Try
            ' Two servers, one after the other, on the same folder. The second starts with empty
            ' memory, so the file it returns can only have come from the folder.
            For Each sRun In {"save", "load"}
                Dim oRun = StartServer(3600000, sFolder)
                Try
                    ' Connects by address, because GetServerList would name the constructor's
                    ' server.
                    Dim oClient = Connect("127.0.0.1:" & CStr(oRun.TcpPort))
                    oClient.Connection.SendMessage(New MsgLogin With {.Firm = "STANDIN", .Username = "trader", .Password = "trade123", .UserSettingsFile = ".ZIP"})
                    Dim oZip = oClient.Get(Of MsgUserSettings)(Function(m) m.Filename = ".ZIP")
                    If sRun = "save" Then
                        Assert.Empty(oZip.FileData)
                        oClient.Connection.SendMessage(New MsgUserSettings With {.Filename = "Layout.xml", .Settings = "<Layout />"})
                        oClient.Connection.SendMessage(New MsgUserSettings With {.Filename = "Layout.xml"})
                        ' Waiting for the reply shows the server has handled the save before
                        ' Finally stops it.
                        oClient.Get(Of MsgUserSettings)(Function(m) m.Filename = "Layout.xml")
                    Else
                        Using oArchive As New IO.Compression.ZipArchive(New MemoryStream(oZip.FileData))
                            Assert.Equal("<Layout />", New StreamReader(Assert.Single(oArchive.Entries).Open).ReadToEnd)
                        End Using
                    End If
                Finally
                    ' In Finally, so a failed assertion does not leave the server listening.
                    oRun.Stop()
                End Try
            Next
        Finally
            ' Removes the folder and whatever the servers wrote in it, even when an assertion
            ' failed.
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestingOrderWorksUntilPulledOrRevisedIntoTheBook()
        Dim oClient = LoggedIn()
        Dim oDepth = Depth(oClient, ES).GetDepth
        Dim dBid As Decimal = oDepth.Bids(0).Price.Value
        Dim dOffer As Decimal = oDepth.Offers(0).Price.Value
        ' Volume the book already shows one point below the bid, or 0 if that price has no level.
        ' For example, 10 lots at 4999.00 under a 5000.00 bid means the depth must later show 12.
        Dim iOthers As Integer = oDepth.Bids.Where(Function(b) b.Price.Value = dBid - 1D).Sum(Function(b) b.Volume)

        ' One point below the bid, so the order rests instead of trading.
        Submit(oClient, "REST-1", BuySell.Buy, 2, PriceType.Limit, dBid - 1D)
        Dim oAck = oClient.WaitUpdate(Of MsgOrderUpdateD)("REST-1")
        Assert.Equal(OrderStatus.Working, oAck.Status)
        Assert.Equal(2, oAck.WorkingVolume)
        ' Its volume shows in the depth at its price, and the position counts it as working.
        Assert.True(WaitFor(Function() oClient.Received.OfType(Of MsgMarketDepthD).Any(Function(d) d.GetDepth.Bids.Any(Function(b) b.Price.Value = dBid - 1D AndAlso b.Volume = iOthers + 2))))
        Position(oClient, "00000000-0000-0000-0000-000000001001", Function(p) p.WorkingBuys = 2)

        Dim oPull As New MsgOrderPull2 With {.AccountID = "00000000-0000-0000-0000-000000001001", .MarketID = ES}
        oPull.Add().UniqueID = "REST-1"
        oClient.Connection.SendMessage(oPull)
        ' Picks the pull's answer by its change, since the first update for REST-1 is the
        ' submission acknowledgement.
        Dim oPulled = oClient.WaitUpdate(Of MsgOrderUpdateD)("REST-1", Function(u) u.Change = OrderChange.DeleteSuccess)
        Assert.Equal(OrderStatus.Finished, oPulled.Status)
        Assert.Equal(0, oPulled.WorkingVolume)
        ' The same pull again, for an order that is already finished, comes back as a
        ' MsgOrderUpdateFailedD with DeleteFailed.
        oClient.Connection.SendMessage(oPull)
        Assert.Equal(OrderChange.DeleteFailed, oClient.WaitUpdate(Of MsgOrderUpdateFailedD)("REST-1").Change)
        Assert.Empty(oClient.Updates(Of MsgOrderUpdateTradeD)("REST-1"))
        oClient.Connection.SendMessage(New MsgOrderHistoryRequest With {.UniqueID = "REST-1", .TradeDate = Date.UtcNow.Date})
        Dim oHistory = oClient.Get(Of MsgOrderHistory2)(Function(h) h.UniqueID = "REST-1")
        ' The history must hold exactly these two changes, in this order, with no fill between
        ' them.
        Assert.Equal({OrderChange.SubmitSuccess, OrderChange.DeleteSuccess}, oHistory.List.OfType(Of MsgOrderHistoryItem2).Select(Function(i) i.Change).ToArray)

        ' Revised up to the offer, a resting order becomes marketable and fills.
        Submit(oClient, "REST-2", BuySell.Buy, 1, PriceType.Limit, dBid - 1D)
        oClient.WaitUpdate(Of MsgOrderUpdateD)("REST-2")
        Dim oRevise As New MsgOrderRevision2 With {.AccountID = "00000000-0000-0000-0000-000000001001", .MarketID = ES}
        ' Raising the limit to the offer makes the resting order marketable.
        oRevise.Orders.Add(New MsgOrderRevision2.Order With {.UniqueID = "REST-2", .Volume = 1, .LimitPrice = New Price(dOffer)})
        oClient.Connection.SendMessage(oRevise)
        Assert.Equal(New Price(dOffer), oClient.WaitUpdate(Of MsgOrderUpdateD)("REST-2", Function(u) u.Change = OrderChange.RevisionSuccess).CurrentLimitPrice.Value)
        Assert.Equal(dOffer, oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("REST-2").Price.Value)
        ' A finished order cannot be revised.
        oClient.Connection.SendMessage(oRevise)
        Assert.Equal(OrderChange.ReviseFailed, oClient.WaitUpdate(Of MsgOrderUpdateFailedD)("REST-2").Change)
    End Sub

    <Fact>
    Public Sub ContractQuotesFollowEachMarketsBestBidAndOffer()
        Dim oClient = LoggedIn()
        oClient.Connection.SendMessage(New MsgContractQuoteSubscribe With {.ExchangeID = "CME_Eq", .ContractID = "ES", .Subscribe = True})
        Dim oFirst = oClient.Get(Of MsgContractQuoteD)()
        ' The first quote message covers every market of the contract, in this order. The later
        ' one checked below covers only the market that changed.
        Assert.Equal({"XCME_Eq ES (M27)", "XCME_Eq ES (U27)", "XCME_Eq ES (M27-U27)"}, oFirst.Quotes.Select(Function(q) q.MarketID).ToArray)
        Dim oES = oFirst.Quotes(0)
        Assert.True(oES.BidPrice.Value < oES.OfferPrice.Value)
        ' Joins the best bid, so the bid price stays the same and its volume grows by 2.
        Submit(oClient, "QUOTE-1", BuySell.Buy, 2, PriceType.Limit, oES.BidPrice.Value.Value)
        ' Skips the first quote message, which Get would otherwise return again.
        Dim oNext = oClient.Get(Of MsgContractQuoteD)(Function(m) m IsNot oFirst)
        Assert.Equal(ES, Assert.Single(oNext.Quotes).MarketID)
        Assert.Equal(oES.BidVolume + 2, oNext.Quotes(0).BidVolume)
    End Sub

    <Fact>
    Public Sub OrderByOrderBookShowsClientOrdersFirstAtTheirPrice()
        Dim oClient = LoggedIn()
        Dim dBid As Decimal = Depth(oClient, ES).GetDepth.Bids(0).Price.Value
        oClient.Connection.SendMessage(New MsgMarketByOrderSubscribe With {.MarketID = ES, .ExchangeID = "CME_Eq", .ContractID = "ES", .Subscribe = True})
        Dim oFirst = oClient.Get(Of MsgMarketByOrderSnapshot)()
        ' Before our order, every order in the book has priority 1.
        Assert.All(oFirst.Orders, Sub(o) Assert.Equal(1UL, o.Priority))
        Submit(oClient, "MBO-1", BuySell.Buy, 2, PriceType.Limit, dBid)
        ' Waits for a snapshot newer than the first by sequence.
        Dim oNext = oClient.Get(Of MsgMarketByOrderSnapshot)(Function(m) m.LastSequence > oFirst.LastSequence)
        Dim oAtBid = oNext.Orders.Where(Function(o) o.BidOffer = BidOffer.Bid AndAlso o.Price.Value = dBid).ToList
        ' Two orders at the bid: ours, plus the one the book already had at that price.
        Assert.Equal(2, oAtBid.Count)
        Assert.Equal(2, oAtBid(0).Volume)
        ' Our order is listed first at its price, with priority 0, ahead of the book's own.
        Assert.Equal(0UL, oAtBid(0).Priority)
    End Sub

    <Fact>
    Public Sub StopOrderWaitsUntilTheMarketReachesItsStop()
        Dim oClient = LoggedIn()
        Dim oOffer = Depth(oClient, ES).GetDepth.Offers(0)
        Dim oMsg As New MsgOrderSubmission2 With {.AccountID = "00000000-0000-0000-0000-000000001001", .ExchangeID = "CME_Eq", .MarketID = ES}
        ' A buy stop half a point above the offer, which the standing book never reaches.
        oMsg.Orders.Add(New MsgOrderSubmission2.Order With {.UniqueID = "STOP-ABOVE", .BuySell = BuySell.Buy, .Volume = 1, .PriceType = PriceType.StopMarket, .StopPrice = New Price(oOffer.Price.Value + 0.5D)})
        ' A buy stop exactly at the offer, which the market has already reached.
        oMsg.Orders.Add(New MsgOrderSubmission2.Order With {.UniqueID = "STOP-AT", .BuySell = BuySell.Buy, .Volume = 1, .PriceType = PriceType.StopMarket, .StopPrice = oOffer.Price})
        oClient.Connection.SendMessage(oMsg)
        ' A stop the market has reached triggers at once and fills at the market.
        Assert.Equal(oOffer.Price, oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("STOP-AT").Price)
        Dim oAbove = oClient.WaitUpdate(Of MsgOrderUpdateD)("STOP-ABOVE")
        Assert.Equal(OrderStatus.Working, oAbove.Status)
        ' A pause, then a check that the stop above the offer has still not traded.
        Thread.Sleep(300)
        Assert.Empty(oClient.Updates(Of MsgOrderUpdateTradeD)("STOP-ABOVE"))
        ' Revised down to the offer, it triggers.
        Dim oRevise As New MsgOrderRevision2 With {.AccountID = "00000000-0000-0000-0000-000000001001", .MarketID = ES}
        ' Moves the stop down to the offer, which the market already holds.
        oRevise.Orders.Add(New MsgOrderRevision2.Order With {.UniqueID = "STOP-ABOVE", .Volume = 1, .StopPrice = oOffer.Price})
        oClient.Connection.SendMessage(oRevise)
        ' Only the arrival of a fill is checked.
        oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("STOP-ABOVE")
    End Sub

    <Fact>
    Public Sub OrdersTheServerCannotTakeAreRejected()
        Dim oClient = LoggedIn()
        Dim dBid As Decimal = Depth(oClient, ES).GetDepth.Bids(0).Price.Value
        ' 0.1 below the bid is off the 0.25 grid. For example, a 5000.00 bid gives 4999.90.
        Submit(oClient, "BAD-TICK", BuySell.Buy, 1, PriceType.Limit, dBid - 0.1D)
        ' A limit order with no price, since Submit leaves LimitPrice empty without pdLimit.
        Submit(oClient, "NO-PRICE", BuySell.Buy, 1, PriceType.Limit)
        Submit(oClient, "NO-VOLUME", BuySell.Sell, 0, PriceType.Market)
        ' The secure user's account, which the trader has not logged in to.
        Submit(oClient, "NOT-MINE", BuySell.Buy, 1, PriceType.Market, psAccountID:="00000000-0000-0000-0000-000000001003")
        For Each sID In {"BAD-TICK", "NO-PRICE", "NO-VOLUME", "NOT-MINE"}
            ' The first update for each ID is its rejection.
            Dim oReject = oClient.WaitUpdate(Of MsgOrderUpdateD)(sID)
            Assert.Equal(OrderChange.SubmitReject, oReject.Change)
            Assert.Equal(OrderStatus.Finished, oReject.Status)
            Assert.NotEqual("", oReject.StatusDetail)
        Next
        Thread.Sleep(300)
        ' After a pause, none of the four may have produced a fill.
        Assert.Empty(oClient.Received.OfType(Of MsgOrderUpdateMultiD).SelectMany(Function(m) m.List.OfType(Of MsgOrderUpdateTradeD)))
    End Sub

    <Fact>
    Public Sub ImmediateOrderFillsWhatTheBookHoldsAndCancelsTheRest()
        Dim oClient = LoggedIn()
        Dim oOffer = Depth(oClient, ES).GetDepth.Offers(0)
        ' Asks for 3 more lots than the best offer holds, at the offer's price. With 7 offered, 7
        ' fill and the remaining 3 are cancelled.
        Submit(oClient, "IOC-1", BuySell.Buy, oOffer.Volume + 3, PriceType.Limit, oOffer.Price.Value, TimeType.ImmediateAndCancel)
        Dim oFill = oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("IOC-1")
        Assert.Equal(oOffer.Volume, oFill.Volume)
        Assert.Equal(oOffer.Price, oFill.Price)
        ' The cancel follows the fill and leaves no volume working.
        Dim oCancel = oClient.WaitUpdate(Of MsgOrderUpdateD)("IOC-1", Function(u) u.Change = OrderChange.Cancelled)
        Assert.Equal(OrderStatus.Finished, oCancel.Status)
        Assert.Equal(0, oCancel.WorkingVolume)
        Assert.Equal(oOffer.Volume, oCancel.TotalFillVolume)
    End Sub

    <Fact>
    Public Sub ClientOrdersMatchEachOtherAtTheRestingPrice()
        Dim oClient = LoggedIn()
        Dim dBid As Decimal = Depth(oClient, ES).GetDepth.Bids(0).Price.Value
        ' Joins the best bid with 2 lots, and waits until the order is acknowledged and resting.
        Submit(oClient, "PASSIVE", BuySell.Buy, 2, PriceType.Limit, dBid)
        oClient.WaitUpdate(Of MsgOrderUpdateD)("PASSIVE")
        ' A market sell from the trader's second account meets our bid before the book's own order
        ' at that price.
        Submit(oClient, "AGGRESSOR", BuySell.Sell, 1, PriceType.Market, psAccountID:="00000000-0000-0000-0000-000000001002")
        Assert.Equal(dBid, oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("AGGRESSOR").Price.Value)
        Dim oPassive = oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("PASSIVE")
        Assert.Equal(dBid, oPassive.Price.Value)
        ' One lot of the passive order is filled; the other keeps working.
        Assert.Equal(1, oPassive.WorkingVolume)
        Position(oClient, "00000000-0000-0000-0000-000000001001", Function(p) p.Buys = 1 AndAlso p.WorkingBuys = 1)
        Position(oClient, "00000000-0000-0000-0000-000000001002", Function(p) p.Sells = 1)
        ' One trade in the market, not one for each side.
        Assert.True(WaitFor(Function() oClient.Received.OfType(Of MsgMarketDepthTradeD).Any))
        Thread.Sleep(200)
        ' After a short pause, exactly one trade message may have arrived.
        Assert.Single(oClient.Received.OfType(Of MsgMarketDepthTradeD))
    End Sub

    <Fact>
    Public Sub OCOLegThatFillsOnArrivalCancelsTheLegsAfterIt()
        Dim oClient = LoggedIn()
        Dim oDepth = Depth(oClient, ES).GetDepth
        ' The two orders go in one message, linked as OCO.
        Dim oMsg As New MsgOrderSubmission2 With {.AccountID = "00000000-0000-0000-0000-000000001001", .ExchangeID = "CME_Eq", .MarketID = ES, .OrderLink = OrderLink.OCO}
        ' The limit at the offer fills on arrival. The stop, 10 points under the bid, cannot
        ' trigger in a still book.
        oMsg.Orders.Add(New MsgOrderSubmission2.Order With {.UniqueID = "OCO-LIMIT", .BuySell = BuySell.Buy, .Volume = 1, .PriceType = PriceType.Limit, .TimeType = TimeType.Day, .LimitPrice = oDepth.Offers(0).Price})
        oMsg.Orders.Add(New MsgOrderSubmission2.Order With {.UniqueID = "OCO-STOP", .BuySell = BuySell.Sell, .Volume = 1, .PriceType = PriceType.StopMarket, .TimeType = TimeType.Day, .StopPrice = New Price(oDepth.Bids(0).Price.Value - 10D)})
        oClient.Connection.SendMessage(oMsg)
        oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("OCO-LIMIT")
        ' Filling the first leg cancels the stop, which has no fill of its own.
        Dim oCancel = oClient.WaitUpdate(Of MsgOrderUpdateD)("OCO-STOP", Function(u) u.Change = OrderChange.Cancelled)
        Assert.Equal(OrderStatus.Finished, oCancel.Status)
        Assert.Empty(oClient.Updates(Of MsgOrderUpdateTradeD)("OCO-STOP"))
    End Sub

    <Fact>
    Public Sub ClosingFillsRealiseProfitAndLossBesideTheDaysStartingBalance()
        Dim oClient = LoggedIn()
        Depth(oClient, ES)
        Submit(oClient, "OPEN", BuySell.Buy, 2, PriceType.Market)
        ' Buys 2 at market and takes the price of the first fill update.
        Dim dBuy As Decimal = oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("OPEN").Price.Value
        Position(oClient, "00000000-0000-0000-0000-000000001001", Function(p) p.Buys = 2)
        ' Sells 3: two close the long, and the third opens a short.
        Submit(oClient, "CLOSE", BuySell.Sell, 3, PriceType.Market)
        Dim dSell As Decimal = oClient.WaitUpdate(Of MsgOrderUpdateTradeD)("CLOSE").Price.Value
        Dim oPosition = Position(oClient, "00000000-0000-0000-0000-000000001001", Function(p) p.Sells = 3)
        ' ES: 12.50 a 0.25 tick, 50 a point. Two lots closed; the third sell opens a short at its price.
        Dim dRealised As Decimal = 2 * (dSell - dBuy) * 50D
        ' RPL is a Double here, so the expected Decimal is converted first.
        Assert.Equal(CDbl(dRealised), oPosition.RPL)
        Assert.Equal(1, oPosition.TotalOpenVolume)
        ' The short lot left open is priced at the sell.
        Assert.Equal(dSell, oPosition.AverageOpenPrice(Nothing).Value)
        Assert.True(WaitFor(Function() oClient.Received.OfType(Of MsgAccountUpdate2).Any(Function(a) a.AccountID = "00000000-0000-0000-0000-000000001001" AndAlso a.RPL = dRealised)))
        ' The client adds the P&L to the balance itself (Net Equity): the balance stays the day's starting one.
        Assert.All(oClient.Received.OfType(Of MsgAccountUpdate2).Where(Function(a) a.AccountID = "00000000-0000-0000-0000-000000001001"), Sub(a) Assert.Equal(250000D, a.Balance))

        oClient.Connection.SendMessage(New MsgOrderTradeHistoryRequest With {.AccountID = "", .TradeDate = Date.UtcNow.Date})
        Dim oHistory = oClient.Get(Of MsgOrderTradeHistoryResponse)()
        ' 2 bought plus 3 sold is 5 lots, all in ES.
        Assert.Equal(5, oHistory.Trades.Sum(Function(t) t.Volume))
        Assert.Equal(ES, Assert.Single(oHistory.Markets).MarketID)
    End Sub

    ''' <summary>
    ''' Chart data as 012 asks for it on its chart connection: a market's day holds the server's trades of the day
    ''' as the chart's market (017 SingleMarket) reads them, a day before the server started fails as that market
    ''' reads a failure (the market profile stops loading earlier days), and the option history's consolidated
    ''' request holds the contract's trades.
    ''' </summary>
    <Fact>
    Public Sub ChartDataHoldsTheDaysTradesAndFailsBeforeTheServerStarted()
        ' Uses a server from another test class instead of moServer; it is disposed in Finally.
        Dim oServer = APIPlusTests.StartStandInServer()
        Dim oHost As APIPlus.Host = Nothing
        Try
            Dim bLoggedIn As Boolean = False
            ' The host logs in by itself. The wait covers both the login event and the ES contract
            ' becoming available, up to 20 s.
            oHost = New APIPlus.Host(APIPlus.APIServerType.Simulator, "TradingServerTests", Guid.NewGuid().ToString(), "STANDIN", "trader", "trade123")
            AddHandler oHost.LoginSuccess, Sub() bLoggedIn = True
            Assert.True(WaitFor(Function() bLoggedIn AndAlso oHost.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing, 20000), "no login")
            ' GetMarket returns a loader; its Market is usable only once Complete is set.
            Dim oLoader = oHost.MarketData.GetMarket("CME_Eq", "ES", ES, False)
            Assert.True(WaitFor(Function() oLoader.Complete AndAlso oLoader.Market IsNot Nothing), "market not loaded")
            ' The books move every half second: the first trade of ES is in the server's record.
            Assert.True(WaitFor(Function() CInt(oServer.Books(ES).Trades.Count) > 0, 20000), "no trade")
            Dim oFirst = oServer.Books(ES).Trades(0)
            ' The first trade the server recorded, as a tuple of market, time, price and volume.
            ' The values are converted from late-bound properties.
            Dim oExpected = Tuple.Create(ES, CDate(oFirst.Time), CDec(oFirst.Price), CInt(oFirst.Volume))
            Dim dToday As Date = Date.UtcNow.Date
            ' Begins a request with a callback that captures the finished request. Waits up to 20
            ' s for it and returns it.
            Dim fRequest = Function(pfBegin As Action(Of APIPlus.IChartDataRequest.ChartDataCompleteEventHandler)) As APIPlus.IChartDataRequest
                               Dim oDone As APIPlus.IChartDataRequest = Nothing
                               pfBegin(Sub(r) oDone = r)
                               Assert.True(WaitFor(Function() oDone IsNot Nothing, 20000), "no chart data")
                               Return oDone
                           End Function
            ' Reads every record and keeps those of one change kind as tuples. Tuple equality
            ' compares values, so Contains can find oExpected among them.
            Dim fTrades = Function(poData As APIPlus.MarketChartData, penChange As ChartDataChange)
                              Dim oTrades As New List(Of Tuple(Of String, Date, Decimal, Integer))
                              While poData.Read
                                  If poData.Change = penChange Then oTrades.Add(Tuple.Create(poData.MarketID, poData.Time, poData.TradePrice.Value, poData.TradeVolume))
                              End While
                              Return oTrades
                          End Function

            ' Today's profile must complete and hold the recorded trade among its time-and-sales
            ' records.
            Dim oDay = fRequest(Sub(cb) oLoader.Market.BeginRequestChartData(dToday, dToday, ChartDataType.Profile, ChartDataRequestApplication.Profile, cb))
            Assert.Equal(ChartDataRequestStatus.Complete, oDay.Status)
            Assert.Contains(oExpected, fTrades(oDay.Data, ChartDataChange.TimeAndSales))
            ' Three days back through yesterday, all before the server started: the request
            ' finishes with an error.
            Dim oBefore = fRequest(Sub(cb) oLoader.Market.BeginRequestChartData(dToday.AddDays(-3), dToday.AddDays(-1), ChartDataType.Profile, ChartDataRequestApplication.Profile, cb))
            Assert.Equal(ChartDataRequestStatus.ErrorFinished, oBefore.Status)
            ' The consolidated request reports Completed, a different status value from the
            ' Complete above.
            Dim oHistory = fRequest(Sub(cb) oLoader.Market.Contract.BeginRequestConsolidatedChartData(dToday, ChartDataRequestApplication.OptionHistory, cb))
            Assert.Equal(ChartDataRequestStatus.Completed, oHistory.Status)
            Assert.Contains(oExpected, fTrades(oHistory.Data, ChartDataChange.Trade))
        Finally
            ' The host is disposed before the server it talks to.
            If oHost IsNot Nothing Then oHost.Dispose()
            oServer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SubscribersGetTheBookAndTradesAsTheMarketMoves()
        ' A second server whose books move every 50 ms.
        Dim oFast = StartServer(50)
        Try
            ' Connects by address to the fast server; the server list would name the constructor's
            ' server.
            Dim oClient = Connect("127.0.0.1:" & CStr(oFast.TcpPort))
            oClient.Connection.SendMessage(New MsgLogin With {.Firm = "STANDIN", .Username = "trader", .Password = "trade123"})
            Assert.Equal(LoginResult.Success, oClient.Get(Of MsgLoginResponse2)().Result)
            Depth(oClient, ES)
            ' Waits until at least three trades have arrived and the best bid has taken at least
            ' two values.
            Assert.True(WaitFor(Function() oClient.Received.OfType(Of MsgMarketDepthTradeD).Count >= 3 AndAlso
                                           oClient.Received.OfType(Of MsgMarketDepthD).Select(Function(d) d.GetDepth.Bids(0).Price.Value).Distinct.Count >= 2), "the book did not move")
            ' Every book sent is a proper one: bids below offers, each side in price order.
            For Each oDepth In oClient.Received.OfType(Of MsgMarketDepthD).Select(Function(d) d.GetDepth)
                Assert.True(oDepth.Bids(0).Price.Value < oDepth.Offers(0).Price.Value)
                ' Bids must be in falling price order and offers in rising order; Assert.Equal
                ' compares the sequences element by element.
                Assert.Equal(oDepth.Bids.Select(Function(b) b.Price.Value).OrderByDescending(Function(p) p), oDepth.Bids.Select(Function(b) b.Price.Value))
                Assert.Equal(oDepth.Offers.Select(Function(b) b.Price.Value).OrderBy(Function(p) p), oDepth.Offers.Select(Function(b) b.Price.Value))
            Next
            ' Trades happen at the book's prices: the total traded volume adds up.
            Dim oTrades = oClient.Received.OfType(Of MsgMarketDepthTradeD).ToList
            For i As Integer = 1 To oTrades.Count - 1
                ' Each trade's total volume must be the previous total plus its own volume. For
                ' example, 120 followed by a trade of 3 must give 123.
                Assert.Equal(oTrades(i - 1).TotalTradedVolume + oTrades(i).LastTradeVolume, oTrades(i).TotalTradedVolume)
            Next
        Finally
            ' Stopped in Finally, so the fast server does not keep ticking after the test.
            oFast.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub BookMovesOverTimeAndFillsARestingOrderWhenItCrosses()
        Dim oMarket = moData.Markets(ES)
        ' A book built straight from the market, with no server or connection around it.
        Dim oBook = Activator.CreateInstance(moAssembly.GetType("TradingServer.MarketBook"), oMarket, 7)
        Dim dBid As Decimal = oBook.BestBid
        Dim oOrder = Activator.CreateInstance(moAssembly.GetType("TradingServer.ServerOrder"))
        oOrder.UniqueID = "CROSS"
        oOrder.AccountID = "00000000-0000-0000-0000-000000001001"
        oOrder.Market = oMarket
        oOrder.BuySell = BuySell.Buy
        oOrder.PriceType = PriceType.Limit
        oOrder.Volume = 3
        ' A buy at the best bid, which does not cross the book and so rests.
        oOrder.LimitPrice = dBid
        ' Submit returns the trades the order makes at once; none are expected for a resting
        ' order.
        Assert.Empty(CType(oBook.Submit(oOrder), IEnumerable))
        Dim iTrades As Integer = 0
        ' Starts with the current offer, so any later offer that differs shows the book moved.
        Dim oPrices As New HashSet(Of Decimal) From {CDec(oBook.BestOffer)}
        ' Up to 500 moves, stopping as soon as all 3 lots have filled.
        For i As Integer = 1 To 500
            For Each oTrade In CType(oBook.Move(), IEnumerable)
                ' A trade with no order is one between the book's own traders, not a fill of ours.
                If oTrade.Order Is Nothing Then
                    iTrades += 1
                Else
                    ' The fill comes only once the offers reach the order's limit, at the limit.
                    Assert.Same(oOrder, oTrade.Order)
                    Assert.Equal(dBid, CDec(oTrade.Price))
                    ' After the move that fills the order, the best offer must be at or below its
                    ' limit.
                    Assert.True(CDec(oBook.BestOffer) <= dBid, "filled before the book crossed")
                End If
            Next
            oPrices.Add(CDec(oBook.BestOffer))
            If oOrder.FilledVolume = 3 Then Exit For
        Next
        Assert.Equal(3, CInt(oOrder.FilledVolume))
        Assert.Equal(OrderStatus.Finished, CType(oOrder.Status, OrderStatus))
        Assert.True(iTrades > 0, "no trades of other traders")
        Assert.True(oPrices.Count > 1, "the book did not move")
    End Sub

    ''' <summary>A calendar spread priced below zero (ES M27-U27, near - far) moves down as well as up.</summary>
    <Fact>
    Public Sub SpreadBookMovesBothWaysBelowZero()
        Dim oBook = Activator.CreateInstance(moAssembly.GetType("TradingServer.MarketBook"), moData.Markets("XCME_Eq ES (M27-U27)"), 7)
        Dim dStart As Decimal = oBook.BestBid
        ' The spread starts priced below zero.
        Assert.True(dStart < 0)
        Dim dLowest As Decimal = dStart
        ' Tracks the lowest best bid over 200 moves; it must go below the starting price.
        For i As Integer = 1 To 200
            oBook.Move()
            dLowest = Math.Min(dLowest, CDec(oBook.BestBid))
        Next
        Assert.True(dLowest < dStart, "the spread never moved down from " & dStart)
    End Sub

End Class
