/*
 * Builds, from one DepthUpdateArgs, the price-keyed row data a market ladder draws: each
 * LadderRowData gathers the last trade, settlement, high and low marks, traded volume, outright
 * and implied depth, average open price, trade history marks and the user's order queue positions
 * at one price. The constructor does all the merging in a fixed sequence. It snaps off-tick prices
 * to valid ones so that every source lands on the same row key for a given price. Afterwards the
 * grid reads rows through LadderRows or GetLadderRow and scales bars with the max getters, which
 * cache their results. It positions the view with CenterPrice, which is computed on first read and
 * then kept.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder
{
    internal sealed class DepthSnapshot
    {
        /// <summary>
        /// Holds one row per price. A price gets a row only when some source in the constructor
        /// touches it, so prices with no data are absent here and GetLadderRow makes blank rows for
        /// them on request.
        /// </summary>
        private readonly Dictionary<Price, LadderRowData> mPriceData = new Dictionary<Price, LadderRowData>();
        private readonly List<MarketTradeHistoryItem> mTradeHistory = new List<MarketTradeHistoryItem>();

        /// <summary>
        /// Stored after rounding: the high is rounded down and the low is rounded up, so these
        /// match the row keys they flag.
        /// </summary>
        private readonly Price? mHighTickPrice;
        private readonly Price? mLowTickPrice;

        /// <summary>
        /// Has a null price and zero volume when there was no last-trade volume; CenterPrice checks
        /// IsEmpty before using it.
        /// </summary>
        private readonly PriceDepth mLastTrade;
        private readonly Price? mNetChange;
        private readonly MarketSettlement mSettlement;
        
        private readonly DepthUpdateArgs mDepthargs;
        
        /// <summary>
        /// Outright best prices, kept apart from the display versions below. CenterPrice uses their
        /// midpoint only in pre-open or in a crossed book, and only when both sides have volume.
        /// </summary>
        private PriceVolume mBestBidNoImplied;
        private PriceVolume mBestOfferNoImplied;
        
        private PriceVolume mBestBid;
        private PriceVolume mBestOffer;

        /// <summary>
        /// Cached result of GetMaxBidOfferVolume and the ImpliedPriceType it was computed for. It
        /// is null until the first call and is replaced whenever a different type is asked for.
        /// </summary>
        private int? mMaxBidOfferRowVolume;
        private ImpliedPriceType mMaxBidOfferRowVolumePriceType = ImpliedPriceType.Unspecified;
        /// <summary>
        /// Separate cache and type for GetMaxBidOffOrderCount, kept the same way as the volume
        /// cache above.
        /// </summary>
        private int? mMaxBidOfferRowOrderCount;
        private ImpliedPriceType mMaxBidOfferRowOrderCountPriceType = ImpliedPriceType.Unspecified;
        /// <summary>
        /// Largest single volume among the trade-volume items, taken before their prices are
        /// rounded. It stays 0 when the trade-volume source is null, disposed or empty.
        /// </summary>
        private int mMaxPriceVolume;

        private readonly string mNetChangeText;
        private readonly Color mNetChangeColor;

        /// <summary>
        /// Every source below follows the same steps: look up the row for its price, create and
        /// store the row if it is absent, then set fields or OR in a PriceFlags bit. Flags add up,
        /// so one row can be both last trade and high. Volume fields are plain assignments, so a
        /// later source that writes the same field at the same price replaces the earlier value.
        /// </summary>
        public DepthSnapshot(DepthUpdateArgs e)
        {
            mDepthargs = e;

            //This is to provide to displaying the implied and non-implied.
            //Whach has a higher priority needs to be populated first, 
            //because all items have the same domain check
            mBestBidNoImplied = e.MarketDepth.BestBid;
            mBestOfferNoImplied = e.MarketDepth.BestOffer;
            mBestBid = e.MarketDepth.DisplayBestBid;
            mBestOffer = e.MarketDepth.DisplayBestOffer;

            //***************************************************************//
            //last trade price -- highest priority. Add before depth.
            if (e.MarketTrade.DisplayLastTradeVolume > 0)
            {
                // Only built when the display last-trade volume is positive. Its price is used as
                // the row key without rounding, unlike the sources that follow.
                mLastTrade = new PriceDepth(DepthType.LastTrade, e.MarketTrade.DisplayLastTradePrice, e.MarketTrade.DisplayLastTradeVolume);

                //Create the dictionary entry
                if (!mLastTrade.IsEmpty)
                {
                    if (mPriceData.TryGetValue(mLastTrade.Price.Value, out LadderRowData data))
                    {
                        data.LastTradeVolume = mLastTrade.Volume;
                        data.Flags |= PriceFlags.LastTradePrice;
                    }
                    else
                    {
                        data = new LadderRowData(e.Market, mLastTrade.Price);
                        mPriceData[mLastTrade.Price.Value] = data;
                        data.LastTradeVolume = mLastTrade.Volume;
                        data.Flags |= PriceFlags.LastTradePrice;
                    }
                }
            }
            else
            {
                mLastTrade = new PriceDepth(DepthType.LastTrade, null, 0);
            }

            // Settlement Price
            mSettlement = e.MarketSettlement;
            Price? settlementPrice = mSettlement.DisplaySettlement;
            if (settlementPrice.HasValue)
            {
                // Rounded down to a valid price so that the settlement flag shares a key with the
                // depth rows at that price.
                settlementPrice = settlementPrice.Value.RoundDown(e.Market);

                //Create the dictionary entry
                if (mPriceData.TryGetValue(settlementPrice.Value, out LadderRowData data))
                {
                    data.Flags |= PriceFlags.SettlementPrice;
                }
                else
                {
                    data = new LadderRowData(e.Market, settlementPrice);
                    mPriceData[settlementPrice.Value] = data;
                    data.Flags |= PriceFlags.SettlementPrice;
                }
            }

            // High/low of day
            mHighTickPrice = e.MarketHighLow.HighPrice;
            if (mHighTickPrice.HasValue)
            {
                // Rounding the high down and the low up keeps both marks inside the traded range
                // when the reported value falls between valid prices.
                mHighTickPrice = mHighTickPrice.Value.RoundDown(e.Market);

                //Create the dictionary entry
                if (mPriceData.TryGetValue(mHighTickPrice.Value, out LadderRowData data))
                {
                    data.Flags |= PriceFlags.HighPrice;
                }
                else
                {
                    data = new LadderRowData(e.Market, mHighTickPrice);
                    mPriceData[mHighTickPrice.Value] = data;
                    data.Flags |= PriceFlags.HighPrice;
                }
            }
            mLowTickPrice = e.MarketHighLow.LowPrice;
            if (mLowTickPrice.HasValue)
            {
                mLowTickPrice = mLowTickPrice.Value.RoundUp(e.Market);

                //Create the dictionary entry
                if (mPriceData.TryGetValue(mLowTickPrice.Value, out LadderRowData data))
                {
                    data.Flags |= PriceFlags.LowPrice;
                }
                else
                {
                    data = new LadderRowData(e.Market, mLowTickPrice);
                    mPriceData[mLowTickPrice.Value] = data;
                    data.Flags |= PriceFlags.LowPrice;
                }
            }

            // Net change
            mNetChange = e.MarketTrade.NetChange;
            mNetChangeText = e.MarketTrade.DisplayNetChange;
            mNetChangeColor = e.MarketTrade.NetChangeColor;

            // Trade Volume
            if (e.MarketTradeVolume != null && !e.MarketTradeVolume.IsDisposed)
            {
                e.MarketTradeVolume.FlushQueue();
                for (int i = 0; i < e.MarketTradeVolume.Count; i++)
                {
                    MarketTradeVolumeItem tv = e.MarketTradeVolume.GetByIndex(i);
                    // Taken from the raw item before rounding, so it can exceed the TradeVolume
                    // left on any single row after merging.
                    mMaxPriceVolume = Math.Max(mMaxPriceVolume, tv.Volume);
                    if (mPriceData.TryGetValue(tv.Price.RoundDown(e.Market), out LadderRowData data))
                    {
                        data.TradeVolume = tv.Volume;
                        data.LastTradeTime = tv.Time;
                    }
                    else
                    {
                        data = new LadderRowData(e.Market, tv.Price.RoundDown(e.Market));
                        mPriceData[data.Price.Value] = data;
                        data.TradeVolume = tv.Volume;
                        data.LastTradeTime = tv.Time;
                    }
                }
            }

            // Depth
            for (int i = 0; i < e.MarketDepth.Bids.Count; i++)
            {
                PriceVolume pv = e.MarketDepth.Bids.GetByIndex(i);
                if(!pv.Price.Value.IsValid(e.Market))
                {
                    PriceVolume origpv = pv;

                    // Rebuilt with the rounded price and the same volume and order count. The last
                    // argument is false here and true in the implied loops below.
                    pv = new PriceVolume(
                        e.Market,
                        pv.Price.Value.RoundDown(e.Market),
                        pv.Volume,
                        pv.NumOfOrders,
                        false);

                    Tracing.WarnTrace(
                        "DepthSnapshot(), Bid prices are not valid. Rounding down to nearest valid price. Orig: {0}, New: {1}",
                        origpv.Price.Value,
                        pv.Price.Value);
                }

                if (mPriceData.TryGetValue(pv.Price.Value, out LadderRowData row))
                {
                    row.BidVolume = pv.Volume;
                    row.BidOrders = pv.NumOfOrders;
                }
                else
                {
                    row = new LadderRowData(e.Market, pv.Price);
                    mPriceData[pv.Price.Value] = row;
                    row.BidVolume = pv.Volume;
                    row.BidOrders = pv.NumOfOrders;
                }
            }

            for (int i = 0; i < e.MarketDepth.Offers.Count; i++)
            {
                PriceVolume pv = e.MarketDepth.Offers.GetByIndex(i);
                if (!pv.Price.Value.IsValid(e.Market))
                {
                    PriceVolume origpv = pv;

                    pv = new PriceVolume(
                        e.Market,
                        pv.Price.Value.RoundUp(e.Market),
                        pv.Volume,
                        pv.NumOfOrders,
                        false);

                    Tracing.WarnTrace(
                        "DepthSnapshot(), Offer price are not valid. Rounding up to nearest valid price. Orig: {0}, New: {1}",
                        origpv.Price.Value,
                        pv.Price.Value);
                }

                if (mPriceData.TryGetValue(pv.Price.Value, out LadderRowData row))
                {
                    row.OfferVolume = pv.Volume;
                    row.OfferOrders = pv.NumOfOrders;
                }
                else
                {
                    row = new LadderRowData(e.Market, pv.Price);
                    mPriceData[pv.Price.Value] = row;
                    row.OfferVolume = pv.Volume;
                    row.OfferOrders = pv.NumOfOrders;
                }
            }

            //MBO depth 
            if (!e.MBO.Orders.IsEmpty) //we will use MBO for depth
            {
                e.MBO.Bids.ForEach(
                    (KeyValuePair<Price, MBOPriceLevel> priceLevel) =>
                    {
                        Price rndprice = priceLevel.Key;
                        if(!rndprice.IsValid(e.Market))
                        {
                            rndprice = rndprice.RoundDown(e.Market);
                        }

                        if (mPriceData.TryGetValue(rndprice, out LadderRowData row))
                        {
                            row.BidVolume = priceLevel.Value.Volume;
                            row.BidOrders = priceLevel.Value.NumOfOrders;
                        }
                        else
                        {
                            row = new LadderRowData(e.Market, rndprice);
                            mPriceData[rndprice] = row;
                            row.BidVolume = priceLevel.Value.Volume;
                            row.BidOrders = priceLevel.Value.NumOfOrders;
                        }
                    });

                e.MBO.Offers.ForEach(
                    (KeyValuePair<Price, MBOPriceLevel> priceLevel) =>
                    {
                        Price rndprice = priceLevel.Key;
                        if (!rndprice.IsValid(e.Market))
                        {
                            // MBO offers are rounded up, like the MarketDepth
                            // offers above.
                            rndprice = rndprice.RoundUp(e.Market);
                        }

                        if (mPriceData.TryGetValue(rndprice, out LadderRowData row))
                        {
                            row.OfferVolume = priceLevel.Value.Volume;
                            row.OfferOrders = priceLevel.Value.NumOfOrders;
                        }
                        else
                        {
                            row = new LadderRowData(e.Market, rndprice);
                            mPriceData[rndprice] = row;
                            row.OfferVolume = priceLevel.Value.Volume;
                            row.OfferOrders = priceLevel.Value.NumOfOrders;
                        }
                    });
            }

            // Implied bids and offers write their own ImpliedBid and ImpliedOffer fields, so they
            // sit beside the outright depth at the same price and never overwrite it. Rounding
            // follows the same rule: down for bids, up for offers.
            for (int i = 0; i < e.MarketDepth.ImpliedBids.Count; i++)
            {
                PriceVolume pv = e.MarketDepth.ImpliedBids.GetByIndex(i);

                if (!pv.Price.Value.IsValid(e.Market))
                {
                    PriceVolume origpv = pv;

                    pv = new PriceVolume(
                        e.Market,                        
                        pv.Price.Value.RoundDown(e.Market),
                        pv.Volume,
                        pv.NumOfOrders,
                        true);

                    Tracing.WarnTrace(
                        "DepthSnapshot(), Implied bid price are not valid. Rounding down to nearest valid price. Market: {0}, Orig: {1}, New: {2}",
                        e.Market,
                        origpv.Price.Value,
                        pv.Price.Value);
                }

                if (mPriceData.TryGetValue(pv.Price.Value, out LadderRowData row))
                {
                    row.ImpliedBidVolume = pv.Volume;
                    row.ImpliedBidOrders = pv.NumOfOrders;
                }
                else
                {
                    row = new LadderRowData(e.Market, pv.Price);
                    mPriceData[pv.Price.Value] = row;
                    row.ImpliedBidVolume = pv.Volume;
                    row.ImpliedBidOrders = pv.NumOfOrders;
                }
            }

            for (int i = 0; i < e.MarketDepth.ImpliedOffers.Count; i++)
            {
                PriceVolume pv = e.MarketDepth.ImpliedOffers.GetByIndex(i);

                if (!pv.Price.Value.IsValid(e.Market))
                {
                    PriceVolume origpv = pv;

                    pv = new PriceVolume(
                        e.Market,
                        pv.Price.Value.RoundUp(e.Market),
                        pv.Volume,
                        pv.NumOfOrders,
                        true);

                    Tracing.WarnTrace(
                        "DepthSnapshot(), Implied offer price are not valid. Rounding up to nearest valid price. Market: {0}, Orig: {1}, New: {2}",
                        e.Market,
                        origpv.Price.Value,
                        pv.Price.Value);
                }

                if (mPriceData.TryGetValue(pv.Price.Value, out LadderRowData row))
                {
                    row.ImpliedOfferVolume = pv.Volume;
                    row.ImpliedOfferOrders = pv.NumOfOrders;
                }
                else
                {
                    row = new LadderRowData(e.Market, pv.Price);
                    mPriceData[pv.Price.Value] = row;
                    row.ImpliedOfferVolume = pv.Volume;
                    row.ImpliedOfferOrders = pv.NumOfOrders;
                }
            }

            //***************************************************************//
            //avg open price
            if (e.AverageOpenPrice && e.PositionAverageFillPrice.HasValue)
            {
                PriceFlags avgOpenPositionFlags = PriceFlags.None;
                if (e.PositionNet > 0)
                {
                    avgOpenPositionFlags = PriceFlags.AvgOpenPriceLong;
                }
                else if (e.PositionNet < 0)
                {
                    avgOpenPositionFlags = PriceFlags.AvgOpenPriceShort;
                }

                if (avgOpenPositionFlags != PriceFlags.None)
                {
                    // Rounds to the nearest valid price, not down or up as the book sides and
                    // marks do.
                    Price rounded = e.PositionAverageFillPrice.Value.RoundToNearest(e.Market);
                    if (mPriceData.TryGetValue(rounded, out LadderRowData data))
                    {
                        data.Flags |= avgOpenPositionFlags;
                    }
                    else
                    {
                        data = new LadderRowData(e.Market, rounded);
                        mPriceData[rounded] = data;
                        data.Flags |= avgOpenPositionFlags;
                    }
                }
            }

            // Trade History
            if (e.MarketTradeHistory != null && !e.MarketTradeHistory.IsDisposed)
            {
                e.MarketTradeHistory.FlushQueue();
                for (int i = 0; i < e.MarketTradeHistory.Count && i < e.MaxTradeHistory; i++)
                {
                    MarketTradeHistoryItem thist = e.MarketTradeHistory.GetByIndex(i);
                    mTradeHistory.Add(thist);
                    if (mPriceData.TryGetValue(thist.Price.RoundDown(e.Market), out LadderRowData data))
                    {
                        data.Flags |= PriceFlags.History;
                    }
                    else
                    {
                        data = new LadderRowData(e.Market, thist.Price.RoundDown(e.Market));
                        mPriceData[data.Price.Value] = data;
                        data.Flags |= PriceFlags.History;
                    }
                }
            }

            // Looks up each exchange order ID of the position in the order book, drops IDs with no
            // matching order, and wraps each match in an OrderPosition.
            if (!e.MBO.Orders.IsEmpty && e.PositionExchangeOrderIDs.Count > 0)
            {
                IEnumerable<MBOOrder> positionOrders = e.PositionExchangeOrderIDs.Select(
                    id =>
                    {
                        e.MBO.Orders.TryGetValue(id, out MBOOrder mboOrder);
                        return mboOrder;
                    }).Where(mboOrder => mboOrder != null);

                IEnumerable<OrderPosition> orderPostions = positionOrders.Select(mboOrder => new OrderPosition(mboOrder, e.MBO));

                orderPostions.ForEach(
                    orderPosition =>
                    {
                        // An order is attached only to a row that already exists at its exact
                        // price; an order at a price without a row is skipped and no row is
                        // created for it. Any side other than Bid goes to the offer list.
                        if (mPriceData.TryGetValue(orderPosition.Order.Price, out LadderRowData data))
                        {
                            if (orderPosition.Order.BidOffer == BidOffer.Bid)
                            {
                                data.BidOrderPositions.Add(orderPosition);
                            }
                            else
                            {
                                data.OfferOrderPositions.Add(orderPosition);
                            }
                        }
                    });
            }
        }

        public Market Market => mDepthargs.Market;        
        public MarketMode MarketMode => mDepthargs.MarketDepth.Mode;

        public PriceVolume BestBid => mBestBid;
        public PriceVolume BestOffer => mBestOffer;
        
        public PriceDepth LastTrade => mLastTrade;

        /// <summary>
        /// A read-only wrapper, so callers cannot add to or remove from the copied history.
        /// </summary>
        public IList<MarketTradeHistoryItem> TradeHistory => mTradeHistory.AsReadOnly();

        public string NetChangeText => mNetChangeText;
        public Color NetChangeColor => mNetChangeColor;        

        /// <summary>
        /// Exposes the dictionary values directly. Dictionary gives no price order, so callers that
        /// need rows sorted by price have to sort them.
        /// </summary>
        public IEnumerable<LadderRowData> LadderRows => mPriceData.Values;

        /// <summary>
        /// For a price with no row, returns a new blank row that is not stored, so repeated calls
        /// give distinct objects and LadderRows does not grow. A null price returns the shared
        /// LadderRowData.Empty.
        /// </summary>
        public LadderRowData GetLadderRow(Price? price)
        {
            if (price.HasValue)
            {
                if (mPriceData.TryGetValue(price.Value, out LadderRowData data))
                {
                    return data;
                }
                else
                {
                    return new LadderRowData(Market, price);
                }
            }

            return LadderRowData.Empty;
        }

        /// <summary>
        /// Scans every row for the largest displayable bid or offer quantity under the given type
        /// and caches it with that type. A repeat call with the same type returns the cache, while
        /// a different type rescans and replaces it; for example, calls with A, A, B, A scan three
        /// times. It returns 0 when there are no rows, and the cache is not refreshed if a row
        /// changes after the first scan.
        /// </summary>
        public int GetMaxBidOfferVolume(ImpliedPriceType impliedPriceType)
        {
            if (!mMaxBidOfferRowVolume.HasValue || mMaxBidOfferRowVolumePriceType != impliedPriceType)
            {
                int max = 0;

                foreach (LadderRowData row in mPriceData.Values)
                {
                    max = Math.Max(max, row.GetDisplayableBids(impliedPriceType));
                    max = Math.Max(max, row.GetDisplayableOffers(impliedPriceType));
                }

                mMaxBidOfferRowVolume = max;
                mMaxBidOfferRowVolumePriceType = impliedPriceType;
                return max;
            }
            
            return mMaxBidOfferRowVolume.Value;            
        }

        /// <summary>
        /// Same caching scheme as GetMaxBidOfferVolume, but over displayable order counts.
        /// </summary>
        public int GetMaxBidOffOrderCount(ImpliedPriceType impliedPriceType)
        {
            if (!mMaxBidOfferRowOrderCount.HasValue || mMaxBidOfferRowOrderCountPriceType != impliedPriceType)
            {
                int max = 0;

                foreach (LadderRowData row in mPriceData.Values)
                {
                    max = Math.Max(max, row.GetDisplayableBidOrderCount(impliedPriceType));
                    max = Math.Max(max, row.GetDisplayableOfferOrderCount(impliedPriceType));
                }

                mMaxBidOfferRowOrderCount = max;
                mMaxBidOfferRowOrderCountPriceType = impliedPriceType;
                return max;
            }
            
            return mMaxBidOfferRowOrderCount.Value;            
        }

        /// <summary>
        /// Returns the value gathered in the constructor; it is not recomputed from the rows.
        /// </summary>
        public int GetMaxPriceVolume()
        {
            return mMaxPriceVolume;
        }

        /// <summary>
        /// Holds the first non-null result. If no rule yields a price it stays null, and each later
        /// read tries again.
        /// </summary>
        private Price? mCenterPrice;
        public Price? CenterPrice
        {
            get
            {
                // Read unrounded here, whereas the settlement row key was rounded down.
                Price? settlement = mSettlement.DisplaySettlement;
                if (mCenterPrice == null)
                {
                    try
                    {
                        // With volume on both sides there are two cases. In pre-open, or when the
                        // best bid is above the best offer, the order is last trade, then the
                        // outright midpoint, then the display midpoint; for example, bid 101 and
                        // offer 100 pick the last trade if there is one. In all other cases the
                        // display midpoint is used, rounded to the nearest valid price. With
                        // volume on only one side, that side's price is used; with neither, the
                        // last trade, then the settlement.
                        if (mBestBid.Volume > 0 && mBestOffer.Volume > 0)
                        {

                            if (mDepthargs.MarketDepth.Mode == MarketMode.PreOpen || mBestBid.Price.Value.CompareTo(mBestOffer.Price.Value) > 0)
                            {
                                //Add the most important one - the last trade - first
                                if (!mLastTrade.IsEmpty)
                                {
                                    mCenterPrice = mLastTrade.Price;
                                }
                                else
                                {
                                    //Implied vs non implied
                                    if (mBestBidNoImplied.Volume > 0 && mBestOfferNoImplied.Volume > 0)
                                    {
                                        mCenterPrice = Price.Midpoint(mBestBidNoImplied.Price, mBestOfferNoImplied.Price).GetValueOrDefault().RoundToNearest(Market);                                            
                                    }
                                    else
                                    {
                                        mCenterPrice = Price.Midpoint(mBestBid.Price, mBestOffer.Price).GetValueOrDefault().RoundToNearest(Market);
                                    }
                                }
                            }
                            else
                            {
                                mCenterPrice = Price.Midpoint(mBestBid.Price, mBestOffer.Price).GetValueOrDefault().RoundToNearest(Market);
                            }
                        }
                        else if (mBestBid.Volume > 0)
                        {
                            mCenterPrice = mBestBid.Price;
                        }
                        else if (mBestOffer.Volume > 0)
                        {
                            mCenterPrice = mBestOffer.Price;
                        }
                        else if (!mLastTrade.IsEmpty)
                        {
                            mCenterPrice = mLastTrade.Price;
                        }
                        else if (settlement != null)
                        {
                            mCenterPrice = settlement;
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("DepthData.CenterPrice_get(), Error computing center price: {0}", ex);
                        if (!mLastTrade.IsEmpty)
                        {
                            mCenterPrice = mLastTrade.Price;
                        }
                        else if (settlement != null)
                        {
                            mCenterPrice = settlement;
                        }
                    }
                }

                return mCenterPrice;
            }
        }      
    }
}
