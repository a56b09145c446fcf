/*
 * Runs a synthetic spread market built from leg markets. It loads the legs from the market details
 * and listens to their depth, trade, settlement and high/low events. DepthCalc2 turns leg books
 * into an implied spread book, and a trade matcher turns leg trades into spread trades.
 * SubscribeToDepth starts two background threads: the depth thread moves mPendingDepth into the
 * cached depth message and posts it, and the trade thread drains the matcher. Both threads work
 * under mDepthSync and share the mMsgSequence counter, and leg handlers wake them through
 * AutoResetEvents. Settlement, VWAP, mode and price-limit messages are also derived from leg data
 * and posted to the host.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Timers;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Quoting;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Spreader.API
{
    /// <summary>
    /// Extends Market with MarketType.Spread. Base members such as DepthBuffer, DepthLevels,
    /// moDetails, ClearDepth and GetDepth come from Market and are read throughout this class.
    /// </summary>
    public class SpreaderMarket : Market
    {
        #region Public Events

        /// <summary>
        /// Raised by DisableMarket after mEnabled is cleared and the legs are unsubscribed. An
        /// exception thrown by a handler is caught and traced, so it cannot stop the disable
        /// sequence.
        /// </summary>
        public event EventHandler MarketDisabled;

        /// <summary>
        /// Raised through UpdateMarketDetails, which does nothing while the market is disabled.
        /// OnProcessDetails triggers it as the last step of a reinitialization.
        /// </summary>
        public event EventHandler MarketDetailsUpdate;

        #endregion

        #region Private members

        /// <summary>
        /// Set to true at the end of a subscribing SubscribeToDepth, and set to false by an
        /// unsubscribing call and by Dispose. Both worker loops read it to decide whether to
        /// process or exit, and Leg_MarketCheckSubscription widens leg subscriptions only while it
        /// is true.
        /// </summary>
        private bool mIsSubscribed = false;
        /// <summary>
        /// Depth level count requested from each leg in SubscribeToDepth and
        /// Leg_MarketCheckSubscription, and passed to DepthCalc2.CalcImpliedDepth on every depth
        /// computation.
        /// </summary>
        private const int mMaxDepthLevels = 10;

        /// <summary>
        /// Legs in the order of moDetails.Legs, which the constructor and InitializeMarket walk by
        /// index. Code below indexes SpreadDefinition.Legs with the same index (TradeRatio,
        /// LegSide), so this order must stay aligned with the definition.
        /// </summary>
        private LegMarket[] mLegMarkets = new LegMarket[] { };
        /// <summary>
        /// MarketID lookup for the same LegMarket objects held in mLegMarkets.
        /// Leg_MarketCheckSubscription uses it to ignore markets that are not legs of this spread,
        /// and ContractUpdatedLegHandler keeps it in step when a leg wrapper is replaced.
        /// </summary>
        private Dictionary<string, LegMarket> mLegMarketsByMarketID = new Dictionary<string, LegMarket>();
        /// <summary>
        /// Latest leg settlement per leg MarketID. The constructor seeds it only for legs whose
        /// settlement price is nonzero, and Leg_MarketSettlement updates it. GetSettlement needs an
        /// entry with a nonzero price for every leg before it computes a spread settlement.
        /// </summary>
        private Dictionary<string, MarketSettlement> mLegSettlements = new Dictionary<string, MarketSettlement>();

        private string mDescription;
        private SpreaderContract mSpreaderContract;


        /// <summary>
        /// Created by OnTradeThread when the definition has CreateTrades set, and disposed and
        /// nulled when that thread exits or in Dispose. While it is null, leg trades are ignored
        /// and TotalTradedVolume reports 0.
        /// </summary>
        private ITradeMatcher mTradeMatcher = null;
        /// <summary>
        /// Cached outbound messages. Each MarketMsg pairs a message with the sequence and time of
        /// its last post, and the posting code re-sends a message only when its SeqNum tag is
        /// greater than LastPostedSeq.
        /// </summary>
        private MarketMsg<MsgMarketTradeVolumeD> mMsgTradeVolume = new MarketMsg<MsgMarketTradeVolumeD>();
        private MarketMsg<MsgMarketTradeHistoryD> mMsgTradeHistory = new MarketMsg<MsgMarketTradeHistoryD>();
        private MarketMsg<MsgMarketHighLowD> mMsgHighLow = new MarketMsg<MsgMarketHighLowD>();
        private MarketMsg<MsgMarketDepthD> mMsgDepth = new MarketMsg<MsgMarketDepthD>();
        /// <summary>
        /// Holds the last seen mode per MarketID. Leg IDs and this spread's own MarketID share the
        /// dictionary, which GetSpreaderMarketMode fills and PostSpreadMarketMode reads to detect a
        /// mode change.
        /// </summary>
        private ConcurrentDictionary<string, MarketMode> mdMarketModeTracker;
        private MarketMsg<MsgMarketDepthTradeD> mMsgLastTrade = new MarketMsg<MsgMarketDepthTradeD>();
        /// <summary>
        /// Shared sequence counter. It is bumped by the depth path, once per processed trade and
        /// once per message in PostTradeRelatedMessages, and it is stamped into SeqNum tags so
        /// later posting steps can tell new content from content already sent.
        /// </summary>
        private long mMsgSequence = 1;
        /// <summary>
        /// Latest implied book waiting for the depth thread. A SeqNum tag of 0 marks it as not yet
        /// merged; ProcessImpliedDepth replaces the tag with the current sequence once it copies
        /// the lines into mMsgDepth.
        /// </summary>
        private MsgMarketDepthD mPendingDepth = null;
        /// <summary>
        /// Serializes UpdateMarketDepth, ProcessImpliedDepth and ProcessImpliedTrades across the
        /// depth and trade threads, because all three advance mMsgSequence and touch mMsgDepth and
        /// mMsgLastTrade.
        /// </summary>
        private readonly object mDepthSync = new object();


        /// <summary>
        /// Worker thread and its wake-up event. The event is signalled by SetPendingDepth only in
        /// asynchronous mode (sampling rate 0), and by WaitDepthUpdateThreadTermination to release
        /// a blocked wait on shutdown.
        /// </summary>
        private Thread mDepthThread = null;
        private AutoResetEvent mDepthUpdateSyncEvent = null;
        /// <summary>
        /// Worker thread and its wake-up event for trade matching. The event is set by each leg
        /// trade, by the matcher's ChartDataComplete callback and by WaitTradeThreadTermination.
        /// </summary>
        private Thread mTradeThread = null;
        private AutoResetEvent mTradeSyncEvent = null;
        /// <summary>
        /// Cached spread price limits. A missing HighPrice or LowPrice makes GetSpreadPriceLimits
        /// recompute them from the leg limits.
        /// </summary>
        private SpreaderMarketPriceLimits mSpreadMarketPriceLimits;
        /// <summary>
        /// Last stored spread settlement. It starts with SettlementPrice set to Price.MinValue, so
        /// the first computed settlement compares as different and gets stored and posted.
        /// CalculateWVAP also keeps the latest VWAP here.
        /// </summary>
        private MsgMarketSettlementD moMarketSettlementMsg;
        /// <summary>
        /// Threading mode of the depth thread. A value of 0 makes the loop block on
        /// mDepthUpdateSyncEvent until a new book arrives. A positive value makes it sleep that
        /// many milliseconds between passes instead of waiting on the event.
        /// </summary>
        private int miDefinedTimerProcessingSampleRate = 0;
        /// <summary>
        /// Value of the SamplingRate property. It appears in log text and in the time estimate for
        /// the first depth update, while the depth loop's mode and sleep use the definition's
        /// sampling rate instead.
        /// </summary>
        private int mTimerInterval = 0;
        /// <summary>
        /// Cleared by DisableMarket and set again by OnProcessDetails. Most leg handlers, chart
        /// requests and order validation check it first.
        /// </summary>
        private bool mEnabled = true;
        /// <summary>
        /// Set once in Dispose. Both worker loops exit when they see it, and leg handlers and
        /// ProcessMatchedImpliedTrade return early.
        /// </summary>
        private bool mDisposed = false;
        private int miActualTotalTradedVolume = 0;
        /// <summary>
        /// While true, both worker loops skip their processing step; leg handlers still keep
        /// updating mPendingDepth and feeding the matcher.
        /// </summary>
        private bool mbOrderSubmitting = false;
        /// <summary>
        /// Counts passes of the depth loop before the first depth post succeeds; it is used only in
        /// the log line for that first post.
        /// </summary>
        private ulong miDepthUpdateAttempts = 0;

        /// <summary>
        /// Running sums for the volume-weighted average price: price times volume, and volume.
        /// AddTradeToWVAP adds to them and CalculateWVAP divides them.
        /// </summary>
        private decimal mdecCumulativePriceVolume = 0;
        private decimal mdecCumulativeVolume = 0;
        /// <summary>
        /// Created only when Tracing.TraceData is set in the constructor. Every use below is
        /// guarded by the same flag, so the flag must not turn on after construction without this
        /// object existing.
        /// </summary>
        private DepthTradeUpdateSampler moUpdateSampler;
        private PerformanceSnapshot moPerformanceSnapshot;
        /// <summary>
        /// Leg depth rate chosen by the definition; SubscriptionRateBuffer maps it to a DepthBuffer
        /// whenever legs are subscribed.
        /// </summary>
        private SubscriptionRateMethod mLegSubscriptionRate = SubscriptionRateMethod.Fast;
        /// <summary>
        /// Latest implied open price from Leg_MarketHighLow. It is copied into each new high/low
        /// message built in UpdateHighLowOnTrade.
        /// </summary>
        private Price? moOpenPrice = null;

        /// <summary>
        /// Builds the notification labels that ProcessDepthPricingEvent and
        /// ProcessGenericPricingEvent post to the host.
        /// </summary>
        private MarketDataEditor moSpreaderNotification = new MarketDataEditor("Custom Strategies Notification", "SPREADER:");
        /// <summary>
        /// Keys of pricing events already announced. The first occurrence of a key posts a
        /// notification, and later occurrences only trace and raise events.
        /// </summary>
        private ConcurrentDictionary<string, bool> mdPricingEvent = new ConcurrentDictionary<string, bool>();
        /// <summary>
        /// Trace counter for depth pricing events. It is shared across keys and reset to 0 whenever
        /// a new key is announced, so at most 100 warnings follow each new announcement.
        /// </summary>
        private int miDepthPricingEventsCount = 0;
        private IPriceCalc moPricer;
        /// <summary>
        /// Per-key counter for generic pricing events. It caps tracing and event raising at 100 per
        /// key, and one extra step to 101 marks that the cap message has been written.
        /// </summary>
        private ConcurrentDictionary<string, int> mdiGenericPricingEventsCount = new ConcurrentDictionary<string, int>();


        #endregion

        #region Constructors

        /// <summary>
        /// Builds the spread from the market details. Every leg in details.Legs must resolve
        /// through contract.GetUnderlyingMarket, or an ApplicationException aborts construction.
        /// When the definition's leg side disagrees with the loaded leg, the LegMarket is rebuilt
        /// with the definition's leg and the same Market. The pricer is created after the legs
        /// because it is given the leg array.
        /// </summary>
        internal SpreaderMarket(Host host, SpreaderContract contract, MsgMarketDetails details)
            : base(host, contract, details, MarketType.Spread)
        {
            mSpreaderContract = contract;


            // The definition's sampling rate fixes the depth thread's mode.
            // DefinitionsUpdatedHandler may change it later, and the depth loop picks up the new
            // value on its next pass.
            miDefinedTimerProcessingSampleRate = mSpreaderContract.SpreadDefinition.QuotationPricingParameters.SamplingRate;
            mLegSubscriptionRate = mSpreaderContract.SpreadDefinition.QuotationPricingParameters.SubscriptionRate;
            // Contract updates replace leg wrappers and adjust description and rates; global
            // definition updates are filtered by SyntheticID in DefinitionsUpdatedHandler.
            mSpreaderContract.RaiseContractLegUpdated += new SpreaderContract.ContractLegUpdated(ContractUpdatedLegHandler);
            mSpreaderContract.RaiseContractUpdated += new SpreaderContract.ContractUpdated(ContractUpdatedHandler);

            Spreader.DefinitionsUpdated += DefinitionsUpdatedHandler;

            mDescription = details.Description;
            Tracing.InfoTrace("SpreaderMarket(), New market created. Exchg: {0}, Contract: {1}, MarketID: {2}, Descr: {3}, Enabled: {4}",
                details.ExchangeID, details.ContractID, details.MarketID, details.Description, !details.Disabled);

            List<LegMarket> loLegMarkets = new List<LegMarket>();
            for (int legIndex = 0; legIndex < details.Legs.Count; legIndex++)
            {
                MsgMarketDetails.LegItem detailsLegItem = details.Legs[legIndex];
                // A null leg item or one with a blank MarketID is treated as a missing definition
                // and throws below.
                if ((detailsLegItem != null) && (!string.IsNullOrWhiteSpace(detailsLegItem.MarketID)))
                {
                    LegMarket leg = contract.GetUnderlyingMarket(detailsLegItem.MarketID);

                    if (leg != null)
                    {
                        // SpreadDefinition.Legs is indexed with the details index, so the details
                        // and the definition must list legs in the same order.
                        if (contract.SpreadDefinition.Legs[legIndex].LegSide != leg.LegDefinition.LegSide)
                        {
                            //Update with contract after-save leg side.
                            leg = new LegMarket(contract.SpreadDefinition.Legs[legIndex], leg.Market);
                        }
                        loLegMarkets.Add(leg);
                        mLegMarketsByMarketID[detailsLegItem.MarketID] = leg;
                        // Legs with no settlement or a zero settlement are left out of
                        // mLegSettlements. GetSettlement then yields no spread settlement until
                        // Leg_MarketSettlement adds them.
                        if (leg.Market.GetSettlement().Price.GetValueOrDefault() != 0)
                        {
                            // The trace is written only the first time a MarketID is seen; a
                            // duplicate MarketID in details.Legs overwrites the entry silently.
                            if (!mLegSettlements.ContainsKey(detailsLegItem.MarketID))
                            {
                                Tracing.InfoTrace("SpreaderMarket(), Leg Market Settlement Initialized. Exchg: {0}, Contract: {1}, MarketID: {2}, Time [{3}] Last Settlement: [{4}] ", 
                                    leg.Market.Exchange.ExchangeID, leg.Market.Contract.ContractID, leg.Market.MarketID, 
                                    leg.Market.GetSettlement().Time.ToString(),
                                    leg.Market.GetSettlement().Price.Value.ToString());
                            }
                            mLegSettlements[detailsLegItem.MarketID] = leg.Market.GetSettlement();
                        }
                    }
                    else
                    {
                        throw new ApplicationException(string.Format(
                            "Unable to load leg [MarketID: {0}] for Custom Strategies market [ContractID: {1}, MarketID: {2}]", 
                            detailsLegItem.MarketID, contract.ContractID, details.MarketID));
                    }
                }
                else
                {
                    throw new ApplicationException(string.Format(
                        "Missing leg {0} definition for Custom Strategies market [ContractID: {1}, MarketID: {2}]", 
                        legIndex, contract.ContractID, details.MarketID));
                }
            }
            // The array replaces the empty initial value in one assignment, after every leg has
            // loaded; a throw above leaves the object unfinished.
            mLegMarkets = loLegMarkets.ToArray();

            // GenericPriceCalc gets the leg array as it is now. InitializeMarket later builds a
            // new mLegMarkets array but does not recreate this pricer.
            moPricer = new DALLEDEX.T4Spreader.Quoting.GenericPriceCalc(this, mLegMarkets, mSpreaderContract.SpreadDefinition);

            mSpreadMarketPriceLimits = new SpreaderMarketPriceLimits();
            mdMarketModeTracker = new ConcurrentDictionary<string, MarketMode>();
            moMarketSettlementMsg = new MsgMarketSettlementD();

            // The sampler and snapshot exist only when TraceData is on at construction; the code
            // that later touches moUpdateSampler checks the same flag first.
            if (Tracing.TraceData)
            {
                moPerformanceSnapshot = new PerformanceSnapshot();
                moUpdateSampler = new DepthTradeUpdateSampler(this);
            }

            
            // Price.MinValue differs from any computed settlement, so the GetSettlement call below
            // stores and posts the first spread settlement it can compute.
            moMarketSettlementMsg.SettlementPrice = Price.MinValue;

            // Posts a spread settlement right away if every leg already had a nonzero settlement;
            // otherwise the result is an empty message and nothing is stored.
            GetSettlement(true);
        }

        #endregion

        #region Public Methods and Properties

        /// <summary>
        /// While set, both worker loops skip processing on each pass, but leg events keep updating
        /// pending depth and feeding the matcher.
        /// </summary>
        public bool OrderSubmitting
        {
            get
            {
                return mbOrderSubmitting;
            }
            set
            {
                mbOrderSubmitting = value;
            }
            
        }

        /// <summary>
        /// Backs mTimerInterval only. ContractUpdatedHandler writes it, while the depth loop reads
        /// miDefinedTimerProcessingSampleRate and the definition for its sleep.
        /// </summary>
        public int SamplingRate
        {
            get { return mTimerInterval; }
            set
            {
                mTimerInterval = value;
            }
        }

        /// <summary>
        /// A change takes effect the next time legs are subscribed, either through SubscribeToDepth
        /// or through a leg's MarketCheckSubscription callback.
        /// </summary>
        public SubscriptionRateMethod SubscriptionRate
        {
            get { return mLegSubscriptionRate; }
            set { mLegSubscriptionRate = value; }
        }

        /// <summary>
        /// Assigning here replaces the reference only. OnTradeThread disposes and recreates the
        /// matcher each time the trade thread starts.
        /// </summary>
        public ITradeMatcher TradeMatcher
        {
            get
            {
                return mTradeMatcher;
            }
            set
            {
                mTradeMatcher = value;
            }
        }

        /// <summary>
        /// Maps the subscription rate to a leg DepthBuffer: Fast to Realtime, Normal to
        /// FiveHundredMilliseconds, Slow to OneSecond, and anything else to
        /// FiveHundredMilliseconds. The setter performs the reverse mapping and ignores any other
        /// buffer value, leaving the rate unchanged.
        /// </summary>
        private DepthBuffer SubscriptionRateBuffer
        {
            get
            {
                switch (mLegSubscriptionRate)
                {
                    case SubscriptionRateMethod.Fast:
                        return DepthBuffer.Realtime;
                    case SubscriptionRateMethod.Normal:
                        return DepthBuffer.FiveHundredMilliseconds;
                    case SubscriptionRateMethod.Slow:
                        return DepthBuffer.OneSecond;
                    default:
                        return DepthBuffer.FiveHundredMilliseconds;
                }
            }
            set
            {
                switch (value)
                {
                    case DepthBuffer.Realtime:
                        mLegSubscriptionRate = SubscriptionRateMethod.Fast;
                        break;
                    case DepthBuffer.FiveHundredMilliseconds:
                        mLegSubscriptionRate = SubscriptionRateMethod.Normal;
                        break;
                    case DepthBuffer.OneSecond:
                        mLegSubscriptionRate = SubscriptionRateMethod.Slow;
                        break;
                    default:
                        break;
                }
            }

        }

        /// <summary>
        /// Stops the threads, disposes the matcher, marks the market disposed and removes the leg
        /// handlers. Clearing mIsSubscribed before joining the depth thread matters: the woken loop
        /// checks that flag and breaks. The trade thread then sees the flag already false after its
        /// event is set and exits too. Errors while disposing the matcher or removing handlers are
        /// traced, not thrown.
        /// </summary>
        public void Dispose()
        {
            if ((mDepthThread != null) && mDepthThread.IsAlive)
            {
                mIsSubscribed = false;
                // Sets the event in asynchronous mode and joins for up to five 300 ms attempts,
                // aborting the thread if it is still alive.
                WaitDepthUpdateThreadTermination();
                mDepthThread = null;
            }
            if ((mTradeThread != null) && mTradeThread.IsAlive)
            {
                WaitTradeThreadTermination();
                mTradeThread = null;
            }
            if (mTradeMatcher != null)
            {
                try
                {
                    mTradeMatcher.Dispose();
                    mTradeMatcher = null;
                    // Builds a text such as "[A] [B]" from the leg MarketIDs for the operations
                    // label; the trailing space is trimmed.
                    string lsLegMarkets = "";
                    foreach(LegMarket l in mLegMarkets)
                    {
                        lsLegMarkets += "[" + l.Market.MarketID + "] ";
                    }
                    lsLegMarkets = lsLegMarkets.TrimEnd(' ');

                    Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] TradeMatcher Disposed (SpreaderMarket::Dispose). Leg Markets (" + mLegMarkets.Length.ToString() + ") = { " + lsLegMarkets + " }");
                }
                catch (Exception Ex)
                {
                    Tracing.ErrorTrace("SpreaderMarket.Dispose(), Error disposing trade matcher: {0}", Ex);
                }
            }

            try
            {
                // Set before the handlers are removed, so a leg event already in flight on another
                // thread returns early on its mDisposed check.
                mDisposed = true;
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] - Marked as Disposed. Hash [" + GetHashCode().ToString() + "]");
                foreach (LegMarket leg in mLegMarkets)
                {
                    try
                    {
                        // Removes every leg handler, including the trade handler that
                        // DetachLegDepthHandlers leaves attached. Each leg has its own try, so one
                        // failing leg does not stop the others.
                        leg.Market.MarketDetails -= Leg_MarketDetails;
                        leg.Market.MarketDepthUpdate -= Leg_MarketDepthUpdate;
                        leg.Market.MarketDepthTrade -= Leg_MarketDepthTrade;
                        leg.Market.MarketCheckSubscription -= Leg_MarketCheckSubscription;
                        leg.Market.MarketSettlement -= Leg_MarketSettlement;
                        leg.Market.MarketHighLow -= Leg_MarketHighLow;

                        Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] LegMarket [" + leg.Market.MarketID + "] - Dispose - Disabled Leg Handlers", "Warning");
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("SpreaderMarket.Dispose(), Error unregistering leg market {0}, {1}", leg, ex);
                    }
                }
                mIsSubscribed = false;
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] - Marked as Unsubscribed. Hash [" + GetHashCode().ToString() + "]");
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreaderMarket.Dispose(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Returns spread price limits for Price quotation only; other quotation methods get the
        /// cached object unchanged. The limits are recomputed only when the cached high or low is
        /// missing and every leg reports both a high and a low. Each leg limit is signed by leg
        /// side and scaled by its multiplier, every combination of leg highs and lows is summed,
        /// and the smallest and largest sums become the spread low and high. Any exception returns
        /// null.
        /// </summary>
        public SpreaderMarketPriceLimits GetSpreadPriceLimits()
        {
            try
            {
                if (mSpreadMarketPriceLimits != null && SpreadDefinition.QuotationMethod == QuotationMethod.Price)
                {
                    // A set pair is treated as current, and Leg_MarketPriceLimits clears it to
                    // force this path again.
                    if (!mSpreadMarketPriceLimits.HighPrice.HasValue || !mSpreadMarketPriceLimits.LowPrice.HasValue)
                    {
                        List<MarketPriceLimits> loPriceLimits = new List<MarketPriceLimits>();
                        for (int legIndex = 0; legIndex < LegMarkets.Count; legIndex++)
                        {
                            Market loLegMarket = LegMarkets[legIndex].Market;
                            MarketPriceLimits loMarketPriceLimits = loLegMarket.GetPriceLimits();
                            loPriceLimits.Add(loMarketPriceLimits);
                        }

                        bool lbIsLowValid = true;
                        for (int legIndex = 0; legIndex < LegMarkets.Count; legIndex++)
                        {
                            MarketPriceLimits loLegLimits = loPriceLimits[legIndex];
                            if (!loLegLimits.LowPrice.HasValue)
                            {
                                lbIsLowValid = false;
                                break;
                            }
                        }

                        bool lbIsHighValid = true;
                        for (int legIndex = 0; legIndex < LegMarkets.Count; legIndex++)
                        {
                            MarketPriceLimits loLegLimits = loPriceLimits[legIndex];
                            if (!loLegLimits.HighPrice.HasValue)
                            {
                                lbIsHighValid = false;
                                break;
                            }
                        }

                        // If any leg lacks a limit, the cached limits stay empty and are returned
                        // as they are.
                        if (lbIsLowValid & lbIsHighValid)
                        {
                            mSpreadMarketPriceLimits.Clear();
                            mSpreadMarketPriceLimits.LegPriceLimits = loPriceLimits;

                            List<decimal> loHighLowDifferences = new List<decimal>();
                            // Seeds the combination list with leg 0's signed high and low. For
                            // example, a Buy leg with multiplier 1 and limits 100 to 110 gives
                            // [110, 100].
                            loHighLowDifferences.Add(loPriceLimits[0].HighPrice.Value * mLegMarkets[0].LegDefinition.LegMultiplier * (LegMarkets[0].LegDefinition.LegSide == BuySell.Buy ? 1m : -1m));
                            loHighLowDifferences.Add(loPriceLimits[0].LowPrice.Value * mLegMarkets[0].LegDefinition.LegMultiplier * (LegMarkets[0].LegDefinition.LegSide == BuySell.Buy ? 1m : -1m));

                            // Continues the example: a Sell leg 1 with multiplier 1 and limits 50
                            // to 60 gives sums 50, 60, 40 and 50. After Distinct and Sort the list
                            // is [40, 50, 60], so the low is 40 and the high is 60. The count is
                            // at least 1, so this branch runs whenever the leg limits were all
                            // present.
                            if (GetSpreadMarketPriceHighsLows(loPriceLimits, ref loHighLowDifferences, 0) > 0)
                            {
                                mSpreadMarketPriceLimits.LowPrice = new Price(loHighLowDifferences[0]);
                                mSpreadMarketPriceLimits.HighPrice = new Price(loHighLowDifferences[loHighLowDifferences.Count - 1]);
                                // Timestamps use the host's remote time when a host exists, and
                                // local high-resolution time otherwise; the same pattern appears
                                // wherever a message is stamped below.
                                mSpreadMarketPriceLimits.Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();

                                
                                MsgMarketPriceLimitsD loMsg = new MsgMarketPriceLimitsD();
                                loMsg.LowPrice = mSpreadMarketPriceLimits.LowPrice;
                                loMsg.HighPrice = mSpreadMarketPriceLimits.HighPrice;
                                loMsg.Time = mSpreadMarketPriceLimits.Time;
                                loMsg.MarketID = MarketID;

                                // Posts the new limits as a MsgMarketPriceLimitsD for this market.
                                PostMessageToHost(loMsg);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }

            return mSpreadMarketPriceLimits;
        }

        /// <summary>
        /// Recursively folds one leg at a time into the list of candidate sums. Each level adds the
        /// next leg's signed high and low to every existing sum, removes duplicates, and recurses.
        /// The last level sorts the list in place. Because the list is passed by ref, each level's
        /// assignment hands the final sorted list back up, so the caller's list ends sorted with
        /// the full combination set. With a single leg, the seed list is sorted directly. The list
        /// grows at most twice per leg before duplicates are removed.
        /// </summary>
        int GetSpreadMarketPriceHighsLows(List<MarketPriceLimits> plMarketPriceLimits, ref List<decimal> plCumulativeHighLowDifferences, int piLeg)
        {
            List<decimal> loIntermediaryHighLowDifferences = new List<decimal>();
            if (++piLeg < plMarketPriceLimits.Count)
            {
                // The sign comes from leg side and the multiplier from the definition, matching
                // how the caller signed leg 0.
                decimal ldLegMultiplier = mLegMarkets[piLeg].LegDefinition.LegMultiplier * (LegMarkets[piLeg].LegDefinition.LegSide == BuySell.Buy ? 1 : -1);
                foreach(decimal ldHighLowDifference in plCumulativeHighLowDifferences)
                {
                    loIntermediaryHighLowDifferences.Add(ldHighLowDifference + (ldLegMultiplier * plMarketPriceLimits[piLeg].HighPrice.Value));
                    loIntermediaryHighLowDifferences.Add(ldHighLowDifference + (ldLegMultiplier * plMarketPriceLimits[piLeg].LowPrice.Value));
                }
                loIntermediaryHighLowDifferences = loIntermediaryHighLowDifferences.Distinct().ToList();
                
                GetSpreadMarketPriceHighsLows(plMarketPriceLimits, ref loIntermediaryHighLowDifferences, piLeg);

                plCumulativeHighLowDifferences = loIntermediaryHighLowDifferences;
            }
            else
            {
                plCumulativeHighLowDifferences.Sort();
            }

            return plCumulativeHighLowDifferences.Count;
        }

        /// <summary>
        /// Computes the spread open price as the implied buy price of the leg open prices, using
        /// each leg's trade ratio and side from the definition. A leg with no open price or a zero
        /// open price means the result is null, since the quote count must equal the leg count.
        /// Exceptions are traced as warnings and also give null.
        /// </summary>
        Price? GetOpenPrice()
        {
            List<PriceQuote> loLegsOpenPriceQuotes;
            Price? lnLegOpenPrice;
            try
            {
                loLegsOpenPriceQuotes = new List<PriceQuote>();
                
                // Get the open price of each individual leg
                for (int loIndex = 0; loIndex < LegMarkets.Count; loIndex++)
                {
                    lnLegOpenPrice = mLegMarkets[loIndex].Market.GetHighLow().OpenPrice;
                    if (lnLegOpenPrice.GetValueOrDefault() != 0)
                    {
                        PriceQuote loPriceQuote = new PriceQuote(this, lnLegOpenPrice, SpreadDefinition.Legs[loIndex].TradeRatio, SpreadDefinition.Legs[loIndex].LegSide, QuoteType.None);
                        loLegsOpenPriceQuotes.Add(loPriceQuote);
                    }
                }

                if (loLegsOpenPriceQuotes.Count == mLegMarkets.Length)
                {
                    return PriceCalc.ComputeImpliedPrice(BuySell.Buy, loLegsOpenPriceQuotes.ToArray(), true);
                }
                else
                {
                    return null;
                }
            }
            catch (Exception loEx)
            {
                Tracing.WarnTrace("SpreaderMarket.GetOpenPrice(), Exception in computing strategy Open Price: [{0}] - Error [{1}]", MarketID, loEx.ToString());
                return null;
            }
        }

        /// <summary>
        /// Returns the stored spread settlement price, which stays Price.MinValue until
        /// GetSettlement stores a computed one.
        /// </summary>
        public Price? LastSettlement
        {
            get
            {
                if (moMarketSettlementMsg != null)
                {
                    return moMarketSettlementMsg.SettlementPrice;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// Reports the matcher's running traded volume, or 0 while no matcher exists.
        /// </summary>
        public int TotalTradedVolume
        {
            get
            {
                if (mTradeMatcher != null)
                {
                    return mTradeMatcher.TotalTradedVolume;
                }
                else
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// Stores the value and forwards it to the current matcher if one exists.
        /// </summary>
        public int ActualTotalTradedVolume
        {
            get
            {
                return miActualTotalTradedVolume;
            }
            set
            {
                miActualTotalTradedVolume = value;
                if (mTradeMatcher != null)
                {
                    mTradeMatcher.ActualTotalTradedVolume = value;
                }
            }
        }

        public DALLEDEX.T4Spreader.Defintion.SpreadDefinition SpreadDefinition
        {
            get { return mSpreaderContract.SpreadDefinition; }
        }

        public ConcurrentDictionary<string, MarketMode> MarketModeTracker
        {
            get { return mdMarketModeTracker; }
        }

        /// <summary>
        /// Looks up a mode in the shared tracker, so it also answers for this spread's own
        /// MarketID. A null ID gives NoMode and false instead of the exception a dictionary lookup
        /// would throw.
        /// </summary>
        public Boolean GetLegMarketMode(string psMarketID, out MarketMode psMode)
        {
            if (psMarketID == null)
            {
                psMode = MarketMode.NoMode;
                return false;
            }
            else
            {
                return mdMarketModeTracker.TryGetValue(psMarketID, out psMode);
            }
        }
        #endregion

        #region Public Properties

        internal IList<LegMarket> LegMarkets
        {
            get { return mLegMarkets; }
        }

        internal IPriceCalc PriceCalc
        {
            get
            {
                return moPricer;
            }
        }
        #endregion

        #region Chart Data Implementation

        /// <summary>
        /// Minimum milliseconds between posted depth messages, checked in ProcessImpliedDepth.
        /// FiveHundredMilliseconds, Buffer10Ms and Buffer20Ms give 100. Buffer5Ms and Realtime give
        /// 20. OneSecond and Buffer50Ms give 500. Any other buffer gives 0, which means no
        /// throttling.
        /// </summary>
        private int DepthBufferInterval
        {
            get
            {
                switch (DepthBuffer)
                {
                    case DepthBuffer.FiveHundredMilliseconds:
                    case DepthBuffer.Buffer10Ms:
                    case DepthBuffer.Buffer20Ms:
                        return 100;
                    case DepthBuffer.Buffer5Ms:
                    case DepthBuffer.Realtime:
                        return 20;
                    case DepthBuffer.OneSecond:
                    case DepthBuffer.Buffer50Ms:
                        return 500;
                    default:
                        return 0;
                }
            }
        }

        /// <summary>
        /// Starts a chart data request on a thread-pool thread and returns it at once so the caller
        /// can track completion through the callback. A disabled market gets null and no request is
        /// queued.
        /// </summary>
        public override IChartDataRequest BeginRequestChartData(DateTime pdStartDate, DateTime pdtEndDate, DateTime pdtStartTime, DateTime pdtEndTime, ChartDataType penDataType, ChartDataRequestApplication penRequestingApp, IChartDataRequest.ChartDataCompleteEventHandler poCallback)
        {
            if (mEnabled)
            {
                SpreaderChartDataBatchRequest req = new SpreaderChartDataBatchRequest(this, penDataType, pdStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingApp, poCallback);
                ThreadPool.QueueUserWorkItem(state => req.ProcessRequest());
                return req;
            }
            else
            {
                Tracing.InfoTrace("SpreaderMarket.BeginRequestChartData(), [{0}], This market is disabled.", mDescription);
                return null;
            }
        }
        /// <summary>
        /// Same as the overload above, but without separate start and end time-of-day bounds.
        /// </summary>
        public override IChartDataRequest BeginRequestChartData(DateTime pdtStartDate, DateTime pdtEndDate, ChartDataType penDataType, ChartDataRequestApplication penRequestingApp, IChartDataRequest.ChartDataCompleteEventHandler poCallback)
        {
            if (mEnabled)
            {
                SpreaderChartDataBatchRequest req = new SpreaderChartDataBatchRequest(this, penDataType, pdtStartDate, pdtEndDate, penRequestingApp, poCallback);
                ThreadPool.QueueUserWorkItem(state => req.ProcessRequest());
                return req;
            }
            else
            {
                Tracing.InfoTrace("SpreaderMarket.BeginRequestChartData(), [{0}], This market is disabled.", mDescription);
                return null;
            }
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Switches between subscribed and unsubscribed states from mEnabled and DepthBuffer. Each
        /// leg is first subscribed at the mapped rate with ten levels, or at DepthBuffer.None when
        /// disabled or when no buffer is wanted. Unsubscribing clears mIsSubscribed and stops any
        /// live threads. Subscribing starts a thread only when its field is null, so a second call
        /// with threads running just logs the mode. mIsSubscribed is set last, after both threads
        /// have been started.
        /// </summary>
        protected override void SubscribeToDepth()
        {
            Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(), Invoked. [{0}], CurrentBuffer: {1}, Levels: {2}, Enabled: {3}, IsSubscribed: {4}, Disposed: {5}", 
                mDescription, DepthBuffer, DepthLevels, mEnabled.ToString(), mIsSubscribed.ToString(), mDisposed.ToString());

            foreach (LegMarket loLegMarket in mLegMarkets)
            {
                if (mEnabled == false || DepthBuffer == DepthBuffer.None)
                {
                    loLegMarket.Market.DepthSubscribe(DepthBuffer.None, (DepthLevels)mMaxDepthLevels);
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth().UnSubscribeLeg, [{0}] of Strategy Market [{1}] StrategyID [{2}] Strategy [{3}]", 
                        loLegMarket.Market.MarketID, 
                        mDescription, 
                        SpreadDefinition.SyntheticID, 
                        SpreadDefinition.Description);
                }
                else
                {
                    loLegMarket.Market.DepthSubscribe(SubscriptionRateBuffer, (DepthLevels)mMaxDepthLevels);
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth().SubscribeLeg, [{0}] of Strategy Market [{1}] Subscription Rate [{2}] Threading Model [{3}] StrategyID [{4}] Strategy [{5}]", 
                        loLegMarket.Market.MarketID, 
                        mDescription, 
                        SubscriptionRate.ToString(),
                        miDefinedTimerProcessingSampleRate == 0 ? "Asynchronous" : "Timer Sampled (" + miDefinedTimerProcessingSampleRate.ToString() + " ms)",
                        SpreadDefinition.SyntheticID,
                        SpreadDefinition.Description);
                }
            }

            // This condition is checked again after the leg loop because the same flags also
            // decide whether the worker threads run.
            if (mEnabled == false || DepthBuffer == DepthBuffer.None)
            {
                // Clearing the flag before the joins lets the woken loops exit instead of
                // processing again.
                mIsSubscribed = false;
                if ((mDepthThread != null) && mDepthThread.IsAlive)
                {
                    WaitDepthUpdateThreadTermination();
                    mDepthThread = null;
                    // With the depth thread stopped, the counter starts over. The pending book's
                    // tag is put back to 0 so a restarted thread merges it again as new content.
                    mMsgSequence = 0;
                    if (mPendingDepth != null)
                    {
                        mPendingDepth.TagData.set_Tag("SeqNum", 0);
                    }
                }
                if ((mTradeThread != null) && mTradeThread.IsAlive)
                {
                    WaitTradeThreadTermination();
                    mTradeThread = null;
                }
            }
            else
            {
                // The mode is read here without posting; only the log lines below use it.
                MarketMode loMode = GetSpreaderMarketMode("SpreaderMarket::SubscribeToDepth", false, false);
                if (mDepthThread == null)
                {
                    if (Tracing.TraceData)
                    {
                        Tracing.InfoTrace("SpreaderMarket::SubscribeToDepth, Performance before start of depth update thread - Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] {4}",
                            HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), Display.Description(true), MarketID, GetHashCode(), moPerformanceSnapshot.GetCurrentPerformance());
                    }
                    // The event is created before the thread starts, so the first SetPendingDepth
                    // after handlers are attached finds a non-null event to set.
                    mDepthUpdateSyncEvent = new AutoResetEvent(false);
                    // The thread's own body attaches the leg depth handlers. No leg depth reaches
                    // this market until the thread has started.
                    mDepthThread = new Thread(x => OnDepthUpdateThread());
                    // Background threads do not keep the process alive if Dispose is never called.
                    mDepthThread.IsBackground = true;
                    mDepthThread.Name = Display.Description(true);
                    mDepthThread.Start();
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Started Depth Update Thread for [{0}]. Threading Model [{1}]. ThreadId [{2}]", mDescription,
                        miDefinedTimerProcessingSampleRate == 0 ? "Asynchronous" : "Timer Sampled (" + miDefinedTimerProcessingSampleRate.ToString() + " ms)", mDepthThread.ManagedThreadId.ToString());
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Spread Mode at start of Depth Update Thread [{0}] [{1}]", loMode, mDescription);
                }
                else
                {
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Spread Mode with a subscribed/working Depth Update Thread [{0}] [{1}]", loMode, mDescription);
                }

                if (mTradeThread == null)
                {
                    if (Tracing.TraceData)
                    {
                        Tracing.InfoTrace("SpreaderMarket::SubscribeToDepth, Performance before start of trade thread - Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] {4}",
                            HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), Display.Description(true), MarketID, GetHashCode(), moPerformanceSnapshot.GetCurrentPerformance());
                    }
                    // The trade thread creates the matcher and attaches the leg trade handler
                    // itself, so leg trades before it starts are not matched.
                    mTradeSyncEvent = new AutoResetEvent(false);
                    mTradeThread = new Thread(x => OnTradeThread());
                    mTradeThread.IsBackground = true;
                    mTradeThread.Name = Display.Description(true);
                    mTradeThread.Start();

                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Started Trade Thread for [{0}] [{1}]. ThreadId [{2}] Matching Interval [{3} ms], EnableDueToSpreadMatching [{4}]", mDescription, MarketID, mTradeThread.ManagedThreadId.ToString(),
                        SpreadDefinition != null ? SpreadDefinition.QuotationPricingParameters.TradeMatchingInterval : 0,
                        SpreadDefinition != null ? SpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching : false);
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Spread Mode at start of Trade Thread [{0}] [{1}]", loMode, mDescription);
                }
                else
                {
                    Tracing.InfoTrace("SpreaderMarket.SubscribeToDepth(). Spread Mode with a subscribed/working Trade Thread [{0}] [{1}]", loMode, mDescription);
                }   
                // Set after the threads start. A depth loop that runs before this keeps looping
                // without processing until the flag becomes true.
                mIsSubscribed = true;
            }
        }
        protected override void SubscribeToMBO()
        {
            // Do nothing since MBO is not relavant for a spread
        }

        /// <summary>
        /// Handles a details change for this spread. Disabled details disable the market. Otherwise
        /// the market is disabled (legs unsubscribed, threads stopped, depth cleared), re-enabled,
        /// reinitialized from the new leg list, resubscribed when the host is connected, given a
        /// forced mode post and announced through MarketDetailsUpdate. An exception from
        /// InitializeMarket propagates out of this method.
        /// </summary>
        protected override void OnProcessDetails()
        {
            if (mSpreaderContract != null)
            {
                MarketMode lMarketModeAtDetailsChange = GetSpreaderMarketMode("SpreaderMarket::OnProcessDetails", false, false);
                Tracing.InfoTrace("SpreaderMarket.OnProcessDetails(), Market details updated. Exchg: {0}, Contract: {1}, MarketID: {2}, Descr: {3}, Enabled: {4} Mode at details change: {5}",
                    moDetails.ExchangeID, moDetails.ContractID, moDetails.MarketID, moDetails.Description, !moDetails.Disabled, lMarketModeAtDetailsChange);
                if (moDetails.Disabled)
                {
                    Spreader.moSpreaderOperations.LabelWithNotification("SpreadMarket [" + moDetails.MarketID + "] - " + string.Format("Market details disable. Exchg ({0}) Contract ({1}) Descr ({2}) Enabled ({3}) Mode ({4})",
                        moDetails.ExchangeID, moDetails.ContractID, moDetails.Description, !moDetails.Disabled, lMarketModeAtDetailsChange));

                    Tracing.InfoTrace("SpreaderMarket.OnProcessDetails(), [{0}], Disabling market.", mDescription);

                    DisableMarket();
                }
                else
                {
                    Spreader.moSpreaderOperations.LabelWithNotification("SpreadMarket [" + moDetails.MarketID + "] - " + string.Format("Market details update. Exchg ({0}) Contract ({1}) Descr ({2}) Enabled ({3}) Mode ({4})",
                        moDetails.ExchangeID, moDetails.ContractID, moDetails.Description, !moDetails.Disabled, lMarketModeAtDetailsChange));

                    Tracing.InfoTrace("SpreaderMarket.OnProcessDetails(), [{0}], Updating details.", mDescription);
                    // Disabling first stops both threads and unsubscribes the legs, so the
                    // reinitialization below does not race with running workers.
                    DisableMarket();
                    mEnabled = true;
                    if (mSpreaderContract != null)
                    {
                        ClearDepth();
                        // Rebuilds mLegMarkets from moDetails, replacing the leg array that the
                        // threads, once restarted, will attach to.
                        InitializeMarket();
                        if (Spreader.Host.IsConnected)
                        {
                            SubscribeToDepth();
                        }
                        // Posts the spread mode unconditionally (force) unless it is Suspended or
                        // NoMode, which PostSpreadMarketMode never posts.
                        MarketMode loMarketModeAtReinitialization = GetSpreaderMarketMode("SpreaderMarket::OnProcessDetails", true, true);
                        Spreader.moSpreaderOperations.Label(string.Format("SpreaderMarket.OnProcessDetails(), Market details update. Reinitialization. Exchg: {0}, Contract: {1}, MarketID: {2}, Descr: {3}, Enabled: {4} Mode at reinitialization: {5}",
                            moDetails.ExchangeID, moDetails.ContractID, moDetails.MarketID, moDetails.Description, !moDetails.Disabled, loMarketModeAtReinitialization));

                        UpdateMarketDetails();
                    }
                }
            }
        }

        /// <summary>
        /// Rejects an order action when the market is disabled, or when any leg is missing or
        /// cannot take the order type its leg definition requires. LimitIC and unknown types map to
        /// ImmediateAndCancel, Limit to Limit and Market to Market. The first failing leg adds one
        /// exception-level message and stops the check, so at most one message is added per call.
        /// </summary>
        protected override void OnValidate(OrderAction poAction)
        {
            if (!mEnabled)
            {
                poAction.ValidationMessages.Add(ValidationMessage.ValidationType.SpreaderMarketNotAvailable, "Market not available.", ValidationMessage.ValidationLevelType.Exception);
            }
            else
            {
                for (int legIndex = 0; legIndex < moDetails.Legs.Count; legIndex++)
                {
                    var detailsLegItem = moDetails.Legs[legIndex];
                    if ((detailsLegItem != null) && (!string.IsNullOrWhiteSpace(detailsLegItem.MarketID)))
                    {
                        // Legs are resolved again from the contract here rather than taken from
                        // mLegMarkets, so validation reflects the contract's current leg
                        // definitions.
                        LegMarket leg = mSpreaderContract.GetUnderlyingMarket(detailsLegItem.MarketID);
                        if (leg != null)
                        {
                            OrderType loOrderType;
                            switch (leg.LegDefinition.OrderType)
                            {
                                case StrategyOrderType.LimitIC:
                                    loOrderType = OrderType.ImmediateAndCancel;
                                    break;
                                case StrategyOrderType.Limit:
                                    loOrderType = OrderType.Limit;
                                    break;
                                case StrategyOrderType.Market:
                                    loOrderType = OrderType.Market;
                                    break;
                                default:
                                    loOrderType = OrderType.ImmediateAndCancel;
                                    break;
                            }

                            if (!leg.Market.IsOrderTypeSupported(loOrderType))
                            {
                                Tracing.ErrorTrace("SpreaderMarket.OnValidate(), [{0}], Leg market [{1}] does not support IC orders.", mDescription, detailsLegItem.MarketID);
                                poAction.ValidationMessages.Add(ValidationMessage.ValidationType.SpreaderLegMarketDoesNotSupportICOrders, "One or more leg markets do not support required order type.", ValidationMessage.ValidationLevelType.Exception);
                                return;
                            }
                        }
                        else
                        {
                            Tracing.ErrorTrace("SpreaderMarket.OnValidate(), [{0}], Unable to load leg market [{1}]", mDescription, detailsLegItem.MarketID);
                            poAction.ValidationMessages.Add(ValidationMessage.ValidationType.SpreaderLegmarketUnavailable, "One or more leg markets not available.", ValidationMessage.ValidationLevelType.Exception);
                            return;
                        }
                    }
                    else
                    {
                        Tracing.ErrorTrace("SpreaderMarket.OnValidate(), [{0}], Missing leg definition [{1}]", mDescription, legIndex);
                        poAction.ValidationMessages.Add(ValidationMessage.ValidationType.SpreaderLegmarketUnavailable, "One or more leg markets not available.", ValidationMessage.ValidationLevelType.Exception);
                        return;
                    }
                }
            }
        }

        #endregion

        #region Definition handlers

        /// <summary>
        /// Applies changes from a global definition update when it is an Updated event and its
        /// SyntheticID matches this spread's definition. It copies sampling rate, subscription
        /// rate, trade matching interval and the due-to-spread flag. Matcher settings are copied
        /// only while a matcher exists, and a matcher created later takes its settings from its own
        /// construction. The new sampling rate switches the depth thread between timer and
        /// asynchronous mode on its next loop pass.
        /// </summary>
        private void DefinitionsUpdatedHandler(object sender, DefinitionsUpdatedEventArgs poEventArgs)
        {
            if (poEventArgs != null && poEventArgs.Update == DefinitionsUpdatedEventArgs.UpdateType.Updated)
            {
                SpreadDefinition loDefinition = poEventArgs.Definition;
                // poEventArgs.Definition is dereferenced without a null check, so an Updated event
                // must carry a definition.
                if (loDefinition.SyntheticID == SpreadDefinition.SyntheticID)
                {
                        if (loDefinition.QuotationPricingParameters.SamplingRate != miDefinedTimerProcessingSampleRate)
                        {
                            Tracing.InfoTrace("SpreaderMarket::DefinitionsUpdatedHandler, Market [{0}] of Strategy [{1}] Changed Sampling Rate from [{2}] to [{3}] ms. New Threading Model [{4}]", Display.Description(true), loDefinition.Description, 
                                SamplingRate.ToString(), loDefinition.QuotationPricingParameters.SamplingRate.ToString(), loDefinition.QuotationPricingParameters.SamplingRate == 0 ? "Asynchronous" : "Timer Sampled (" + loDefinition.QuotationPricingParameters.SamplingRate.ToString() + " ms)");
                            miDefinedTimerProcessingSampleRate = loDefinition.QuotationPricingParameters.SamplingRate;
                        }
                        if (loDefinition.QuotationPricingParameters.SubscriptionRate != mLegSubscriptionRate)
                        {
                        Tracing.InfoTrace("SpreaderMarket::DefinitionsUpdatedHandler, Market [{0}] of Strategy [{1}] Changed Subcription Rate from [{2}] to [{3}]. Threading Model [{4}]", Display.Description(true), loDefinition.Description, 
                            SubscriptionRate.ToString(), loDefinition.QuotationPricingParameters.SubscriptionRate.ToString(), miDefinedTimerProcessingSampleRate == 0 ? "Asynchronous" : "Timer Sampled (" + miDefinedTimerProcessingSampleRate.ToString() + " ms)");
                        // Leg subscriptions are not redone here; the new rate applies at the next
                        // SubscribeToDepth or leg subscription check.
                        mLegSubscriptionRate = loDefinition.QuotationPricingParameters.SubscriptionRate;
                        }
                        if ((TradeMatcher != null) && loDefinition.QuotationPricingParameters.TradeMatchingInterval != TradeMatcher.TradeMatchingInterval)
                        {
                            Tracing.InfoTrace("SpreaderMarket::DefinitionsUpdatedHandler, Market [{0}] of Strategy [{1}] Changed Trade Matching Interval from [{2}] to [{3}]", Display.Description(true), loDefinition.Description,
                                TradeMatcher.TradeMatchingInterval.ToString(), loDefinition.QuotationPricingParameters.TradeMatchingInterval);
                            TradeMatcher.TradeMatchingInterval = loDefinition.QuotationPricingParameters.TradeMatchingInterval;
                        }
                        if ((TradeMatcher != null) && (loDefinition.QuotationPricingParameters.EnableDueToSpreadMatching != TradeMatcher.EnableDueToSpreadMatching))
                        {
                            Tracing.InfoTrace("SpreaderMarket::DefinitionsUpdatedHandler, Market [{0}] of Strategy [{1}] Changed enable of leg trades due to spreads from [{2}] to [{3}]", Display.Description(true), loDefinition.Description,
                                TradeMatcher.EnableDueToSpreadMatching.ToString(), loDefinition.QuotationPricingParameters.EnableDueToSpreadMatching);
                            TradeMatcher.EnableDueToSpreadMatching = loDefinition.QuotationPricingParameters.EnableDueToSpreadMatching;
                        }
                }
            }
        }
        #endregion

        #region Contract event handlers

        /// <summary>
        /// When the contract's leg definitions change, each leg whose ContractID and MarketID match
        /// is rewrapped with the new definition but keeps its Market. The array slot and the
        /// MarketID map are updated together so both lookups return the same wrapper. Legs with no
        /// match keep their old definition, and an empty list changes nothing.
        /// </summary>
        private void ContractUpdatedLegHandler(object sender, SpreadDefinition poDef)
        {
            if (poDef.Legs.Count > 0)
            {
                foreach (SpreadLegDefinition sld in poDef.Legs)
                {
                    for (int liLegIndex = 0; liLegIndex < mLegMarkets.Length; liLegIndex++)
                    {
                        if ((mLegMarkets[liLegIndex].LegDefinition.ContractID == sld.ContractID) &&
                            (mLegMarkets[liLegIndex].LegDefinition.MarketID == sld.MarketID))
                        {
                            mLegMarkets[liLegIndex] = new LegMarket(sld, mLegMarkets[liLegIndex].Market);
                            mLegMarketsByMarketID[sld.MarketID] = mLegMarkets[liLegIndex];
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the last space-separated word of the current description and prefixes it with the
        /// new definition's description. For example, "Old Spread 7" becomes "&lt;new
        /// description&gt; 7". A description without a space is left unchanged. Sampling and
        /// subscription rates are then copied if they differ.
        /// </summary>
        private void ContractUpdatedHandler(object sender, SpreadDefinition poDef)
        {
            var loDesc = mDescription.Split(' ');
            if (loDesc.Length > 1)
            {
                var lsSocket = loDesc[(loDesc.Length - 1)];
                mDescription = poDef.Description + " " + lsSocket;
                // The base details object is updated too, so InitializeMarket, which reads
                // moDetails.Description, keeps the new text.
                moDetails.Description = mDescription;
            }
            if (poDef.QuotationPricingParameters.SamplingRate != SamplingRate)
            {
                Tracing.InfoTrace("SpreaderMarket::ContractUpdatedHandler, Changed Sampling Rate from [{0}] to [{1}] ms", SamplingRate.ToString(), poDef.QuotationPricingParameters.SamplingRate.ToString() );
                SamplingRate = poDef.QuotationPricingParameters.SamplingRate;
            }

            if (poDef.QuotationPricingParameters.SubscriptionRate != SubscriptionRate)
            {
                Tracing.InfoTrace("SpreaderMarket::ContractUpdatedHandler, Changed Subscription Rate from [{0}] to [{1}]", SubscriptionRate.ToString(), poDef.QuotationPricingParameters.SubscriptionRate.ToString());
                SubscriptionRate = poDef.QuotationPricingParameters.SubscriptionRate;
            }
        }

        #endregion

        #region Underlying (leg) market event handlers

        /// <summary>
        /// When a leg's details change, the spread details are rebuilt from the current legs and
        /// posted to the host without depth tracing.
        /// </summary>
        private void Leg_MarketDetails(Market poMarket)
        {
            if (!(mDisposed) && mEnabled)
            {
                MsgMarketDetails lMsg = MarketBuilder.CreateMarketDetails(MarketID, mSpreaderContract, mLegMarkets);
                PostMessageToHost(lMsg, false, false);
            }
        }

        /// <summary>
        /// Called when a leg recomputes its depth subscription. For a known leg of a subscribed,
        /// enabled and undisposed spread, it combines this spread's buffer and ten levels with the
        /// values already requested through DepthSubscribeAtLeast. The results are written back
        /// through the ref parameters. Other cases leave the parameters untouched.
        /// </summary>
        private void Leg_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
        {
            if (!(mDisposed) && mEnabled)
            {
                if (mLegMarketsByMarketID.ContainsKey(poMarket.MarketID))
                {
                    if (mIsSubscribed)
                    {
                        penDepthBuffer = poMarket.DepthSubscribeAtLeast(SubscriptionRateBuffer, penDepthBuffer);
                        penDepthLevels = poMarket.DepthSubscribeAtLeast((DepthLevels)mMaxDepthLevels, penDepthLevels);
                    }
                }
            }
        }

        /// <summary>
        /// Clears the cached high and low so GetSpreadPriceLimits recomputes from the leg limits,
        /// then stores the result. If that call fails it returns null, which replaces the cached
        /// object.
        /// </summary>
        private void Leg_MarketPriceLimits(Market poMarket, MarketPriceLimits poPriceLimits)
        {
            if (!(mDisposed) && mEnabled)
            {
                mSpreadMarketPriceLimits.LowPrice = null;
                mSpreadMarketPriceLimits.HighPrice = null;
                mSpreadMarketPriceLimits = GetSpreadPriceLimits();
            }
        }

        /// <summary>
        /// Recomputes the implied open price on each leg high/low event and keeps it only when
        /// every leg has a nonzero open and the value differs from the stored one. A null result
        /// leaves the previous open price in place.
        /// </summary>
        private void Leg_MarketHighLow(Market poMarket, MarketHighLow poHighLow)
        {
            if (!(mDisposed) && mEnabled)
            {
                Price ? loOpenPrice = GetOpenPrice();

                if (loOpenPrice.HasValue)
                {
                    if (!moOpenPrice.HasValue || moOpenPrice.Value != loOpenPrice.Value)
                    {
                        moOpenPrice = loOpenPrice;
                        Tracing.InfoTrace("SpreaderMarket::Leg_MarketHighLow, Strategy Market [" + Display.Description(true) + "] Persisted Open Price [" + loOpenPrice.ToString() + "] Time [" + poHighLow.Time.ToString() + "]");
                    }
                }
            }
        }

        /// <summary>
        /// Tracks leg settlements and recomputes the spread settlement when one changes. A known
        /// leg is updated only for a nonzero price that differs from the stored one. A leg seen for
        /// the first time is stored whatever its price. Both paths call GetSettlement with posting
        /// on, which posts only when the spread price actually changes.
        /// </summary>
        private void Leg_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
        {
            if (!(mDisposed) && mEnabled)
            {
                if (mLegSettlements.ContainsKey(poMarket.MarketID))
                {
                    if ((poSettlement.Price.GetValueOrDefault() != 0) && (mLegSettlements[poMarket.MarketID].Price.GetValueOrDefault() != poSettlement.Price.GetValueOrDefault()))
                    {
                        mLegSettlements[poMarket.MarketID] = poSettlement;
                        Tracing.InfoTrace("SpreaderMarket::Leg_MarketSettlement, Leg Market Settlement Update. Exchg: {0}, Contract: {1}, MarketID: {2}, " +
                            "Time[{3}] Last Settlement: [{4}]",
                            poMarket.Exchange.ExchangeID, poMarket.Contract.ContractID, poMarket.MarketID, 
                            poSettlement.Time.ToString(), poSettlement.Price.GetValueOrDefault().ToString());
                        GetSettlement(true);
                    }
                }
                else
                {
                    mLegSettlements[poMarket.MarketID] = poSettlement;
                    Tracing.InfoTrace("SpreaderMarket::Leg_MarketSettlement, Leg Market Settlement Added. Exchg: {0}, Contract: {1}, MarketID: {2}, " +
                        "Time[{3}] Last Settlement: [{4}]",
                        poMarket.Exchange.ExchangeID, poMarket.Contract.ContractID, poMarket.MarketID, 
                        poSettlement.Time.ToString(), poSettlement.Price.GetValueOrDefault().ToString());
                    GetSettlement(true);
                }
            }
        }

        /// <summary>
        /// Turns a leg trade into a TradeHistoryItem, using the contract's trade date for the trade
        /// time and 0 when the price is missing. The item is handed to the matcher and the trade
        /// thread is woken. Without a matcher, leg trades are dropped.
        /// </summary>
        private void Leg_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
        {
            if (!(mDisposed) && mEnabled)
            {
                if (mTradeMatcher != null)
                {
                    if (Tracing.TraceData)
                    {
                        moUpdateSampler._ReceivedTradeUpdates += 1;
                    }
                    mTradeMatcher.ProcessLegTrade(new TradeHistoryItem(poMarket, poMarket.Contract.TradeDate.GetTradeDate(poTrade.Time), poTrade.Time, poTrade.LastTrade.Price.GetValueOrDefault(),
                        poTrade.LastTrade.Volume, false, 0));

                    if (mTradeSyncEvent != null)
                    {
                        mTradeSyncEvent.Set();
                    }
                }
            }

        }

        /// <summary>
        /// Recomputes the whole implied book on the leg's event thread for every leg depth update,
        /// except for option legs, which are skipped. Bids are rounded down and offers up to this
        /// market's tick. The mode is computed with posting enabled, so a mode change is posted
        /// from here. The message is tagged 0 to mark it as new for ProcessImpliedDepth, then
        /// offered to SetPendingDepth, which keeps it only if it differs from the current pending
        /// book.
        /// </summary>
        private void Leg_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            var lbContractTypeSupported = false;
            if (poMarket.ContractType != ContractType.Option)
            {
                lbContractTypeSupported = true;
            }

            if (lbContractTypeSupported == true)
            {
                if (DepthBuffer != DepthBuffer.None && mEnabled && !mDisposed)
                {
                    DepthCalc2 loDepthCalc2 = new DepthCalc2(this);
                    loDepthCalc2.CalcImpliedDepth(mMaxDepthLevels, SpreadDefinition);

                    MsgMarketDepthD loMsgMarketDepth2 = new MsgMarketDepthD();
                    MsgMarketDepthD.DepthData loMsgMarketDepth2Depth = loMsgMarketDepth2.GetDepth();
                    MsgMarketDepthD.ModeData loMsgMarketDepth2Mode = loMsgMarketDepth2.GetMode();

                    loMsgMarketDepth2.TagData.set_Tag("SeqNum", 0);
                    loMsgMarketDepth2Mode.Mode = GetSpreaderMarketMode("SpreaderMarket::Leg_MarketDepthUpdate", true, false);

                    foreach (PriceQuote loPq in loDepthCalc2.ImpliedBids)
                    {
                        // Rounding bids down and offers up keeps each rounded price at or inside
                        // the computed implied price for its side.
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundDown(this);
                        loMsgMarketDepth2Depth.Bids.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    foreach (PriceQuote loPq in loDepthCalc2.ImpliedOffers)
                    {
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundUp(this);
                        loMsgMarketDepth2Depth.Offers.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    SetPendingDepth(loMsgMarketDepth2);
                }
            }
        }
        #endregion

        #region Private Implementation methods and properties

        #region Directly related to events (depth update-related) methods and properties

        /// <summary>
        /// Reports a depth price out of range. The first time a definition hash plus legend is
        /// seen, a notification with the definition XML is posted asynchronously and the trace
        /// counter is reset. Up to 100 warnings with the leg quotes then follow. A pricing event is
        /// raised on every call: UnderLimit when the price is below Int32.MinValue, otherwise
        /// OverLimit. Exceptions are traced under the same cap.
        /// </summary>
        void ProcessDepthPricingEvent(PriceQuote poPriceQuote, DepthCalc2 poCalc, string psLegend = "", PriceQuote[] pPriceQuotes = null)
        {
            try
            {
                // The key uses the definition's hash code, so two markets of the same definition
                // share one notification.
                var lsHashCode = mSpreaderContract.SpreadDefinition.GetHashCode().ToString();
                if (mdPricingEvent.ContainsKey(lsHashCode + psLegend) == false)
                {
                    Spreader.SpreaderHost.PostMessage(moSpreaderNotification.LabelWithNotification(
                        "Pricing Event: Strategy [" + SpreadDefinition.Description + "] Market [" + MarketID + "] exceeded pricing boundaries. " +
                        "Legend [" + psLegend + "] " +
                        "Price [" + poPriceQuote.Price.Value.ToString() + "] " +
                        "Code [" + lsHashCode + "] " +
                        "Definition: <xml>" + mSpreaderContract.SpreadDefinition.ToXML() + "</xml>"),
                        MessagePost.Asynchronous);

                    mdPricingEvent[lsHashCode + psLegend] = true;
                    miDepthPricingEventsCount = 0;
                }

                if (miDepthPricingEventsCount < 100)
                {
                    var lsLegTrades = "";
                    if (poCalc != null)
                    {
                        // When a calculator is given, the leg quotes behind this price and side
                        // come from it; otherwise the explicit quote array is used, and with
                        // neither the leg list is empty.
                        PriceQuote[] loQuotes = poCalc.GetUnderlyingQuotes(poPriceQuote.Price, poPriceQuote.Side);
                        foreach (var lPq in loQuotes)
                        {
                            lsLegTrades += (lPq.Price.Value.ToString() + "|");
                        }
                        lsLegTrades = lsLegTrades.TrimEnd('|');
                    }
                    else
                    {
                        if (pPriceQuotes != null)
                        {
                             foreach (var lPq in pPriceQuotes)
                             {
                                lsLegTrades += (lPq.Price.Value.ToString() + "|");
                             }
                             lsLegTrades = lsLegTrades.TrimEnd('|');
                        }
                    }
                    
                    Tracing.WarnTrace("SpreaderMarket.ProcessDepthPricingEvent, Strategy [" + SpreadDefinition.Description + "] Market [" + Display.Description(true) + "] " + psLegend + " Price [" + poPriceQuote.Price.Value.ToString() +
                       "] exceeded rounding range. LegQuotes [" + lsLegTrades + "] Code [" + lsHashCode + "] " );
                    miDepthPricingEventsCount += 1;
                }

                Spreader.RaisePricingEvent((poPriceQuote.Price.Value < Int32.MinValue) ? PricingEventArgs.EventType.UnderLimit : PricingEventArgs.EventType.OverLimit,
                    mSpreaderContract.SpreadDefinition.SyntheticID, MarketID, null, mSpreaderContract.SpreadDefinition.GetHashCode());
            }
            catch (Exception Ex)
            {
                if (miDepthPricingEventsCount < 100)
                {
                    Tracing.WarnTrace("SpreaderMarket::ProcessDepthPricingEvent, Strategy [{0}] Market [{1}] Code [{2}] Exception [{3}]",
                        SpreadDefinition.Description, MarketID, mSpreaderContract.SpreadDefinition.GetHashCode().ToString(), Ex.ToString());
                    miDepthPricingEventsCount += 1;
                }
            }
        }

        /// <summary>
        /// Decides whether a newly computed book replaces mPendingDepth. An empty book is ignored.
        /// The candidate wins when there is no pending book, when the bid or offer level counts
        /// differ, or when any level's price or volume differs. For example, pending bids [(100,5)]
        /// against candidate bids [(100,6)] replace on the volume. An identical book returns false
        /// without waking the thread. In asynchronous mode a replacement sets the depth event; in
        /// timer mode the next timed pass picks it up.
        /// </summary>
        private bool SetPendingDepth(MsgMarketDepthD poCandidatePendingDepth)
        {
            MsgMarketDepthD.DepthData loCandidatePendingDepthData = poCandidatePendingDepth.GetDepth();
            if (Tracing.TraceData)
            {
                moUpdateSampler._ReceivedDepthUpdates += 1;
            }
            if (loCandidatePendingDepthData.Bids.Count > 0 || loCandidatePendingDepthData.Offers.Count > 0)
            {
                if (mPendingDepth == null)
                {
                    mPendingDepth = poCandidatePendingDepth;
                    if (Tracing.TraceData)
                    {
                        moUpdateSampler._ProcessedDepthUpdates += 1;
                    }
                    if (miDefinedTimerProcessingSampleRate == 0)
                    {
                        if (mDepthUpdateSyncEvent != null)
                        {
                            mDepthUpdateSyncEvent.Set();
                        }
                    }
                    return true;
                }
                else
                {
                    MsgMarketDepthD.DepthData loCurrentPendingDepthData = mPendingDepth.GetDepth();
                    // Counts are compared first so the per-level loops below can index both books
                    // with the same index without going out of range.
                    if (loCurrentPendingDepthData.Bids.Count != loCandidatePendingDepthData.Bids.Count ||
                        loCurrentPendingDepthData.Offers.Count != loCandidatePendingDepthData.Offers.Count)
                    {
                        mPendingDepth = poCandidatePendingDepth;
                        if (Tracing.TraceData)
                        {
                            moUpdateSampler._ProcessedDepthUpdates += 1;
                        }
                        if (miDefinedTimerProcessingSampleRate == 0)
                        {
                            if (mDepthUpdateSyncEvent != null)
                            {
                                mDepthUpdateSyncEvent.Set();
                            }
                        }
                        return true;
                    }

                    for (int r = 0; r < loCurrentPendingDepthData.Bids.Count; r++)
                    {
                        if (loCurrentPendingDepthData.Bids[r].Price != loCandidatePendingDepthData.Bids[r].Price ||
                            loCurrentPendingDepthData.Bids[r].Volume != loCandidatePendingDepthData.Bids[r].Volume)
                        {
                            mPendingDepth = poCandidatePendingDepth;
                            if (Tracing.TraceData)
                            {
                                moUpdateSampler._ProcessedDepthUpdates += 1;
                            }
                            if (miDefinedTimerProcessingSampleRate == 0)
                            {
                                if (mDepthUpdateSyncEvent != null)
                                {
                                    mDepthUpdateSyncEvent.Set();
                                }
                            }
                            return true;
                        }
                    }
                    for (int r = 0; r < loCurrentPendingDepthData.Offers.Count; r++)
                    {
                        if (loCurrentPendingDepthData.Offers[r].Price != loCandidatePendingDepthData.Offers[r].Price ||
                            loCurrentPendingDepthData.Offers[r].Volume != loCandidatePendingDepthData.Offers[r].Volume)
                        {
                            mPendingDepth = poCandidatePendingDepth;
                            if (Tracing.TraceData)
                            {
                                moUpdateSampler._ProcessedDepthUpdates += 1;
                            }
                            if (miDefinedTimerProcessingSampleRate == 0)
                            {
                                if (mDepthUpdateSyncEvent != null)
                                {
                                    mDepthUpdateSyncEvent.Set();
                                }
                            }
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Reports a pricing problem keyed by this market's hash, event type, quotation method and
        /// legend. A new key posts a notification, writes one warning and starts its counter at 0.
        /// Calls with counts 0 to 99 trace and raise a pricing event. The call at count 100 writes
        /// a cap message and moves the count to 101. Later calls for that key do nothing visible.
        /// For example, the 102nd call for a key is silent.
        /// </summary>
        public void ProcessGenericPricingEvent(PricingEventArgs.EventType penEventType,
            QuotationMethod penQuotationMethod,
            decimal pdecImpliedPrice,
            decimal pdecSecondaryTerm,
            string psLegend = "")
        {
            String lsHashCode = GetHashCode().ToString();
            String lsKey = lsHashCode + penEventType.ToString() + penQuotationMethod.ToString() + psLegend;
            try
            {

                if (mdPricingEvent.ContainsKey(lsKey) == false)
                {
                    Spreader.SpreaderHost.PostMessage(moSpreaderNotification.LabelWithNotification(
                        "Pricing Event: New Type [" + penEventType.ToString() +
                        "] QuotationMethod [" + penQuotationMethod.ToString() + "] Market [" + MarketID + "] " +
                        "Legend [" + psLegend + "] " +
                        "ImpliedPrice [" + pdecImpliedPrice.ToString() + "] " +
                        "SecondaryTerm [" + pdecSecondaryTerm.ToString() + "] " +
                        "MarketHashCode [" + lsHashCode + "]"  ),
                        MessagePost.Asynchronous);

                    Tracing.WarnTrace("SpreaderMarket.ProcessGenericPricingEvent, Pricing Event: New Type [" + penEventType.ToString() +
                        "] Market [" + MarketID + "] Legend [" + psLegend + "] ImpliedPrice [" + pdecImpliedPrice.ToString() + "] SecondaryTerm [" + pdecSecondaryTerm.ToString() + "] MarketHashCode [" + lsHashCode + "]");
                    mdPricingEvent[lsKey] = true;
                    mdiGenericPricingEventsCount[lsKey] = 0;
                }

                if (mdiGenericPricingEventsCount[lsKey] < 100)
                {
                    Tracing.WarnTrace("SpreaderMarket.ProcessGenericPricingEvent, Pricing Event: Type [" +
                        penEventType.ToString() + "] QuotationMethod [" + penQuotationMethod.ToString() + "] Strategy [" + SpreadDefinition.Description + "] " +
                        "SyntheticID [" + SpreadDefinition.SyntheticID + "] Market [" + Display.Description(true) +
                        "] ImpliedPrice [" + pdecImpliedPrice.ToString() + "] SecondaryTerm [" + pdecSecondaryTerm.ToString() + "] " +
                        "MarketHashCode [" + lsHashCode + "] " +
                       "EventNo [" + (mdiGenericPricingEventsCount[lsKey] + 1).ToString() + "]");

                    mdiGenericPricingEventsCount[lsKey] += 1;
                    Spreader.RaisePricingEvent(penEventType, SpreadDefinition.SyntheticID, MarketID, null, GetHashCode(), psLegend);
                }
                else if (mdiGenericPricingEventsCount[lsKey] == 100)
                {
                    Tracing.WarnTrace("SpreaderMarket.ProcessGenericPricingEvent, Pricing Event: Type [" +
                    penEventType.ToString() + "] QuotationMethod [" + penQuotationMethod.ToString() + "] Market [" + Display.Description(true) + "] [" + psLegend + "]  MarketHashCode [" + lsHashCode + "]. Maximum Number of Events notified.");

                    mdiGenericPricingEventsCount[lsKey] += 1;
                    
                }
            }
            catch (Exception Ex)
            {
                if (mdiGenericPricingEventsCount[lsKey] < 100)
                {
                    Tracing.WarnTrace(
                        "SpreaderMarket::ProcessGenericPricingEvent, Pricing Event: Type [{0}] QuotationMethod [{1}]] Market [{2}] MarketHashCode [{3}] Exception [{4}]",
                        penEventType.ToString(), penQuotationMethod.ToString(), MarketID, GetHashCode().ToString(), Ex.ToString());
                    
                   mdiGenericPricingEventsCount[lsKey] += 1;
                }
            }
        }

        #endregion
        #region Implied trade related methods and methods

        /// <summary>
        /// Applies one matched trade to the cached messages. It builds the last-trade message,
        /// widens high/low, and appends the trade to the day's trade history and volume messages,
        /// starting new ones when the trade date changes. Both messages are tagged with seq, so
        /// PostTradeRelatedMessages treats them as unposted. Only non-historic trades get their
        /// last-trade message returned for posting. A disposed market returns null without touching
        /// anything.
        /// </summary>
        private MsgMarketDepthTradeD ProcessMatchedImpliedTrade(TradeHistoryItem trade, long seq)
        {
            if (mDisposed)
            {
                return null;
            }
            MsgMarketDepthTradeD loTradeMessage = UpdateLastTradeOnTrade(trade, seq);
            UpdateHighLowOnTrade(trade, seq);

            // A trade from a new trade date starts new history and volume messages, so one message
            // never mixes two trading days.
            if ((mMsgTradeHistory.Message == null) || (trade.TradeDate != mMsgTradeHistory.TradeDate))
            {
                mMsgTradeHistory.Message = new MsgMarketTradeHistoryD();
                mMsgTradeHistory.Message.TagData.set_Tag("SeqNum", 0);
                mMsgTradeHistory.Message.MarketID = MarketID;
                mMsgTradeHistory.TradeDate = trade.TradeDate;
            }
            // Each trade is queued and flushed at once, so the message bytes include it before the
            // sequence tag marks the message as changed.
            mMsgTradeHistory.Message.QueueUpdateTrade(trade.Price, trade.Volume, trade.Time);
            mMsgTradeHistory.Message.FlushQueue();
            mMsgTradeHistory.Message.TagData.set_Tag("SeqNum", seq);

            if ((mMsgTradeVolume.Message == null) || (trade.TradeDate != mMsgTradeVolume.TradeDate))
            {
                mMsgTradeVolume.Message = new MsgMarketTradeVolumeD();
                mMsgTradeVolume.Message.TagData.set_Tag("SeqNum", 0);
                mMsgTradeVolume.Message.MarketID = MarketID;
                mMsgTradeVolume.TradeDate = trade.TradeDate;
            }
            mMsgTradeVolume.Message.QueueUpdateTrade(trade.Price, trade.Volume, trade.Time, true);
            mMsgTradeVolume.Message.FlushQueue();
            mMsgTradeVolume.Message.TagData.set_Tag("SeqNum", seq);

            if (!trade.Historic)
            {
                return loTradeMessage;
            }

            return null;
        }

        /// <summary>
        /// Builds a new last-trade message from the trade: no due-to-spread flag, no bid/offer
        /// side, and the matcher's TTV as total traded volume. The message is cached in
        /// mMsgLastTrade and returned. Later depth posts merge it through AddTradeToDepthMsg.
        /// </summary>
        private MsgMarketDepthTradeD UpdateLastTradeOnTrade(TradeHistoryItem trade, long updateseq)
        {
            MsgMarketDepthTradeD loMsg = new MsgMarketDepthTradeD();
            loMsg.MarketID = MarketID;
            loMsg.Time = trade.Time;
            loMsg.DueToSpread = false;
            loMsg.AtBidOrOffer = BidOffer.None;
            loMsg.LastTradeVolume = trade.Volume;
            loMsg.LastTradePrice = trade.Price;
            loMsg.TotalTradedVolume = trade.TTV;
            loMsg.TagData.set_Tag("SeqNum", updateseq);

            mMsgLastTrade.Message = loMsg;

            return loMsg;
        }


        /// <summary>
        /// Starts from the cached high and low and builds a new high/low message only when no range
        /// exists yet or the trade falls outside it. A trade inside the range leaves the message
        /// and its sequence tag unchanged, so PostTradeRelatedMessages does not post it again. The
        /// stored open price rides along in each new message.
        /// </summary>
        private void UpdateHighLowOnTrade(TradeHistoryItem trade, long updateseq)
        {
            Range<Price> loHighLow = Range<Price>.Empty;
            if (mMsgHighLow != null && mMsgHighLow.Message != null)
            {
                if (mMsgHighLow.Message.HighPrice.HasValue) loHighLow = loHighLow.Expanded(mMsgHighLow.Message.HighPrice.Value);
                if (mMsgHighLow.Message.LowPrice.HasValue) loHighLow = loHighLow.Expanded(mMsgHighLow.Message.LowPrice.Value);
            }
            if (loHighLow.IsEmpty || !loHighLow.Contains(trade.Price))
            {
                loHighLow = loHighLow.Expanded(trade.Price);

                MsgMarketHighLowD loMsg = new MsgMarketHighLowD();
                loMsg.MarketID = MarketID;
                loMsg.TradeDate = trade.TradeDate;
                loMsg.Time = trade.Time;
                loMsg.HighPrice = loHighLow.End;
                loMsg.LowPrice = loHighLow.Start;
                loMsg.OpenPrice = moOpenPrice;
                loMsg.TagData.set_Tag("SeqNum", updateseq);
                mMsgHighLow.Message = loMsg;
            }
        }

        #endregion

        #region Thread-related

        /// <summary>
        /// Removes the depth-related leg handlers but leaves MarketDepthTrade attached; that one is
        /// managed by the trade thread and Dispose.
        /// </summary>
        private void DetachLegDepthHandlers()
        {
            foreach (LegMarket loLegMarket in mLegMarkets)
            {
                loLegMarket.Market.MarketDetails -= Leg_MarketDetails;
                loLegMarket.Market.MarketDepthUpdate -= Leg_MarketDepthUpdate;
                loLegMarket.Market.MarketCheckSubscription -= Leg_MarketCheckSubscription;
                loLegMarket.Market.MarketSettlement -= Leg_MarketSettlement;
                loLegMarket.Market.MarketHighLow -= Leg_MarketHighLow;
            }
        }

        /// <summary>
        /// Wakes and joins the depth thread in up to five attempts of 300 ms. In asynchronous mode
        /// the event is set before each join so a blocked wait returns and sees the cleared
        /// subscription flag. On success the return value is an upper bound in milliseconds, for
        /// example 300 when the first join succeeds and 900 on the third. If all five joins time
        /// out, the thread is aborted and 5 is returned.
        /// </summary>
        private int WaitDepthUpdateThreadTermination()
        {
            int liAttempts = 0;
            if (mDepthThread != null)
            {
                for (liAttempts = 0; liAttempts < 5; liAttempts++)
                {
                    if (miDefinedTimerProcessingSampleRate == 0)
                    {
                        if (mDepthUpdateSyncEvent != null)
                        {
                            mDepthUpdateSyncEvent.Set();
                        }
                    }
                    if (mDepthThread.Join(300))
                    {
                        break;
                    }
                }

                if (liAttempts < 5)
                {
                    liAttempts++;
                    liAttempts *= 300;
                    Tracing.InfoTrace("SpreaderMarket.WaitDepthUpdateThreadTermination(), [{0}], Depth Update Thread terminated in less than [{1} ms].", mDescription, liAttempts);
                }
                else
                {
                    Tracing.WarnTrace("SpreaderMarket.WaitDepthUpdateThreadTermination(), [{0}], Attempt to stop and join depth update thread [{1}] failed. Aborting thread instead.", mDescription, mDepthThread.Name);
                    mDepthThread.Abort();
                }
            }

            return liAttempts;
        }

        /// <summary>
        /// Same join pattern as the depth thread, but the trade event is set on every attempt
        /// because the trade loop always blocks on it. It returns the elapsed bound in milliseconds
        /// on success, or 5 after aborting.
        /// </summary>
        private int WaitTradeThreadTermination()
        {
            int liAttempts = 0;
            if (mTradeThread != null)
            {
                for (liAttempts = 0; liAttempts < 5; liAttempts++)
                {
                    if (mTradeSyncEvent != null)
                    {
                        mTradeSyncEvent.Set();
                    }
                    if (mTradeThread.Join(300))
                    {
                        break;
                    }
                }

                if (liAttempts < 5)
                {
                    liAttempts++;
                    liAttempts *= 300;
                    Tracing.InfoTrace("SpreaderMarket.WaitTradeThreadTermination(), [{0}], Trade Thread terminated in less than [{1} ms].", mDescription, liAttempts);
                }
                else
                {
                    Tracing.WarnTrace("SpreaderMarket.WaitTradeThreadTermination(), [{0}], Attempt to stop and join Trade Thread [{1}] failed. Aborting thread instead.", mDescription, mTradeThread.Name);
                    mTradeThread.Abort();
                }
            }

            return liAttempts;
        }

        /// <summary>
        /// Body of the depth thread. It clears cached depth and trade state, resets the sequence
        /// counter, and attaches the leg handlers, detaching first so a restart does not add them
        /// twice. The loop first posts a full book through UpdateMarketDepth, retrying each pass
        /// until one posts. It then processes pending depth, either after each wake-up in
        /// asynchronous mode or after each sleep in timer mode. It exits on dispose, when
        /// unsubscribed after the first post, or when a wait or sleep ends with the subscription
        /// gone. On exit it detaches handlers and clears depth.
        /// </summary>
        private void OnDepthUpdateThread()
        {
            ClearDepth();

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] Depth Update Thread. Clearing depth on entry.");
            // Trade history and volume messages are cleared here as well as in the trade thread,
            // so a restart begins with empty trade caches whichever thread starts first.
            mMsgTradeVolume.ClearMessage();
            mMsgTradeHistory.ClearMessage();
            mMsgHighLow.ClearMessage();
            mMsgDepth.ClearMessage();
            mMsgSequence = 0;
            DetachLegDepthHandlers();
            foreach (LegMarket loLegMarket in mLegMarkets)
            {
                loLegMarket.Market.MarketDetails += Leg_MarketDetails;
                loLegMarket.Market.MarketDepthUpdate += Leg_MarketDepthUpdate;
                loLegMarket.Market.MarketCheckSubscription += Leg_MarketCheckSubscription;
                loLegMarket.Market.MarketSettlement += Leg_MarketSettlement;
                loLegMarket.Market.MarketHighLow += Leg_MarketHighLow;

                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] LegMarket [" + loLegMarket.Market.MarketID + "] - Depth Update - Enabled Leg Handlers" +
                    " - Disposed (" + mDisposed.ToString() + ") Subscribed (" + mIsSubscribed.ToString() + ") Thread (" + mDepthThread.ManagedThreadId.ToString() +
                    ") Alive (" + mDepthThread.IsAlive.ToString() + ") Connection State (" + Spreader._ConnectionState.ToString() + ")");
            }
            
            // When disconnected the loop still runs, so the field keeps the thread for a later join.
            if (Spreader._ConnectionState == ConnectionState.Disconnected)
            {
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Depth Update - Disconnected. No spread market processing Thread.", "Warning");
            }

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Depth Update Thread - Processing leg depth updates. Interval [" + mTimerInterval + "]");

            bool lbFirstUpdate = true;
            if (Tracing.TraceData)
            {
                moUpdateSampler.Reset();
                moUpdateSampler.Start();
                Spreader.moSpreaderOperations.Label("SpreadMarket::OnDepthUpdateThread, Desc [" + Display.Description(true) + "]  Market ID [" + MarketID + "] Hash [" + GetHashCode().ToString() +
                    "] - Depth Stats Sampler Started. Period [" + moUpdateSampler.SamplingPeriod + "s]");
            }
            while (!mDisposed)
            {
                try
                {
                    if (mIsSubscribed)
                    {
                        if (!OrderSubmitting)
                        {
                            if (lbFirstUpdate)
                            {
                                // Counts passes until the first post; the later log multiplies it
                                // by mTimerInterval, so 3 passes at 100 ms report 300 ms.
                                miDepthUpdateAttempts += 1;
                                bool lbPosted;
                                lock (mDepthSync)
                                {
                                    // Posts a full book computed from the current leg depths, so
                                    // subscribers get a book without waiting for the next leg
                                    // update.
                                    lbPosted = UpdateMarketDepth();
                                }
                                if (lbPosted)
                                {
                                    Spreader.moSpreaderOperations.Label("SpreaderMarket::OnDepthUpdateThread - Initial Market Depth Update for Thread [" + (mDepthThread != null ? mDepthThread.ManagedThreadId.ToString() + "," + mDepthThread.Name : "") + "] MarketID [" + MarketID + "] Attempts [" + miDepthUpdateAttempts.ToString() + "] Time [" + (miDepthUpdateAttempts * (ulong)mTimerInterval).ToString() + " ms]");
                                    lbFirstUpdate = false;
                                }
                            }
                        
                            if (miDefinedTimerProcessingSampleRate == 0)
                            {
                                // Blocks until SetPendingDepth or a shutdown sets the event; the
                                // check right after separates a shutdown wake-up from a data
                                // wake-up.
                                mDepthUpdateSyncEvent.WaitOne();
                                if (mIsSubscribed == false)
                                {
                                    break;
                                }
                            }

                            lock (mDepthSync)
                            {
                                // Runs on every pass, including the first one, so a book computed
                                // by a leg event is merged and throttled by ProcessImpliedDepth.
                                ProcessImpliedDepth();
                            }
                        }    
                    }
                    else
                    {
                        // Before the first post, an unsubscribed pass keeps looping instead of
                        // exiting, which lets the thread survive the gap before SubscribeToDepth
                        // sets mIsSubscribed.
                        if (lbFirstUpdate == false)
                        {
                            break;
                        }
                    }

                    if (miDefinedTimerProcessingSampleRate > 0)
                    {
                        // The sleep reads the definition's current rate, while the mode check
                        // above uses the field; DefinitionsUpdatedHandler keeps both in step.
                        Thread.Sleep(mSpreaderContract.SpreadDefinition.QuotationPricingParameters.SamplingRate);
                        if (mIsSubscribed == false)
                        {
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Errors are traced and the loop continues, so one bad update does not end the
                    // thread.
                    Tracing.WarnTrace("SpreaderMarket.OnDepthUpdateThread(), [{0}], Error: {1}", mDescription, ex);
                }
            }
            if (Tracing.TraceData)
            {
                moUpdateSampler.Stop();
                Spreader.moSpreaderOperations.Label("SpreadMarket::OnDepthUpdateThread, Desc [" + Display.Description(true) + "]  Market ID [" + MarketID + "] Hash [" + GetHashCode().ToString() + "] - Depth Stats Sampler Stopped.");
            }

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Depth Update Thread - Exiting.");
            DetachLegDepthHandlers();
            ClearDepth();
            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Depth Update Thread Exited. Depth Cleared.");
        }

        /// <summary>
        /// Body of the trade thread. It clears trade caches and replaces any previous matcher with
        /// a new one when the definition creates trades: TradeMatcherSimple for RecentLeg matching,
        /// TradeMatcher otherwise. It attaches the leg trade handler, then loops: wait for the
        /// event, and while still subscribed process matched trades under mDepthSync. On exit it
        /// disposes the matcher. With CreateTrades off, the loop still runs but
        /// ProcessImpliedTrades finds no matcher and does nothing.
        /// </summary>
        private void OnTradeThread()
        {
            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] Trade Thread. Clearing trade queues on entry.");
            mMsgTradeVolume.ClearMessage();
            mMsgTradeHistory.ClearMessage();

            if (mTradeMatcher != null)
            {
                mTradeMatcher.Dispose();
            }

            if (mSpreaderContract.SpreadDefinition.CreateTrades)
            {
                if (SpreadDefinition.TradeMatching == TradeMatching.RecentLeg)
                {
                    mTradeMatcher = new TradeMatcherSimple(Contract.GetTradeDate(), this, mLegMarkets, PriceCalc);
                }
                else
                {
                    mTradeMatcher = new TradeMatcher(Contract.GetTradeDate(), this, mLegMarkets, PriceCalc);
                }
                // When the matcher finishes loading chart data it wakes this thread, so the
                // historic trades it produced get processed without waiting for a new leg trade.
                mTradeMatcher.ChartDataComplete += (s, e) => ChartDataComplete();
                
                string lsLegMarkets = "";
                foreach (LegMarket l in mLegMarkets)
                {
                    lsLegMarkets += "[" + l.Market.MarketID + "] ";
                }
                lsLegMarkets = lsLegMarkets.TrimEnd(' ');

                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] TradeMatcher Created. MatchingInterval (" +
                    mTradeMatcher.TradeMatchingInterval.ToString() + " ms) EnableDueToSpreadMatching (" +
                    mTradeMatcher.EnableDueToSpreadMatching.ToString() + ") Leg Markets (" + mLegMarkets.Length.ToString() + ") = { " + lsLegMarkets + 
                    " }");
            }
            else
            {
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] TradeMatcher not created. CreateTrades (" + mSpreaderContract.SpreadDefinition.CreateTrades.ToString() +
                    ") [" + mSpreaderContract.SpreadDefinition.Description + "]");
            }

            foreach (LegMarket loLegMarket in mLegMarkets)
            {
                // Removing before adding keeps a single handler per leg even when the thread is
                // restarted.
                loLegMarket.Market.MarketDepthTrade -= Leg_MarketDepthTrade;
                loLegMarket.Market.MarketDepthTrade += Leg_MarketDepthTrade;
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] LegMarket [" + loLegMarket.Market.MarketID + "] - Trade - Enabled Leg Trade Handler" +
                    " - Disposed (" + mDisposed.ToString() + ") Subscribed (" + mIsSubscribed.ToString() + ") Thread (" + mTradeThread.ManagedThreadId.ToString() +
                    ") Alive (" + mTradeThread.IsAlive.ToString() + ") Connection State (" + Spreader._ConnectionState.ToString() + ")");
            }

            if (Spreader._ConnectionState == ConnectionState.Disconnected)
            {
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "]- Disconnected. No spread market processing for Trade Thread.", "Warning");
            }

            // TradeMatcher is null when CreateTrades is false, so its settings are logged only
            // when it exists.
            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Trade Thread - Processing trades. Matching Interval [" +
                (TradeMatcher != null ? TradeMatcher.TradeMatchingInterval.ToString() : "") + "] Matching due to spreads [" + (TradeMatcher != null ? TradeMatcher.EnableDueToSpreadMatching.ToString() : "") +"]");

            while (!mDisposed)
            {
                try
                {
                    if (mIsSubscribed)
                    {
                        if (!OrderSubmitting)
                        {
                            // Blocks until a leg trade, chart data completion or shutdown sets the
                            // event; several trades arriving before the wake are all drained by
                            // one MatchTrades call.
                            mTradeSyncEvent.WaitOne();
                            if (mIsSubscribed)
                            {
                                // Takes the depth lock because trade processing advances
                                // mMsgSequence and can merge trades into the cached depth message
                                // the depth thread is posting.
                                lock (mDepthSync)
                                {
                                    ProcessImpliedTrades();
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.WarnTrace("SpreaderMarket.OnTradeThread(), [{0}], Error: {1}", mDescription, ex);
                }
            }

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Trade Thread - Exiting.");
            // The matcher is disposed here as well as in Dispose; whichever runs first nulls the
            // field, so the other skips it.
            if (mTradeMatcher != null)
            {
                mTradeMatcher.Dispose();
                mTradeMatcher = null;
                string lsLegMarkets = "";
                foreach(LegMarket l in mLegMarkets)
                {
                    lsLegMarkets += "[" + l.Market.MarketID + "] ";
                }
                lsLegMarkets = lsLegMarkets.TrimEnd(' ');
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] TradeMatcher Disposed (SpreaderMarket::OnTradeThread). Leg Markets (" + mLegMarkets.Length.ToString() + ") = { " + lsLegMarkets + " }");
            }
            Spreader.moSpreaderOperations.Label("SpreadMarket [" + Display.Description(true) + "] [" + MarketID + "] - Trade Thread Exited.");
        }

        #endregion
        #region Posting data to Host

        /// <summary>
        /// Computes and posts a full implied book from current leg depths. It returns false when
        /// the market is disposed, disabled or has no depth buffer, when the quotation method is
        /// NetChange and the last settlement equals lnSdmMidRule30908Value, when the book is empty,
        /// or on an exception. Otherwise the book becomes mPendingDepth, the cached depth message
        /// gets it with a new sequence, the mode, buffer, level, time and last trade, and a new
        /// message built from it is posted. It returns true once that post has been made.
        /// </summary>
        bool UpdateMarketDepth()
        {
            Int32 lnSdmMidRule30908Value = int.MinValue; 

            try
            {
                if (!mDisposed && mEnabled && DepthBuffer != DepthBuffer.None)
                {
                    if ((SpreadDefinition.QuotationMethod == QuotationMethod.NetChange) &&
                        (this.LastSettlement == lnSdmMidRule30908Value))
                    {
                        return false;
                    }

                    DepthCalc2 loDepthCalc2 = new DepthCalc2(this);
                    loDepthCalc2.CalcImpliedDepth(mMaxDepthLevels, SpreadDefinition);

                    MsgMarketDepthD loMsgMarketDepth2 = new MsgMarketDepthD();
                    MsgMarketDepthD.DepthData loMsgMarketDepth2Depth = loMsgMarketDepth2.GetDepth();
                    MsgMarketDepthD.ModeData loMsgMarketDepth2Mode = loMsgMarketDepth2.GetMode();

                    // A tag of 0 marks this book as not yet merged, so a later ProcessImpliedDepth
                    // pass copies it into the cached message again.
                    loMsgMarketDepth2.TagData.set_Tag("SeqNum", 0);
                    loMsgMarketDepth2Mode.Mode = GetSpreaderMarketMode("SpreaderMarket::UpdateMarketDepth", true, false);

                    foreach (PriceQuote loPq in loDepthCalc2.ImpliedBids)
                    {
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundDown(this);
                        loMsgMarketDepth2Depth.Bids.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    foreach (PriceQuote loPq in loDepthCalc2.ImpliedOffers)
                    {
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundUp(this);
                        loMsgMarketDepth2Depth.Offers.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    if (loMsgMarketDepth2Depth.Bids.Count > 0 || loMsgMarketDepth2Depth.Offers.Count > 0)
                    {
                        mPendingDepth = loMsgMarketDepth2;
                        if (mPendingDepth != null)
                        {
                            if (mMsgDepth.Message == null)
                            {
                                mMsgDepth.Message = new MsgMarketDepthD();
                                mMsgDepth.Message.MarketID = MarketID;
                            }
                            // Pre-increment gives the cached message a sequence above any earlier
                            // one, so the posted content is recorded as newer.
                            mMsgDepth.Message.TagData.set_Tag("SeqNum", ++mMsgSequence);
                            mMsgDepth.Message.SetDepth(loMsgMarketDepth2Depth);
                            mMsgDepth.Message.SetMode(loMsgMarketDepth2Mode);
                            mMsgDepth.Message.SetChangeBuffer(DepthBuffer);
                            mMsgDepth.Message.SetChangeLevel(DepthLevels);

                            mMsgDepth.Message.Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();

                            // The last trade is merged only if its total traded volume exceeds
                            // what the cached message already carries.
                            AddTradeToDepthMsg(mMsgLastTrade.Message);

                            List<Message> loOutToHost = new List<Message>();
                            // The post is built from the cached message through the
                            // MsgMarketDepthD constructor, and PostMessagesToHost drops it if its
                            // mode is NoMode or its book is empty.
                            loOutToHost.Add(new MsgMarketDepthD(mMsgDepth.Message));

                            PostMessagesToHost(loOutToHost, false, false);

                            Spreader.moSpreaderOperations.Label("SpreaderMarket::UpdateMarketDepth - Market Depth Update for [" + Display.Description(true) + "] MarketID [" + MarketID + "]");
                            TraceMarketDepth(mMsgDepth.Message);
                            return true;
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                Tracing.WarnTrace("SpreaderMarket.UpdateMarketDepth(), Exception: [{0}]", Ex);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Drains matched trades from the matcher and routes them. If any matched trade is
        /// historic, the batch goes through ProcessHistoricalTrades. The last trade of the batch
        /// then becomes the last trade under a new sequence, and depth is reprocessed so the book
        /// carries it. Otherwise the mode is force-posted and the non-historic trades are posted as
        /// spread trades. Without a matcher, or with no matched trades, nothing happens.
        /// </summary>
        public void ProcessImpliedTrades()
        {
            List<Message> loOutToHost = new List<Message>();

            if (mTradeMatcher != null)
            {
                List<TradeHistoryItem> loMatchedTrades = new List<TradeHistoryItem>();
                // MatchTrades is enumerated once into a list so the batch can be counted, scanned
                // for historic items and indexed from the end.
                foreach (TradeHistoryItem item in mTradeMatcher.MatchTrades())
                {
                    loMatchedTrades.Add(item);
                }
                if (loMatchedTrades.Count > 0)
                {
                    if (Tracing.TraceTradeData)
                    {
                        int lnTradeCount = 0;
                        foreach (TradeHistoryItem loTrade in loMatchedTrades)
                        {
                            string lsPriceVolume = "";
                            foreach (PriceQuote lpq in loTrade.LegPriceQuotes)
                            {
                                string ls = lpq.Trade != null ? lpq.Trade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") : "";
                                lsPriceVolume += "(" + lpq.Price.Value.ToString() + "," + lpq.Volume.ToString() + (ls != "" ? "," + ls : "") + ") ";
                            }
                            // Only non-historic trades are traced per trade; historic batches get
                            // one summary trace below.
                            if (!loTrade.Historic)
                            {
                                Tracing.InfoTrace("SpreaderMarket.ProcessImpliedTrades(), Market: [" + MarketID + "] Matched Trade (Non-Historic) [" + loTrade.Price.ToString() +
                                    "," + loTrade.Volume.ToString() + "] Count [" + ++lnTradeCount + " of " + loMatchedTrades.Count.ToString() + "] TTV [" + loTrade.TTV.ToString() + "] LegTrades [" + lsPriceVolume.Trim() +
                                    "] Historic [" + loTrade.Historic.ToString() + "] Time [" + loTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] TimeTicks [" + loTrade.Time.Ticks.ToString() + "]");
                            }
                        }
                    }
                    if (Tracing.TraceData)
                    {
                        moUpdateSampler._ProcessedTradeUpdates += ((ulong)loMatchedTrades.Count);
                    }

                    bool lbMatchedHasHistoricalTrades = false;
                    foreach (TradeHistoryItem loTrade in loMatchedTrades)
                    {
                        if (loTrade.Historic == true)
                        {
                            lbMatchedHasHistoricalTrades = true;
                            break;
                        }
                    }

                    if (lbMatchedHasHistoricalTrades == true)
                    {
                        // Non-historic trades in a mixed batch are skipped by
                        // ProcessHistoricalTrades, so a batch goes down one path or the other,
                        // never both.
                        if (ProcessHistoricalTrades(loMatchedTrades))
                        {
                            Tracing.InfoTrace("SpreaderMarket.ProcessImpliedTrades(), Market: [" + MarketID + "] Processed Historical Trades from TradeMatcher. TradeCount [" + loMatchedTrades.Count.ToString() +
                                "] TTV [" + loMatchedTrades[loMatchedTrades.Count - 1].TTV.ToString() + "]");
                            // Use the last historic trade to update the depth
                            TradeHistoryItem loLastTrade = loMatchedTrades[loMatchedTrades.Count - 1];

                            long lnUpdateSeq = ++mMsgSequence;
                            UpdateLastTradeOnTrade(loLastTrade, lnUpdateSeq);
                            // Runs on the trade thread, which already holds mDepthSync, so the
                            // depth thread cannot merge or post in between.
                            ProcessImpliedDepth();
                            Tracing.InfoTrace("SpreaderMarket.ProcessImpliedTrades(), Market: [" + MarketID + "] Updated Depth with last Historical trade. TradeCount [" +
                                loMatchedTrades.Count.ToString() + "] TTV [" + loMatchedTrades[loMatchedTrades.Count - 1].TTV.ToString() + "]");
                        }
                    }
                    else
                    {
                        // Force-posting the mode before the trades reaches the host even when the
                        // mode did not change.
                        MarketMode loMarketModeOnProcessing = GetSpreaderMarketMode("SpreaderMarket.ProcessImpliedTrades", true, true);

                        int lnTheoreticalTradesProcessed = ProcessTheoreticalTrades(loMatchedTrades);

                        if ((lnTheoreticalTradesProcessed > 0) && Tracing.TraceTradeData)
                            Tracing.InfoTrace("SpreaderMarket.ProcessImpliedTrades(), Market: [" + MarketID + "] Processed Theoretical Trades [" + lnTheoreticalTradesProcessed.ToString() +
                                "] Strategy Market Mode [" + loMarketModeOnProcessing.ToString() + "]");
                    }
                }
            }
        }

        /// <summary>
        /// Applies each historic trade with positive volume in order, each under its own sequence
        /// number, and adds it to the VWAP sums. If at least one was applied, the final last-trade
        /// message is posted once rather than per trade, and true is returned. High/low, history
        /// and volume messages are then posted if they changed, and VWAP is recalculated, even when
        /// no trade was applied.
        /// </summary>
        private bool ProcessHistoricalTrades(List<TradeHistoryItem> oMatchedTrades)
        {
            bool lbRc = false;

            if (oMatchedTrades != null && oMatchedTrades.Count > 0)
            {
                string lsMessage = "";
                foreach (TradeHistoryItem item in oMatchedTrades)
                {
                    if (item.Volume > 0)
                    {
                        if (item.Historic == true)
                        {
                            // Only the message for the last applied trade survives the loop; it is
                            // traced once afterwards.
                            lsMessage = "SpreaderMarket.ProcessHistoricalTrades(), Market: [" + MarketID + "] Last Added Historical Trade: Price [" + Price.ToDisplay(this, item.Price) + "] Volume [" + item.Volume.ToString() +
                                "] Historic [" + item.Historic.ToString() + "] Time [" + item.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] TradeCount [" + oMatchedTrades.Count.ToString() + "] TTV [" + item.TTV.ToString() + "]";
                            ProcessMatchedImpliedTrade(item, ++mMsgSequence);
                            AddTradeToWVAP(item);
                        }
                    }
                }

                if (lsMessage != "")
                {
                    Tracing.InfoTrace(lsMessage);
                    lbRc = true;

                    // Post the last trade
                    if (mMsgLastTrade != null && mMsgLastTrade.Message != null)
                    {
                        List<Message> loOutToHost = new List<Message>(); ;
                        loOutToHost.Add(mMsgLastTrade.Message);
                        PostMessagesToHost(loOutToHost);
                        if (Tracing.TraceData)
                        {
                            moUpdateSampler._PostedTradeUpdates += 1;
                        }
                        Tracing.InfoTrace("SpreaderMarket.ProcessHistoricalTrades, Posted Historic LastTrade for Strategy Market [{0}] TTV [{1}]", this.MarketID, mMsgLastTrade.Message.TotalTradedVolume);

                    }
                }
                DateTime loPostedTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                PostTradeRelatedMessages(loPostedTime);
                CalculateWVAP(); // Need to calculate VWAP as historic trades would have altered it.
            }
            return lbRc;
        }

        /// <summary>
        /// Applies each non-historic trade with positive volume, adds it to the VWAP sums and
        /// collects its last-trade message, returning how many were collected. VWAP is recalculated
        /// whenever there is at least one. The trade messages, the last-trade bookkeeping and the
        /// related high/low, history and volume messages are posted only while a depth buffer is
        /// subscribed.
        /// </summary>
        private int ProcessTheoreticalTrades(List<TradeHistoryItem> oMatchedTrades)
        {
            int lnOutToHostMessages = 0;

            if (oMatchedTrades != null && oMatchedTrades.Count > 0)
            {
                List<Message> loOutToHost = new List<Message>();

                foreach (TradeHistoryItem item in oMatchedTrades)
                {
                    if (item.Volume > 0)
                    {
                        if (item.Historic == false)
                        {
                            MsgMarketDepthTradeD loPostMessageD = ProcessMatchedImpliedTrade(item, ++mMsgSequence);
                            if (loPostMessageD != null)
                            {
                                AddTradeToWVAP(item);
                                lnOutToHostMessages++;
                                if (Tracing.TraceTradeData)
                                {
                                    Tracing.InfoTrace("SpreaderMarket.ProcessTheoreticalTrades, Trade to be Posted: Market [{0}] MarketID [{1}] PriceVol [{2},{3}] TTV [{4}] TimeTicks [{5}] Hash [{6}] Interval [{7}] Time [{8:MM/dd/yyyy HH:mm:ss.fff}]",
                                    Display.Description(true), MarketID, loPostMessageD.LastTradePrice, loPostMessageD.LastTradeVolume, loPostMessageD.TotalTradedVolume, loPostMessageD.Time.Ticks, GetHashCode(), TradeMatcher.TradeMatchingInterval, loPostMessageD.Time);
                                }
                                loOutToHost.Add(loPostMessageD);
                            }
                        }
                    }
                }

                if (lnOutToHostMessages > 0)
                {
                    CalculateWVAP(); // Need to calculate VWAP as traded are posted.
                    if (DepthBuffer != DepthBuffer.None)
                    {
                        DateTime loPostedTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                        PostMessagesToHost(loOutToHost);
                        if (Tracing.TraceTradeData)
                        {
                            Tracing.InfoTrace("SpreaderMarket.ProcessTheoreticalTrades, Strategy Trades [{0}] Posted for Market [{1}] MarketID [{2}]", loOutToHost.Count, Display.Description(true), MarketID); 
                        }
                        if (Tracing.TraceData)
                        {
                            moUpdateSampler._PostedTradeUpdates += 1;
                        }
                        // Records the last trade as posted under its own tag, which is the
                        // sequence of the last trade applied in this batch.
                        mMsgLastTrade.LastPostedSeq = (long)mMsgLastTrade.Message.TagData.get_Tag("SeqNum");
                        mMsgLastTrade.LastPostedTime = loPostedTime;
                        PostTradeRelatedMessages(loPostedTime);
                    }
                }
            }
            else
            {
                if (Tracing.TraceTradeData)
                {
                    Tracing.InfoTrace("SpreaderMarket.ProcessTheoreticalTrades, No Processing of Theoretical Trades. Market [{0}] Reason [{1} Matched Trades]", MarketID, (oMatchedTrades == null ? "Null" : "Zero"));
                }
            }
            return lnOutToHostMessages;
        }

        /// <summary>
        /// Posts the cached high/low, trade history and trade volume messages whose SeqNum tag is
        /// newer than their last posted sequence, in that order and as one batch. Each posted
        /// message bumps mMsgSequence and records its tag and time as posted, so an unchanged
        /// message is not sent twice.
        /// </summary>
        private void PostTradeRelatedMessages(DateTime poPostedTime)
        {
            List<Message> loOutToHost = new List<Message>();

            // Post Highs/Lows before depth and trade
            if ((mMsgHighLow.Message != null) && (mMsgHighLow.LastPostedSeq < (long)mMsgHighLow.Message.TagData.get_Tag("SeqNum")))
            {
                ++mMsgSequence;
                Tracing.InfoTrace("SpreaderMarket.PostTradeRelatedMessages, Posted for Market [{0}] High [{1}] Low [{2}] Open [{3}]", MarketID, mMsgHighLow.Message.HighPrice, mMsgHighLow.Message.LowPrice, mMsgHighLow.Message.OpenPrice);
                loOutToHost.Add(mMsgHighLow.Message);
                mMsgHighLow.LastPostedSeq = (long)mMsgHighLow.Message.TagData.get_Tag("SeqNum");
                mMsgHighLow.LastPostedTime = poPostedTime;
            }

            if ((mMsgTradeHistory.Message != null) && (mMsgTradeHistory.LastPostedSeq < (long)mMsgTradeHistory.Message.TagData.get_Tag("SeqNum")))
            {
                ++mMsgSequence;
                // The posted history message is rebuilt from the cached message's version and
                // bytes rather than posting the cached object itself.
                loOutToHost.Add(new MsgMarketTradeHistoryD(mMsgTradeHistory.Message.MessageVersion, mMsgTradeHistory.Message.Bytes));
                mMsgTradeHistory.LastPostedSeq = (long)mMsgTradeHistory.Message.TagData.get_Tag("SeqNum");
                mMsgTradeHistory.LastPostedTime = poPostedTime;
            }

            if ((mMsgTradeVolume.Message != null) && (mMsgTradeVolume.LastPostedSeq < (long)mMsgTradeVolume.Message.TagData.get_Tag("SeqNum")))
            {
                ++mMsgSequence;
                // The volume message is marked Complete before its bytes are taken for the posted
                // copy.
                mMsgTradeVolume.Message.Complete = true;
                loOutToHost.Add(new MsgMarketTradeVolumeD(mMsgTradeVolume.Message.MessageVersion, mMsgTradeVolume.Message.Bytes));
                mMsgTradeVolume.LastPostedSeq = (long)mMsgTradeVolume.Message.TagData.get_Tag("SeqNum");
                mMsgTradeVolume.LastPostedTime = poPostedTime;
            }

            if (loOutToHost.Count > 0)
            {
                PostMessagesToHost(loOutToHost);
            }
        }

        /// <summary>
        /// Copies the pending book into the cached depth message and posts a copy when its sequence is
        /// newer and DepthBufferInterval ms have passed since the last post. Otherwise the update
        /// waits for a later call.
        /// </summary>
        private void ProcessImpliedDepth()
        {
            // Without a depth subscription there is nothing to post; each call also writes an info
            // trace.
            if (DepthBuffer == DepthBuffer.None)
            {
                Tracing.InfoTrace("SpreaderMarket.ProcessImpliedDepth(), Market: [" + MarketID + "] No subscription on a depth update.");
                return;
            }
            if (mPendingDepth == null)
            {
                return;
            }
            // Every pass advances the counter even when nothing new is merged; the posting check
            // below compares tags, not this counter.
            ++mMsgSequence;

            DateTime loPostedTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();

            if (mMsgDepth.Message == null)
            {
                mMsgDepth.Message = new MsgMarketDepthD();
                mMsgDepth.Message.MarketID = MarketID;
                // A newly created cached message is tagged with the last posted sequence, so it is
                // not seen as newer until something is merged into it.
                mMsgDepth.Message.TagData.set_Tag("SeqNum", mMsgDepth.LastPostedSeq);
            }

            // Work on copies of depth and mode and write them back with SetDepth and SetMode after
            // the merge.
            MsgMarketDepthD.DepthData loMsgDepthDepth = mMsgDepth.Message.GetDepth().Copy();
            MsgMarketDepthD.ModeData loMsgDepthMode = mMsgDepth.Message.GetMode().Copy();
            MsgMarketDepthD loMsgPendingDepth = mPendingDepth;

            if (loMsgPendingDepth != null)
            {
                MsgMarketDepthD.DepthData loPendingDepthDepth = loMsgPendingDepth.GetDepth();
                MsgMarketDepthD.ModeData loPendingDepthMode = loMsgPendingDepth.GetMode();

                // Only a pending book still tagged 0 is merged. Stamping it with the current
                // sequence afterwards stops the same book from being merged again on the next
                // pass.
                if (Convert.ToInt64(loMsgPendingDepth.TagData.get_Tag("SeqNum")) == 0)
                {
                    if (loMsgPendingDepth != null)
                    {
                        // A mode change alone also bumps the cached message's tag, so it gets
                        // posted even if the book is unchanged.
                        if (loPendingDepthMode.Mode != loMsgDepthMode.Mode)
                        {
                            loMsgDepthMode.Mode = loPendingDepthMode.Mode;
                            mMsgDepth.Message.TagData.set_Tag("SeqNum", mMsgSequence);
                        }
                        if (loMsgPendingDepth != null)
                        {
                            loMsgPendingDepth.TagData.set_Tag("SeqNum", mMsgSequence);

                            mMsgDepth.Message.SetChangeBuffer(DepthBuffer);
                            // The whole book is replaced, so the change level is set to all levels
                            // rather than a partial update.
                            mMsgDepth.Message.SetChangeLevel(DepthLevels.DLAll);
                            loMsgDepthDepth.Bids.Clear();
                            loMsgDepthDepth.Offers.Clear();
                            foreach (MsgMarketDepthD.DepthLine loDepthLine in loPendingDepthDepth.Bids)
                            {
                                loMsgDepthDepth.Bids.Add(new MsgMarketDepthD.DepthLine(loDepthLine.Price, loDepthLine.Volume, loDepthLine.NumOfOrders));
                            }
                            foreach (MsgMarketDepthD.DepthLine loDepthLine in loPendingDepthDepth.Offers)
                            {
                                loMsgDepthDepth.Offers.Add(new MsgMarketDepthD.DepthLine(loDepthLine.Price, loDepthLine.Volume, loDepthLine.NumOfOrders));
                            }
                            mMsgDepth.Message.TagData.set_Tag("SeqNum", mMsgSequence);
                        }
                    }
                }
                // The last trade is merged on each pass that has a pending book, whether or not
                // the book was new; AddTradeToDepthMsg ignores a trade that is not newer.
                AddTradeToDepthMsg(mMsgLastTrade.Message);
            }

            mMsgDepth.Message.SetDepth(loMsgDepthDepth);
            mMsgDepth.Message.SetMode(loMsgDepthMode);

            List<Message> loOutToHost = new List<Message>();
            // Throttle: post only when the cached tag is newer than the last post and at least
            // DepthBufferInterval ms have passed. For example, with 100 ms and a post 60 ms ago,
            // nothing is sent now. The tag stays newer, so a pass after the 100 ms mark posts the
            // book even without a new update.
            if ((mMsgDepth.Message != null) && (mMsgDepth.LastPostedSeq < (long)mMsgDepth.Message.TagData.get_Tag("SeqNum")) &&
                loPostedTime.Subtract(mMsgDepth.LastPostedTime).TotalMilliseconds >= DepthBufferInterval)
            {
                loOutToHost.Add(new MsgMarketDepthD(mMsgDepth.Message));
                mMsgDepth.LastPostedSeq = (long)mMsgDepth.Message.TagData.get_Tag("SeqNum");
                mMsgDepth.LastPostedTime = loPostedTime;
                if (Tracing.TraceData)
                {
                    moUpdateSampler._PostedDepthUpdates += 1;
                }
                PostMessagesToHost(loOutToHost, Tracing.TraceVerbose, Tracing.TraceVerbose);
            }
        }

        #endregion

        #region AddTradeToDepthMsg, AddTradeToWVAP, CalculateWVAP

        /// <summary>
        /// Merges a last-trade message into the cached depth message when its total traded volume
        /// exceeds the one already there. For example, cached TTV 40 and trade TTV 45 with volume 5
        /// update the fields, while a trade with TTV 40 is ignored. Every last-trade volume field,
        /// plain and spread, is set to the trade's volume, and both price fields to its price. The
        /// cached message is re-tagged with the current sequence so the next posting check sees it
        /// as newer.
        /// </summary>
        internal void AddTradeToDepthMsg(MsgMarketDepthTradeD poTradeMsg)
        {
            if (mMsgDepth != null && poTradeMsg != null)
            {
                MsgMarketDepthD.TradeData loTradeData = mMsgDepth.Message.GetTrade().Copy();
                if (loTradeData != null)
                {
                    if (poTradeMsg.TotalTradedVolume > loTradeData.TotalTradedVolume)
                    {
                        loTradeData.DueToSpread = poTradeMsg.DueToSpread;
                        loTradeData.AtBidOrOffer = poTradeMsg.AtBidOrOffer;
                        loTradeData.TotalTradedVolume = poTradeMsg.TotalTradedVolume;
                        // A trade change marks the whole message changed rather than a depth level
                        // subset.
                        mMsgDepth.Message.SetChangeLevel(DepthLevels.DLAll);

                        loTradeData.LastTradeTotalVolume = poTradeMsg.LastTradeVolume;
                        loTradeData.LastTradeVolume = poTradeMsg.LastTradeVolume;
                        loTradeData.LastTradeSpdTotalVolume = poTradeMsg.LastTradeVolume;
                        loTradeData.LastTradeSpdVolume = poTradeMsg.LastTradeVolume;

                        loTradeData.LastTradePrice = poTradeMsg.LastTradePrice;
                        loTradeData.LastTradeSpdPrice = poTradeMsg.LastTradePrice;

                        mMsgDepth.Message.TagData.set_Tag("SeqNum", mMsgSequence);
                        mMsgDepth.Message.SetTrade(loTradeData);
                    }
                }
            }
        }

        /// <summary>
        /// Adds one trade to the VWAP sums; any exception during the addition is swallowed and the
        /// sums keep whatever was added before it.
        /// </summary>
        internal void AddTradeToWVAP(TradeHistoryItem poTradeHistoryItem)
        {
            try
            {
                mdecCumulativePriceVolume += (poTradeHistoryItem.Price * (decimal)poTradeHistoryItem.Volume);
                mdecCumulativeVolume += poTradeHistoryItem.Volume;
            }
            catch (Exception){ }
        }

        /// <summary>
        /// Posts the volume-weighted average price when there is traded volume. For example, trades
        /// (100, 2) and (103, 1) give 303 divided by 3 = 101. A zero volume sum posts nothing. If
        /// the division throws, both sums are reset and nothing is posted. The new VWAP and its
        /// time are stored in moMarketSettlementMsg and posted in a new settlement message that
        /// also carries the stored settlement price and time.
        /// </summary>
        internal void CalculateWVAP()
        {
            try
            {
                Price? ldrVWAPrice = null;
                try
                {
                    if (mdecCumulativeVolume != 0)
                    {
                        ldrVWAPrice = new Price(mdecCumulativePriceVolume / mdecCumulativeVolume);
                    }
                }
                catch (Exception){
                    mdecCumulativePriceVolume = 0;
                    mdecCumulativeVolume = 0;
                }

                if (ldrVWAPrice != null)
                {
                    if (moMarketSettlementMsg != null)
                    {
                        MsgMarketSettlementD loMarketSettlementMsg = new MsgMarketSettlementD();
                        loMarketSettlementMsg.MarketID = MarketID;
                        // The same exchange ID string is used for the settlement messages built in
                        // GetSettlement.
                        loMarketSettlementMsg.ExchangeID = "SYN";
                        moMarketSettlementMsg.VWAPrice = loMarketSettlementMsg.VWAPrice = ldrVWAPrice;
                        moMarketSettlementMsg.VWAPTime = loMarketSettlementMsg.VWAPTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                        loMarketSettlementMsg.SettlementPrice = moMarketSettlementMsg.SettlementPrice;
                        loMarketSettlementMsg.SettlementTime = moMarketSettlementMsg.SettlementTime;
                        PostMessageToHost(loMarketSettlementMsg, false, false);
                    }
                }
            }
            catch (Exception Ex){
                Tracing.WarnTrace("SpreaderMarket.CalculateWVAP(), Market: [" + MarketID + "]. Exception when computing and posting VWAP. Error [" + Ex.ToString() + "]");
            }
        }

        #endregion

        #region PostToHost
        /// <summary>
        /// Filters and posts a batch. A depth message goes out only when ValidateMarketDepth
        /// returns Success, so one with NoMode or an empty book is dropped. Trade messages and all
        /// other types pass unchanged, with optional tracing. The remaining messages are posted
        /// together in one PostMessages call, and true is returned only if at least one was posted.
        /// </summary>
        internal bool PostMessagesToHost(List<Message> poMessages, bool pbTraceMarketDepth = false, bool pbTraceMarketDepthTrade = false)
        {
            bool lbRc = false;

            if (poMessages != null && poMessages.Count > 0)
            {
                List<Message> outToHost = new List<Message>();

                foreach (Message message in poMessages)
                {
                    if (message.MessageType == MessageType.MarketDepth2)
                    {
                        MsgMarketDepthD loMsgMarketDepth2 = message as MsgMarketDepthD;

                        if (ValidateMarketDepth(loMsgMarketDepth2) == DepthValidationResult.Success)
                        {
                            outToHost.Add(message);
                            if (pbTraceMarketDepth)
                            {
                                TraceMarketDepth(loMsgMarketDepth2);
                            }
                        }
                    }
                    else if (message.MessageType == MessageType.MarketDepthTrade2)
                    {
                        outToHost.Add(message);
                        if (Tracing.TraceTradeData)
                        {
                            MsgMarketDepthTradeD loMsgMarketDepthTradeD = message as MsgMarketDepthTradeD;
                            Tracing.InfoTrace("SpreaderMarket.PostMessagesToHost, Posted Trade Message. Market [{0}], Time: [{1:MM/dd/yyyy HH:mm:ss.fff}] TimeKind [{2}] Price [{3}] Vol [{4}] TotVol [{5}]", loMsgMarketDepthTradeD.MarketID, loMsgMarketDepthTradeD.Time, loMsgMarketDepthTradeD.Time.Kind.ToString(), loMsgMarketDepthTradeD.LastTradePrice.ToString(), loMsgMarketDepthTradeD.LastTradeVolume.ToString(), loMsgMarketDepthTradeD.TotalTradedVolume.ToString());
                        }
                        if (pbTraceMarketDepthTrade)
                        {
                            MsgMarketDepthTradeD loMsgMarketDepthTradeD = message as MsgMarketDepthTradeD;

                            TraceMarketDepthTrade(loMsgMarketDepthTradeD);
                        }
                    }
                    else
                    {
                        outToHost.Add(message);
                    }
                }

                if (outToHost.Count > 0)
                {
                    Spreader.SpreaderHost.PostMessages(outToHost);
                    lbRc = true;
                }
            }
            return lbRc;
        }

        /// <summary>
        /// Posts a single message with the same rules as PostMessagesToHost: a depth message needs
        /// a Success validation, and other types are posted directly. A null message or a rejected
        /// depth message returns false.
        /// </summary>
        internal bool PostMessageToHost(Message poMessage, bool pbTraceMarketDepth = false, bool pbTraceMarketDepthTrade = false)
        {
            bool lbRc = false;

            if (poMessage != null)
            {
                if (poMessage.MessageType == MessageType.MarketDepth2)
                {
                    MsgMarketDepthD loMsgMarketDepth2 = poMessage as MsgMarketDepthD;

                    if (ValidateMarketDepth(loMsgMarketDepth2) == DepthValidationResult.Success)
                    {
                        Spreader.SpreaderHost.PostMessage(poMessage);
                        if (pbTraceMarketDepth)
                        {
                            TraceMarketDepth(loMsgMarketDepth2);
                        }
                        lbRc = true;
                    }
                }
                else if (poMessage.MessageType == MessageType.MarketDepthTrade2)
                {
                    Spreader.SpreaderHost.PostMessage(poMessage);
                    if (pbTraceMarketDepthTrade)
                    {
                        MsgMarketDepthTradeD loMsgMarketDepthTradeD = poMessage as MsgMarketDepthTradeD;

                        TraceMarketDepthTrade(loMsgMarketDepthTradeD);
                    }
                    lbRc = true;
                }
                else
                {
                    Spreader.SpreaderHost.PostMessage(poMessage);
                    lbRc = true;
                }
            }
            return lbRc;
        }

        #endregion

        #region ValidateMarketDepth, InitializeMarket, RetireMarket()

        /// <summary>
        /// Classifies a depth message for posting. Null input, missing mode data or missing depth
        /// data give Failed. A NoMode mode gives Undefined. A book with no bids and no offers gives
        /// NoBook. A book with at least one bid or offer gives Success. Only Success lets the post
        /// methods send it.
        /// </summary>
        internal DepthValidationResult ValidateMarketDepth(MsgMarketDepthD oMsgMarketDepth2)
        {
            DepthValidationResult loDepthMsgValidateResult = DepthValidationResult.Failed;
            if (oMsgMarketDepth2 != null)
            {
                MsgMarketDepthD.ModeData loMode = oMsgMarketDepth2.GetMode();
                if (loMode != null)
                {
                    if (loMode.Mode == MarketMode.NoMode)
                        loDepthMsgValidateResult = DepthValidationResult.Undefined;
                    else
                    {
                        MsgMarketDepthD.DepthData loDepthData = oMsgMarketDepth2.GetDepth();
                        if (loDepthData != null)
                        {
                            if (loDepthData.Bids.Count > 0 || loDepthData.Offers.Count > 0)
                                loDepthMsgValidateResult = DepthValidationResult.Success;
                            else
                                loDepthMsgValidateResult = DepthValidationResult.NoBook;
                        }
                        else
                            loDepthMsgValidateResult = DepthValidationResult.Failed;
                    }
                }
                else
                    loDepthMsgValidateResult = DepthValidationResult.Failed;
            }

            return loDepthMsgValidateResult;
        }

        /// <summary>
        /// Reloads the legs from the current moDetails with the same rules as the constructor: each
        /// leg must resolve from the contract, and a side that differs from the definition is
        /// replaced by the definition's leg. Unlike the constructor it does not reseed leg
        /// settlements or recreate the pricer. Any unresolved or blank leg throws
        /// ApplicationException, leaving mLegMarketsByMarketID partly rebuilt and mLegMarkets
        /// unchanged.
        /// </summary>
        internal void InitializeMarket()
        {
            mDescription = moDetails.Description;
            List<LegMarket> loLegMarkets = new List<LegMarket>();
            // The map is cleared up front so legs dropped from the new details no longer pass the
            // check in Leg_MarketCheckSubscription.
            mLegMarketsByMarketID.Clear();
            for (int legIndex = 0; legIndex < moDetails.Legs.Count; legIndex++)
            {
                MsgMarketDetails.LegItem detailsLegItem = moDetails.Legs[legIndex];
                if ((detailsLegItem != null) && (!string.IsNullOrWhiteSpace(detailsLegItem.MarketID)))
                {
                    LegMarket leg = mSpreaderContract.GetUnderlyingMarket(detailsLegItem.MarketID);

                    if (leg != null)
                    {
                        if (mSpreaderContract.SpreadDefinition.Legs[legIndex].LegSide != leg.LegDefinition.LegSide)
                        {
                            Tracing.InfoTrace(
                                "SpreaderMarket().InitializeMarket: Contract leg side does not coincide. LegDef side set. Market [{0}] ContractLeg.Side [{1}] LegDef.Side [{2}]",
                                leg.Market.MarketID, mSpreaderContract.SpreadDefinition.Legs[legIndex].LegSide, leg.LegDefinition.LegSide);
                            //Update with contract after-save leg side.
                            leg = new LegMarket(mSpreaderContract.SpreadDefinition.Legs[legIndex], leg.Market);
                        }
                        loLegMarkets.Add(leg);
                        mLegMarketsByMarketID[detailsLegItem.MarketID] = leg;
                    }
                    else
                    {
                        throw new ApplicationException(string.Format(
                        "Unable to load leg [MarketID: {0}] for Custom Strategies market [ContractID: {1}, MarketID: {2}]",
                        detailsLegItem.MarketID, mSpreaderContract.ContractID, moDetails.MarketID));
                    }
                }
                else
                {
                    throw new ApplicationException(string.Format(
                        "Missing leg {0} definition for Custom Strategies market [ContractID: {1}, MarketID: {2}]",
                        legIndex, mSpreaderContract.ContractID, moDetails.MarketID));
                }
            }
            mLegMarkets = loLegMarkets.ToArray();

            Tracing.InfoTrace("SpreaderMarket().InitializeMarket: Strategy Market (Re)Initialized. Desc [{0}] MarketID [{1}] Hash [{2}]", Display.Description(true), this.MarketID, this.GetHashCode());
        }

        /// <summary>
        /// Marks the market disabled and, when the host is connected, lets SubscribeToDepth
        /// unsubscribe the legs and stop both threads. It then clears depth and raises
        /// MarketDisabled. mEnabled must be cleared first, because SubscribeToDepth reads it to
        /// choose the unsubscribe path.
        /// </summary>
        internal void DisableMarket()
        {
            mEnabled = false;
            if (Spreader.Host.IsConnected)
            {
                SubscribeToDepth();
            }
            ClearDepth();
            if (MarketDisabled != null)
            {
                try
                {
                    MarketDisabled(this, EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreaderMarket.DisableMarket(), MarketDisabled event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Callback from the matcher's chart data completion; it wakes the trade thread so trades
        /// loaded from history are processed.
        /// </summary>
        private void ChartDataComplete()
        {
            if (mTradeMatcher != null)
            {
                if (mTradeSyncEvent != null)
                {
                    mTradeSyncEvent.Set();
                }
            }
        }

        #endregion
        #region UpdateMarketDetails, TraceMarketDepthTrade(), TraceMarketDepth()

        /// <summary>
        /// Raises MarketDetailsUpdate while the market is enabled and traces any handler exception
        /// instead of throwing it.
        /// </summary>
        internal void UpdateMarketDetails()
        {
            // do not update market details if market is disabled.
            if (mEnabled)
            {
                if (MarketDetailsUpdate != null)
                {
                    try
                    {
                        MarketDetailsUpdate(this, EventArgs.Empty);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("SpreaderMarket.UpdateMarketDetails(), UpdateMarketDetails event handler raised an unhandled exception: {0}", ex);
                    }
                }
            }
        }

        /// <summary>
        /// Writes one trace line for a trade message, as a warning or as info depending on the
        /// flag; a null message writes an operations label instead.
        /// </summary>
        private void TraceMarketDepthTrade(MsgMarketDepthTradeD poDepthTrade, bool pbTraceWarning = false)
        {
            if (poDepthTrade == null)
            {
                Spreader.moSpreaderOperations.Label("SpreaderMarket::TraceMarketDepthTrade: Null MsgMarketDepthTrade2. No Trace.");
                return;
            }

            if (pbTraceWarning)
            {
                Tracing.WarnTrace(
                    "SpreadMarket::TraceMarketDepthTrade: Trade - MarketID [" + poDepthTrade.MarketID +
                    "] LastTradeTicks [" + poDepthTrade.LastTradePrice.ToString() + "] LastTradeVol  [" + poDepthTrade.LastTradeVolume.ToString() +
                    "] TotalTradeCount [" + poDepthTrade.TotalTradeCount.ToString() + "] TotalTradedVolume [" + poDepthTrade.TotalTradedVolume.ToString() +
                    "] Time [" + poDepthTrade.Time.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
            }
            else
            {
                Tracing.InfoTrace(
                    "SpreadMarket::TraceMarketDepthTrade: Trade - MarketID [" + poDepthTrade.MarketID +
                    "] LastTradeTicks [" + poDepthTrade.LastTradePrice.ToString() + "] LastTradeVol  [" + poDepthTrade.LastTradeVolume.ToString() +
                    "] TotalTradeCount [" + poDepthTrade.TotalTradeCount.ToString() + "] TotalTradedVolume [" + poDepthTrade.TotalTradedVolume.ToString() +
                    "] Time [" + poDepthTrade.Time.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
            }
        }

        /// <summary>
        /// Traces a depth message: a header with sequence tag, mode, change buffer, level and time,
        /// then one line each for non-empty bids, offers, implied bids and implied offers. When the
        /// message time is DateTime.MinValue or MaxValue, the host time is used instead and
        /// formatted with a trailing "-n" so such lines can be told apart.
        /// </summary>
        private void TraceMarketDepth(MsgMarketDepthD poDepth, bool pbTraceWarning = false)
        {
            if (poDepth == null)
            {
                Spreader.moSpreaderOperations.Label("SpreaderMarket::TraceMarketDepth: Null market MsgMarketDepth2. No Trace.");
                return;
            }

            MsgMarketDepthD.DepthData loMarketDepth2Depth = poDepth.GetDepth();

            if (loMarketDepth2Depth != null)
            {
                StringBuilder loBids = new StringBuilder();
                foreach (MsgMarketDepthD.DepthLine loLine in loMarketDepth2Depth.Bids)
                {
                    loBids.Append("("); loBids.Append(loLine.Price); loBids.Append(","); loBids.Append(loLine.Volume); loBids.Append(") ");
                }
                StringBuilder loOffers = new StringBuilder();
                foreach (MsgMarketDepthD.DepthLine loLine in loMarketDepth2Depth.Offers)
                {
                    loOffers.Append("("); loOffers.Append(loLine.Price); loOffers.Append(","); loOffers.Append(loLine.Volume); loOffers.Append(") ");
                }

                StringBuilder loImpliedBids = new StringBuilder();
                foreach (MsgMarketDepthD.DepthLine loLine in loMarketDepth2Depth.ImpliedBids)
                {
                    loImpliedBids.Append("("); loImpliedBids.Append(loLine.Price); loImpliedBids.Append(","); loImpliedBids.Append(loLine.Volume); loImpliedBids.Append(") ");
                }
                StringBuilder loImpliedOffers = new StringBuilder();
                foreach (MsgMarketDepthD.DepthLine loLine in loMarketDepth2Depth.ImpliedOffers)
                {
                    loImpliedOffers.Append("("); loImpliedOffers.Append(loLine.Price); loImpliedOffers.Append(","); loImpliedOffers.Append(loLine.Volume); loImpliedOffers.Append(") ");
                }
                string lsTime = "";
                DateTime loTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                if (poDepth.Time != DateTime.MinValue && poDepth.Time != DateTime.MaxValue)
                {
                    loTime = poDepth.Time;
                    lsTime = loTime.ToString("MM-dd-yyyy HH:mm:ss.fff");
                }
                else
                {
                    lsTime = loTime.ToString("MM-dd-yyyy HH:mm:ss.fff-n");
                }
                if (pbTraceWarning)
                {
                    Tracing.WarnTrace(
                        "SpreadMarket::TraceMarketDepth: [" + MarketID +
                        "] TagData1 [" + poDepth.TagData.get_Tag("SeqNum") + "] Mode [" + poDepth.GetMode().Mode.ToString() +
                        "] ChangeBuffer [" + poDepth.ChangeBuffer.ToString() + "] ChangeLevel [" + poDepth.ChangeLevel.ToString() +
                        "] Time [" + lsTime + "]");
                }
                else
                {
                    Tracing.InfoTrace(
                        "SpreadMarket::TraceMarketDepth: [" + MarketID +
                        "] TagData1 [" + poDepth.TagData.get_Tag("SeqNum") + "] Mode [" + poDepth.GetMode().Mode.ToString() +
                        "] ChangeBuffer [" + poDepth.ChangeBuffer.ToString() + "] ChangeLevel [" + poDepth.ChangeLevel.ToString() +
                        "] Time [" + lsTime + "]");
                }
                DateTime loRemoteTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                if (loBids.Length > 0)
                {
                    if (pbTraceWarning)
                    {
                        Tracing.WarnTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] Bids " + loBids.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] Bids " + loBids.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                } 
                if (loOffers.Length > 0)
                {
                    if (pbTraceWarning)
                    {
                        Tracing.WarnTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] Offers " + loOffers.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] Offers " + loOffers.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                } 
                if (loImpliedBids.Length > 0)
                {
                    if (pbTraceWarning)
                    {
                        Tracing.WarnTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] ImpliedBids " + loImpliedBids.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] ImpliedBids " + loImpliedBids.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                }
                if (loImpliedOffers.Length > 0)
                {
                    if (pbTraceWarning)
                    {
                        Tracing.WarnTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] ImpliedOffers " + loImpliedOffers.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreadMarket::TraceMarketDepth: [" + MarketID + "] ImpliedOffers " + loImpliedOffers.ToString().Trim() + " Time [" + loRemoteTime.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                    }
                } 
            }
        }

        /// <summary>
        /// Writes one operations label for a leg's MarketDepth with its market, mode, flags, time,
        /// buffer, level and price lists. GetSpreaderMarketMode calls it when a leg reports NoMode.
        /// </summary>
        private void TraceMarketDepth(MarketDepth poDepth)
        {
            if (poDepth == null)
            {
                Spreader.moSpreaderOperations.Label("SpreadMarket [] LegMarket [] Mode () - Null market depth. No trace.");
                return;
            }

            String lsBids = "(";
            for (int liBidIdx = 0; liBidIdx < poDepth.Bids.Count - 1; liBidIdx++)
            {
                PriceVolume loBid = poDepth.Bids.GetByIndex(liBidIdx);
                lsBids += loBid.Price + ",";
            }
            lsBids = lsBids.TrimEnd(new char[] { ',' });
            lsBids += ")";

            String lsOffers = "(";
            for (int liOfferIdx = 0; liOfferIdx < poDepth.Offers.Count - 1; liOfferIdx++)
            {
                PriceVolume loOffer = poDepth.Offers.GetByIndex(liOfferIdx);
                lsOffers += loOffer.Price + ",";
            }
            lsOffers = lsOffers.TrimEnd(new char[] { ',' });
            lsOffers += ")";

            String lsImpliedBids = "(";
            for (int liBidIdx = 0; liBidIdx < poDepth.ImpliedBids.Count - 1; liBidIdx++)
            {
                PriceVolume loBid = poDepth.ImpliedBids.GetByIndex(liBidIdx);
                lsImpliedBids += loBid.Price + ",";
            }
            lsImpliedBids = lsImpliedBids.TrimEnd(new char[] { ',' });
            lsImpliedBids += ")";

            String lsImpliedOffers = "(";
            for (int liOfferIdx = 0; liOfferIdx < poDepth.ImpliedOffers.Count - 1; liOfferIdx++)
            {
                PriceVolume loOffer = poDepth.ImpliedOffers.GetByIndex(liOfferIdx);
                lsImpliedOffers += loOffer.Price + ",";
            }
            lsImpliedOffers = lsImpliedOffers.TrimEnd(new char[] { ',' });
            lsImpliedOffers += ")";

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] LegMarket [" + ((poDepth.Market == null) ? "" : poDepth.Market.MarketID) +
                "] Mode (" + poDepth.Mode.ToString() + ") Flag [" + poDepth.Flags.ToString() +
                 "] Time [" + poDepth.Time.ToString() +
                 "] Buffer [" + poDepth.ChangeBuffer.ToString() + "] Level [" + poDepth.ChangeLevel.ToString() +
                 "] Bids " + lsBids +
                 " Offers " + lsOffers +
                 " ImpBids " + lsImpliedBids +
                 " ImpOffers " + lsImpliedOffers);
        }
        #endregion

        #region GetSpreaderMarketMode & PostSpreadMarketMode
        /// <summary>
        /// Derives the spread mode from the leg modes and records every leg mode it reads in the
        /// tracker. When the market is enabled, the first leg's mode is the starting value. A later
        /// leg with a different mode replaces it with the first mode from this list found on either
        /// side: NoMode, Suspended, Crossing, Guaranteed, NoOverlay, Lockable, Inverted, Choice,
        /// Implied, Holding, Trading, Halted, Expired, else Closed. For example, legs Trading and
        /// Halted give Trading. A disabled market gives NoMode. Optionally posts the result, then
        /// stores it under this spread's MarketID.
        /// </summary>
        public MarketMode GetSpreaderMarketMode(string psSource, bool pbPostToHost = false, bool pbForcePost = false)
        {
            MarketMode loRc = MarketMode.NoMode;

            if (mEnabled)
            {
                for (int i = 0; i < mLegMarkets.Length; i++)
                {
                    MarketDepth loLeggarketDepth = mLegMarkets[i].Market.GetDepth();
                    MarketMode lMode = loLeggarketDepth.Mode;
                    try
                    {
                        if (mdMarketModeTracker.ContainsKey(mLegMarkets[i].Market.MarketID))
                        {
                            if (mdMarketModeTracker[mLegMarkets[i].Market.MarketID] != lMode)
                            {
                                mdMarketModeTracker[mLegMarkets[i].Market.MarketID] = lMode;
                                if (lMode == MarketMode.NoMode)
                                {
                                    // A leg reporting NoMode gets its full depth traced once per
                                    // change into NoMode, so that state can be examined later.
                                    TraceMarketDepth(loLeggarketDepth);
                                }
                            }
                        }
                        else
                        {
                            mdMarketModeTracker[mLegMarkets[i].Market.MarketID] = lMode;
                            if (lMode == MarketMode.NoMode)
                            {
                                TraceMarketDepth(loLeggarketDepth);
                            }
                        }
                    }
                    catch (Exception)
                    {
                        Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] LegMarket [" + mLegMarkets[i].Market.MarketID + "] update exception Leg Spread Mode (" + lMode.ToString() + ")");
                    }
                    if (i == 0)
                    {
                        loRc = loLeggarketDepth.Mode;
                    }
                    else
                    {
                        if (loRc != lMode)
                        {
                            if (loRc == MarketMode.NoMode || lMode == MarketMode.NoMode)
                            {
                                loRc = MarketMode.NoMode;
                                // Each match in this chain stops scanning, so legs after that
                                // point are neither compared nor updated in the tracker on this
                                // call.
                                break;
                            }
                            else
                            {
                                if (loRc == MarketMode.Suspended || lMode == MarketMode.Suspended)
                                {
                                    loRc = MarketMode.Suspended;
                                    break;
                                }
                                else
                                {
                                    if (loRc == MarketMode.Crossing || lMode == MarketMode.Crossing)
                                    {
                                        loRc = MarketMode.Crossing;
                                        break;
                                    }
                                    else
                                    {
                                        if (loRc == MarketMode.Guaranteed || lMode == MarketMode.Guaranteed)
                                        {
                                            loRc = MarketMode.Guaranteed;
                                            break;
                                        }
                                        else
                                        {
                                            if (loRc == MarketMode.NoOverlay || lMode == MarketMode.NoOverlay)
                                            {
                                                loRc = MarketMode.NoOverlay;
                                                break;
                                            }
                                            else
                                            {
                                                if (loRc == MarketMode.Lockable || lMode == MarketMode.Lockable)
                                                {
                                                    loRc = MarketMode.Lockable;
                                                    break;
                                                }
                                                else
                                                {
                                                    if (loRc == MarketMode.Inverted || lMode == MarketMode.Inverted)
                                                    {
                                                        loRc = MarketMode.Inverted;
                                                        break;
                                                    }
                                                    else
                                                    {
                                                        if (loRc == MarketMode.Choice || lMode == MarketMode.Choice)
                                                        {
                                                            loRc = MarketMode.Choice;
                                                            break;
                                                        }
                                                        else
                                                        {
                                                            if (loRc == MarketMode.Implied || lMode == MarketMode.Implied)
                                                            {
                                                                loRc = MarketMode.Implied;
                                                                break;
                                                            }
                                                            else
                                                            {
                                                                if (loRc == MarketMode.Holding || lMode == MarketMode.Holding)
                                                                {
                                                                    loRc = MarketMode.Holding;
                                                                    break;
                                                                }
                                                                else
                                                                {
                                                                    if (loRc == MarketMode.Trading || lMode == MarketMode.Trading)
                                                                    {
                                                                        loRc = MarketMode.Trading;
                                                                        break;
                                                                    }
                                                                    else
                                                                    {
                                                                        if (loRc == MarketMode.Halted || lMode == MarketMode.Halted)
                                                                        {
                                                                            loRc = MarketMode.Halted;
                                                                            break;
                                                                        }
                                                                        else
                                                                        {
                                                                            if (loRc == MarketMode.Expired || lMode == MarketMode.Expired)
                                                                            {
                                                                                // Expired and Closed do not break, so scanning
                                                                                // continues; a further leg that differs from the
                                                                                // result is compared again.
                                                                                loRc = MarketMode.Expired;
                                                                            }
                                                                            else
                                                                            {
                                                                                loRc = MarketMode.Closed;
                                                                            }
                                                                        }
                                                                    }
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            if (pbPostToHost)
            {
                // Posting happens before the tracker update below, because PostSpreadMarketMode
                // detects a change by comparing with the tracker's previous value for this spread.
                PostSpreadMarketMode(loRc, psSource, pbForcePost);
            }

            if (mdMarketModeTracker.ContainsKey(MarketID))
            {
                if (mdMarketModeTracker[MarketID] != loRc)
                {
                    Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] changed Spread Mode (" + mdMarketModeTracker[MarketID].ToString() + ") to (" + loRc.ToString() + ")");
                    mdMarketModeTracker[MarketID] = loRc;
                }
            }
            else
            {
                Spreader.moSpreaderOperations.Label("SpreadMarket [" + MarketID + "] New Spread Mode (" + loRc.ToString() + ")");
                mdMarketModeTracker[MarketID] = loRc;
            }
            return loRc;
        }

        /// <summary>
        /// Posts a mode-only depth update unless the mode is Suspended or NoMode. Without force it
        /// posts only when the mode differs from the tracked spread mode or none is tracked yet. It
        /// replaces the cached depth message with a new one carrying the mode and, when the pending
        /// book is non-empty, that book and the last trade. The new message is tagged with the last
        /// posted sequence, so ProcessImpliedDepth does not post it again unless something newer is
        /// merged. A forced post with no pending book sends the mode alone. It returns the post
        /// result, or false when nothing was sent.
        /// </summary>
        private bool PostSpreadMarketMode(MarketMode penMode, string psSource, bool pbForcePost = false)
        {
            bool lbRc = false;
            if ((penMode != MarketMode.Suspended) && (penMode != MarketMode.NoMode))
            {
                bool lbPostMarketMode = false;
                if (pbForcePost)
                {
                    lbPostMarketMode = true;
                }
                else
                {
                    if (MarketModeTracker.ContainsKey(MarketID))
                    {
                        if (penMode != MarketModeTracker[MarketID])
                        {
                            lbPostMarketMode = true;
                        }
                    }
                    else
                    {
                        lbPostMarketMode = true;
                    }
                }

                if ((mMsgDepth != null) & lbPostMarketMode)
                {
                    // Replacing the cached message drops its previous trade data;
                    // AddTradeToDepthMsg below puts the last trade back when one exists.
                    mMsgDepth.Message = new MsgMarketDepthD();
                    try
                    {
                        mMsgDepth.Message.MarketID = MarketID;
                        mMsgDepth.Message.TagData.set_Tag("SeqNum", mMsgDepth.LastPostedSeq);
                        mMsgDepth.Message.Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                        MsgMarketDepthD.ModeData loMode = new MsgMarketDepthD.ModeData();
                        loMode.Mode = penMode;

                        mMsgDepth.Message.SetMode(loMode);
                        if (mPendingDepth != null)
                        {
                            MsgMarketDepthD.DepthData loPendingDepth = mPendingDepth.GetDepth();
                            if (loPendingDepth != null && (loPendingDepth.Bids.Count > 0 || loPendingDepth.Offers.Count > 0))
                            {
                                mMsgDepth.Message.SetDepth(loPendingDepth);
                                AddTradeToDepthMsg(mMsgLastTrade.Message);
                                if (Tracing.TraceTradeData)
                                {
                                    Tracing.InfoTrace("SpreaderMarket.PostSpreadMarketMode, Posted Market Mode To Host - MarketID [" + mMsgDepth.Message.MarketID +
                                        "] Mode [" + mMsgDepth.Message.GetMode().Mode.ToString() + "] Time [" + mMsgDepth.Message.Time.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                                }
                                
                                return PostMessageToHost(mMsgDepth.Message);
                            }
                        }
                        else
                        {
                            if (pbForcePost)
                            {
                                AddTradeToDepthMsg(mMsgLastTrade.Message);
                                if (Tracing.TraceTradeData)
                                {
                                    Tracing.InfoTrace("SpreaderMarket.PostSpreadMarketMode, Posted Market Mode To Host (Forced with No Depth)- MarketID [" + mMsgDepth.Message.MarketID +
                                        "] Mode [" + mMsgDepth.Message.GetMode().Mode.ToString() + "] Time [" + mMsgDepth.Message.Time.ToString("MM-dd-yyyy HH:mm:ss.fff") + "]");
                                }
                                return PostMessageToHost(mMsgDepth.Message);
                            }
                        }
                    }
                    catch (Exception Ex)
                    {
                        Spreader.moSpreaderOperations.Label("SpreaderMarket.PostSpreadMarketMode, Market [" + MarketID + "] Exception [" + Ex.ToString() + "]");
                        return false;
                    }
                }
            }
            return lbRc;
        }
        #endregion

        #region GetSettlement & PostDepthMessage
        /// <summary>
        /// Computes the spread settlement as the implied buy price of the leg settlements, using
        /// each leg's trade ratio and side. Every leg must have a stored settlement with a nonzero
        /// price, otherwise the result is an empty message. The settlement time is the latest leg
        /// settlement time; legs at 10:00 and 10:05 give 10:05. A new price replaces the stored
        /// settlement, and with pbPostToHost it is posted along with labels for each leg. An
        /// unchanged price is neither stored again nor posted. Exceptions are traced and return the
        /// message built so far.
        /// </summary>
        public MsgMarketSettlementD GetSettlement(bool pbPostToHost = false)
        {
            MsgMarketSettlementD lMarketSettlementMsg = new MsgMarketSettlementD();
            try
            {
                bool lbLegMarketsHaveSettlments = false;
                // The loop stops at the first leg without a usable settlement, so one missing leg
                // blocks the spread settlement.
                foreach (LegMarket lLegMarket in mLegMarkets)
                {
                    if (mLegSettlements.ContainsKey(lLegMarket.Market.MarketID))
                    {
                        if (mLegSettlements[lLegMarket.Market.MarketID].Price.GetValueOrDefault() != 0)
                        {
                            lbLegMarketsHaveSettlments = true;
                        }
                        else
                        {
                            //Legs do not have standing settlements.
                            lbLegMarketsHaveSettlments = false;
                            break;
                        }
                    }
                    else
                    {
                        //Legs do not have settlements.
                        lbLegMarketsHaveSettlments = false;
                        break;
                    }
                }

                Price? ldrSettlementPrice = null;
                List<PriceQuote> loLegsSettlementPriceQuotes = new List<PriceQuote>();
                if (lbLegMarketsHaveSettlments)
                {
                    for (int i = 0; i < LegMarkets.Count; i++)
                    {
                        Price? ldSettlementPrice = mLegSettlements[LegMarkets[i].Market.MarketID].Price;
                        PriceQuote loPriceQuote = new PriceQuote(LegMarkets[i].Market, ldSettlementPrice, SpreadDefinition.Legs[i].TradeRatio,
                            SpreadDefinition.Legs[i].LegSide, QuoteType.None);
                        loLegsSettlementPriceQuotes.Add(loPriceQuote);
                    }

                    ldrSettlementPrice = PriceCalc.ComputeImpliedPrice(BuySell.Buy, loLegsSettlementPriceQuotes.ToArray(), true);
                }

                if (ldrSettlementPrice != null)
                {
                    lMarketSettlementMsg.MarketID = MarketID;
                    lMarketSettlementMsg.ExchangeID = "SYN";
                    lMarketSettlementMsg.SettlementPrice = ldrSettlementPrice;
                    long lSettlementTime = 0;
                    for (int i = 0; i < LegMarkets.Count; i++)
                    {
                        lSettlementTime = Math.Max(lSettlementTime, mLegSettlements[LegMarkets[i].Market.MarketID].Time.Ticks);
                    }
                    lMarketSettlementMsg.SettlementTime = new DateTime(lSettlementTime);

                    bool lbIsSettlementUpdated = false;

                    // Comparing with the stored price makes repeated calls idempotent; only a
                    // changed price is stored and posted.
                    if (moMarketSettlementMsg.SettlementPrice != lMarketSettlementMsg.SettlementPrice)
                    {
                        if (pbPostToHost)
                        {
                            Spreader.moSpreaderOperations.Label(
                                "SpreaderMarket.GetSettlement() - Previous Last Settlement. MarketID [" + MarketID + "] Time [ " + lMarketSettlementMsg.SettlementTime.ToString() +
                                "] Last Settlement [" + moMarketSettlementMsg.SettlementPrice.ToString() + "]");
                        }

                        moMarketSettlementMsg = lMarketSettlementMsg;
                        Tracing.InfoTrace("SpreaderMarket::GetSettlement(), Stored. Last Settlement [{0}] Market [{1}] MarketID [{2}]", lMarketSettlementMsg.SettlementPrice.ToString(), this.Display.Description(true), this.MarketID);
                        lbIsSettlementUpdated = true;
                    }

                    if (pbPostToHost & lbIsSettlementUpdated)
                    {
                        PostMessageToHost(lMarketSettlementMsg); 
                        Spreader.moSpreaderOperations.Label(string.Format("SpreaderMarket::GetSettlement(), Posted. Last Settlement [{0}] Market [{1}] MarketID [{2}]", lMarketSettlementMsg.SettlementPrice.ToString(), this.Display.Description(true), this.MarketID));
                        foreach (LegMarket lLegMarket in mLegMarkets)
                        {
                            if (mLegSettlements.ContainsKey(lLegMarket.Market.MarketID))
                            {
                                if (mLegSettlements[lLegMarket.Market.MarketID].Price.GetValueOrDefault() != 0)
                                {
                                    Spreader.moSpreaderOperations.Label(
                                        "SpreaderMarket.GetSettlement() - From Leg MarketID [" + lLegMarket.Market.MarketID + "] Time [" + mLegSettlements[lLegMarket.Market.MarketID].Time.ToString() +
                                        "] Leg Last Settlement [" + mLegSettlements[lLegMarket.Market.MarketID].Price.ToString() + "]");
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception Ex)
            {
                Tracing.ErrorTrace("SpreaderMarket.GetSettlement(), Strategy GetSettlement Failed. [{0}], ", Ex.Message);
            }

            return lMarketSettlementMsg;
        }

        /// <summary>
        /// Builds an implied book from the given calculator, or computes one if none is given, and
        /// posts it when it has any level. The mode is computed with posting on, so a mode change
        /// is also posted. The last trade is merged into the cached depth message, and the base
        /// GetDepth result is returned. An empty book is traced and returns null, and so does an
        /// exception.
        /// </summary>
        public MarketDepth PostSpreadMarketDepth(DepthCalc2 poDepthCalc = null)
        {
            MarketDepth loMarketDepth = null;
            try
            {
                DepthCalc2 loDepCalc = null;
                if (poDepthCalc != null)
                {
                    loDepCalc = poDepthCalc;
                }
                else
                {
                    loDepCalc = new DepthCalc2(this);
                    loDepCalc.CalcImpliedDepth(mMaxDepthLevels, SpreadDefinition);
                }
                
                if (loDepCalc != null)
                {
                    MsgMarketDepthD loMsgMarketDepth2 = new MsgMarketDepthD();
                    MsgMarketDepthD.DepthData loMsgMarketDepth2Depth = loMsgMarketDepth2.GetDepth();
                    MsgMarketDepthD.ModeData loMsgMarketDepth2Mode = loMsgMarketDepth2.GetMode();

                    loMsgMarketDepth2.TagData.set_Tag("SeqNum", 0);
                    loMsgMarketDepth2Mode.Mode = GetSpreaderMarketMode("SpreaderMarket::PostDepthMessage", true, false);

                    foreach (PriceQuote loPq in loDepCalc.ImpliedBids)
                    {
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundDown(this);
                        loMsgMarketDepth2Depth.Bids.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    foreach (PriceQuote loPq in loDepCalc.ImpliedOffers)
                    {
                        Price loRoundedPrice = loPq.Price.GetValueOrDefault().RoundUp(this);
                        loMsgMarketDepth2Depth.Offers.Add(new MsgMarketDepthD.DepthLine(loRoundedPrice, loPq.Volume, 0));
                    }

                    if (loMsgMarketDepth2Depth.Bids.Count > 0 || loMsgMarketDepth2Depth.Offers.Count > 0)
                    {
                        List<Message> loOutToHost = new List<Message>();
                        loOutToHost.Add(loMsgMarketDepth2);
                        AddTradeToDepthMsg(mMsgLastTrade.Message);
                        PostMessagesToHost(loOutToHost);
                        loMarketDepth = GetDepth();
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreaderMarket.PostDepthMessage(), No Bids or Offer for Spread Market [{0}] Mode [{1}] Bids ({2}) Offers ({3}) ",
                            this.MarketID, loMsgMarketDepth2Mode.Mode.ToString(), loMsgMarketDepth2Depth.Bids.Count.ToString(), loMsgMarketDepth2Depth.Offers.Count.ToString());
                    }
                }
            }
            catch (Exception Ex)
            {
                Tracing.WarnTrace("SpreaderMarket.PostDepthMessage(), Posting Implied Depth Failed for Spread Market [{0}] Error=[{1}]", this.MarketID, Ex.Message);
                return loMarketDepth;
            }
            return loMarketDepth;
        }
        #endregion

        /// <summary>
        /// Counts depth and trade activity for one market and traces rates on a timer. The market
        /// increments the public counters. Every SamplingPeriod seconds Sampler_Tick traces totals
        /// and per-second rates and then records the totals as the baseline for the next tick. It
        /// exists only when Tracing.TraceData was on when the market was constructed.
        /// </summary>
        public class DepthTradeUpdateSampler
        {
            private SpreaderMarket moMarket;
            private PerformanceSnapshot moPerformanceSnap;

            /// <summary>
            /// Public counters written directly by the market's handlers and threads without
            /// locking; the sampler only reads them on its timer.
            /// </summary>
            public ulong _ReceivedDepthUpdates = 0;
            public ulong _ProcessedDepthUpdates = 0;
            public ulong _PostedDepthUpdates = 0;
            public ulong _ReceivedTradeUpdates = 0;
            public ulong _ProcessedTradeUpdates = 0;
            public ulong _PostedTradeUpdates = 0;
            ulong miPreviousReceivedDepthUpdates = 0;
            ulong miPreviousProcessedDepthUpdates = 0;
            ulong miPreviousPostedDepthUpdates = 0;
            ulong miPreviousReceivedTradeUpdates = 0;
            ulong miPreviousProcessedTradeUpdates = 0;
            ulong miPreviousPostedTradeUpdates = 0;
            /// <summary>
            /// Timer period in seconds; a value of 0 makes Sampler_Tick skip tracing while still
            /// updating the baselines.
            /// </summary>
            uint miSamplingPeriod = 10; // Every 10 seconds
            /// <summary>
            /// When set, each depth sample line also carries the market's best bid and offer from
            /// Snap.
            /// </summary>
            bool mbTraceLastMarketTopDepthTrade = false;
            /// <summary>
            /// When set, a depth sample line is written even if no depth updates arrived in the
            /// period.
            /// </summary>
            bool mbForceSampleTrace = false;
            System.Timers.Timer moSamplingTimer = null;

            public DepthTradeUpdateSampler(SpreaderMarket poMarket)
            {
                moMarket = poMarket;
                // The market's snapshot is shared when it exists so performance figures match
                // those in the market's own logs.
                moPerformanceSnap = poMarket.moPerformanceSnapshot == null ? new PerformanceSnapshot() : poMarket.moPerformanceSnapshot;
            }

            public bool TraceDepth
            {
                get
                {
                    return mbTraceLastMarketTopDepthTrade;
                }
                set
                {
                    mbTraceLastMarketTopDepthTrade = value;
                }
            }

            public uint SamplingPeriod
            {
                get
                {
                    return miSamplingPeriod;
                }
                set
                {
                    miSamplingPeriod = value;
                }
            }

            public bool ForceSampleTrace
            {
                get
                {
                    return mbForceSampleTrace;
                }
                set
                {
                    mbForceSampleTrace = value;
                }
            }

            /// <summary>
            /// Traces one sample per timer tick. Rates are the change since the last tick divided
            /// by the period; for example, 250 new received depth updates in a 10 second period
            /// show as 25. The depth line is written when depth updates arrived or the force flag
            /// is set, and the trade line when processed trades changed. The finally block stores
            /// the new baselines even when tracing throws, so the next tick measures only its own
            /// period.
            /// </summary>
            void Sampler_Tick(object sender, ElapsedEventArgs e)
            {
                try
                {
                    if (miSamplingPeriod != 0)
                    {
                        string lsPerf = "";
                        // Depth updates activity
                        if (((_ReceivedDepthUpdates - miPreviousReceivedDepthUpdates) > 0) || ForceSampleTrace)
                        {
                            lsPerf = moPerformanceSnap.GetCurrentPerformance();
                            Tracing.InfoTrace("SpreaderMarket::DepthTradeUpdateSampler, Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] RDU [{4},{5}] PDU [{6},{7}] PODU [{8},{9}] {10} {11}",
                                HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), moMarket.Display.Description(true), moMarket.MarketID, moMarket.GetHashCode(),
                                _ReceivedDepthUpdates, (_ReceivedDepthUpdates - miPreviousReceivedDepthUpdates) / (double)miSamplingPeriod,
                                _ProcessedDepthUpdates, (_ProcessedDepthUpdates - miPreviousProcessedDepthUpdates) / (double)miSamplingPeriod,
                                _PostedDepthUpdates, (_PostedDepthUpdates - miPreviousPostedDepthUpdates) / (double)miSamplingPeriod,
                                lsPerf, TraceDepth ? Snap() : "");
                        }
                
                        // Trade updates activity
                        if ((_ProcessedTradeUpdates - miPreviousProcessedTradeUpdates) != 0)
                        {
                            if (lsPerf == "")
                            {
                                lsPerf = moPerformanceSnap.GetCurrentPerformance();
                            }
                            Tracing.InfoTrace("SpreaderMarket::TradeTradeUpdateSampler, Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] LRTU [{4},{5}] PTU [{6},{7}] POTU [{8},{9}] {10}",
                                HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), moMarket.Display.Description(true), moMarket.MarketID, moMarket.GetHashCode(),
                                _ReceivedTradeUpdates, (_ReceivedTradeUpdates - miPreviousReceivedTradeUpdates) / (double)miSamplingPeriod,
                                _ProcessedTradeUpdates, (_ProcessedTradeUpdates - miPreviousProcessedTradeUpdates) / (double)miSamplingPeriod,
                                _PostedTradeUpdates, (_PostedTradeUpdates - miPreviousPostedTradeUpdates) / (double)miSamplingPeriod, lsPerf);
                        }
                    }
                }
                catch (Exception Ex)
                {
                    Tracing.WarnTrace("SpreaderMarket::DepthTradeUpdateSampler, Exception in generating stats for sample: Error [{0}] ", Ex.ToString());
                }
                finally
                {
                    miPreviousReceivedDepthUpdates = _ReceivedDepthUpdates;
                    miPreviousProcessedDepthUpdates = _ProcessedDepthUpdates;
                    miPreviousPostedDepthUpdates = _PostedDepthUpdates;
                    miPreviousReceivedTradeUpdates = _ReceivedTradeUpdates;
                    miPreviousProcessedTradeUpdates = _ProcessedTradeUpdates;
                    miPreviousPostedTradeUpdates = _PostedTradeUpdates;
                }
            }

            /// <summary>
            /// Resumes the existing timer, or creates one that fires every miSamplingPeriod seconds
            /// and attaches Sampler_Tick.
            /// </summary>
            public void Start( )
            {
                if (moSamplingTimer != null)
                {
                    moSamplingTimer.Start();
                }
                else
                {  
                    moSamplingTimer = new System.Timers.Timer(miSamplingPeriod * 1000);
                    moSamplingTimer.Elapsed += Sampler_Tick;
                    moSamplingTimer.Enabled = true;
                    moSamplingTimer.Start();
                }
                Tracing.InfoTrace("SpreaderMarket::DepthTradeUpdateSampler:Start, Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] {4}",
                    HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), moMarket.Display.Description(true), moMarket.MarketID, moMarket.GetHashCode(), moPerformanceSnap.GetCurrentPerformance());
            }

            /// <summary>
            /// Like Start() but takes a period in seconds. On an existing timer a positive value
            /// replaces the stored period and 0 keeps it. On a new timer the given value is used
            /// directly and stored.
            /// </summary>
            public void Start(uint piSamplingPeriod = 0)
            {
                if (moSamplingTimer != null)
                {
                    miSamplingPeriod = piSamplingPeriod > 0 ? piSamplingPeriod : miSamplingPeriod;
                    moSamplingTimer.Interval = miSamplingPeriod * 1000;
                    moSamplingTimer.Start();
                }
                else
                {
                    moSamplingTimer = new System.Timers.Timer(piSamplingPeriod * 1000);
                    moSamplingTimer.Elapsed += Sampler_Tick;
                    moSamplingTimer.Enabled = true;
                    miSamplingPeriod = piSamplingPeriod;
                    moSamplingTimer.Start();
                }
                Tracing.InfoTrace("SpreaderMarket::DepthTradeUpdateSampler:Start, Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] {4}",
                    HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), moMarket.Display.Description(true), moMarket.MarketID, moMarket.GetHashCode(), moPerformanceSnap.GetCurrentPerformance());
            }

            /// <summary>
            /// Stops the timer without disposing it, so Start resumes it with the same handler and
            /// period.
            /// </summary>
            public void Stop()
            {
                if (moSamplingTimer != null)
                {
                    // Will be resumed and use the same sampling period
                    moSamplingTimer.Stop();
                    Tracing.InfoTrace("SpreaderMarket::DepthTradeUpdateSampler:Stop, Time [{0}] Desc [{1}] MarketID [{2}] Hash [{3}] {4}",
                        HighResolutionDateTime.Now.ToString("hh:mm:ss.fff"), moMarket.Display.Description(true), moMarket.MarketID, moMarket.GetHashCode(), moPerformanceSnap.GetCurrentPerformance());
                }
            }

            /// <summary>
            /// Returns the market's best bid and offer with volumes as display text, or an empty
            /// string without a market.
            /// </summary>
            public string Snap()
            {
                string lsSnap = "";
                if (moMarket != null)
                {
                    MarketDepth loMarketDepth = moMarket.GetDepth();
                    PriceVolume loPriceVolBid = loMarketDepth.BestBid;
                    PriceVolume loPriceVolOffer = loMarketDepth.BestOffer;
                    lsSnap =
                           "BestBid (" + Price.ToDisplay(moMarket, loPriceVolBid.Price) + "," + loPriceVolBid.Volume + ")" +
                           " BestOffer (" + Price.ToDisplay(moMarket, loPriceVolOffer.Price) + "," + loPriceVolOffer.Volume + ")";
                }
                return lsSnap;
            }

            /// <summary>
            /// Zeros every counter and baseline so the next sample starts from nothing; the depth
            /// thread calls it before starting the sampler.
            /// </summary>
            public void Reset()
            {
                _ReceivedDepthUpdates = 0;
                _ProcessedDepthUpdates = 0;
                _PostedDepthUpdates = 0;
                miPreviousReceivedDepthUpdates = 0;
                miPreviousProcessedDepthUpdates = 0;
                miPreviousPostedDepthUpdates = 0;
                _ReceivedTradeUpdates = 0;
                _ProcessedTradeUpdates = 0;
                _PostedTradeUpdates = 0;
                miPreviousReceivedTradeUpdates = 0;
                miPreviousProcessedTradeUpdates = 0;
                miPreviousPostedTradeUpdates = 0;
            }
        }

        #endregion
    }
}
