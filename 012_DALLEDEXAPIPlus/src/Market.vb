' Models one tradable market: it holds the latest details message and separate objects for depth,
' market-by-order, last trade, settlement, high/low and price limits, and it raises an event
' whenever one of these changes. Incoming messages enter through Message, which hands each type to
' a Process method; that method replaces the held object with a new one built from the message and
' then raises the matching event. Subscription state (depth buffer, levels, trade feed, MBO flag)
' changes only through DepthSubscribe and DepthSubscribeMBO, and derived classes send the actual
' requests in SubscribeToDepth and SubscribeToMBO. When no depth buffer is subscribed, the owning
' contract feeds the market through the ProcessContract methods instead, and their Boolean results
' tell the contract whether the update was applied. The class also answers price-conversion
' queries from its details message and its contract.
Imports System.Threading
Imports T4.Features
Imports DALLEDEX.Messages
Imports DALLEDEX.OptionsMath.Util

''' <summary>
''' Equality, hashing and the final tie-break in sorting all rest on MarketID, so two instances with
''' the same ID are treated as the same market.
''' </summary>
Public MustInherit Class Market
  Implements IComparable
  Implements IComparable(Of Market)
  Implements Price.IMarketConversion

#Region "Constructors"

  ''' <summary>
  ''' Order matters here: moDisplay must exist before ProcessDetails, because ProcessDetails ends in
  ''' RaiseMarketDetails, which refreshes the display's short names. moContract must also be set,
  ''' because strike derivation reads the contract's strike details.
  ''' </summary>
  Protected Sub New(ByVal poHost As Host, ByVal poContract As Contract, ByVal poDetails As MsgMarketDetails, ByVal penType As MarketType)
    moHost = poHost
    moContract = poContract
    menType = penType
    moDisplay = New MarketDisplay(moHost, Me)

    ' ProcessDetails traps its own exceptions, so a bad details message does not stop
    ' construction; it only leaves moDetails as far as it got.
    ProcessDetails(poDetails)

    Try
      ' The depth, trade and settlement objects are created only after ProcessDetails has run, so
      ' the details event fires before any of them exist.
      moDepth = New MarketDepth(Host, Me)
      moMBO = New MarketByOrder(Me)
      moTrade = New MarketTrade(Host, Me)
      moHighLow = New MarketHighLow(Host, Me)
      moPriceLimits = New MarketPriceLimits(Host, Me)
      moSettlement = New MarketSettlement(Host, Me)
      moTradeHistory = New MsgMarketTradeHistoryD
      moTradeVolume = New MsgMarketTradeVolumeD
      ' The stale fields start as the same objects as the live ones, and every Process method that
      ' replaces a live object sets its stale twin as well.
      moStaleDepth = moDepth
      moStaleTrade = moTrade
      moStaleSettlement = moSettlement
    Catch ex As Exception
      Trace.WriteLine("MarketList::New", "Error")
    End Try
  End Sub

#End Region

#Region "Properties"

#Region "Core Properties"

  Public ReadOnly Property Host() As Host
    Get
      Return moHost
    End Get
  End Property

  Friend ReadOnly Property MsgMarketDetails() As MsgMarketDetails
    Get
      Return moDetails
    End Get
  End Property

  Public ReadOnly Property Contract() As Contract
    Get
      Return moContract
    End Get
  End Property

  Public ReadOnly Property Exchange() As Exchange
    Get
      Return moContract.Exchange
    End Get
  End Property

  ''' <summary>
  ''' Each getter returns whatever object the field holds right now. Process methods assign new
  ''' objects instead of changing old ones, so a caller that keeps a returned object keeps that
  ''' snapshot after later messages arrive.
  ''' </summary>
  Public Function GetDepth() As MarketDepth
    Return moDepth
  End Function

  Public Function GetMarketByOrder() As MarketByOrder
    Return moMBO
  End Function

  Public Function GetTrade() As MarketTrade
    Return moTrade
  End Function

  Public Function GetSettlement() As MarketSettlement
    Return moSettlement
  End Function

  Public Function GetHighLow() As MarketHighLow
    Return moHighLow
  End Function

  Public Function GetPriceLimits() As MarketPriceLimits
    Return moPriceLimits
  End Function

  Public Function CreateTradeVolume() As MarketTradeVolume
    ' The copy is taken under the host read lock because RaiseMarketTrade keeps queueing updates
    ' into moTradeVolume. The caller gets its own message built from the version and bytes, and
    ' the Finally releases the lock even if the copy throws.
    Host.EnterReadLock("Market::CreateTradeVolume")
    Try
      Dim loCopy As New MsgMarketTradeVolumeD(moTradeVolume.MessageVersion, moTradeVolume.Bytes)
      Return New MarketTradeVolume(Host, Me, loCopy)
    Finally
      Host.ExitLock("Market::CreateTradeVolume")
    End Try
  End Function

  Public Function CreateTradeHistory() As MarketTradeHistory
    ' This mirrors CreateTradeVolume: the trade history message is copied from its bytes under the
    ' read lock, so the returned object does not share state with moTradeHistory.
    Host.EnterReadLock("Market::CreateTradeHistory")
    Try
      Dim loCopy As New MsgMarketTradeHistoryD(moTradeHistory.MessageVersion, moTradeHistory.Bytes)
      Return New MarketTradeHistory(Host, Me, loCopy)
    Finally
      Host.ExitLock("Market::CreateTradeHistory")
    End Try
  End Function

  Public ReadOnly Property Type() As MarketType
    Get
      Return menType
    End Get
  End Property

  Public ReadOnly Property Display() As MarketDisplay
    Get
      Return moDisplay
    End Get
  End Property

  Public ReadOnly Property DefaultPrice() As Price?
    Get
      Return moDefaultPrice
    End Get
  End Property

  Public ReadOnly Property DefaultPriceWithBidOffer() As Price?
    Get
      Return moDefaultPriceWithBidOffer
    End Get
  End Property

  Public ReadOnly Property DepthBuffer() As DepthBuffer
    Get
      Return menDepthBuffer
    End Get
  End Property

  Public ReadOnly Property TradeFeed() As Boolean
    Get
      Return mbTradeFeed
    End Get
  End Property

  Public ReadOnly Property MBOFeed() As Boolean
    Get
      Return mbMBOFeed
    End Get
  End Property

  Public ReadOnly Property DepthLevels() As DepthLevels
    Get
      Return menDepthLevels
    End Get
  End Property

#End Region

