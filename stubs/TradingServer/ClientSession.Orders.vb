' Stand-in trading server (stands in for the trading server these machines lack): contracts,
' accounts, positions and orders of one client connection.

Partial Public Class ClientSession

    Friend Function FollowsAccount(psAccountID As String) As Boolean
        Return mbLoggedIn AndAlso moUser.AccountIDs.Contains(psAccountID)
    End Function

    Private Sub ProcessOrderMessage(poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.OrderSubmission2
                ProcessSubmission(CType(poMessage, MsgOrderSubmission2))
            Case MessageType.OrderRevision2
                ProcessRevision(CType(poMessage, MsgOrderRevision2))
            Case MessageType.OrderPull2
                ProcessPull(CType(poMessage, MsgOrderPull2))
            Case MessageType.OrderStatusRequest
                ProcessStatusRequest(CType(poMessage, MsgOrderStatusRequest))
            Case MessageType.OrderHistoryRequest
                ProcessOrderHistory(CType(poMessage, MsgOrderHistoryRequest))
            Case MessageType.OrderTag
                ProcessOrderTag(CType(poMessage, MsgOrderTag))
            Case Else
                Trace.WriteLine("ClientSession: " & poMessage.MessageType.ToString & " not handled", "TradingServer")
        End Select
    End Sub

#Region " Contracts "

    ''' <summary>Every contract of the data file, pushed after the login answer (the client never asks), and their currencies (all at rate 1).</summary>
    Private Sub SendContracts()
        For Each sCurrency In moServer.Data.Contracts.Select(Function(c) c.Currency).Union(moServer.Data.Accounts.Values.Select(Function(a) a.Currency)).Distinct
            Send(New MsgAccountCurrency With {.Currency = sCurrency, .Rate = 1D, .ImportFactor = 1D})
        Next
        For Each oContract In moServer.Data.Contracts
            Dim oMsg As New MsgContractDetails2 With {
                .ExchangeID = oContract.ExchangeID,
                .ContractID = oContract.ContractID,
                .ContractType = oContract.ContractType,
                .Description = oContract.Description,
                .Currency = oContract.Currency,
                .ClearingCode = oContract.ContractID,
                .FloorCode = oContract.ContractID,
                .ClearingExchange = oContract.ExchangeID,
                .MarketDataType = MarketDataType.Simulated}
            ' An option contract names its underlying future as the client looks it up: an EFP relation of priority 5, in force now.
            Dim oUnderlying = moServer.Data.Contracts.FirstOrDefault(Function(c) c.Markets.Any(Function(m) m.MarketID = oContract.Underlying))
            If oUnderlying IsNot Nothing Then
                oMsg.Relations.Add(New MsgContractDetails2.Relation With {.Priority = 5, .ExchangeID = oUnderlying.ExchangeID, .ContractID = oUnderlying.ContractID,
                                   .ContractType = ContractType.InterCommodityEFP, .StartDate = Date.UtcNow.AddYears(-1), .EndDate = Date.UtcNow.AddYears(10)})
            End If
            ' A future names the option contracts on its markets as the client finds a future's options: option relations of priority 5 and up (one a priority, the client keys them by it).
            For Each oOptions In moServer.Data.Contracts.Where(Function(c) oContract.Markets.Any(Function(m) m.MarketID = c.Underlying))
                oMsg.Relations.Add(New MsgContractDetails2.Relation With {.Priority = 5 + oMsg.Relations.Count, .ExchangeID = oOptions.ExchangeID, .ContractID = oOptions.ContractID,
                                   .ContractType = ContractType.Option, .StartDate = Date.UtcNow.AddYears(-1), .EndDate = Date.UtcNow.AddYears(10)})
            Next
            Send(oMsg)
        Next
    End Sub

#End Region

#Region " Accounts "

    ''' <summary>The user's account list, then each account's details and snapshot (balance, positions, working orders).</summary>
    Private Sub SendAccounts()
        Send(New MsgUserAccounts With {.UserID = moUser.UserID, .Username = moUser.Username, .Accounts = New List(Of String)(moUser.AccountIDs)})
        For Each sAccountID In moUser.AccountIDs
            Dim oAccount As AccountState = Nothing
            If Not moServer.Accounts.TryGetValue(sAccountID, oAccount) Then Continue For
            Send(New MsgAccountDetails With {
                .AccountID = oAccount.Data.AccountID,
                .Account = oAccount.Data.AccountNumber,
                .AccountName = oAccount.Data.Description,
                .DisplayName = oAccount.Data.Description,
                .Enabled = AccountEnabled.Enabled,
                .FirmID = moServer.Data.FirmID,
                .Firm = moServer.Data.Firm,
                .ParentFirmID = moServer.Data.ParentFirmID,
                .Mode = AccountMode.Test,
                .OrderRouting = True})
            Dim oSnapshot As New MsgAccountSnapshot With {.AccountID = sAccountID}
            oSnapshot.Add(AccountUpdate(oAccount))
            For Each oPosition In oAccount.Positions.Values
                oSnapshot.Add(PositionUpdate(oAccount, oPosition))
            Next
            ' The day's orders, working or done, each with its fills.
            For Each oGroup In oAccount.Orders.Values.Where(Function(o) o.Market IsNot Nothing).GroupBy(Function(o) o.Market.MarketID)
                Dim oMulti As New MsgOrderUpdateMultiD With {.AccountID = sAccountID, .MarketID = oGroup.Key}
                For Each oOrder In oGroup
                    oMulti.Add(OrderUpdate(oOrder, OrderChange.SubmitSuccess, ""))
                Next
                oSnapshot.Add(oMulti)
            Next
            Send(oSnapshot)
        Next
    End Sub

    Private Function AccountUpdate(poAccount As AccountState) As MsgAccountUpdate2
        Return New MsgAccountUpdate2 With {
            .AccountID = poAccount.Data.AccountID,
            .Status = AccountStatus.Unrestricted,
            .Balance = poAccount.Data.Balance,
            .Margin = poAccount.Margin,
            .MarginTime = Date.UtcNow,
            .RPL = poAccount.RealisedPL}
    End Function

    Private Function PositionUpdate(poAccount As AccountState, poPosition As PositionState) As MsgAccountPosition2
        Dim oMarket = poPosition.Market
        Dim oMsg As New MsgAccountPosition2 With {
            .AccountID = poAccount.Data.AccountID,
            .ExchangeID = oMarket.Contract.ExchangeID,
            .ContractID = oMarket.Contract.ContractID,
            .MarketID = oMarket.MarketID}
        oMsg.Buys = poPosition.Buys
        oMsg.Sells = poPosition.Sells
        oMsg.DayBuys = poPosition.Buys
        oMsg.DaySells = poPosition.Sells
        oMsg.WorkingBuys = poAccount.WorkingVolume(oMarket.MarketID, BuySell.Buy)
        oMsg.WorkingSells = poAccount.WorkingVolume(oMarket.MarketID, BuySell.Sell)
        oMsg.RPL = CDbl(poPosition.RealisedPL)
        oMsg.Margin = CDbl(poPosition.Margin)
        oMsg.TradeDate = Date.UtcNow.Date
        oMsg.TotalOpenVolume = Math.Abs(poPosition.Net)
        oMsg.AverageOpenPrice(Nothing) = New Price(poPosition.AverageOpenPrice)
        oMsg.TotalOpenPrice(Nothing) = New Price(poPosition.AverageOpenPrice * Math.Abs(poPosition.Net))
        oMsg.TotalBuyFillPrice(Nothing) = New Price(poPosition.BuyValue)
        oMsg.TotalSellFillPrice(Nothing) = New Price(poPosition.SellValue)
        oMsg.DayTotalBuyFillPrice(Nothing) = New Price(poPosition.BuyValue)
        oMsg.DayTotalSellFillPrice(Nothing) = New Price(poPosition.SellValue)
        Return oMsg
    End Function

#End Region

#Region " Orders "

    Private Function OwnAccount(psAccountID As String) As AccountState
        Dim oAccount As AccountState = Nothing
        If moUser.AccountIDs.Contains(psAccountID) AndAlso moServer.Accounts.TryGetValue(psAccountID, oAccount) Then Return oAccount
        Return Nothing
    End Function

    ''' <summary>Why an order cannot be taken, or "" when it can.</summary>
    Private Function CheckOrder(poAccount As AccountState, poBook As MarketBook, poOrder As MsgOrderSubmission2.Order) As String
        If poAccount Is Nothing Then Return "Unknown account"
        If poBook Is Nothing Then Return "Unknown market"
        If Not moUser.Roles.Contains("|Trading|") Then Return "User may not trade"
        If poOrder.Volume <= 0 Then Return "Volume must be positive"
        If poOrder.BuySell <> BuySell.Buy AndAlso poOrder.BuySell <> BuySell.Sell Then Return "Buy or sell?"
        If poAccount.Orders.ContainsKey(poOrder.UniqueID) Then Return "Duplicate order ID"
        Select Case poOrder.PriceType
            Case PriceType.Market
            Case PriceType.Limit
                If Not poOrder.LimitPrice.HasValue Then Return "Limit price missing"
            Case PriceType.StopMarket
                If Not poOrder.StopPrice.HasValue Then Return "Stop price missing"
            Case PriceType.StopLimit
                If Not poOrder.LimitPrice.HasValue OrElse Not poOrder.StopPrice.HasValue Then Return "Stop or limit price missing"
            Case Else
                Return "Price type " & poOrder.PriceType.ToString & " not supported"
        End Select
        For Each oPrice In {poOrder.LimitPrice, poOrder.StopPrice}
            If oPrice.HasValue AndAlso Not OnTick(poBook, oPrice.Value.Value) Then Return "Price " & oPrice.Value.Value & " is not on a tick"
        Next
        Return ""
    End Function

    Private Shared Function OnTick(poBook As MarketBook, pdPrice As Decimal) As Boolean
        Return poBook.StepPrice(poBook.StepPrice(pdPrice, 1), -1) = pdPrice AndAlso
            (poBook.Market.Contract.VTT <> "" OrElse pdPrice Mod poBook.Market.Contract.MinPriceIncrement = 0)
    End Function

    ''' <summary>
    ''' Each order is acknowledged (or rejected) with a full order update; once all are registered
    ''' (so that a fill of an OCO order cancels every other order of the submission), each is matched
    ''' against the book: what it fills is sent as trades with the new position and account balance.
    ''' </summary>
    Private Sub ProcessSubmission(poMsg As MsgOrderSubmission2)
        Dim oAccount = OwnAccount(poMsg.AccountID)
        Dim oBook As MarketBook = Nothing
        moServer.Books.TryGetValue(poMsg.MarketID, oBook)
        Dim oOco As List(Of ServerOrder) = If(poMsg.OrderLink = OrderLink.OCO, New List(Of ServerOrder), Nothing)
        Dim oAccepted As New List(Of ServerOrder)
        For Each oItem As MsgOrderSubmission2.Order In poMsg.Orders
            Dim oOrder As New ServerOrder With {
                .UniqueID = oItem.UniqueID,
                .ExchangeOrderID = moServer.NextExchangeOrderID,
                .AccountID = poMsg.AccountID,
                .Market = If(oBook Is Nothing, Nothing, oBook.Market),
                .BuySell = oItem.BuySell,
                .PriceType = oItem.PriceType,
                .TimeType = oItem.TimeType,
                .OpenClose = oItem.OpenClose,
                .Volume = oItem.Volume,
                .MaxShow = oItem.MaxShow,
                .LimitPrice = If(oItem.LimitPrice.HasValue, oItem.LimitPrice.Value.Value, CType(Nothing, Decimal?)),
                .StopPrice = If(oItem.StopPrice.HasValue, oItem.StopPrice.Value.Value, CType(Nothing, Decimal?)),
                .Tag = oItem.Tag,
                .ActivationDetails = oItem.ActivationDetails,
                .Status = If(HoldsOrder(oItem.ActivationDetails), OrderStatus.Inactive, OrderStatus.Working),
                .OrderLink = poMsg.OrderLink,
                .OrdersLinked = poMsg.OrdersLinked,
                .Username = moUser.Username,
                .UserID = moUser.UserID,
                .Session = Me,
                .Triggered = Not (oItem.PriceType = PriceType.StopMarket OrElse oItem.PriceType = PriceType.StopLimit)}
            If HoldsExit(poMsg, oAccount, oOrder) Then Continue For
            Dim sReject As String = CheckOrder(oAccount, oBook, oItem)
            ' A valid order on a market the data file marks RejectOrders is rejected by the exchange:
            ' that answer keeps the Rejected status, the server's own checks finish the order.
            Dim bExchangeReject As Boolean = sReject = "" AndAlso oBook.Market.RejectOrders <> ""
            If bExchangeReject Then sReject = oBook.Market.RejectOrders
            If sReject <> "" Then
                oOrder.Status = OrderStatus.Rejected
                Dim oMulti As New MsgOrderUpdateMultiD With {.AccountID = poMsg.AccountID, .MarketID = poMsg.MarketID}
                Dim oUpdate = OrderUpdate(oOrder, OrderChange.SubmitReject, sReject, poMsg.MarketID)
                If bExchangeReject Then oUpdate.Status = OrderStatus.Rejected
                oMulti.Add(oUpdate)
                Send(oMulti)
                Continue For
            End If
            oAccount.Orders(oOrder.UniqueID) = oOrder
            If oOco IsNot Nothing Then oOco.Add(oOrder) : oOrder.OcoGroup = oOco
            RecordHistory(oOrder, OrderChange.SubmitSuccess, "")
            SendOrderUpdate(oAccount, OrderUpdate(oOrder, OrderChange.SubmitSuccess, ""))
            oAccepted.Add(oOrder)
        Next
        For Each oOrder In oAccepted
            ' A queued order stays out of the book, and an OCO order that another's fill on arrival cancelled is not matched.
            If oOrder.Status = OrderStatus.Inactive OrElse oOrder.Status = OrderStatus.Finished Then Continue For
            MatchOrder(oAccount, oBook, oOrder)
        Next
    End Sub

    ''' <summary>Puts the order into its book, where it fills what it can; what an immediate order leaves is cancelled.</summary>
    Private Sub MatchOrder(poAccount As AccountState, poBook As MarketBook, poOrder As ServerOrder)
        moServer.PublishMarket(poBook, poBook.Submit(poOrder))
        If poOrder.CancelledByServer Then
            RecordHistory(poOrder, OrderChange.Cancelled, "Remainder of an immediate order cancelled")
            SendOrderUpdate(poAccount, OrderUpdate(poOrder, OrderChange.Cancelled, "Remainder of an immediate order cancelled"))
        End If
    End Sub

    ''' <summary>A working order takes a new volume, limit, stop or show volume; a finished one cannot be revised.</summary>
    Private Sub ProcessRevision(poMsg As MsgOrderRevision2)
        Dim oAccount = OwnAccount(poMsg.AccountID)
        For Each oItem As MsgOrderRevision2.Order In poMsg.Orders
            If ReviseQueued(oAccount, oItem) Then Continue For
            Dim oOrder As ServerOrder = Nothing
            Dim sFail As String = ""
            If oAccount Is Nothing OrElse Not oAccount.Orders.TryGetValue(oItem.UniqueID, oOrder) Then
                sFail = "Unknown order"
            ElseIf oOrder.WorkingVolume = 0 Then
                sFail = "Order is not working"
            ElseIf oItem.Volume <= oOrder.FilledVolume Then
                sFail = "Volume must exceed the filled volume"
            ElseIf oItem.LimitPrice.HasValue AndAlso Not OnTick(moServer.Books(oOrder.Market.MarketID), oItem.LimitPrice.Value.Value) Then
                sFail = "Price is not on a tick"
            End If
            If sFail <> "" Then
                SendFailed(poMsg.AccountID, poMsg.MarketID, oItem.UniqueID, OrderChange.ReviseFailed, sFail)
                Continue For
            End If
            oOrder.Volume = oItem.Volume
            oOrder.MaxShow = oItem.MaxShow
            If oItem.LimitPrice.HasValue Then oOrder.LimitPrice = oItem.LimitPrice.Value.Value
            If oItem.StopPrice.HasValue Then oOrder.StopPrice = oItem.StopPrice.Value.Value
            oOrder.Revision += 1
            oOrder.ChangeTime = Date.UtcNow
            RecordHistory(oOrder, OrderChange.RevisionSuccess, "")
            SendOrderUpdate(oAccount, OrderUpdate(oOrder, OrderChange.RevisionSuccess, ""))
            Dim oBook = moServer.Books(oOrder.Market.MarketID)
            moServer.PublishMarket(oBook, oBook.Revised(oOrder))
        Next
    End Sub

    ''' <summary>A working order is taken out of the book; pulling a finished or unknown one fails.</summary>
    Private Sub ProcessPull(poMsg As MsgOrderPull2)
        Dim oAccount = OwnAccount(poMsg.AccountID)
        For i As Integer = 0 To poMsg.Count - 1
            Dim oItem As MsgOrderPull2.Order = poMsg.Item(i)
            Dim oOrder As ServerOrder = Nothing
            If oAccount Is Nothing OrElse Not oAccount.Orders.TryGetValue(oItem.UniqueID, oOrder) OrElse (oOrder.WorkingVolume = 0 AndAlso oOrder.Status <> OrderStatus.Inactive) Then
                SendFailed(poMsg.AccountID, poMsg.MarketID, oItem.UniqueID, OrderChange.DeleteFailed, "Order is not working")
                Continue For
            End If
            PullOrder(oAccount, oOrder, OrderChange.DeleteSuccess, "")
        Next
    End Sub

    ''' <summary>Takes a working order out of its book, finished, and tells the account's sessions.</summary>
    Friend Sub PullOrder(poAccount As AccountState, poOrder As ServerOrder, penChange As OrderChange, psDetail As String)
        poOrder.Status = OrderStatus.Finished
        poOrder.ChangeTime = Date.UtcNow
        Dim oBook = moServer.Books(poOrder.Market.MarketID)
        oBook.Remove(poOrder)
        RecordHistory(poOrder, penChange, psDetail)
        SendOrderUpdate(poAccount, OrderUpdate(poOrder, penChange, psDetail))
        moServer.PublishMarket(oBook, New List(Of BookTrade))
        poOrder.Session.FollowEntry(poAccount, poOrder)
    End Sub

    Private Sub ProcessStatusRequest(poMsg As MsgOrderStatusRequest)
        Dim oAccount = OwnAccount(poMsg.AccountID)
        For Each oItem As MsgOrderStatusRequest.Order In poMsg.Orders
            Dim oOrder As ServerOrder = Nothing
            If oAccount Is Nothing OrElse Not oAccount.Orders.TryGetValue(oItem.UniqueID, oOrder) Then
                SendFailed(poMsg.AccountID, poMsg.MarketID, oItem.UniqueID, OrderChange.Failed, "Unknown order")
                Continue For
            End If
            Dim oStatus As New MsgOrderUpdateStatusD With {
                .UniqueID = oOrder.UniqueID, .AccountID = oOrder.AccountID, .MarketID = oOrder.Market.MarketID,
                .Change = OrderChange.NewStatus, .Status = oOrder.Status, .ResponsePending = ResponsePending.None,
                .Time = oOrder.ChangeTime, .ExchangeTime = oOrder.ChangeTime,
                .CurrentVolume = oOrder.Volume, .NewVolume = oOrder.Volume, .WorkingVolume = oOrder.WorkingVolume,
                .CurrentMaxShow = oOrder.MaxShow, .NewMaxShow = oOrder.MaxShow,
                .CurrentLimitPrice = ToPrice(oOrder.LimitPrice), .NewLimitPrice = ToPrice(oOrder.LimitPrice),
                .CurrentStopPrice = ToPrice(oOrder.StopPrice), .NewStopPrice = ToPrice(oOrder.StopPrice),
                .PriceType = oOrder.PriceType, .TimeType = oOrder.TimeType,
                .ExchangeOrderID = oOrder.ExchangeOrderID, .UserID = moUser.UserID, .UserName = oOrder.Username,
                .Tag = oOrder.Tag, .SequenceOrder = oOrder.Revision, .ActivationType = ActivationOf(oOrder), .ActivationDetails = oOrder.ActivationDetails}
            SendOrderUpdate(oAccount, oStatus)
        Next
    End Sub

    ''' <summary>Notes an order's change in its history (the answer to an order history request).</summary>
    Friend Shared Sub RecordHistory(poOrder As ServerOrder, penChange As OrderChange, psDetail As String, Optional poTrade As BookTrade = Nothing)
        poOrder.History.Add(New MsgOrderHistoryItem2 With {
            .UniqueID = poOrder.UniqueID,
            .ExchangeID = If(poOrder.Market Is Nothing, "", poOrder.Market.Contract.ExchangeID),
            .BuySell = poOrder.BuySell,
            .PriceType = poOrder.PriceType,
            .TimeType = poOrder.TimeType,
            .OpenClose = poOrder.OpenClose,
            .Change = penChange,
            .Status = If(poOrder.Status = OrderStatus.Rejected, OrderStatus.Finished, poOrder.Status),
            .StatusDetail = psDetail,
            .Time = If(poTrade Is Nothing, Date.UtcNow, poTrade.Time),
            .SubmitTime = poOrder.SubmitTime,
            .ExchangeTime = If(poTrade Is Nothing, Date.UtcNow, poTrade.Time),
            .TradeDate = poOrder.SubmitTime.Date,
            .CurrentVolume = poOrder.Volume,
            .NewVolume = poOrder.Volume,
            .WorkingVolume = poOrder.WorkingVolume,
            .TotalFillVolume = poOrder.FilledVolume,
            .CurrentMaxShow = poOrder.MaxShow,
            .NewMaxShow = poOrder.MaxShow,
            .CurrentLimitPrice = ToPrice(poOrder.LimitPrice),
            .NewLimitPrice = ToPrice(poOrder.LimitPrice),
            .CurrentStopPrice = ToPrice(poOrder.StopPrice),
            .NewStopPrice = ToPrice(poOrder.StopPrice),
            .ExchangeOrderID = poOrder.ExchangeOrderID,
            .UserID = poOrder.UserID,
            .Username = poOrder.Username})
    End Sub

    ''' <summary>The recorded changes of one of the user's orders.</summary>
    Private Sub ProcessOrderHistory(poMsg As MsgOrderHistoryRequest)
        For Each sAccountID In moUser.AccountIDs
            Dim oOrder As ServerOrder = Nothing
            If moServer.Accounts(sAccountID).Orders.TryGetValue(poMsg.UniqueID, oOrder) Then
                Dim oAnswer As New MsgOrderHistory2 With {.AccountID = sAccountID, .MarketID = oOrder.Market.MarketID, .UniqueID = oOrder.UniqueID}
                oAnswer.AddRange(oOrder.History)
                Send(oAnswer)
                Return
            End If
        Next
        Send(New MsgOrderHistory2 With {.AccountID = poMsg.AccountID, .MarketID = poMsg.MarketID, .UniqueID = poMsg.UniqueID})
    End Sub

    ''' <summary>A working order takes a new tag.</summary>
    Private Sub ProcessOrderTag(poMsg As MsgOrderTag)
        Dim oAccount = OwnAccount(poMsg.AccountID)
        Dim oOrder As ServerOrder = Nothing
        If oAccount Is Nothing OrElse Not oAccount.Orders.TryGetValue(poMsg.UniqueID, oOrder) Then
            SendFailed(poMsg.AccountID, poMsg.MarketID, poMsg.UniqueID, OrderChange.ChangeFailed, "Unknown order")
            Return
        End If
        oOrder.Tag = poMsg.Tag
        RecordHistory(oOrder, OrderChange.Changed, "Tag")
        SendOrderUpdate(oAccount, OrderUpdate(oOrder, OrderChange.Changed, ""))
    End Sub

    Private Sub SendFailed(psAccountID As String, psMarketID As String, psUniqueID As String, penChange As OrderChange, psReason As String)
        Dim oMulti As New MsgOrderUpdateMultiD With {.AccountID = psAccountID, .MarketID = psMarketID}
        oMulti.Add(New MsgOrderUpdateFailedD With {
            .UniqueID = psUniqueID, .AccountID = psAccountID, .MarketID = psMarketID,
            .Change = penChange, .StatusDetail = psReason, .ResponsePending = ResponsePending.None,
            .Time = Date.UtcNow, .ExchangeTime = Date.UtcNow})
        Send(oMulti)
    End Sub

    ''' <summary>Sends one order's update to every session that follows the account.</summary>
    Private Sub SendOrderUpdate(poAccount As AccountState, poUpdate As MsgOrderUpdateBaseD)
        For Each oSession In moServer.Sessions
            If oSession.FollowsAccount(poAccount.Data.AccountID) Then
                Dim oMulti As New MsgOrderUpdateMultiD With {.AccountID = poUpdate.AccountID, .MarketID = poUpdate.MarketID}
                oMulti.Add(poUpdate)
                oSession.Send(oMulti)
                ' The working volume on the order's side of the position has changed.
                If poAccount.Positions.ContainsKey(poUpdate.MarketID) OrElse poAccount.WorkingVolume(poUpdate.MarketID, BuySell.Buy) + poAccount.WorkingVolume(poUpdate.MarketID, BuySell.Sell) > 0 Then
                    oSession.Send(PositionUpdate(poAccount, poAccount.GetPosition(moServer.Data.Markets(poUpdate.MarketID))))
                End If
            End If
        Next
    End Sub

    Private Shared Function ToPrice(pdValue As Decimal?) As Price?
        If pdValue.HasValue Then Return New Price(pdValue.Value)
        Return Nothing
    End Function

    ''' <summary>The full state of an order, with all its fills.</summary>
    Private Function OrderUpdate(poOrder As ServerOrder, penChange As OrderChange, psDetail As String, Optional psMarketID As String = Nothing) As MsgOrderUpdateD
        Dim sMarketID As String = If(poOrder.Market Is Nothing, psMarketID, poOrder.Market.MarketID)
        Dim oMsg As New MsgOrderUpdateD With {
            .UniqueID = poOrder.UniqueID,
            .AccountID = poOrder.AccountID,
            .MarketID = sMarketID,
            .ExchangeID = If(poOrder.Market Is Nothing, "", poOrder.Market.Contract.ExchangeID),
            .BuySell = poOrder.BuySell,
            .PriceType = poOrder.PriceType,
            .TimeType = poOrder.TimeType,
            .OpenClose = poOrder.OpenClose,
            .Change = penChange,
            .Status = If(poOrder.Status = OrderStatus.Rejected, OrderStatus.Finished, poOrder.Status),
            .StatusDetail = psDetail,
            .ResponsePending = ResponsePending.None,
            .Time = poOrder.ChangeTime,
            .SubmitTime = poOrder.SubmitTime,
            .ExchangeTime = poOrder.ChangeTime,
            .TradeDate = Date.UtcNow.Date,
            .CurrentVolume = poOrder.Volume,
            .NewVolume = poOrder.Volume,
            .WorkingVolume = poOrder.WorkingVolume,
            .TotalFillVolume = poOrder.FilledVolume,
            .CurrentMaxShow = poOrder.MaxShow,
            .NewMaxShow = poOrder.MaxShow,
            .CurrentLimitPrice = ToPrice(poOrder.LimitPrice),
            .NewLimitPrice = ToPrice(poOrder.LimitPrice),
            .CurrentStopPrice = ToPrice(poOrder.StopPrice),
            .NewStopPrice = ToPrice(poOrder.StopPrice),
            .ExchangeOrderID = poOrder.ExchangeOrderID,
            .UserID = moUser.UserID,
            .UserName = poOrder.Username,
            .Tag = poOrder.Tag,
            .ActivationType = ActivationOf(poOrder),
            .ActivationDetails = poOrder.ActivationDetails,
            .OrderLink = poOrder.OrderLink,
            .OrdersLinked = poOrder.OrdersLinked,
            .SequenceOrder = poOrder.Revision}
        Dim iSeq As Integer = 0
        Dim iFilled As Integer = 0
        For Each oFill In poOrder.Fills
            iSeq += 1
            iFilled += oFill.Volume
            oMsg.Trades.Add(iSeq, oFill.Volume, New Price(oFill.Price), poOrder.Volume - iFilled, oFill.Time, oFill.TradeID, oFill.Time, "", "", oFill.Time.Date)
        Next
        Return oMsg
    End Function

    ''' <summary>
    ''' An account's fills in one market: a trade update per fill, then the position and the account
    ''' balance they changed. Called under the server's lock.
    ''' </summary>
    Friend Sub SendFills(poAccount As AccountState, poBook As MarketBook, poOrders As List(Of ServerOrder), poTrades As List(Of BookTrade))
        Dim oMulti As New MsgOrderUpdateMultiD With {.AccountID = poAccount.Data.AccountID, .MarketID = poBook.Market.MarketID}
        For Each oTrade In poTrades
            Dim oOrder = oTrade.Order
            Dim iFilledUpTo As Integer = oOrder.Fills.TakeWhile(Function(f) f IsNot oTrade).Sum(Function(f) f.Volume) + oTrade.Volume
            ' The order's last fill so far carries its current state (finished, or a remainder cancelled).
            Dim bLast As Boolean = iFilledUpTo = oOrder.FilledVolume
            oMulti.Add(New MsgOrderUpdateTradeD With {
                .UniqueID = oOrder.UniqueID,
                .AccountID = oOrder.AccountID,
                .MarketID = poBook.Market.MarketID,
                .Change = If(iFilledUpTo = oOrder.Volume, OrderChange.Filled, OrderChange.PartialFill),
                .Status = If(bLast AndAlso oOrder.Status = OrderStatus.Finished, OrderStatus.Finished, OrderStatus.Working),
                .ResponsePending = ResponsePending.None,
                .Time = oTrade.Time,
                .ExchangeTime = oTrade.Time,
                .TradeDate = oTrade.Time.Date,
                .Volume = oTrade.Volume,
                .Price = New Price(oTrade.Price),
                .ResidualVolume = oOrder.Volume - iFilledUpTo,
                .TotalFillVolume = iFilledUpTo,
                .WorkingVolume = If(bLast AndAlso oOrder.Status = OrderStatus.Finished, 0, oOrder.Volume - iFilledUpTo),
                .ExchangeTradeID = oTrade.TradeID,
                .SequenceOrder = oOrder.Fills.IndexOf(oTrade) + 1})
        Next
        Send(oMulti)
        Send(PositionUpdate(poAccount, poAccount.GetPosition(poBook.Market)))
        Send(AccountUpdate(poAccount))
    End Sub

#End Region

End Class
