/*
 * Takes one depth update and keeps a snapshot of it for drawing: bid and offer price lists, the
 * last trade, the settlement and the set of implied prices, while most header values are read
 * straight from the update arguments. Both price lists are meant to run highest price first, so
 * the best bid is the first bid and the best offer is the last offer. The clipping methods cut
 * these lists to a band of ticks around the best prices. The profile range and maximum profile
 * volume are worked out on first use and kept, since the stored update arguments are not replaced
 * after construction.
 */
using System;
using System.Drawing;
using System.Collections.Generic;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.MarketLadder;

namespace DALLEDEX.T4Controls.MiniMarket
{
    internal class MarketDepthData
    {
        //Members
        private DepthUpdateArgs mDepthArgs;
        private List<Price> mOffers = new List<Price>();
        private List<Price> mBids = new List<Price>();
        private PriceVolume mLastTrade;
        private MarketSettlement mSettlement;
        private HashSet<Price> mImpliedPrices = new HashSet<Price>();
        private Range<Price> mProfileTickRange = Range<Price>.Empty;
        private int? mMaxProfileVolume = null;

        //Constructor
        public MarketDepthData(DepthUpdateArgs e, ImpliedPriceType impprcdisp)
        {
            mDepthArgs = e;
            // A last trade is kept only when its display volume is positive, with its price
            // rounded down for the market; otherwise the entry holds a zero price and zero volume,
            // so LastTradePrice and LastTradeVolume always have an object to read.
            if (e.MarketTrade.DisplayLastTradeVolume > 0)
                mLastTrade = new PriceVolume(e.Market, e.MarketTrade.DisplayLastTradePrice.Value.RoundDown(e.Market), e.MarketTrade.DisplayLastTradeVolume, 0, false);
            else
                mLastTrade = new PriceVolume(e.Market, Price.Zero, 0, 0, false);
            mSettlement = e.MarketSettlement;

            //Add offers - reverse order as depth sorted in reverse
            for (int i = e.MarketDepth.Offers.Count - 1; i >= 0; i--)
            {
                mOffers.Add(e.MarketDepth.Offers.GetByIndex(i).Price.Value);
            }

            //Add bids
            for (int i = 0; i < e.MarketDepth.Bids.Count; i++)
            { 
                mBids.Add(e.MarketDepth.Bids.GetByIndex(i).Price.Value); 
            }

            //Add implied orders
            if ((e.Market.IsOrderTypeSupported(OrderType.ImpliedLevel2) && impprcdisp != ImpliedPriceType.OutrightOnly) || impprcdisp == ImpliedPriceType.All)
            {
                //Add implied offers - not sorted correctly
                for (int i = 0; i < e.MarketDepth.ImpliedOffers.Count; i++)
                {
                    // Zero-volume implied entries are only traced, and are left out of both the
                    // list and the implied set.
                    if (e.MarketDepth.ImpliedOffers.GetByIndex(i).Volume != 0)
                    {
                        Price p = e.MarketDepth.ImpliedOffers.GetByIndex(i).Price.Value;
                        // A price already listed as an outright offer is not added twice, but it
                        // is still recorded as implied, so IsImplied returns true for it.
                        if (!mOffers.Contains(p))
                            mOffers.Add(p);
                        mImpliedPrices.Add(p);
                    }
                    else
                        Tracing.ErrorTrace("MarketDepthData(), Implied offer with zero volume.");
                }
                
                //Add implied bids - not sorted correctly
                for (int i = 0; i < e.MarketDepth.ImpliedBids.Count; i++)
                {
                    if (e.MarketDepth.ImpliedBids.GetByIndex(i).Volume != 0)
                    {
                        Price p = e.MarketDepth.ImpliedBids.GetByIndex(i).Price.Value;
                        if (!mBids.Contains(p))
                            mBids.Add(p);
                        // One implied set serves both sides, so a price implied on either side
                        // reports as implied.
                        mImpliedPrices.Add(p);
                    }
                    else
                        Tracing.ErrorTrace("MarketDepthData(), Implied bid with zero volume.");
                }

                //Re-sort offers intermixed with implied offers (highest to lowest)
                mOffers.Sort(delegate(Price a, Price b) { return -1 * a.CompareTo(b); });
                //Resort bids
                mBids.Sort(delegate(Price a, Price b) { return -1 * a.CompareTo(b); });
            }
        }

        //Public Properties
        public Market Market { get { return mDepthArgs.Market; } }

        public string Mode { get { return mDepthArgs.MarketDepth.Mode.ToString(); } }
        public Color ModeColor { get { return mDepthArgs.MarketDepth.MarketModeColor; } }
        public string HighPrice { get { return Price.ToDisplay(mDepthArgs.Market, mDepthArgs.MarketHighLow.HighPrice); } }
        public string LowPrice { get { return Price.ToDisplay(mDepthArgs.Market, mDepthArgs.MarketHighLow.LowPrice); } }
        public IList<Price> Offers { get { return mOffers; } }
        public IList<Price> Bids { get { return mBids; } }
        public IList<MarketTradeHistoryItem> TradeHistory { get { return mDepthArgs.MarketTradeHistory; } }
        public IList<MarketTradeVolumeItem> TradeVolume { get { return mDepthArgs.MarketTradeVolume; } }
        public Price? LastTradePrice { get { return mLastTrade.Price; } }
        public int LastTradeVolume { get { return mLastTrade.Volume; } }
        public Price? LastSettlePrice { get { return mSettlement.DisplaySettlement; } }
        public int TotalTradeVolume { get { return mDepthArgs.MarketTrade.TotalTradedVolume; } }
        public string NetChange { get { return mDepthArgs.MarketTrade.DisplayNetChange; } }
        public Color NetChangeColor { get { return mDepthArgs.MarketTrade.NetChangeColor; } }

