/*
 * Wraps one Contract as a chart market. Initialize asks the contract for the active market on the
 * current trade date. If that request fails or returns no market, it steps back to earlier trade
 * dates. Once a market arrives, it is wrapped in a SingleMarket, a MarketDetails snapshot is taken
 * and MarketReady is raised. SubscribeToMarketData attaches handlers to that market's details,
 * depth, trade, settlement and high/low events and turns them into snapshots, mode changes,
 * trades, settlements and open-interest values republished through this object's events; a
 * subscribe call made before the market exists is remembered and carried out when it arrives.
 * Historic requests from BeginRequestChartData keep their callbacks in a locked table keyed by
 * request ID, and on completion the returned records are converted into bars, trades, TPOs, modes,
 * settlements and open interest. The price-conversion members delegate to the active market and
 * return fixed defaults until it exists.
 */
using System;
using System.Collections;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using Dummy = DALLEDEX.T4Chart.MarketData.Dummy;
using DALLEDEX.T4Controls.Chart.Markets.Util;

namespace DALLEDEX.T4Controls.Chart.Markets
{
    /// <summary>
    /// Represents the data for a contract.
    /// </summary>
	public class ContractVolMarket : IMarket, IDisposable, Price.IMarketConversion, IAPIMarket
    {
		//-----------------------------------

		#region Construction

		/// <summary>
		/// Contructor.
		/// </summary>
        /// <param name="contract">Contract that represents this market.</param>
        public ContractVolMarket(Contract contract)
		{
			// The contract is required here: its ContractID is read at once, so a null contract
			// throws. The ID is cached in mMarketId so MarketID keeps answering after Dispose
			// clears mContract.
			mContract = contract;
			mMarketId = mContract.ContractID;
		}

		#endregion

		//-----------------------------------

		#region IDisposable Members

		/// <summary>
		/// A basic implementation to clean up resources.
		/// </summary>
        public void Dispose()
        {
            // Repeated Dispose calls return here, so the teardown below runs at most once.
            if (mDisposed)
                return;

            // The flag is set before teardown, so SubscribeToMarketData, the subscription check
            // handler and a late active-market completion all see the object as disposed and do
            // nothing.
            mDisposed = true;
            if (mContract != null)
            {
                // This must run while mActiveMarket is still set, because UnsubscribeMarketData
                // detaches the handlers from mActiveMarket.Market. If the field were cleared
                // first, the handlers would stay attached.
                UnsubscribeMarketData();
                mContract = null;

                // The active market is disposed only when a contract was present; an instance
                // whose contract was already null skips this block entirely.
                if (mActiveMarket != null)
                {
                    mActiveMarket.Dispose();
                }
                mActiveMarket = null;
            }
        }

        #endregion

        //-----------------------------------

        #region Public Properties

        /// <summary>
        /// Gets the contract that represents this market.
        /// </summary>
        public Contract Contract
		{
			get { return mContract; }
		}

        /// <summary>
        /// Gets the T4 market that represents this market.
        /// </summary>
		public Market Market
		{
            // Null until the active-market request has completed successfully, and again after
            // Dispose.
            get { return (mActiveMarket != null) ? mActiveMarket.Market : null; }
		}

        /// <summary>
        /// Returns the wrapped contract itself, so it becomes null after Dispose.
        /// </summary>
        public object HostObject
        {
            get { return mContract; }
        }

        /// <summary>
        /// Gets the unique identifier (contractid) for this market.
        /// </summary>
        public string MarketID
		{
			// Served from the value cached in the constructor, so it never needs the contract and
			// never turns null after Dispose.
			get { return mMarketId; }
		}

        /// <summary>
        /// Delegates to the active market. Before initialization or after Dispose it logs an error
        /// and returns -1, so callers must treat -1 as "unknown".
        /// </summary>
        public int ExpiryDate
        {
            get 
            {
                if (mActiveMarket != null)
                    return mActiveMarket.ExpiryDate;
                
                // The disposed flag is logged so a read after Dispose can be told apart from a
                // read made before the active market arrived.
                Tracing.ErrorTrace("ContractVolMarket.get_ExpiryDate(), No active market. Disposed: {0}", mDisposed);
                return -1;
            }
        }

        /// <summary>
        /// Gets the description for this market (market.displaydescription). DO NOT USE: This will be removed.
        /// </summary>
        public string Description
        {
			get
			{
                // The field is copied to a local so a Dispose on another thread that nulls
                // mContract between the check and the call cannot cause a null dereference.
                Contract contract = mContract;
                if (contract != null)
                    return contract.Display.Description(true);

                Tracing.ErrorTrace("ContractVolMarket.Decription_get(), Contract not set. Disposed: {0}", mDisposed);
                // Returns an empty string when there is no contract; ToString also returns this
                // value.
                return String.Empty;
			}
        }

        /// <summary>
        /// Gets the contract description.
        /// </summary>
        public string ContractDescription
        {
			get
			{
                Contract contract = mContract;
                // Produces the display description followed by the contract ID in parentheses, for
                // example "Name (ID)" with both parts taken from the contract.
                if (contract != null)
                    return String.Format("{0} ({1})", contract.Display.Description(true), contract.ContractID);

                Tracing.ErrorTrace("ContractExpiryMarket.get_Decription(), Contract not set. Disposed: {0}", mDisposed);
                // The "<?>" placeholder is returned instead of an empty string so a missing
                // contract stays visible in lists.
                return "<?>";
			}
		}

        /// <summary>
        /// Gets the expiry description.
        /// </summary>
        public string ExpiryDescription
        {
            get 
            {
                // Once the active market exists, its expiry description is returned with a leading
                // asterisk. Until then the fixed text "Volume" is returned.
                if (mActiveMarket != null)
                    return "*" + mActiveMarket.ExpiryDescription;
    
                return "Volume";
            }
        }

        /// <summary>
        /// Gets and sets wether or not the market has been permissioned.
        /// </summary>
        public bool IsPermissioned
        {
            get { return mIsPermissioned; }
            set 
            {
                // Revoking permission unsubscribes at once if currently subscribed. Granting it
                // again does not resubscribe; SubscribeToMarketData has to be called again.
                mIsPermissioned = value;
                if (!mIsPermissioned && mIsSubscribed)
                    UnsubscribeMarketData();
            }
        }

