' Stand-in trading server (stands in for the trading server these machines lack): one client
' connection. Login (password, two-factor), user settings, reference data and market data here;
' accounts and orders in ClientSession.Orders.vb.

Partial Public Class ClientSession

    ' Msg2FactorAuthentication carries 012's TwoFactorTokenRequestType and
    ' TwoFactorAuthTokenDeliveryMethod as integers (012 Enums.vb, in declaration order).
    Public Const TwoFactorRequestToken As Integer = 1
    Public Const TwoFactorTokenInvalid As Integer = 2
    Public Const TwoFactorDeliverySMS As Integer = 0
    Public Const TwoFactorDeliveryEmail As Integer = 1

    Private ReadOnly moServer As Server
    Private WithEvents moConnection As DALLEDEX.Connections.Connection
    Private moUser As DataUser
    Private moLogin As MsgLogin
    Private mbLoggedIn As Boolean
    Private mbAwaitingTwoFactor As Boolean

    Private Class Subscription
        Public Buffer As DepthBuffer
        Public Levels As DepthLevels
        Public SentChange As Integer = -1
        Public SentHigh As Decimal?
        Public SentLow As Decimal?
    End Class
    ''' <summary>Depth subscriptions by market ID.</summary>
    Private ReadOnly moDepth As New Dictionary(Of String, Subscription)
    ''' <summary>Order-by-order subscriptions: market ID → the book's change count last sent.</summary>
    Private ReadOnly moMBO As New Dictionary(Of String, Integer)
    ''' <summary>Markets of the contracts whose quotes are followed: market ID → the book's change count last sent.</summary>
    Private ReadOnly moQuotes As New Dictionary(Of String, Integer)
    ''' <summary>Contracts whose trades are followed (ExchangeID|ContractID).</summary>
    Private ReadOnly moContractTrades As New HashSet(Of String)

    Public Sub New(poServer As Server, poConnection As DALLEDEX.Connections.Connection)
        moServer = poServer
        moConnection = poConnection
    End Sub

    Public Sub Close()
        Try
            moConnection.Disconnect()
            moConnection.Dispose()
        Catch
        End Try
    End Sub

    Friend Sub Send(poMessage As Message)
        SendUnknownMarkets(poMessage)
        moConnection.SendMessage(poMessage)
    End Sub

    ''' <summary>Markets whose details this connection has had.</summary>
    Private ReadOnly moMarketsSent As New HashSet(Of String)

    ''' <summary>
    ''' The client keeps positions and orders only in markets it knows: the details of a market that a
    ''' position or order message (alone or in an account snapshot) names go to the client first, once.
    ''' </summary>
    Private Sub SendUnknownMarkets(poMessage As Message)
        Dim sMarketID As String
        If TypeOf poMessage Is MsgAccountSnapshot Then
            For Each oInner As Message In CType(poMessage, MsgAccountSnapshot)
                SendUnknownMarkets(oInner)
            Next
            Return
        ElseIf TypeOf poMessage Is MsgAccountPosition2 Then
            sMarketID = CType(poMessage, MsgAccountPosition2).MarketID
        ElseIf TypeOf poMessage Is MsgOrderUpdateMultiD Then
            sMarketID = CType(poMessage, MsgOrderUpdateMultiD).MarketID
        Else
            Return
        End If
        Dim oMarket As DataMarket = Nothing
        If sMarketID Is Nothing OrElse Not moServer.Data.Markets.TryGetValue(sMarketID, oMarket) Then Return
        SyncLock moMarketsSent
            If Not moMarketsSent.Add(sMarketID) Then Return
        End SyncLock
        moConnection.SendMessage(MarketDetails(oMarket))
    End Sub

    Private Sub moConnection_Disconnected(poConnection As DALLEDEX.Connections.Connection, psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected
        pbRetry = False
        moServer.RemoveSession(Me)
        ' Disposed off the connection's own thread, which is raising this event.
        Threading.ThreadPool.QueueUserWorkItem(Sub(state) poConnection.Dispose())
    End Sub

    Private Sub moConnection_Message(poConnection As DALLEDEX.Connections.Connection, poMessage As Message) Handles moConnection.Message
        Try
            SyncLock moServer.SyncRoot
                Select Case poMessage.MessageType
                    Case MessageType.Login
                        ProcessLogin(CType(poMessage, MsgLogin))
                    Case MessageType.TwoFactorAuthentication
                        ProcessTwoFactor(CType(poMessage, Msg2FactorAuthentication))
                    Case Else
                        If mbLoggedIn Then
                            ProcessMessage(poMessage)
                        Else
                            Trace.WriteLine("ClientSession: " & poMessage.MessageType.ToString & " before login, ignored", "TradingServer")
                        End If
                End Select
            End SyncLock
        Catch ex As Exception
            Trace.WriteLine("ClientSession::Message " & poMessage.MessageType.ToString & " Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub ProcessMessage(poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.UserSettings
                ProcessUserSettings(CType(poMessage, MsgUserSettings))
            Case MessageType.MarketFilterRequest
                ProcessMarketFilter(CType(poMessage, MsgMarketFilterRequest))
            Case MessageType.MarketDepthSubscribe
                ProcessDepthSubscribe(CType(poMessage, MsgMarketDepthSubscribe))
            Case MessageType.MarketByOrderSubscribe
                ProcessMBOSubscribe(CType(poMessage, MsgMarketByOrderSubscribe))
            Case MessageType.ContractQuoteSubscribe
                ProcessContractQuoteSubscribe(CType(poMessage, MsgContractQuoteSubscribe))
            Case MessageType.ContractSnapshotRequest
                Dim oSnapshotRequest = CType(poMessage, MsgContractSnapshotRequest)
                Dim oSnapshotContract = moServer.Data.GetContract(oSnapshotRequest.ExchangeID, oSnapshotRequest.ContractID)
                If oSnapshotContract IsNot Nothing Then Send(ContractSnapshot(oSnapshotContract, oSnapshotRequest.RequestID, oSnapshotRequest.Group, oSnapshotRequest.Include))
            Case MessageType.ContractTradeSubscribe
                Dim oTradeSub = CType(poMessage, MsgContractTradeSubscribe)
                If oTradeSub.Subscribe Then moContractTrades.Add(oTradeSub.ExchangeID & "|" & oTradeSub.ContractID) Else moContractTrades.Remove(oTradeSub.ExchangeID & "|" & oTradeSub.ContractID)
                ' The feed starts with each market's mode (the client takes a quoted market's mode from here).
                Dim oModeContract = moServer.Data.GetContract(oTradeSub.ExchangeID, oTradeSub.ContractID)
                If oTradeSub.Subscribe AndAlso oModeContract IsNot Nothing Then
                    Dim oModes As New MsgContractTradeD2 With {.ExchangeID = oTradeSub.ExchangeID, .ContractID = oTradeSub.ContractID, .Mode = MarketMode.Open}
                    For Each oMarket In oModeContract.Markets
                        oModes.Items.Add(New MsgContractTradeD2.ExpiryMode With {.MarketID = oMarket.MarketID, .Time = Date.UtcNow, .Mode = moServer.Books(oMarket.MarketID).Mode})
                    Next
                    Send(oModes)
                End If
            Case MessageType.changePassword
                ProcessChangePassword(CType(poMessage, MsgChangePassword))
            Case MessageType.OrderTradeHistoryRequest
                ProcessTradeHistory(CType(poMessage, MsgOrderTradeHistoryRequest))
            Case MessageType.ChartDataBatchRequest
                ProcessChartDataBatch(CType(poMessage, MsgChartDataBatchRequest))
            Case MessageType.ChartConsolidatedDataRequest
                ProcessChartConsolidatedData(CType(poMessage, MsgChartConsolidatedDataRequest))
            Case MessageType.ChartContractDataRequest
                ProcessChartContractData(CType(poMessage, MsgChartContractDataRequest))
            Case MessageType.NewsSubscribe
                ProcessNewsSubscribe(CType(poMessage, MsgNewsSubscribe))
            Case MessageType.ContractSkewSubscribe
                ProcessSkewSubscribe(CType(poMessage, MsgContractSkewSubscribe))
            Case MessageType.AutomationSubmission
                ProcessAutomationSubmission(CType(poMessage, MsgAutomationSubmission))
            Case MessageType.AutomationControl
                ProcessAutomationControl(CType(poMessage, MsgAutomationControl))
            Case Else
                ProcessOrderMessage(poMessage)
        End Select
    End Sub

#Region " Login "

    ''' <summary>
    ''' Checks the firm, user and password. A wrong one is answered with a failed login response; a
    ''' user the data file marks for two-factor is asked for the code first.
    ''' </summary>
    Private Sub ProcessLogin(poMsg As MsgLogin)
        moLogin = poMsg
        Dim oUser As DataUser = Nothing
        Dim enResult As LoginResult = LoginResult.Success
        If poMsg.Firm <> "" AndAlso Not String.Equals(poMsg.Firm, moServer.Data.Firm, StringComparison.OrdinalIgnoreCase) Then
            enResult = LoginResult.FirmNotConfigured
        ElseIf Not moServer.Data.Users.TryGetValue(poMsg.Username, oUser) OrElse oUser.Password <> poMsg.Password Then
            enResult = LoginResult.BadLogin
        ElseIf poMsg.NewPassword <> "" Then
            If poMsg.NewPassword = oUser.Password Then
                enResult = LoginResult.UnacceptablePwdMatchOldPwd
            Else
                oUser.Password = poMsg.NewPassword
            End If
        End If
        If enResult <> LoginResult.Success Then
            Send(New MsgLoginResponse2 With {.Result = enResult, .Username = poMsg.Username})
            Return
        End If
        moUser = oUser
        If oUser.TwoFactor <> "" Then
            mbAwaitingTwoFactor = True
            Send(New Msg2FactorAuthentication With {
                .Username = oUser.Username,
                .RequestType = TwoFactorRequestToken,
                .DeliveryMethod = If(oUser.TwoFactor.ToUpper = "SMS", TwoFactorDeliverySMS, TwoFactorDeliveryEmail)})
        Else
            CompleteLogin()
        End If
    End Sub

    Private Sub ProcessTwoFactor(poMsg As Msg2FactorAuthentication)
        If Not mbAwaitingTwoFactor Then Return
        If poMsg.AuthorizationToken = moUser.TwoFactorCode Then
            mbAwaitingTwoFactor = False
            CompleteLogin()
        Else
            Send(New Msg2FactorAuthentication With {
                .Username = moUser.Username,
                .RequestType = TwoFactorTokenInvalid,
                .DeliveryMethod = poMsg.DeliveryMethod})
        End If
    End Sub

    ''' <summary>
    ''' The login answer with the user's firm, roles and exchanges, then the contracts, the user's
    ''' settings and accounts, and each account's details and snapshot.
    ''' </summary>
    Private Sub CompleteLogin()
        Dim oData = moServer.Data
        Dim oResponse As New MsgLoginResponse2 With {
            .Result = LoginResult.Success,
            .UserID = moUser.UserID,
            .Username = moLogin.Username,
            .Roles = moUser.Roles,
            .Firm = oData.Firm,
            .FirmID = oData.FirmID,
            .ParentFirm = oData.ParentFirm,
            .ParentFirmID = oData.ParentFirmID,
            .PwdExpiresAt = Date.UtcNow.Date.AddDays(90),
            .AutoPull = If(moUser.AutoPull, 1, 0),
            .BrandName = oData.BrandName,
            .ServerName = oData.ServerName,
            .ServerVersion = oData.ServerVersion,
            .PwdComplexity = False,
            .PwdExpireDays = 90,
            .PwdHistoryDays = 0}
        For Each oExchange In oData.Exchanges
            oResponse.Exchanges.Add(New MsgLoginResponse2.Exchange With {
                .ExchangeID = oExchange.ExchangeID,
                .Description = oExchange.Description,
                .ContractType = oExchange.ContractType,
                .MarketDataType = MarketDataType.Simulated})
        Next
        mbLoggedIn = True
        Send(oResponse)
        SendContracts()
        SendUserSettings(moUser.Username, If(moLogin.UserSettingsFile = "", ".ZIP", moLogin.UserSettingsFile))
        SendAccounts()
    End Sub

#End Region

#Region " User settings "

    ''' <summary>Settings with content are stored for this user; an empty one asks for the stored file.</summary>
    Private Sub ProcessUserSettings(poMsg As MsgUserSettings)
        If poMsg.Settings <> "" Then
            moServer.SaveUserSettings(moUser.Username, poMsg.Filename, poMsg.Settings)
        Else
            SendUserSettings(If(poMsg.Username = "", moUser.Username, poMsg.Username), poMsg.Filename)
        End If
    End Sub

    ''' <summary>
    ''' One stored file, or for a name ending in ".ZIP" all of the user's stored files as a zip of
    ''' XML entries (empty when nothing is stored yet).
    ''' </summary>
    Private Sub SendUserSettings(psUsername As String, psFilename As String)
        Dim oFiles = moServer.GetUserSettings(psUsername)
        Dim oAnswer As New MsgUserSettings With {.Username = psUsername, .Filename = psFilename}
        If psFilename.ToUpper.EndsWith(".ZIP") Then
            If oFiles.Count > 0 Then
                Using oStream As New MemoryStream
                    Using oZip As New IO.Compression.ZipArchive(oStream, IO.Compression.ZipArchiveMode.Create, True)
                        For Each oFile In oFiles
                            Dim sName As String = If(Path.HasExtension(oFile.Key), oFile.Key, oFile.Key & ".xml")
                            Using oWriter As New StreamWriter(oZip.CreateEntry(sName).Open, Text.Encoding.UTF8)
                                oWriter.Write(oFile.Value)
                            End Using
                        Next
                    End Using
                    oAnswer.FileData = oStream.ToArray
                End Using
            End If
        ElseIf oFiles.ContainsKey(Path.GetFileName(psFilename)) Then
            oAnswer.Settings = oFiles(Path.GetFileName(psFilename))
        End If
        Send(oAnswer)
    End Sub