        public bool HasPrices { get { return mBids.Count > 0 || mOffers.Count > 0; } }
        public bool HasBids { get { return mBids.Count > 0; } }
        public bool HasOffers { get { return mOffers.Count > 0; } }

        public Price? BestBid { get { return mBids.Count > 0 ? mBids[0] : (Price?)null; } }
        /// <summary>
        /// Offers run highest to lowest, so the lowest and best offer is the last element.
        /// </summary>
        public Price? BestOffer { get { return mOffers.Count > 0 ? mOffers[mOffers.Count - 1] : (Price?)null; } }

        //Returns true if specified price is an implied bid/offer
        public bool IsImplied(Price price)
        {
            return mImpliedPrices.Contains(price);
        }

        //Returns maximum number of ticks in clip, including ticks with partial volume
        public Price? ClippedMaxDepth(Price clipprice)
        {
            // The price is converted to a tick count, so the clip is counted in ticks from the best
            // price.
            decimal clipticks = clipprice.ToIncrements(mDepthArgs.Market);
            // Returns the top of the clipped band: the highest kept offer when there are offers,
            // otherwise the best bid, otherwise null.
            IList<Price> offers = ClippedOffers(clipticks);
            IList<Price> bids = ClippedBids(clipticks);
            if (offers.Count > 0)
                return offers[0];
            if (bids.Count > 0)
                return bids[0];
            return null;
        }

        //Returns minimum number of ticks in clip
        public Price? ClippedMinDepth(decimal clipticks)
        {
            // Returns the bottom of the band: the lowest kept bid, or the lowest kept offer when
            // there are no bids, otherwise null.
            IList<Price> offers = ClippedOffers(clipticks);
            IList<Price> bids = ClippedBids(clipticks);
            if (bids.Count > 0)
                return bids[bids.Count - 1];
            if (offers.Count > 0)
                return offers[offers.Count - 1];
            return null;
        }

        //Returns clipped list of offers
        public IList<Price> ClippedOffers(decimal clipticks)
        {
            // A clip of zero or less, or an empty list, returns a read-only wrapper over the whole
            // list, which reflects later changes to it; a positive clip returns a new list.
            if (clipticks > 0 && mOffers.Count > 0)
            {
                Price best = mOffers[mOffers.Count - 1];
                List<Price> list = new List<Price>();
                foreach (Price price in mOffers)
                {
                    // Keeps offers lying strictly less than the clip width above the best offer.
                    // With a width of 3 and a best offer of 100, the offers 100, 101 and 102 stay
                    // and 103 is dropped.
                    if (price - best < Price.FromIncrements(mDepthArgs.Market, clipticks))
                        list.Add(price);
                }
                return list;
            }

            return mOffers.AsReadOnly();
        }

        //Returns clipped list of bids
        public IList<Price> ClippedBids(decimal clipticks)
        {
            if (clipticks > 0 && mBids.Count > 0)
            {
                Price best = mBids[0];
                List<Price> list = new List<Price>();
                foreach (Price price in mBids)
                {
                    // Mirrors the offer clip downward from the best bid, keeping the descending
                    // order.
                    if (best - price < Price.FromIncrements(mDepthArgs.Market, clipticks))
                        list.Add(price);
                }
                return list;
            }
            return mBids.AsReadOnly();
        }

        //Calculates minimum and maximum trade prices
        public Range<Price> GetClippedTradeRange(int maxtrades, double tickmultiplier)
        {
            Range<Price> range = Range<Price>.Empty;

            // Only the first maxtrades history entries by index are used, and a maxtrades of zero
            // or less leaves the range empty. Each price is scaled by tickmultiplier before it
            // widens the range.
            int count = Math.Min(maxtrades, mDepthArgs.MarketTradeHistory.Count);
            for (int i = 0; i < count; i++)
                range = range.Expanded(mDepthArgs.MarketTradeHistory.GetByIndex(i).Price * tickmultiplier);
            return range;
        }

        public Range<Price> GetProfileTickRange(double tickmultiplier)
        {
            // The unscaled range is built once and kept; with no volume items it stays empty and
            // is rebuilt, still empty, on every call.
            if (mProfileTickRange.IsEmpty)
            {
                foreach (MarketTradeVolumeItem mktdata in mDepthArgs.MarketTradeVolume)
                    mProfileTickRange = mProfileTickRange.Expanded(mktdata.Price);
            }
            if (mProfileTickRange.IsEmpty)
                return Range<Price>.Empty;

            // The multiplier is applied on each call, so different multipliers can be used against
            // the same cached range.
            return new Range<Price>(mProfileTickRange.Start * tickmultiplier, mProfileTickRange.End * tickmultiplier);
        }

        public int MaxProfileVolume
        {
            get
            {
                // Computed once as the largest item volume; with no volume items the cached result
                // is 0.
                if (!mMaxProfileVolume.HasValue)
                {
                    mMaxProfileVolume = 0;
                    foreach (MarketTradeVolumeItem mktdata in mDepthArgs.MarketTradeVolume)
                    {
                        mMaxProfileVolume = Math.Max(mktdata.Volume, mMaxProfileVolume.Value);
                    }
                }
                return mMaxProfileVolume.Value;
            }
        }
    }
}
