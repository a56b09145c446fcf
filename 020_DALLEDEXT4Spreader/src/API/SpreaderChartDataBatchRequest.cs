/*
 * Builds chart data for a spread strategy market from its leg markets, one trade date at a time.
 * ProcessRequest starts at the end date and works backwards. For each date it asks every leg for
 * that single day, waits for them, reads their trades, market modes and settlements, and passes
 * the trades to the market's TradeMatcher to get implied strategy trades. Modes and settlements
 * derived from the legs are held in fields, then written into a DB3 ChartDataWriter between the
 * matched trades. Each day is converted to the requested type and session and stored by date; Data
 * returns the days sorted once Status is Success.
 */
using System;
using DateRange = DALLEDEX.T4Chart.DateRange;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.Messages;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Quoting;
using System.IO;
using System.Threading;
using System.Collections.Concurrent;

namespace DALLEDEX.T4Spreader.API
{
    /// <summary>
    /// Implements IChartDataRequest for a SpreaderMarket. All per-day work runs synchronously
    /// inside ProcessRequest, which blocks while the leg requests complete.
    /// </summary>
    internal class SpreaderChartDataBatchRequest : IChartDataRequest
    {

        #region Event

        /// <summary>
        /// Raised through OnChartDataComplete when ProcessRequest ends. The constructors subscribe
        /// the callback passed to them.
        /// </summary>
        public event IChartDataRequest.ChartDataCompleteEventHandler ChartDataComplete;

        #endregion

        #region Properties

        #region Public

        /// <summary>
        /// Returns null unless Status is Success. Days are stored in mChartDataResult in the order
        /// they were built, from the end date backwards, so they are sorted by TradeDate here. Each
        /// ChartData becomes a DB3 MarketData entry, and the trade summary setting comes from the
        /// host's MarketData settings.
        /// </summary>
        public MarketChartData Data
        {
            get
            {
                if (mStatus == ChartDataRequestStatus.Success)
                {
                    var msgdatas = from d in mChartDataResult.Values
                                   select new MsgChartDataBatch.MarketData
                                   {
                                       MarketID = d.MarketID,
                                       TradeDate = d.TradeDate,
                                       DataFormat = ChartDataFormat.DB3,
                                       TTV = d.TTV,
                                       BinData = d.Data
                                   };

                    var orderdatas = from od in msgdatas
                                     orderby od.TradeDate
                                     select od;
                    
                    return new MarketChartDataReal(orderdatas.ToArray(), mDataType, mMarketData.Host.Settings.TradeSummary);
                }
                else
                    return null;
            }
        }

        /// <summary>
        /// Resolves a market ID against the strategy market first, then against each of its legs.
        /// Returns null when no market is set, which is the case after the contract constructors,
        /// or when the ID matches neither.
        /// </summary>
        public Market GetMarket(string psMarketID)
        {
            if (mMarket != null && mMarket.MarketID == psMarketID)
            {
                return mMarket;
            }
            else
            {
                if (mMarket != null)
                {
                    foreach (var lmkts in mMarket.LegMarkets)
                    {
                        if(lmkts.Market.MarketID == psMarketID)
                        {
                            return lmkts.Market;
                        }
                    }
                }
                return null;
            }
        }

        public Market Market
        {
            get { return mMarket; }
        }

        public string RequestID
        {
            get { return mRequestID; }
        }

        public ChartDataType RequestedDataType
        {
            get { return mDataType; }
        }

        public DateTime RequestedEndTime
        {
            get { return mSessionEndTime; }
        }

        public DateTime RequestedStartTime
        {
            get { return mSessionStartTime; }
        }

        public ChartDataRequestStatus Status
        {
            get { return mStatus; }
        }

        public string StatusMessage
        {
            get { return mFailMessage; }
        }

        public decimal TotalProcessTime
        {
            get { return mRequestProcessTime; }
        }

        public DateRange TradeDatesProcessed
        {
            get { return mProcessedDates; }
        }

        public DateRange TradeDatesRequested
        {
            get { return mRequestedDates; }
        }

        /// <summary>
        /// Counts the trade dates that produced a stored result. This can be fewer than the
        /// requested range when processing stopped early.
        /// </summary>
        public int TradeDaysProcessed
        {
            get { return mChartDataResult.Count; }
        }

        #endregion

        #endregion

        #region Constructors & Destructors

        /// <summary>
        /// Contract-only form: mMarket is left null, so ProcessRequest will finish at once with an
        /// Error status. Session times of DateTime.MinValue, as passed by the shorter overloads,
        /// mean no session window.
        /// </summary>
        public SpreaderChartDataBatchRequest(SpreaderContract contract, ChartDataType dataType, DateTime startDate, DateTime endDate, DateTime sessionStartTime, DateTime sessionEndTime,
            ChartDataRequestApplication requestingapp, IChartDataRequest.ChartDataCompleteEventHandler callback)
        {
            mRequestID = Guid.NewGuid().ToString();
            mTraceDescription = mRequestID;
            mContract = contract;
            mMarket = null;
            mMarketData = mContract.Host.MarketData;
            mDataType = dataType;
            // The range is checked with IsNormal only in ProcessRequest, not here.
            mRequestedDates = new DateRange(startDate, endDate);
            mSessionStartTime = sessionStartTime;
            mSessionEndTime = sessionEndTime;
            mRequestingApp = requestingapp;

            this.ChartDataComplete += callback.Invoke;
        }


