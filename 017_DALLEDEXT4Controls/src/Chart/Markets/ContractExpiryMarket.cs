/*
 * Presents a futures contract as one continuous chart market that rolls from expiry to expiry.
 * Initialize queues BeginInitialize on the thread pool. That method gathers the contract's enabled
 * outright markets (and, for an expired contract, its expired outrights and related contracts'
 * markets), waiting on mSyncLock until the lists report complete. BuildContinuationSchema then
 * buckets them by expiry and gives each bucket a trade-date range, and OnMarketReady picks the
 * market covering the current trade date as mActiveMarket. Price conversions and market code
 * properties delegate to that active market and fall back to fixed defaults until it exists. Live
 * events from the active market are re-raised as chart events, and chart-data requests go to the
 * expiry covering their end date, with results re-priced in the active market's units.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using DALLEDEX;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Controls.Chart.Markets.Util;
using DALLEDEX.APIPlus;
using SingleMarket = DALLEDEX.T4Controls.Chart.Markets.SingleMarket;

namespace DALLEDEX.T4Controls.Chart.Markets
{
    public class ContractExpiryMarket : IMarket, IDisposable, Price.IMarketConversion, IAPIMarket
    {
        #region private
        /// <summary>
        /// Set once from the contract ID in the constructor and returned by MarketID; Dispose
        /// leaves it in place, so trace messages can still name the market.
        /// </summary>
        private string                              mMarketId = null;
        /// <summary>
        /// While false, SubscribeToMarketData refuses to subscribe, and the setter drops any live
        /// subscription.
        /// </summary>
        private bool                                mIsPermissioned = true;                                                 // 11/14/2018
        /// <summary>
        /// Nulled by Dispose; the list handlers, chart-data paths and Description properties treat
        /// null as "disposed" and bail out.
        /// </summary>
        private Contract                            mContract = null;
        /// <summary>
        /// Chosen by OnMarketReady and null until then. IsReady, every price conversion and every
        /// market code property depend on it being set.
        /// </summary>
        private SingleMarket                        mActiveMarket = null;
        /// <summary>
        /// Depth buffer requested when subscribing, and the floor this object adds when the market
        /// checks its subscription.
        /// </summary>
        private DepthBuffer                         mDepthBuffer = DepthBuffer.Top10;
        /// <summary>
        /// Guards the handler attach and detach so each market event handler is added at most once
        /// and removed only if it was added.
        /// </summary>
        private bool                                mIsSubscribed = false;
        /// <summary>
        /// Remembers a subscribe request that arrived before an active market existed;
        /// OnMarketReady replays it, and UnsubscribeMarketData cancels it.
        /// </summary>
        private bool                                mNeedsToSubscribe = false;
        /// <summary>
        /// Maps API chart request IDs to the caller's callback. It is also the lock object for
        /// registering and completing requests, and entries are removed when their completion is
        /// handled.
        /// </summary>
        private Dictionary<string, ChartDataEventHandler> mPendingChartDataRequests = new Dictionary<string,ChartDataEventHandler>();

        /// <summary>
        /// Unknown forces the first depth update or trade to raise MarketModeChange even if the
        /// mode looks unchanged.
        /// </summary>
        private MarketMode mLastMarketMode = MarketMode.Unknown;
        /// <summary>
        /// MinValue means BeginInitialize has not run. Once set, it is the guard against a second
        /// initialization and the reference date for the 15-day look-back in OnMarketReady.
        /// </summary>
        private DateTime mCurrentTradeDate = DateTime.MinValue;

        /// <summary>
        /// A whole snapshot that is replaced, never modified here; volatile so property readers on
        /// other threads see the latest reference written by the event handlers.
        /// </summary>
        private volatile MarketDetails              mMarketDetails = MarketDetails.Empty;
        /// <summary>
        /// Supplies the contract-month mask, the rollover threshold in days and the number of
        /// forward months, and its ToString stands in for ExpiryDescription before the market is
        /// ready.
        /// </summary>
        private ContinuationChartProperties         mSettings = null;
        /// <summary>
        /// Raw list of enabled markets appended by the list-complete handlers under mSyncLock and
        /// read by BuildContinuationSchema once loading finishes.
        /// </summary>
        private List<Market>                        mMarkets = new List<Market>();

        /// <summary>
        /// Flattened continuation in bucket order, built by BuildContinuationSchema;
        /// GetMarketForTradeDate needs it to be set.
        /// </summary>
        private List<ExpiryMarket>                  mDataMarkets = null;
        /// <summary>
        /// Monitor used both to guard mMarkets and to let the list-complete handlers wake
        /// BeginInitialize with PulseAll.
        /// </summary>
        private object                              mSyncLock = new object();
        private volatile bool                       mDisposed = false;
        #endregion

        #region constructor
        /// <summary>
        /// Only stores its arguments; nothing is loaded until Initialize. A null contract throws at
        /// once when its ContractID is read.
        /// </summary>
        public ContractExpiryMarket(Contract contract, ContinuationChartProperties continuationsettings)
        {
            mContract = contract;
            mMarketId = mContract.ContractID;
            mSettings = continuationsettings;
        }
        #endregion

        #region IDispose methods

        /// <summary>
        /// Unsubscribes before clearing the fields because UnsubscribeMarketData needs
        /// mActiveMarket to detach its handlers. Nulling mContract then makes late list and
        /// chart-data callbacks ignore their events. The mDisposed flag makes a second call do
        /// nothing.
        /// </summary>
        public void Dispose()
        {
            if (!mDisposed)
            {
                mDisposed = true;
                if (mContract != null)
                {
                    this.UnsubscribeMarketData();
                    mContract = null;
                    if (mActiveMarket != null)
                        mActiveMarket.Dispose();
                    mActiveMarket = null;
                }
            }
        }

        #endregion 
        #region public properties

        public DALLEDEX.APIPlus.Contract Contract
        {
            get { return mContract; }
        }

        /// <summary>
        /// Null until initialization has found an active market or after Dispose.
        /// </summary>
        public DALLEDEX.APIPlus.Market Market
        {
            get { return mActiveMarket != null ? mActiveMarket.Market : null; }
        }


        #endregion
        #region IMarket Methods

        public object HostObject
        {
            get { return mContract; }
        }

        public string MarketID
        {
            get { return mMarketId; }
        }
        /// <summary>
        /// Returns -1 as a sentinel when there is no active market, such as before initialization
        /// finishes or after Dispose.
        /// </summary>
        public int ExpiryDate
        {
            get
            {
                if (mActiveMarket != null)
                    return mActiveMarket.ExpiryDate;
                Tracing.ErrorTrace("ContractExpiryMarket.get_ExpiryDate(), No active market. Disposed: {0}", mDisposed);
                return -1;
            }
        }
        public string Description
        {
            get 
            {
                // Copying the field to a local means a Dispose on another thread between the null
                // check and the call cannot cause a null dereference.
                Contract c = mContract;
                if (c != null)
                    return c.Display.Description(true);
                Tracing.ErrorTrace("ContractExpiryMarket.get_Decription(), Contract not set. Disposed: {0}", mDisposed);
                return string.Empty;
            }
        }

        public string ContractDescription
        {
            get
            {
                Contract c = mContract;
                // Produces the description followed by the contract ID in parentheses; "<?>" marks
                // a disposed object.
                if (c != null)
                    return string.Format("{0} ({1})", c.Display.Description(true), c.ContractID);
                Tracing.ErrorTrace("ContractExpiryMarket.get_Decription(), Contract not set. Disposed: {0}", mDisposed);
                return "<?>";
            }
        }

        public string ExpiryDescription
        {
            // The leading asterisk marks the expiry of the rolled active market; before
            // initialization the continuation settings' own text is shown instead.
            get { return (mActiveMarket != null ? "*" + mActiveMarket.ExpiryDescription : mSettings.ToString()); }
        }

        // indicates whether the market can be permissioned
        public bool IsPermissioned
        {
            get { return mIsPermissioned; }
            // Revoking permission drops a live subscription at once. Granting it again does not
            // resubscribe, so callers must call SubscribeToMarketData themselves.
            set 
            { 
                mIsPermissioned = value; 
                if (!mIsPermissioned && mIsSubscribed)
                    this.UnsubscribeMarketData();
            }
        }

        public MarketMode MarketMode
        {
            // These read the current mMarketDetails snapshot, which is MarketDetails.Empty until
            // OnMarketReady builds one from the active market.
            get { return mMarketDetails.MarketMode; }
        }

        public double? NetChange
        {
            get { return mMarketDetails.NetChange; }
        }

        public double? NetChangePercent
        {
            get { return mMarketDetails.NetChangePercent; }
        }

        public int TotalTradedVolume
        {
            get { return mMarketDetails.TotalTradedVolume; }
        }

        public double? LastTradePrice
        {
            get { return mMarketDetails.LastTradePrice; }
        }

        public double? HighPrice
        {
            get { return mMarketDetails.HighPrice; }
        }

        public double? LowPrice
        {
            get { return mMarketDetails.LowPrice; }
        }

        public string PriceToDisplay(double price)
        {
            // Passes this object as the conversion source, so the rounding increment and format
            // come from the properties below, which delegate to the active market. The price is
            // rounded to the nearest increment before formatting.
            if (mActiveMarket != null)
                return Price.ToDisplay(this, new Price((decimal)price).RoundToNearest(this));
            Tracing.Trace("ContractExpiryMarket.TicksToDisplay(), Market is not yet initialized.");
            return price.ToString();
        }

        public double DisplayToPrice(string display)
        {
            // GetValueOrDefault turns a display string that Price cannot parse into zero.
            if (mActiveMarket != null)
                return Convert.ToDouble((decimal)Price.FromDisplay(this, display).GetValueOrDefault());
            Tracing.Trace("ContractExpiryMarket.DisplayToTicks(), [{0}], Market is not yet initialized.", MarketID);
            // Before the market is ready, a plain double parse is the fallback, and unparsable
            // text gives 0.
            double converted;
            if (Double.TryParse(display, out converted))
                return converted;
            return 0;
        }

        public double CashToPrice(double cashvalue)
        {
            // Cash and price are treated as equal until an active market exists, so both fallbacks
            // return the input unchanged.
            if (mActiveMarket != null)
                return Convert.ToDouble((decimal)Price.FromCash(this, (decimal)cashvalue));
            Tracing.Trace("ContractExpiryMarket.CashToTicks(), Market is not yet initialized.");
            return cashvalue;
        }

        public double PriceToCash(double price)
        {
            if (mActiveMarket != null)
                return (double)new Price((decimal)price).ToCash(this);
            Tracing.Trace("ContractExpiryMarket.TicksToCash(), Market is not yet initialized.");
            return price;
        }

        public IMarketPrice PriceFromPrice(double price)
        {
            // Each of these wraps the value with this object as its market, so later conversions
            // on the result go through the active market.
            return new MarketPrice(this, price);
        }

        public IMarketPrice PriceFromDisplay(string display)
        {
            return new MarketPrice(this, display);
        }

        public IMarketPrice PriceFromIncrements(int n)
        {
            return new MarketPrice(this, n);
        }

        public DateTime RemoteTime()
        {
            // After Dispose, the local high-resolution clock stands in for the host's remote time.
            if (mContract != null)
                return mContract.Host.RemoteTime();
            return HighResolutionDateTime.Now;
        }

        public DateTime GetCurrentTradeDate()
        {
            // Reads mContract without a null check, so it is only valid before Dispose.
            return mContract.GetTradeDate();
        }

        public DateTime GetTradeDate(DateTime date)
        {
            // Maps a calendar time to the trade date it belongs to; OnMarketReady treats a date as
            // a trade date only when this maps it to itself.
            return mContract.TradeDate.GetTradeDate(date);
        }

        public void SubscribeToMarketData()
        {
            // The checks run in order: disposed, then not permissioned, then not yet initialized.
            // Only the last one records the request for OnMarketReady to replay.
            if (mDisposed)
            {
                Tracing.ErrorTrace("ContractVolMarket.SubscribeToMarketData(), [{0}], Market has been disposed.", MarketID);
                return;
            }
            if (!mIsPermissioned)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.SubscribeToMarketData(), Market is not permissioned.");
                return;
            }
            if (mActiveMarket != null)
            {
                if (!mIsSubscribed)
                {
                    mActiveMarket.Market.MarketDetails += this.mActiveMarket_MarketDetails;
                    mActiveMarket.Market.MarketCheckSubscription += this.mMarket_MarketCheckSubscription;
                    mActiveMarket.Market.MarketDepthUpdate += this.mMarket_MarketDepthUpdate;
                    mActiveMarket.Market.MarketDepthTrade += this.mMarket_MarketDepthTrade;
                    mActiveMarket.Market.MarketSettlement += this.mActiveMarket_MarketSettlement; // 2/16/2018
                    mActiveMarket.Market.MarketHighLow += this.mActiveMarket_MarketHighLow; // 2/16/2018
                    // The flag is set before DepthSubscribe, so a subscription check raised during
                    // that call sees this object as subscribed and adds its depth floor.
                    mIsSubscribed = true;
                    mActiveMarket.Market.DepthSubscribe(mDepthBuffer, DepthLevels.Best);
                    Tracing.DataTrace("ContractExpiryMarket.SubscribeToMarketData(), [{0}], Subscribed", MarketID);
                }
            }
            else
            {
                Tracing.ErrorTrace("ContractExpiryMarket.SubscribeToMarketData(), Market is not yet initialized.");
                mNeedsToSubscribe = true;
            }
        }

        public void UnsubscribeMarketData()
        {
            // Clearing mIsSubscribed before requesting DepthBuffer.Off stops the
            // check-subscription handler from adding this object's depth floor back in.
            if (mActiveMarket != null)
            {
                if (mIsSubscribed)
                {
                    mActiveMarket.Market.MarketDetails -= this.mActiveMarket_MarketDetails;
                    mActiveMarket.Market.MarketCheckSubscription -= this.mMarket_MarketCheckSubscription;
                    mActiveMarket.Market.MarketDepthUpdate -= this.mMarket_MarketDepthUpdate;
                    mActiveMarket.Market.MarketDepthTrade -= this.mMarket_MarketDepthTrade;
                    mActiveMarket.Market.MarketSettlement -= this.mActiveMarket_MarketSettlement; // 2/16/2018
                    mActiveMarket.Market.MarketHighLow -= this.mActiveMarket_MarketHighLow; // 2/16/2018
                    mIsSubscribed = false;
                    mActiveMarket.Market.DepthSubscribe(DepthBuffer.Off, DepthLevels.Best);
                    Tracing.DataTrace("ContractExpiryMarket.UnsubscribeMarketData(), [{0}], Unsubscribed", MarketID);
                }
            }
            else
                Tracing.DataTrace("ContractExpiryMarket.UnsubscribeMarketData(), Market is not yet initialized.");
            // Cleared on every path, so an unsubscribe issued before initialization cancels the
            // subscribe that OnMarketReady would otherwise replay.
            mNeedsToSubscribe = false;
        }

        public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
        {
            // An empty string tells the caller no request was started: the object is disposed, not
            // ready, or has no expiry covering the end date.
            if (mContract == null)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.BeginRequestChartData(), This market has been disposed and can no longer process chart data requests.");
                return string.Empty;
            }
            if (mActiveMarket == null)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.BeginRequestChartData(), This market is not ready to process chart data requests.");
                return string.Empty;
            }
            // Taking the same lock that the completion handler uses means a completion arriving on
            // another thread waits until the request ID is registered below.
            lock (mPendingChartDataRequests)
            {
                // The expiry is chosen by the end date, so the whole request goes to the single
                // market that covers the end of the range.
                ExpiryMarket expiry = GetMarketForTradeDate(enddate);
                if (expiry == null)
                {
                    Tracing.ErrorTrace("ContractExpiryMarket.BeginRequestChartData(), Unable to determine expiry market for trade date {0:MM/dd/yyyy}", enddate);
                    return string.Empty;
                }
                // Clamps the start to the chosen expiry's range. For example, if the expiry covers
                // trade dates from 20 May and the caller asks from 1 May, the request starts at 20
                // May.
                if (startdate < expiry.ActiveDates.StartDate)
                    startdate = expiry.ActiveDates.StartDate;
                // Session start and end come from an empty session range applied to today's date,
                // and completion goes to IChartDataRequest_ChartDataComplete rather than to the
                // caller directly.
                DALLEDEX.APIPlus.IChartDataRequest request = expiry.Market.BeginRequestChartData(startdate, enddate, SessionTimeRange.Empty.StartTime.ToDateTime(HighResolutionDateTime.Now),
                                                                                            SessionTimeRange.Empty.EndTime.ToDateTime(HighResolutionDateTime.Now), datatype, requestingapp, this.IChartDataRequest_ChartDataComplete);
                // Dictionary.Add throws if the same request ID is already pending.
                mPendingChartDataRequests.Add(request.RequestID, callback);
                return request.RequestID;
            }
        }

        public event EventHandler MarketDetailsUpdate;
        public event MarketModeChangeEventHandler MarketModeChange;
        public event MarketTradeEventHandler MarketTrade;
        public event MarketSettlementEventHandler MarketSettlement;
        public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;

        public void Initialize()
        {
            // The first call returns at once and MarketReady is raised later from a thread-pool
            // thread. Calls made while the market is not ready queue again, and BeginInitialize
            // returns immediately once mCurrentTradeDate is set. So after a run that found no
            // active market, later calls do not raise MarketReady again.
            if (mActiveMarket == null)
                ThreadPool.QueueUserWorkItem(this.BeginInitialize);
            else
            {
                try
                {
                    // When already ready, MarketReady is raised synchronously on the caller's
                    // thread, and handler exceptions are traced instead of being rethrown.
                    if (MarketReady != null)
                        MarketReady(this, new EventArgs());
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ContractExpiryMarket.Initialize(), MarketReady event handler raised and unhandled exception: {0}", ex);
                }
            }
        }

        public bool IsReady { get { return mActiveMarket != null; } }
        public event EventHandler MarketReady;
        
        public DALLEDEX.APIPlus.Market ActiveMarket { get { return this.Market; }}
        
        #endregion
        #region private methods

        #region initialization helpers

        void OutrightMarkets_MarketListComplete(MarketList poMarketList)
        {
            // Detaching first makes the handler one-shot even when BeginInitialize also calls it
            // directly for a list that was already complete.
            poMarketList.MarketListComplete -= OutrightMarkets_MarketListComplete;
            if (mContract == null)
            {
                Tracing.DataTrace("ContinuationLoader.OutrightMarkets_MarketListComplete(), Ignoring event because loader is disposed.");
                return;
            }
            Tracing.DataTrace("ContinuationLoader.OutrightMarkets_MarketListComplete(), Markets loaded for contract {0}", poMarketList.ContractID);
            // Markets are appended under mSyncLock, and PulseAll then wakes BeginInitialize so it
            // can check again whether every list it needs is complete.
            lock (mSyncLock)
            {
                foreach (DALLEDEX.APIPlus.Market market in mContract.OutrightMarkets)
                {
                    if (market.Enabled)
                        mMarkets.Add(market);
                }
                System.Threading.Monitor.PulseAll(mSyncLock);
            }
        }

        void ExpiredOutrightMarkets_MarketListComplete(MarketList poMarketList)
        {
            // Detached immediately so the list processes its markets only once per event
            // subscription.
            poMarketList.MarketListComplete -= ExpiredOutrightMarkets_MarketListComplete;
            if (mContract == null)
            {
                Tracing.DataTrace("ContinuationLoader.ExpiredOutrightMarkets_MarketListComplete(), Ignoring event because loader is disposed.");
                return;
            }
            Tracing.DataTrace("ContinuationLoader.ExpiredOutrightMarkets_MarketListComplete(), Markets loaded for contract {0}", poMarketList.ContractID);
            lock (mSyncLock)
            {
                // Enabled expired outrights of this contract are taken first, then the markets of
                // contracts linked to it as chart-data relations.
                foreach (DALLEDEX.APIPlus.Market market in mContract.ExpiredOutrightMarkets)
                {
                    if (market.Enabled)
                        mMarkets.Add(market);
                }
                // also include contracts related to this contract and their outright markets...
                foreach (ContractRelation crelation in mContract.Relations.GetChartDataRelations())
                {
                    // A relation whose contract the host cannot resolve is skipped.
                    Contract related = mContract.Host.MarketData.GetContract(crelation.ExchangeID, crelation.ContractID);
                    if (related != null)
                    {
                        // only add outright markets if the contract is not expired
                        if (crelation.EndDate >= mContract.Host.RemoteTime())
                        {
                            // A related contract's live outrights are added only while the
                            // relation's end date has not passed by the host's remote time; its
                            // expired outrights are always added.
                            foreach (DALLEDEX.APIPlus.Market market in related.OutrightMarkets)
                            {
                                if (market.Enabled)
                                    mMarkets.Add(market);
                            }
                        }
                        // related expired markets, add them anyway...
                        foreach (DALLEDEX.APIPlus.Market emarket in related.ExpiredOutrightMarkets)
                        {
                            if (emarket.Enabled)
                                mMarkets.Add(emarket);
                        }
                    }
                }
                System.Threading.Monitor.PulseAll(mSyncLock);
            }
        }

        void BuildContinuationSchema()
        {
            // The sort and dump happen only when info tracing is on. Bucket order does not depend
            // on them, because the SortedDictionary below orders buckets by expiry key.
            if (Tracing.TraceInfo)
            {
                mMarkets.Sort((x, y) => { return x.ExpiryDate.CompareTo(y.ExpiryDate); });
                // DEBUG: Tracing
                DumpMarkets();
            }
            // partition the markets by expiry month
            SortedDictionary<int, ExpiryMonth> expiries = new SortedDictionary<int,ExpiryMonth>(new ExpiryMonthSorter());


            // Each market either joins the bucket for its ExpiryDate or starts a new one, so
            // markets from this contract and from related contracts with the same expiry share a
            // bucket.
            for (int i = 0; i < mMarkets.Count; i++)
            {
                // make sure this contract month is enabled
                ContractMonths contractMonth = GetContractMonth(mMarkets[i].GetExpiryDate().Month);
                // Skips markets whose expiry month is not in the settings mask. For example, with
                // a mask of Mar, Jun, Sep and Dec, a market expiring in April maps to Apr, the AND
                // with the mask gives 0, and the market is dropped.
                if ((mSettings.ContractMonths & contractMonth) != contractMonth)
                    continue;
                // add to the expiry bucket or create a new bucket
                if (expiries.ContainsKey(mMarkets[i].ExpiryDate))
                {
                    ExpiryMonth month = expiries[mMarkets[i].ExpiryDate];
                    // Markets from a related contract carry that relation's start and end dates,
                    // which limits when they can be used; other markets are added without a range.
                    if (mContract.Relations.Contains(mMarkets[i].Exchange.ExchangeID, mMarkets[i].Contract.ContractID))
                    {
                        ContractRelation relation = mContract.Relations[mMarkets[i].Exchange.ExchangeID, mMarkets[i].Contract.ContractID];
                        month.AddMarket(mMarkets[i], new DateRange(relation.StartDate, relation.EndDate));
                    }
                    else
                        month.AddMarket(mMarkets[i]);
                }
                else
                {
                    // Creating a bucket follows the same relation rule as adding to an existing
                    // one.
                    ExpiryMonth month = new ExpiryMonth(mMarkets[i]);
                    if (mContract.Relations.Contains(mMarkets[i].Exchange.ExchangeID, mMarkets[i].Contract.ContractID))
                    {
                        ContractRelation relation = mContract.Relations[mMarkets[i].Exchange.ExchangeID, mMarkets[i].Contract.ContractID];
                        month = new ExpiryMonth(mMarkets[i], new DateRange(relation.StartDate, relation.EndDate));
                    }
                    else
                        month = new ExpiryMonth(mMarkets[i]);
                    expiries.Add(month.ExpiryDate, month);
                }
            }
            // DEBUG: Tracing
            if (Tracing.TraceInfo)
            {
                foreach (ExpiryMonth month in expiries.Values)
                    Tracing.DataTrace(" -- {0}", month);
            }
            // now, process partitions in order and calculate the lastest trading date for front month contract in partition
            // and then calculate the expiry months that define the contract...
            DateTime lastexpiration = DateTime.MinValue;
            // Buckets are processed in ascending expiry order, and each range starts the day after
            // the previous one ends. With a threshold of 5, a March bucket last traded on 20 Mar
            // covers MinValue to 15 Mar. A June bucket last traded on 19 Jun then covers 16 Mar to
            // 14 Jun, so the ranges never overlap or leave a gap.
            foreach (ExpiryMonth month in expiries.Values)
            {
                // last traded date + rollover threshold = latest possible data for this expiry
                DateRange expiryDates = new DateRange(lastexpiration, month.LastTradedDate.AddDays(-1*mSettings.RolloverThreshold));
                month.SetExpiryDateRange(expiryDates);
                lastexpiration = expiryDates.EndDate.AddDays(1.0);
            }
            // DEBUG: Tracing
            if (Tracing.TraceInfo)
            {
                foreach (ExpiryMonth month in expiries.Values)
                    Tracing.DataTrace("{0}", month);
            }
            // now flatten all our data series
            mDataMarkets = new List<ExpiryMarket>();
            // Each bucket enumerates its ExpiryMarket entries, so the flattened list keeps bucket
            // order, which GetMarketForTradeDate relies on when it steps forward by index.
            foreach (ExpiryMonth month in expiries.Values)
                mDataMarkets.AddRange(month);
            // DEBUG: Tracing
            if (Tracing.TraceInfo)
            {
                foreach (ExpiryMarket market in mDataMarkets)
                    Tracing.DataTrace(" * {0} -> {1}", market.Market.MarketID, market.ActiveDates);
            }
        }

        private void DumpMarkets()
        {
            // Tracing only; it writes one line per loaded market, with the relation dates where a
            // relation exists.
            for (int i = 0; i < mMarkets.Count; i++)
            {
                Market market = mMarkets[i];
                if (mContract.Relations.Contains(market.Exchange.ExchangeID, market.Contract.ContractID))
                {
                    ContractRelation r = mContract.Relations[market.Exchange.ExchangeID, market.Contract.ContractID];
                    Tracing.DataTrace(" + MarketID: {0} ({1}), LastTraded: {2:MM/dd/yyyy}, Related Contract Effective: {3}", market.MarketID, 
                                        market.ExpiryDate, market.LastTradingDate, new DateRange(r.EndDate, r.StartDate));
                }
                else
                    Tracing.DataTrace(" + MarketID: {0} ({1}), LastTraded: {2:MM/dd/yyyy}, Related Contract Effective: {3}", market.MarketID, 
                                        market.ExpiryDate, market.LastTradingDate, "N/A");
            }
        }

        ContractMonths GetContractMonth(int month)
        {
            // Maps calendar months 1 to 12 onto the settings flags; any other value maps to Any.
            switch (month)
            {
                case 1: return ContractMonths.Jan;
                case 2: return ContractMonths.Feb;
                case 3: return ContractMonths.Mar;
                case 4: return ContractMonths.Apr;
                case 5: return ContractMonths.May;
                case 6: return ContractMonths.Jun;
                case 7: return ContractMonths.Jul;
                case 8: return ContractMonths.Aug;
                case 9: return ContractMonths.Sep;
                case 10: return ContractMonths.Oct;
                case 11: return ContractMonths.Nov;
                case 12: return ContractMonths.Dec;
                default: return ContractMonths.Any;
            }
        }

        private void OnMarketReady()
        {
            // Steps back to the latest date that is its own trade date, so the lookup uses a real
            // trading day and not a date the trade-date mapping moves elsewhere.
            DateTime tradedate = GetCurrentTradeDate();
            while (GetTradeDate(tradedate) != tradedate)
                tradedate = tradedate.AddDays(-1);
            // The difference starts at zero, because mCurrentTradeDate was taken from the same
            // contract call at the start of BeginInitialize.
            TimeSpan tdiff = mCurrentTradeDate.Subtract(tradedate);
            // If no continuation range covers the trade date, earlier trade dates are tried one by
            // one until one is covered or the gap passes 15 days. For example, a trade date
            // falling in a gap is retried on each earlier trading day.
            while (mActiveMarket == null && tdiff.TotalDays <= 15)
            {
                ExpiryMarket emarket = GetMarketForTradeDate(tradedate);
                mActiveMarket = (emarket != null ? new SingleMarket(emarket.Market) : null);
                if (mActiveMarket == null)
                {
                    tradedate = tradedate.AddDays(-1);
                    while (GetTradeDate(tradedate) != tradedate)
                        tradedate = tradedate.AddDays(-1);
                    tdiff = mCurrentTradeDate.Subtract(tradedate);
                }
            }
            // When no market is found, MarketReady is still raised, with IsReady false, so waiting
            // callers are not left hanging.
            if (mActiveMarket == null)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.ActiveMarketRequest_ChartDataComplete(), Failed to initialize expiry contract market... unable to determine the current active market.");
                // 11/30/2016 : No active market; still raise event
                try { if (MarketReady != null) MarketReady(this, new EventArgs()); }
                catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.ActiveMarketRequest_ChartDataComplete(), MarketReady event handler raised and unhandled exception: {0}", ex); }
                return;
            }
            // The first details snapshot is built from the chosen market before any replayed
            // subscription can deliver updates.
            mMarketDetails = new MarketDetails(mActiveMarket.Market);
            if (mNeedsToSubscribe)
                this.SubscribeToMarketData();
            try { if (MarketReady != null) MarketReady(this, new EventArgs()); }
            catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.ActiveMarketRequest_ChartDataComplete(), MarketReady event handler raised and unhandled exception: {0}", ex); }
        }

        ExpiryMarket GetMarketForTradeDate(DateTime tradedate)
        {
            ExpiryMarket expiry = null;
            // Scans from the latest expiry backwards, so where ranges touch, the later bucket
            // wins.
            for (int i = mDataMarkets.Count - 1; i >= 0; i--)
            {
                ExpiryMarket temp = mDataMarkets[i];
                if (temp.ActiveDates.Contains(tradedate))
                {
                    int forward = mSettings.ForwardMonths;
                    // Caps the forward shift at the last entry. For example, with four entries, a
                    // match at index 2 and 3 forward months, the shift drops to 1 and index 3 is
                    // used.
                    while (i+forward >= mDataMarkets.Count && forward > 0)
                        forward--;
                    ExpiryMarket fmonth = mDataMarkets[i+forward];
                    // Returns a new object that pairs the shifted market with the matched entry's
                    // date range, so the entries in mDataMarkets are never changed.
                    expiry = new ExpiryMarket(fmonth.Market); // 11/18/2016
                    expiry.ActiveDates = temp.ActiveDates;
                    break;
                }
            }
            return expiry;
        }

        // 11/10/2016 
        void BeginInitialize(object state)
        {
            // only initialize one time...
            if (mCurrentTradeDate != DateTime.MinValue)
                return;
            // Setting this first marks initialization as started for the guard above. It also
            // fixes the reference trade date for OnMarketReady.
            this.mCurrentTradeDate = mContract.GetTradeDate(); // 11/15/2016 : use contract method
            // The host read lock is held only while attaching the list handlers and is released in
            // finally even if that throws.
            mContract.Host.EnterReadLock("ContractExpiryMarket.Initialize()");
            try
            {
                // monitor changes to markets
                try
                {    
                    MarketList outrightMarkets = mContract.OutrightMarkets;
                    outrightMarkets.MarketListComplete += this.OutrightMarkets_MarketListComplete;
                    // Handlers are attached before checking Complete, so a list that finished
                    // loading before attachment is still processed.
                    if (outrightMarkets.Complete) // in case the loading occurs before we have to monitor the list
                        this.OutrightMarkets_MarketListComplete(outrightMarkets);
                    // if the contract is expired, we'll need both expired outright and outright markets...
                    if (mContract.ContractType == ContractType.Expired)
                    {
                       MarketList expiredOutrightMarkets = mContract.ExpiredOutrightMarkets;
                       expiredOutrightMarkets.MarketListComplete += this.ExpiredOutrightMarkets_MarketListComplete;
                       if (expiredOutrightMarkets.Complete) // in case the loading occurs before we have to monitor the list
                           this.ExpiredOutrightMarkets_MarketListComplete(expiredOutrightMarkets);
                    }
                }
                catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.Initialize(), Error requesting contract markets: {0}", ex); }
            }
            finally { mContract.Host.ExitLock("ContractExpiryMarket.Initialize()"); }
            // we need to block until all markets are available for processing...
            lock (mSyncLock)
            {
                // Waits in a loop because PulseAll can come from either list. Only the condition
                // on the monitored lists ends the wait.
                while (!mContract.OutrightMarkets.Complete || (mContract.ContractType == ContractType.Expired && !mContract.ExpiredOutrightMarkets.Complete))
                {
                    Tracing.InfoTrace("ContractExpiryMarket.BeginInitialize(), Waiting for markets to load.");
                    // Monitor.Wait releases mSyncLock, so the list handlers can add markets and
                    // pulse. There is no timeout, so this thread blocks until the lists report
                    // complete.
                    System.Threading.Monitor.Wait(mSyncLock);
                }
            }
            // now that we have all the data we need, produce our market continuation
            this.BuildContinuationSchema();
            // Runs only after the schema exists, because choosing the active market reads
            // mDataMarkets.
            this.OnMarketReady();
        }

        #endregion

        private void OnMarketDetailsUpdate(MarketDetails newdetails)
        {
            try
            {
                // NOTE: The market details class is read-only and doesn't allow comparing two instances
                //       so we need to handle that manually by inspecting the state
                bool marketupdated = (mMarketDetails.MarketState != newdetails.MarketState ||
                                             mMarketDetails.NetChange != newdetails.NetChange ||
                                             mMarketDetails.NetChangePercent != newdetails.NetChangePercent ||
                                             mMarketDetails.TotalTradedVolume != newdetails.TotalTradedVolume ||
                                             mMarketDetails.HighPrice != newdetails.HighPrice ||
                                             mMarketDetails.LowPrice != newdetails.LowPrice ||
                                             mMarketDetails.Settlement.TradeDate != newdetails.Settlement.TradeDate ||
                                             mMarketDetails.Settlement.Time != newdetails.Settlement.Time ||
                                             mMarketDetails.Settlement.Price != newdetails.Settlement.Price);
                if (marketupdated)
                {
                    // The snapshot is replaced only when something differs, so MarketDetailsUpdate
                    // is raised once per real change.
                    mMarketDetails = newdetails;
                    try { if (MarketDetailsUpdate != null) MarketDetailsUpdate(this, new EventArgs()); }
                    catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.OnMarketDetailsUpdate(), MarketDetailsUpdate event handler raised and unhandled exception: {0}", ex); }
                }
            }
            catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.OnMarketDetailsUpdate(), Error: {0}", ex); }
        }
        #endregion
        #region APIPlus notifications

        void mActiveMarket_MarketDetails(Market poMarket)
        {
            // Events from any market other than the active one are ignored.
            if (mActiveMarket != null && poMarket == mActiveMarket.Market)
                OnMarketDetailsUpdate(new MarketDetails(mActiveMarket.Market));
        }

        void mMarket_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
        {
            // The requested buffer and levels are passed through DepthSubscribeAtLeast with this
            // object's needs, and the results are written back through the ref parameters, so the
            // market's subscription check includes what this object requires.
            if (!mDisposed && mIsSubscribed && mActiveMarket.Market == poMarket)
            {
                penDepthBuffer = poMarket.DepthSubscribeAtLeast(mDepthBuffer, penDepthBuffer);
                penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Best, penDepthLevels);
            }
        }

        void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            if (mContract != null && mActiveMarket != null)
            {
                // Market mode changed, notify subscribers...
                if (mLastMarketMode == MarketMode.Unknown || mLastMarketMode != poDepth.Mode)
                {
                    // The trade date is derived from the depth time through the contract's
                    // trade-date rules, then passed through PruneDate.
                    DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poDepth.Time));
                    DALLEDEX.T4Chart.ChartData.MarketModeChange mchange = new DALLEDEX.T4Chart.ChartData.MarketModeChange(tradedate, poDepth.Time, poDepth.Mode);
                    mLastMarketMode = poDepth.Mode;
                    if (MarketModeChange != null)
                    {
                        try
                        {
                            MarketModeChangeEventArgs args = new MarketModeChangeEventArgs(mchange);
                            MarketModeChange(this, args);
                        }
                        catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.mMarket_MarketDepthTrade, MarketModeChange event handler raised an unhandled excpetion: {0}", ex); }
                    }
                }
                // convert all the pertinent data for notifications and generalization...
                MarketDetails details = new MarketDetails(poMarket);
                // Notify market details changed...
                OnMarketDetailsUpdate(details);
            }
        }

        void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
        {
            // Trades from a market other than the active one are traced and dropped.
            if (mActiveMarket == null || poMarket != mActiveMarket.Market)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.mMarket_MarketDepthTrade(), Depth trade recieved for market that is not currently subscribed. ActiveMarket: {0}, MarketDepthTrade: {1}", mActiveMarket.Market.MarketID, poMarket.MarketID);
                return;
            }
            // Depth and settlement are read once here, so the mode check at the end uses the same
            // depth the trade was processed with.
            MarketDepth depth = poMarket.GetDepth(); // used to determine market mode
            MarketSettlement settlement = poMarket.GetSettlement();
            // notify subscribers of market trade if we can...
            if (!poTrade.DueToSpread)
            {
                if (poTrade.LastTrade.Volume > 0)
                {
                    DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poTrade.Time));
                    // Bid and Offer map to the matching side; any other value becomes Unknown.
                    TradeSide tradeat = poTrade.AtBidOrOffer == BidOffer.Bid ? TradeSide.Bid : (poTrade.AtBidOrOffer == BidOffer.Offer ? TradeSide.Offer : TradeSide.Unknown);
                    DALLEDEX.T4Chart.ChartData.TickDataPoint tick = new DALLEDEX.T4Chart.ChartData.TickDataPoint(poTrade.Time, poTrade.LastTrade.Price.GetValueOrDefault(), poTrade.LastTrade.Volume, 
                                                                                                    tradeat, tradedate, this, true);
                    if (MarketTrade != null)
                    {
                        try
                        {
                            MarketTradeEventArgs args = new MarketTradeEventArgs(tick);
                            MarketTrade(this, args);
                        }
                        catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.mMarket_MarketDepthTrade, MarketTrade event handler raised an unhandled excpetion: {0}", ex); }
                    }
                }
            }
            // Update the settlement for the market and notify subscribers...
            // NOTE: mMarketDetails is volatile, and the starting reference may be updated 
            DALLEDEX.T4Chart.ChartData.Settlement current;
            // The settlement from the current snapshot is kept, so trade updates do not alter it.
            // Otherwise one is rebuilt from the market's own settlement.
            if (mMarketDetails == null)
            {
                DateTime lasthighlow = settlement.Time;
                DateTime lasttradedate = poMarket.Contract.TradeDate.GetTradeDate(lasthighlow);
                DateTime awareness = lasttradedate;
                // Walks back from the settlement's trade date until the mapped trade date falls
                // before the contract's current trade date. For example, a settlement stamped on
                // today's trade date moves back to the previous trading day, the day it settles.
                while (awareness >= poMarket.Contract.GetTradeDate())
                {
                    lasttradedate = lasttradedate.AddDays(-1);
                    awareness = poMarket.Contract.TradeDate.GetTradeDate(lasttradedate);
                }
                double lastslp = Convert.ToDouble((decimal)settlement.Price.GetValueOrDefault());
                current = new DALLEDEX.T4Chart.ChartData.Settlement(awareness, lasthighlow, lastslp);
            }
            else
                current = mMarketDetails.Settlement;
            MarketDetails details = new MarketDetails(poMarket, current);
            // Notify market details changed...
            OnMarketDetailsUpdate(details);
            // check for market mode change
            if (mLastMarketMode == MarketMode.Unknown || mLastMarketMode != depth.Mode)
            {
                DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(depth.Time));
                DALLEDEX.T4Chart.ChartData.MarketModeChange mchange = new DALLEDEX.T4Chart.ChartData.MarketModeChange(tradedate, depth.Time, depth.Mode);
                mLastMarketMode = depth.Mode;
                if (MarketModeChange != null)
                {
                    try
                    {
                        MarketModeChangeEventArgs args = new MarketModeChangeEventArgs(mchange);
                        MarketModeChange(this, args);
                    }
                    catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.mMarket_MarketDepthTrade, MarketModeChange event handler raised an unhandled excpetion: {0}", ex); }
                }
            }
        }

        void mActiveMarket_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
        {
            // 2/15/2018 : "Settlement" indicator not being properly updated/settled...
            DateTime lasthighlow = poSettlement.Time;
            DateTime lasttradedate = poMarket.Contract.TradeDate.GetTradeDate(lasthighlow);
            DateTime awareness = lasttradedate;
            // The same back-walk as in the trade handler gives the trade date this settlement
            // belongs to.
            while (awareness >= poMarket.Contract.GetTradeDate())
            {
                lasttradedate = lasttradedate.AddDays(-1);
                awareness = poMarket.Contract.TradeDate.GetTradeDate(lasttradedate);
            }
            // A missing settlement price becomes 0.
            double lastslp = Convert.ToDouble((decimal)poSettlement.Price.GetValueOrDefault());
            DALLEDEX.T4Chart.ChartData.Settlement settlement = new DALLEDEX.T4Chart.ChartData.Settlement(awareness, lasthighlow, lastslp);
            // The indicator needs to store the settlement upon receipt of a settlement notification.
            MarketDetails details = new MarketDetails(poMarket, settlement);
            // Notify market details changed...
            OnMarketDetailsUpdate(details);
            // Notify settlement changed...
            if (MarketSettlement != null)
            {
                try
                {
                    MarketSettlementEventArgs args = new MarketSettlementEventArgs(settlement);
                    MarketSettlement(this, args);
                }
                catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.mActiveMarket_MarketSettlement, MarketSettlement event handler raised an unhandled excpetion: {0}", ex); }
            }
            // Open interest is raised only when the settlement notice says it changed, and it
            // keeps the notice's own trade date and time.
            if (poSettlement.OpenInterestChanged)
            {
                DALLEDEX.T4Chart.ChartData.OpenInterest oival = new DALLEDEX.T4Chart.ChartData.OpenInterest(poSettlement.OpenInterestTradeDate, poSettlement.OpenInterestTime, (double)poSettlement.OpenInterest);
                if (MarketOpenInterest != null)
                {
                    try
                    {
                        MarketOpenInterest(this, new MarketOpenInterestEventArgs(oival));
                    }
                    catch (Exception ex) { Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketSettlement, OpenInterest event handler raised an unhandled excpetion: {0}", ex); }
                }
            }
        }

        void mActiveMarket_MarketHighLow(Market poMarket, MarketHighLow poHighLow)
        {
            // High/low updates from a market other than the active one are traced and dropped.
            if (mActiveMarket == null || poMarket != mActiveMarket.Market)
            {
                Tracing.ErrorTrace("ContractExpiryMarket.mActiveMarket_MarketHighLow(), Depth trade recieved for market that is not currently subscribed. ActiveMarket: {0}, MarketDepthTrade: {1}", mActiveMarket.Market.MarketID, poMarket.MarketID);
                return;
            }

            // Update the settlement for the market and notify subscribers...
            // NOTE: mMarketDetails is volatile, and the starting reference may be updated 
            DALLEDEX.T4Chart.ChartData.Settlement current;
            // High/low changes refresh the other details but keep the snapshot's settlement, so
            // they never move the settlement.
            if (mMarketDetails == null)
            {
                MarketSettlement settlement = poMarket.GetSettlement();
                DateTime lasthighlow = settlement.Time;
                DateTime lasttradedate = poMarket.Contract.TradeDate.GetTradeDate(lasthighlow);
                DateTime awareness = lasttradedate;
                while (awareness >= poMarket.Contract.GetTradeDate())
                {
                    lasttradedate = lasttradedate.AddDays(-1);
                    awareness = poMarket.Contract.TradeDate.GetTradeDate(lasttradedate);
                }
                double lastslp = Convert.ToDouble((decimal)settlement.Price.GetValueOrDefault());
                current = new DALLEDEX.T4Chart.ChartData.Settlement(awareness, lasthighlow, lastslp);
            }
            else
                current = mMarketDetails.Settlement;
            MarketDetails details = new MarketDetails(poMarket, current);
            // Notify market details changed...
            OnMarketDetailsUpdate(details);
        }
        #endregion

        #region DALLEDEX.T4Chart.MarketData.IChartDataRequest callback

        void IChartDataRequest_ChartDataComplete(DALLEDEX.APIPlus.IChartDataRequest poRequest)
        {
            // The active market is read once into a local so it cannot change midway. While
            // disposed or not ready, the completion is dropped and its pending entry stays.
            DALLEDEX.APIPlus.Market activemarket = mActiveMarket != null ? mActiveMarket.Market : null;
            if (mContract == null || activemarket == null)
                return;
            ChartDataEventHandler callback = null;
            lock (mPendingChartDataRequests)
            {
                // Removing the entry under the lock means a second completion for the same ID
                // finds nothing, is logged and is ignored, so each callback runs at most once.
                if (mPendingChartDataRequests.ContainsKey(poRequest.RequestID))
                {
                    callback = mPendingChartDataRequests[poRequest.RequestID];
                    mPendingChartDataRequests.Remove(poRequest.RequestID);
                }
                else
                {
                    Tracing.WarnTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Chart data request {0} already processed.", poRequest.RequestID);
                    return;
                }
            }
            if (poRequest.Status == ChartDataRequestStatus.Error)
            {
                Tracing.DataTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Failure Reason: {1}, Process Time: {2:N0}ms",
                                      poRequest.Status, poRequest.StatusMessage, poRequest.TotalProcessTime);
                // Access denial is detected only from the error text containing "No Permission";
                // every other error is a plain failure.
                bool accessdenied = false;
                if (poRequest.StatusMessage.Contains("No Permission"))
                    accessdenied = true;
                // Failures report zero trade days and an empty processed range, but keep the
                // requested range.
                ChartDataEventArgs failref = new ChartDataEventArgs(DataRequestStatus.Failed, poRequest.TotalProcessTime, 0, 
                                                                    new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate), 
                                                                    new DateRange(), accessdenied);
                if (callback != null)
                {
                    try
                    {
                        callback(this, failref);
                    }
                    catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex); }
                }
                return;
            }
            // No processed days or no data counts as success with zero trade days rather than as a
            // failure.
            if (poRequest.TradeDaysProcessed == 0 || poRequest.Data == null)
            {
                Tracing.DataTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Trade Dates Processed: {1}, Process Time: {2:N0}ms",
                                        poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);
                ChartDataEventArgs failref = new ChartDataEventArgs(DataRequestStatus.Sucess, poRequest.TotalProcessTime, 0, 
                                                                    new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate), 
                                                                    new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate), false);
                if (callback != null)
                {
                    try
                    {
                        callback(this, failref);
                    }
                    catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex); }
                }
                return;
            }
            Tracing.DataTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Trade Dates Processed: {1}, Process Time: {2:N0}ms",
                                        poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);
            int tradedays = poRequest.TradeDaysProcessed;
            DateRange rangerequested = new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate);
            DateRange rangeprocessed = new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate);
            // The event arguments take the request's own trade-day count and ranges; the loop
            // below fills their collections.
            ChartDataEventArgs eventargs = new ChartDataEventArgs(DataRequestStatus.Sucess, poRequest.TotalProcessTime, tradedays, rangerequested, rangeprocessed, false);
            try
            {
                tradedays = 0;
                rangeprocessed = DateRange.Empty;
                MarketChartData data = poRequest.Data;
                // Each record is dispatched on its change type; Lib records count trade days and
                // widen the processed range rather than adding chart data.
                while (data.Read())
                {
                    if (data.Change == ChartDataChange.Lib)
                    {
                        tradedays++;
                        rangeprocessed = rangeprocessed.Expanded(data.TradeDate);
                        continue;
                    }
                    if (data.Change == ChartDataChange.Bar)
                    {
                        Market market = poRequest.GetMarket(data.MarketID);
                        // A market the request cannot resolve is replaced by a dummy market named
                        // after the contract, so the bar still carries an owner.
                        IMarket marketchart = (market == null ? DALLEDEX.T4Chart.MarketData.Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(market));
                        // NOTE: Bars have already been converted to appropriate ticksize price...
                        Double open = Convert.ToDouble((decimal)Price.FromCash(mActiveMarket, data.OpenPrice.ToCash(market)));
                        // Each price goes through its own market's cash value into the active
                        // market's price, so bars from older expiries with other tick sizes appear
                        // in the active market's units.
                        Double high = Convert.ToDouble((decimal)Price.FromCash(mActiveMarket, data.HighPrice.ToCash(market)));
                        Double low = Convert.ToDouble((decimal)Price.FromCash(mActiveMarket, data.LowPrice.ToCash(market)));
                        Double close = Convert.ToDouble((decimal)Price.FromCash(mActiveMarket, data.ClosePrice.ToCash(market)));

                        IBarDataPoint bar = BarDataPoint.CreateBar(data.BarStartTime, data.BarCloseTime, open, high, low, close, data.BarVolume, data.BarBidVolume,
                                                                   data.BarOfferVolume, data.BarTradeCount, data.BarTradesAtBid, data.BarTradesAtOffer, data.TradeDate, marketchart, false);
                        eventargs.Bars.Add(bar);
                        continue;
                    }
                    if (data.Change == ChartDataChange.Trade)
                    {
                        // As in live trading, spread trades and zero-volume trades are dropped.
                        if (!data.DueToSpread && data.TradeVolume > 0)
                        {
                            Market market = poRequest.GetMarket(data.MarketID);
                            IMarket marketchart = (market == null ? DALLEDEX.T4Chart.MarketData.Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(market));
                            Price pval = Price.FromCash(mActiveMarket, data.TradePrice.ToCash(market));

                            TickDataPoint tick = new TickDataPoint(data.Time, pval, data.TradeVolume, data.AtBidOrOffer, data.TradeDate, marketchart, false);
                            eventargs.Trades.Add(tick);
                        }
                        continue;
                    }
                    if (data.Change == ChartDataChange.TPO)
                    {
                        Market market = poRequest.GetMarket(data.MarketID);
                        IMarket marketchart = (market == null ? DALLEDEX.T4Chart.MarketData.Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(market));
                        Price pval = Price.FromCash(mActiveMarket, data.TPOPrice.ToCash(market));

                        TPO tpo = new TPO(data.TradeDate, data.TPOStartTime, pval, data.TPOVolume, data.TPOVolumeAtBid, data.TPOVolumeAtOffer, data.TPOIsOpening, data.TPOIsClosing);
                        eventargs.TPOs.Add(tpo);
                        continue;
                    }
                    if (data.Change == ChartDataChange.Mode)
                    {
                        // Mode changes are stamped with the active market's trade date for the
                        // record's time.
                        DateTime tradedate = DateRange.PruneDate(activemarket.Contract.TradeDate.GetTradeDate(data.Time));
                        DALLEDEX.T4Chart.ChartData.MarketModeChange mchange = new DALLEDEX.T4Chart.ChartData.MarketModeChange(tradedate, data.Time, data.Mode);
                        eventargs.Modes.Add(mchange);
                        continue;
                    }
                    if (data.Change == ChartDataChange.Settlement)
                    {
                        DateTime lasthighlow = data.Time;
                        DateTime lasttradedate = activemarket.Contract.TradeDate.GetTradeDate(data.Time);
                        DateTime awareness = lasttradedate;
                        // Bounded by the record's own trade date rather than the current one, so a
                        // historical settlement is assigned to the trading day before the record's
                        // trade date.
                        while (awareness >= data.TradeDate)
                        {
                            lasttradedate = lasttradedate.AddDays(-1);
                            awareness = activemarket.Contract.TradeDate.GetTradeDate(lasttradedate);
                        }
                        Market market = poRequest.GetMarket(data.MarketID);
                        IMarket marketchart = (market == null ? DALLEDEX.T4Chart.MarketData.Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(market));
                        // The settlement price is re-expressed in the active market's units
                        // through its cash value, like the bar and trade prices.
                        double lastslp = Convert.ToDouble((decimal)Price.FromCash(mActiveMarket, data.SettlementPrice.ToCash(market)));

                        DALLEDEX.T4Chart.ChartData.Settlement settlement = new DALLEDEX.T4Chart.ChartData.Settlement(awareness, lasthighlow, lastslp);
                        eventargs.Settlements.Add(settlement);
                        continue;
                    }
                    if (data.Change == ChartDataChange.OpenInterest)
                    {
                        DALLEDEX.T4Chart.ChartData.OpenInterest mvalue = new DALLEDEX.T4Chart.ChartData.OpenInterest(data.TradeDate, data.Time, (double)data.OpenInterest);
                        eventargs.OpenInterestValues.Add(mvalue);
                        continue;
                    }
                }
            }
            catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Error processing data: {0}", ex); }
            // An exception while reading is traced, and the callback still gets whatever was
            // collected before it.
            if (callback != null)
            {
                try
                {
                    callback(this, eventargs);
                }
                catch (Exception ex) { Tracing.ErrorTrace("ContractExpiryMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex); }
            }
        }

        #endregion

        #region public overrides
        public override string ToString()
        {
            // Reuses Description, so a disposed object renders as an empty string.
            return this.Description;
        }
        #endregion

        #region Market code support

        /// <summary>
        /// These market code properties feed Price conversions through IMarketConversion. Each
        /// reads the active market once into a local and falls back to a fixed default before
        /// initialization; here the default is 1 decimal.
        /// </summary>
        public int Decimals
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.Decimals;
                Tracing.Trace("ContractExpiryMarket.get_Decimals(), Market is not yet initialized.");
                return 1;
            }
        }

        public string PriceCode
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.PriceCode;
                Tracing.Trace("ContractExpiryMarket.get_PriceCode(), Market is not yet initialized.");
                // An empty price code is the fallback display format code.
                return "";
            }
        }

        public Price MinPriceIncrement
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.MinPriceIncrement;
                Tracing.Trace("ContractExpiryMarket.get_MinPriceIncrement(), Market is not yet initialized.");
                // A unit increment keeps rounding well defined before an active market exists.
                return new Price(1M);
            }
        }

        public VPT VPT
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.VPT;
                Tracing.Trace("ContractExpiryMarket.get_VPT(), Market is not yet initialized.");
                // Callers must allow for a null VPT before the market is ready.
                return null;
            }
        }

        public Price? MinCabPrice
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.MinCabPrice;
                Tracing.Trace("ContractExpiryMarket.get_MinCabPrice(), Market is not yet initialized.");
                return null;
            }
        }

        public int RealDecimals
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.RealDecimals;
                Tracing.Trace("ContractExpiryMarket.get_RealDecimals(), Market is not yet initialized.");
                return 0;
            }
        }

        public int ClearingDecimals
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.ClearingDecimals;
                Tracing.Trace("ContractExpiryMarket.get_ClearingDecimals(), Market is not yet initialized.");
                return 0;
            }
        }

        public decimal PointValue
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.PointValue;
                Tracing.Trace("ContractExpiryMarket.get_PointValue(), Market is not yet initialized.");
                // A point value of 1 makes a cash value equal to its price in the fallback case.
                return 1.0M;
            }
        }

        public int YieldYears
        {
            // The yield properties all fall back to zero, so yield-based conversions have no
            // meaningful input until an active market exists.
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldYears;
                Tracing.Trace("ContractExpiryMarket.get_YieldYears(), Market is not yet initialized.");
                return 0;
            }
        }

        public double YieldParValue
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldParValue;
                Tracing.Trace("ContractExpiryMarket.get_YieldParValue(), Market is not yet initialized.");
                return 0.0;
            }
        }

        public double YieldRate
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldRate;
                Tracing.Trace("ContractExpiryMarket.get_YieldRate(), Market is not yet initialized.");
                return 0.0;
            }
        }

        public int YieldValueDenominator
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldValueDenominator;
                Tracing.Trace("ContractExpiryMarket.get_YieldValueDenominator(), Market is not yet initialized.");
                return 0;
            }
        }

        public double YieldRedemption
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldRedemption;
                Tracing.Trace("ContractExpiryMarket.get_YieldRedemption(), Market is not yet initialized.");
                return 0.0;
            }
        }

        public double YieldPaymentsPerYear
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldPaymentsPerYear;
                Tracing.Trace("ContractExpiryMarket.get_YieldPaymentsPerYear(), Market is not yet initialized.");
                return 0.0;
            }
        }

        public int YieldBasis
        {
            get
            {
                DALLEDEX.APIPlus.Market market = mActiveMarket != null ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldBasis;
                Tracing.Trace("ContractExpiryMarket.get_YieldBasis(), Market is not yet initialized.");
                return 0;
            }
        }

        #endregion

        /// <summary>
        /// Orders integer expiry keys for the bucket dictionary. The default ascending order makes
        /// BuildContinuationSchema walk buckets from earliest to latest expiry.
        /// </summary>
        internal sealed class ExpiryMonthSorter : IComparer<int>
        {
            SortDirection               mSortDirection = SortDirection.Ascending;

            public ExpiryMonthSorter()
            {
            }

            public ExpiryMonthSorter(SortDirection sortdir)
            {
                mSortDirection = sortdir;
            }

            public int Compare(int x, int y)
            {
                // Int32.CompareTo returns only -1, 0 or 1, so negating it for descending order
                // cannot overflow.
                return mSortDirection == SortDirection.Descending ? -1*x.CompareTo(y) : x.CompareTo(y);
            }
        }
    }
}