#Region "Detail Properties"

  ''' <summary>
  ''' The detail properties below read straight from moDetails, so they take new values as soon as
  ''' ProcessDetails assigns a newer details message.
  ''' </summary>
  Public ReadOnly Property MarketRef() As String
    Get
      Return moDetails.MarketRef
    End Get
  End Property
  Public ReadOnly Property InternalDescription() As String
    Get
      Return moDetails.Description
    End Get
  End Property

  Public ReadOnly Property ExpiryDate() As Integer
    Get
      Return moDetails.ExpiryDate
    End Get
  End Property

  Public ReadOnly Property LastTradingDate() As Date
    Get
      Return moDetails.LastTradingDate
    End Get
  End Property

  Public ReadOnly Property DelistDate() As Date
    Get
      Return moDetails.DelistDate
    End Get
  End Property

  Public ReadOnly Property ExchangeDelistDate() As Date
    Get
      Return moDetails.ExchangeDelistDate
    End Get
  End Property

  Public ReadOnly Property ActivationDate() As Date
    Get
      Return moDetails.ActivationDate
    End Get
  End Property

  Public ReadOnly Property VolumeIncrement() As Integer
    Get
      Return moDetails.VolumeIncrement
    End Get
  End Property

  Public ReadOnly Property StrategyRatio() As Double
    Get
      Return moDetails.StrategyRatio
    End Get
  End Property

  Public ReadOnly Property OrderTypes() As Integer
    Get
      Return moDetails.OrderTypes
    End Get
  End Property
  Public Function IsOrderTypeSupported(penOrderType As OrderType) As Boolean
    ' OrderTypes is treated as a bit set, and every bit of the requested type must be present. For
    ' example, OrderTypes 5 with a type whose value is 4 gives 5 And 4 = 4, which is True; a type
    ' whose value is 2 gives 0, which is False. A type whose value is 0 always passes.
    Return (OrderTypes And penOrderType) = penOrderType
  End Function

  Public ReadOnly Property ContractType() As ContractType
    Get
      Return moDetails.ContractType
    End Get
  End Property

  Public ReadOnly Property FutureOption() As FutureOptionType
    Get
      Return moFutureOption
    End Get
  End Property

  Public ReadOnly Property CallPut() As CallPutType
    Get
      Return moCallPut
    End Get
  End Property

  Public ReadOnly Property StrategyType() As StrategyType
    Get
      Return moDetails.StrategyType
    End Get
  End Property

  Friend ReadOnly Property SecurityGroup() As String
    Get
      Return moDetails.SecurityGroup
    End Get
  End Property

  Public ReadOnly Property Legs() As MarketLegList
    Get
      Return moLegs
    End Get
  End Property

  Public Function GetExpiryDate() As Date
    ' ExpiryDate is read as decimal digits in the form YYYYMMDD. It needs at least eight digits,
    ' or Substring throws; any digits past the eighth are ignored.
    Dim lsExpiry As String = CStr(ExpiryDate)
    Dim lnYear As Integer = Convert.ToInt32(lsExpiry.Substring(0, 4))
    Dim lnMonth As Integer = Convert.ToInt32(lsExpiry.Substring(4, 2))
    ' A day of 00, which is how month-level expiries appear (see IsDaily), is clamped to the first
    ' of the month so that the Date constructor accepts it.
    Dim lnDay As Integer = Math.Max(1, Convert.ToInt32(lsExpiry.Substring(6, 2)))
    Return New Date(lnYear, lnMonth, lnDay)
  End Function

  Public ReadOnly Property DisplayDecimals() As Integer
    Get
      Return moDetails.DisplayDecimals
    End Get
  End Property

  ''' <summary>
  ''' Determines the best bid in cash terms, includes cash conversion including IMarketConversion
  ''' interface. Uses Contract.WideMarket property to work out when to used trade price or 
  ''' settlement price instead.
  ''' </summary>
  ''' <returns>Best bid price or null if not calculable</returns>
  Friend Function GetBidValue(pdecWideMarket As Decimal) As Price?
    ' Both sides come from the best levels that include matching implied prices. A negative
    ' pdecWideMarket skips the wide-market logic and goes straight to the bid, trade, settlement
    ' fallback at the end.
    Dim loDepth As MarketDepth = GetDepth()
    Dim loTrade As MarketTrade = GetTrade()
    Dim loSettlement As MarketSettlement = GetSettlement
    Dim lnBestBid As Price? = loDepth.BestBidWithMatchingImplied.Price
    Dim lnBestOffer As Price? = loDepth.BestOfferWithMatchingImplied.Price
    ' Worked case: threshold 10, bid 100, offer 104 with a cash spread of 20. The spread exceeds
    ' 10, so a last trade at 102 (above the bid) is returned; with a last trade at 99, a held
    ' settlement at 101 is returned instead; if neither is above the bid, the code falls through
    ' and returns 100.
    If pdecWideMarket >= Decimal.Zero Then
      If lnBestBid IsNot Nothing AndAlso lnBestOffer IsNot Nothing Then
        ' Only use the trade if the market is wide and we are not on the preferred level
        If (lnBestOffer.Value - lnBestBid.Value).ToCash(Me) > pdecWideMarket Then
          ' The trade or settlement replaces the bid only when it sits above the bid, so the
          ' result is never lower than the best bid in this branch.
          If loTrade.LastTrade.Price IsNot Nothing AndAlso loTrade.LastTrade.Price > lnBestBid.Value Then
            Return loTrade.LastTrade.Price
          End If
          If loSettlement.HeldPrice IsNot Nothing AndAlso loSettlement.HeldPrice > lnBestBid.Value Then
            Return loSettlement.HeldPrice
          End If
        End If
      Else
        ' One-sided market, use trade or settlement
        If loTrade.LastTrade.Price IsNot Nothing Then
          ' Either side is missing here, so a bid that does exist is not used: the last trade
          ' wins, or else the held settlement price is returned even when it is Nothing.
          Return loTrade.LastTrade.Price
        End If
        Return loSettlement.HeldPrice
      End If
    End If
    ' If the threshold is negative or the spread is narrow, the order is best bid, then last
    ' trade, then held settlement price, and the result is Nothing only if all three are.
    If lnBestBid IsNot Nothing Then
      Return lnBestBid
    ElseIf loTrade.LastTrade.Price IsNot Nothing Then
      Return loTrade.LastTrade.Price
    Else
      Return loSettlement.HeldPrice
    End If
  End Function

  ''' <summary>
  ''' Determines the best offer in cash terms, includes cash conversion including IMarketConversion
  ''' interface. Uses Contract.WideMarket property to work out when to used trade price or 
  ''' settlement price instead.
  ''' </summary>
  ''' <returns>Best offer price or null if not calculable</returns>
  Friend Function GetOfferValue(pdecWideMarket As Double) As Price?
    ' This is the offer-side mirror of GetBidValue with the same threshold rules, except that a
    ' trade or held settlement replaces the offer only when it sits below the best offer.
    Dim loDepth As MarketDepth = GetDepth()
    Dim loTrade As MarketTrade = GetTrade()
    Dim loSettlement As MarketSettlement = GetSettlement
    Dim lnBestBid As Price? = loDepth.BestBidWithMatchingImplied.Price
    Dim lnBestOffer As Price? = loDepth.BestOfferWithMatchingImplied.Price
    If pdecWideMarket >= 0 Then
      If lnBestBid IsNot Nothing AndAlso lnBestOffer IsNot Nothing Then
        ' Only use the trade if the market is wide and we are not on the preferred level
        If (lnBestOffer.Value - lnBestBid.Value).ToCash(Me) > pdecWideMarket Then
          ' Being below the offer keeps the substitute inside the quoted spread, just as the bid
          ' side requires it to be above the bid.
          If loTrade.LastTrade.Price IsNot Nothing AndAlso loTrade.LastTrade.Price < lnBestOffer.Value Then
            Return loTrade.LastTrade.Price
          End If
          If loSettlement.HeldPrice IsNot Nothing AndAlso loSettlement.HeldPrice < lnBestOffer.Value Then
            Return loSettlement.HeldPrice
          End If
        End If
      Else
        ' One-sided market, use trade or settlement
        If loTrade.LastTrade.Price IsNot Nothing Then
          ' As on the bid side, a one-sided market with no last trade returns the held settlement
          ' price, which may be Nothing, and ignores an offer that exists.
          Return loTrade.LastTrade.Price
        End If
        Return loSettlement.HeldPrice
      End If
    End If
    ' This fallback chain also serves negative thresholds and narrow spreads: best offer, then
    ' last trade, then held settlement price.
    If lnBestOffer IsNot Nothing Then
      Return lnBestOffer
    ElseIf loTrade.LastTrade.Price IsNot Nothing Then
      Return loTrade.LastTrade.Price
    Else
      Return loSettlement.HeldPrice
    End If
  End Function

  ''' <summary>
  ''' Determines the trade value to use for calculated contract/leg values
  ''' </summary>
  ''' <returns>Trade/settlement value</returns>
  Friend ReadOnly Property TradeValue() As Price?
    Get
      Dim loTrade As MarketTrade = GetTrade()
      Dim loSettlement As MarketSettlement = GetSettlement()
      Dim lnTradePrice As Price? = loTrade.LastTrade.Price
      ' The last trade wins when it has a price and either its time was never set (0 ticks) or it
      ' is later than the settlement time. Otherwise the settlement's Price is used, not
      ' HeldPrice. For example, a trade stamped before the latest settlement yields the settlement
      ' price.
      If lnTradePrice IsNot Nothing AndAlso (loTrade.Time.Ticks = 0 OrElse loTrade.Time > loSettlement.Time) Then
        Return loTrade.LastTrade.Price
      Else
        Return loSettlement.Price
      End If
    End Get
  End Property

  Public ReadOnly Property Enabled() As Boolean
    Get
      Return Not moDetails.Disabled
    End Get
  End Property

  Public ReadOnly Property Details() As String
    Get
      Return moDetails.Details
    End Get
  End Property

  Friend ReadOnly Property Group() As String
    Get
      Return moDetails.Group
    End Get
  End Property

  Friend ReadOnly Property IsOption() As Boolean
    Get
      Select Case moDetails.ContractType
        ' QuantoOption counts as an option here, but ProcessDetails derives a missing strike only
        ' for vanilla, American and Asian options.
        Case ContractType.VanillaOption, ContractType.AmericanOption, ContractType.AsianOption, ContractType.QuantoOption
          Return True
      End Select
      Return False
    End Get
  End Property

  Public ReadOnly Property MaintIntraMargin() As Decimal
    Get
      ' The margin values are converted to Decimal on every read; they are not cached.
      Return CDec(moDetails.MaintIntraMargin)
    End Get
  End Property

  Public ReadOnly Property MaintMargin() As Decimal
    Get
      Return CDec(moDetails.MaintMargin)
    End Get
  End Property

  Public ReadOnly Property MaintVolScan() As Decimal
    Get
      Return CDec(moDetails.MaintVolScan)
    End Get
  End Property

  Public ReadOnly Property Reference() As ReferenceMarket
    Get
      ' The reference market is created on first access and the same instance is returned
      ' afterwards.
      If moReference Is Nothing Then
        moReference = New ReferenceMarket(Me)
      End If

      Return moReference
    End Get
  End Property

  Public ReadOnly Property Underlying As Market
    Get
      ' The underlying is looked up by ID in the host's market list and cached once found. If the
      ' lookup gives Nothing, it is tried again on the next access. If the ID is blank, the result
      ' is Nothing.
      If moUnderlying Is Nothing AndAlso Not String.IsNullOrWhiteSpace(moDetails.UnderlyingMarketID) Then
        moUnderlying = Host.MarketData.Markets(moDetails.UnderlyingMarketID)
      End If

      Return moUnderlying
    End Get
  End Property

  Public Function GetUnderlyingOrSelf() As Market
    ' ProcessDetails uses this to price a derived strike against the underlying when one resolves,
    ' and against this market otherwise.
    If Underlying IsNot Nothing Then
      Return Underlying
    Else
      Return Me
    End If
  End Function

  Public ReadOnly Property StrikePrice As Price?
    Get
      Return moDetails.StrikePrice
    End Get
  End Property

  Public ReadOnly Property IsDaily As Boolean
    Get
      ' A month-level expiry has a day part of 00, so any other ending marks a daily expiry; this
      ' is the same 00 that GetExpiryDate clamps to day 1.
      Return Not CStr(ExpiryDate).EndsWith("00")
    End Get
  End Property

  Public Property UserStaticPrice As Price?
    Get
      Return moUserStaticPrice
    End Get
    Set(value As Price?)
      ' Nullable Equals treats two Nothing values as equal, so the change event fires only on a
      ' real change, including a switch to or from Nothing.
      If moUserStaticPrice.Equals(value) = False Then
        moUserStaticPrice = value
        RaiseEvent MarketUserStaticPriceChange(Me)
      End If
    End Set
  End Property

