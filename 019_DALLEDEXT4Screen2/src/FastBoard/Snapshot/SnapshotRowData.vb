Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports FASTDataIndex = DALLEDEX.T4Screen2.FastBoard.FastGrid.FASTDataIndex

Namespace FastBoard.Snapshot
    ''' <summary>
    ''' One row of the FaST board: a market's best bid and offer, its trades and RFQs, and the
    ''' strategy item that prices it (theoretical value and greeks). Edges are cash: the bid edge is
    ''' what selling at the bid makes over theo, the offer edge what buying at the offer makes.
    ''' ToArray gives the row's values in FASTDataIndex order for the grid and its filters.
    ''' </summary>
    Friend Class SnapshotRowData
        Implements IDisposable

        Private ReadOnly moMarket As Market
        ''' <summary>
        ''' Declared WithEvents so that CalculationUpdate from the strategy item reaches the handler
        ''' that flags the row.
        ''' </summary>
        Private WithEvents moStrategyItem As StrategySnapshotItem

        ''' <summary>
        ''' Each side is Nothing when the book side is empty or missing, and the matching volume is
        ''' then 0.
        ''' </summary>
        Private moBestBid As Price?
        Private moBestOffer As Price?
        Private miBestBidVolume As Integer
        Private miBestOfferVolume As Integer
        Private moLastTrade As Price?
        Private miLastTradeVolume As Integer
        ''' <summary>
        ''' Stays Date.MinValue until a trade is seen, and ToArray shows that value as an empty
        ''' cell.
        ''' </summary>
        Private mdtLastTradeTime As DateTime
        Private mdtLastRFQTime As DateTime
        Private meTradeAtBidorOffer As BidOffer = BidOffer.None
        Private miTotalTradedVolume As Integer
        Private miTotalTradeCount As Integer
        ''' <summary>
        ''' Goes up by one for each UpdateMarketTrade or UpdateMarketRFQ call. Full snapshots
        ''' through UpdateMarketItem do not change it, and nothing here resets it.
        ''' </summary>
        Private miActivityLevel As Integer

        Public Sub New(market As Market, calculationtimer As OptionSheet.CalculationTimer)
            moMarket = market
            ' The item is built from the market and first initialised with the calculation timer.
            ' UpdateMarketQuote later initialises it again with Init(Nothing, True).
            moStrategyItem = StrategySnapshotItem.FromMarket(market)
            moStrategyItem.Init(calculationtimer)
        End Sub

        ''' <summary>The row's strategy item goes with it (the snapshot manager hands removed rows to Core.DelayedDispose).</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Setting the field to Nothing makes a second Dispose do nothing. Afterwards Theo,
            ' both edges and every greek column read as Nothing.
            If moStrategyItem IsNot Nothing Then moStrategyItem.Dispose()
            moStrategyItem = Nothing
        End Sub

        Public ReadOnly Property Market As Market
            Get
                Return moMarket
            End Get
        End Property

        Public ReadOnly Property MarketID As String
            Get
                Return moMarket.MarketID
            End Get
        End Property

        Public ReadOnly Property StrategyItem As StrategySnapshotItem
            Get
                Return moStrategyItem
            End Get
        End Property

        ''' <summary>Set when the strategy item recalculated; the snapshot timer sends the row again.</summary>
        Public Property ManualUpdateRequired As Boolean

        Public ReadOnly Property BestBidPrice As Price?
            Get
                Return moBestBid
            End Get
        End Property

        Public ReadOnly Property BestOfferPrice As Price?
            Get
                Return moBestOffer
            End Get
        End Property

        Public ReadOnly Property BestBidVolume As Integer
            Get
                Return miBestBidVolume
            End Get
        End Property

        Public ReadOnly Property BestOfferVolume As Integer
            Get
                Return miBestOfferVolume
            End Get
        End Property

        Public ReadOnly Property DisplayLastTradeVolume As Integer
            Get
                Return miLastTradeVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeTime As DateTime
            Get
                Return mdtLastTradeTime
            End Get
        End Property

        Public ReadOnly Property TradeAtBidorOffer As BidOffer
            Get
                Return meTradeAtBidorOffer
            End Get
        End Property

        ''' <summary>Bid minus theo, in cash; Nothing without a bid or a theo.</summary>
        Public ReadOnly Property BestBidEdge As Decimal?
            Get
                Dim oTheo As Price? = Theo()
                ' The bid needs volume above 0, so a zero-volume bid gives no edge. If the bid is
                ' above theo the edge is positive. For example, bid 10.50 and theo 10.25 give 0.25
                ' in price terms, which Price.ToCash turns into cash for this market.
                If moBestBid.HasValue AndAlso miBestBidVolume > 0 AndAlso oTheo.HasValue Then
                    Return Price.ToCash(moMarket, moBestBid.Value - oTheo.Value)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>Theo minus offer, in cash; Nothing without an offer or a theo.</summary>
        Public ReadOnly Property BestOfferEdge As Decimal?
            Get
                Dim oTheo As Price? = Theo()
                ' An offer below theo gives a positive edge. For example, offer 10.00 and theo
                ' 10.25 give 0.25 before the Price.ToCash conversion.
                If moBestOffer.HasValue AndAlso miBestOfferVolume > 0 AndAlso oTheo.HasValue Then
                    Return Price.ToCash(moMarket, oTheo.Value - moBestOffer.Value)
                End If
                Return Nothing
            End Get
        End Property

        Private Function Theo() As Price?
            ' A strategy item with any disqualifying reason gives no theo, which blanks
            ' Theoretical and both edges.
            If moStrategyItem Is Nothing OrElse moStrategyItem.DisqualifyingReason <> DisqualifyingReason.None Then Return Nothing
            Return moStrategyItem.Theo
        End Function

        ''' <summary>The market's full snapshot: depth and trade state.</summary>
        Public Sub UpdateMarketItem(market As Market, pbRaise As Boolean)
            ' The quote is updated first and then the trade state. A market with no trade leaves
            ' the trade fields as they were.
            UpdateMarketQuote(market, pbRaise)
            Dim oTrade As MarketTrade = market.GetTrade()
            ' Goes through UpdateTradeTotals only, so a snapshot does not raise the activity
            ' level, and the last trade time can only move later.
            If oTrade IsNot Nothing Then UpdateTradeTotals(oTrade)
        End Sub

        ''' <summary>The best bid and offer from the market's depth, and the strategy item priced again at the underlying's price now.</summary>
        Public Sub UpdateMarketQuote(market As Market, pbRaise As Boolean)
            Dim oDepth As MarketDepth = market.GetDepth()
            ' Without depth nothing changes at all, and the strategy item is not initialised again
            ' either.
            If oDepth Is Nothing Then Exit Sub
            If moStrategyItem IsNot Nothing Then moStrategyItem.Init(Nothing, True)
            Dim oBid As PriceVolume = oDepth.BestBid
            Dim oOffer As PriceVolume = oDepth.BestOffer
            ' A missing or empty side clears both price and volume, so that side's edge becomes
            ' Nothing.
            If oBid IsNot Nothing AndAlso Not oBid.IsEmpty Then
                moBestBid = oBid.Price
                miBestBidVolume = oBid.Volume
            Else
                moBestBid = Nothing
                miBestBidVolume = 0
            End If
            If oOffer IsNot Nothing AndAlso Not oOffer.IsEmpty Then
                moBestOffer = oOffer.Price
                miBestOfferVolume = oOffer.Volume
            Else
                moBestOffer = Nothing
                miBestOfferVolume = 0
            End If
        End Sub

        ''' <summary>A trade: last price, volume, time, side, and the day's totals.</summary>
        Public Sub UpdateMarketTrade(trade As MarketTrade, pbRaise As Boolean)
            UpdateTradeTotals(trade)
            ' The trade's time is taken as it is here, whereas UpdateTradeTotals only moves the
            ' stored time when the new one is later.
            mdtLastTradeTime = trade.Time
            miActivityLevel += 1
        End Sub

        Private Sub UpdateTradeTotals(trade As MarketTrade)
            ' An empty last trade keeps the previous price and volume, but the side and the day's
            ' totals below are still overwritten.
            If trade.LastTrade IsNot Nothing AndAlso Not trade.LastTrade.IsEmpty Then
                moLastTrade = trade.LastTrade.Price
                miLastTradeVolume = trade.LastTrade.Volume
            End If
            If trade.Time > mdtLastTradeTime Then mdtLastTradeTime = trade.Time
            meTradeAtBidorOffer = trade.AtBidOrOffer
            ' Totals are copied from the trade, not added up here, so repeated snapshots do not
            ' double-count them.
            miTotalTradedVolume = trade.TotalTradedVolume
            miTotalTradeCount = trade.TotalTradeCount
        End Sub

        ''' <summary>An RFQ on the market.</summary>
        Public Sub UpdateMarketRFQ(rfqtime As DateTime)
            mdtLastRFQTime = rfqtime
            miActivityLevel += 1
        End Sub

        Private Sub moStrategyItem_CalculationUpdate(sender As Object, e As StrategyCalculationEventArgs) Handles moStrategyItem.CalculationUpdate
            ' Only set here; nothing in this class clears it.
            ManualUpdateRequired = True
        End Sub

        ''' <summary>The row's values, indexed by FASTDataIndex.</summary>
        Public Function ToArray() As Object()
            ' The array is sized up to FASTDataIndex.DTE, so every index written below must not be
            ' greater than DTE.
            Dim aValues(FASTDataIndex.DTE) As Object
            Dim oItem As StrategySnapshotItem = moStrategyItem
            Dim oBidEdge As Decimal? = BestBidEdge
            Dim oOfferEdge As Decimal? = BestOfferEdge
            Dim oNetEdge As Decimal? = Nothing
            Dim iNetVolume As Integer
            ' The net edge takes the better side. It uses the bid when there is no offer edge or
            ' when the bid edge is at least the offer edge, so a tie goes to the bid. For example,
            ' bid edge 12 and offer edge 20 pick the offer and its volume. With neither edge, net
            ' edge is Nothing and its volume is 0.
            If oBidEdge.HasValue AndAlso (Not oOfferEdge.HasValue OrElse oBidEdge.Value >= oOfferEdge.Value) Then
                oNetEdge = oBidEdge
                iNetVolume = miBestBidVolume
            ElseIf oOfferEdge.HasValue Then
                oNetEdge = oOfferEdge
                iNetVolume = miBestOfferVolume
            End If

            aValues(FASTDataIndex.ID) = MarketID
            aValues(FASTDataIndex.SnapshotRowData) = Me
            aValues(FASTDataIndex.NetEdge) = Nullable(oNetEdge)
            ' The edge is multiplied by the volume of the chosen side. For example, an offer edge
            ' of 20 with offer volume 5 gives 100.
            aValues(FASTDataIndex.NetEdgeDollars) = If(oNetEdge.HasValue, CObj(oNetEdge.Value * iNetVolume), Nothing)
            aValues(FASTDataIndex.ActivityLevel) = miActivityLevel
            aValues(FASTDataIndex.TTC) = miTotalTradeCount
            aValues(FASTDataIndex.TTV) = miTotalTradedVolume
            ' For example, 150 lots over 4 trades gives 37.5. With no trades the value is Nothing
            ' rather than a division by zero.
            aValues(FASTDataIndex.AverageVolumePerTrade) = If(miTotalTradeCount > 0, CObj(CDec(miTotalTradedVolume) / miTotalTradeCount), Nothing)
            aValues(FASTDataIndex.MarketDescription) = moMarket.Display.Description(False)
            aValues(FASTDataIndex.BidVolume) = miBestBidVolume
            aValues(FASTDataIndex.BidEdge) = Nullable(oBidEdge)
            aValues(FASTDataIndex.Bid) = Nullable(moBestBid)
            aValues(FASTDataIndex.Theoretical) = Nullable(Theo())
            aValues(FASTDataIndex.Offer) = Nullable(moBestOffer)
            aValues(FASTDataIndex.OfferEdge) = Nullable(oOfferEdge)
            aValues(FASTDataIndex.OfferVolume) = miBestOfferVolume
            aValues(FASTDataIndex.LastTrade) = Nullable(moLastTrade)
            aValues(FASTDataIndex.LastTradeVolume) = miLastTradeVolume
            aValues(FASTDataIndex.LastTradeTime) = If(mdtLastTradeTime = Date.MinValue, Nothing, CObj(mdtLastTradeTime))
            ' Takes the later of the RFQ time and the trade time. For example, an RFQ at 10:05
            ' after a trade at 10:01 shows 10:05. If both are unset, the cell is empty.
            Dim dtLast As DateTime = If(mdtLastRFQTime > mdtLastTradeTime, mdtLastRFQTime, mdtLastTradeTime)
            aValues(FASTDataIndex.LastorRFQTime) = If(dtLast = Date.MinValue, Nothing, CObj(dtLast))
            ' Whole days between the expiry date and today, ignoring time of day and never
            ' negative. For example, an expiry three days away gives 3, and an expiry that has
            ' passed gives 0.
            aValues(FASTDataIndex.DTE) = CDec(Math.Max(0, (moMarket.GetExpiryDate().Date - Date.Today).TotalDays))
            ' Without a strategy item, such as after Dispose, the greek and template cells stay
            ' Nothing.
            If oItem IsNot Nothing Then
                aValues(FASTDataIndex.Delta) = Nullable(oItem.Delta)
                aValues(FASTDataIndex.WeightedDelta) = Nullable(oItem.WeightedDelta)
                aValues(FASTDataIndex.Vega) = Nullable(oItem.Vega)
                aValues(FASTDataIndex.VegaDollars) = Nullable(oItem.VegaDollars)
                aValues(FASTDataIndex.OEV) = Nullable(oItem.OEV)
                aValues(FASTDataIndex.Gamma) = Nullable(oItem.Gamma)
                aValues(FASTDataIndex.OEG) = Nullable(oItem.OEG)
                aValues(FASTDataIndex.Theta) = Nullable(oItem.Theta)
                aValues(FASTDataIndex.ThetaDollars) = If(oItem.Theta.HasValue, CObj(Price.ToCash(moMarket, oItem.Theta.Value)), Nothing)
                aValues(FASTDataIndex.OET) = Nullable(oItem.OET)
                ' A missing template is written as "" rather than Nothing, which is the value
                ' TemplateFilterEditor.CheckValue compares against.
                aValues(FASTDataIndex.Template) = If(oItem.Template IsNot Nothing, oItem.Template.Name, "")
                aValues(FASTDataIndex.ExchangeTemplate) = If(oItem.CMETemplate IsNot Nothing, oItem.CMETemplate.Name, "")
                ' These columns hold magnitudes. For example, a delta of -0.35 is stored as 0.35,
                ' and a missing greek stays Nothing.
                aValues(FASTDataIndex.ABSDelta) = Abs(oItem.Delta)
                aValues(FASTDataIndex.ABSWeightedDelta) = Abs(oItem.WeightedDelta)
                aValues(FASTDataIndex.ABSVegaDollars) = Abs(oItem.VegaDollars)
                aValues(FASTDataIndex.ABSOEV) = Abs(oItem.OEV)
                aValues(FASTDataIndex.ABSGamma) = Abs(oItem.Gamma)
                aValues(FASTDataIndex.ABSOEG) = Abs(oItem.OEG)
                aValues(FASTDataIndex.ABSThetaDollars) = If(oItem.Theta.HasValue, CObj(Math.Abs(Price.ToCash(moMarket, oItem.Theta.Value))), Nothing)
                aValues(FASTDataIndex.ABSOET) = Abs(oItem.OET)
            End If
            Return aValues
        End Function

        ''' <summary>
        ''' Returns the plain value when there is one and Nothing otherwise, so an empty value
        ''' leaves the cell blank.
        ''' </summary>
        Private Shared Function Nullable(Of T As Structure)(value As T?) As Object
            If value.HasValue Then Return value.Value
            Return Nothing
        End Function

        Private Shared Function Abs(value As Double?) As Object
            If value.HasValue Then Return Math.Abs(value.Value)
            Return Nothing
        End Function
    End Class
End Namespace
