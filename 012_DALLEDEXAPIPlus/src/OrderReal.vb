' Keeps one order's live state in a single MsgOrderUpdateD message and exposes it through the
' Order overrides, mostly by returning the matching message field. Outbound work runs in two
' steps: a Create* method writes the requested values and a pending response state into that
' message, then the matching Add*Order method copies them into an outgoing submission, revision,
' pull or status request message. Inbound updates go through the Process* methods, which either
' replace the whole message or patch selected fields, rebuild or extend the trade collections, and
' raise order, fill or history events. A timer started by AddSubmissionOrder is read back in
' CheckPerformance when a pending response clears, feeding host speed statistics and this order's
' submission speed.
Imports DALLEDEX.Messages

Public Class OrderReal
  Inherits Order

  ''' <summary>
  ''' Holds nearly all order state: the properties below read from it, the Create* methods write
  ''' requested values into it, and ProcessOrderUpdate swaps in a whole new instance, so a reference
  ''' taken earlier can go stale.
  ''' </summary>
  Private moUpdateMessage As New MsgOrderUpdateD
  ''' <summary>
  ''' Set only by AddSubmissionOrder and cleared by CheckPerformance once it has been read, so it is
  ''' Nothing except between a submission being built and the first response that clears the pending
  ''' state.
  ''' </summary>
  Private moPerformanceTimer As PerformanceTimer
  ''' <summary>
  ''' Created at the end of the constructor on both construction paths, then updated from local
  ''' timing in CheckPerformance and from server figures in ProcessOrderPerformance.
  ''' </summary>
  Private moSubmissionSpeed As OrderSpeedReal

  ''' <summary>
  ''' Hands out the live message object itself rather than a copy, so changes made through it alter
  ''' this order's state directly.
  ''' </summary>
  Friend ReadOnly Property MsgOrderUpdate As MsgOrderUpdateD
    Get
      Return moUpdateMessage
    End Get
  End Property

  Public Overrides ReadOnly Property AccountCode As AccountCode
    Get
      Return moUpdateMessage.AccountCode
    End Get
  End Property

  Public Overrides ReadOnly Property AccountNumber As String
    Get
      Return moUpdateMessage.AccountNumber
    End Get
  End Property

  Public Overrides ReadOnly Property AccountSvr As String
    Get
      Return moUpdateMessage.AccountSvr
    End Get
  End Property

  ''' <summary>
  ''' Builds a new Activation on every read from the stored type and details, with the last argument
  ''' fixed to an empty string.
  ''' </summary>
  Public Overrides ReadOnly Property Activation As Activation
    Get
      Return New Activation(Me.Market, moUpdateMessage.ActivationType, moUpdateMessage.ActivationDetails, "")
    End Get
  End Property

  Public Overrides ReadOnly Property AppID As String
    Get
      Return moUpdateMessage.AppID
    End Get
  End Property

  Public Overrides ReadOnly Property AppName As String
    Get
      Return moUpdateMessage.AppName
    End Get
  End Property

  Public Overrides ReadOnly Property BillingFee As BillingFee
    Get
      Return moUpdateMessage.BillingFee
    End Get
  End Property

  Public Overrides ReadOnly Property BuySell As BuySell
    Get
      Return moUpdateMessage.BuySell
    End Get
  End Property

  Public Overrides ReadOnly Property Change As OrderChange
    Get
      Return moUpdateMessage.Change
    End Get
  End Property

  Public Overrides ReadOnly Property CTI As CTI
    Get
      Return moUpdateMessage.CTI
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing whenever HasLimitPrice rejects the current PriceType, so a limit value still
  ''' stored in the message is hidden while the order type carries no limit.
  ''' </summary>
  Public Overrides ReadOnly Property CurrentLimitPrice As Price?
    Get
      If HasLimitPrice(PriceType) Then
        Return moUpdateMessage.CurrentLimitPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Same gate as CurrentLimitPrice, using HasStopPrice, so a stop value left in the message is
  ''' hidden whenever the current type has no stop.
  ''' </summary>
  Public Overrides ReadOnly Property CurrentStopPrice As Price?
    Get
      If HasStopPrice(PriceType) Then
        Return moUpdateMessage.CurrentStopPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Stop is checked before limit, so an order for which both IsStop and IsLimit hold reports its
  ''' stop price; the result can still be Nothing if the called property's price-type gate rejects
  ''' it.
  ''' </summary>
  Public Overrides ReadOnly Property ActionPrice As Price?
    Get
      If IsStop Then
        Return CurrentStopPrice
      ElseIf IsLimit Then
        Return CurrentLimitPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Changed by status updates, full updates and failed deletes; CreateSubmit and CreateRevise only
  ''' touch NewVolume, so this stays at the confirmed value while a request is pending.
  ''' </summary>
  Public Overrides ReadOnly Property CurrentVolume As Integer
    Get
      Return moUpdateMessage.CurrentVolume
    End Get
  End Property

  Public Overrides ReadOnly Property CustomerReference As String
    Get
      Return moUpdateMessage.CustomerReference
    End Get
  End Property
  Public Overrides ReadOnly Property CustOrderHandlingInst As CustOrderHandlingInstType
    Get
      Return moUpdateMessage.CustOrderHandlingInst
    End Get
  End Property

  Public Overrides ReadOnly Property AvgPriceIndicator As AvgPriceIndicatorType
    Get
      Return moUpdateMessage.AvgPriceIndicator
    End Get
  End Property

  Public Overrides ReadOnly Property AvgPriceGroupID As String
    Get
      Return moUpdateMessage.AvgPriceGroupID
    End Get
  End Property

  Public Overrides ReadOnly Property ClearingTradePriceType As ClearingTradePriceType
    Get
      Return moUpdateMessage.ClearingTradePriceType
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeID As String
    Get
      Return moUpdateMessage.ExchangeID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeLoginID As String
    Get
      Return moUpdateMessage.ExchangeLoginID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeLocation As String
    Get
      Return moUpdateMessage.ExchangeLocation
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeOrderID As String
    Get
      Return moUpdateMessage.ExchangeOrderID
    End Get
  End Property

  Public Overrides ReadOnly Property ExchangeTime As Date
    Get
      Return moUpdateMessage.ExchangeTime
    End Get
  End Property

  Public Overrides ReadOnly Property ExecutingLoginID As String
    Get
      Return moUpdateMessage.ExecutingLoginID
    End Get
  End Property
  Public Overrides ReadOnly Property MemberAllocation As String
    Get
      Return moUpdateMessage.MemberAllocation
    End Get
  End Property
  ''' <summary>
  ''' Holds the requested limit written by CreateSubmit or CreateRevise, gated by the same
  ''' price-type check as CurrentLimitPrice.
  ''' </summary>
  Public Overrides ReadOnly Property NewLimitPrice As Price?
    Get
      If HasLimitPrice(PriceType) Then
        Return moUpdateMessage.NewLimitPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Requested stop price, gated by HasStopPrice like CurrentStopPrice.
  ''' </summary>
  Public Overrides ReadOnly Property NewStopPrice As Price?
    Get
      If HasStopPrice(PriceType) Then
        Return moUpdateMessage.NewStopPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property NewVolume As Integer
    Get
      Return moUpdateMessage.NewVolume
    End Get
  End Property

  Public Overrides ReadOnly Property OmnibusAccount As String
    Get
      Return moUpdateMessage.OmnibusAccount
    End Get
  End Property
  Public Overrides ReadOnly Property OpenClose As OpenClose
    Get
      Return moUpdateMessage.OpenClose
    End Get
  End Property

  Public Overrides ReadOnly Property OrderLink As OrderLink
    Get
      Return moUpdateMessage.OrderLink
    End Get
  End Property

  Public Overrides ReadOnly Property OrdersLinked As String
    Get
      Return moUpdateMessage.OrdersLinked
    End Get
  End Property

  Public Overrides ReadOnly Property Origin As Origin
    Get
      Return moUpdateMessage.Origin
    End Get
  End Property

  ''' <summary>
  ''' Drives the price gates above, so changing it, as ProcessOrderTrade does after a fill, changes
  ''' which prices the order reports.
  ''' </summary>
  Public Overrides ReadOnly Property PriceType As PriceType
    Get
      Return moUpdateMessage.PriceType
    End Get
  End Property

  ''' <summary>
  ''' Set to a pending state by the Create* methods and replaced by server updates; CheckPerformance
  ''' reacts to the change from nonzero to zero, and CreateRevise and CreatePull test it before
  ''' acting.
  ''' </summary>
  Public Overrides ReadOnly Property ResponsePending As ResponsePending
    Get
      Return moUpdateMessage.ResponsePending
    End Get
  End Property

  Public Overrides ReadOnly Property SessionID As String
    Get
      Return moUpdateMessage.SessionID
    End Get
  End Property

  Public Overrides ReadOnly Property Status As OrderStatus
    Get
      Return moUpdateMessage.Status
    End Get
  End Property

  Public Overrides ReadOnly Property StatusDetail As String
    Get
      Return moUpdateMessage.StatusDetail
    End Get
  End Property

  Public Overrides ReadOnly Property SubmitTime As Date
    Get
      Return moUpdateMessage.SubmitTime
    End Get
  End Property

  Public Overrides ReadOnly Property Tag As String
    Get
      Return moUpdateMessage.Tag
    End Get
  End Property

  Public Overrides ReadOnly Property TagRelationID As String
    Get
      Return moUpdateMessage.TagRelationID
    End Get
  End Property

  ''' <summary>
  ''' CreatePull compares this against the host's remote time to decide whether a still-pending
  ''' response can be overridden.
  ''' </summary>
  Public Overrides ReadOnly Property Time As Date
    Get
      Return moUpdateMessage.Time
    End Get
  End Property

  Public Overrides ReadOnly Property TimeType As TimeType
    Get
      Return moUpdateMessage.TimeType
    End Get
  End Property

  ''' <summary>
  ''' Only ProcessOrderTrade and a full ProcessOrderUpdate change this; status and failure updates
  ''' leave it as it was.
  ''' </summary>
  Public Overrides ReadOnly Property TotalFillVolume As Integer
    Get
      Return moUpdateMessage.TotalFillVolume
    End Get
  End Property
  Public Overrides ReadOnly Property TradeDate As Date
    Get
      Return moUpdateMessage.TradeDate
    End Get
  End Property

  Public Overrides ReadOnly Property TraderAllocation As String
    Get
      Return moUpdateMessage.TraderAllocation
    End Get
  End Property

  ''' <summary>
  ''' Treats zero or a negative stored value as no trail, e.g. a stored 0 returns Nothing while 2.5
  ''' returns 2.5.
  ''' </summary>
  Public Overrides ReadOnly Property TrailPrice As Price?
    Get
      If moUpdateMessage.TrailPrice > 0 Then
        Return moUpdateMessage.TrailPrice
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Overrides ReadOnly Property UniqueID As String
    Get
      Return moUpdateMessage.UniqueID
    End Get
  End Property

  Public Overrides ReadOnly Property UserAddress As String
    Get
      Return moUpdateMessage.UserAddress
    End Get
  End Property

  Public Overrides ReadOnly Property UserID As String
    Get
      Return moUpdateMessage.UserID
    End Get
  End Property

  Public Overrides ReadOnly Property Username As String
    Get
      Return moUpdateMessage.UserName
    End Get
  End Property

  Public Overrides ReadOnly Property RoutingUserID As String
    Get
      Return moUpdateMessage.RoutingUserID
    End Get
  End Property

  Public Overrides ReadOnly Property RoutingUsername As String
    Get
      Return moUpdateMessage.RoutingUserName
    End Get
  End Property
  Public Overrides ReadOnly Property UserSvr As String
    Get
      Return moUpdateMessage.UserSvr
    End Get
  End Property

  ''' <summary>
  ''' Starts at the full requested volume in CreateSubmit, is replaced by status and trade updates,
  ''' and is forced to 0 when a delete fails.
  ''' </summary>
  Public Overrides ReadOnly Property WorkingVolume As Integer
    Get
      Return moUpdateMessage.WorkingVolume
    End Get
  End Property

  Public Overrides ReadOnly Property FirstExchangeTag As String
    Get
      Return moUpdateMessage.FirstExchangeTag
    End Get
  End Property

  Public Overrides ReadOnly Property LastExchangeTag As String
    Get
      Return moUpdateMessage.LastExchangeTag
    End Get
  End Property
  Public Overrides ReadOnly Property ExchangeSvr As String
    Get
      Return moUpdateMessage.ExchangeSvr
    End Get
  End Property
  Public Overrides ReadOnly Property CurrentMaxShow As Integer
    Get
      Return moUpdateMessage.CurrentMaxShow
    End Get
  End Property

  Public Overrides ReadOnly Property NewMaxShow As Integer
    Get
      Return moUpdateMessage.NewMaxShow
    End Get
  End Property

  Public Overrides ReadOnly Property PrimaryUser As PrimaryUserType
    Get
      Return moUpdateMessage.PrimaryUser
    End Get
  End Property

  ''' <summary>
  ''' Returns the OrderSpeedReal built in the constructor; its values change as CheckPerformance and
  ''' ProcessOrderPerformance update it.
  ''' </summary>
  Overrides ReadOnly Property SubmissionSpeed As OrderSpeed
    Get
      Return moSubmissionSpeed
    End Get
  End Property

  Overrides ReadOnly Property OrderSource As OrderSource
    Get
      Return moUpdateMessage.OrderSource
    End Get
  End Property

  Overrides ReadOnly Property OrderSourceMethod As OrderSourceMethod
    Get
      Return moUpdateMessage.OrderSourceMethod
    End Get
  End Property

  Public Overrides ReadOnly Property MasterType As MasterType
    Get
      Return moUpdateMessage.MasterType
    End Get
  End Property

  Public Overrides ReadOnly Property SMPID As String
    Get
      Return moUpdateMessage.SMPID
    End Get
  End Property

  Public Overrides ReadOnly Property AuthorizedTraderID As String
    Get
      Return moUpdateMessage.AuthorizedTraderID
    End Get
  End Property

  Public Overrides ReadOnly Property InstructionExtra As Generic.Dictionary(Of String, String)
    Get
      Return moUpdateMessage.InstructionExtra
    End Get
  End Property

  Public Overrides ReadOnly Property ATSRegulatoryID As String
    Get
      Return moUpdateMessage.ATSRegulatoryID
    End Get
  End Property

  Public Overrides ReadOnly Property MaxVolume As Integer
    Get
      Return moUpdateMessage.MaxVolume
    End Get
  End Property

  ''' <summary>
  ''' With no message the order starts fresh with a new identifier and the host's remote time as
  ''' submit time; with a message it adopts that message as its state and rebuilds both trade views
  ''' from its Trades and TradeLegs lists.
  ''' </summary>
  Public Sub New(poHost As Host, poAccount As Account, poMarket As Market, Optional poMessage As MsgOrderUpdateD = Nothing)
    MyBase.New(poHost, poAccount, poMarket, Order.OrderType.Real)

    If poMessage Is Nothing Then
      ' The uppercased GUID text gives the order a client-generated UniqueID before any submission
      ' is built from it.
      moUpdateMessage.UniqueID = UCase(Guid.NewGuid.ToString)
      moUpdateMessage.SubmitTime = poHost.RemoteTime
    Else
      ' The passed object is kept by reference, so later edits made through this order also change
      ' the caller's instance.
      moUpdateMessage = poMessage

      Dim loTradeData As TradeData = Nothing
      ' Each fill is wrapped twice, once for the overall Trades collection and once for its
      ' trade-date bucket, so the two views hold separate TradeReal objects over the same trade
      ' record.
      For Each loTrade As MsgOrderUpdateD.Trade In moUpdateMessage.Trades
        Trades.Add(New TradeReal(poHost, Me, loTrade))

        ' A bucket is created the first time a trade date is seen; e.g. fills dated D1, D1 and D2
        ' give two TradeData entries holding two trades and one trade.
        If Not TradesByTradeDate.TryGetValue(loTrade.TradeDate, loTradeData) Then
          loTradeData = New TradeData(poHost, Me)
          TradesByTradeDate(loTrade.TradeDate) = loTradeData
        End If
        loTradeData.Add(New TradeReal(poHost, Me, loTrade))
      Next
      For Each loTradeLeg As MsgOrderUpdateD.TradeLeg In moUpdateMessage.TradeLegs
        ' LegIndex must be an index that poMarket.Legs holds, since the leg is looked up directly
        ' by it.
        Dim loLeg As MarketLeg = poMarket.Legs(loTradeLeg.LegIndex)
        Trades.AddLeg(New TradeLegReal(poHost, Me, loLeg, loTradeLeg))
        If Not TradesByTradeDate.TryGetValue(loTradeLeg.TradeDate, loTradeData) Then
          loTradeData = New TradeData(poHost, Me)
          TradesByTradeDate(loTradeLeg.TradeDate) = loTradeData
        End If
        loTradeData.AddLeg(New TradeLegReal(poHost, Me, loLeg, loTradeLeg))
      Next
      ' Update is called once after all trades and legs are added, and then once for each date
      ' bucket, rather than after every item.
      Trades.Update()
      For Each loTradeDate As TradeData In TradesByTradeDate.Values
        loTradeDate.Update()
      Next
    End If

    ' Runs on both construction paths, after any trade rebuild.
    moSubmissionSpeed = New OrderSpeedReal

  End Sub

  ''' <summary>
  ''' Sends a history request keyed by this order's UniqueID and TradeDate and returns right after
  ''' SendMessage, without waiting for a reply.
  ''' </summary>
  Public Overrides Sub RequestHistory()
    Dim loMsg As New MsgOrderHistoryRequest

    loMsg.UniqueID = moUpdateMessage.UniqueID
    loMsg.TradeDate = moUpdateMessage.TradeDate

    Host.SendMessage(loMsg, False)

  End Sub

  ''' <summary>
  ''' Must run before an incoming update is applied, because it compares the still-stored
  ''' ResponsePending with the new one and acts only when the stored value is nonzero and the
  ''' incoming one is zero. Example: stored SubmissionPending, incoming zero and a running timer
  ''' records host order speed, traces the duration, updates the submission speed, adds an entry to
  ''' poMsgPerf and drops the timer; any other stored pending state does the first two steps but
  ''' skips the submission-specific ones.
  ''' </summary>
  Private Sub CheckPerformance(penResponsePending As ResponsePending, poMsgPerf As MsgOrderPerformance3, poMsg As Message)
    If moUpdateMessage.ResponsePending <> 0 AndAlso penResponsePending = 0 Then
      If moPerformanceTimer IsNot Nothing Then
        Host.Performance.UpdateOrderSpeed(moPerformanceTimer.StopMilliseconds, moUpdateMessage.ExchangeID, moUpdateMessage.ResponsePending)
        ' A duration above 150 ms or a TagAge above 1 is traced under the Warning category;
        ' otherwise the same text goes to the regular trace category.
        If moPerformanceTimer.ElapsedMilliseconds > 150 OrElse poMsg.TagAge > 1 Then
          Trace.WriteLine($"OrderReal::CheckPerformance Order: [{moUpdateMessage.UniqueID}], [{moUpdateMessage.SubmitTime}], [{moUpdateMessage.AccountNumber}], [{moUpdateMessage.MarketID}] ResponsePending: {moUpdateMessage.ResponsePending}, Duration: {moPerformanceTimer.ElapsedMilliseconds:#,##0}, TagAge: {poMsg.TagAge:#,##0}", "Warning")
        Else
          Trace.WriteLine($"OrderReal::CheckPerformance Order: [{moUpdateMessage.UniqueID}], [{moUpdateMessage.SubmitTime}], [{moUpdateMessage.AccountNumber}], [{moUpdateMessage.MarketID}] ResponsePending: {moUpdateMessage.ResponsePending}, Duration: {moPerformanceTimer.ElapsedMilliseconds:#,##0}, TagAge: {poMsg.TagAge:#,##0}", "T4APIPlus")
        End If

        ' Only update submission times for submissions. Updating other orders led to performance issues #42661
        If moUpdateMessage.ResponsePending = ResponsePending.SubmissionPending Then
          moSubmissionSpeed.Update(moPerformanceTimer.ElapsedMilliseconds)
          poMsgPerf.Add(moUpdateMessage.UniqueID, moPerformanceTimer.ElapsedMilliseconds, 0, 0, 0)
        End If

        ' Dropping the timer means each submission is timed at most once; later pending cycles
        ' find no timer and skip everything here.
        moPerformanceTimer = Nothing
      End If
    End If
  End Sub

  ''' <summary>
  ''' Treats the message as a complete snapshot: it replaces the stored message wholesale and
  ''' rebuilds both trade views from scratch, discarding trade objects made earlier.
  ''' </summary>
  Friend Sub ProcessOrderUpdate(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
    Try
      ' The base-typed parameter is converted to the derived type at run time; if that conversion
      ' fails, the Catch below is reached before any state has changed.
      Dim loMsg As MsgOrderUpdateD = poMessage
      ' Called before the swap on the next line so it still sees the old ResponsePending.
      CheckPerformance(loMsg.ResponsePending, poMsgPerf, poMessage)
      moUpdateMessage = loMsg

      ' Both views are emptied before rebuilding, so a trade absent from the new message also
      ' disappears here.
      Trades.Clear()
      TradesByTradeDate.Clear()

      Dim loTradeData As TradeData = Nothing
      ' Same double wrapping per trade and per leg as the constructor, using Host and Market from
      ' the base class.
      For Each loTrade As MsgOrderUpdateD.Trade In loMsg.Trades
        Dim loTradeReal As New TradeReal(Host, Me, loTrade)
        Trades.Add(loTradeReal)
        If Not TradesByTradeDate.TryGetValue(loTrade.TradeDate, loTradeData) Then
          loTradeData = New TradeData(Host, Me)
          TradesByTradeDate(loTrade.TradeDate) = loTradeData
        End If
        loTradeData.Add(New TradeReal(Host, Me, loTrade))
      Next
      For Each loTradeLeg As MsgOrderUpdateD.TradeLeg In loMsg.TradeLegs
        Dim loLeg As MarketLeg = Market.Legs(loTradeLeg.LegIndex)
        Dim loTradeLegReal As New TradeLegReal(Host, Me, loLeg, loTradeLeg)
        Trades.AddLeg(loTradeLegReal)
        If Not TradesByTradeDate.TryGetValue(loTradeLeg.TradeDate, loTradeData) Then
          loTradeData = New TradeData(Host, Me)
          TradesByTradeDate(loTradeLeg.TradeDate) = loTradeData
        End If
        loTradeData.AddLeg(New TradeLegReal(Host, Me, loLeg, loTradeLeg))
      Next
      Trades.Update()
      For Each loTradeDate As TradeData In TradesByTradeDate.Values
        loTradeDate.Update()
      Next

      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderUpdate " & poMessage.UniqueID & ", Trades: " & Trades.Trades.Count & ", TradeLegs: " & Trades.TradeLegs.Count, "T4APIPlus")
      ' Raised only after both trade views have been rebuilt, so handlers see trades that match
      ' the new state.
      RaiseOrderUpdate()

    Catch ex As Exception
      ' Failures are traced and swallowed, so the caller keeps going; if the failure came after
      ' the swap, state may be only partly rebuilt.
      Trace.WriteLine($"OrderReal::ProcessOrderUpdate Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Merges server-side performance figures for this order into the submission speed, raises the
  ''' performance event tagged as a submission only when something changed, and returns that change
  ''' flag.
  ''' </summary>
  Friend Function ProcessOrderPerformance(poMessage As MsgOrderPerformance3, poUpdate As MsgOrderPerformance3.Order) As Boolean
    Try
      Dim lbChanges As Boolean = False

      lbChanges = moSubmissionSpeed.Update(poMessage, poUpdate)
      If lbChanges Then
        RaiseOrderPerformance(ResponsePending.SubmissionPending)
      End If

      Return lbChanges
    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderPerformance Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try

  End Function

  ''' <summary>
  ''' Applies a rejection as a patch on the stored message rather than replacing it; depending on
  ''' the change kind, the requested New* values are either committed or rolled back.
  ''' </summary>
  Friend Sub ProcessOrderFailed(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
    Try
      Dim loUpdate As MsgOrderUpdateFailedD = poMessage
      CheckPerformance(loUpdate.ResponsePending, poMsgPerf, poMessage)

      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime

      ' Adjust order quantitites
      Select Case loUpdate.Change
        ' A failed delete is recorded as Deleted with no working volume, and the requested values
        ' become current; e.g. the NewVolume of 0 written by CreatePull becomes CurrentVolume 0.
        Case OrderChange.DeleteFailed
          moUpdateMessage.Status = OrderStatus.Deleted
          moUpdateMessage.WorkingVolume = 0
          moUpdateMessage.CurrentVolume = moUpdateMessage.NewVolume
          moUpdateMessage.CurrentLimitPrice = moUpdateMessage.NewLimitPrice
          moUpdateMessage.CurrentStopPrice = moUpdateMessage.NewStopPrice
          moUpdateMessage.CurrentMaxShow = moUpdateMessage.NewMaxShow
          moUpdateMessage.SubmitTime = loUpdate.Time
        ' A failed revision rolls the requested values back to the current ones, so the next
        ' CreateRevise compares against confirmed values; e.g. NewVolume 8 with CurrentVolume 5
        ' goes back to 5.
        Case OrderChange.ReviseFailed
          moUpdateMessage.NewVolume = moUpdateMessage.CurrentVolume
          moUpdateMessage.NewLimitPrice = moUpdateMessage.CurrentLimitPrice
          moUpdateMessage.NewStopPrice = moUpdateMessage.CurrentStopPrice
          moUpdateMessage.NewMaxShow = moUpdateMessage.CurrentMaxShow
      End Select

      ' Keep RP after response, if we get a status request failed message
      If loUpdate.ResponsePending <> ResponsePending.StatusRequestFailed Then moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time
      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr
      ' A SequenceOrder of zero or less is ignored so it cannot overwrite a stored value.
      If loUpdate.SequenceOrder > 0 Then moUpdateMessage.SequenceOrder = loUpdate.SequenceOrder

      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderFailed " & poMessage.UniqueID & ", Reason: " & loUpdate.StatusDetail, "T4APIPlus")
      RaiseOrderUpdate()

    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderFailed Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Copies the order-level fields a status update carries onto the stored message, leaving trades,
  ''' TotalFillVolume and routing account fields such as AccountNumber and CTI as they were, then
  ''' raises an order update.
  ''' </summary>
  Friend Sub ProcessOrderStatus(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
    Try
      Dim loUpdate As MsgOrderUpdateStatusD = poMessage
      CheckPerformance(loUpdate.ResponsePending, poMsgPerf, poMessage)

      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime

      moUpdateMessage.Status = loUpdate.Status
      ' Overwritten unconditionally here, whereas ProcessOrderFailed keeps the stored value when
      ' the reply is StatusRequestFailed.
      moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time

      moUpdateMessage.CurrentVolume = loUpdate.CurrentVolume
      moUpdateMessage.CurrentLimitPrice = loUpdate.CurrentLimitPrice
      moUpdateMessage.CurrentStopPrice = loUpdate.CurrentStopPrice
      moUpdateMessage.PriceType = loUpdate.PriceType
      moUpdateMessage.TimeType = loUpdate.TimeType
      moUpdateMessage.ExchangeOrderID = loUpdate.ExchangeOrderID
      moUpdateMessage.WorkingVolume = loUpdate.WorkingVolume
      moUpdateMessage.ExecutingLoginID = loUpdate.ExecutingLoginID
      moUpdateMessage.UserID = loUpdate.UserID
      moUpdateMessage.UserName = loUpdate.UserName
      moUpdateMessage.RoutingUserID = loUpdate.RoutingUserID
      moUpdateMessage.RoutingUserName = loUpdate.RoutingUserName
      moUpdateMessage.UserAddress = loUpdate.UserAddress
      moUpdateMessage.SessionID = loUpdate.SessionID
      moUpdateMessage.AppID = loUpdate.AppID
      moUpdateMessage.AppName = loUpdate.AppName
      moUpdateMessage.ActivationType = loUpdate.ActivationType
      moUpdateMessage.ActivationDetails = loUpdate.ActivationDetails
      moUpdateMessage.TrailPrice = loUpdate.TrailPrice
      moUpdateMessage.FirstExchangeTag = loUpdate.FirstExchangeTag
      moUpdateMessage.LastExchangeTag = loUpdate.LastExchangeTag

      moUpdateMessage.CurrentMaxShow = loUpdate.CurrentMaxShow

      moUpdateMessage.NewVolume = loUpdate.NewVolume
      moUpdateMessage.NewLimitPrice = loUpdate.NewLimitPrice
      moUpdateMessage.NewStopPrice = loUpdate.NewStopPrice
      moUpdateMessage.NewMaxShow = loUpdate.NewMaxShow

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr
      ' This is one place the stored Tag changes; UpdateTag only sends a request and leaves the
      ' stored Tag alone.
      moUpdateMessage.Tag = loUpdate.Tag
      moUpdateMessage.TagClOrdID = loUpdate.TagClOrdId
      moUpdateMessage.TagOrigClOrdID = loUpdate.TagOrigClOrdId

      moUpdateMessage.SMPID = loUpdate.SMPID
      moUpdateMessage.AuthorizedTraderID = loUpdate.AuthorizedTraderID
      moUpdateMessage.InstructionExtra = loUpdate.InstructionExtra
      moUpdateMessage.ExchangeLoginID = loUpdate.ExchangeLoginID
      moUpdateMessage.ExchangeLocation = loUpdate.ExchangeLocation
      moUpdateMessage.ATSRegulatoryID = loUpdate.ATSRegulatoryID
      moUpdateMessage.AppType = loUpdate.AppType

      If loUpdate.SequenceOrder > 0 Then moUpdateMessage.SequenceOrder = loUpdate.SequenceOrder

      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderStatus " & poMessage.UniqueID, "T4APIPlus")
      RaiseOrderUpdate()

    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderStatus Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Appends one fill to the stored message and to both trade views incrementally, instead of
  ''' rebuilding as ProcessOrderUpdate does, then raises the fill event and then the order update.
  ''' </summary>
  Friend Sub ProcessOrderTrade(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
    Try
      Dim loUpdate As MsgOrderUpdateTradeD = poMessage
      CheckPerformance(loUpdate.ResponsePending, poMsgPerf, poMessage)

      moUpdateMessage.Change = loUpdate.Change
      moUpdateMessage.ExchangeTime = loUpdate.ExchangeTime

      moUpdateMessage.Status = loUpdate.Status
      moUpdateMessage.ResponsePending = loUpdate.ResponsePending
      moUpdateMessage.StatusDetail = loUpdate.StatusDetail
      moUpdateMessage.Time = loUpdate.Time

      ' After a fill the type is rewritten: StopMarket becomes Market, StopLimit becomes Limit and
      ' MarketLimit becomes Limit, while other types are left alone; the price getters then apply
      ' their gates to the new type.
      Select Case moUpdateMessage.PriceType
        Case PriceType.StopMarket
          moUpdateMessage.PriceType = PriceType.Market
        Case PriceType.StopLimit
          moUpdateMessage.PriceType = PriceType.Limit
          ' The order keeps its own limit price and the stop is cleared.
          moUpdateMessage.CurrentStopPrice = Nothing
        Case PriceType.MarketLimit
          moUpdateMessage.PriceType = PriceType.Limit
      End Select

      moUpdateMessage.WorkingVolume = loUpdate.WorkingVolume
      moUpdateMessage.TotalFillVolume = loUpdate.TotalFillVolume

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      ' Adding to the stored message first keeps the message returned by MsgOrderUpdate listing
      ' the same fills as the Trades collection.
      Dim loTrade As MsgOrderUpdateD.Trade = moUpdateMessage.Trades.Add(loUpdate.SequenceOrder, loUpdate.Volume, loUpdate.Price, loUpdate.ResidualVolume, loUpdate.Time, loUpdate.ExchangeTradeID, loUpdate.ExchangeTime, loUpdate.ContraTrader, loUpdate.ContraBroker, loUpdate.TradeDate)
      ' Unlike the constructor, one TradeReal instance is shared between Trades and its date
      ' bucket.
      Dim loTradeReal As New TradeReal(Host, Me, loTrade)
      Trades.Add(loTradeReal)
      Trades.Update()

      Dim loTradeDate As TradeData = Nothing
      If Not TradesByTradeDate.TryGetValue(loTradeReal.TradeDate, loTradeDate) Then
        loTradeDate = New TradeData(Host, Me)
        TradesByTradeDate(loTradeReal.TradeDate) = loTradeDate
      End If
      loTradeDate.Add(loTradeReal)
      loTradeDate.Update()

      ' Fill handlers run before order-update handlers, and both see the trade already recorded in
      ' each view.
      RaiseOrderFill(loTradeReal)
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderTrade " & poMessage.UniqueID, "T4APIPlus")
      RaiseOrderUpdate()

    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderTrade Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Records a leg fill in the same incremental way as ProcessOrderTrade, but it does not run
  ''' CheckPerformance or change status or price type, and it raises only the leg fill event.
  ''' </summary>
  Friend Sub ProcessOrderTradeLeg(poMessage As MsgOrderUpdateBaseD, poMsgPerf As MsgOrderPerformance3)
    Try
      Dim loUpdate As MsgOrderUpdateTradeLegD = poMessage

      moUpdateMessage.ExchangeSvr = loUpdate.ExchangeSvr
      moUpdateMessage.AccountSvr = loUpdate.AccountSvr
      moUpdateMessage.UserSvr = loUpdate.UserSvr

      Dim loTradeLeg As MsgOrderUpdateD.TradeLeg = moUpdateMessage.TradeLegs.Add(loUpdate.SequenceOrder, loUpdate.LegIndex, loUpdate.Volume, loUpdate.Price, loUpdate.Time, loUpdate.ExchangeTradeID, loUpdate.ExchangeTime, loUpdate.ContraTrader, loUpdate.ContraBroker, loUpdate.ResidualVolume, loUpdate.TradeDate)
      ' LegIndex from the message must be a valid index into Market.Legs.
      Dim loLeg As MarketLeg = Market.Legs(loTradeLeg.LegIndex)
      Dim loTradeLegReal As New TradeLegReal(Host, Me, loLeg, loTradeLeg)
      Trades.AddLeg(loTradeLegReal)
      Trades.Update()

      Dim loTradeDate As TradeData = Nothing
      If Not TradesByTradeDate.TryGetValue(loTradeLegReal.TradeDate, loTradeDate) Then
        loTradeDate = New TradeData(Host, Me)
        TradesByTradeDate(loTradeLegReal.TradeDate) = loTradeDate
      End If
      loTradeDate.AddLeg(loTradeLegReal)
      loTradeDate.Update()

      RaiseOrderFillLeg(loTradeLegReal)
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderTradeLeg " & poMessage.UniqueID, "T4APIPlus")
    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderTradeLeg Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Wraps each history item in an OrderHistoryReal, in message order, and hands the whole list to
  ''' listeners in one event; nothing is stored on the order itself.
  ''' </summary>
  Friend Sub ProcessOrderHistory(poMessage As MsgOrderHistory2)
    Try
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::ProcessOrderHistory " & poMessage.UniqueID, "T4APIPlus")
      Dim loCollection As New OrderHistoryList(Host, Me)
      For Each loItem As MsgOrderHistoryItem2 In poMessage
        loCollection.Add(New OrderHistoryReal(Host, Me, loItem))
      Next

      RaiseHistoryLoaded(loCollection)
    Catch ex As Exception
      Trace.WriteLine($"OrderReal::ProcessOrderHistory Id: [{UniqueID}], Error: {ex.ToString}", "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Fills the stored message with everything a new submission needs and marks it
  ''' SubmissionPending; requested values go into the New* fields, leaving Current* to be reported
  ''' by later updates. It always returns True.
  ''' </summary>
  Friend Function CreateSubmit(poAction As OrderSubmitAction, penOrderSource As OrderSource, penOrderSourceMethod As OrderSourceMethod, penAppType As ApplicationType, psATSRegulatoryID As String) As Boolean
    moUpdateMessage.MarketID = Market.MarketID
    moUpdateMessage.ExchangeID = Market.Exchange.ExchangeID
    moUpdateMessage.AccountID = Account.AccountID

    moUpdateMessage.NewVolume = poAction.Volume
    moUpdateMessage.NewLimitPrice = poAction.LimitPrice
    moUpdateMessage.NewStopPrice = poAction.StopPrice
    moUpdateMessage.BuySell = poAction.BuySell
    moUpdateMessage.PriceType = poAction.PriceType
    moUpdateMessage.TimeType = poAction.TimeType
    moUpdateMessage.OpenClose = poAction.OpenClose
    moUpdateMessage.Tag = poAction.Tag
    moUpdateMessage.ResponsePending = ResponsePending.SubmissionPending
    ' Working volume starts at the full requested volume before any confirmation arrives.
    moUpdateMessage.WorkingVolume = poAction.Volume
    ' Trail settings are written only for a positive trail price; otherwise whatever the message
    ' already holds stays.
    If poAction.TrailPrice > 0 Then
      moUpdateMessage.TrailPrice = poAction.TrailPrice
      moUpdateMessage.TrailRevisionInterval = 10  ' Default value #44613
      moUpdateMessage.TrailRevisionChange = 1     ' Default value #44613
    End If

    ' Details are stored in invariant text form, which CreateRevise later compares against.
    moUpdateMessage.ActivationType = poAction.Activation.Type
    moUpdateMessage.ActivationDetails = poAction.Activation.ToInvariant

    moUpdateMessage.NewMaxShow = poAction.MaxShow
    moUpdateMessage.MaxVolume = poAction.MaxVolume
    moUpdateMessage.TagRelationID = poAction.TagRelationID

    ' Routing account numbers
    moUpdateMessage.ExchangeLoginID = poAction.RoutingUserExchangeLoginID
    moUpdateMessage.ExchangeLocation = poAction.RoutingUserExchangeLocation
    moUpdateMessage.AccountNumber = poAction.RoutingAccountNumber
    moUpdateMessage.CTI = poAction.RoutingAccountCTI
    moUpdateMessage.Origin = poAction.RoutingAccountOrigin
    moUpdateMessage.AccountCode = poAction.RoutingAccountCode
    moUpdateMessage.BillingFee = poAction.RoutingAccountBillingFee
    moUpdateMessage.MemberAllocation = poAction.RoutingAccountMemberAllocation
    moUpdateMessage.TraderAllocation = poAction.RoutingAccountTraderAllocation
    moUpdateMessage.CustomerReference = poAction.RoutingAccountCustomerReference
    moUpdateMessage.OmnibusAccount = poAction.RoutingAccountOmnibusAccount

    ' For activated orders, we don't create new order identifiers (we use the already activated order identifiers)
    If poAction.Activation.Type <> Nothing Then moUpdateMessage.Status = OrderStatus.Inactive

    If poAction.PrimaryUser Then
      moUpdateMessage.PrimaryUser = PrimaryUserType.True
    Else
      moUpdateMessage.PrimaryUser = PrimaryUserType.False
    End If

    ' A missing user leaves UserID and UserName as empty strings; CreateRevise, CreatePull and
    ' CreateStatusRequest follow the same rule.
    If poAction.User IsNot Nothing Then
      moUpdateMessage.UserID = poAction.User.UserID
      moUpdateMessage.UserName = poAction.User.Username
    Else
      moUpdateMessage.UserID = ""
      moUpdateMessage.UserName = ""
    End If


    moUpdateMessage.OrderSource = penOrderSource
    moUpdateMessage.OrderSourceMethod = penOrderSourceMethod
    moUpdateMessage.AppType = penAppType
    moUpdateMessage.ATSRegulatoryID = psATSRegulatoryID

    ' The callback runs after every field above is set, so it sees the complete submit state of
    ' this order.
    If poAction.OrderCreated IsNot Nothing Then
      Trace.WriteLine("Invoking order created " & UniqueID)
      poAction.OrderCreated.Invoke(Me)
    End If

    Return True
  End Function

  ''' <summary>
  ''' Only a working or Inactive order with no response pending is revised; each requested value is
  ''' compared with the stored one, and ResponsePending moves to RevisionPending only if at least
  ''' one differs. The result says whether anything changed, e.g. a revise with the same volume and
  ''' prices returns False and leaves the order untouched.
  ''' </summary>
  Friend Function CreateRevise(poAction As OrderReviseAction) As Boolean
    Dim lbChanges As Boolean = False
    If IsWorking OrElse moUpdateMessage.Status = OrderStatus.Inactive Then
      If ResponsePending = ResponsePending.None Then

        If moUpdateMessage.NewVolume <> poAction.Volume Then
          moUpdateMessage.NewVolume = poAction.Volume
          lbChanges = True
        End If

        If moUpdateMessage.NewLimitPrice <> poAction.LimitPrice Then
          moUpdateMessage.NewLimitPrice = poAction.LimitPrice
          lbChanges = True
        End If

        If moUpdateMessage.NewStopPrice <> poAction.StopPrice Then
          moUpdateMessage.NewStopPrice = poAction.StopPrice
          lbChanges = True
        End If

        ' A trail price of zero in the action means no change, so a revise cannot clear an
        ' existing trail.
        If poAction.TrailPrice > 0 AndAlso moUpdateMessage.TrailPrice <> poAction.TrailPrice Then
          moUpdateMessage.TrailPrice = poAction.TrailPrice
          lbChanges = True
        End If

        ' NoChange skips activation entirely; otherwise the comparison is on invariant text, so
        ' equal details in a new object count as unchanged.
        If poAction.Activation.Type <> Activation.Types.NoChange AndAlso moUpdateMessage.ActivationDetails <> poAction.Activation.ToInvariant Then
          moUpdateMessage.ActivationDetails = poAction.Activation.ToInvariant
          lbChanges = True
        End If

        If moUpdateMessage.NewMaxShow <> poAction.MaxShow Then
          moUpdateMessage.NewMaxShow = poAction.MaxShow
          lbChanges = True
        End If

        If moUpdateMessage.MaxVolume <> poAction.MaxVolume Then
          moUpdateMessage.MaxVolume = poAction.MaxVolume
          lbChanges = True
        End If

        If lbChanges Then
          If poAction.User IsNot Nothing Then
            moUpdateMessage.UserID = poAction.User.UserID
            moUpdateMessage.UserName = poAction.User.Username
          Else
            moUpdateMessage.UserID = ""
            moUpdateMessage.UserName = ""
          End If

          moUpdateMessage.ResponsePending = ResponsePending.RevisionPending
        Else
          If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::CreateRevise No changes made to order: " & moUpdateMessage.UniqueID, "T4APIPlus")
        End If
      Else
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::CreateRevise Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "T4APIPlus")
      End If
    Else
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::CreateRevise Order not working: " & moUpdateMessage.UniqueID, "T4APIPlus")
    End If
    Return lbChanges
  End Function

  ''' <summary>
  ''' Unlike CreateRevise, a pull may go ahead while a response is still pending, once the stored
  ''' Time is more than one second behind the host's remote time. Example: Time 10:00:00.0 and
  ''' remote time 10:00:01.5 give a cutoff of 10:00:00.5, so the pull proceeds.
  ''' </summary>
  Friend Function CreatePull(poAction As OrderReviseAction) As Boolean
    Dim lbChanges As Boolean = False
    If IsWorking OrElse moUpdateMessage.Status = OrderStatus.Inactive Then
      If ResponsePending = ResponsePending.None OrElse Time < Host.RemoteTime.AddSeconds(-1) Then

        ' The pull is recorded as a requested volume of zero; ProcessOrderFailed copies it into
        ' CurrentVolume if the delete fails.
        moUpdateMessage.NewVolume = 0

        If poAction.User IsNot Nothing Then
          moUpdateMessage.UserID = poAction.User.UserID
          moUpdateMessage.UserName = poAction.User.Username
        Else
          moUpdateMessage.UserID = ""
          moUpdateMessage.UserName = ""
        End If

        lbChanges = True
        moUpdateMessage.ResponsePending = ResponsePending.DeletePending

      Else
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::CreatePull Still waiting for response [" & ResponsePending.ToString & "]: " & moUpdateMessage.UniqueID, "T4APIPlus")
      End If
    Else
      If goSwitchTrace.TraceInfo Then Trace.WriteLine("OrderReal::CreatePull Order not working: " & moUpdateMessage.UniqueID, "T4APIPlus")
    End If
    Return lbChanges
  End Function

  ''' <summary>
  ''' Checks no order state and always returns True, so a status request can be made in any status;
  ''' ProcessOrderFailed keeps this pending state when the reply is StatusRequestFailed.
  ''' </summary>
  Friend Function CreateStatusRequest(poAction As OrderReviseAction) As Boolean
    moUpdateMessage.ResponsePending = ResponsePending.StatusRequestPending
    If poAction.User IsNot Nothing Then
      moUpdateMessage.UserID = poAction.User.UserID
      moUpdateMessage.UserName = poAction.User.Username
    Else
      moUpdateMessage.UserID = ""
      moUpdateMessage.UserName = ""
    End If
    Return True
  End Function

  ''' <summary>
  ''' Copies the stored request into a new entry of poMessage and sets message-level routing and
  ''' user fields from this order, so when several orders share one message the last one added sets
  ''' those fields. It then starts the timer that CheckPerformance later reads.
  ''' </summary>
  Friend Function AddSubmissionOrder(poMessage As MsgOrderSubmission2, Optional penActivation As ActivationType = CType(Activation.Types.NoChange, ActivationType)) As MsgOrderSubmission2.Order
    Dim loOrder As MsgOrderSubmission2.Order = poMessage.Add()

    loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
    loOrder.UniqueID = moUpdateMessage.UniqueID
    loOrder.Tag = moUpdateMessage.Tag
    loOrder.BuySell = moUpdateMessage.BuySell
    loOrder.LimitPrice = moUpdateMessage.NewLimitPrice
    loOrder.PriceType = moUpdateMessage.PriceType
    loOrder.StopPrice = moUpdateMessage.NewStopPrice
    loOrder.TimeType = moUpdateMessage.TimeType
    loOrder.Volume = moUpdateMessage.NewVolume
    loOrder.OpenClose = moUpdateMessage.OpenClose
    loOrder.TrailPrice = moUpdateMessage.TrailPrice
    loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
    loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange
    loOrder.TagRelationID = moUpdateMessage.TagRelationID

    ' The optional argument lets the caller change the activation type at send time; the default
    ' NoChange keeps the stored type, and any override is also saved on the order.
    If penActivation <> Activation.Types.NoChange Then moUpdateMessage.ActivationType = penActivation
    loOrder.ActivationType = moUpdateMessage.ActivationType
    loOrder.ActivationDetails = moUpdateMessage.ActivationDetails
    loOrder.MaxShow = moUpdateMessage.NewMaxShow
    loOrder.MaxVolume = moUpdateMessage.MaxVolume

    ' Routing account numbers
    poMessage.AccountNumber = moUpdateMessage.AccountNumber
    poMessage.CTI = moUpdateMessage.CTI
    poMessage.Origin = moUpdateMessage.Origin
    poMessage.AccountCode = moUpdateMessage.AccountCode
    poMessage.BillingFee = moUpdateMessage.BillingFee
    poMessage.MemberAllocation = moUpdateMessage.MemberAllocation
    poMessage.TraderAllocation = moUpdateMessage.TraderAllocation
    poMessage.CustomerReference = moUpdateMessage.CustomerReference
    poMessage.CustOrderHandlingInst = moUpdateMessage.CustOrderHandlingInst
    poMessage.AvgPriceIndicator = moUpdateMessage.AvgPriceIndicator
    poMessage.AvgPriceGroupID = moUpdateMessage.AvgPriceGroupID
    poMessage.ClearingTradePriceType = moUpdateMessage.ClearingTradePriceType
    poMessage.OmnibusAccount = moUpdateMessage.OmnibusAccount
    poMessage.ExchangeLoginID = moUpdateMessage.ExchangeLoginID
    poMessage.ExchangeLocation = moUpdateMessage.ExchangeLocation
    poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
    poMessage.UserID = moUpdateMessage.UserID
    poMessage.UserName = moUpdateMessage.UserName

    ' Start performance timer and keep a copy of it
    moPerformanceTimer = New PerformanceTimer(True)

    Return loOrder
  End Function

  ''' <summary>
  ''' Builds a revision entry from the stored New* values and flags which parts differ from the
  ''' current ones.
  ''' </summary>
  Friend Function AddRevisionOrder(poMessage As MsgOrderRevision2) As MsgOrderRevision2.Order
    Dim loOrder As MsgOrderRevision2.Order = poMessage.Add()

    loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
    loOrder.UniqueID = moUpdateMessage.UniqueID
    loOrder.Tag = moUpdateMessage.Tag
    loOrder.LimitPrice = moUpdateMessage.NewLimitPrice
    loOrder.StopPrice = moUpdateMessage.NewStopPrice
    loOrder.Volume = moUpdateMessage.NewVolume
    loOrder.TrailPrice = moUpdateMessage.TrailPrice
    loOrder.TrailRevisionInterval = moUpdateMessage.TrailRevisionInterval
    loOrder.TrailRevisionChange = moUpdateMessage.TrailRevisionChange
    loOrder.MaxShow = moUpdateMessage.NewMaxShow

    loOrder.MaxVolume = moUpdateMessage.MaxVolume

    ' RevisionType is a bit set built up from zero; e.g. NewVolume 5 against CurrentVolume 3 with
    ' unchanged prices sets only the Volume bit, while changing both prices sets LimitPrice and
    ' StopPrice. MaxShow, trail and activation changes set no bit.
    loOrder.RevisionType = 0
    If moUpdateMessage.NewVolume <> moUpdateMessage.CurrentVolume Then loOrder.RevisionType = loOrder.RevisionType Or MsgOrderRevision2.Order.RevisionTypes.Volume
    If moUpdateMessage.NewLimitPrice <> moUpdateMessage.CurrentLimitPrice Then loOrder.RevisionType = loOrder.RevisionType Or MsgOrderRevision2.Order.RevisionTypes.LimitPrice
    If moUpdateMessage.NewStopPrice <> moUpdateMessage.CurrentStopPrice Then loOrder.RevisionType = loOrder.RevisionType Or MsgOrderRevision2.Order.RevisionTypes.StopPrice

    loOrder.ActivationDetails = moUpdateMessage.ActivationDetails

    ' Revision, pull and status request messages carry empty exchange login and location, whereas
    ' AddSubmissionOrder copies the stored ones.
    poMessage.ExchangeLoginID = ""
    poMessage.ExchangeLocation = ""
    poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
    poMessage.UserID = moUpdateMessage.UserID
    poMessage.UserName = moUpdateMessage.UserName

    Return loOrder
  End Function

  ''' <summary>
  ''' Only identifiers and tag go into a pull entry; the zero volume set by CreatePull is not copied
  ''' here.
  ''' </summary>
  Friend Function AddPullOrder(poMessage As MsgOrderPull2) As MsgOrderPull2.Order
    Dim loOrder As MsgOrderPull2.Order = poMessage.Add()

    loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
    loOrder.UniqueID = moUpdateMessage.UniqueID
    loOrder.Tag = moUpdateMessage.Tag

    poMessage.ExchangeLoginID = ""
    poMessage.ExchangeLocation = ""
    poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
    poMessage.UserID = moUpdateMessage.UserID
    poMessage.UserName = moUpdateMessage.UserName

    Return loOrder
  End Function

  ''' <summary>
  ''' Same shape as AddPullOrder, building a status request entry.
  ''' </summary>
  Friend Function AddStatusRequestOrder(poMessage As MsgOrderStatusRequest) As MsgOrderStatusRequest.Order
    Dim loOrder As MsgOrderStatusRequest.Order = poMessage.Add()

    loOrder.ExchangeOrderID = moUpdateMessage.ExchangeOrderID
    loOrder.UniqueID = moUpdateMessage.UniqueID
    loOrder.Tag = moUpdateMessage.Tag

    poMessage.ExchangeLoginID = ""
    poMessage.ExchangeLocation = ""
    poMessage.PrimaryUser = moUpdateMessage.PrimaryUser
    poMessage.UserID = moUpdateMessage.UserID
    poMessage.UserName = moUpdateMessage.UserName

    Return loOrder
  End Function

  ''' <summary>
  ''' Sends a tag change only when the tag differs and the user holds the trading role; the stored
  ''' Tag is not changed here and only moves when ProcessOrderStatus or ProcessOrderUpdate applies
  ''' an incoming message.
  ''' </summary>
  Public Overrides Sub UpdateTag(psTag As String)
    If psTag <> moUpdateMessage.Tag Then

      If Host.UserData.InRoleTrading Then
        Dim loMsg As New MsgOrderTag

        loMsg.UniqueID = moUpdateMessage.UniqueID
        loMsg.AccountID = moUpdateMessage.AccountID
        loMsg.MarketID = moUpdateMessage.MarketID
        loMsg.ExchangeID = moUpdateMessage.ExchangeID
        loMsg.Tag = psTag

        Host.SendMessage(loMsg, False)
      Else
        Trace.WriteLine("OrderReal::UpdateTag No permission for trading", "Error")
      End If

    End If

  End Sub

  ''' <summary>
  ''' Sends a manually entered pit trade for this order, gated on the pit trade role; this method
  ''' adds nothing to the local trade collections.
  ''' </summary>
  Public Overrides Sub AddTrade(poPrice As Price, piVolume As Integer, psTradeID As String)
    If Host.UserData.InRolePitTrades Then
      Dim loMsg As New MsgOrderAddPitTrade

      loMsg.UniqueID = moUpdateMessage.UniqueID
      loMsg.AccountID = moUpdateMessage.AccountID
      loMsg.MarketID = moUpdateMessage.MarketID
      loMsg.ExchangeID = moUpdateMessage.ExchangeID
      loMsg.Price = poPrice
      loMsg.Volume = piVolume
      loMsg.ExchangeTradeID = psTradeID
      loMsg.HasDecimalPrices = True

      Host.SendMessage(loMsg, False)
    Else
      Trace.WriteLine("OrderReal::AddTrade No permission for pit trading", "Error")
    End If
  End Sub

End Class