#End Region

#Region "Efficient Depth Subscriptions"

  ''' <summary>
  ''' Derived classes send the depth request here; callers set menDepthBuffer and menDepthLevels
  ''' before calling, so the implementation sees the new state.
  ''' </summary>
  Protected MustOverride Sub SubscribeToDepth()

  Protected MustOverride Sub SubscribeToMBO()

  Public Overridable Sub DepthSubscribe(ByVal penBuffer As DepthBuffer, Optional ByVal penLevels As DepthLevels = DepthLevels.Top)
    ' [0] Determine required feed state and convert caller required buffer to something more basic (tick-by-tick not supported in buffer for now)
    Dim lenBuffer As DepthBuffer = penBuffer
    Dim lenLevels As DepthLevels = penLevels
    ' GetBufferTradeFeed rewrites lenBuffer by reference into a buffer the depth feed supports and
    ' reports whether the requested buffer also asked for a contract trade feed.
    Dim lbTradeFeed As Boolean = GetBufferTradeFeed(lenBuffer)

    ' [1] Quick check to see if the market has expired
    If (lenBuffer <> DepthBuffer.None OrElse lbTradeFeed) AndAlso moDetails.DelistDate < moHost.RemoteTime.AddDays(-7) Then
      ' The market counts as expired a week after its delist date, measured against the server's
      ' remote time. This check runs only when something was requested, so an unsubscribe request
      ' passes through unchanged.
      lenBuffer = DepthBuffer.None
      lbTradeFeed = False
      Trace.WriteLine(String.Format("Market::DepthSubscribe [{0}] " & _
                                    "Subscription not allowed as market has expired, " & _
                                    "DelistDate: [{1:dd MMM yyyy HH:mm:ss}], " & _
                                    "RemoteTime: [{2:dd MMM yyyy HH:mm:ss}]", _
                                    MarketID, moDetails.DelistDate, moHost.RemoteTime), _
                                    "Warning")
    End If

    ' [2] Raise event than allows access to subscription buffer and levels if required
    If menDepthBuffer <> lenBuffer OrElse menDepthLevels <> lenLevels OrElse mbTradeFeed <> lbTradeFeed OrElse GetDepth.Mode = MarketMode.Rejected Then
      ' Handlers get the buffer and levels by reference and may change them before anything is
      ' committed. The event runs only when the request differs from the current state or the last
      ' depth was rejected.
      RaiseMarketCheckSubscription(lenBuffer, lenLevels)
      ' A MarketCheckSubscription handler may raise the buffer through ByRef, so a trade feed its
      ' new value needs is added to the one already asked for.
      lbTradeFeed = GetBufferTradeFeed(lenBuffer) OrElse lbTradeFeed
    End If

    ' [3] Now see if we are already subscribed as we want, no action required if not altered above
    If menDepthBuffer <> lenBuffer OrElse menDepthLevels <> lenLevels OrElse mbTradeFeed <> lbTradeFeed OrElse GetDepth.Mode = MarketMode.Rejected Then
      ' [4] Track market counts
      If menDepthBuffer = DepthBuffer.None AndAlso lenBuffer <> DepthBuffer.None Then
        ' The host's market count follows depth subscriptions: it goes up once on a change from
        ' None and down once on a change back to None. Level changes and buffer changes among
        ' non-None values do not touch it.
        moHost.Performance.IncrementMarketCount()
      ElseIf menDepthBuffer <> DepthBuffer.None AndAlso lenBuffer = DepthBuffer.None Then
        moHost.Performance.DecrementMarketCount()
      End If

      ' [5] Subscribe on trades, must be subscribed on trades if in book or trade feed form
      If mbTradeFeed AndAlso Not lbTradeFeed Then
        ' The contract trade feed is subscribed or unsubscribed only on a change of state, so each
        ' market adds at most one subscription to its contract.
        moContract.UnsubscribeTradeFeed(Me)
      ElseIf Not mbTradeFeed AndAlso lbTradeFeed Then
        moContract.SubscribeTradeFeed(Me)
      End If

      ' [6] Request an update of the depth?
      Dim lbSubscribeToDepth As Boolean = menDepthBuffer <> lenBuffer OrElse menDepthLevels <> lenLevels OrElse GetDepth.Mode = MarketMode.Rejected

      ' [7] Assign new subscription state values
      menDepthBuffer = lenBuffer
      ' State is committed before SubscribeToDepth is called, because the derived request is built
      ' from these fields.
      menDepthLevels = lenLevels
      mbTradeFeed = lbTradeFeed

      ' [8] Now we have calculated the new subscription state we can subscribe
      '     to depth, clearly once off so call seperate method
      If lbSubscribeToDepth Then
        ' A change to the trade feed alone, with the same buffer and levels and no rejection,
        ' updates the flag and the contract subscription but sends no new depth request. Example:
        ' from None, a request for Full_BookImplied_TradesAggregated becomes
        ' BookImplied_TradesAggregated plus a trade feed, raises the count, subscribes the trade
        ' feed and then requests depth.
        SubscribeToDepth()
      End If
    End If
  End Sub

  Friend Function ResubscribeIfRejected() As Integer
    ' The return value is 1 or 0 so a caller can add them up over many markets to count how many
    ' were resubscribed.
    If menDepthBuffer <> DepthBuffer.None AndAlso GetDepth.Mode = MarketMode.Rejected Then
      SubscribeToDepth()
      Return 1
    Else
      Return 0
    End If
  End Function

  Private Function GetBufferTradeFeed(ByRef penBuffer As DepthBuffer) As Boolean
    ' The buffers that ask for a trade feed are mapped to a plain book buffer and return True.
    ' Tick-by-tick maps to None but still returns True, so only the trade feed is kept. Supported
    ' plain buffers pass through, and any other value becomes Book_Trades with no trade feed.
    Select Case penBuffer
      Case DepthBuffer.Full_BookImplied_TradesAggregated
        penBuffer = DepthBuffer.BookImplied_TradesAggregated
        Return True
      Case DepthBuffer.All_BookImplied_Trades
        penBuffer = DepthBuffer.Book_Trades
        Return True
      Case DepthBuffer.Top_BookImplied_Trades
        penBuffer = DepthBuffer.Top_Book_Trades
        Return True
      Case DepthBuffer.Full_BookImplied_TradesTickByTick
        ' Full tick-by-tick is not supported and will not be enabled, avoid unsubscribe needed
        penBuffer = DepthBuffer.None
        Return True
      Case DepthBuffer.None, DepthBuffer.Top_Book_Trades, DepthBuffer.Book_Trades, DepthBuffer.BookImplied_TradesAggregated
        ' These values pass unchanged
        Return False
      Case Else
        ' Default to book trades
        penBuffer = DepthBuffer.Book_Trades
        Return False
    End Select
  End Function

  Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
    ' These wrappers pass straight to MarketUtil, so Market callers do not need to refer to
    ' MarketUtil themselves.
    Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
  End Function

  Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
    Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
  End Function

  Public Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
    Return MarketUtil.IsDepthBufferSet(penCheckFor, penCheckIn)
  End Function

  Public Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
    Return MarketUtil.IsDepthTradeFeed(penDepthBuffer)
  End Function

  Friend Sub InitialiseConnectionData()
    ' This replays the stored subscription state, for example after a connection is set up. The
    ' contract trade feed is not touched here.
    If menDepthBuffer <> DepthBuffer.None Then
      SubscribeToDepth()
    End If
    If mbMBOFeed Then
      SubscribeToMBO()
    End If
  End Sub

  Friend Sub DeInitialiseConnectionData()
    ' Depth and MBO are cleared and their events raised so handlers see empty books. The
    ' subscription fields are kept, so InitialiseConnectionData can send the same requests again
    ' later.
    If DepthBuffer <> DepthBuffer.None Then
      ClearDepth()
    End If
    If mbMBOFeed Then
      ClearMBO()
    End If
  End Sub

  Protected Sub ClearDepth()
    ' A fresh empty depth replaces the old one. RaiseMarketDepth still reruns UpdateBestPrices,
    ' which keeps the earlier default prices because it never sets them back to Nothing.
    moDepth = New MarketDepth(Host, Me)
    RaiseMarketDepth()
  End Sub

  Protected Sub ClearMBO()
    moMBO = New MarketByOrder(Me)
    RaiseMarketByOrder()
  End Sub

  Public Overridable Sub DepthSubscribeMBO(ByVal pbSubscribe As Boolean)
    ' Without the MarketByOrder role the request is dropped with a warning, and the stored flag
    ' stays as it was.
    If moHost.UserData.MasterUser.IsInRole("MarketByOrder") = False Then
      Tracing.WarnTrace(String.Format("Market::DepthSubscribeMBO [{0}] User does not have MarketByOrder role set.", MarketID))
      Return
    End If

    ' [1] Quick check to see if the market has expired
    Dim lbSubscribe As Boolean = pbSubscribe
    ' The same one-week-after-delist rule as DepthSubscribe applies, but only when turning the
    ' feed on.
    If lbSubscribe AndAlso moDetails.DelistDate < moHost.RemoteTime.AddDays(-7) Then
      lbSubscribe = False
      Trace.WriteLine(String.Format("Market::DepthSubscribeMBO [{0}] " & _
                                    "Subscription not allowed as market has expired, " & _
                                    "DelistDate: [{1:dd MMM yyyy HH:mm:ss}], " & _
                                    "RemoteTime: [{2:dd MMM yyyy HH:mm:ss}]", _
                                    MarketID, moDetails.DelistDate, moHost.RemoteTime), _
                                    "Warning")
    End If

    ' [2] Raise event than allows access to subscription buffer and levels if required
    If mbMBOFeed <> lbSubscribe Then
      ' Handlers may overrule the request through the args' MBONeeded value, and that value is
      ' what gets applied.
      Dim loArgs As New MarketCheckSubscriptionMBOEventArgs(lbSubscribe)
      RaiseMarketCheckSubscriptionMBO(loArgs)
      lbSubscribe = loArgs.MBONeeded
    End If

    ' [3] Now see if we are already subscribed as we want, no action required if not altered above
    If mbMBOFeed <> lbSubscribe Then
      ' [4] Track market counts
      If menDepthBuffer = DepthBuffer.None AndAlso lbSubscribe Then
        ' The count changes here only while no depth buffer is held, because in that case this MBO
        ' feed is the only subscription on the market.
        moHost.Performance.IncrementMarketCount()
      ElseIf menDepthBuffer = DepthBuffer.None AndAlso lbSubscribe = False Then
        moHost.Performance.DecrementMarketCount()
      End If

      Dim lbSubscribeToMBO As Boolean = mbMBOFeed <> lbSubscribe
      ' The flag is updated before SubscribeToMBO runs, and the derived call happens both when
      ' turning the feed on and when turning it off.
      mbMBOFeed = lbSubscribe

      If lbSubscribeToMBO Then
        SubscribeToMBO()
      End If
    End If
  End Sub