        /// <summary>
        /// Gets the mode of the market.
        /// </summary>
        public MarketMode MarketMode
		{
            // This and the following detail properties read the current snapshot in
            // mMarketDetails. It starts as MarketDetails.Empty, is replaced by the active market's
            // details on initialization, and after that is replaced by each changed update.
            get { return mMarketDetails.MarketMode; }
        }

        /// <summary>
        /// Gets the net change for the market.
        /// </summary>
        public double? NetChange
        {
            get { return mMarketDetails.NetChange; }
        }

        /// <summary>
        /// Gets the net change percent.
        /// </summary>
        public double? NetChangePercent
        {
            get { return mMarketDetails.NetChangePercent; }
        }

        /// <summary>
        /// Gets the total traded volume.
        /// </summary>
        public int TotalTradedVolume
        {
            get { return mMarketDetails.TotalTradedVolume; }
        }

        /// <summary>
        /// Gets the last trade price.
        /// </summary>
        public double? LastTradePrice
        {
            get { return mMarketDetails.LastTradePrice; }
        }

        /// <summary>
        /// Read from the same snapshot, so it changes only when OnMarketDetailsUpdate accepts a new
        /// one.
        /// </summary>
        public double? HighPrice
        {
            get { return mMarketDetails.HighPrice; }
        }

        public double? LowPrice
        {
            get { return mMarketDetails.LowPrice; }
        }

		#endregion

        //-----------------------------------

        #region Public Methods

        public string PriceToDisplay(double price)
        {
            // With an active market, the price is rounded to this market's nearest valid price and
            // formatted by Price.ToDisplay. Before initialization the raw double's ToString is
            // returned unrounded.
            if (mActiveMarket != null) 
                return Price.ToDisplay(this, new Price((decimal)price).RoundToNearest(this));
            
            Tracing.Trace("ContractVolMarket.TicksToDisplay(), [{0}], Market is not yet initialized.", this.MarketID);
            return price.ToString();
        }

        public double DisplayToPrice(string display)
        {
            // If the text cannot be parsed into a price, GetValueOrDefault yields 0. The fallback
            // below uses Double.TryParse with the current culture and also returns 0 for
            // unparseable text.
            if (mActiveMarket != null)
                return Convert.ToDouble(Price.FromDisplay(this, display).GetValueOrDefault());

            Tracing.Trace("ContractVolMarket.DisplayToTicks(), [{0}], Market is not yet initialized.", MarketID);
            double d = 0;
            if (Double.TryParse(display, out d))
                return d;
            return 0;
        }

        public double CashToPrice(double cashvalue)
        {
            // Before initialization the value passes through unchanged, so cash and price are
            // treated as equal until the market's conversion rules are known.
            if (mActiveMarket != null)
                return Convert.ToDouble(Price.FromCash(this, (decimal)cashvalue));

            Tracing.Trace("ContractVolMarket.CashToTicks(), [{0}], Market is not yet initialized.", this.MarketID);
            return cashvalue;
        }

        public double PriceToCash(double price)
        {
            // Mirrors CashToPrice: with no active market the price is returned unchanged as the
            // cash value.
            if (mActiveMarket != null)
                return (double)new Price((decimal)price).ToCash(this);

            Tracing.Trace("ContractVolMarket.TicksToCash(), [{0}], Market is not yet initialized.", this.MarketID);
            return price;
        }

		/// <summary>
		/// Wraps the value in a MarketPrice bound to this market, so later conversions use this
		/// market's conversion members.
		/// </summary>
		public IMarketPrice PriceFromPrice(double price)
		{
			return new MarketPrice(this, price);
		}

        /// <summary>
        /// The display text is handed to MarketPrice with this market, which does the parsing
        /// through the conversion members above.
        /// </summary>
        public IMarketPrice PriceFromDisplay(string display)
        {
            return new MarketPrice(this, display);
        }

        /// <summary>
        /// The count of increments is passed to MarketPrice; its meaning depends on
        /// MinPriceIncrement, which is 1 before initialization.
        /// </summary>
        public IMarketPrice PriceFromIncrements(int n)
        {
            return new MarketPrice(this, n);
        }

        public DateTime RemoteTime()
        {
            // Uses the contract host's remote clock while a contract is held. After Dispose it
            // falls back to the local high-resolution clock.
            if (mContract != null)
                return mContract.Host.RemoteTime();
            return HighResolutionDateTime.Now;
        }

        public DateTime GetCurrentTradeDate()
        {
            // Reads mContract without a null check, so this must only be called before Dispose.
            return mContract.GetTradeDate();
        }

        public DateTime GetTradeDate(DateTime date)
        {
            // Also needs a live contract. It maps any date or time to its trade date through the
            // contract's trade-date rules.
            return mContract.TradeDate.GetTradeDate(date);
        }

        public void SubscribeToMarketData()
        {
            // The guards run in order: disposed, then permission, then initialization. Only the
            // initialization case records a deferred subscription; the other two just log and
            // return.
            if (mDisposed)
            {
                Tracing.ErrorTrace("ContractVolMarket.SubscribeToMarketData(), [{0}], Market has been disposed.", MarketID);
                return;
            }

            if (!mIsPermissioned)
            {
                Tracing.ErrorTrace("ContractVolMarket.SubscribeToMarketData(), [{0}], Market is not permissioned.", MarketID);
                return;
            }

            // mIsSubscribed prevents a second call from attaching the handlers twice. Without it,
            // every event would be delivered twice.
            if (mActiveMarket != null)
            {
                if (!mIsSubscribed)
                {
                    mActiveMarket.Market.MarketDetails += mActiveMarket_MarketDetails;
                    // The subscription check handler lets this object keep its own depth
                    // requirement whenever the API re-evaluates subscriptions for the market.
                    mActiveMarket.Market.MarketCheckSubscription += mMarket_MarketCheckSubscription;
                    mActiveMarket.Market.MarketDepthUpdate += mMarket_MarketDepthUpdate;
                    mActiveMarket.Market.MarketDepthTrade += mMarket_MarketDepthTrade;
                    mActiveMarket.Market.MarketSettlement += mActiveMarket_MarketSettlement;
                    mActiveMarket.Market.MarketHighLow += mActiveMarket_MarketHighLow;
                    // The flag is set before DepthSubscribe, so a check-subscription callback
                    // raised during that call already sees this object as subscribed.
                    mIsSubscribed = true;

                    // Requests level-1 depth using the buffer mode held in mDepthBuffer, which is
                    // Smart unless changed elsewhere.
                    mActiveMarket.Market.DepthSubscribe(mDepthBuffer, DepthLevels.Level1);

                    Tracing.DataTrace("ContractVolMarket.SubscribeToMarketData(), [{0}], Subscribed", MarketID);
                }
            }
            else
            {
                Tracing.ErrorTrace("ContractVolMarket.SubscribeToMarketData(), [{0}], Market is not yet initialized.", MarketID);
                // ActiveMarketRequest_ChartDataComplete checks this flag and subscribes as soon as
                // the active market is set.
                mNeedsToSubscribe = true;
            }
        }

