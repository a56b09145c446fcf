/*
 * Accumulates trades for one or more trade dates as TPOs keyed by trade date, interval time and a
 * floored price grid, and derives market-profile statistics from them. Ticks enter through
 * AddTrade, which marks the first trade of each period as opening and every trade as closing,
 * hands the TPO to AddTPO for session filtering, rounding and merging, and then raises NewTrade. A
 * profile built on HostData copies the TPOs of each per-date host profile in UpdateToBase and
 * subscribes to their NewTrade events, so later host trades flow into it; Dispose removes those
 * subscriptions. Rows, letters, POC, value areas, initial balance and opening range are rebuilt
 * only by ComputeProfile, and NeedsRecompute reports whether TPOs were added since the last
 * compute.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.MarketProfile.Collections;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// Enumerating a ProfileData yields the TPOs of its collection, so one profile can be replayed
    /// into another through AddTPO, as UpdateToBase does.
    /// </summary>
    internal class ProfileData : IEnumerable<TPO>, IDisposable
    {
        /// <summary>
        /// Starts empty and, in the session constructor, is expanded by each session's trade date;
        /// AddTrade rejects ticks whose trade date falls outside it, and Dispose walks it day by
        /// day.
        /// </summary>
        private  DateRange               mTradeDates = DateRange.Empty;
        private  TPOInterval             mTPOInterval;
        private  ProfileSession[]        mProfileSessions;
        private  readonly IMarket        mMarket;
        private  readonly int            mSymbolPriceIncrements;
        private  TPOCollection           mTPOs              = new TPOCollection();
        /// <summary>
        /// Lets only the first opening TPO added set mFirstPrice; UpdateToBase clears it together
        /// with the collection.
        /// </summary>
        private  bool                    mHaveFistPrice     = false;
        private  Price                   mFirstPrice;
        private  Price                   mLastPrice;
        private  Range<Price>            mPriceRange        = Range<Price>.Empty;
        private  int                     mTotalVolume       = 0;
        private  int                     mBidVolume         = 0;
        private  int                     mOfferVolume       = 0;
        /// <summary>
        /// True once the TPO collection reflects its source: set at once by the session
        /// constructor, and by UpdateToBase only when the host had all dates loaded without a
        /// pending flush. AddTrade and ComputeDataProfile retry UpdateToBase while it is false.
        /// </summary>
        private  bool                    mIsCreated         = false;
        /// <summary>
        /// Set at the end of every AddTPO call that passes the session check, and cleared at the
        /// start of ComputeDataProfile even when that compute exits early.
        /// </summary>
        private  bool                    mNeedsRecompute    = true;

        /// <summary>
        /// One row per price step from the low to the high of mPriceRange, keyed by rounded price;
        /// rebuilt on each compute, so empty until ComputeProfile runs.
        /// </summary>
        private  Dictionary<Price,TPORow>  mRows            = new Dictionary<Price, TPORow>();
        /// <summary>
        /// Per-period letter data, in the order periods are met while walking the TPO collection
        /// during compute.
        /// </summary>
        private  List<TPOLetterData>     mLetters           = new List<TPOLetterData>();
        private  Price                   mPOC               = Price.Zero;
        private  Price                   mPOCvo             = Price.Zero; // Volume POC
        private  Range<Price>            mVA                = Range<Price>.Empty;
        private  Range<Price>            mVAvo              = Range<Price>.Empty; // Volume VA
        private  Range<Price>            mIB                = Range<Price>.Empty;
        private  Range<Price>            mIBx1              = Range<Price>.Empty;
        private  Range<Price>            mIBx2              = Range<Price>.Empty;
        private  Range<Price>            mOR                = Range<Price>.Empty;

        public   HostData                HostData           {get;}

        public ProfileData(TPOInterval interval, ProfileSession psess, IMarket market, int symbolPriceIncrements)
            : this(interval, new ProfileSession[]{psess}, market, symbolPriceIncrements)
        {
        }

        /// <summary>
        /// Builds a profile with no host: mIsCreated is set here, so data is taken directly through
        /// AddTrade or AddTPO and UpdateToBase is never needed.
        /// </summary>
        public ProfileData( TPOInterval interval, ProfileSession[] psessions, IMarket market, int symbolPriceIncrements)
        {
            mTPOInterval            = interval;
            mProfileSessions        = psessions;
            foreach(var session in mProfileSessions)
            {
                // Expanding an empty range by each session's date yields the span from the
                // earliest to the latest session date.
                mTradeDates         = mTradeDates.Expanded(session.TradeDate);
            }
            mMarket                 = market;
            mSymbolPriceIncrements  = symbolPriceIncrements;
            // PriceInterval is the grid every TPO price is floored onto; e.g. a minimum increment
            // of 0.25 with 2 increments gives 0.50.
            PriceInterval           = market.MinPriceIncrement * (decimal)mSymbolPriceIncrements;
            mIsCreated              = true;
        }

        /// <summary>
        /// Constructor that uses the existing host processing when old data is pulled
        /// </summary>
        /// <param name="hostdata"></param>
        /// <param name="tradedates"></param>
        /// <param name="interval"></param>
        /// <param name="market"></param>
        /// <param name="symbolPriceIncrements"></param>
        /// <param name="psessions"></param>
        public ProfileData(HostData hostdata, DateRange tradedates, TPOInterval interval, IMarket market, int symbolPriceIncrements, ProfileSession[] psessions)
        {
            HostData                = hostdata;
            mTradeDates             = tradedates;
            mTPOInterval            = interval;
            mProfileSessions        = psessions;
            mMarket                 = market;
            mSymbolPriceIncrements  = symbolPriceIncrements;
            PriceInterval           = market.MinPriceIncrement * (decimal)mSymbolPriceIncrements;
            // Fills the collection from the host's per-date profiles right away; if the host has
            // not loaded these dates yet, mIsCreated stays false and later calls retry.
            UpdateToBase();
        }

        public  void            Dispose()
        {
            // Takes this profile's handler off the per-date host profiles that UpdateToBase
            // subscribed it to, so a discarded profile no longer receives their trades.
            if(HostData == null)
            {
                return;
            }
            // Steps through every calendar day of the range, the same days UpdateToBase subscribed
            // on; a new delegate over the same target and method compares equal, so -= removes the
            // one added there.
            for(DateTime date = mTradeDates.StartDate; date <= mTradeDates.EndDate; date = date.AddDays(1))
            {
                ProfileData pdata   = HostData.GetProfileData(date);
                if(pdata != null)
                {
                    pdata.NewTrade -= new EventHandler<NewTradeEventArgs>(mHostData_NewTrade);
                }
            }
        }


        /// <summary>
        /// Raised by AddTrade for each tick within the profile's dates; profiles built on this one
        /// subscribe here through UpdateToBase.
        /// </summary>
        internal event  EventHandler<NewTradeEventArgs> NewTrade;
        private         void    OnNewTrade(TickDataPoint tradetick)
        {
            if(NewTrade != null)
            {
                // Handler exceptions are traced instead of reaching AddTrade's caller; as with any
                // multicast delegate, handlers after a throwing one are not invoked for that
                // trade.
                try
                {
                    NewTrade(this, new NewTradeEventArgs(tradetick));
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("ProfileData.OnNewTrade(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

        internal class NewTradeEventArgs : EventArgs
        {
            private TickDataPoint                           mTrade;

            public NewTradeEventArgs(TickDataPoint tradetick)
            {
                mTrade                  = tradetick;
            }

            public TickDataPoint    Trade
            {
                get
                {
                    return mTrade;
                }
            }
        }

        /// <summary>
        /// Keeps a derived profile in step with its host: each trade the host accepts goes through
        /// this profile's own AddTrade, which applies its own date check, interval and price grid.
        /// </summary>
        private void mHostData_NewTrade(object sender, NewTradeEventArgs e)
        {
            AddTrade(e.Trade);
        }

        public  DateRange          TradeDates       {get {return mTradeDates;}}
        public  bool               NeedsRecompute   {get {return mNeedsRecompute;}}

        public  TPOInterval        TPOInterval      {get{return mTPOInterval;}}
        public  IMarket            Market           {get{return mMarket;}}
        public  Price              PriceInterval    {get;}
        public int                 SymbolPriceIncrements  {get => mSymbolPriceIncrements;}

        public  Range<Price>       PriceRange       {get{return mPriceRange;}}
        public  TimeRange          TimeRange
        {
            get
            {
                if(mTPOs.Count == 0)
                {
                    return TimeRange.Empty;
                }
                else
                {
                    // Spans the first to the last TPO in collection order; these are
                    // interval-aligned times, because AddTPO stores every TPO under its interval
                    // time.
                    TPO firsttpo   = mTPOs.GetFirstItem();
                    TPO lasttpo    = mTPOs.GetLastItem();
                    return new TimeRange(firsttpo.Time, lasttpo.Time);
                }
            }
        }

        public  int                 TotalVolume     {get{return mTotalVolume;}}
        public  int                 BidVolume       {get{return mBidVolume;}}
        public  int                 OfferVolume     {get{return mOfferVolume;}}

        public  int                 Count           {get{return mTPOs.Count;}}
        public  TPO                 this[int index] {get{return (TPO)mTPOs[index];}}

        public  Price               FirstPrice
        {
            get
            {
                if(mTPOs.Count == 0)
                {
                    return Price.Zero;
                }
                else
                {
                    // The rounded price recorded from the first TPO added with its opening flag
                    // set.
                    return mFirstPrice;
                }
            }
        }

        public  Price               LastPrice
        {
            get
            {
                if(mTPOs.Count == 0)
                {
                    return Price.Zero;;
                }
                else
                {
                    // The rounded price of the most recently added closing-flagged TPO.
                    return mLastPrice;
                }
            }
        }

        /// <summary>
        /// This and the following views hold the results of the last ComputeProfile; TPOs added
        /// since do not change them until the next compute.
        /// </summary>
        public  IEnumerable<TPORow> Rows            {get {return mRows.Values;}}
        public  Range<Price>        ValueArea       {get {return mVA;}}
        public  Range<Price>        VolumeValueArea {get {return mVAvo;}}
        public  Range<Price>        InitialBalance  {get {return mIB;}}
        public  Range<Price>        InitialBalanceX1{get {return mIBx1;}}
        public  Range<Price>        InitialBalanceX2{get {return mIBx2;}}
        public  Range<Price>        OpeningRange    {get {return mOR;}}
        public  Price               POC             {get {return mPOC;}}
        public  Price               POCvo           {get {return mPOCvo;}}

        /// <summary>
        /// Time-on-Price Per TPO
        /// </summary>
        public  double              TFF 
        {
            get
            { 
                // Divides the TPO count by the height of the price range, e.g. 40 TPOs over 100.00
                // to 102.00 give 40 / 2.00 = 20; an empty range or zero height returns -1.
                if(mPriceRange.IsEmpty) return -1; 
                Price range_interval = mPriceRange.End - mPriceRange.Start;
                if(range_interval <= 0) return -1; 
                decimal tff_measure = (decimal)mTPOs.Count / range_interval.DecimalValue;
                return (double)tff_measure; 
            }
        }

        /// <summary>
        /// Time-on-Price Number of Entries
        /// </summary>
        public  double              QPct
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Rising and Falling Profile
        /// </summary>
        public  double              RF
        {
            get
            { 
                // Compares each letter with the one before: a higher high adds 1 and a lower high
                // subtracts 1, and lows are scored the same way. E.g. A at 100–102 then B at
                // 101–103 scores +2, and a following C at 100.5–102.5 scores -2, leaving 0. Fewer
                // than two letters give 0.
                if(mLetters.Count < 2) return 0;
                // Setup:
                int rf      = 0;
                TPOLetterData prevpm    = mLetters[0];
                for(int i = 1; i < mLetters.Count; ++i)
                {
                    TPOLetterData currpm    = mLetters[i];
                    // Assign:
                    if(currpm.PriceRange.End > prevpm.PriceRange.End)
                    {
                        rf++;
                    }
                    else if(currpm.PriceRange.End < prevpm.PriceRange.End)
                    {
                        rf--;
                    }
                    if(currpm.PriceRange.Start > prevpm.PriceRange.Start)
                    {
                        rf++;
                    }
                    else if(currpm.PriceRange.Start < prevpm.PriceRange.Start)
                    {
                        rf--;
                    }
                    // Continue:
                    prevpm      = currpm;
                }
                // Done:
                return rf; 
            }
        }

        /// <summary>
        /// Vertical Letters Per TPO
        /// </summary>
        public  Price              VLT
        { 
            get
            {
                // Averages the height of each letter's price range; e.g. letters spanning 2.00 and
                // 1.00 give 1.50. No letters gives zero.
                if(mLetters.Count == 0) return Price.Zero;
                decimal vlt = 0;
                for(int i = 0; i < mLetters.Count; ++i)
                {
                    TPOLetterData pm0   = mLetters[i];
                    vlt += pm0.PriceRange.End.DecimalValue - pm0.PriceRange.Start.DecimalValue;
                }
                vlt /= mLetters.Count;
                return new Price(vlt);
            }
        }

        public int TPOsAbovePOC
        {
            get 
            {
                // Sums TPO counts of rows priced strictly above the POC; this and the next
                // property read the rows of the last compute, and the POC row itself is in
                // neither.
                return Rows.Where(row => row.RowPrice > POC).Select(row => row.Count).Sum();
            }
        }

        public int TPOsBelowPOC
        {
            get
            {
                return Rows.Where(row => row.RowPrice < POC).Select(row => row.Count).Sum();
            }

        }

        /// <summary>
        /// This is the new method to use when we need to Query for past data
        /// </summary>
        /// <param name="tradetick"></param>
        public void     AddTrade(TickDataPoint tradetick)
        {
            // A host-based profile that had not finished copying retries first; UpdateToBase
            // clears the collection before refilling it.
            if(!mIsCreated)
            {
                UpdateToBase();
            }
            // Ticks outside this profile's dates are traced and dropped, and are not forwarded to
            // NewTrade subscribers.
            if(!mTradeDates.Contains(tradetick.TradeDate))
            {
                Tracing.ErrorTrace("ProfileData.AddTrade(), Trade being added to wrong profile: Profile Date Range: {0}, Trade Date: {1}", mTradeDates, tradetick.TradeDate);
                return;
            }
            // Volume is credited to bid or offer by trade side; a side that is neither counts in
            // the total only.
            int volat_bid               = (tradetick.Side == TradeSide.Bid)     ? tradetick.Volume : 0;
            int volat_offer             = (tradetick.Side == TradeSide.Offer)   ? tradetick.Volume : 0;
            bool isopening              = false;
            // The tick is opening when its interval holds no TPO yet at any price, so the first
            // trade of each period carries the opening mark.
            DateTime time_to_use        = TPOInterval.GetIntervalTime(mTPOInterval, mProfileSessions, tradetick.Time);
            TPO[] tpos_at_time          = GetTPOsMathcingInterval(new TPO(tradetick.TradeDate, time_to_use, Price.Zero, 0, 0, 0, false, false));
            if(tpos_at_time.Length == 0)
            {
                isopening               = true;
            }
            // Every trade enters flagged as closing; AddTPO clears the flag on the other TPOs of
            // that interval, so the latest trade's TPO holds it.
            TPO tpo                     = new TPO(tradetick.TradeDate, tradetick.Time, tradetick.Price, tradetick.Volume, volat_bid, volat_offer, isopening, true);
            AddTPO(tpo);

            // Raised after AddTPO even when AddTPO dropped the tick as outside the session, so
            // subscribers apply their own session check.
            OnNewTrade(tradetick);
        }

        public  void            AddTPO(TPO tpo)
        {
            // TPOs outside the profile sessions are ignored without touching totals or the
            // recompute flag.
            bool is_in_session          = TPOInterval.IsInProfileSession(mProfileSessions, tpo.TradeDate, tpo.Time);
            if(!is_in_session)
            {
                return;
            }
            // Time is aligned to its interval and price floored onto the PriceInterval grid; with
            // the trade date these form the slot under which volumes merge.
            DateTime time_to_use        = TPOInterval.GetIntervalTime(mTPOInterval, mProfileSessions, tpo.Time);
            Price round_price           = GetPriceRoundedToInterval(tpo.Price);
            bool isopening              = tpo.IsOpening;
            if(tpo.IsOpening || tpo.IsClosing)
            {
                // Every TPO already stored in the same interval, at any price.
                TPO[] tpos_at_pricetime = GetTPOsMathcingInterval(tpo);
                if(tpo.IsOpening)
                {
                    if(!mHaveFistPrice)
                    {
                        mFirstPrice     = round_price;
                        mHaveFistPrice  = true;
                    }
                    // Stops at the first stored opening TPO of the interval; if its price differs
                    // from the new TPO's price, the new TPO loses its opening mark, so an interval
                    // keeps the opening price it first received.
                    for(int i = 0; i < tpos_at_pricetime.Length; ++i)
                    {
                        TPO tp          = tpos_at_pricetime[i];
                        if(tp.IsOpening)
                        {
                            if(tp.Price != tpo.Price)
                            {
                                isopening   = false;
                            }
                            break;
                        }
                    }
                }
                if(tpo.IsClosing)
                {
                    // Clears the closing mark on the interval's stored TPOs, including one about
                    // to be merged below, so only the TPO stored by this call keeps it. This
                    // changes those TPO instances in place.
                    mLastPrice = round_price;
                    for(int i = 0; i < tpos_at_pricetime.Length; ++i)
                    {
                        TPO tp          = tpos_at_pricetime[i];
                        tp.IsClosing    = false;
                    }
                }
            }
            // Lookup key at this date, interval time and rounded price, carrying no volume or
            // flags.
            TPO key_tpo             = new TPO(tpo.TradeDate, time_to_use, round_price, 0, 0, 0, false, false);
            TPO exist_tpo           = mTPOs.GetItem(key_tpo);
            if(exist_tpo != null)
            {
                // The stored TPO is replaced rather than updated: volumes are summed, opening is
                // kept if either had it, and closing comes from the incoming TPO. E.g. a stored
                // volume of 5 (bid 2, offer 3) plus a 4-lot at the bid becomes 9, bid 6, offer 3.
                mTPOs.Remove(exist_tpo);
                tpo = new TPO(  tpo.TradeDate, 
                                time_to_use, 
                                round_price, 
                                tpo.Volume + exist_tpo.Volume, 
                                tpo.VolumeAtBid + exist_tpo.VolumeAtBid, 
                                tpo.VolumeAtOffer + exist_tpo.VolumeAtOffer, 
                                exist_tpo.IsOpening || isopening, 
                                tpo.IsClosing);
                // A failed Add is traced and not rethrown, so one bad TPO does not stop a replay
                // loop such as UpdateToBase.
                try
                {
                    mTPOs.Add(tpo);
                }
                catch(Exception x)
                {
                    Tracing.ErrorTrace("ProfileData.AddTPO(), Error adding TPO to collection. TPO: {0}, Error: {1}", tpo, x);
                }
                mPriceRange         = mPriceRange.Expanded(round_price);
                mTotalVolume        += tpo.Volume;
                mBidVolume          += tpo.VolumeAtBid;
                mOfferVolume        += tpo.VolumeAtOffer;
            }
            else
            {
                // A copy is made only when time or price needs aligning; otherwise the caller's
                // own instance is stored, and later closing updates change that instance.
                if(time_to_use != tpo.Time || round_price != tpo.Price)
                {
                    tpo = new TPO(tpo.TradeDate, time_to_use, round_price, tpo.Volume, tpo.VolumeAtBid, tpo.VolumeAtOffer, isopening, tpo.IsClosing);
                }
                try
                {
                    mTPOs.Add(tpo);
                }
                catch(Exception x)
                {
                    Tracing.ErrorTrace("ProfileData.AddTPO(), Error adding TPO to collection. TPO: {0}, Error: {1}", tpo, x);
                }
                mPriceRange             = mPriceRange.Expanded(round_price);
                mTotalVolume            += tpo.Volume;
                mBidVolume              += tpo.VolumeAtBid;
                mOfferVolume            += tpo.VolumeAtOffer;
            }
            mNeedsRecompute = true;
        }

        public  void            ComputeProfile(ProfileProperties p)
        {
            ComputeDataProfile( p);
        }

        /// <summary>
        /// Linear search by period index; returns null when no letter has it, including before any
        /// compute.
        /// </summary>
        public TPOLetterData    GetLetterData(int index)
        {
            TPOLetterData ret_val   = null;
            for(int i = 0; i < mLetters.Count; ++i)
            {
                TPOLetterData pm    = mLetters[i];
                if(pm.Index == index)
                {
                    ret_val = pm;
                    break;
                }
            }
            return ret_val;
        }

        public IEnumerable<TPOLetterData> Letters   {get {return mLetters;}}

        public TPO[] GetTPORange(DateTime tradedate, TimeRange range)
        {
            // Brackets the time range with the lowest and highest possible prices so every price
            // at the boundary times falls inside the query.
            TPO tpo0                    = new TPO(tradedate, range.StartTime, Price.MinValue, 0, 0, 0, false, false);
            TPO tpo1                    = new TPO(tradedate, range.EndTime, Price.MaxValue, 0, 0, 0, false, false);
            TPO[] tpos                  = mTPOs.GetItemsInRange(tpo0, tpo1);
            // Done:
            return tpos;
        }

        /// <summary>
        /// Gets ALL the TPO's impacted by the current matching interval period,
        /// regardless of where (in the price dimension) they are located.
        /// </summary>
        /// <param name="tpo"></param>
        /// <returns></returns>
        public TPO[] GetTPOsMathcingInterval(TPO tpo)
        {
            // A null TPO gives an empty array, so GetClosingTPO returns null when GetLastItem
            // yields null.
            if(tpo == null)
            {
                return new TPO[0];
            }
            // Aligns the TPO's time to its interval and brackets it with the lowest and highest
            // prices, so the result is every TPO of that date and period.
            DateTime time_to_use    = TPOInterval.GetIntervalTime(mTPOInterval, mProfileSessions, tpo.Time);
            TPO tpo0                = new TPO(tpo.TradeDate, time_to_use, Price.MinValue, 0, 0, 0, false, false);
            TPO tpo1                = new TPO(tpo.TradeDate, time_to_use, Price.MaxValue, 0, 0, 0, false, false);
            TPO[] tpos              = mTPOs.GetItemsInRange(tpo0, tpo1);
            // Done:
            return tpos;
        }

        /// <summary>
        /// Gets the TPO (if any) that is tagged as being the closing TPO.
        /// </summary>
        /// <returns></returns>
        public TPO GetClosingTPO()
        {
            // Only the period of the last TPO in collection order is searched; earlier periods may
            // still hold TPOs marked closing, since AddTPO clears the mark within one interval
            // only.
            TPO[] tpos              = GetTPOsMathcingInterval(mTPOs.GetLastItem());
            TPO closing_tpo         = null;
            for(int i = 0; i < tpos.Length; ++i)
            {
                TPO tpo             = tpos[i];
                if(tpo.IsClosing)
                {
                    closing_tpo     = tpo;
                    break;
                }
            }
            return closing_tpo;
        }

        public TPORow           GetRow(Price price)
        {
            TPORow ret_val          = null;
            // Null for a price with no row, which covers any price off the row steps and every
            // price before the first compute.
            if(mRows.TryGetValue(price, out ret_val))
            {
                return ret_val;
            }
            return null;
        }

        public int              GetMaxTPOVolume()
        {
            // Largest single merged TPO volume; 0 when the collection is empty.
            int max                     = 0;
            for(int i = 0; i < mTPOs.Count; ++i)
            {
                TPO tpo                 = mTPOs[i] as TPO;
                max                     = Math.Max(max, tpo.Volume);
            }
            return max;
        }

        private void UpdateToBase()
        {
            // Without a host there is nothing to copy, and state is left as it is.
            if(HostData == null)
            {
                Tracing.ErrorTrace("ProfileData.UpdateToBase(), Null HostData object.");
                return;
            }
            // Resets the collection and running totals first so a retry does not add the host's
            // TPOs twice.
            mIsCreated              = false;
            mTPOs.Clear();
            mPriceRange             = Range<Price>.Empty;
            mTotalVolume            = 0;
            mBidVolume              = 0;
            mOfferVolume            = 0;
            mHaveFistPrice          = false;
	
            // Copies only when the host holds all of this profile's dates and has no pending
            // flush; otherwise the profile stays empty and mIsCreated stays false.
            if(HostData.TradeDatesLoaded.Contains(mTradeDates) && !HostData.NeedsFlush)
            {			
                for(DateTime date = mTradeDates.StartDate; date <= mTradeDates.EndDate; date = date.AddDays(1))
                {
                    ProfileData pdata   = HostData.GetProfileData(date);
                    if(pdata != null)
                    {
                        foreach(TPO tpo in pdata)
                        {
                            // AddTPO regroups each host TPO on this profile's own sessions,
                            // interval and price grid, so finer host TPOs merge into coarser ones
                            // here.
                            AddTPO(tpo);
                        }
                        // Subscribes after copying, so later trades on that date arrive through
                        // mHostData_NewTrade; Dispose removes this subscription.
                        pdata.NewTrade += new EventHandler<NewTradeEventArgs>(mHostData_NewTrade);
                    }
                }
                mIsCreated      = true;
            }
        }
        private void        ComputeDataProfile(ProfileProperties p)
        {
            // Evaluate:
            PerformanceTimer    pt  = new PerformanceTimer(true);


            // Assign:
            if(!mIsCreated)
            {
                // A host-based profile that has not copied its data yet tries again; if the host
                // is still not ready, the previous results are kept untouched.
                UpdateToBase();
                if(!mIsCreated)
                {
                    return;
                }
            }
            try
            {
                // Setup:
                mRows.Clear();
                mLetters.Clear();
                // The flag is cleared before any check, so an empty collection, a missing row or
                // an exception still leaves the profile marked computed.
                mNeedsRecompute             = false;
                // Check:
                if(mTPOs.Count == 0)
                {
                    // Nothing to do:
                    return;
                }
                // Setup:
                // Loop data to first create all the price rows:
                for(Price price = mPriceRange.Start; price <= mPriceRange.End; price = price.AddIncrements(mMarket, mSymbolPriceIncrements))
                {
                    // Rows step from the low to the high by mSymbolPriceIncrements market
                    // increments; e.g. 100.00 to 101.00 in 0.25 steps makes 5 rows. A TPO whose
                    // price does not land on a step finds no row below.
                    mRows[price]            = new TPORow(price);
                }
                // Setup:
                TPOLetterData prev_letter   = null;
                // Assign:
                mPriceRange                 = Range<Price>.Empty;
                // Together with the range reset above, the totals are rebuilt from the stored
                // TPOs, so after a full compute they equal the sums over the collection.
                mTotalVolume                = 0;
                mBidVolume                  = 0;
                mOfferVolume                = 0;
                // Continue:
                // Loop the TPO collection, and...
                for(int i = 0; i < mTPOs.Count; ++i)
                {
                    // Cache:
                    TPO tpo                     = mTPOs[i] as TPO;
                    // Grow:
                    TPORow tpo_row              = GetRow(tpo.Price);
                    if(tpo_row != null)
                    {
                        tpo_row.AddTPO(tpo);
                    }
                    else
                    {
                        // A TPO with no matching row ends the compute here; rows and letters stay
                        // partly rebuilt and POC, value areas, IB and opening range keep their
                        // previous values.
                        Tracing.ErrorTrace("ProfileData.ComputeDataProfile(), No row for TPO price: {0}", tpo.Price);
                        return;
                    }
                    // Grow:
                    int period                  = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSessions, tpo.TradeDate, tpo.Time);
                    // TPOs whose period index is negative still count in their row but are left
                    // out of the letters, the range and the totals.
                    if(period < 0)
                    {
                        Tracing.ErrorTrace("ProfileData.ComputeDataProfile(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                        continue;
                    }
                    // A new letter starts whenever the period differs from the previous TPO's, so
                    // one period's TPOs form a single letter only when they are adjacent in
                    // collection order.
                    if(prev_letter == null || period != prev_letter.Index)
                    {
                        prev_letter             = new TPOLetterData(period);
                        mLetters.Add(prev_letter);
                    }
                    // Assign:
                    prev_letter.PriceRange      = prev_letter.PriceRange.Expanded(tpo.Price);
                    prev_letter.Volume          += tpo.Volume;
                    prev_letter.VolumeAtBid     += tpo.VolumeAtBid;
                    prev_letter.VolumeAtOffer   += tpo.VolumeAtOffer;
                    // Assign:
                    mPriceRange                 = mPriceRange.Expanded(tpo.Price);
                    mTotalVolume                += tpo.Volume;
                    mBidVolume                  += tpo.VolumeAtBid;
                    mOfferVolume                += tpo.VolumeAtOffer;
                }
                // Step 02:
                // Evaluate:
                decimal price_mid               = (mPriceRange.End.DecimalValue + mPriceRange.Start.DecimalValue) / 2;
                TPORow poc_row                  = null;
                // The POC is the row with the most TPOs; among equal counts the row nearer the
                // midpoint wins, and an exact tie keeps the row met first. E.g. for 100 to 104
                // (midpoint 102), rows 101.5 and 103 with 6 TPOs each give 101.5, 0.5 away against
                // 1.
                foreach(TPORow row in mRows.Values)
                {
                    // Assign if we' need to:
                    if(poc_row == null || row.Count > poc_row.Count)
                    {
                        poc_row                 = row;
                    }
                        // Manage if we have a tie:
                    else if(row.Count == poc_row.Count)
                    {
                        decimal new_delta       = Math.Abs(price_mid - row.RowPrice.DecimalValue);
                        decimal old_delta       = Math.Abs(price_mid - poc_row.RowPrice.DecimalValue);
                        if(new_delta < old_delta)
                        {
                            poc_row             = row;
                        }
                    }
                }
                if(poc_row == null)
                {
                    Tracing.WarnTrace("ProfileData.ComputeDataProfile(), Unable to compute POC, dependent computations will not be complete.");
                    return;
                }
                // Assign:
                mPOC = poc_row.RowPrice;

                // Step 03:
                // Evaluate:
                TPORow pocVolume_row                  = null;
                // The volume POC is chosen the same way from row volume instead of TPO count, so
                // it can sit at a different price.
                foreach(TPORow row in mRows.Values)
                {
                    // Assign if we' need to:
                    if(pocVolume_row == null || row.RowVolume > pocVolume_row.RowVolume)
                    {
                        pocVolume_row                 = row;
                    }
                        // Manage if we have a tie:
                    else if(row.RowVolume == pocVolume_row.RowVolume)
                    {
                        decimal new_delta       = Math.Abs(price_mid - row.RowPrice.DecimalValue);
                        decimal old_delta       = Math.Abs(price_mid - pocVolume_row.RowPrice.DecimalValue);
                        if(new_delta < old_delta)
                        {
                            pocVolume_row             = row;
                        }
                    }
                }
                if(pocVolume_row == null)
                {
                    Tracing.WarnTrace("ProfileData.ComputeDataProfile(), Unable to compute Volume POC, dependent computations will not be complete.");
                    return;
                }
                // Assign:
                mPOCvo = pocVolume_row.RowPrice;

                // Step 04:
                // Evaluate:
                // Setup:
                mVA             = new Range<Price>(mPOC, mPOC);
                // Target is 70% of the TPO count rounded down; e.g. 45 TPOs give floor(31.5) = 31.
                // The POC row's count is already included.
                int tpos70      = (int)Math.Floor(mTPOs.Count * 0.70);
                int tpo_sum     = poc_row.Count;
                // The area grows two rows at a time: above0 is two steps above the POC, rows[0]
                // and rows[1] are the rows two and one steps above, and rows[2] and rows[3] mirror
                // this below. Missing rows count as 0.
                Price above0    = mPOC.AddIncrements(mMarket, 2 * mSymbolPriceIncrements);
                Price below0    = mPOC.AddIncrements(mMarket, -2 * mSymbolPriceIncrements);
                TPORow[] rows   = new TPORow[4]
                {
                    GetRow(above0),
                    GetRow(above0.AddIncrements(mMarket, -1 * mSymbolPriceIncrements)),
                    GetRow(below0),
                    GetRow(below0.AddIncrements(mMarket, mSymbolPriceIncrements))
                };
                int above_sum   = (rows[0] != null ? rows[0].Count : 0) + (rows[1] != null ? rows[1].Count : 0);
                int below_sum   = (rows[2] != null ? rows[2].Count : 0) + (rows[3] != null ? rows[3].Count : 0);
                // Stops once the target is reached or both next pairs hold no TPOs. E.g. POC 100
                // with 8 of 30 TPOs (target 21), above 3+4 = 7 and below 5+1 = 6: the above pair
                // is added, giving 15 and an area of 100 to 100.50, and the loop goes on.
                while(tpo_sum < tpos70 && (above_sum + below_sum) > 0)
                {
                    // The pair with more TPOs is added; on equal sums the side whose outer price
                    // is no farther from the POC wins, which with symmetric steps is the side
                    // above.
                    if(above_sum > below_sum || (above_sum == below_sum && Math.Abs((decimal)(mPOC - above0)) <= Math.Abs((decimal)(mPOC - below0))))
                    {
                        mVA         = mVA.Expanded(above0);
                        tpo_sum     += above_sum;
                        // After adding a pair, the next two rows beyond it are looked up and
                        // above0 moves to the farthest one that exists; if neither exists it
                        // stays, and that side's sum drops to 0.
                        rows[1]     = GetRow(above0.AddIncrements(mMarket, mSymbolPriceIncrements));
                        rows[0]     = GetRow(above0.AddIncrements(mMarket, 2 * mSymbolPriceIncrements));
                        above0      = rows[1] != null ? rows[1].RowPrice : above0;
                        above0      = rows[0] != null ? rows[0].RowPrice : above0;
                        above_sum   = (rows[0] != null ? rows[0].Count : 0) + (rows[1] != null ? rows[1].Count : 0);
                    }
                    else
                    {
                        mVA         = mVA.Expanded(below0);
                        tpo_sum     += below_sum;
                        rows[3]     = GetRow(below0.AddIncrements(mMarket, -1 * mSymbolPriceIncrements));
                        rows[2]     = GetRow(below0.AddIncrements(mMarket, -2 * mSymbolPriceIncrements));
                        below0      = rows[3] != null ? rows[3].RowPrice : below0;
                        below0      = rows[2] != null ? rows[2].RowPrice : below0;
                        below_sum   = (rows[2] != null ? rows[2].Count : 0) + (rows[3] != null ? rows[3].Count : 0);
                    }
                }

                // Step 05:
                // Evaluate:
                // Setup:
                mVAvo           = new Range<Price>(mPOCvo, mPOCvo);
                // Same two-row walk as the TPO value area, run on row volumes toward 70% of total
                // volume rounded down, starting from the volume POC row.
                int volumes70   = (int)Math.Floor(mTotalVolume * 0.70);
                int volume_sum  = pocVolume_row.RowVolume; // the POC is at the center of the VA, so start with it
                above0          = mPOCvo.AddIncrements(mMarket, 2 * mSymbolPriceIncrements); // add the POC and at least two price intervals above
                below0          = mPOCvo.AddIncrements(mMarket, -2 * mSymbolPriceIncrements); // appropriate below
                rows            = new TPORow[4]
                {
                    GetRow(above0),
                    GetRow(above0.AddIncrements(mMarket, -1 * mSymbolPriceIncrements)),
                    GetRow(below0),
                    GetRow(below0.AddIncrements(mMarket, mSymbolPriceIncrements))
                };
                int above_volume   = (rows[0] != null ? rows[0].RowVolume : 0) + (rows[1] != null ? rows[1].RowVolume : 0);
                int below_volume   = (rows[2] != null ? rows[2].RowVolume : 0) + (rows[3] != null ? rows[3].RowVolume : 0);
                while(volume_sum < volumes70 && (above_volume + below_volume) > 0)
                {
                    if(above_volume > below_volume || (above_volume == below_volume && Math.Abs((decimal)(mPOCvo - above0)) <= Math.Abs((decimal)(mPOCvo - below0))))
                    {
                        mVAvo           = mVAvo.Expanded(above0);
                        volume_sum      += above_volume;
                        rows[1]         = GetRow(above0.AddIncrements(mMarket, mSymbolPriceIncrements));
                        rows[0]         = GetRow(above0.AddIncrements(mMarket, 2 * mSymbolPriceIncrements));
                        above0          = rows[1] != null ? rows[1].RowPrice : above0;
                        above0          = rows[0] != null ? rows[0].RowPrice : above0;
                        above_volume    = (rows[0] != null ? rows[0].RowVolume : 0) + (rows[1] != null ? rows[1].RowVolume : 0);
                    }
                    else
                    {
                        mVAvo           = mVAvo.Expanded(below0);
                        volume_sum      += below_volume;
                        rows[3]         = GetRow(below0.AddIncrements(mMarket, -1 * mSymbolPriceIncrements));
                        rows[2]         = GetRow(below0.AddIncrements(mMarket, -2 * mSymbolPriceIncrements));
                        below0          = rows[3] != null ? rows[3].RowPrice : below0;
                        below0          = rows[2] != null ? rows[2].RowPrice : below0;
                        below_volume    = (rows[2] != null ? rows[2].RowVolume : 0) + (rows[3] != null ? rows[3].RowVolume : 0);
                    }
                }

                // Step 06:
                // Evaluate:
                ProfileData date_profile        = HostData != null ? HostData.GetProfileData(mTradeDates.StartDate) : null;
                if(date_profile != null)
                {
                    DateTime start_date_time;
                    DateTime start_time;
                    DateTime end_time;
                    TPO[] initbal_tpos;
                    TimeRange initbal_range;
                    decimal delta;

                    // Initial Balance:
                    // NOTE: This is a 99% solution (at best), and it can fail regardless with variations in session times.
                    // Assign:
                    if( !mProfileSessions[0].Session.IsAllInclusive)
                    {
                        // With a bounded session the IB starts at the first session's start time,
                        // converted with the profile's first TPO time; with an all-inclusive
                        // session it starts at the first TPO's time.
                        TPO firsttpo            = mTPOs.GetFirstItem();
                        start_date_time         = firsttpo.TradeDate;
                        start_time              = mProfileSessions[0].Session.StartTime.ToDateTime(this.TimeRange.StartTime);
                    }
                    else
                    {
                        TPO firsttpo            = mTPOs.GetFirstItem();
                        start_date_time         = firsttpo.TradeDate;
                        start_time              = firsttpo.Time;
                    }
                    // The window ends one minute short of IBMinutes after the start, so 60 minutes
                    // from 09:30 ends it at 10:29.
                    end_time                    = start_time.AddMinutes(p.IBMinutes-1);
                    initbal_tpos                = date_profile.GetTPORange(start_date_time, new TimeRange(start_time, end_time));
                    // The host's TPOs may sit on a finer grid, so their prices are floored onto
                    // this profile's PriceInterval before the IB high and low are taken.
                    initbal_tpos                = FixTPOPrices(initbal_tpos);
                    mIB                         = Range<Price>.Empty;
                    initbal_range               = TimeRange.Empty;
                    foreach(TPO tpo in initbal_tpos)
                    {
                        initbal_range           = initbal_range.Expanded(tpo.Time);                                        
                        mIB                     = mIB.Expanded(tpo.Price);
                    }
                    // Extend:
                    delta                       = 
                        (mIB.End.DecimalValue - mIB.Start.DecimalValue) * ((((decimal)(p.IBx1Percent)) - 100) / 100);
                    // delta widens each side of the IB by its height times (IBx1Percent - 100) /
                    // 100, truncated toward zero to a PriceInterval multiple. E.g. IB 100 to 102
                    // at 150% with a 0.25 interval gives 1.0, so IBx1 is 99 to 103; at 155% the
                    // raw 1.1 is cut to 1.0. Percentages below 100 narrow the range.
                    delta                       = delta - (delta % PriceInterval.DecimalValue);
                    mIBx1                       = new Range<Price>(mIB.Start - (Price)delta, mIB.End + (Price)delta);
                    // The IBx2 delta is trimmed to the PriceInterval grid the same way before
                    // widening the IB into IBx2.
                    delta                       = (decimal)((mIB.End - mIB.Start) * ((p.IBx2Percent - 100) / 100));
                    delta                       = delta - (delta % PriceInterval.DecimalValue);
                    mIBx2                       = new Range<Price>(mIB.Start - (Price)delta, mIB.End + (Price)delta);
                }
                else
                {
                    mIB                         = Range<Price>.Empty;
                    mIBx1                       = Range<Price>.Empty;
                    mIBx2                       = Range<Price>.Empty;
                }

                // Step 07:
                if(date_profile != null)
                {
                    DateTime start_date_time;
                    DateTime start_time;
                    DateTime end_time;
                    TPO[] orb_tpos;
                    TimeRange orb_range;
                    // Opening Range:
                    // Assign:
                    if( !mProfileSessions[0].Session.IsAllInclusive)
                    {
                        // The opening range uses the same start as the IB and ends one minute
                        // short of ORMinutes later, with prices floored onto this profile's grid.
                        TPO firsttpo            = mTPOs.GetFirstItem();
                        start_date_time         = firsttpo.TradeDate;
                        start_time              = mProfileSessions[0].Session.StartTime.ToDateTime(this.TimeRange.StartTime);
                    }
                    else
                    {
                        TPO firsttpo            = mTPOs.GetFirstItem();
                        start_date_time         = firsttpo.TradeDate;
                        start_time              = firsttpo.Time;
                    }
                    end_time                    = start_time.AddMinutes(p.ORMinutes-1);
                    orb_tpos                    = date_profile.GetTPORange(start_date_time, new TimeRange(start_time, end_time));
                    orb_tpos                    = FixTPOPrices(orb_tpos);
                    mOR                         = Range<Price>.Empty;
                    orb_range                   = TimeRange.Empty;
                    foreach(TPO tpo in orb_tpos)
                    {
                        orb_range               = orb_range.Expanded(tpo.Time);                                        
                        mOR                     = mOR.Expanded(tpo.Price);
                    }
                }	
            }
            catch(Exception x)
            {
                // Any exception is traced and swallowed; results assigned before it are kept and
                // the rest keep their previous values.
                Tracing.ErrorTrace("ProfileData.ComputeDataProfile(), Error computing profile data: {0}", x);
            }
            finally
            {
                decimal lap                     = pt.StopMilliseconds();
            }
        }
        private TPO[]           FixTPOPrices(TPO[] tpos)
        {
            // Returns rounded copies; the TPOs in the given array, which come from the host's
            // collection, are not changed.
            TPO[] ret_val       = new TPO[tpos.Length];
            for(int i = 0; i < tpos.Length; ++i)
            {
                TPO tpo         = tpos[i];
                Price roundprice= GetPriceRoundedToInterval(tpo.Price);
                tpo             = new TPO(tpo.TradeDate, tpo.Time, roundprice, tpo.Volume, tpo.VolumeAtBid, tpo.VolumeAtOffer, tpo.IsOpening, tpo.IsClosing);
                ret_val[i]      = tpo;
            }
            return ret_val;
        }
        private Price           GetPriceRoundedToInterval(Price price)
        {
            // Floors to a multiple of PriceInterval; e.g. with 0.50, 101.70 gives floor(203.4) ×
            // 0.50 = 101.50. Flooring moves negative prices down, so -0.30 becomes -0.50.
            return new Price(Math.Floor(price.DecimalValue / PriceInterval.DecimalValue) * PriceInterval.DecimalValue);
        }

        public IEnumerator GetEnumerator()
        {
            return mTPOs.GetEnumerator();
        }

        #region IEnumerable<TPO> Members
        /// <summary>
        /// Typed enumeration over the same collection, for callers that hold the profile as an
        /// IEnumerable&lt;TPO&gt;.
        /// </summary>
        IEnumerator<TPO> IEnumerable<TPO>.GetEnumerator()
        {
            foreach (TPO tpo in mTPOs)
            {
                yield return tpo;
            }
        }
        #endregion

    }
}