#End Region

#Region "Detail Properties"

  Public ReadOnly Property StrikePriceValue() As Nullable(Of Double)
    Get
      ' This strike comes from the parsed strike details built from the Details text in
      ' ProcessDetails, not from the StrikePrice field of the details message.
      Return moStrikeDetails.StrikePrice
    End Get
  End Property

  Public ReadOnly Property StrikeDetails() As MarketStrikeDetails
    Get
      Return moStrikeDetails
    End Get
  End Property

#End Region

#End Region

#Region "Events"

  Public Event MarketDetails(ByVal poMarket As Market)
  Public Event MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth)
  Public Event MarketByOrderUpdate(ByVal poMarket As Market, ByVal poMBO As MarketByOrder)
  Public Event MarketDepthTrade(ByVal poMarket As Market, ByVal poTrade As MarketTrade)
  Public Event MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement)
  Public Event MarketHighLow(ByVal poMarket As Market, ByVal poHighLow As MarketHighLow)
  Public Event MarketPriceLimits(ByVal poMarket As Market, ByVal poPriceLimits As MarketPriceLimits)
  ''' <summary>
  ''' The buffer and levels are passed by reference so that handlers can change the subscription
  ''' that DepthSubscribe goes on to apply.
  ''' </summary>
  Public Event MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
  Public Event MarketCheckSubscriptionMBO(ByVal poMarket As Market, ByRef poArgs As MarketCheckSubscriptionMBOEventArgs)
  Friend Event MarketTradeVolume(ByVal poMarket As Market, ByVal poTradeVolume As MsgMarketTradeVolumeD)
  Friend Event MarketTradeHistory(ByVal poMarket As Market, ByVal poTradeVolume As MsgMarketTradeHistoryD)
  Public Event MarketPriceChange(ByVal poMarket As Market)
  Public Event MarketUserStaticPriceChange(ByVal poMarket As Market)

  Protected Sub RaiseMarketDetails()
    ' Short names are refreshed before the event so handlers read display text that matches the
    ' new details.
    moDisplay.RefreshShortNames()
    RaiseEvent MarketDetails(Me)
  End Sub

  Protected Sub RaiseMarketDepth()
    ' Best prices are recomputed first so DefaultPrice is current when MarketDepthUpdate handlers
    ' run.
    UpdateBestPrices()
    RaiseEvent MarketDepthUpdate(Me, moDepth)
    Dim loDepth As MarketDepth = GetDepth()
    ' MarketPriceChange fires only when the implied best bid or offer differs from the last values
    ' announced. Nullable Equals lets a change between a price and Nothing count as a change.
    Dim lbPriceChanged As Boolean = moLastBid.Equals(loDepth.BestBidWithImplied.Price) = False OrElse moLastOffer.Equals(loDepth.BestOfferWithImplied.Price) = False
    If lbPriceChanged Then
      moLastBid = loDepth.BestBidWithImplied.Price
      moLastOffer = loDepth.BestOfferWithImplied.Price
      RaiseEvent MarketPriceChange(Me)
    End If
  End Sub

  Protected Sub RaiseMarketByOrder()
    RaiseEvent MarketByOrderUpdate(Me, moMBO)
  End Sub

  Protected Sub RaiseMarketTrade(ByVal poTrade As MarketTrade)
    ' The volume and history records are fed only by real trades: not caused by a spread, with a
    ' non-zero total traded volume and a positive last volume. A missing price is queued as the
    ' default Price value.
    If poTrade.DueToSpread = False AndAlso poTrade.TotalTradedVolume <> 0 AndAlso poTrade.LastTrade.Volume > 0 Then
      moTradeVolume.QueueUpdateTrade(poTrade.LastTrade.Price.GetValueOrDefault, poTrade.LastTrade.Volume, poTrade.Time, True)
      moTradeVolume.FlushQueue()

      moTradeHistory.QueueUpdateTrade(poTrade.LastTrade.Price.GetValueOrDefault, poTrade.LastTrade.Volume, poTrade.Time)
      moTradeHistory.FlushQueue()
    End If

    RaiseEvent MarketDepthTrade(Me, poTrade)
    ' The price-change check uses LastTradeSpd rather than the LastTrade used above, and it runs
    ' for every trade raised, including spread-driven ones.
    Dim lbPriceChanged As Boolean = moLastTrade.Equals(poTrade.LastTradeSpd.Price) = False
    If lbPriceChanged Then
      moLastTrade = poTrade.LastTradeSpd.Price
      RaiseEvent MarketPriceChange(Me)
    End If
  End Sub

  Protected Friend Sub RaiseMarketSettlement(ByVal poSettlement As MarketSettlement)
    ' Settlement can set DefaultPrice, so best prices are recomputed before the settlement event
    ' fires.
    UpdateBestPrices()
    RaiseEvent MarketSettlement(Me, poSettlement)
  End Sub

  Protected Friend Sub RaiseMarketHighLow(ByVal poHighLow As MarketHighLow)
    RaiseEvent MarketHighLow(Me, poHighLow)
  End Sub

  Protected Sub RaiseMarketPriceLimits(ByVal poPriceLimits As MarketPriceLimits)
    RaiseEvent MarketPriceLimits(Me, poPriceLimits)
  End Sub

  Protected Sub RaiseMarketCheckSubscription(ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
    ' Handlers change the caller's variables directly through these ByRef parameters.
    RaiseEvent MarketCheckSubscription(Me, penDepthBuffer, penDepthLevels)
  End Sub

  Protected Sub RaiseMarketCheckSubscriptionMBO(ByRef poArgs As MarketCheckSubscriptionMBOEventArgs)
    RaiseEvent MarketCheckSubscriptionMBO(Me, poArgs)
  End Sub

  Private Sub UpdateBestPrices()
    Dim loDepth As MarketDepth = GetDepth()
    Dim loTrade As MarketTrade = GetTrade()
    ' The order is: last trade; otherwise, once a settlement time exists, the settlement price, or
    ' the held price when the settlement price is Nothing. If none of these apply, the previous
    ' DefaultPrice stays.
    If loTrade.LastTrade.IsEmpty = False Then
      moDefaultPrice = loTrade.LastTrade.Price
    Else
      If moSettlement.Time.Ticks > 0 Then
        If moSettlement.Price Is Nothing Then
          moDefaultPrice = moSettlement.HeldPrice
        Else
          moDefaultPrice = moSettlement.Price
        End If
      End If
    End If
    ' DefaultPriceWithBidOffer uses DefaultPrice when there is one, then the implied best bid,
    ' then the implied best offer. Example: no trade, no settlement and a bid of 100 gives Nothing
    ' and 100. Neither field is ever set back to Nothing here.
    If moDefaultPrice IsNot Nothing Then
      moDefaultPriceWithBidOffer = moDefaultPrice
    Else
      If loDepth.BestBidWithImplied.IsEmpty = False Then
        moDefaultPriceWithBidOffer = loDepth.BestBidWithImplied.Price
      ElseIf loDepth.BestOfferWithImplied.IsEmpty = False Then
        moDefaultPriceWithBidOffer = loDepth.BestOfferWithImplied.Price
      End If
    End If
  End Sub

  Friend Sub Validate(ByVal poAction As OrderAction)
    ' Validate calls the overridable hook, so derived markets can add their own checks on an order
    ' action.
    OnValidate(poAction)
  End Sub

  Protected Overridable Sub OnValidate(ByVal poAction As OrderAction)

  End Sub

  Public Overridable Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penDataType As ChartDataType, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
    ' Batch call, multiple days will be returned
    Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, penRequestingApplication, poCallback)
    ' The request object is returned at once, and ProcessRequest runs later on a thread-pool
    ' thread, so any callback comes off the calling thread.
    ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function

  Public Overridable Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penDataType As ChartDataType, ByVal penRequestingApplication As ChartDataRequestApplication, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
    ' Batch call, multiple days will be returned
    Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingApplication, poCallback)
    ' This overload also limits each day to a time window, and it queues its work on the thread
    ' pool the same way.
    ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest, Nothing)
    Return loRequest
  End Function