        public void UnsubscribeMarketData()
        {
            if (mActiveMarket != null)
            {
                // Each handler is removed only if it was attached, and in the same set, so the
                // event wiring stays symmetric with SubscribeToMarketData.
                if (mIsSubscribed)
                {
                    mActiveMarket.Market.MarketDetails -= mActiveMarket_MarketDetails;
                    mActiveMarket.Market.MarketCheckSubscription -= mMarket_MarketCheckSubscription;
                    mActiveMarket.Market.MarketDepthUpdate -= mMarket_MarketDepthUpdate;
                    mActiveMarket.Market.MarketDepthTrade -= mMarket_MarketDepthTrade;
                    mActiveMarket.Market.MarketSettlement -= mActiveMarket_MarketSettlement;
                    mActiveMarket.Market.MarketHighLow -= mActiveMarket_MarketHighLow;
                    mIsSubscribed = false;

                    // Replaces this object's depth request with the unsubscribed buffer at level
                    // 1.
                    mActiveMarket.Market.DepthSubscribe(DepthBuffer.Unsubscribed, DepthLevels.Level1);

                    Tracing.DataTrace("ContractVolMarket.UnsubscribeMarketData(), [{0}], Unsubscribed", MarketID);
                }
            }
            else
            {
                Tracing.DataTrace("ContractVolMarket.UnsubscribeMarketData(), [{0}], Market is not initialized.", this.MarketID);
            }
            // Cleared on every path, so a subscription deferred before initialization is cancelled
            // and will not happen when the active market arrives.
            mNeedsToSubscribe = false;
        }

        public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
        {
            // Local copy for the same reason as in Description: a concurrent Dispose cannot null
            // the reference mid-call.
            Contract contract = mContract;
            if (contract != null)
            {
                // Holding mReqLock across the request and the Add means a completion arriving on
                // another thread waits in IChartDataRequest_ChartDataComplete until the callback
                // is registered.
                lock (mReqLock)
                {
                    // The session start and end come from SessionTimeRange.Empty, converted
                    // against the current time. Completion always goes to
                    // IChartDataRequest_ChartDataComplete, which then finds the caller's callback
                    // by request ID.
                    IChartDataRequest req = contract.BeginRequestChartData(startdate, enddate, SessionTimeRange.Empty.StartTime.ToDateTime(HighResolutionDateTime.Now), SessionTimeRange.Empty.EndTime.ToDateTime(HighResolutionDateTime.Now), datatype, requestingapp, IChartDataRequest_ChartDataComplete);
                    // Hashtable.Add throws if the same request ID is already pending, so each
                    // request ID may be registered only once.
                    mPendingChartDataRequests.Add(req.RequestID, callback);
                    return req.RequestID;
                }
            }
            else
            {
                Tracing.WarnTrace("ContractVolMarket.BeginRequestChartData(), [{0}], Market has already been disposed.", this.MarketID);
                // An empty ID is returned when the contract is gone; no callback will ever be
                // invoked for it.
                return String.Empty;
            }
        }

        #endregion

        //-----------------------------------

        #region IMarket Interface

        public event EventHandler MarketDetailsUpdate;

        public event MarketModeChangeEventHandler MarketModeChange;

        public event MarketTradeEventHandler MarketTrade;

        public event MarketSettlementEventHandler MarketSettlement;

        public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;