        /// <summary>
        /// Chains to the session overload with both session times set to DateTime.MinValue.
        /// </summary>
        public SpreaderChartDataBatchRequest(SpreaderContract contract, ChartDataType dataType, DateTime startDate, DateTime endDate, ChartDataRequestApplication requestingapp, IChartDataRequest.ChartDataCompleteEventHandler callback)
            : this(contract, dataType, startDate, endDate, DateTime.MinValue, DateTime.MinValue, requestingapp, callback)
        {
        }

        /// <summary>
        /// Market form, the only form that ProcessRequest can build data for. The contract is taken
        /// from the market, and the host's MarketData comes from that contract.
        /// </summary>
        public SpreaderChartDataBatchRequest(SpreaderMarket market, ChartDataType dataType, DateTime startDate, DateTime endDate, DateTime sessionStartTime, DateTime sessionEndTime,
            ChartDataRequestApplication requestingapp, IChartDataRequest.ChartDataCompleteEventHandler callback)
        {
            mRequestID = Guid.NewGuid().ToString();
            mTraceDescription = mRequestID;
            mContract = market.Contract as SpreaderContract;
            mMarket = market;
            mMarketData = mContract.Host.MarketData;
            mDataType = dataType;
            mRequestedDates = new DateRange(startDate, endDate);
            mSessionStartTime = sessionStartTime;
            mSessionEndTime = sessionEndTime;
            mRequestingApp = requestingapp;

            this.ChartDataComplete += callback.Invoke;
        }

        /// <summary>
        /// Chains to the market session overload with both session times set to DateTime.MinValue.
        /// </summary>
        public SpreaderChartDataBatchRequest(SpreaderMarket market, ChartDataType dataType, DateTime startDate, DateTime endDate, ChartDataRequestApplication requestingapp, IChartDataRequest.ChartDataCompleteEventHandler callback)
            : this(market, dataType, startDate, endDate, DateTime.MinValue, DateTime.MinValue, requestingapp, callback)
        {
        }



        #endregion

        #region Public Methods

        /// <summary>
        /// Checks run in a fixed order. A missing market is reported first, then a repeated call,
        /// then an invalid date range. A repeated call only writes an error trace and raises no
        /// event. If it returned without that check, a second run would rebuild days over results
        /// that callers may already be reading.
        /// </summary>
        public void ProcessRequest()
        {
            if (mMarket == null)
            {
                mStatus = ChartDataRequestStatus.Error;
                mFailMessage = "Synthetic continuation chart data not supported.";
                this.OnChartDataComplete(this);
            }
            else if (mStatus != ChartDataRequestStatus.Pending)
            {
                Tracing.ErrorTrace("SpreaderChartDataBatchRequest.ProcessRequest(), [{0}], ProcessRequest() must only be called one time for the life of the request. Status: {1}", mRequestID, mStatus);
            }
            else if (!mRequestedDates.IsNormal)
            {
                mStatus = ChartDataRequestStatus.Error;
                mFailMessage = "Invalid request date range.";
                this.OnChartDataComplete(this);
            }
            else
            {
                mStatus = ChartDataRequestStatus.Processing;
                // A session window is used only when the start time is set and differs from the
                // end time. For example, 08:30 to 15:15 is logged as "08:30 to 15:15", while
                // MinValue/MinValue is logged as "None".
                var bwithsess = (mSessionStartTime != DateTime.MinValue && mSessionStartTime != mSessionEndTime);
                var sessionperiod = "";
                if (bwithsess)
                    sessionperiod = string.Format("{0:HH:mm} to {1:HH:mm}", mSessionStartTime, mSessionEndTime);
                else
                    sessionperiod = "None";

                Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), [{0}], Processing 'Market' request: ExchangeID: {1}, ContractID: {2}, MarketID: {3}, DataType: {4}, Dates: {5}, Session: {6} ...",
                    mRequestID,
                    mMarket.Exchange.ExchangeID, mMarket.Contract.ContractID, mMarket.MarketID, mDataType, mRequestedDates, sessionperiod);