#End Region

#Region "Fields"

  Protected ReadOnly moHost As Host
  Private moContract As Contract
  Protected moDetails As MsgMarketDetails
  Protected moStrikeDetails As New MarketStrikeDetails
  ''' <summary>
  ''' The subscription fields start unsubscribed, at top-of-book levels, with no trade feed and no
  ''' MBO. DepthSubscribe and DepthSubscribeMBO are the only places that change them.
  ''' </summary>
  Protected menDepthBuffer As DepthBuffer = DepthBuffer.None
  Protected mbTradeFeed As Boolean = False
  Protected mbMBOFeed As Boolean = False
  Protected menDepthLevels As DepthLevels = DepthLevels.Top
  Private moDepth As MarketDepth
  Private moMBO As MarketByOrder
  Private moTrade As MarketTrade
  Private moHighLow As MarketHighLow
  Private moPriceLimits As MarketPriceLimits
  Private moSettlement As MarketSettlement
  Private moStaleDepth As MarketDepth
  Private moStaleTrade As MarketTrade
  Private moStaleSettlement As MarketSettlement
  Private moTradeVolume As MsgMarketTradeVolumeD
  Private moTradeHistory As MsgMarketTradeHistoryD
  Protected moLegs As MarketLegListReal
  Private menType As MarketType
  Private moDisplay As MarketDisplay
  Private moDefaultPrice As Price? = Nothing
  Private moDefaultPriceWithBidOffer As Price? = Nothing
  Private moReference As ReferenceMarket
  Private moUnderlying As Market = Nothing
  ''' <summary>
  ''' These hold the last prices announced through MarketPriceChange. They are compared by value to
  ''' decide whether a new announcement is due.
  ''' </summary>
  Private moLastTrade As Price? = Nothing
  Private moLastBid As Price? = Nothing
  Private moLastOffer As Price? = Nothing
  Private moUserStaticPrice As Price? = Nothing
  Private moVPT As VPT = Nothing
  ''' <summary>
  ''' ProcessDepth sets this flag when the depth shows a higher total volume than the trades
  ''' processed so far. The next accepted trade clears it and raises the depth event again.
  ''' </summary>
  Private mbRaiseDepthOnTrade As Boolean = False
  Private moFutureOption As FutureOptionType = 0
  Private moCallPut As CallPutType = 0

#End Region

#Region "Methods"

#Region "Data Processing"

