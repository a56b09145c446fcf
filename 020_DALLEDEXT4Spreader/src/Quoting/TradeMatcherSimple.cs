using System;
using DALLEDEX.T4Grid.GridData;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// The TradeMatcherSimple object performs trade matching.  When there are trades for all of strategy legs,
    /// it finds the set of leg trades with the closest times and sums the total traded volume.
    /// </summary>
    public class TradeMatcherSimple : ITradeMatcher, IDisposable
    {
        public TimeSpan MaxLegTradeTimeDelta;
        /// <summary>
        /// Raised after processing all loaded chart data
        /// </summary>
        public event EventHandler ChartDataComplete;

        /// <summary>
        /// For quick look-up of trades by the id of the market for which they were created
        /// </summary>
        private Dictionary<string, LegTradeCollection> mTradesByMarket = new Dictionary<string, LegTradeCollection>();

        /// <summary>
        /// The market for which trades are being matched
        /// </summary>
        private SpreaderMarket mSpreaderMarket;

        /// <summary>
        /// The individual leg markets
        /// </summary>
        private LegMarket[] mLegMarkets;

        /// <summary>
        /// One LegTradeCollection for each leg
        /// </summary>
        private LegTradeCollection[] mTradesByLeg = new LegTradeCollection[0];

        /// <summary>
        /// A queue of trades that need to be processed
        /// </summary>
        private LockFreeQueue<TradeHistoryItem> mTradeQueue = new LockFreeQueue<TradeHistoryItem>();

        /// <summary>
        /// The total traded volume for the pseudo strategy market
        /// </summary>
        private int miTheoreticalTotalTradedVolume = 0;

        /// <summary>
        /// The traded volume for new strategy markets that have no pseudo strategy market data but have 
        /// actual trades on the created strategy.
        /// </summary>
        private int miActualTradedVolume = 0;

        /// <summary>
        /// The simple synthetic market total traded volume for the duration range
        /// </summary>
        private int miHistoricTotalTradedVolume = 0;

        /// <summary>
        /// The trade date
        /// </summary>
        private DateTime mTradeDate;

        private IPriceCalc mPricingCalc;

        private bool mInitialized = false;

        private bool mIsDisposed = false;

        /// <summary>
        /// The trade that was last deemed to be matched for each leg.
        /// </summary>
        private TradeHistoryItem[] mLastMatchedLegs;

        /// <summary>
        /// Should the matcher do non-historic matching of trades?
        /// </summary>
        private bool mbNonHistoricMatchingStart = true;
        private bool mbEnableDueToSpreadMatching = false;
        ConcurrentDictionary<string, bool> mdPricingEvent = new ConcurrentDictionary<string, bool>();
        int miPricingEventsCount = 0;

        public TradeMatcherSimple(DateTime tradeDate, SpreaderMarket market, LegMarket[] legmarkets, IPriceCalc pricingCalc)
        {
            mTradeDate = tradeDate;
            mSpreaderMarket = market;
            mLegMarkets = legmarkets;
            mPricingCalc = pricingCalc;
            // Sized by the spreader market's leg count. The matching code indexes it together with
            // mTradesByLeg, which is sized by legmarkets.Length.
            mLastMatchedLegs = new TradeHistoryItem[market.LegMarkets.Count];

        EnableDueToSpreadMatching = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching : false;

            // Initialize the lookup for leg markets to our collections of their trades
            mTradesByLeg = new LegTradeCollection[legmarkets.Length];
            for (int i = 0; i < legmarkets.Length; i++)
            {
                var ltc = new LegTradeCollection(legmarkets[i]);
                mTradesByLeg[i] = ltc;
                // Trades are routed by market id. If two legs share a market id, the later leg's
                // collection replaces the earlier one in this lookup.
                mTradesByMarket[legmarkets[i].Market.MarketID] = ltc;
            }

            // Our params for all chart data requests for this trade date
            var strategyAppID = ChartDataRequestApplication.TheoreticalPricing;

            // Fetch all historical chart data.  We'll be notified every time we get new data.
            for (int i = 0; i < legmarkets.Length; i++)
            {
                var lm = legmarkets[i].Market;
                // Each leg requests trade chart data for the trade date only.
                // LegMarket_ChartDataComplete fills the matching leg collection.
                lm.BeginRequestChartData(mTradeDate, mTradeDate, ChartDataType.Trade, strategyAppID, new IChartDataRequest.ChartDataCompleteEventHandler(LegMarket_ChartDataComplete));
            }
        }

        internal TradeMatcherSimple(DateTime tradeDate, SpreaderMarket market, LegMarket[] legmarkets, IPriceCalc pricingCalc, bool loadhistorcialtrades)
        {
            mTradeDate = tradeDate;
            mSpreaderMarket = market;
            mLegMarkets = legmarkets;
            mPricingCalc = pricingCalc;
            mLastMatchedLegs = new TradeHistoryItem[market.LegMarkets.Count];

        EnableDueToSpreadMatching = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching : false;

            // Initialize the lookup for leg markets to our collections of their trades
            mTradesByLeg = new LegTradeCollection[legmarkets.Length];
            for (int i = 0; i < legmarkets.Length; i++)
            {
                var ltc = new LegTradeCollection(legmarkets[i]);
                mTradesByLeg[i] = ltc;
                mTradesByMarket[legmarkets[i].Market.MarketID] = ltc;
            }

            if (loadhistorcialtrades)
            {
                // Our params for all chart data requests for this trade date
                var strategyAppID = ChartDataRequestApplication.TheoreticalPricing;

                // Fetch all historical chart data.  We'll be notified every time we get new data.
                for (int i = 0; i < legmarkets.Length; i++)
                {
                    var lm = legmarkets[i].Market;
                    lm.BeginRequestChartData(mTradeDate, mTradeDate, ChartDataType.Trade, strategyAppID, new IChartDataRequest.ChartDataCompleteEventHandler(LegMarket_ChartDataComplete));
                }
            }
            else
            {
                // If there's no historical load just ignore loading leg/strategy chart data
                mInitialized = true;

                for (int i = 0; i < mTradesByLeg.Length; i++)
                    mTradesByLeg[i].Initialized = true;
            }
        }

        /// <summary>
        /// The total traded volume processed for the due to spread market over the duration of the strategy index range
        /// </summary>
        public int HistoricTotalTradedVolume
        {
            get { return miHistoricTotalTradedVolume; }
            set { miHistoricTotalTradedVolume = value; }
        }
        public int TheoreticalTotalTradedVolume
        {
            get { return miTheoreticalTotalTradedVolume; }
            set { miTheoreticalTotalTradedVolume = value; }
        }
        public int ActualTotalTradedVolume
        {
            get { return miActualTradedVolume; }
            set { miActualTradedVolume = value; }
        }
        public int TotalTradedVolume
        {
            // Sum of the historic, theoretical and actual volumes. Live matches use it as the base
            // for their running totals.
            get { return miHistoricTotalTradedVolume + miTheoreticalTotalTradedVolume + miActualTradedVolume; }
        }
        public int TradeMatchingInterval
        {
            // Always 0. The setter ignores its value, and the interval is only reported in log
            // messages.
            get { return 0; }
            set { }
        }

        public bool EnableDueToSpreadMatching
        {
            get { return mbEnableDueToSpreadMatching; }
            set { mbEnableDueToSpreadMatching = value; }
        }

        public void Dispose()
        {
            if (!mIsDisposed)
            {
                mIsDisposed = true;
            }
        }

        public void ProcessLegTrade(TradeHistoryItem trade)
        {
            // After Dispose, incoming trades are dropped.
            if (mIsDisposed)
                return;

            // Trades are only queued here. They are added to the leg collections on the next
            // MatchTrades call.
            mTradeQueue.Enqueue(trade);
        }

        void LegMarket_ChartDataComplete(DALLEDEX.APIPlus.IChartDataRequest request)
        {
            if (mIsDisposed)
                return;

            // Chart data that arrives after historic matching has run is only logged, so it never
            // reaches the leg collections.
            if (mInitialized)
            {
                // If we receive chart data after market has already been initialized it is an error!
                Tracing.ErrorTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), Leg market [{0}] trade collection has already been initialized with historical trades.", request.Market.MarketID);
            }
            else
            {
                // Lookup the trade collection to which we'll add chart data
                // If it's no longer present then just ignore the load
                LegTradeCollection lmtradecoll = null;
                if (!mTradesByMarket.TryGetValue(request.Market.MarketID, out lmtradecoll))
                {
                    Tracing.ErrorTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), Chart data received for unrecognized market: [{0}]", request.Market.MarketID);
                }
                else
                {
                    // A failed request still leaves the leg marked initialized, below, so matching
                    // is not held up forever. The leg then has no history.
                    if (request.Status != ChartDataRequestStatus.Completed)
                    {
                        Tracing.WarnTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), Chart data request failed. Historical trade information is not available for this leg. MarketID: {0} [{1}]. Request: {2}"
                          , request.Market.MarketID, request.Market.Display.Description(true), request.RequestID);
                    }
                    else
                    {
                        try
                        {
                            ulong ui64dueToSpreadTradesRead = 0;
                            ulong ui64totalChartTradesRead = 0;
                            while (request.Data.Read())
                            {
                                var datatype = request.Data.Change;
                                switch (datatype)
                                {
                                    case ChartDataChange.Trade:  // This is effectively the only case we are interested in                            
                                        break;
                                    default:
                                        continue;
                                }

                                if (request.Data.DueToSpread && request.Data.TradeVolume > 0) ui64dueToSpreadTradesRead++;
                                // Zero-volume records are skipped. Due-to-spread trades are added
                                // only when due-to-spread matching is enabled, but they are always
                                // counted for the log.
                                if (request.Data.TradeVolume > 0 && (EnableDueToSpreadMatching || !request.Data.DueToSpread))
                                {

                                    // Create a TradeHistoryItem and add it to our collection of trades
                                    // At this point the time of the trade is in the market's timezone
                                     lmtradecoll.AddTrade(new TradeHistoryItem(request.Market, request.Data.TradeDate, request.Data.Time, request.Data.TradePrice, request.Data.TradeVolume, true, 0));
                                    ui64totalChartTradesRead++;
                                }
                            }

                            if (ui64totalChartTradesRead > 0)
                            {
                                // Shouldn't get many of these, so output regardless of Trace logging level:
                                Tracing.InfoTrace("TradeMatcherSimple: Chart Data read. Market [{0}] [{1}] TotLegTrades [{2}] DueToSpreadTrades [{3}] EnabledDueToSpread [{4}] RequestID [{5}] StartTradeDate [{6:MM/dd/yyyy}] EndTradeDate [{7:MM/dd/yyyy}]",
                                                     request.Market.Display.Description(true), request.Market.MarketID, ui64totalChartTradesRead, ui64dueToSpreadTradesRead, EnableDueToSpreadMatching, request.RequestID, request.TradeDatesProcessed.StartDate, request.TradeDatesProcessed.EndDate);
                            }

                            // If all aggregated legs have now resolved their chart data, notify any listeners, e.g. the pricingform
                            if (ChartDataComplete != null)
                            {
                                // The event fires only when every leg holds at least one trade. It
                                // may then fire again when later legs complete.
                                var dohavedata = true;
                                var svnumlegtrades = "";
                                foreach (var kvp in mTradesByMarket)
                                {
                                    svnumlegtrades += kvp.Value.TradeCount.ToString() + " ";
                                    if (kvp.Value.TradeCount == 0) // require at least 1 trade in each leg
                                    {
                                        dohavedata = false;
                                        break;
                                    }
                                }

                                // A handler exception is caught here so it cannot stop this leg
                                // being marked initialized.
                                try
                                {
                                    if (dohavedata) // don't go updating the pricing form if there is no chart data
                                    {
                                        Tracing.InfoTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), Raised ChartDataComplete event for strategy market [{0}] NumLegTrades [{1}] StartDate [{2:MM/dd/yyyy}] EndDate [{3:MM/dd/yyyy}]",
                                                mSpreaderMarket.MarketID, svnumlegtrades.Trim(), request.TradeDatesProcessed.StartDate, request.TradeDatesProcessed.EndDate);
                                        ChartDataComplete(this, EventArgs.Empty);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    Tracing.ErrorTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), ChartDataComplete event handler raised an unhandled exception: {0}", ex);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            Tracing.ErrorTrace("TradeMatcherSimple.LegMarket_ChartDataComplete(), Error processing historical chart data: {0}", ex);
                        }
                    }

                    // This is reached for every recognised market, whether the data completed,
                    // failed or threw, so AllLegsInitialized can become true.
                    lmtradecoll.Initialized = true;
                }
            }
        }

        private bool AllLegsInitialized
        {
            get
            {
                for (int i = 0; i < mTradesByLeg.Length; i++)
                {
                    if (!mTradesByLeg[i].Initialized)
                        return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Perform trade matching.
        /// </summary>
        public List<TradeHistoryItem> MatchTrades()
        {
            var trades = new List<TradeHistoryItem>();

            if (mIsDisposed)
                return trades;

            // No matching happens until every leg has finished its chart data request, whether it
            // completed, failed or was skipped. This keeps live trades from being matched ahead of
            // history.
            if (!AllLegsInitialized)
                return trades;

            // The first call after all legs have loaded matches the historical chart trades and
            // adds to the historic total. Every later call matches live queued trades and adds to
            // the theoretical total.
            if (mInitialized)
            {
                // Dequeue all trades
                var queuedTrades = mTradeQueue.DequeueAll();
                // Live trades are only added to the leg collections here, on the matching call, so
                // ProcessLegTrade does no more than enqueue.
                foreach (var trade in queuedTrades)
                {
                   LegTradeCollection lmtradecoll = null;

                    // If it's no longer present then just ignore the trade
                    if( !mTradesByMarket.TryGetValue(trade.Market.MarketID, out lmtradecoll) )
                    {
                        Tracing.ErrorTrace("TradeMatcherSimple.MatchTrades(), Trade queued for unrecognized market: [{0}]", trade.Market.MarketID );
                    }
                    else
                        lmtradecoll.AddTrade(trade);
                }

                // A leg counts as having trades if it has queued trades or a previously matched
                // trade. Once every leg has traded once, each live trade on any leg can produce a
                // new strategy trade.
                if (AllLegsHaveTrades())
                {
                        if (mbNonHistoricMatchingStart)
                        {
                            Tracing.InfoTrace("TradeMatcherSimple.MatchTrades(), Ready to match Theoretical Strategy Trades (non-Historic). Leg trades available. Initialized [{0}] Matching Interval [{1}] DueToSpreadMatching [{2}] Market [{3}] Desc [{4}]", mInitialized.ToString(), TradeMatchingInterval, EnableDueToSpreadMatching, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description(true));
                            mbNonHistoricMatchingStart = false;
                        }

                        // This call matches one trade at a time until one leg trade collection is depleted.  Loop
                        // until there are no matches.
                        trades = MatchImpliedTrades(mSpreaderMarket, mTradesByLeg, true);

                        if (trades.Count > 0)
                        {
                            int index = 0;
                            foreach (var trd in trades)
                            {
                                miTheoreticalTotalTradedVolume += trd.Volume;

                                if (Tracing.TraceTradeData)
                                {
                                    Tracing.InfoTrace("TradeMatcherSimple.MatchTrades(), Theoretical Match ({0} ms) (non-Historic). Market [{1}] Desc [{2}] Price [{3}] Volume [{4}] TTV [{5}] TradeCount [{6}] Time [{7:MM/dd/yyyy HH:mm:ss.fff}]",
                                        TradeMatchingInterval, trd.Market.MarketID, trd.Market.Display.Description(true),
                                                          trd.Price.ToString(), trd.Volume.ToString(), TotalTradedVolume, index, trd.Time);
                                }

                                if (Tracing.TraceData)
                                {
                                    index++;
                                }

                            }
                        }
                }

            }
            else
            {
                Tracing.InfoTrace("TradeMatcherSimple.MatchTrades(), Processing Historic Strategy Trades. Initialized [{0}] Matching Interval [{1}] Market [{2}] Desc [{3}]", mInitialized.ToString(), TradeMatchingInterval, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description(true));

                string svnumlegtrades = "";
                foreach (var trade in mTradesByLeg)
                {
                    svnumlegtrades += trade.TradeCount.ToString() + " ";
                }
                Tracing.InfoTrace("TradeMatcherSimple.MatchTrades(), Start Historic matching of Implied Strategy Trades (non-Chart). Market [{0}] Desc [{1}] NumLegTrades [{2}]", 
                                    mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description(true), svnumlegtrades.Trim());

                // This call matches one trade at a time until one leg trade collection is depleted.  Loop
                // until there are no matches.
                trades = MatchImpliedTrades(mSpreaderMarket, mTradesByLeg, false);

                int index = 0;
                foreach (var trd in trades)
                {
                    miHistoricTotalTradedVolume += trd.Volume;
                    if (Tracing.TraceData)
                    {
                        index++;
                    }
                }

                Tracing.InfoTrace("TradeMatcherSimple.MatchTrades(), Processed Historic Strategy Trades. Initialized [{0}] Matching Interval [{1}] Historic TTV [{2}] NumTrades [{3}] Market [{4}] Desc [{5}]", 
                                    mInitialized.ToString(), TradeMatchingInterval, miHistoricTotalTradedVolume, trades.Count, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description(true));
                // Set only after historic matching, so the historic pass runs exactly once.
                mInitialized = true;
            }

            return trades;
        }

        bool AllLegsHaveTrades()
        {
            bool allLegsHaveTrades = true;
            for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
            {
                // Uses the spreader market's leg count with mTradesByLeg, which assumes the two
                // have the same length.
                if (mTradesByLeg[i].TopTrade == null && mLastMatchedLegs[i] == null )
                {
                    allLegsHaveTrades = false;
                    break;
                }
            }
            return allLegsHaveTrades;
        }

        /// <summary>
        /// Gets the "top" trade for the leg.  If there are items in the leg trade collection, this is the
        /// first in the list.  If there are no leg trades, we return the last leg trade that entered into a
        /// successful match.
        /// </summary>
        TradeHistoryItem GetTopTrade(int index)
        {
            // Queued trades take priority. The last matched trade is the fallback so that a leg
            // that has gone quiet still sets the match time.
            if (mTradesByLeg[index].TopTrade != null)
                return mTradesByLeg[index].TopTrade;
            else
                return mLastMatchedLegs[index];
        }

        /// <summary>
        /// Finds the max leg trade time among all legs
        /// This is used as the implied trade time.
        /// </summary>
        DateTime? GetMaxLegTradeTime()
        {
            DateTime? dt = null;
            for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
            {
                var trade = GetTopTrade(i);
                if (trade != null)
                {
                    if ( !dt.HasValue || trade.Time > dt.Value)
                    {
                        dt = trade.Time;
                    }
                }
            }
            return dt;
        }

        /// <summary>
        /// Matches all implied trade (i.e. creates trades for our strategy market) by aggregating the
        /// the trades, if they are available, on each of the individual legs.  This function calculates
        /// the face price of the spread and determines the executed volume from the per-leg implied volumes.
        /// This does not take into account other spread parameters such as leg multipliers and execution
        /// volume rules.
        /// 
        /// ********************************* Synthetic Market Quoting / Matching Explanation
        /// leg trades must overlap in time because they are only implied at the later time of the trade
        /// iterate through 1 trade at a time per leg:
        ///               pop leg trade from collection till at the interval poin
        ///               calculate matching spread trade price and match quantities for this iteration
        ///               use the longer time of the two trades just popped as the spread/implied trade time
        ///               then, subsequent traded volumes are at the next time interval point, where the next leg leg(s) update the then current trade
        /// continue iterating until at least one leg is depleted
        /// ********************************* Synthetic Market Quoting / Matching Explanation
        /// </summary>
        public List<TradeHistoryItem> MatchImpliedTrades(SpreaderMarket poSpreaderMarket, LegTradeCollection[] poTradesByLeg, bool pbAdjustWithCurrentTTV = false)
        {
            List<TradeHistoryItem> liststratadetrd = new List<TradeHistoryItem>();

            if( poSpreaderMarket == null || poTradesByLeg == null )
            {
                Tracing.WarnTrace("TradeMatcherSimple.MatchImpliedTrades(), No [{0}] Available. Stack [{1}]", (poSpreaderMarket==null?"Strategy Market":"Leg Trades"), Environment.StackTrace );
                return liststratadetrd;
            }

            if( poTradesByLeg.Length != poSpreaderMarket.LegMarkets.Count )
            {
                Tracing.WarnTrace("TradeMatcherSimple.MatchImpliedTrades(), Strategy Market Legs [{0}] not equal to TradesByLeg [{1}] Stack [{2}]", poSpreaderMarket.LegMarkets.Count, poTradesByLeg.Length, Environment.StackTrace );
                return liststratadetrd;
            }

            int matchcount = 0;
            int numstratatrdtotal = 0;
            int ttv = 0;
            DateTime matchdatetime = DateTime.MinValue;

            bool boolmatchdone = false;

            while (!boolmatchdone)
            {
                // The implied trade time is the latest top trade time across all legs. For
                // example, with legs topped at 10:00:01.200 and 10:00:00.900, the spread trades at
                // 10:00:01.200 using the newest price of each leg up to then.
                var datetime = GetMaxLegTradeTime();
                // With no queued top trade on any leg, there is nothing new to match, so the loop
                // ends.
                if (datetime.HasValue && poTradesByLeg.Any(t => t.TopTrade != null))
                    matchdatetime = datetime.Value;
                else
                {
                    boolmatchdone = true;
                    break;
                }

                if (!boolmatchdone)
                {
                    TradeHistoryItem[] tradehisto = new TradeHistoryItem[poSpreaderMarket.LegMarkets.Count];

                    // Pop a trade from each leg collection
                    for (int i = 0; i < poSpreaderMarket.LegMarkets.Count; i++)
                    {
                        tradehisto[i] = mLastMatchedLegs[i];

                        // Consume every queued trade at or before the match time, and keep only
                        // the latest one popped as this leg's price. When a leg has nothing that
                        // old, the leg's last matched trade is reused instead. This is why a leg
                        // that did not trade still takes part in each match.
                        while (poTradesByLeg[i].TopTrade != null && poTradesByLeg[i].TopTrade.Time <= matchdatetime)
                        {
                            // If we have any leg trades, pop the next off and process it
                            var tradehistotemp = poTradesByLeg[i].PopTrade();
                            if (tradehistotemp != null)
                                tradehisto[i] = tradehistotemp;
                        }

                        // Matching stops once any leg has no trades left after this pass. The
                        // current match is still built first, so the final pass over the queued
                        // trades emits one strategy trade when every leg has a trade.
                        if (poTradesByLeg[i].TopTrade == null)
                            boolmatchdone = true;

                        // Remember the trade used for this leg so that later calls can reuse it
                        // when the leg has not traded again. AllLegsHaveTrades and GetTopTrade
                        // both rely on this.
                        mLastMatchedLegs[i] = tradehisto[i];
                    }

                    if (tradehisto.Any(t => t == null))
                        break;

                    // Create a synthetic market quote for our calc.
                    List<PriceQuote> pl = new List<PriceQuote>();

                    // Default to the volume and historic status of the first leg.
                    int volumetemp = tradehisto[0].Volume;
                    bool historic = tradehisto[0].Historic;

                    for (int i = 0; i < poSpreaderMarket.LegMarkets.Count; i++)
                    {
                        var lthi = tradehisto[i];
                        // The spread volume is the smallest leg volume. For example, leg volumes 5
                        // and 3 give a strategy trade of 3.
                        volumetemp = Math.Min(volumetemp, lthi.Volume);
                        // The strategy trade counts as historic only when every leg trade used in
                        // it is historic.
                        historic &= lthi.Historic;

                        pl.Add(new PriceQuote(lthi.Market, lthi.Price, lthi.Volume, poSpreaderMarket.LegMarkets[i].LegDefinition.LegSide, QuoteType.None));
                    }

                    // Create the strategy trade, rounding it down via the contract conversion
                    var bestprice = poSpreaderMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, pl.ToArray(), true);
                    // A null implied price becomes the default Price before rounding down, so a
                    // trade is still created in that case.
                    bestprice = bestprice.GetValueOrDefault().RoundDown(poSpreaderMarket);

                    // The running total is the volume matched earlier in this call plus this
                    // trade. When pbAdjustWithCurrentTTV is set, the matcher's existing total is
                    // added on top. For example, an earlier 3 in this call, a current 2 and an
                    // existing total of 100 give 105.
                    ttv = matchcount + volumetemp;
                    if (pbAdjustWithCurrentTTV)
                        ttv += TotalTradedVolume;
                    // The strategy trade's date is worked out from the match time by the contract,
                    // not taken from mTradeDate.
                    var stratatrd = new TradeHistoryItem(poSpreaderMarket, poSpreaderMarket.Contract.TradeDate.GetTradeDate(matchdatetime), matchdatetime, bestprice.GetValueOrDefault(), volumetemp, historic, ttv, pl);

                    liststratadetrd.Add(stratatrd);
                    numstratatrdtotal++;

                    matchcount = matchcount + volumetemp;
                }
            }

            // Log trace message when trades have been observed to have tradted and were matched
            if (Tracing.TraceData)
            {
                if (liststratadetrd.Count > 0)
                {
                    Tracing.InfoTrace("TradeMatcherSimple.MatchImpliedTrades(), Processed Implied Matching request. NumMatchedStrategyTrades [{0}] TTV [{1}] Market [{2}] Desc [{3}]",
                                        numstratatrdtotal.ToString(), ttv.ToString(), poSpreaderMarket.MarketID, poSpreaderMarket.ToString());
                }
            }

            // Matches that land at the same time and price are merged before they are returned, so
            // callers add up the merged volumes.
            var aggregatedtrades = AggregateTradeVolumes(liststratadetrd);
            return aggregatedtrades;
        }

        List<TradeHistoryItem> AggregateTradeVolumes(List<TradeHistoryItem> plTrades)
        {
            try
            {
                // Lists of zero or one trade have nothing to merge and are returned unchanged.
                if (plTrades.Count > 1)
                {
                    List<TradeHistoryItem> list = new List<TradeHistoryItem>();

                    for (int i = 0; i < plTrades.Count; i++)
                    {
                        TradeHistoryItem th = plTrades[i];
                        int ivolume = th.Volume;
                        int ittv = th.TTV;
                        var j = i + 1;
                        while (j < plTrades.Count)
                        {
                            TradeHistoryItem th2 = plTrades[j];
                            // Only consecutive trades merge. They must have an equal price and
                            // times less than one millisecond apart. A run of such trades sums its
                            // volumes and keeps the last trade's running total.
                            if (th2.Price.Equals(th.Price) && Math.Abs(th2.Time.Subtract(th.Time).TotalMilliseconds) < 1.0)
                            {
                                ivolume += th2.Volume;
                                ittv = th2.TTV;
                                j++;
                            }
                            else
                                break;
                        }

                        th.Volume = ivolume;
                        th.TTV = ittv;
                        list.Add(th);

                        // Jump past the trades just merged. The loop's own increment then moves i
                        // to the first trade that was not merged.
                        i = j - 1;
                    }

                    if (list.Count > 0)
                        return list;
                }
            }
            catch (Exception ex)
            {
                Tracing.WarnTrace("TradeMatcherSimple.AggregateTradeVolumes, Exception aggregating volumes for multiple identical trades. Market [{0}] Exception [{1}]", mSpreaderMarket.MarketID, ex.ToString());
                // If merging fails, the unmerged list is returned, so callers still get every
                // match.
                return plTrades;
            }

            return plTrades;
        }

        void ProcessPricingEvent(SpreaderMarket poSpreaderMarket, Price? poPrice, string psLegend = "" )
        {
            try
            {
                var HashCode = poSpreaderMarket.SpreadDefinition.GetHashCode().ToString();
                // The first event for each definition hash and legend pair posts one notification
                // and resets the warning count.
                if (mdPricingEvent.ContainsKey(HashCode + psLegend) == false)                 {
                    Tracing.WarnTrace("TradeMatcherSimple.ProcessPricingEvent(), [{0}], Overflow/UnderFlow. Tick Value exceeded int32 conversion limits for rounding: Implied Tick [{1}]. Strategy Definition: <xml>{2}</xml>",
                        poSpreaderMarket.Display.Description(true), poPrice.Value.ToString(), poSpreaderMarket.SpreadDefinition.ToXML());

                    Spreader.SpreaderHost.PostMessage(new DALLEDEX.Messages.MarketDataEditor("Custom Strategies Notification", "SPREADER:").LabelWithNotification("Pricing Event: Strategy [" + poSpreaderMarket.SpreadDefinition.Description + "] Market [" + poSpreaderMarket.MarketID + "] exceeded pricing boundaries. Legend [" + psLegend + "] Price [" + poPrice.Value.ToString() + "] Code [" + HashCode + "] Definition: <xml>" + poSpreaderMarket.SpreadDefinition.ToXML() + "</xml>", "", false, "", "", ""), MessagePost.Asynchronous);
                    mdPricingEvent[HashCode + psLegend] = true;
                    miPricingEventsCount = 0;
                }

                // Warnings are capped at 100 until a new strategy definition and legend pair
                // resets the count.
                if (miPricingEventsCount < 100)                 {
                    Tracing.WarnTrace("TradeMatcherSimple.ProcessPricingEvent, Strategy [" + poSpreaderMarket.SpreadDefinition.Description + "] Market [" + poSpreaderMarket.Display.Description(true) + "] " + psLegend + " Price [" + poPrice.Value.ToString() + "] exceeded rounding range. Code [" + HashCode + "] ");
                    miPricingEventsCount++;
                }

                //Trigger a Custom Strategy Event
                    string strCustomEventMarket = (psLegend + " " + poSpreaderMarket.MarketID).Trim();
                    // Prices below int.MinValue are reported as underflow, and every other price
                    // as overflow.
                    Spreader.RaisePricingEvent(poPrice.Value < (long)int.MinValue ? PricingEventArgs.EventType.UnderFlow : PricingEventArgs.EventType.OverFlow, poSpreaderMarket.SpreadDefinition.SyntheticID, strCustomEventMarket, null, poSpreaderMarket.SpreadDefinition.GetHashCode(), "");
            }
            catch (Exception e)
            {
                if (miPricingEventsCount < 100)                 {
                    Tracing.WarnTrace("TradeMatcherSimple::ProcessPricingEvent, Strategy [{0}] Market [{1}] Code [{2}] Exception [{3}]", poSpreaderMarket.SpreadDefinition.Description, poSpreaderMarket.MarketID, poSpreaderMarket.SpreadDefinition.GetHashCode().ToString(), e.ToString());
                    miPricingEventsCount++;
                }
            }

        }
    }

    /// <summary>
    /// Event when a new trade is matched on the non-chart market.
    /// </summary>
    internal class TradeMatcherTradeEventArgs : EventArgs
    {
        /// <summary>
        /// Trading session date
        /// </summary>
        public readonly DateTime TradeDate;

        /// <summary>
        /// The trade data
        /// </summary>
        public readonly TradeHistoryItem Trade;

        /// <summary>
        /// The total traded volume for the indicated trade date
        /// </summary>
        public readonly int TotalTradedVolume;

        /// <summary>
        /// Whether or not to post the message or just process it immediately
        /// </summary>
        public readonly bool Post;

        public TradeMatcherTradeEventArgs(DateTime date, TradeHistoryItem trd, int ttv, bool post)
        {
            TradeDate = date;
            Trade = trd;
            TotalTradedVolume = ttv;
            Post = post;
        }
    }
}