                // Its ElapsedSeconds limits the date loop. Once 10 seconds have passed, no new
                // date is started, and the days built so far are reported as Success.
                PerformanceTimer processTimer = new PerformanceTimer(true);
                // Dates are walked from EndDate down to StartDate, so the most recent days are
                // built first if the time limit cuts the run short.
                var currdate = mRequestedDates.EndDate;
                try
                {
                    while (currdate >= mRequestedDates.StartDate && processTimer.ElapsedSeconds < 10)
                    {
                        // A new set of leg requests and a new wait handle are created for each
                        // date. Leg i's request is stored at index i, matching mMarket.LegMarkets.
                        var legsReq = new IChartDataRequest[mMarket.LegMarkets.Count];
                        // One AutoResetEvent is shared by all legs. Several completions can merge
                        // into a single signal, so the loop below rechecks every leg's status
                        // instead of counting signals.
                        var waithndl = new AutoResetEvent(false);

                        for (int i = 0; i <= (mMarket.LegMarkets.Count - 1); i++)
                        {
                            var legmarket = mMarket.LegMarkets[i];
                            // Each leg is asked for ChartDataType.All for just currdate, so that
                            // trades, modes and settlements all arrive. The completion callback
                            // only sets the shared handle.
                            legsReq[i] = (legmarket.Market.BeginRequestChartData(currdate, currdate, ChartDataType.All, mRequestingApp, new IChartDataRequest.ChartDataCompleteEventHandler(
                                (IChartDataRequest r) => waithndl.Set())));
                        }

                        // Loops until every leg has reached Success or Error. Any other status
                        // counts as still running.
                        while (!legsReq.All(r => (r.Status == ChartDataRequestStatus.Success || r.Status == ChartDataRequestStatus.Error)))
                        {
                            Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Start leg requests blocking and wait. RequestID [{0}]", mRequestID);
                            // Waits up to 20 seconds for the next completion signal. waitret is
                            // false when the wait timed out.
                            var waitret = waithndl.WaitOne(20000);
                            
                            for (int i = 0; i <= (mMarket.LegMarkets.Count - 1); i++)
                            {
                                Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Unblocked. Status [{0}] LegMarket [{1}] RequestID [{2}]", 
                                    (legsReq[i].Status).ToString(), mMarket.LegMarkets[i].Market.Display.Description(true), mRequestID);
                            }
                             
                            // The wait gives up only when a leg is still running and the wait
                            // timed out. A signal received without every leg finished just loops
                            // again. The break leaves only this wait loop, and the Success check
                            // below then takes the else branch.
                            if (!legsReq.All(r => (r.Status == ChartDataRequestStatus.Success || r.Status == ChartDataRequestStatus.Error)) && !waitret)
                            {
                                for (int i = 0; i <= (mMarket.LegMarkets.Count - 1); i++)
                                {
                                    if (legsReq[i].Status != ChartDataRequestStatus.Success)
                                    {
                                        Tracing.WarnTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Chart data request not completed for Leg [{0}] Status [{1}] RequestID [{2}]",
                                                           mMarket.LegMarkets[i].Market.Display.Description(true), legsReq[i].Status.ToString(), mRequestID);
                                    }
                                }

                                Tracing.ErrorTrace("SpreaderChartDataBatchRequest.ProcessRequest(), [{0}], One or more leg chart data requests is hung processing trade date {1:MM/dd/yyyy}. Aborting and returning whatever is complete.",
                                    mRequestID, currdate);
                                break;
                            }
                        }

                        
                        //Process trades for this trade date only if continuing.
                        if (legsReq.All(r => r.Status == ChartDataRequestStatus.Success))
                        {
                            // clear historical stuff
                            mdHistoricalMarketModeTracker.Clear();
                            // Mode history and the stored strategy settlement are reset for each
                            // date. Leg settlements in mdHistoricalSettlementTracker are not
                            // cleared here, so they carry over from dates processed earlier in
                            // this loop.
                            moHistoricalStrategySettlement = null;

                            // The day is first written in DB3 format with every data type into
                            // memory, then converted below to the requested type and session.
                            var backStream = new System.IO.MemoryStream();
                            using (ChartDataWriter writer = ChartDataWriter.CreateChartDataWriter(backStream, currdate, mMarket.MarketID, ChartDataFormat.DB3, ChartDataType.All, ChartFormat.Options.All))
                            {
                                // prepare arrays to hold all trades for all legs
                                LegTradeCollection[] AllLegsTrades = new LegTradeCollection[mMarket.LegMarkets.Count];
                                // Per-leg counts of trades kept for matching. A leg with a count
                                // of zero stops matching for the day.
                                int[] AllLegTradesCount = new int[mMarket.LegMarkets.Count];
                                ulong AllLegsTotalTrades = 0;

                                ulong AllLegsTotalImpliedTrades;
                                string LegTradesMessage;
                                bool bHaveTradesInAllLegs;

                                // initialize variables
                                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                                    AllLegTradesCount[i] = 0;

                                // iterate on the legs and find the trades
                                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                                {
                                    AllLegsTrades[i] = new LegTradeCollection(mMarket.LegMarkets[i]);
                                    IChartDataRequest legreq = legsReq[i];
                                    MarketChartData legdata = legreq.Data;
                                    if (legdata != null)
                                    {
                                        // Each leg's records are read once, in order. Leg 0's
                                        // whole day is read before leg 1, so when a later leg
                                        // reports a mode or settlement, the earlier legs already
                                        // hold their full day in the trackers.
                                        while (legdata.Read())
                                        {
                                            // count total legs trades coming from database
                                            if (legdata.Change == ChartDataChange.Trade && legdata.DueToSpread && legdata.TradeVolume > 0)
                                                AllLegsTotalTrades++;

                                            // make sure change is a trade type
                                            if (legdata.Change == ChartDataChange.Trade && legdata.TradeVolume > 0
                                                    && (!legdata.DueToSpread || mMarket.TradeMatcher.EnableDueToSpreadMatching))
                                            {
                                                // Kept trades are those with positive volume. Trades
                                                // flagged DueToSpread are kept only when the
                                                // matcher's EnableDueToSpreadMatching is on. The
                                                // earlier counter, AllLegsTotalTrades, counts the
                                                // DueToSpread trades whatever that switch is set to.
                                                AllLegTradesCount[i]++;

                                                if (Tracing.TraceDataVerbose)
                                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Leg Chart Data Request Trade: LegMarket [{0}] Price [{1}] Volume [{2}] DueToSpread [{3}] TradeNum [{4}] Time [{5:MM/dd/yyyy HH:mm:ss.fff}] TradeDate [{6:MM/dd/yyyy}]",
                                                            legreq.Market, legdata.TradePrice, legdata.TradeVolume, legdata.DueToSpread, AllLegTradesCount[i], legdata.Time, legdata.TradeDate);

                                                // add the trades to the trade collection for this leg
                                                AllLegsTrades[i].AddTrade(new TradeHistoryItem(legreq.Market, legdata.TradeDate, legdata.Time, legdata.TradePrice, legdata.TradeVolume, true, 0));
                                            }

                                            if (legdata.Change == ChartDataChange.Mode)
                                            {
                                                if (Tracing.TraceDataVerbose)
                                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Leg Historical Market Mode From Request: LegMarket [{0}] MarketMode [{1}] Time [{2:MM/dd/yyyy HH:mm:ss.fff}] TradeDate [{3:MM/dd/yyyy}]",
                                                                                            legreq.Market, legdata.Mode.ToString(), legdata.Time, legdata.TradeDate);

                                                // The leg's mode is recorded, and a strategy mode is
                                                // derived from every leg's recorded modes. Unknown
                                                // comes back until every leg has reported at least
                                                // one mode.
                                                MarketMode strategyHMM = GetHistoricalStrategyMarketMode(legreq.Market.MarketID, legdata.Mode, legdata.Time);
                                                if (strategyHMM != MarketMode.Unknown)
                                                {
                                                    // Both strategy and legs market in Unknown mode initially. Add on Unknown clutters the chart.
                                                    mqHistoricalMarketModes.Enqueue(new Tuple<MarketMode, DateTime>(strategyHMM, legdata.Time));
                                                    if (Tracing.TraceDataVerbose)
                                                        Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Strategy Historical Market Mode For Chart. Queued: Desc [{0}] Market [{1}] MarketMode [{2}] Time [{3:MM/dd/yyyy HH:mm:ss.fff}]",
                                                                                                mMarket.Display.Description(true), mMarket.MarketID, strategyHMM.ToString(), legdata.Time);
                                                }
                                            }

                                            if (legdata.Change == ChartDataChange.Settlement)
                                            {
                                                if (Tracing.TraceDataVerbose)
                                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Leg Historical Settlements From Request: LegMarket [{0}] Settlement [{1}] Time [{2:MM/dd/yyyy HH:mm:ss.fff}] TradeDate [{3:MM/dd/yyyy}]",
                                                                                            legreq.Market, legdata.SettlementPrice.ToString(), legdata.Time, legdata.TradeDate);

                                                // The leg settlement is recorded, and a strategy
                                                // settlement is implied from all legs. Each
                                                // settlement found replaces the one stored before,
                                                // so only the last one for the day is written.
                                                Price? strategySettlement = GetHistoricalStrategySettlement(legreq.Market.MarketID, legdata.SettlementPrice, legdata.TradeDate);
                                                if (strategySettlement != null)
                                                {
                                                    // Stamped with the trade date rather than the record
                                                    // time. SaveStrategySettlement writes it with that
                                                    // date's ticks.
                                                    moHistoricalStrategySettlement = new Tuple<Price, DateTime>(strategySettlement.Value, legdata.TradeDate);

                                                    if (Tracing.TraceDataVerbose)
                                                        Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Strategy Historical Settlement Persisted: Market [{0}] Settlement [{1}] Time [{2:MM/dd/yyyy HH:mm:ss.fff}]",
                                                                                                                                mMarket.MarketID, strategySettlement, legdata.Time);
                                                }
                                            }
                                        }
                                    }
                                }


                                AllLegsTotalImpliedTrades = 0;
                                LegTradesMessage = "";

                                // determine how many trades are all legs combined
                                bHaveTradesInAllLegs = true;
                                // Builds a space-separated per-leg count for the trace, for
                                // example "12 0 7 ". It also sums the kept trades and notes
                                // whether every leg has at least one.
                                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                                {
                                    LegTradesMessage = LegTradesMessage + AllLegTradesCount[i].ToString() + " ";
                                    AllLegsTotalImpliedTrades += (ulong)AllLegTradesCount[i];
                                    if (bHaveTradesInAllLegs && AllLegTradesCount[i] == 0)
                                        bHaveTradesInAllLegs = false;
                                }

                                if (AllLegsTotalImpliedTrades > 0)
                                {
                                    // report the trades
                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Chart Data read. Market [{0}] [{1}] TotLegTrades [{2}] DueToSpreadTrades [{3}] EnabledDueToSpread [{4}] TradesInAllLegs [{5}] TradeDate [{6:MM/dd/yyyy}]",
                                                                        mMarket.Display.Description(true), mMarket.MarketID, AllLegsTotalImpliedTrades, AllLegsTotalTrades, mMarket.TradeMatcher.EnableDueToSpreadMatching,
                                                                        bHaveTradesInAllLegs.ToString(), currdate);
                                }

                                // Matching runs only when every leg has at least one kept trade.
                                // Otherwise the day is still written, holding only modes and the
                                // settlement.
                                if (bHaveTradesInAllLegs)
                                {
                                    // run the trade matching on the trades
                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Requesting Matching from TradeMatcher for Chart Data request. Market [{0}] Desc [{1}] NumLegTrades [{2}] Interval [{3}] TradeDate [{4:MM/dd/yyyy}]",
                                                                            mMarket.MarketID, mMarket.Display.Description(true), LegTradesMessage.Trim(), mMarket.TradeMatcher.TradeMatchingInterval, currdate);

                                    // Hands all legs' trade collections to the market's
                                    // TradeMatcher, which returns the implied strategy trades
                                    // written below.
                                    var ListMatchedTrades = mMarket.TradeMatcher.MatchImpliedTrades(mMarket, AllLegsTrades, false);

                                    //log trades
                                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.ProcessRequest(), Matched by TradeMatcher for Chart Data request. Market [{0}] Desc [{1}] NumLegTrades [{2}] Interval [{3}] Matched [{4}] TradeDate [{5:MM/dd/yyyy}]",
                                                                            mMarket.MarketID, mMarket.Display.Description(true), LegTradesMessage.Trim(), mMarket.TradeMatcher.TradeMatchingInterval, ListMatchedTrades.Count, currdate);

                                    // save the data
                                    foreach (TradeHistoryItem trade in ListMatchedTrades)
                                    {
                                        // Before each trade is written, any queued strategy modes
                                        // stamped at or before the trade's time are written, so
                                        // modes and trades come out in time order.
                                        SaveStrategyMarketMode(writer, trade);
                                        
                                        //write the trades
                                        writer.SaveTrade(mMarket.MarketID,
                                                                trade.Time.Ticks,
                                                                trade.Volume,
                                                                trade.Price, trade.TTV,
                                                                mMarket.MinPriceIncrement,
                                                                mMarket.Decimals,
                                                                mMarket.PriceCode,
                                                                mMarket.PointValue * mMarket.MinPriceIncrement,
                                                                (mMarket.VPT != null ? mMarket.VPT.Spec : ""),
                                                                mMarket.MinCabPrice, false, BidOffer.Empty);
                                    }
                                    // Writes any modes still queued after the last trade, since
                                    // they are later than every matched trade.
                                    SaveStrategyMarketMode(writer, null);
                                }

                                SaveStrategyMarketMode(writer, null);
                                // Writes the day's strategy settlement, if one was derived, after
                                // all trades and modes.
                                SaveStrategySettlement(writer, null);
                            }

                            // MemoryStream.ToArray still works after the writer's using block
                            // ends. A new stream over those bytes starts at position zero for the
                            // reader.
                            backStream = new MemoryStream(backStream.ToArray());
                            // Re-reads the DB3 day and converts it to the requested data type and
                            // session window. MinValue session times pass through unchanged.
                            using (ChartDataReader reader = ChartDataReader.GetChartDataReader(backStream, currdate, mMarket.MarketID, ChartDataFormat.DB3, ChartDataType.All))
                            using (ChartDataReaderBin converted = reader.GetConvertedReader(mDataType, ChartDataFormat.DB3, mSessionStartTime, mSessionEndTime) as ChartDataReaderBin)
                            {
                                // TTV is stored as 0 for built days, and Data exposes it
                                // unchanged.
                                var chartday = new ChartData(mMarket.MarketID, currdate, 0, converted.ReadToEnd());
                                // Keyed by trade date, so each date has at most one entry.
                                mChartDataResult[currdate] = chartday;
                            }

                            // Grows the processed range to include this date. Because dates run
                            // backwards, this extends the start of the range.
                            mProcessedDates = mProcessedDates.Expanded(currdate);
                        }
                        else
                        {
                            // A leg failed or hung for this date. If no earlier date was built,
                            // the request fails. Otherwise it stops and returns the later dates it
                            // already has.
                            if (mChartDataResult.Count == 0)
                            {
                                mStatus = ChartDataRequestStatus.Error;
                                mFailMessage = "Error retrieving one more legs.";
                                break;
                            }
                            else
                            {
                                mStatus = ChartDataRequestStatus.Success;
                                break; //Attempt to use what we've got.
                            }
                        }//End if (legsReq.All(

                        // Steps back one calendar day. Every date in the range is requested from
                        // the legs, including days with no trading.
                        currdate = currdate.AddDays(-1);
                    }//End while (
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("SpreaderChartDataBatchRequest.ProcessRequest(), [{0}], Error: {1}", mRequestID, e);
                    // An exception keeps any days already built. With none built, the request
                    // becomes Error. With some built, the status stays Processing and finally
                    // turns it into Success.
                    if (mChartDataResult.Count == 0)
                    {
                        mStatus = ChartDataRequestStatus.Error;
                        mFailMessage = "Error building chart data.";
                    }
                }
                finally
                {
                    // Processing still standing here means the loop ended normally, by reaching
                    // the start date or the time limit, or after a caught exception once some days
                    // were built. Either way it is reported as Success with whatever days were built.
                    if (mStatus == ChartDataRequestStatus.Processing)
                        mStatus = ChartDataRequestStatus.Success;
                    this.OnChartDataComplete(this);
                }

                // Recorded after finally has raised the completion event, so a handler reading
                // TotalProcessTime during the event sees the value from before this assignment.
                // The early error branches never set it.
                mRequestProcessTime = processTimer.StopMilliseconds();
            }
        } //End ProcessRequest

        #endregion

        #region Helpers

        /// <summary>
        /// Exceptions from handlers are traced by request ID and not rethrown, so ProcessRequest
        /// always returns after raising the event.
        /// </summary>
        private void OnChartDataComplete(IChartDataRequest request)
        {
            if (ChartDataComplete != null)
            {
                try
                {
                    ChartDataComplete(this);
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("SpreaderChartDataBatchRequest.OnChartDataComplete(), [{0}], Event handler raised an unhandled exception: {1}", mTraceDescription, e);
                }
            }
        }

        #region Historical Market Mode And Settlements
        /// <summary>
        /// Writes queued strategy modes to the writer under the strategy's market ID and returns
        /// how many were written. With a trade, only modes stamped at or before the trade's time
        /// are written. Without one, the queue is drained.
        /// </summary>
        public int SaveStrategyMarketMode(ChartDataWriter poChartDataWriter, TradeHistoryItem poTradeHistoryItem = null)
        {
            int iTotalSaved = 0;

            if (poTradeHistoryItem != null)
            {
                while (mqHistoricalMarketModes.Count > 0)
                {
                    // Entries leave strictly in queue order, and the loop stops at the first one
                    // later than the trade. For example, with a queue of 09:00, 09:05 and 10:00
                    // and a trade at 09:30, two are written and 10:00 waits.
                    if (mqHistoricalMarketModes.Peek().Item2 <= poTradeHistoryItem.Time)
                    {
                        Tuple<MarketMode, DateTime> deletionCandidate = mqHistoricalMarketModes.Dequeue();
                        poChartDataWriter.SaveMarketMode(mMarket.MarketID, deletionCandidate.Item2.Ticks, deletionCandidate.Item1);

                        iTotalSaved++;
                        Tracing.InfoTrace("SpreaderChartDataBatchRequest.SaveStrategyMarketMode(), Strategy Historical Market Mode For Chart Saved: Desc [{0}] Market [{1}] MarketMode [{2}] Time [{3:MM/dd/yyyy HH:mm:ss.fff}]",
                                                            mMarket.Display.Description(true), mMarket.MarketID, deletionCandidate.Item1.ToString(), deletionCandidate.Item2);
                    }
                    else
                        break;
                }
            }
            else
            {
                while (mqHistoricalMarketModes.Count > 0)
                {
                    Tuple<MarketMode, DateTime> deletionCandidate = mqHistoricalMarketModes.Dequeue();
                    poChartDataWriter.SaveMarketMode(mMarket.MarketID, deletionCandidate.Item2.Ticks, deletionCandidate.Item1);

                    iTotalSaved++;
                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.SaveStrategyMarketMode(), Strategy Historical Market Mode For Chart Saved- Desc [{0}] Market [{1}] MarketMode [{2}] Time [{3:MM/dd/yyyy HH:mm:ss.fff}]",
                                                            mMarket.Display.Description(true), mMarket.MarketID, deletionCandidate.Item1.ToString(), deletionCandidate.Item2);
                }
            }

            return iTotalSaved;
        }

        /// <summary>
        /// Adds the leg's mode to its history in mdHistoricalMarketModeTracker, then derives a
        /// strategy mode. It returns Unknown until every leg has a history. The base is the calling
        /// leg's latest entry. Each leg's entries at or before that time are scanned, with the last
        /// leg in LegMarkets order having the final say. The result is also appended under the
        /// strategy's own market ID, stamped with the base time.
        /// </summary>
        public MarketMode GetHistoricalStrategyMarketMode(string psLegMarketID, MarketMode poLegMarketMode, DateTime poDateTime)
        {
            MarketMode ActualMarketMode = MarketMode.Unknown;

            try
            {
                // first store the market mode in the temporary list and proceed with guessing algo
                try
                {
                    // The append and create branches differ only in their trace text. A failure
                    // here is only labelled, and derivation still goes on.
                    if (mdHistoricalMarketModeTracker.ContainsKey(psLegMarketID))
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                                "] Added Historical Leg Market Mode (" + poLegMarketMode.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");
                        mdHistoricalMarketModeTracker[psLegMarketID].Add(new Tuple<MarketMode, DateTime>(poLegMarketMode, poDateTime));
                    }
                    else
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                                "] New Historical Leg Market Mode Collection. Added (" + poLegMarketMode.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                        List<Tuple<MarketMode, DateTime>> lHistoricalLMM = new List<Tuple<MarketMode, DateTime>>();
                        lHistoricalLMM.Add(new Tuple<MarketMode, DateTime>(poLegMarketMode, poDateTime));
                        mdHistoricalMarketModeTracker[psLegMarketID] = lHistoricalLMM;
                    }
                }
                catch (Exception)
                {
                    Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                        "] update exception Historical Leg Market Mode (" + poLegMarketMode.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");
                }

                // return unknown, if some leg does not have a mode
                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                {
                    // Example: with legs A and B, A reporting Open at 08:30 returns Unknown
                    // because B has no entry. B then reporting Open at 08:31 gives a base of
                    // (Open, 08:31), and both legs' entries qualify.
                    if (!mdHistoricalMarketModeTracker.ContainsKey(mMarket.LegMarkets[i].Market.MarketID))
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] LegMarket [" + mMarket.LegMarkets[i].Market.MarketID +
                                                                "] No market modes available for this leg market.");
                        return ActualMarketMode;
                    }
                }

                // get the latest mode of the requesting leg market, this will always be the base market mode
                Tuple<MarketMode, DateTime> baseLatestMode = mdHistoricalMarketModeTracker[psLegMarketID].Last();
                // Start from the calling leg's newest mode. The loop below may replace it with
                // another leg's mode at or before the base time.
                ActualMarketMode = baseLatestMode.Item1;
                DateTime ActualMarketModeTime = baseLatestMode.Item2;

                // take the last leg mode at or before the base time
                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                {
                    List<Tuple<MarketMode, DateTime>> lLegsModes = mdHistoricalMarketModeTracker[mMarket.LegMarkets[i].Market.MarketID];
                    foreach (Tuple<MarketMode, DateTime> mode in lLegsModes)
                    {
                        if (mode.Item2 <= baseLatestMode.Item2)
                        {
                            ActualMarketMode = mode.Item1;
                            // The result time always stays at the base leg's time, whichever leg
                            // supplied the mode.
                            ActualMarketModeTime = baseLatestMode.Item2;
                        }
                    }
                }

                // last check for the strategy market ticker mode
                if (mdHistoricalMarketModeTracker.ContainsKey(mMarket.MarketID))
                {
                    if (Tracing.TraceDataVerbose)
                        Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] Added Historical Strategy Market Mode (" +
                                                            ActualMarketMode.ToString() + ") Time (" + ActualMarketModeTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                    // The strategy's derived modes build up under its own market ID. The caller
                    // queues the returned mode separately for writing.
                    mdHistoricalMarketModeTracker[mMarket.MarketID].Add(new Tuple<MarketMode, DateTime>(ActualMarketMode, ActualMarketModeTime));
                }
                else
                {
                    if (Tracing.TraceDataVerbose)
                        Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID +
                                                            "] New Historical Strategy Market Mode Collection. Added (" + ActualMarketMode.ToString() + ") Time (" + ActualMarketModeTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                    List<Tuple<MarketMode, DateTime>> lHistoricalMM = new List<Tuple<MarketMode, DateTime>>();
                    lHistoricalMM.Add(new Tuple<MarketMode, DateTime>(ActualMarketMode, ActualMarketModeTime));
                    mdHistoricalMarketModeTracker[mMarket.MarketID] = lHistoricalMM;
                }
            }
            catch (Exception e)
            {
                Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategyMarketMode, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                    "] LegMarket Mode (" + poLegMarketMode.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ") Exception (" + e.ToString() + ")");
                // Any failure during derivation gives Unknown, which the caller does not queue.
                return MarketMode.Unknown;
            }

            return ActualMarketMode;
        }

        /// <summary>
        /// Writes the stored strategy settlement, if any, and returns 1 when written or 0
        /// otherwise. With a trade, it is written only if the settlement time is at or before the
        /// trade's time. The stored value is not cleared, so each call can write it again.
        /// </summary>
        public int SaveStrategySettlement(ChartDataWriter poChartDataWriter, TradeHistoryItem poTradeHistoryItem = null)
        {
            int iTotalSaved = 0;

            if (moHistoricalStrategySettlement != null)
            {
                if (poTradeHistoryItem != null)
                {
                    if (moHistoricalStrategySettlement.Item2 <= poTradeHistoryItem.Time)
                    {
                        poChartDataWriter.SaveSettlement(mMarket.MarketID, moHistoricalStrategySettlement.Item2.Ticks, moHistoricalStrategySettlement.Item1, mMarket.MinPriceIncrement, mMarket.Decimals,
                                                            mMarket.PriceCode, mMarket.PointValue * mMarket.MinPriceIncrement, (mMarket.VPT != null ? mMarket.VPT.Spec : ""), mMarket.MinCabPrice);

                        iTotalSaved++;
                        Tracing.InfoTrace("SpreaderChartDataBatchRequest.SaveStrategySettlement(), Strategy Historical Settlement For Chart Saved: Desc [{0}] Market [{1}] Settlement [{2}] Date [{3:MM/dd/yyyy}]",
                                                            mMarket.Display.Description(true), mMarket.MarketID, moHistoricalStrategySettlement.Item1.ToString(), moHistoricalStrategySettlement.Item2);
                    }
                }
                else
                {
                    poChartDataWriter.SaveSettlement(mMarket.MarketID, moHistoricalStrategySettlement.Item2.Ticks, moHistoricalStrategySettlement.Item1, mMarket.MinPriceIncrement, mMarket.Decimals,
                                                    mMarket.PriceCode, mMarket.PointValue * mMarket.MinPriceIncrement, (mMarket.VPT != null ? mMarket.VPT.Spec : ""), mMarket.MinCabPrice);

                    iTotalSaved++;
                    Tracing.InfoTrace("SpreaderChartDataBatchRequest.SaveStrategySettlement(), Strategy Historical Settlement For Chart Saved- Desc [{0}] Market [{1}] Settlement [{2}] Date [{3:MM/dd/yyyy}]",
                                                            mMarket.Display.Description(true), mMarket.MarketID, moHistoricalStrategySettlement.Item1.ToString(), moHistoricalStrategySettlement.Item2);
                }
            }

            return iTotalSaved;
        }

        /// <summary>
        /// Stores the leg's latest settlement, replacing any earlier one for that leg. It returns
        /// null until every leg has one. Otherwise it builds one quote per leg and asks PriceCalc
        /// for the implied buy price. That price is stored under the strategy's market ID, stamped
        /// with the latest leg time, and returned. A null implied price also returns null.
        /// </summary>
        public Price? GetHistoricalStrategySettlement(string psLegMarketID, Price? poLegSettlement, DateTime poDateTime)
        {
            DateTime latestTime;
            List<PriceQuote> quotes;
            Price? impliedPrice;

            try
            {
                // first store the settlement in the temporary list and proceed with the price calc
                try
                {
                    if (mdHistoricalSettlementTracker.ContainsKey(psLegMarketID))
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                                "] Added Historical Leg Settlement (" + poLegSettlement.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                        // Both branches store the same tuple; only the trace text differs. A leg
                        // keeps one settlement, the most recent one passed in.
                        mdHistoricalSettlementTracker[psLegMarketID] = new Tuple<Price?, DateTime>(poLegSettlement, poDateTime);
                    }
                    else
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                                "] New Historical Leg Settlement. Added (" + poLegSettlement.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");
                        mdHistoricalSettlementTracker[psLegMarketID] = new Tuple<Price?, DateTime>(poLegSettlement, poDateTime);
                    }
                }
                catch (Exception)
                {
                    Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                        "] update exception Historical Leg Settlement (" + poLegSettlement.ToString() + ") Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");
                }

                // return unknown, if some leg does not have a settlement
                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                {
                    // Example: with legs A and B, a settlement for A alone returns null. Once B's
                    // arrives, both quotes are built and priced.
                    if (!mdHistoricalSettlementTracker.ContainsKey(mMarket.LegMarkets[i].Market.MarketID))
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] LegMarket [" + mMarket.LegMarkets[i].Market.MarketID +
                                                                "] No settlements available for this leg market.");
                        return null;
                    }
                }

                // compute the price calc based on the settlement collection
                latestTime = DateTime.MinValue;
                quotes = new List<PriceQuote>();
                for (int i = 0; i < mMarket.LegMarkets.Count; i++)
                {
                    Tuple<Price?, DateTime> settlement = mdHistoricalSettlementTracker[mMarket.LegMarkets[i].Market.MarketID];
                    Price? legPrice = settlement.Item1;
                    // Leg i of LegMarkets is paired with leg i of SpreadDefinition.Legs for its
                    // trade ratio and side, so the two lists must share an order.
                    PriceQuote quote = new PriceQuote(mMarket, legPrice, mMarket.SpreadDefinition.Legs[i].TradeRatio, mMarket.SpreadDefinition.Legs[i].LegSide);
                    quotes.Add(quote);

                    // get the settlement that is most recent for a given leg
                    latestTime = settlement.Item2 > latestTime ? settlement.Item2 : latestTime;
                }

                // The implied price is taken from the buy side, using the settlements as quotes.
                impliedPrice = mMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, quotes.ToArray(), true);
                if (impliedPrice != null)
                {
                    // last check for the strategy settlement
                    if (mdHistoricalSettlementTracker.ContainsKey(mMarket.MarketID))
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] Added Historical Strategy Settlement (" +
                                                                impliedPrice.Value.ToString() + ") Time (" + latestTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                        // Stamped with the latest leg settlement time. For example, legs stamped
                        // D-1 and D give D.
                        mdHistoricalSettlementTracker[mMarket.MarketID] = new Tuple<Price?, DateTime>(impliedPrice.Value, latestTime);
                    }
                    else
                    {
                        if (Tracing.TraceDataVerbose)
                            Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID +
                                                                "] New Historical Strategy Settlement Collection. Added (" + impliedPrice.Value.ToString() + ") Time (" + latestTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ")");

                        mdHistoricalSettlementTracker[mMarket.MarketID] = new Tuple<Price?, DateTime>(impliedPrice.Value, latestTime);
                    }

                    return impliedPrice;
                }
            }
            catch (Exception e)
            {
                Spreader.moSpreaderOperations.Label("SpreaderChartDataBatchRequest.GetHistoricalStrategySettlement, Market [" + mMarket.MarketID + "] LegMarket [" + psLegMarketID +
                                                    "] LegMarket Time (" + poDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + ") Exception (" + e.ToString() + ")");
                return null;
            }

            // Reached when PriceCalc gives no implied price; nothing is stored for the strategy.
            return null;
        }
        #endregion
        
        #endregion

        #region Member Variables

        string mRequestID;
        SpreaderContract mContract;
        SpreaderMarket mMarket;
        MarketData mMarketData;
        ChartDataType mDataType;
        /// <summary>
        /// Starts as Pending, which is the only status that ProcessRequest will process from. It
        /// moves to Processing and then to Success or Error.
        /// </summary>
        ChartDataRequestStatus mStatus = ChartDataRequestStatus.Pending;
        string mFailMessage = "";
        /// <summary>
        /// Starts empty and is expanded with each date that is built.
        /// </summary>
        DateRange mProcessedDates = DateRange.Empty;
        DateRange mRequestedDates;
        DateTime mSessionStartTime;
        DateTime mSessionEndTime;
        ChartDataRequestApplication mRequestingApp;
        decimal mRequestProcessTime = 0;
        /// <summary>
        /// One converted day per trade date. Its Count is TradeDaysProcessed, and it decides
        /// between Error and partial Success on failures.
        /// </summary>
        Dictionary<DateTime, ChartData> mChartDataResult = new Dictionary<DateTime, ChartData>();
        string mTraceDescription;

        /// <summary>
        /// Mode history by market ID, holding each leg's modes plus the strategy's derived modes.
        /// It is cleared at the start of each date.
        /// </summary>
        ConcurrentDictionary<string, List<Tuple<MarketMode, DateTime>>> mdHistoricalMarketModeTracker = new ConcurrentDictionary<string, List<Tuple<MarketMode, DateTime>>>();
        /// <summary>
        /// Derived strategy modes waiting to be written, in the order they were derived. They are
        /// drained by SaveStrategyMarketMode.
        /// </summary>
        Queue<Tuple<MarketMode, DateTime>> mqHistoricalMarketModes = new Queue<Tuple<MarketMode, DateTime>>();
        /// <summary>
        /// Latest settlement by market ID, for the legs and for the strategy's implied value.
        /// </summary>
        ConcurrentDictionary<string, Tuple<Price?, DateTime>> mdHistoricalSettlementTracker = new ConcurrentDictionary<string, Tuple<Price?, DateTime>>();
        /// <summary>
        /// The day's derived strategy settlement and its trade date. It is null until one is
        /// derived and is reset for each date.
        /// </summary>
        Tuple<Price, DateTime> moHistoricalStrategySettlement = null;
        #endregion


        /// <summary>
        /// Holds one built trade date: the converted bytes from ChartDataReaderBin.ReadToEnd, plus
        /// the market ID, date and TTV that Data copies into MarketData.
        /// </summary>
        private class ChartData
        {

            public readonly string MarketID;
            public readonly DateTime TradeDate;
            /// <summary>
            /// Always DB3, matching the format Data sets on each entry.
            /// </summary>
            public const ChartDataFormat DataFormat = ChartDataFormat.DB3;
            public readonly int TTV;
            public readonly byte[] Data;

            public ChartData(string mktid, DateTime date, int ttv, byte[] data)
            {
                this.MarketID = mktid;
                this.TradeDate = date;
                this.TTV = ttv;
                this.Data = data;
            }
        }
    }
}