#Region "Update Best Prices"

  Friend Sub ProcessDetails(ByVal poMessage As MsgMarketBase)
    Try
      ' A message that is not a details message makes DirectCast throw; the outer Catch traces the
      ' error, and any earlier state stays in place.
      moDetails = DirectCast(poMessage, MsgMarketDetails)

      If String.IsNullOrEmpty(moDetails.VTT) = False OrElse moDetails.MinCabPrice IsNot Nothing Then
        ' A VPT is built only when the details carry VTT text or a minimum cab price; otherwise
        ' any earlier VPT is dropped.
        moVPT = New VPT(moDetails.VTT, moDetails.MarketID, moDetails.MinCabPrice, moDetails.MinPriceIncrement)
      Else
        moVPT = Nothing
      End If

      ' The strike details must be assigned before Price.FromStrike reads StrikeDetails, and
      ' moDetails before GetUnderlyingOrSelf reads the underlying ID.
      moStrikeDetails = MarketUtil.GetMarketStrikeDetails(moDetails.ContractType, moDetails.Details)
      If moDetails.StrikePrice Is Nothing Then
        Select Case moDetails.ContractType
          Case ContractType.VanillaOption, ContractType.AmericanOption, ContractType.AsianOption
            ' A derived strike is written back into the details message, so later reads of
            ' StrikePrice see it. The underlying is cached after its first lookup, so a later
            ' details message with a different underlying ID does not change it.
            moDetails.StrikePrice = Price.FromStrike(GetUnderlyingOrSelf, StrikeDetails, moContract.Details.Strike)
        End Select
      End If

      ' The legs list is rebuilt from every details message, so callers holding the old list keep
      ' the old legs.
      moLegs = New MarketLegListReal(Host, Me, moDetails.Legs)

      moFutureOption = OptionsMath.Util.Modeling.GetFutureOption(moDetails.ContractType)
      moCallPut = OptionsMath.Util.Modeling.GetCallPut(moDetails.ContractType)

      If goSwitchTrace.TraceVerbose = True Then Trace.WriteLine("Market::ProcessDetails Market: " & moDetails.Description & ", [" & moDetails.MarketID & "]", "T4APIPlus")
      ' The derived hook runs after all fields are set and before the details event.
      OnProcessDetails()
      RaiseMarketDetails()
    Catch ex As Exception
      Trace.WriteLine(String.Format("Market::ProcessDetails [{0}] Error: {1}", MarketID, ex.ToString), "Error")
    End Try
  End Sub

  Protected Overridable Sub OnProcessDetails()

  End Sub

  Protected Sub ProcessDepth(ByVal poMessage As MsgMarketBase)
    ' Depth messages are ignored when no buffer is subscribed, because the contract quote feed
    ' drives the depth in that case.
    If menDepthBuffer = DepthBuffer.None Then
      Exit Sub
    End If

    Dim loMessage As MsgMarketDepthD = DirectCast(poMessage, MsgMarketDepthD)
    Dim loDepth As MsgMarketDepthD.DepthData = loMessage.GetDepth
    Dim loTrade As MsgMarketDepthD.TradeData = loMessage.GetTrade
    Dim loMode As MsgMarketDepthD.ModeData = loMessage.GetMode

    Dim lenMode As MarketMode = moDepth.Mode
    ' A trade counts as in progress once its time is set and the depth mode is not None. Without
    ' that, or after a rejection, the trade is rebuilt from the message.
    Dim lbIsInTrade As Boolean = (moTrade.Time.Ticks <> 0 AndAlso moDepth.Mode <> MarketMode.None)
    Dim lbResetTrade As Boolean = lbIsInTrade = False OrElse moDepth.Mode = MarketMode.Rejected

    Dim loTradeToRaise As MarketTrade = Nothing
    ' The test is a new total traded volume: the message shows a positive total lower than the
    ' current one but with a later time. For example, a current total of 500 against a newer
    ' message showing 20 counts as new.
    Dim lbIsNewTradeTTV As Boolean = loTrade.TotalTradedVolume > 0 AndAlso loTrade.TotalTradedVolume < moTrade.TotalTradedVolume AndAlso loMessage.Time > moTrade.Time
    ' AndAlso binds tighter than OrElse below, so the middle branch runs when neither the contract
    ' nor the buffer supplies a trade feed, or when a new total traded volume is seen.
    If lbResetTrade OrElse loMode.Mode = MarketMode.Trading Then
      ' Update trade, initial load or trading mode on updates
      loTradeToRaise = moTrade.GenerateTrade(loMessage, True)
    ElseIf Contract.TradeFeed = False AndAlso IsDepthTradeFeed(menDepthBuffer) = False OrElse lbIsNewTradeTTV Then
      ' We do not have a trade feed yet or have a new TTV, raised delayed trades
      If loTrade.TotalTradedVolume < moTrade.TotalTradedVolume AndAlso loMessage.Time > moTrade.Time Then
        ' A lower total with a later time regenerates with the same flag as a reset; otherwise a
        ' non-None mode regenerates with False.
        loTradeToRaise = moTrade.GenerateTrade(loMessage, True)
      ElseIf loMode.Mode <> MarketMode.None Then
        loTradeToRaise = moTrade.GenerateTrade(loMessage, False)
      End If
    Else
      ' A trade feed exists here, so the trade itself will come from that feed. The flag makes the
      ' depth event fire again once the trade has been processed.
      If loTrade.TotalTradedVolume > moTrade.TotalTradedVolume Then
        mbRaiseDepthOnTrade = True
      End If
    End If

    ' The depth always comes from the message, even when the trade is left alone.
    moDepth = New MarketDepth(Host, Me, loMessage)
    moStaleDepth = moDepth
    If loTradeToRaise IsNot Nothing Then
      moTrade = loTradeToRaise
      moStaleTrade = moTrade
      ' A trade built during a reset, with zero volume, or in Trading mode is stored but not
      ' raised as a trade event.
      If lbResetTrade = False AndAlso loTradeToRaise.TotalTradedVolume > 0 AndAlso moDepth.Mode <> MarketMode.Trading Then
        RaiseMarketTrade(loTradeToRaise)
      End If
    End If
    ' The trade event, when there is one, goes out before the depth event, so depth handlers see
    ' the updated trade.
    RaiseMarketDepth()

    If lenMode <> moDepth.Mode Then
      Trace.WriteLine(String.Format("Market::ProcessDepth2 [{0}] " & _
                                    "Mode changed from [{1}] to [{2}]", _
                                    MarketID, lenMode, moDepth.Mode), _
                      "T4APIPlus")
    End If

    ' The contract is told only after this market's own events have run.
    Contract.ProcessContractQuote(Me)
  End Sub

  Protected Sub ProcessMBOSnapshot(poMessage As MsgMarketByOrderSnapshot)
    ' Each MBO handler returns a new book object, which replaces the held one before the event
    ' fires.
    moMBO = moMBO.ProcessSnapshot(poMessage)
    RaiseMarketByOrder()
  End Sub

  Protected Sub ProcessMBOUpdate(poMessage As MsgMarketByOrderUpdate)
    moMBO = moMBO.ProcessUpdate(poMessage)
    RaiseMarketByOrder()
  End Sub

  Protected Sub ProcessMBOReject(poMessage As MsgMarketByOrderReject)
    Tracing.WarnTrace(String.Format("Market::ProcessMBOReject [{0}] Subscription rejected: {1}", MarketID, poMessage.Mode))
    moMBO = moMBO.ProcessReject(poMessage)
    RaiseMarketByOrder()
  End Sub

  Friend Function ProcessContractMode(ByVal poItem As MsgContractTradeD2.ExpiryMode) As Boolean
    If menDepthBuffer = DepthBuffer.None Then
      ' Contract modes apply only while no depth buffer is subscribed, and only between the
      ' activation date and the exchange delist date. True means the contract's update belongs to
      ' this market.
      Dim lenMode As MarketMode = moDepth.Mode
      If poItem.Time >= ActivationDate AndAlso poItem.Time < ExchangeDelistDate Then
        moDepth = New MarketDepth(moDepth, poItem)
        moStaleDepth = moDepth
      End If
      If lenMode <> moDepth.Mode Then
        Trace.WriteLine(String.Format("Market::ProcessContractMode [{0}] " & _
                                      "Mode changed from [{1}] to [{2}]", _
                                      MarketID, lenMode, moDepth.Mode), _
                        "T4APIPlus")
        ' The depth event fires only when the mode actually changed. A mode update inside the date
        ' window that leaves the mode as it was raises nothing.
        RaiseMarketDepth()
      End If
      Return True
    Else
      Return False
    End If
  End Function

  Friend Function ProcessContractTrade(ByVal poMessage As MsgContractTradeD2.Trade) As MarketTrade
    ' Only a rise in total traded volume is accepted. For example, with a current total of 100, an
    ' incoming 100 is ignored and Nothing is returned to the contract.
    If moTrade.TotalTradedVolume < poMessage.TotalTradedVolume Then
      moTrade = New MarketTrade(Host, Me, poMessage, moTrade)
      moStaleTrade = moTrade
      RaiseMarketTrade(moTrade)
      ' This re-raises the depth held back by ProcessDepth, now that the trade it was waiting for
      ' has arrived.
      If mbRaiseDepthOnTrade Then
        mbRaiseDepthOnTrade = False
        RaiseMarketDepth()
      End If
      Return moTrade
    Else
      If Contract.ContractType <> ContractType.MidcurveFuture Then ' Midcurves are not loaded by default for contract snapshots
        Trace.WriteLine(String.Format("Market::ProcessContractTrade [{0}] " & _
                                      "Ignoring trade due to new TTV [{1}] less than existing TTV [{2}]", _
                                      MarketID, poMessage.TotalTradedVolume, moTrade.TotalTradedVolume), _
                        "T4APIPlus")
      End If
      Return Nothing
    End If
  End Function

  Friend Sub ProcessRFQ(ByVal poMessage As MsgMarketRFQ)
    ' RFQs change the depth only for markets fed by the contract's quote feed: no depth buffer,
    ' quote feed subscribed and the market Closed or None.
    If menDepthBuffer <> DepthBuffer.None Then
      Return
    End If

    If Contract.QuoteFeedSubscribed = False Then
      Return
    End If

    Select Case moDepth.Mode
      ' Closed and None markets take their mode from other markets: first any leg with a mode,
      ' then another outright of this contract expiring at or after this one, then the underlying.
      Case MarketMode.Closed, MarketMode.None
        Dim lenMode As MarketMode = MarketMode.None
        If lenMode = MarketMode.None Then
          Dim lnLeg As Integer
          For lnLeg = 0 To Legs.Count - 1
            lenMode = Legs(lnLeg).Market.GetDepth().Mode
            If lenMode <> MarketMode.None Then Exit For
          Next
        End If
        If lenMode = MarketMode.None Then
          For Each loMarket As Market In Contract.OutrightMarkets
            ' Markets that expire before this one are skipped, and the first non-None mode found
            ' ends the search.
            If loMarket IsNot Me AndAlso loMarket.ExpiryDate >= ExpiryDate Then
              lenMode = loMarket.GetDepth.Mode
              If lenMode <> MarketMode.None Then Exit For
            End If
          Next
        End If
        If lenMode = MarketMode.None AndAlso Underlying IsNot Nothing Then lenMode = Underlying.GetDepth.Mode
        ' The RFQ depth is built with the borrowed mode, or None if no other market had a mode.
        moDepth = New MarketDepth(moDepth, poMessage, lenMode)
        moStaleDepth = moDepth
        RaiseMarketDepth()
        Contract.ProcessMarketRFQ(Me)
    End Select
  End Sub

  Friend Function ProcessContractQuote(ByVal poItem As MsgContractQuoteD.Quote) As Boolean
    ' The single-argument form passes the current mode, so the update then depends only on the
    ' quote time.
    Return ProcessContractQuote(poItem, GetDepth.Mode)
  End Function

  Friend Function ProcessContractQuote(ByVal poItem As MsgContractQuoteD.Quote, ByVal penMode As MarketMode) As Boolean
    If menDepthBuffer = DepthBuffer.None Then
      ' The depth is replaced when the quote is newer or the mode differs. True still tells the
      ' contract that the market is contract-fed when nothing changed.
      If poItem.Time > moDepth.Time OrElse GetDepth.Mode <> penMode Then
        moDepth = New MarketDepth(moDepth, poItem, penMode)
        RaiseMarketDepth()
      End If
      Return True
    Else
      Return False ' Don't clone, we use the depth buffer's direct into contract
    End If
  End Function

  Friend Sub ProcessQuoteSnapshot(ByVal poMessage As MsgContractSnapshotResponseD, ByVal poItem As MsgContractSnapshotResponseD.Market)
    ' Snapshots apply only to contract-fed markets, and each part below needs both a newer
    ' timestamp and the matching Include flag.
    If menDepthBuffer <> DepthBuffer.None Then
      Return
    End If

    ' Process settlement, open interest and cleared volume updates from a snapshot
    If (poItem.SettlementTime > moSettlement.Time OrElse _
        poItem.OpenInterestTime > moSettlement.OpenInterestTime OrElse _
        poItem.PrevOpenInterestTime > moSettlement.PrevOpenInterestTime OrElse _
        poItem.ClearedVolumeTime > moSettlement.ClearedVolumeTime) AndAlso _
       (poMessage.Include.HasFlag(SnapshotInclude.Settlement) OrElse poMessage.Include.HasFlag(SnapshotInclude.OpenInterest) OrElse poMessage.Include.HasFlag(SnapshotInclude.Cleared)) Then
      ' A newer settlement, open interest, previous open interest or cleared volume time is enough
      ' for this, as long as any one of the three related flags is included.
      moSettlement = New MarketSettlement(moSettlement, poMessage, poItem)
      moStaleSettlement = moSettlement
      RaiseMarketSettlement(moSettlement)
    End If

    ' Process high low updates from a contract quote
    If poItem.HighLowTime > moHighLow.Time AndAlso poMessage.Include.HasFlag(SnapshotInclude.HighLow) Then
      ' The high/low is replaced only for a newer time with the HighLow flag set.
      moHighLow = New MarketHighLow(moHighLow, poMessage, poItem)
      RaiseMarketHighLow(moHighLow)
    End If

    ' Process trade updates from a contract quote
    If poItem.LastTradeTime > moTrade.Time AndAlso (poMessage.Include.HasFlag(SnapshotInclude.Trades) OrElse poMessage.Include.HasFlag(SnapshotInclude.Implied)) Then
      ' The trade is updated without a trade event, and the depth event below is the only
      ' notification.
      moTrade = New MarketTrade(moTrade, poMessage, poItem)
      moStaleTrade = moTrade
    End If

    ' Process quote updates from a contract quote
    If Not (poItem.Time <= moDepth.Time OrElse poMessage.Include.HasFlag(SnapshotInclude.Depth) = False) OrElse (poMessage.Include.HasFlag(SnapshotInclude.DepthMode) AndAlso moDepth.Mode = MarketMode.None AndAlso poItem.Mode <> MarketMode.None) Then
      ' The depth is replaced when the item is newer and Depth is included, or when DepthMode is
      ' included and the item brings a mode to a market that has none yet.
      moDepth = New MarketDepth(moDepth, poMessage, poItem)
    End If

    ' The depth event fires even when no part of the snapshot changed anything.
    moStaleDepth = moDepth
    RaiseMarketDepth()
  End Sub

  Friend Sub QuoteFeedUnsubscribed()
    ' Only contract-fed markets lose their depth when the quote feed goes away; a subscribed
    ' buffer keeps its own depth.
    If menDepthBuffer <> DepthBuffer.None Then
      Return
    End If

    ClearDepth()
  End Sub

  Private Sub ProcessDepthTrade(ByVal poMessage As MsgMarketBase)
    Dim loMessage As MsgMarketDepthTradeD = DirectCast(poMessage, MsgMarketDepthTradeD)

    If moTrade.TotalTradedVolume < loMessage.TotalTradedVolume Then
      ' When TradeSummary is off, a trade made of several orders is split into one trade per
      ' order. Each part carries a running total that starts from the total before this trade.
      If Me.Host.Settings.TradeSummary = False AndAlso loMessage.OrderVolumes IsNot Nothing AndAlso loMessage.OrderVolumes.Length > 1 Then
        ' Legacy software will not understand multi-order visible trades
        Dim lnRunningTotal As Integer = loMessage.TotalTradedVolume - loMessage.LastTradeVolume
        ' Example: total 110, last volume 10 and order volumes 4 and -6 give a running start of
        ' 100, then trades of 4 (total 104) and 6 (total 110). Volumes are made positive with Abs.
        For Each lnVolume As Integer In loMessage.OrderVolumes
          lnVolume = Math.Abs(lnVolume)
          Dim loSummary As New MsgMarketDepthTradeD
          loSummary.AtBidOrOffer = loMessage.AtBidOrOffer
          loSummary.Delayed = loMessage.Delayed
          loSummary.DueToSpread = loMessage.DueToSpread
          loSummary.LastTradePrice = loMessage.LastTradePrice
          loSummary.MarketID = loMessage.MarketID
          loSummary.MarketIdent = loMessage.MarketIdent
          loSummary.Time = loMessage.Time
          loSummary.LastTradeVolume = lnVolume
          lnRunningTotal += loSummary.LastTradeVolume
          loSummary.TotalTradedVolume = lnRunningTotal
          loSummary.TotalTradeCount = loMessage.TotalTradeCount
          ' Each split trade is chained onto the previous one and raised on its own, so handlers
          ' see every order.
          moTrade = New MarketTrade(Host, Me, New MsgContractTradeD2.Trade(loSummary), moTrade)
          moStaleTrade = moTrade
          RaiseMarketTrade(moTrade)
        Next
      Else
        ' The unsplit path turns the message into a contract trade item so both trade sources
        ' share one constructor.
        moTrade = New MarketTrade(Host, Me, New MsgContractTradeD2.Trade(loMessage), moTrade)
        moStaleTrade = moTrade
        RaiseMarketTrade(moTrade)
      End If
      ' As in ProcessContractTrade, the depth event held back by ProcessDepth is raised once the
      ' trade has arrived.
      If mbRaiseDepthOnTrade Then
        mbRaiseDepthOnTrade = False
        RaiseMarketDepth()
      End If
    Else
      If Contract.ContractType <> ContractType.MidcurveFuture Then ' Midcurves have no contract snapshots when subscribed with a depth buffer
        Trace.WriteLine(String.Format("Market::ProcessDepthTrade [{0}] " & _
                                      "Ignoring trade due to new TTV [{1}] less than existing TTV [{2}]", _
                                      MarketID, loMessage.TotalTradedVolume, moTrade.TotalTradedVolume), _
                        "T4APIPlus")
      End If
    End If
  End Sub

  Friend Function ProcessContractSettlement(ByVal poItem As MsgContractTradeD2.Item) As Boolean
    If menDepthBuffer = DepthBuffer.None Then
      ' The settlement is applied only for contract-fed markets, with no event. The trade is
      ' copied from the current one so that it stays a separate object from the trade before the
      ' settlement.
      Dim loSettlement As New MarketSettlement(moSettlement, poItem)
      moSettlement = loSettlement
      Dim loTrade As New MarketTrade(GetTrade)
      moTrade = loTrade
      moStaleTrade = moTrade
      moStaleSettlement = moSettlement
      Return True
    Else
      Return False
    End If
  End Function

  Private Sub ProcessSettlement(ByVal poMessage As MsgMarketBase)
    Dim loMessage As MsgMarketSettlementD = DirectCast(poMessage, MsgMarketSettlementD)

    ' This is the depth-feed counterpart: it builds the settlement from the message, copies the
    ' trade the same way and raises the settlement event.
    Dim loSettlement As New MarketSettlement(Host, Me, loMessage)
    moSettlement = loSettlement
    Dim loTrade As New MarketTrade(GetTrade)
    moTrade = loTrade

    moStaleTrade = moTrade
    moStaleSettlement = moSettlement

    RaiseMarketSettlement(loSettlement)
  End Sub

  Friend Function ProcessContractHighLow(ByVal poItem As MsgContractTradeD2.Item) As Boolean
    ' The high/low from the contract is applied only for contract-fed markets, with no event
    ' raised here.
    If menDepthBuffer = DepthBuffer.None Then
      Dim loHighLow As New MarketHighLow(moHighLow, poItem)
      moHighLow = loHighLow
      Return True
    Else
      Return False
    End If
  End Function

  Private Sub ProcessHighLow(ByVal poMessage As MsgMarketBase)
    Dim loMessage As MsgMarketHighLowD = DirectCast(poMessage, MsgMarketHighLowD)
    ' An update for an older trade date is dropped; the same date or a later one replaces the
    ' high/low.
    If moHighLow Is Nothing OrElse loMessage.TradeDate >= moHighLow.TradeDate Then
      Dim loHighLow As New MarketHighLow(Host, Me, loMessage)
      moHighLow = loHighLow
      RaiseMarketHighLow(loHighLow)
    End If
  End Sub

  Private Sub ProcessPriceLimits(ByVal poMessage As MsgMarketBase)
    Dim loMessage As MsgMarketPriceLimitsD = DirectCast(poMessage, MsgMarketPriceLimitsD)

    Dim loPriceLimits As New MarketPriceLimits(Host, Me, loMessage)
    moPriceLimits = loPriceLimits

    RaiseMarketPriceLimits(loPriceLimits)
  End Sub

  Private Sub ProcessTradeVolume(ByVal poMessage As MsgMarketBase)
    ' Trade volume and history messages are taken only while a depth buffer is held. Incomplete
    ' volume messages are ignored entirely.
    If menDepthBuffer = DepthBuffer.None Then
      Return
    End If

    Dim loMessage As MsgMarketTradeVolumeD = DirectCast(poMessage, MsgMarketTradeVolumeD)
    If loMessage.Complete Then
      ' The stored message becomes the base that RaiseMarketTrade queues later trades into.
      moTradeVolume = loMessage
      RaiseEvent MarketTradeVolume(Me, loMessage)
    End If
    If loMessage.Complete Then
      RaiseMarketDepth()
    End If
  End Sub

  Private Sub ProcessTradeHistory(ByVal poMessage As MsgMarketBase)
    If menDepthBuffer = DepthBuffer.None Then
      Return
    End If

    Dim loMessage As MsgMarketTradeHistoryD = DirectCast(poMessage, MsgMarketTradeHistoryD)
    ' A later trade date replaces the history, and so does the same date with at least as many
    ' entries. The depth event still fires when the message is kept out.
    If loMessage.TradeDate > moTradeHistory.TradeDate OrElse (loMessage.TradeDate = moTradeHistory.TradeDate AndAlso loMessage.GetList.Count >= moTradeHistory.GetList.Count) Then
      moTradeHistory = loMessage
      RaiseEvent MarketTradeHistory(Me, loMessage)
    End If
    RaiseMarketDepth()

  End Sub

