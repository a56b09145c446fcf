Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart

Namespace QuoteBoard

    ''' <summary>
    ''' One market of the quote board: loads it (by ID, or through its continuation settings),
    ''' subscribes to its depth and trade history, follows the position of the board's account in
    ''' it and gives the grid its row values (ToArray, laid out by MColDataIndex).
    ''' </summary>
    Public Class MarketGridRow
        Implements IDisposable

        ''' <summary>
        ''' MarketUpdate is raised for filtered depth changes, trades, high/low and settlement;
        ''' PositionUpdate is raised when the account changes or when this market's position
        ''' changes.
        ''' </summary>
        Public Event MarketUpdate(ByVal poRow As MarketGridRow)
        Public Event PositionUpdate(ByVal poRow As MarketGridRow)
        Public Event MarketLoaded(ByVal poRow As MarketGridRow)
        Public Event ContractTradeDateChanged(ByVal poRow As MarketGridRow)

        ''' <summary>
        ''' Set to Nothing once the loader reports and in Dispose; because the field is WithEvents,
        ''' this also removes its handlers.
        ''' </summary>
        Private WithEvents moLoader As MarketLoader
        ''' <summary>
        ''' Because the field is WithEvents, the depth and trade handlers below follow whichever
        ''' market is assigned, and they stop when Dispose sets it to Nothing.
        ''' </summary>
        Private WithEvents moMarket As Market
        Private WithEvents moContract As Contract
        Private WithEvents moAccount As Account
        ''' <summary>
        ''' Replaced from Account.Positions whenever the account or market changes, and by the
        ''' account's PositionUpdate events for this market.
        ''' </summary>
        Private moPosition As Position
        Private moTradeHistory As MarketTradeHistory
        ''' <summary>
        ''' Kept only until one of the two continuation callbacks runs; both callbacks and Dispose
        ''' clear it.
        ''' </summary>
        Private moContinuation As MarketContinuation

        ''' <summary>
        ''' A new GUID for each row, so two rows for the same market still stay distinct in the
        ''' grid.
        ''' </summary>
        Private ReadOnly msUniqueID As String = Guid.NewGuid.ToString
        Private ReadOnly msExchangeID As String
        Private ReadOnly msContractID As String
        ''' <summary>
        ''' Not ReadOnly, because SetMarket overwrites it with the loaded market's ID, which can
        ''' differ when an alternate market was picked; continuation rows start with "".
        ''' </summary>
        Private msMarketID As String
        Private ReadOnly msDescription As String
        Private ReadOnly moContinuationProperties As ContinuationQuoteboardProperties
        Private meDepthBuffer As DepthBuffer = DepthBuffer.None
        ''' <summary>
        ''' A new ButtonValue replaces each button whenever its label changes, and ToArray hands the
        ''' grid whichever instance is current.
        ''' </summary>
        Private moPullButton As T4Grid.ButtonValue
        Private moFlattenButton As T4Grid.ButtonValue
        Private mbDisposed As Boolean
        ''' <summary>
        ''' Set to True by SetMarket and toggled by the Subscribed setter; MarketCheckSubscription
        ''' reads it.
        ''' </summary>
        Private mbSubscribed As Boolean

        ''' <summary>
        ''' Index and GroupIndex are the sort keys of MarketGridRowComparer, with Index compared
        ''' first.
        ''' </summary>
        Public Property Index As Integer
        Public Property GroupIndex As Integer
        Public Property Volume As Integer
        Public Property TabID As String

        ''' <summary>A market by its IDs; pfAlternate picks another market of the contract when the ID is no longer listed.</summary>
        Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal psDescription As String, ByVal psDetails As String,
                       ByVal piGroupIndex As Integer, ByVal piIndex As Integer, ByVal piVolume As Integer, ByVal psTabID As String, ByVal pfAlternate As Func(Of Market, Boolean), ByVal poAccount As Account)
            msExchangeID = psExchangeID
            msContractID = psContractID
            msMarketID = psMarketID
            msDescription = psDescription
            GroupIndex = piGroupIndex
            Index = piIndex
            Volume = piVolume
            TabID = psTabID
            ' Plain rows get default continuation settings, so the ContinuationSettings column of
            ' ToArray still has a value.
            moContinuationProperties = New ContinuationQuoteboardProperties
            moAccount = poAccount
            ' The buttons exist before any market loads and read 0 until a position is found.
            InitButtons()
            If pfAlternate IsNot Nothing Then
                ' The Func is wrapped in a Predicate, since this GetMarket overload takes one.
                moLoader = GlobalCore.Host.MarketData.GetMarket(psExchangeID, psContractID, psMarketID, psDetails, New Predicate(Of Market)(Function(m) pfAlternate(m)))
            Else
                moLoader = GlobalCore.Host.MarketData.GetMarket(psExchangeID, psContractID, psMarketID, psDetails, True)
            End If
            ' A loader whose list was already complete reported before the handlers were attached.
            If moLoader IsNot Nothing AndAlso moLoader.Complete AndAlso moLoader.Market IsNot Nothing Then moLoader_MarketLoaded(moLoader)
        End Sub

        ''' <summary>A continuation row: the market is the one the continuation settings pick today.</summary>
        Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal poContinuation As ContinuationQuoteboardProperties,
                       ByVal piGroupIndex As Integer, ByVal piIndex As Integer, ByVal piVolume As Integer, ByVal psTabID As String, ByVal poAccount As Account)
            msExchangeID = psExchangeID
            msContractID = psContractID
            ' A continuation row has no market ID or description until the callback runs, so until
            ' then ToArray shows a MarketItem built from empty strings.
            msMarketID = ""
            msDescription = ""
            GroupIndex = piGroupIndex
            Index = piIndex
            Volume = piVolume
            TabID = psTabID
            moContinuationProperties = If(poContinuation, New ContinuationQuoteboardProperties)
            moAccount = poAccount
            InitButtons()
            ' If the contract is not found, no lookup starts and no warning is traced; the row
            ' stays without a market.
            Dim loContract As Contract = GlobalCore.Host.MarketData.GetContract(psExchangeID, psContractID)
            If loContract IsNot Nothing Then
                moContinuation = New MarketContinuation
                moContinuation.GetContinuationMarket(loContract, moContinuationProperties, AddressOf OnContinuationMarketFound, AddressOf OnContinuationMarketNotFound)
            End If
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return msUniqueID
            End Get
        End Property

        Public ReadOnly Property MarketID As String
            Get
                ' After the market loads, this is the loaded market's ID; before that, it is the
                ' ID the row was given, which is "" for continuation rows.
                If moMarket IsNot Nothing Then Return moMarket.MarketID
                Return msMarketID
            End Get
        End Property

        Public ReadOnly Property Market As Market
            Get
                Return moMarket
            End Get
        End Property

        Public ReadOnly Property Position As Position
            Get
                Return moPosition
            End Get
        End Property

        Public ReadOnly Property TradeHistory As MarketTradeHistory
            Get
                Return moTradeHistory
            End Get
        End Property

        Public ReadOnly Property ContinuationProperties As ContinuationQuoteboardProperties
            Get
                Return moContinuationProperties
            End Get
        End Property

        ''' <summary>The quote board depth buffer (QBDepthBuffer) whose changes this row shows; None before its market loads.</summary>
        Public ReadOnly Property DepthBuffer As DepthBuffer
            Get
                Return meDepthBuffer
            End Get
        End Property

        ''' <summary>
        ''' Whether the row keeps its market's depth and trade history subscriptions (the board keeps
        ''' them to the rows it shows).
        ''' </summary>
        Public Property Subscribed As Boolean
            Get
                Return mbSubscribed
            End Get
            Set(ByVal value As Boolean)
                ' Before the market loads, the value is dropped rather than stored, and SetMarket
                ' later subscribes the row regardless.
                If value = mbSubscribed OrElse moMarket Is Nothing Then Return
                mbSubscribed = value
                If value Then
                    ' The trade history lives only while the row is subscribed, so TradeHistory
                    ' and the History column are Nothing while it is not.
                    moTradeHistory = moMarket.CreateTradeHistory()
                ElseIf moTradeHistory IsNot Nothing Then
                    moTradeHistory.Dispose()
                    moTradeHistory = Nothing
                End If
                ' Sends this row's request, SmartTrade and BestOnly or None; the market's
                ' subscription check then counts this row only while mbSubscribed is set.
                moMarket.DepthSubscribe(If(value, DepthBuffer.SmartTrade, DepthBuffer.None), DepthLevels.BestOnly)
            End Set
        End Property

        ''' <summary>The account whose position the row shows; changing it re-reads the position.</summary>
        Public Property Account As Account
            Get
                Return moAccount
            End Get
            Set(ByVal value As Account)
                ' The position is re-read and PositionUpdate is raised even when the same account
                ' is assigned again.
                moAccount = value
                UpdatePosition()
                RaiseEvent PositionUpdate(Me)
            End Set
        End Property

        ''' <summary>Relabels the pull button with the working orders of the position.</summary>
        Public Sub UpdatePullButton()
            Dim liWorking As Integer = 0
            ' Counts working orders on both sides: two working buys and one working sell give a
            ' label of Pull (3).
            If moPosition IsNot Nothing Then liWorking = moPosition.WorkingBuys + moPosition.WorkingSells
            moPullButton = New T4Grid.ButtonValue(String.Format("{0} ({1})", ResourceManager.GetResourceString(Me.GetType, "Pull"), liWorking), AddressOf PullClick, Me)
        End Sub

        ''' <summary>Relabels the flatten button with the net position.</summary>
        Public Sub UpdateFlattenButton()
            Dim liNet As Integer = 0
            ' Net is signed, so a short position of 4 gives a label of Flatten (-4).
            If moPosition IsNot Nothing Then liNet = moPosition.Net
            moFlattenButton = New T4Grid.ButtonValue(String.Format("{0} ({1})", ResourceManager.GetResourceString(Me.GetType, "Flatten"), liNet), AddressOf FlattenClick, Me)
        End Sub

        Private Sub InitButtons()
            UpdatePullButton()
            UpdateFlattenButton()
        End Sub

        Private Sub PullClick(ByVal poValue As Object)
            Try
                ' Nothing is sent when the position has no working buys and no working sells.
                If moPosition IsNot Nothing AndAlso (moPosition.WorkingBuys > 0 OrElse moPosition.WorkingSells > 0) Then
                    GlobalCore.PullOrders(Nothing, moPosition, Nothing, BuySell.Undefined, "")
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>A market order for the opposite of the net position.</summary>
        Private Sub FlattenClick(ByVal poValue As Object)
            Try
                ' There is nothing to flatten without a position, without a market, or when the
                ' net position is zero.
                If moPosition Is Nothing OrElse moMarket Is Nothing OrElse moPosition.Net = 0 Then Return
                Dim liNet As Integer = moPosition.Net
                Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
                ' The side is the opposite of the position and the volume is its size: a net of 5
                ' sends a market day Sell of 5, and a net of -3 sends a Buy of 3, in the account
                ' of the position.
                loSubmit.Add(moPosition.Account, moMarket, If(liNet > 0, BuySell.Sell, BuySell.Buy), PriceType.Market, TimeType.Day,
                             Math.Abs(liNet), Nothing, Nothing, OpenClose.IsNotApplicable, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
                GlobalCore.SubmitOrder(Nothing, loSubmit, Nothing, True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub moLoader_MarketLoaded(ByVal poMarketLoader As MarketLoader) Handles moLoader.MarketLoaded
            ' The market is read before the loader is cleared, because clearing the WithEvents
            ' field also removes this handler's link to the loader.
            Dim loMarket As Market = poMarketLoader.Market
            moLoader = Nothing
            SetMarket(loMarket)
        End Sub

        Private Sub moLoader_MarketLoadFailed(ByVal poMarketLoader As MarketLoader) Handles moLoader.MarketLoadFailed
            ' The row stays without a market, and ToArray keeps filling in only the IDs and the
            ' stored description.
            moLoader = Nothing
            Trace.WriteLine(String.Format("QuoteBoard: market {0} {1} {2} not found", msExchangeID, msContractID, msMarketID), "Warning")
        End Sub

        Private Sub OnContinuationMarketFound(ByVal poMarket As Market, ByVal poProperties As ContinuationChartProperties)
            ' The lookup is finished; poProperties is not used here.
            moContinuation = Nothing
            SetMarket(poMarket)
        End Sub

        Private Sub OnContinuationMarketNotFound(ByVal poContract As Contract, ByVal poProperties As ContinuationChartProperties)
            moContinuation = Nothing
            Trace.WriteLine(String.Format("QuoteBoard: no continuation market for {0} {1}", msExchangeID, msContractID), "Warning")
        End Sub

        Private Sub SetMarket(ByVal poMarket As Market)
            ' A late callback after Dispose, or one with no market, is ignored, so a disposed row
            ' never subscribes again.
            If mbDisposed OrElse poMarket Is Nothing Then Return
            moMarket = poMarket
            msMarketID = poMarket.MarketID
            ' Assigning the WithEvents contract field hooks ContractTradeDateChanged for the new
            ' market.
            moContract = poMarket.Contract
            ' The quote board setting is read only once, here, so later changes to it do not reach
            ' a row that has already loaded.
            meDepthBuffer = GlobalCore.Settings.ContractSettings.QBDepthBuffer
            ' A newly loaded row starts subscribed; the flag is set directly because the
            ' Subscribed setter would do nothing if the flag were already True.
            mbSubscribed = True
            moMarket.DepthSubscribe(DepthBuffer.SmartTrade, DepthLevels.BestOnly)
            moTradeHistory = moMarket.CreateTradeHistory()
            ' UpdatePosition needs both the account and the market, so it has to run after
            ' moMarket is set.
            UpdatePosition()
            RaiseEvent MarketLoaded(Me)
        End Sub

        Private Sub UpdatePosition()
            If moAccount IsNot Nothing AndAlso moMarket IsNot Nothing Then
                moPosition = moAccount.Positions(moMarket)
            Else
                moPosition = Nothing
            End If
            ' The buttons are relabelled from the new position, showing 0 when there is no
            ' position.
            InitButtons()
        End Sub

        Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
            ' While the market re-checks its subscriptions, each subscribed row raises the buffer
            ' and levels to at least SmartTrade and BestOnly; an unsubscribed row leaves them as
            ' they are.
            If Not mbSubscribed Then Return
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.SmartTrade, penDepthBuffer)
            penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.BestOnly, penDepthLevels)
        End Sub

        ''' <summary>Depth changes show only when their buffer is covered by the quote board setting.</summary>
        Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As Market, ByVal poDepth As MarketDepth) Handles moMarket.MarketDepthUpdate
            ' meDepthBuffer is the quote board setting, so a depth change in a buffer it does not
            ' cover raises no update.
            If poMarket.IsDepthBufferSet(meDepthBuffer, poDepth.ChangeBuffer) Then RaiseEvent MarketUpdate(Me)
        End Sub

        Private Sub moMarket_MarketDepthTrade(ByVal poMarket As Market, ByVal poTrade As MarketTrade) Handles moMarket.MarketDepthTrade
            ' The queue is flushed before MarketUpdate, so a redraw triggered by it reads the
            ' flushed trade history.
            If moTradeHistory IsNot Nothing Then moTradeHistory.FlushQueue()
            RaiseEvent MarketUpdate(Me)
        End Sub

        Private Sub moMarket_MarketHighLow(ByVal poMarket As Market, ByVal poHighLow As MarketHighLow) Handles moMarket.MarketHighLow
            RaiseEvent MarketUpdate(Me)
        End Sub

        Private Sub moMarket_MarketSettlement(ByVal poMarket As Market, ByVal poSettlement As MarketSettlement) Handles moMarket.MarketSettlement
            RaiseEvent MarketUpdate(Me)
        End Sub

        Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
            ' The account reports every position it holds; only a position whose Market is this
            ' very market object is taken.
            If moMarket IsNot Nothing AndAlso poPosition IsNot Nothing AndAlso poPosition.Market Is moMarket Then
                moPosition = poPosition
                InitButtons()
                RaiseEvent PositionUpdate(Me)
            End If
        End Sub

        Private Sub moContract_ContractTradeDateChanged(ByVal poContract As Contract, ByVal e As ContractTradeDateChangedEventArgs) Handles moContract.ContractTradeDateChanged
            RaiseEvent ContractTradeDateChanged(Me)
        End Sub

        ''' <summary>The row values in MColDataIndex order; before the market loads only the IDs are filled.</summary>
        Public Function ToArray() As Object()
            ' The array is sized to LastTradeNetChangePercent, so that member must stay the
            ' highest MColDataIndex value, or writing to a higher index goes out of range.
            Dim laValues(MColDataIndex.LastTradeNetChangePercent) As Object
            laValues(MColDataIndex.UniqueID) = msUniqueID
            laValues(MColDataIndex.Index) = Index
            ' The row itself is stored in the array, so the grid can get back to this object from
            ' its data.
            laValues(MColDataIndex.Row) = Me
            laValues(MColDataIndex.GroupIndex) = GroupIndex
            laValues(MColDataIndex.ExchangeID) = msExchangeID
            laValues(MColDataIndex.ContractID) = msContractID
            laValues(MColDataIndex.MarketID) = MarketID
            laValues(MColDataIndex.Volume) = Volume
            laValues(MColDataIndex.ContinuationSettings) = moContinuationProperties.Continuation
            laValues(MColDataIndex.PullWorking) = moPullButton
            laValues(MColDataIndex.Flatten) = moFlattenButton
            If moMarket Is Nothing Then
                ' Before the market loads, every market column except Market stays Nothing.
                laValues(MColDataIndex.Market) = New MarketItem(msMarketID, msDescription)
                Return laValues
            End If
            ' If an exception occurs partway, the columns filled so far are kept, the rest stay
            ' Nothing, and the array is still returned.
            Try
                Dim loDepth As MarketDepth = moMarket.GetDepth
                Dim loTrade As MarketTrade = moMarket.GetTrade
                Dim loSettlement As MarketSettlement = moMarket.GetSettlement
                Dim loHighLow As MarketHighLow = moMarket.GetHighLow
                Dim loBid As PriceVolume = loDepth.DisplayBestBid
                Dim loOffer As PriceVolume = loDepth.DisplayBestOffer

                laValues(MColDataIndex.Exchange) = moMarket.Display.ExchangeDescription
                laValues(MColDataIndex.Contract) = moMarket.Display.ContractDescription
                laValues(MColDataIndex.ProductExpiryDate) = moMarket.ExpiryDate
                laValues(MColDataIndex.Market) = New MarketItem(moMarket)
                laValues(MColDataIndex.MarketMode) = loDepth.Mode
                laValues(MColDataIndex.NetChange) = loTrade.DisplayNetChange
                ' The same MarketHighLow object fills Range, Open, High and Low, and the same
                ' settlement object fills LastSettlement and VWAP.
                laValues(MColDataIndex.Range) = loHighLow
                laValues(MColDataIndex.History) = moTradeHistory
                laValues(MColDataIndex.LastTradePrice) = loTrade
                ' A zero volume is left as Nothing rather than 0, and an empty bid or offer leaves
                ' its columns as Nothing as well.
                If loTrade.DisplayLastTradeVolume > 0 Then laValues(MColDataIndex.LastTradeVolume) = loTrade.DisplayLastTradeVolume
                If Not loBid.IsEmpty Then
                    laValues(MColDataIndex.BestBidPrice) = loBid.Price
                    laValues(MColDataIndex.BestBidVolume) = loBid.Volume
                End If
                If Not loOffer.IsEmpty Then
                    laValues(MColDataIndex.BestOfferPrice) = loOffer.Price
                    laValues(MColDataIndex.BestOfferVolume) = loOffer.Volume
                End If
                laValues(MColDataIndex.LastSettlement) = loSettlement
                laValues(MColDataIndex.Currency) = moMarket.Contract.Currency
                laValues(MColDataIndex.ExpiryDate) = moMarket.ExpiryDate
                laValues(MColDataIndex.Open) = loHighLow
                laValues(MColDataIndex.High) = loHighLow
                laValues(MColDataIndex.Low) = loHighLow
                If loTrade.TotalTradedVolume > 0 Then laValues(MColDataIndex.TotalTradedVolume) = loTrade.TotalTradedVolume
                laValues(MColDataIndex.LastTradingDate) = moMarket.LastTradingDate
                laValues(MColDataIndex.DelistDate) = moMarket.DelistDate
                laValues(MColDataIndex.TradeDate) = moMarket.Contract.GetTradeDate
                laValues(MColDataIndex.OpenInterest) = loSettlement.DisplayOpenInterest
                laValues(MColDataIndex.ClearedVolume) = loSettlement.DisplayClearedVolume
                laValues(MColDataIndex.VWAP) = loSettlement
                laValues(MColDataIndex.NetChangePercent) = loTrade.DisplayNetChangePercent
                laValues(MColDataIndex.LastSettlementTicks) = loSettlement.DisplayLastSettlementPrice
                laValues(MColDataIndex.LastSettlementDecimal) = loSettlement.DisplayLastSettlementDecimal
                laValues(MColDataIndex.PriceCode) = moMarket.PriceCode
                If moMarket.Underlying IsNot Nothing Then laValues(MColDataIndex.UnderlyingMarketID) = moMarket.Underlying.MarketID
                laValues(MColDataIndex.StrategyType) = moMarket.StrategyType
                If moPosition IsNot Nothing Then
                    laValues(MColDataIndex.NetPosition) = moPosition.Net
                    laValues(MColDataIndex.WorkingBuys) = moPosition.WorkingBuys
                    laValues(MColDataIndex.WorkingSells) = moPosition.WorkingSells
                End If
                laValues(MColDataIndex.NetChangeHeld) = Price.ToDisplay(moMarket, loTrade.NetChangeHeld)
                ' F2 keeps two decimals, so 1.234 becomes 1.23%.
                laValues(MColDataIndex.NetChangeHeldPercent) = String.Format("{0:F2}%", loTrade.NetChangeHeldPercent)
                laValues(MColDataIndex.NetChangeSession) = Price.ToDisplay(moMarket, loTrade.NetChangeSession)
                laValues(MColDataIndex.NetChangeSessionPercent) = String.Format("{0:F2}%", loTrade.NetChangeSessionPercent)
                laValues(MColDataIndex.HeldSettlementTicks) = loSettlement.DisplayHeldSettlementPrice
                laValues(MColDataIndex.HeldSettlementDecimal) = loSettlement.DisplayHeldSettlementDecimal
                laValues(MColDataIndex.SessionSettlementTicks) = loSettlement.DisplaySessionSettlementPrice
                laValues(MColDataIndex.SessionSettlementDecimal) = loSettlement.DisplaySessionSettlementDecimal
                ' Both settlement formats are joined as ticks / decimal.
                laValues(MColDataIndex.SessionSettlementAllFormats) = String.Format("{0} / {1}", loSettlement.DisplaySessionSettlementPrice, loSettlement.DisplaySessionSettlementDecimal)
                laValues(MColDataIndex.HeldSettlement) = Price.ToDisplay(moMarket, loSettlement.DisplayHeldSettlement)
                laValues(MColDataIndex.SessionSettlement) = Price.ToDisplay(moMarket, loSettlement.DisplaySessionSettlement)
                laValues(MColDataIndex.SettlementChange) = Price.ToDisplay(moMarket, loSettlement.SettleChangePrice)
                laValues(MColDataIndex.SettlementChangePercent) = String.Format("{0:F2}%", loSettlement.SettleChangePercent)
                laValues(MColDataIndex.StrikeDetails) = moMarket.Details
                laValues(MColDataIndex.StrikePriceValue) = moMarket.StrikePriceValue

                ' Net change against the settlement for settlement, best bid, best offer and last trade.
                Dim loSettle As Price? = loSettlement.DisplaySettlement
                ' The settlement is compared with itself, so when it exists its change and percent
                ' are both zero.
                SetNetChange(laValues, MColDataIndex.LastSettlementNetChange, MColDataIndex.LastSettlementNetChangePercent, loSettle, loSettle)
                ' An empty bid or offer passes Nothing, which gives NetChangeGridValue.Empty and 0
                ' in SetNetChange.
                SetNetChange(laValues, MColDataIndex.BestBidNetChange, MColDataIndex.BestBidNetChangePercent, If(loBid.IsEmpty, Nothing, CType(loBid.Price, Price?)), loSettle)
                SetNetChange(laValues, MColDataIndex.BestOfferNetChange, MColDataIndex.BestOfferNetChangePercent, If(loOffer.IsEmpty, Nothing, CType(loOffer.Price, Price?)), loSettle)
                SetNetChange(laValues, MColDataIndex.LastTradeNetChange, MColDataIndex.LastTradeNetChangePercent, loTrade.DisplayLastTradePrice, loSettle)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return laValues
        End Function

        ''' <summary>poPrice minus poSettlement as a NetChangeGridValue, and the change in percent of the settlement.</summary>
        Private Sub SetNetChange(ByVal paValues As Object(), ByVal piChange As MColDataIndex, ByVal piPercent As MColDataIndex, ByVal poPrice As Price?, ByVal poSettlement As Price?)
            ' A price of 101.5 against a settlement of 100 gives a change of 1.5 and a percent of
            ' 1.5 / 100 * 100 = 1.5.
            If poPrice.HasValue AndAlso poSettlement.HasValue Then
                Dim loChange As Price = poPrice.Value - poSettlement.Value
                paValues(piChange) = New NetChangeGridValue(loChange)
                ' A zero settlement gives a percent of 0, because Decimal division by zero would
                ' throw.
                If poSettlement.Value.DecimalValue <> 0 Then
                    paValues(piPercent) = loChange.DecimalValue / poSettlement.Value.DecimalValue * 100D
                Else
                    paValues(piPercent) = 0D
                End If
            Else
                ' A missing price or settlement shows an empty change and 0 percent.
                paValues(piChange) = NetChangeGridValue.Empty
                paValues(piPercent) = 0D
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose does nothing, and mbDisposed also makes SetMarket ignore callbacks
            ' that arrive late.
            If mbDisposed Then Return
            mbDisposed = True
            ' Clearing the WithEvents loader removes its handlers; a continuation callback can
            ' still arrive afterwards, but SetMarket returns at once.
            moLoader = Nothing
            moContinuation = Nothing
            If moTradeHistory IsNot Nothing Then
                moTradeHistory.Dispose()
                moTradeHistory = Nothing
            End If
            ' Detached first, so the re-check below asks only the market's other subscribers.
            Dim loMarket As Market = moMarket
            moMarket = Nothing
            If loMarket IsNot Nothing Then loMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.BestOnly)
            ' Clearing the WithEvents contract and account removes their trade date and position
            ' handlers.
            moContract = Nothing
            moAccount = Nothing
            moPosition = Nothing
        End Sub

    End Class

    ''' <summary>Orders rows by their Index (the order the user gave the markets), then by group.</summary>
    Public Class MarketGridRowComparer
        Implements IComparer, IComparer(Of MarketGridRow)

        Public Function Compare(ByVal x As MarketGridRow, ByVal y As MarketGridRow) As Integer Implements IComparer(Of MarketGridRow).Compare
            If x Is y Then Return 0
            ' The same reference, including two Nothings, compares equal, and Nothing sorts before
            ' any row.
            If x Is Nothing Then Return -1
            If y Is Nothing Then Return 1
            Dim liResult As Integer = x.Index.CompareTo(y.Index)
            ' GroupIndex only breaks ties: (Index 2, Group 1) comes before (Index 2, Group 3), and
            ' both come after (Index 1, Group 5).
            If liResult = 0 Then liResult = x.GroupIndex.CompareTo(y.GroupIndex)
            Return liResult
        End Function

        Private Function CompareObjects(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Objects that are not rows become Nothing, so two of them compare equal and one sorts
            ' before any row.
            Return Compare(TryCast(x, MarketGridRow), TryCast(y, MarketGridRow))
        End Function
    End Class

    ''' <summary>
    ''' Continuation settings of a quote board row. A plain market row has the type Undefined;
    ''' VolumeBased or ExpirationBased rows show the market those settings pick.
    ''' </summary>
    <DALLEDEX.T4Grid.Configuration.Configurable("Continuation Settings", "Settings for how the quote board picks a contract's current market.")>
    Public Class ContinuationQuoteboardProperties
        Inherits ContinuationChartProperties

        Public Sub New()
            MyBase.New()
            ' Set after the base constructor runs, so it replaces whatever type the base class
            ' sets.
            ContinuationType = T4Chart.ContinuationType.Undefined
        End Sub
    End Class

End Namespace