        /// <summary>
        /// Has three outcomes. The first call starts the active-market request. A repeat call while
        /// that request is pending does nothing. A call after the market is ready raises
        /// MarketReady again for the new caller.
        /// </summary>
        public void Initialize()
        {
            if (mActiveMarket == null)
            {
                // A non-MinValue trade date means a request is already in flight or has given up,
                // so no duplicate request is started.
                if (mCurrentTradeDate != DateTime.MinValue)
                    return;

                // The date stored here is the anchor for the 15-day give-up check in
                // ActiveMarketRequest_ChartDataComplete.
                mCurrentTradeDate = mContract.GetTradeDate();
                mContract.BeginRequestActiveMarket(mCurrentTradeDate, ActiveMarketRequest_ChartDataComplete);
            }
            else
            {
                try 
                {
                    // Handler exceptions are logged here and not rethrown, so a faulty listener
                    // cannot break Initialize.
                    if (MarketReady != null)
                        MarketReady(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ContractVolMarket.Initialize(), [{0}], MarketReady event handler raised and unhandled exception: {1}", MarketID, ex);
                }
            }
        }

        #endregion

        /*-----------------------------------*/

        #region IMarketLoader Interface

        public bool IsReady
        {
            // True only once an active market has been resolved. MarketReady can also fire after a
            // failed search, so listeners should check this.
            get { return (mActiveMarket != null); }
        }

        public event EventHandler MarketReady;

        #endregion        
		            
		//-----------------------------------
        
        #region Private Methods

        void OnMarketDetailsUpdate(MarketDetails newdetails)
        {
            // Only the fields listed are compared. A snapshot that differs only in other fields,
            // for example LastTradePrice, is discarded and raises no event.
            try
            {
                if (mMarketDetails.MarketState != newdetails.MarketState
                    || mMarketDetails.NetChange != newdetails.NetChange
                    || mMarketDetails.NetChangePercent != newdetails.NetChangePercent
                    || mMarketDetails.TotalTradedVolume != newdetails.TotalTradedVolume
                    || mMarketDetails.HighPrice != newdetails.HighPrice
                    || mMarketDetails.LowPrice != newdetails.LowPrice
                    || mMarketDetails.Settlement.TradeDate != newdetails.Settlement.TradeDate
                    || mMarketDetails.Settlement.Time != newdetails.Settlement.Time
                    || mMarketDetails.Settlement.Price != newdetails.Settlement.Price)
                {
                    // The snapshot is replaced before the event is raised, so handlers reading the
                    // properties see the new values.
                    mMarketDetails = newdetails;
                    
                    try
                    {
                        if (MarketDetailsUpdate != null)
                            MarketDetailsUpdate(this, EventArgs.Empty);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.OnMarketDetailsUpdate(), MarketDetailsUpdate event handler raised and unhandled exception: {0}", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                // The outer catch logs any exception thrown while comparing or storing the
                // snapshot, so event delivery from the API is not interrupted.
                Tracing.ErrorTrace("ContractVolMarket.OnMarketDetailsUpdate(), Error: {0}", ex);
            }
        }

        void mActiveMarket_MarketDetails(Market poMarket)
        {
            // The reference check ignores detail events from any Market instance other than the
            // current active one.
            if (mActiveMarket != null && object.ReferenceEquals(poMarket, mActiveMarket.Market)) // Must check for null, because we could get called late
                OnMarketDetailsUpdate(new MarketDetails(mActiveMarket.Market));
        }

        void mMarket_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
        {
            // After Dispose, or while not subscribed, the by-ref values are left as the API passed
            // them, so this object no longer raises the requested depth.
            if (!mDisposed)
            {
                if (mIsSubscribed && object.ReferenceEquals(mActiveMarket.Market, poMarket))
                {
                    // DepthSubscribeAtLeast merges this object's needs into the caller's values,
                    // so the subscription keeps at least this buffer mode and level-1 depth.
                    penDepthBuffer = poMarket.DepthSubscribeAtLeast(mDepthBuffer, penDepthBuffer);
                    penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels);
                }
            }
        }

        void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            if (mContract != null && mActiveMarket != null)
            {
                // Because mLastMarketMode starts as Unknown, the first depth update always raises
                // a mode change. After that, for example Open followed by Open raises nothing,
                // while Open followed by a different mode raises once.
                if (mLastMarketMode == MarketMode.Unknown || mLastMarketMode != poDepth.Mode)
                {
                    // The depth timestamp is mapped to its trade date by the contract's rules and
                    // then pruned with DateRange.PruneDate before being attached to the change.
                    DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poDepth.Time));
                    MarketModeChange change = new MarketModeChange(tradedate, poDepth.Time, poDepth.Mode);
                    // The last mode is recorded before handlers run, so a throwing handler does
                    // not cause the same change to be raised again.
                    mLastMarketMode = poDepth.Mode;

                    if (MarketModeChange != null)
                    {
                        try
                        {
                            MarketModeChangeEventArgs args = new MarketModeChangeEventArgs(change);
                            MarketModeChange(this, args);
                        }
                        catch (Exception ex)
                        {
                            Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketDepthUpdate(), [{0}], MarketModeChange event handler raised an unhandled excpetion: {1}", MarketID, ex);
                        }
                    }
                }

                // Every depth update also rebuilds the details from the market.
                // OnMarketDetailsUpdate drops it unless one of its compared fields changed.
                MarketDetails newdetails = new MarketDetails(poMarket);
                OnMarketDetailsUpdate(newdetails);
            }
        }