#End Region

  Public Overrides Function ToString() As String
    ' The full description comes from the display object, which RaiseMarketDetails refreshes.
    Return Display.Description(True)
  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Dim loOther As Market = TryCast(obj, Market)
    If loOther Is Nothing Then Return False
    ' Only MarketID decides equality, and GetHashCode hashes the same value, so the two stay
    ' consistent.
    Return loOther.MarketID = MarketID
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return MarketID.GetHashCode
  End Function

#End Region

#Region "Sorting"

  Public Function CompareTo(ByVal other As Market) As Integer Implements IComparable(Of Market).CompareTo
    ' A Nothing argument gives -1, which places it after every market.
    If other Is Nothing Then Return -1
    If ReferenceEquals(other, Me) Then Return 0
    Dim loOther As Market = other
    Try
      ' Contract
      Dim lnValue As Integer = Contract.CompareTo(loOther.Contract)
      If lnValue <> 0 Then
        Return lnValue
      End If

      ' Expiry
      lnValue = ExpiryDate.CompareTo(loOther.ExpiryDate)
      If lnValue <> 0 Then
        Return lnValue
      End If

      ' Strategies afterwards
      If ContractType = ContractType.OutrightSpot AndAlso _
         (loOther.ContractType = ContractType.OutrightFuture OrElse _
          loOther.ContractType = ContractType.OutrightPhysical) Then
        ' Within the same contract and expiry, spot markets sort after future or physical
        ' outrights.
        Return 1
      ElseIf loOther.ContractType = ContractType.OutrightSpot AndAlso _
             (ContractType = ContractType.OutrightFuture OrElse _
              ContractType = ContractType.OutrightPhysical) Then
        Return -1
      End If

      ' A fresh NumberFormatInfo gives culture-independent number parsing. When both Details
      ' strings parse, they are compared as numbers first, so text such as "9.5" sorts before
      ' "10".
      Dim loFormatProvider As New Globalization.NumberFormatInfo
      Dim lnParse1, lnParse2 As Double
      ' If only one side parses, or the numbers are equal, the code falls through to a plain
      ' string comparison of Details.
      If Double.TryParse(Details, Globalization.NumberStyles.Any, loFormatProvider, lnParse1) AndAlso Double.TryParse(loOther.Details, Globalization.NumberStyles.Any, loFormatProvider, lnParse2) Then
        ' Numerical sort
        lnValue = lnParse1.CompareTo(lnParse2)
        If lnValue <> 0 Then
          Return lnValue
        End If
      End If

      ' Details
      lnValue = Details.CompareTo(loOther.Details)
      If lnValue <> 0 Then
        Return lnValue
      End If

      ' Contract Type
      lnValue = ContractType.CompareTo(loOther.ContractType)
      If lnValue <> 0 Then
        Return lnValue
      End If

      ' Strategy Type
      lnValue = StrategyType.CompareTo(loOther.StrategyType)
      If lnValue <> 0 Then
        Return lnValue
      End If

      ' Sort on legs
      For lnIndex As Integer = 0 To Math.Min(Legs.Count, loOther.Legs.Count) - 1
        ' Legs are compared in pairs by recursive market comparison, skipping pairs where either
        ' leg or its market is missing.
        Dim loLeg As MarketLeg = Legs(lnIndex)
        Dim loLegOther As MarketLeg = loOther.Legs(lnIndex)
        If loLeg IsNot Nothing AndAlso loLegOther IsNot Nothing Then
          Dim loLegMarket As Market = loLeg.Market
          Dim loLegMarketOther As Market = loLegOther.Market
          If loLegMarket IsNot Nothing AndAlso loLegMarketOther IsNot Nothing Then
            Dim lnLegResult As Integer = loLegMarket.CompareTo(loLegMarketOther)
            If lnLegResult <> 0 Then
              Return lnLegResult
            End If
          End If
        End If
      Next

      ' Compare legs (symbol/maturity sort done).  Longer list comes after shorter list 
      lnValue = Legs.Count.CompareTo(loOther.Legs.Count)
      ' When the common legs match, the market with fewer legs sorts first.
      If lnValue <> 0 Then
        Return lnValue
      End If

    Catch ex As Exception
      ' Any exception is traced and the comparison falls back to MarketID, so CompareTo does not
      ' throw from this block.
      Trace.WriteLine(String.Format("Market::CompareTo [{0}] " & _
                                    "Error comparing to market: [{1}]: {2}", _
                                    MarketID, loOther.MarketID, ex.ToString), _
                      "Error")
    End Try

    ' Backup via market ID if major key elements are equal
    Return MarketID.CompareTo(loOther.MarketID)
  End Function

  Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
    ' A non-Market object becomes Nothing and so returns -1.
    Return CompareTo(TryCast(obj, Market))
  End Function