#End Region

#Region " Password and trade history "

    ''' <summary>The old password must match and the new one differ from it.</summary>
    Private Sub ProcessChangePassword(poMsg As MsgChangePassword)
        Dim enResult As LoginResult = LoginResult.Success
        If poMsg.Password <> moUser.Password Then
            enResult = LoginResult.BadLogin
        ElseIf poMsg.NewPassword = "" OrElse poMsg.NewPassword = moUser.Password Then
            enResult = LoginResult.UnacceptablePwdMatchOldPwd
        Else
            moUser.Password = poMsg.NewPassword
        End If
        Send(New MsgChangePasswordResponse With {.Result = enResult, .UserID = moUser.UserID, .Username = moUser.Username})
    End Sub

    ''' <summary>The fills of the trade date in the account asked for (all of the user's accounts when none is named).</summary>
    Private Sub ProcessTradeHistory(poMsg As MsgOrderTradeHistoryRequest)
        Dim oAnswer As New MsgOrderTradeHistoryResponse With {.AccountID = poMsg.AccountID, .TradeDate = poMsg.TradeDate}
        oAnswer.Users.Add(New MsgOrderTradeHistoryResponse.User With {.UserID = moUser.UserID, .Username = moUser.Username})
        Dim oMarkets As New HashSet(Of DataMarket)
        For Each sAccountID In moUser.AccountIDs
            If poMsg.AccountID <> "" AndAlso poMsg.AccountID <> sAccountID Then Continue For
            Dim oAccount As AccountState = Nothing
            If Not moServer.Accounts.TryGetValue(sAccountID, oAccount) Then Continue For
            For Each oOrder In oAccount.Orders.Values
                For Each oFill In oOrder.Fills
                    If oFill.Time.Date <> poMsg.TradeDate.Date Then Continue For
                    oMarkets.Add(oOrder.Market)
                    oAnswer.Trades.Add(New MsgOrderTradeHistoryResponse.Trade With {
                        .UniqueID = oOrder.UniqueID, .AccountID = sAccountID, .MarketID = oOrder.Market.MarketID, .UserID = moUser.UserID,
                        .BuySell = oOrder.BuySell, .Volume = oFill.Volume, .Price = New Price(oFill.Price), .SequenceOrder = oOrder.Fills.IndexOf(oFill) + 1,
                        .Time = oFill.Time, .SubmitTime = oOrder.SubmitTime, .PriceType = oOrder.PriceType})
                Next
            Next
        Next
        For Each oMarket In oMarkets
            oAnswer.Markets.Add(New MsgOrderTradeHistoryResponse.Market With {
                .MarketID = oMarket.MarketID, .ExchangeID = oMarket.Contract.ExchangeID, .ContractID = oMarket.Contract.ContractID,
                .Description = oMarket.Description, .ExpiryDate = oMarket.ExpiryDate, .ContractType = oMarket.Contract.ContractType,
                .TickValue = oMarket.Contract.TickValue})
        Next
        For Each oContract In oMarkets.Select(Function(m) m.Contract).Distinct
            oAnswer.Contracts.Add(New MsgOrderTradeHistoryResponse.Contract With {
                .ExchangeID = oContract.ExchangeID, .ContractID = oContract.ContractID, .Description = oContract.Description, .Currency = oContract.Currency, .CurrencyRate = 1D})
        Next
        For Each sExchangeID In oMarkets.Select(Function(m) m.Contract.ExchangeID).Distinct
            oAnswer.Exchanges.Add(New MsgOrderTradeHistoryResponse.Exchange With {
                .ExchangeID = sExchangeID, .Description = moServer.Data.Exchanges.First(Function(e) e.ExchangeID = sExchangeID).Description})
        Next
        Send(oAnswer)
    End Sub

#End Region

#Region " Markets "

    Private Function MarketIdent(psMarketID As String) As Integer
        Return moServer.Data.Markets.Keys.ToList.IndexOf(psMarketID) + 1
    End Function

    ''' <summary>The markets of one contract that pass the filter, in one MsgMarketDetailsMulti.</summary>
    Private Sub ProcessMarketFilter(poMsg As MsgMarketFilterRequest)
        Dim oAnswer As New MsgMarketDetailsMulti With {.ExchangeID = poMsg.ExchangeID, .ContractID = poMsg.ContractID, .FilterID = poMsg.FilterID, .Expired = poMsg.IncludeExpired}
        Dim oContract = moServer.Data.GetContract(poMsg.ExchangeID, poMsg.ContractID)
        If oContract IsNot Nothing Then
            For Each oMarket In oContract.Markets
                ' None asks for every market of the contract, Outright for the outrights, a strategy type for its spreads.
                If poMsg.StrategyType <> StrategyType.None AndAlso poMsg.StrategyType <> If(oMarket.StrategyType = StrategyType.None, StrategyType.Outright, oMarket.StrategyType) Then Continue For
                If poMsg.ExpiryDate <> 0 AndAlso oMarket.ExpiryDate <> poMsg.ExpiryDate Then Continue For
                If Not poMsg.IncludeExpired AndAlso oMarket.LastTradingDate < Date.UtcNow.Date Then Continue For
                oAnswer.Add(MarketDetails(oMarket))
            Next
        End If
        Send(oAnswer)
    End Sub

    ''' <summary>
    ''' The order types every market takes, as the client's OrderType bits (012 ServerEnums.vb):
    ''' the price types CheckOrder handles (Limit 1, Market 2, StopMarket 4, StopLimit 8), the time types
    ''' it fills or rests (ImmediateAndCancel 128, CompleteVolume 256, GoodTillCancelled 512, Day 65536) and MaxShow 1024.
    ''' </summary>
    Private Const MARKET_ORDER_TYPES As Integer = 1 Or 2 Or 4 Or 8 Or 128 Or 256 Or 512 Or 1024 Or 65536

    Private Function MarketDetails(poMarket As DataMarket) As MsgMarketDetails
        Dim oCon = poMarket.Contract
        Dim oMsg As New MsgMarketDetails With {
            .MarketID = poMarket.MarketID,
            .MarketIdent = MarketIdent(poMarket.MarketID),
            .ExchangeID = oCon.ExchangeID,
            .ContractID = oCon.ContractID,
            .ContractType = If(poMarket.CallPut = "", oCon.ContractType, CType([Enum].Parse(GetType(ContractType), poMarket.CallPut), ContractType)),
            .StrategyType = poMarket.StrategyType,
            .Description = poMarket.Description,
            .Details = If(poMarket.Strike = 0, "", poMarket.CallPut.Substring(0, 1) & poMarket.Strike.ToString(Globalization.CultureInfo.InvariantCulture)),
            .ExpiryDate = poMarket.ExpiryDate,
            .LastTradingDate = poMarket.LastTradingDate,
            .ActivationDate = Date.UtcNow.Date.AddYears(-1),
            .DelistDate = poMarket.LastTradingDate.AddDays(1),
            .ExchangeDelistDate = poMarket.LastTradingDate.AddDays(1),
            .Decimals = oCon.Decimals,
            .ClearingDecimals = oCon.Decimals,
            .RealDecimals = oCon.Decimals,
            .DisplayDecimals = oCon.Decimals,
            .PriceCode = "",
            .ClearingPriceCode = "",
            .MinPriceIncrement = New Price(oCon.MinPriceIncrement),
            .TickValue = oCon.TickValue,
            .ClearingTickValue = oCon.TickValue,
            .PointValue = oCon.PointValue,
            .UnderlyingMarketID = oCon.Underlying,
            .VolumeIncrement = 1,
            .OrderTypes = MARKET_ORDER_TYPES,
            .StrategyRatio = 1,
            .MaintMargin = oCon.Margin,
            .VTT = oCon.VTT}
        If poMarket.Strike <> 0 Then oMsg.StrikePrice = New Price(poMarket.Strike)
        For i As Integer = 0 To poMarket.Legs.Count - 1
            oMsg.Legs.Add(i, poMarket.Legs(i).Key.MarketID, poMarket.Legs(i).Value, "", "", Nothing, 0)
        Next
        Return oMsg
    End Function

    ''' <summary>Subscribes (snapshot at once, then updates as the book moves) or, with no depth buffer, unsubscribes.</summary>
    Private Sub ProcessDepthSubscribe(poMsg As MsgMarketDepthSubscribe)
        Dim oBook As MarketBook = Nothing
        If Not moServer.Books.TryGetValue(poMsg.MarketID, oBook) Then
            Send(New MsgMarketDepthSubscribeReject With {.MarketID = poMsg.MarketID, .Time = Date.UtcNow, .Reason = "Unknown market"})
            Return
        End If
        ' The client sets only the buffer: None ends the subscription.
        If poMsg.DepthBuffer = DepthBuffer.None Then
            moDepth.Remove(poMsg.MarketID)
            Return
        End If
        Dim oSub As New Subscription With {.Buffer = poMsg.DepthBuffer, .Levels = poMsg.DepthLevels}
        moDepth(poMsg.MarketID) = oSub
        SendDepth(oBook, oSub)
        Send(New MsgMarketSettlementD With {
            .MarketID = oBook.Market.MarketID, .MarketIdent = MarketIdent(oBook.Market.MarketID), .ExchangeID = oBook.Market.Contract.ExchangeID,
            .Time = Date.UtcNow, .TradeDate = Date.UtcNow.Date,
            .SettlementPrice = New Price(oBook.Settlement), .SettlementTime = Date.UtcNow.Date, .SettlementTradeDate = Date.UtcNow.Date.AddDays(-1)})
        SendHighLow(oBook, oSub)
    End Sub

    ''' <summary>Subscribes to (a snapshot at once, then one whenever the book changes) or leaves a market's order-by-order book.</summary>
    Private Sub ProcessMBOSubscribe(poMsg As MsgMarketByOrderSubscribe)
        Dim oBook As MarketBook = Nothing
        If Not moServer.Books.TryGetValue(poMsg.MarketID, oBook) Then
            Send(New MsgMarketByOrderReject With {.MarketID = poMsg.MarketID, .Time = Date.UtcNow, .Mode = MarketMode.Rejected})
            Return
        End If
        If Not poMsg.Subscribe Then
            moMBO.Remove(poMsg.MarketID)
            Return
        End If
        moMBO(poMsg.MarketID) = -1
        SendMBO(oBook)
    End Sub

    ''' <summary>
    ''' The book order by order: each of the other traders' price levels as one order, each client
    ''' order as its own (first in priority at its price, as the matching takes them).
    ''' </summary>
    Private Sub SendMBO(poBook As MarketBook)
        Dim oMsg As New MsgMarketByOrderSnapshot With {
            .MarketID = poBook.Market.MarketID, .Time = Date.UtcNow, .Mode = poBook.Mode, .LastSequence = CULng(poBook.ChangeCount)}
        For Each oSide In {New With {.Levels = poBook.Bids, .Side = BidOffer.Bid, .Base = 1UL << 40}, New With {.Levels = poBook.Offers, .Side = BidOffer.Offer, .Base = 2UL << 40}}
            For Each oLevel In oSide.Levels
                oMsg.Orders.Add(New MsgMarketByOrderSnapshot.Order With {
                    .OrderID = oSide.Base + CULng(Math.Round(oLevel.Key * 10000D)), .BidOffer = oSide.Side, .Price = New Price(oLevel.Key), .Volume = oLevel.Value, .Priority = 1})
            Next
        Next
        For Each oOrder In poBook.Orders.Where(Function(o) o.IsLimitWorking)
            oMsg.Orders.Add(New MsgMarketByOrderSnapshot.Order With {
                .OrderID = CULng(oOrder.ExchangeOrderID.Substring(2)), .BidOffer = If(oOrder.BuySell = BuySell.Buy, BidOffer.Bid, BidOffer.Offer),
                .Price = New Price(oOrder.LimitPrice.Value), .Volume = oOrder.WorkingVolume, .Priority = 0})
        Next
        oMsg.Orders.Sort()
        moMBO(poBook.Market.MarketID) = poBook.ChangeCount
        Send(oMsg)
    End Sub

    ''' <summary>Subscribes to (every market's best bid and offer at once, then each market as it changes) or leaves a contract's quotes.</summary>
    Private Sub ProcessContractQuoteSubscribe(poMsg As MsgContractQuoteSubscribe)
        Dim oContract = moServer.Data.GetContract(poMsg.ExchangeID, poMsg.ContractID)
        If oContract Is Nothing Then Return
        If Not poMsg.Subscribe Then
            For Each oMarket In oContract.Markets
                moQuotes.Remove(oMarket.MarketID)
            Next
            Return
        End If
        Dim oMsg As New MsgContractQuoteD With {.ExchangeID = oContract.ExchangeID, .ContractID = oContract.ContractID, .Group = poMsg.Group, .Mode = MarketMode.Open}
        For Each oMarket In oContract.Markets
            Dim oBook = moServer.Books(oMarket.MarketID)
            oMsg.Quotes.Add(Quote(oBook))
            moQuotes(oMarket.MarketID) = oBook.ChangeCount
        Next
        Send(oMsg)
        ' The quotes carry no settlements: a snapshot of the contract's markets brings them.
        Send(ContractSnapshot(oContract, "", poMsg.Group, SnapshotInclude.Settlement))
    End Sub

    ''' <summary>
    ''' A contract's markets as a snapshot (an answer to a request, or pushed with the quote feed):
    ''' each market's top of book and last trade, and always its settlement.
    ''' </summary>
    Private Function ContractSnapshot(poContract As DataContract, psRequestID As String, psGroup As String, penInclude As SnapshotInclude) As MsgContractSnapshotResponseD
        Dim oMsg As New MsgContractSnapshotResponseD With {
            .ExchangeID = poContract.ExchangeID, .ContractID = poContract.ContractID, .RequestID = psRequestID, .Group = psGroup, .StrategyType = CType(-1, StrategyType),
            .Include = penInclude Or SnapshotInclude.Settlement, .Mode = MarketMode.Open, .Result = 2, .Time = Date.UtcNow} ' Result 2: the client's SnapshotResult.Success
        For Each oMarket In poContract.Markets
            Dim oBook = moServer.Books(oMarket.MarketID)
            Dim oQuote = Quote(oBook)
            oMsg.Markets(oMarket.MarketID) = New MsgContractSnapshotResponseD.Market With {
                .MarketID = oMarket.MarketID, .Time = oQuote.Time, .Mode = oBook.Mode,
                .BidPrice = oQuote.BidPrice, .BidVolume = oQuote.BidVolume, .BidRealPrice = oQuote.BidRealPrice, .BidRealVolume = oQuote.BidRealVolume,
                .BestBidPrice = oQuote.BestBidPrice, .BestBidVolume = oQuote.BestBidVolume,
                .OfferPrice = oQuote.OfferPrice, .OfferVolume = oQuote.OfferVolume, .OfferRealPrice = oQuote.OfferRealPrice, .OfferRealVolume = oQuote.OfferRealVolume,
                .BestOfferPrice = oQuote.BestOfferPrice, .BestOfferVolume = oQuote.BestOfferVolume,
                .LastTradeTime = oQuote.LastTradeTime, .LastTradePrice = If(oBook.LastTradePrice.HasValue, New Price(oBook.LastTradePrice.Value), CType(Nothing, Price?)),
                .LastTradeVolume = oBook.LastTradeVolume, .TotalTradedVolume = oBook.TotalTradedVolume,
                .SettlementTime = Date.UtcNow.Date, .SettlementPrice = New Price(oBook.Settlement), .SettlementTradeDate = Date.UtcNow.Date.AddDays(-1)}
        Next
        Return oMsg
    End Function

    Private Shared Function Quote(poBook As MarketBook) As MsgContractQuoteD.Quote
        Dim oBid = poBook.GetDepth(BuySell.Buy, 1).FirstOrDefault
        Dim oOffer = poBook.GetDepth(BuySell.Sell, 1).FirstOrDefault
        Dim oQuote As New MsgContractQuoteD.Quote With {.MarketID = poBook.Market.MarketID, .Time = Date.UtcNow, .Mode = poBook.Mode}
        If oBid.Value > 0 Then
            oQuote.BidPrice = New Price(oBid.Key) : oQuote.BidVolume = oBid.Value
            oQuote.BidRealPrice = oQuote.BidPrice : oQuote.BidRealVolume = oBid.Value
            oQuote.BestBidPrice = oQuote.BidPrice : oQuote.BestBidVolume = oBid.Value
        End If
        If oOffer.Value > 0 Then
            oQuote.OfferPrice = New Price(oOffer.Key) : oQuote.OfferVolume = oOffer.Value
            oQuote.OfferRealPrice = oQuote.OfferPrice : oQuote.OfferRealVolume = oOffer.Value
            oQuote.BestOfferPrice = oQuote.OfferPrice : oQuote.BestOfferVolume = oOffer.Value
        End If
        If poBook.LastTradePrice.HasValue Then oQuote.LastTradeTime = Date.UtcNow
        Return oQuote
    End Function

    ''' <summary>The day's open, high and low, sent when they change.</summary>
    Private Sub SendHighLow(poBook As MarketBook, poSub As Subscription)
        If Not poBook.High.HasValue Then Return
        If poSub.SentHigh = poBook.High AndAlso poSub.SentLow = poBook.Low Then Return
        poSub.SentHigh = poBook.High
        poSub.SentLow = poBook.Low
        Send(New MsgMarketHighLowD With {
            .MarketID = poBook.Market.MarketID, .MarketIdent = MarketIdent(poBook.Market.MarketID),
            .Time = Date.UtcNow, .TradeDate = Date.UtcNow.Date,
            .OpenPrice = ToPrice(poBook.Open), .HighPrice = ToPrice(poBook.High), .LowPrice = ToPrice(poBook.Low)})
    End Sub

    Private Sub SendDepth(poBook As MarketBook, poSub As Subscription)
        Dim iLevels As Integer = If(poSub.Levels = DepthLevels.Level1, 1, 10)
        Dim oDepth As New MsgMarketDepthD.DepthData
        For Each oLevel In poBook.GetDepth(BuySell.Buy, iLevels)
            oDepth.Bids.Add(New MsgMarketDepthD.DepthLine(New Price(oLevel.Key), oLevel.Value, 1))
        Next
        For Each oLevel In poBook.GetDepth(BuySell.Sell, iLevels)
            oDepth.Offers.Add(New MsgMarketDepthD.DepthLine(New Price(oLevel.Key), oLevel.Value, 1))
        Next
        Dim oMsg As New MsgMarketDepthD With {
            .MarketID = poBook.Market.MarketID,
            .MarketIdent = MarketIdent(poBook.Market.MarketID),
            .Time = Date.UtcNow,
            .TradeDate = Date.UtcNow.Date}
        oMsg.SetDepth(oDepth)
        oMsg.SetMode(New MsgMarketDepthD.ModeData With {.Mode = poBook.Mode})
        oMsg.SetTrade(New MsgMarketDepthD.TradeData With {
            .LastTradePrice = If(poBook.LastTradePrice.HasValue, New Price(poBook.LastTradePrice.Value), CType(Nothing, Price?)),
            .LastTradeVolume = poBook.LastTradeVolume,
            .LastTradeTotalVolume = poBook.LastTradeVolume,
            .TotalTradedVolume = poBook.TotalTradedVolume,
            .Time = Date.UtcNow})
        oMsg.SetChangeBuffer(poSub.Buffer)
        oMsg.SetChangeLevel(poSub.Levels)
        poSub.SentChange = poBook.ChangeCount
        Send(oMsg)
    End Sub

    ''' <summary>The trades, then the new depth, of a subscribed market. Called under the server's lock.</summary>
    Friend Sub SendMarketUpdate(poBook As MarketBook, poTrades As List(Of BookTrade))
        If mbLoggedIn Then CheckAlerts(poBook)
        Dim iMBOSent As Integer
        If mbLoggedIn AndAlso moMBO.TryGetValue(poBook.Market.MarketID, iMBOSent) AndAlso iMBOSent <> poBook.ChangeCount Then SendMBO(poBook)
        Dim iQuoteSent As Integer
        If mbLoggedIn AndAlso moQuotes.TryGetValue(poBook.Market.MarketID, iQuoteSent) AndAlso iQuoteSent <> poBook.ChangeCount Then
            Dim oQuote As New MsgContractQuoteD With {.ExchangeID = poBook.Market.Contract.ExchangeID, .ContractID = poBook.Market.Contract.ContractID, .Mode = MarketMode.Open}
            oQuote.Quotes.Add(Quote(poBook))
            moQuotes(poBook.Market.MarketID) = poBook.ChangeCount
            Send(oQuote)
        End If
        ' The contract's trade feed: each market trade as it happens.
        If mbLoggedIn AndAlso moContractTrades.Contains(poBook.Market.Contract.ExchangeID & "|" & poBook.Market.Contract.ContractID) AndAlso poTrades.Any(Function(t) t.IsMarketTrade) Then
            Dim oTrades As New MsgContractTradeD2 With {.ExchangeID = poBook.Market.Contract.ExchangeID, .ContractID = poBook.Market.Contract.ContractID, .Mode = MarketMode.Open}
            For Each oTrade In poTrades.Where(Function(t) t.IsMarketTrade)
                oTrades.Items.Add(New MsgContractTradeD2.Trade With {.MarketID = poBook.Market.MarketID, .Time = oTrade.Time, .LastTradeTime = oTrade.Time,
                                  .LastTradePrice = New Price(oTrade.Price), .LastTradeVolume = oTrade.Volume, .TotalTradedVolume = oTrade.TotalTradedVolume,
                                  .AtBidOrOffer = If(oTrade.Aggressor = BuySell.Buy, BidOffer.Offer, BidOffer.Bid), .Mode = MarketMode.Open})
            Next
            Send(oTrades)
        End If
        Dim oSub As Subscription = Nothing
        If Not mbLoggedIn OrElse Not moDepth.TryGetValue(poBook.Market.MarketID, oSub) Then Return
        For Each oTrade In poTrades.Where(Function(t) t.IsMarketTrade)
            Send(New MsgMarketDepthTradeD With {
                .MarketID = poBook.Market.MarketID,
                .MarketIdent = MarketIdent(poBook.Market.MarketID),
                .Time = oTrade.Time,
                .TradeDate = oTrade.Time.Date,
                .LastTradePrice = New Price(oTrade.Price),
                .LastTradeVolume = oTrade.Volume,
                .TotalTradedVolume = oTrade.TotalTradedVolume,
                .AtBidOrOffer = If(oTrade.Aggressor = BuySell.Buy, BidOffer.Offer, BidOffer.Bid)})
        Next
        If oSub.SentChange <> poBook.ChangeCount Then SendDepth(poBook, oSub)
        SendHighLow(poBook, oSub)
    End Sub

#End Region

End Class