        void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
        {
            // Trades from any market other than the active one are logged and ignored.
            if (mActiveMarket == null || !object.ReferenceEquals(poMarket, mActiveMarket.Market))
            {
                // The message reports both market IDs so a trade from a stale or foreign market
                // can be traced.
                Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketDepthTrade(), [{0}], Depth trade recieved for market that is not currently subscribed. ActiveMarket: {1}, MarketDepthTrade: {2}", this.MarketID, (mActiveMarket != null) ? mActiveMarket.MarketID : null, poMarket.MarketID);
                return;
            }

            //Get our market depth
            MarketDepth depth = poMarket.GetDepth();

            //Get our market details for the settlement
            MarketSettlement apisettlement = poMarket.GetSettlement();

            // Trades caused by spreads are not reported as trades, and neither are zero-volume
            // trades. The settlement, details and mode steps below still run for them.
            if (!poTrade.DueToSpread)
            {
                //Make sure a trade occured (size > 0)
                if (poTrade.LastTrade.Volume > 0)
                {
                    //Setup some values
                    DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poTrade.Time));
                    // A trade at the bid is reported as a Buy and one at the offer as a Sell;
                    // anything else stays None. A missing trade price becomes 0 through
                    // GetValueOrDefault, and the trade is bound to the active market.
                    TradeSide side = TradeSide.None;
                    if (poTrade.AtBidOrOffer == BidOffer.Bid)
                        side = TradeSide.Buy;
                    else if (poTrade.AtBidOrOffer == BidOffer.Offer)
                        side = TradeSide.Sell;

                    //create the actual trade
                    TickDataPoint trade = new TickDataPoint(poTrade.Time, poTrade.LastTrade.Price.GetValueOrDefault(), poTrade.LastTrade.Volume, side, tradedate, mActiveMarket, true);

                    //raise the event
                    if (MarketTrade != null)
                    {
                        // Listener exceptions are logged and swallowed, so the settlement, details
                        // and mode steps below still run.
                        try
                        {
                            MarketTradeEventArgs args = new MarketTradeEventArgs(trade);
                            MarketTrade(this, args);
                        }
                        catch (Exception ex)
                        {
                            Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketDepthTrade(), [{0}], MarketTrade event handler raised an unhandled excpetion: {1}", MarketID, ex);
                        }
                    }
                }
            }

            //create the settlement price
            Settlement settlement = null;
            // Without a held snapshot, the settlement is built from the API's settlement.
            // Otherwise the held snapshot's settlement is reused, so the trade path never changes
            // the settlement date.
            if (mMarketDetails == null)
            {
                DateTime pruned = apisettlement.Time;

                // Starts from the trade date that the settlement timestamp maps to.
                DateTime tradedate = poMarket.Contract.TradeDate.GetTradeDate(pruned);
                DateTime date = tradedate;
                DateTime currenttradedate = poMarket.Contract.GetTradeDate();

                // Steps back a day at a time until the mapped date falls before the current trade
                // date. For example, if the current trade date is Tuesday, the settlement maps to
                // Tuesday, and GetTradeDate maps Monday to Monday, one pass yields Monday. If the
                // settlement already maps before Tuesday, the loop does not run.
                while (date >= currenttradedate)
                {
                    tradedate = tradedate.AddDays(-1);
                    date = poMarket.Contract.TradeDate.GetTradeDate(tradedate);
                }

                // The settlement keeps the original timestamp but takes the adjusted trade date. A
                // missing API price becomes 0.
                settlement = new Settlement(date, pruned, Convert.ToDouble(apisettlement.Price.GetValueOrDefault()));
            }
            else
            {
                settlement = mMarketDetails.Settlement;
            }

            //create the market details
            MarketDetails details = new MarketDetails(poMarket, settlement);

            //have details event fire to update bid & ask prices like dom
            OnMarketDetailsUpdate(details);

            //check for a new market mode
            if (mLastMarketMode == MarketMode.Unknown || mLastMarketMode != depth.Mode)
            {
                // The mode check here uses the depth fetched at the start of this handler, not the
                // trade. It shares mLastMarketMode with the depth update handler, so each mode
                // change is raised once, by whichever handler sees it first.
                DateTime tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(depth.Time));
                MarketModeChange change = new MarketModeChange(tradedate, depth.Time, depth.Mode);
                mLastMarketMode = depth.Mode;

                if (MarketModeChange != null)
                {
                    try
                    {
                        MarketModeChangeEventArgs args = new MarketModeChangeEventArgs(change);
                        MarketModeChange(this, args);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketDepthTrade(), [{0}], MarketModeChange event handler raised an unhandled excpetion: {1}", MarketID, ex);
                    }
                }
            }
        }

        /// <summary>
        /// Builds a settlement from the event, publishes it through the details snapshot and the
        /// MarketSettlement event, and then publishes open interest if the API flags it as changed.
        /// </summary>
        void mActiveMarket_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
        {
            DateTime pruned = poSettlement.Time;

            // Uses the same walk-back as the trade handler, but here the settlement is always
            // derived from the event rather than taken from the held snapshot.
            DateTime tradedate = poMarket.Contract.TradeDate.GetTradeDate(pruned);
            DateTime date = tradedate;
            DateTime currenttradedate = poMarket.Contract.GetTradeDate();

            while (date >= currenttradedate)
            {
                tradedate = tradedate.AddDays(-1);
                date = poMarket.Contract.TradeDate.GetTradeDate(tradedate);
            }

            // A missing settlement price becomes 0.
            Settlement settlement = new Settlement(date, pruned, Convert.ToDouble(poSettlement.Price.GetValueOrDefault()));
            MarketDetails details = new MarketDetails(poMarket, settlement);
            // The details are updated first, so MarketDetailsUpdate listeners see the new
            // settlement before MarketSettlement fires.
            OnMarketDetailsUpdate(details);

            if (MarketSettlement != null)
            {
                try
                {
                    MarketSettlementEventArgs args = new MarketSettlementEventArgs(settlement);
                    MarketSettlement(this, args);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ContractVolMarket.mActiveMarket_MarketSettlement(), [{0}], MarketSettlement event handler raised an unhandled excpetion: {1}", MarketID, ex);
                }
            }

            // Open interest is published only when the API marks it as changed, using the API's
            // own open-interest trade date and time.
            if (poSettlement.OpenInterestChanged)
            {
                OpenInterest oi = new OpenInterest(poSettlement.OpenInterestTradeDate, poSettlement.OpenInterestTime, poSettlement.OpenInterest);

                if (MarketOpenInterest != null)
                {
                    try
                    {
                        MarketOpenInterest(this, new MarketOpenInterestEventArgs(oi));
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.mMarket_MarketSettlement, OpenInterest event handler raised an unhandled excpetion: {0}", ex);
                    }
                }
            }
        }

        void mActiveMarket_MarketHighLow(Market poMarket, MarketHighLow poHighLow)
        {
            // Events from markets other than the active one are logged and dropped.
            if (mActiveMarket == null || !object.ReferenceEquals(poMarket, mActiveMarket.Market))
            {
                Tracing.ErrorTrace("ContractVolMarket.mActiveMarket_MarketHighLow(), Depth trade recieved for market that is not currently subscribed. ActiveMarket: {0}, MarketDepthTrade: {1}", (mActiveMarket != null) ? mActiveMarket.Market.MarketID : null, poMarket.MarketID);
                return;
            }

            //create the settlement price
            Settlement settlement = null;
            // Same settlement choice as in the trade handler: derived from the API when there is
            // no snapshot, otherwise reused unchanged.
            if (mMarketDetails == null)
            {
                MarketSettlement apisettlement = poMarket.GetSettlement();

                DateTime pruned = apisettlement.Time;

                DateTime tradedate = poMarket.Contract.TradeDate.GetTradeDate(pruned);
                DateTime date = tradedate;
                DateTime currenttradedate = poMarket.Contract.GetTradeDate();

                while (date >= currenttradedate)
                {
                    tradedate = tradedate.AddDays(-1);
                    date = poMarket.Contract.TradeDate.GetTradeDate(tradedate);
                }

                settlement = new Settlement(date, pruned, Convert.ToDouble(apisettlement.Price.GetValueOrDefault()));
            }
            else
            {
                settlement = mMarketDetails.Settlement;
            }

            //create the market details
            MarketDetails details = new MarketDetails(poMarket, settlement);

            //have details event fire to update bid & ask prices like dom
            OnMarketDetailsUpdate(details);
        }

        /// <summary>
        /// Resolves the active market. A failed or empty reply walks back to the preceding trade
        /// date and asks again, through this same method as the callback, until a market arrives or
        /// the search passes 15 days.
        /// </summary>
        void ActiveMarketRequest_ChartDataComplete(ActiveMarketRequest req)
        {
            // A completion that arrives after Dispose is ignored, so no market is created for a
            // disposed object.
            if (mDisposed || mContract == null)
                return;

            if (req.Status == ChartDataRequestStatus.Failed)
                Tracing.ErrorTrace("ContractVolMarket.ActiveMarketRequest_ChartDataComplete(), [{0}], Active market request failed.", MarketID);

            // A failed reply and a successful reply without a market are treated the same: both
            // continue the search at an earlier date.
            if (req.Status == ChartDataRequestStatus.Failed || req.Market == null)
            {
                // Assume the contract has expired, start scanning back in time for a trade date that works. 15 days should
                // be way more than enough.

                DateTime date = req.TradeDate.AddDays(-1);
                
                // Starting the day before the requested trade date, steps back until a day maps to
                // itself as a trade date. For example, if the request was for Monday and the
                // weekend days map forward to Monday, the loop passes through Sunday and Saturday
                // and stops on Friday.
                for (; mContract.TradeDate.GetTradeDate(date) != date; date = date.AddDays(-1)) 
                { 
                    // Just let the loop ride out to discover the preceeding trade date
                }

                // Measured from mCurrentTradeDate, the date of the first request, so the limit
                // covers the whole chain of retries. For example, starting on the 20th and
                // reaching the 4th gives 16 days, and the search stops.
                TimeSpan ts = mCurrentTradeDate.Subtract(date);
                if (ts.TotalDays > 15)
                {
                    // This ought to never happen, but don't let the loop setup ride out for ever...
                    Tracing.ErrorTrace("ContractVolMarket.ActiveMarketRequest_ChartDataComplete(), [{0}], Failed to initialize contract market... unable to determine the current active market.", MarketID);
                
                    try
                    {
                        // MarketReady is raised even when the search fails, with IsReady still
                        // false, so waiting listeners are released.
                        if (MarketReady != null)
                            MarketReady(this, EventArgs.Empty);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.ActiveMarketRequest_ChartDataComplete(), [{0}], MarketReady event handler raised and unhandled exception: {1}", MarketID, ex);
                    }

                }
                else
                {
                    // Asks again for the earlier date. The reply re-enters this method, which
                    // forms the retry loop.
                    mContract.BeginRequestActiveMarket(date, ActiveMarketRequest_ChartDataComplete);
                }
            }
            else
            {
                // The snapshot is taken from the new market before MarketReady, so the detail
                // properties are valid inside the ready handlers.
                mActiveMarket = new SingleMarket(req.Market);
                mMarketDetails = new MarketDetails(mActiveMarket.Market);

                // A subscription requested before initialization is carried out here, before
                // MarketReady is raised.
                if (mNeedsToSubscribe)
                    SubscribeToMarketData();

                try
                {
                    if (MarketReady != null)
                        MarketReady(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ContractVolMarket.ActiveMarketRequest_ChartDataComplete(), [{0}], MarketReady event handler raised and unhandled exception: {1}", MarketID, ex);
                }
            }
        }

        private void IChartDataRequest_ChartDataComplete(IChartDataRequest poRequest)
        {
            // The active market is read once into a local and used as the trade-date source for
            // mode and settlement records below.
            Market activeM = (mActiveMarket != null) ? mActiveMarket.Market : null;
            // When disposed or not initialized, the method returns before the table lookup, so the
            // pending entry stays and the callback is not invoked.
            if (mContract == null || activeM == null)
                return;

            ChartDataEventHandler callback = null;
            lock (mReqLock)
            {
                // Each request ID is handled once. The entry is removed under the lock, so a
                // second completion for the same ID only logs a warning.
                if (mPendingChartDataRequests.Contains(poRequest.RequestID))
                {
                    callback = mPendingChartDataRequests[poRequest.RequestID] as ChartDataEventHandler;
                    mPendingChartDataRequests.Remove(poRequest.RequestID);
                    // Continue on now that we have removed it from the list, it could take a while to process the request.
                }
                else
                {
                    Tracing.WarnTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Chart data request {1} already processed.", this.MarketID, poRequest.RequestID);
                    return;
                }
            }

            if (poRequest.Status == ChartDataRequestStatus.Failed)
            {
                Tracing.DataTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Status: {1}, Failure Reason: {2}, Process Time: {3:N0}ms", MarketID, poRequest.Status, poRequest.StatusMessage, poRequest.TotalProcessTime);
                
                bool nopermission = false;
                // Permission failure is detected by a case-sensitive search for this phrase in the
                // status message; any other wording is reported as an ordinary failure.
                if (poRequest.StatusMessage.Contains("No Permission"))
                    nopermission = true;

                // A failure reports zero days received, the requested trade-date range and an
                // empty processed range.
                ChartDataEventArgs args = new ChartDataEventArgs(DataRequestStatus.Failed, poRequest.TotalProcessTime, 0, new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate), new DateRange(), nopermission);
                if (callback != null)
                {
                    try
                    {
                        callback(this, args);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Callback handler raised an unhandled exception: {1}", MarketID, ex);
                    }
                }
            }
            else if (poRequest.TradeDaysProcessed == 0 || poRequest.Data == null)
            {
                // A successful request with no days processed, or with no data, reports zero days
                // but still includes the processed range returned by the request.
                Tracing.DataTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Status: {1}, Trade Dates Processed: {2}, Process Time: {3:N0}ms", MarketID, poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);
                
                ChartDataEventArgs args = new ChartDataEventArgs(DataRequestStatus.Sucess, poRequest.TotalProcessTime, 0, new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate), new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate), false);
                if (callback != null)
                {
                    try
                    {
                        callback(this, args);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Callback handler raised an unhandled exception: {1}", MarketID, ex);
                    }
                }
            }
            else
            {
                Tracing.DataTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Status: {1}, Trade Dates Processed: {2}, Process Time: {3:N0}ms", MarketID, poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);
                
                // The arguments take the request's own processed-day count and the requested and
                // processed ranges.
                int daysreceived = poRequest.TradeDaysProcessed;
                DateRange tdtr = new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate);
                DateRange tdpr = new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate);
                ChartDataEventArgs args = new ChartDataEventArgs(DataRequestStatus.Sucess, poRequest.TotalProcessTime, daysreceived, tdtr, tdpr, false);	

                try
                {
                    daysreceived = 0;
                    tdpr = DateRange.Empty;

                    MarketChartData data = poRequest.Data;
                    // Read advances one record at a time. Each record's Change kind selects which
                    // collection on args it is added to; kinds not listed are skipped.
                    while (data.Read())
                    {
                        // CompleteDay records carry no data; they only mark a finished trade date.
                        if (data.Change == ChartDataChange.CompleteDay)
                        {
                            daysreceived++;
                            tdpr = tdpr.Expanded(data.TradeDate);
                        }
                        else if (data.Change == ChartDataChange.Bar)
                        {
                            // Bars can belong to a market other than the active one. When the
                            // request does not know the ID, a dummy market carrying the contract
                            // description is used.
                            Market apimarket = poRequest.GetMarket(data.MarketID);
                            IMarket tempmarket = (apimarket == null) ? Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(apimarket);
                            
                            // Each price goes to cash and back through the active market, so all
                            // bars share the active market's price scale whatever market they came
                            // from.
                            double tempOpen = Convert.ToDouble(Price.FromCash(mActiveMarket, data.OpenPrice.ToCash(mActiveMarket)));
                            double tempHigh = Convert.ToDouble(Price.FromCash(mActiveMarket, data.HighPrice.ToCash(mActiveMarket)));
                            double tempLow = Convert.ToDouble(Price.FromCash(mActiveMarket, data.LowPrice.ToCash(mActiveMarket)));
                            double tempClose = Convert.ToDouble(Price.FromCash(mActiveMarket, data.ClosePrice.ToCash(mActiveMarket)));

                            // The final argument passes false, where the live trade handler passes
                            // true for its TickDataPoint.
                            IBarDataPoint bar = BarDataPoint.CreateBar(data.BarStartTime, data.BarCloseTime, tempOpen, tempHigh, tempLow, tempClose, data.BarVolume, data.BarBidVolume, data.BarOfferVolume, data.BarTradeCount, data.BarTradesAtBid, data.BarTradesAtOffer, data.TradeDate, tempmarket, false);
                            args.Bars.Add(bar);
                        }
                        else if (data.Change == ChartDataChange.Trade)
                        {
                            // Uses the same filter as live trades: spread-caused and zero-volume
                            // records are dropped.
                            if (!data.DueToSpread && data.TradeVolume > 0)
                            {
                                Market apimarket = poRequest.GetMarket(data.MarketID);
                                IMarket tempmarket = (apimarket == null) ? Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(apimarket);
                                
                                // Converted through cash with the active market, like bar prices.
                                Price tempprice = Price.FromCash(mActiveMarket, data.TradePrice.ToCash(mActiveMarket));
                                
                                // The record's bid or offer side is passed straight through,
                                // unlike the live handler, which maps it to a TradeSide.
                                TickDataPoint trade = new TickDataPoint(data.Time, tempprice, data.TradeVolume, data.AtBidOrOffer, data.TradeDate, tempmarket, false);
                                args.Trades.Add(trade);
                            }
                        }
                        else if (data.Change == ChartDataChange.TPO)
                        {
                            Market apimarket = poRequest.GetMarket(data.MarketID);
                            IMarket tempmarket = (apimarket == null) ? Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(apimarket);

                            Price temptpo = Price.FromCash(mActiveMarket, data.TPOPrice.ToCash(mActiveMarket));

                            // Keeps the TPO's opening and closing flags and its volume split at
                            // bid and offer.
                            DALLEDEX.T4Chart.MarketProfile.TPO tpo = new DALLEDEX.T4Chart.MarketProfile.TPO(data.TradeDate, data.TPOStartTime, temptpo, data.TPOVolume, data.TPOVolumeAtBid, data.TPOVolumeAtOffer, data.TPOIsOpening, data.TPOIsClosing);
                            args.TPOs.Add(tpo);
                        }
                        else if (data.Change == ChartDataChange.MarketMode)
                        {
                            // The data trade date returned for market mode changes is unreliable when requesting historic data
                            DateTime pruned = DateRange.PruneDate(activeM.Contract.TradeDate.GetTradeDate(data.Time));

                            // The pruned date from the active contract's rules is used instead of
                            // the record's own trade date.
                            MarketModeChange mode = new MarketModeChange(pruned, data.Time, data.Mode);
                            args.Modes.Add(mode);
                        }
                        else if (data.Change == ChartDataChange.Settlement)
                        {
                            //create the settlement price
                            DateTime pruned = data.Time;

                            // The trade date of the settlement timestamp is walked back until it
                            // falls before the record's own trade date, not before the current
                            // trade date as in the live handlers.
                            DateTime tradedate = activeM.Contract.TradeDate.GetTradeDate(data.Time);
                            DateTime date = tradedate;

                            while (date >= data.TradeDate)
                            {
                                tradedate = tradedate.AddDays(-1);
                                date = activeM.Contract.TradeDate.GetTradeDate(tradedate);
                            }

                            Market apimarket = poRequest.GetMarket(data.MarketID);
                            // This market lookup is not used by the settlement built below.
                            IMarket tempmarket = (apimarket == null) ? Dummy.DummyMarket.GetDummyMarket(data.MarketID, mContract.Display.Description(true)) : new SingleMarket(apimarket);

                            // Converted through cash with the active market so it matches the
                            // other historic prices.
                            double tempsettlement = Convert.ToDouble(Price.FromCash(mActiveMarket, data.SettlementPrice.ToCash(mActiveMarket)));
                            
                            Settlement settlement = new Settlement(date, pruned, tempsettlement);
                            args.Settlements.Add(settlement);
                        }
                        else if (data.Change == ChartDataChange.OpenInterest)
                        {
                            // Open interest uses the record's trade date and time as they are.
                            OpenInterest oi = new OpenInterest(data.TradeDate, data.Time, data.OpenInterest);
                            args.OpenInterestValues.Add(oi);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure while reading stops the loop. Records already added stay in args,
                    // and the callback below still receives the partial result.
                    Tracing.ErrorTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Error processing data: {1}", MarketID, ex);
                }

                if (callback != null)
                {
                    try
                    {
                        // The callback runs outside mReqLock, so slow processing does not block
                        // new requests.
                        callback(this, args);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ContractVolMarket.IChartDataRequest_ChartDataComplete(), [{0}], Callback handler raised an unhandled exception: {1}", MarketID, ex);
                    }
                }
            }
        }

        #endregion

        //-----------------------------------

        #region Overrides

        public override string ToString()
        {
            // Returns the description, which is an empty string after Dispose.
            return Description;
        }

        #endregion

        //-----------------------------------

        #region IMarketConversion Members

        public int Decimals
        {
            get 
            {
                // The conversion members below share one pattern: delegate to the active market,
                // or log and return a fixed default before initialization. Decimals falls back to
                // 1.
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.Decimals;

                Tracing.Trace("ContractVolMarket.get_Decimals(), Market is not yet initialized.");
                return 1;
            }
        }

        public string PriceCode
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.PriceCode;

                Tracing.Trace("ContractVolMarket.get_PriceCode(), Market is not yet initialized.");
                // Before initialization the price code is an empty string.
                return "";
            }
        }

        public Price MinPriceIncrement
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.MinPriceIncrement;

                Tracing.Trace("ContractVolMarket.get_MinPriceIncrement(), Market is not yet initialized.");
                // A minimum increment of 1 means prices step in whole units until the real market
                // is known.
                return new Price(1m);
            }
        }

        public VPT VPT
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.VPT;

                Tracing.Trace("ContractVolMarket.get_VPT(), Market is not yet initialized.");
                // Callers must handle a null VPT before initialization.
                return null;
            }
        }

        public Price? MinCabPrice
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.MinCabPrice;

                Tracing.Trace("ContractVolMarket.get_MinCabPrice(), Market is not yet initialized.");
                // Null both before initialization and whenever the market itself has no value.
                return null;
            }
        }

        public int RealDecimals
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.RealDecimals;

                Tracing.Trace("ContractVolMarket.get_RealDecimals(), Market is not yet initialized.");
                return 0;
            }
        }

        public int ClearingDecimals
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.ClearingDecimals;

                Tracing.Trace("ContractVolMarket.get_ClearingDecimals(), Market is not yet initialized.");
                return 0;
            }
        }

        public decimal PointValue
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.PointValue;

                Tracing.Trace("ContractVolMarket.get_PointValue(), Market is not yet initialized.");
                // A point value of 1 makes cash equal to price before initialization, which
                // matches the pass-through conversions above.
                return 1;
            }
        }

        public int YieldYears
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldYears;

                Tracing.Trace("ContractVolMarket.get_YieldYears(), Market is not yet initialized.");
                // The yield values all fall back to 0, so no yield settings are supplied before
                // initialization.
                return 0;
            }
        }

        public double YieldParValue
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldParValue;

                Tracing.Trace("ContractVolMarket.get_YieldParValue(), Market is not yet initialized.");
                return 0;
            }
        }

        public double YieldRate
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldRate;

                Tracing.Trace("ContractVolMarket.get_YieldRate(), Market is not yet initialized.");
                return 0;
            }
        }

        public int YieldValueDenominator
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldValueDenominator;

                Tracing.Trace("ContractVolMarket.get_YieldValueDenominator(), Market is not yet initialized.");
                return 0;
            }
        }

        public double YieldRedemption
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldRedemption;

                Tracing.Trace("ContractVolMarket.get_YieldRedemption(), Market is not yet initialized.");
                return 0;
            }
        }

        public double YieldPaymentsPerYear
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldPaymentsPerYear;

                Tracing.Trace("ContractVolMarket.get_YieldPaymentsPerYear(), Market is not yet initialized.");
                return 0;
            }
        }

        public int YieldBasis
        {
            get
            {
                Market market = (mActiveMarket != null) ? mActiveMarket.Market : null;
                if (market != null)
                    return market.YieldBasis;

                Tracing.Trace("ContractVolMarket.get_YieldBasis(), Market is not yet initialized.");
                return 0;
            }
        }

        #endregion

        /*-----------------------------------*/

        #region IAPIMarket Members

        public Market ActiveMarket
        {
            // Same value as Market: null until the active market has been resolved.
            get { return Market; }
        }

        #endregion

		//-----------------------------------

        #region Private Members

        string mMarketId;
        /// <summary>
        /// Starts as permissioned, so SubscribeToMarketData works unless permission is revoked
        /// first.
        /// </summary>
        bool mIsPermissioned = true;
		/// <summary>
		/// Nulled by Dispose. Several methods copy it to a local before use.
		/// </summary>
		Contract mContract = null;
        /// <summary>
        /// Set only by a successful active-market reply. It is the source for every delegating
        /// conversion member.
        /// </summary>
        SingleMarket mActiveMarket = null;
        /// <summary>
        /// Used both when subscribing and as this object's floor in the subscription check.
        /// </summary>
        DepthBuffer mDepthBuffer = DepthBuffer.Smart;
        /// <summary>
        /// True only while the handlers are attached to the active market.
        /// </summary>
        bool mIsSubscribed = false;
        /// <summary>
        /// Set when a subscription is requested before initialization, and cleared by
        /// UnsubscribeMarketData.
        /// </summary>
        bool mNeedsToSubscribe = false;
        /// <summary>
        /// Unknown forces the first observed mode to be raised as a change.
        /// </summary>
        MarketMode mLastMarketMode = MarketMode.Unknown;

        /// <summary>
        /// Maps request ID to the caller's callback. Every read and write happens under mReqLock.
        /// </summary>
        Hashtable mPendingChartDataRequests = new Hashtable();
        object mReqLock = new object();

        /// <summary>
        /// MinValue means Initialize has not run yet. The first call stores the trade date being
        /// searched from.
        /// </summary>
        DateTime mCurrentTradeDate = DateTime.MinValue;

        /// <summary>
        /// The snapshot is always replaced whole, never mutated. Volatile makes each read on
        /// another thread see the latest assigned reference.
        /// </summary>
        volatile MarketDetails mMarketDetails = MarketDetails.Empty;
        /// <summary>
        /// Volatile so handlers running on API threads see a Dispose made on another thread.
        /// </summary>
        volatile bool mDisposed = false;

        #endregion
    }
}