#End Region

#Region "Message Handling"

  Friend Sub Message(ByVal poMessage As MsgMarketBase)
    Select Case poMessage.MessageType
      Case MessageType.MarketDetailsReport
        ' Each details report is counted in the host's performance figures before it is applied.
        moHost.Performance.IncrementMarketDetails()
        ProcessDetails(poMessage)
      Case MessageType.MarketDepthSubscribeReject
        ' A depth reject is wrapped as a depth message so ProcessDepth records the Rejected mode,
        ' which DepthSubscribe and ResubscribeIfRejected then act on.
        ProcessDepth(New MsgMarketDepthD(DirectCast(poMessage, MsgMarketDepthSubscribeReject)))
      Case MessageType.MarketDepth
        ProcessDepth(poMessage)
      Case MessageType.MarketDepthTrade
        ProcessDepthTrade(poMessage)
      Case MessageType.MarketSettlement
        ProcessSettlement(poMessage)
      Case MessageType.MarketHighLow
        ProcessHighLow(poMessage)
      Case MessageType.MarketPriceLimits
        ProcessPriceLimits(poMessage)
      Case MessageType.MarketTradeVolume
        ProcessTradeVolume(poMessage)
      Case MessageType.MarketTradeHistory
        ProcessTradeHistory(poMessage)
      Case MessageType.MarketSnapshot
        ' A snapshot is a container of market messages, and each one goes back through this method
        ' in the order it appears.
        For Each loMessage As MsgMarketBase In DirectCast(poMessage, MsgMarketSnapshotD)
          Message(loMessage)
        Next
      Case MessageType.MarketByOrderSnapshot
        ProcessMBOSnapshot(DirectCast(poMessage, MsgMarketByOrderSnapshot))
      Case MessageType.MarketByOrderUpdate
        ProcessMBOUpdate(DirectCast(poMessage, MsgMarketByOrderUpdate))
      Case MessageType.MarketByOrderReject
        ProcessMBOReject(DirectCast(poMessage, MsgMarketByOrderReject))
      ' Subscribe accepts and rejects for settlement, high/low and price limits are recognised
      ' here but cause no change.
      Case MessageType.MarketSettlementSubscribeReject
      Case MessageType.MarketSettlementSubscribeAccept
      Case MessageType.MarketHighLowSubscribeReject
      Case MessageType.MarketHighLowSubscribeAccept
      Case MessageType.MarketPriceLimitsSubscribeReject
      Case MessageType.MarketPriceLimitsSubscribeAccept
    End Select
  End Sub

#End Region

#Region "IMarketConversion"

  Public ReadOnly Property ClearingDecimals As Integer Implements Price.IMarketConversion.ClearingDecimals
    Get
      ' These conversion values come from the latest details message, so they change when
      ' ProcessDetails assigns new details.
      Return moDetails.ClearingDecimals
    End Get
  End Property

  Public ReadOnly Property Decimals As Integer Implements Price.IMarketConversion.Decimals
    Get
      Return moDetails.Decimals
    End Get
  End Property

  Public ReadOnly Property MarketID As String Implements Price.IMarketConversion.MarketID
    Get
      Return moDetails.MarketID
    End Get
  End Property

  Public ReadOnly Property MinPriceIncrement() As Price Implements Price.IMarketConversion.MinPriceIncrement
    Get
      Return moDetails.MinPriceIncrement
    End Get
  End Property

  Public ReadOnly Property PointValue() As Decimal Implements Price.IMarketConversion.PointValue
    Get
      Return moDetails.PointValue
    End Get
  End Property

  Public ReadOnly Property PriceCode() As String Implements Price.IMarketConversion.PriceCode
    Get
      Return moDetails.PriceCode
    End Get
  End Property

  Public ReadOnly Property RealDecimals As Integer Implements Price.IMarketConversion.RealDecimals
    Get
      Return moDetails.RealDecimals
    End Get
  End Property

  Public ReadOnly Property VPT As VPT Implements Price.IMarketConversion.VPT
    Get
      ' This returns the VPT built in ProcessDetails, or Nothing when the details carried neither
      ' VTT text nor a minimum cab price.
      Return moVPT
    End Get
  End Property

  Public ReadOnly Property MinCabPrice As Price? Implements Price.IMarketConversion.MinCabPrice
    Get
      Return moDetails.MinCabPrice
    End Get
  End Property

  Public ReadOnly Property YieldBasis As Integer Implements Price.IMarketConversion.YieldBasis
    Get
      ' The yield values come from the contract rather than the market details, so every market of
      ' a contract reports the same figures.
      Return moContract.YieldBasis
    End Get
  End Property

  Public ReadOnly Property YieldParValue As Double Implements Price.IMarketConversion.YieldParValue
    Get
      Return moContract.YieldParValue
    End Get
  End Property

  Public ReadOnly Property YieldPaymentsPerYear As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
    Get
      Return moContract.YieldPaymentsPerYear
    End Get
  End Property

  Public ReadOnly Property YieldRate As Double Implements Price.IMarketConversion.YieldRate
    Get
      Return moContract.YieldRate
    End Get
  End Property

  Public ReadOnly Property YieldRedemption As Double Implements Price.IMarketConversion.YieldRedemption
    Get
      Return moContract.YieldRedemption
    End Get
  End Property

  Public ReadOnly Property YieldValueDenominator As Integer Implements Price.IMarketConversion.YieldValueDenominator
    Get
      Return moContract.YieldValueDenominator
    End Get
  End Property

  Public ReadOnly Property YieldYears As Integer Implements Price.IMarketConversion.YieldYears
    Get
      Return moContract.YieldYears
    End Get
  End Property

#End Region

#End Region

End Class
