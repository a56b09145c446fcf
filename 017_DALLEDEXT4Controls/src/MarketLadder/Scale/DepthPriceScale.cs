/*
 * Maps a market-depth ladder onto a compact price scale where only prices of interest get rows,
 * numbered by consecutive integers instead of one row per tick. UpdateDepthPrices gathers these
 * prices: displayable bids or offers, settlement, high, low or average-open flags, the last trade,
 * the user's working orders and highlight prices. It sorts them from highest to lowest and matches
 * bid volume against offer volume to find where the book stops crossing. Rows above that point get
 * indexes from 1 upward and rows below it from 0 or -1 downward. Index 0 is therefore the gap
 * between the two sides, filled only by a qualifying last-trade price. The two dictionaries are
 * rebuilt together and serve CenterOnPrice and both lookup overrides.
 */
#region Namespace Imports

using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

#endregion // Namespace Imports

namespace DALLEDEX.T4Controls.MarketLadder.Scale
{
    #region class DepthPriceScale

    internal class DepthPriceScale : PriceScale
    {
        /// <summary>
        /// Index-to-price and price-to-index maps; they are exact inverses of each other and are
        /// replaced together on every rebuild.
        /// </summary>
        private Dictionary<int, Price> mScalePrices = new Dictionary<int, Price>();
        private Dictionary<Price, int> mPriceIndexes = new Dictionary<Price, int>();

        public DepthPriceScale(Price.IMarketConversion market, Range<int> plotrange, int intvlsz) : base(market, plotrange, intvlsz)
        {
        }

        /// <summary>
        /// A price that is on the scale becomes the center directly. Otherwise the nearest listed
        /// price is used, prices below the lowest or above the highest clamp to that end, and an
        /// empty scale centers on index 0. Every path resets ScrollOffset to 0.
        /// </summary>
        public override void CenterOnPrice(Price price)
        {
            if (GetPriceIndex(price) is int scaleindex)
            {
                ScaleCenter = scaleindex;
                ScrollOffset = 0;
            }
            else if (mScalePrices.Count > 0)
            {
                var prices = new List<Price>(mPriceIndexes.Keys);
                prices.Sort();
                Price closest = new Price(0.0m);
                if (price < prices[0])
                {
                    closest = prices[0];
                }
                else if (price > prices[prices.Count - 1])
                {
                    closest = prices[prices.Count - 1];
                }
                else
                {
                    // Between two neighbours the nearer one wins and a tie goes to the lower
                    // price; e.g. with 100 and 102 listed, 101 centers on 100 and 101.5 centers on
                    // 102.
                    for (int i = 1; i < prices.Count; i++)
                    {
                        if (price < prices[i])
                        {
                            closest = (prices[i] - price) < (price - prices[i - 1]) ? prices[i] : prices[i - 1];
                            break;
                        }
                    }
                }
                if (mPriceIndexes.TryGetValue(closest, out scaleindex))
                {
                    ScaleCenter = scaleindex;
                    ScrollOffset = 0;
                }
                else
                {
                    ScaleCenter = 0;
                    ScrollOffset = 0;
                }
            }
            else
            {
                ScaleCenter = 0;
                ScrollOffset = 0;
            }
        }

        /// <summary>
        /// Working record for one candidate price during a rebuild. Flags gathers DepthRowChange
        /// bits from depth, the last trade and working orders, and the two volumes drive the
        /// bid/offer matching.
        /// </summary>
        public class DepthPrice
        {
            public Price TickPrice;
            public DepthRowChange Flags = DepthRowChange.None;
            public int TradeableBidVolume = 0;
            public int TradeableOfferVolume = 0;

            public DepthPrice(Price tickvalue)
            {
                TickPrice = tickvalue;
            }

            public override string ToString()
            {
                return $"{TickPrice}, {Flags}, {TradeableBidVolume}/{TradeableOfferVolume}";
            }
        }

        public bool UpdateDepthPrices(DepthSnapshot depth, WorkingData working, PriceHighlight priceHighlight, ImpliedPriceType impiedPriceType)
        {
            // Keyed by price, so a later source at the same price reuses the existing entry and
            // only adds its flag.
            Dictionary<Price, DepthPrice> depthprices = new Dictionary<Price, DepthPrice>();
            foreach (var row in depth.LadderRows)
            {
                var dp = new DepthPrice(row.Price.Value);
                dp.TradeableBidVolume = row.GetDisplayableBids(impiedPriceType);
                dp.TradeableOfferVolume = row.GetDisplayableOffers(impiedPriceType);
                dp.Flags |= dp.TradeableBidVolume > 0 ? DepthRowChange.Bid : DepthRowChange.None;
                dp.Flags |= dp.TradeableOfferVolume > 0 ? DepthRowChange.Offer : DepthRowChange.None;
                // A row without displayable volume is kept only if it carries one of the five
                // marker flags, and any one of them suffices. The marker flags themselves are not
                // copied into Flags.
                if (dp.TradeableBidVolume> 0 || dp.TradeableOfferVolume > 0)
                {
                    depthprices[dp.TickPrice] = dp;
                }
                else
                {
                    if ((row.Flags & PriceFlags.SettlementPrice) == PriceFlags.SettlementPrice)
                    {
                        depthprices[dp.TickPrice] = dp;
                    }
                    if ((row.Flags & PriceFlags.HighPrice) == PriceFlags.HighPrice)
                    {
                        depthprices[dp.TickPrice] = dp;
                    }
                    if ((row.Flags & PriceFlags.LowPrice) == PriceFlags.LowPrice)
                    {
                        depthprices[dp.TickPrice] = dp;
                    }
                    if ((row.Flags & PriceFlags.AvgOpenPriceLong) == PriceFlags.AvgOpenPriceLong)
                    {
                        depthprices[dp.TickPrice] = dp;
                    }
                    if ((row.Flags & PriceFlags.AvgOpenPriceShort) == PriceFlags.AvgOpenPriceShort)
                    {
                        depthprices[dp.TickPrice] = dp;
                    }
                }
            }

            // A last trade at a price not yet listed gets an entry whose only flag is Trade, which
            // is the case the index layout looks for when placing a price between the two sides.
            if (!depth.LastTrade.IsEmpty && depth.LastTrade.Volume > 0)
            {
                if (depthprices.TryGetValue(depth.LastTrade.Price.Value, out var dp))
                {
                    dp.Flags |= DepthRowChange.Trade;
                }
                else
                {
                    dp = new DepthPrice(depth.LastTrade.Price.Value);
                    dp.Flags |= DepthRowChange.Trade;
                    depthprices[dp.TickPrice] = dp;
                }
            }

            // Every listed working level is added and flagged, whatever its volume.
            foreach (var workingbid in working.Bids)
            {
                if (depthprices.TryGetValue(workingbid.Price.Value, out var dp))
                {
                    dp.Flags |= DepthRowChange.MyBid;
                }
                else
                {
                    dp = new DepthPrice(workingbid.Price.Value);
                    dp.Flags |= DepthRowChange.MyBid;
                    depthprices[dp.TickPrice] = dp;
                }
            }

            foreach (var workingoffer in working.Offers)
            {
                if (depthprices.TryGetValue(workingoffer.Price.Value, out var dp))
                {
                    dp.Flags |= DepthRowChange.MyOffer;
                }
                else
                {
                    dp = new DepthPrice(workingoffer.Price.Value);
                    dp.Flags |= DepthRowChange.MyOffer;
                    depthprices[dp.TickPrice] = dp;
                }
            }

            // Highlight prices only reserve a row; they get no flags and no volume, so they never
            // affect the matching.
            if (priceHighlight.HighlightBidOffer)
            {
                if (priceHighlight.BidHighlightPrice.HasValue)
                {
                    if(!depthprices.TryGetValue(priceHighlight.BidHighlightPrice.Value, out var dp))
                    {
                        dp = new DepthPrice(priceHighlight.BidHighlightPrice.Value);
                        depthprices[dp.TickPrice] = dp;
                    }
                }
                if (priceHighlight.OfferHighlightPrice.HasValue)
                {
                    if (!depthprices.TryGetValue(priceHighlight.OfferHighlightPrice.Value, out var dp))
                    {
                        dp = new DepthPrice(priceHighlight.OfferHighlightPrice.Value);
                        depthprices[dp.TickPrice] = dp;
                    }
                }
            }

            // The previous maps are set aside and fresh ones installed, so the rebuild cannot
            // clear the maps being compared against.
            Dictionary<int, Price> olds = mScalePrices;
            Dictionary<Price, int> oldi = mPriceIndexes;

            mScalePrices = new Dictionary<int, Price>();
            mPriceIndexes = new Dictionary<Price, int>();
            var prices = new List<DepthPrice>(depthprices.Values);
            UpdateDepthPrices(prices);

            // Returns true when any index or price differs from before, which tells the caller the
            // layout changed; an identical layout returns false.
            if (olds.Count != mScalePrices.Count || oldi.Count != mPriceIndexes.Count)
            {
                return true;
            }

            foreach (var key in mScalePrices.Keys)
            {
                if (!olds.TryGetValue(key, out var old) || old != mScalePrices[key])
                {
                    return true;
                }
            }
            foreach (var key in mPriceIndexes.Keys)
            {
                if(!oldi.TryGetValue(key, out var old) || old != mPriceIndexes[key])
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Assigns indexes in place of the current mapping. After sorting highest price first, bi
        /// walks down from the top over rows with bid volume and oi walks up from the bottom over
        /// rows with offer volume. Each step cancels the smaller of the two volumes, like a match,
        /// until the cursors pass each other, and oi then marks where positive indexes end.
        /// </summary>
        public void UpdateDepthPrices(List<DepthPrice> prices)
        {
            prices.Sort((a, b) => { return b.TickPrice.CompareTo(a.TickPrice); });
            int bi = -1;
            int oi = prices.Count;
            int bbv = 0;
            int bov = 0;

            int lastindex = prices.Count - 1;
            FindNextBidPrice(prices, ref bi, ref bbv);
            FindNextOfferPrice(prices, ref oi, ref bov);

            // Example: for 105 offer 5, 104 offer 3, 103 bid 2 and 102 bid 4, the cursors start at
            // bi = 2 and oi = 1, so the loop never runs and lastindex becomes 1.
            while (bi <= oi && bi < prices.Count && oi >= 0)
            {
                // Equal volumes consume both levels. Otherwise the larger side keeps its remainder
                // and only the exhausted side advances.
                if (bbv == bov)
                {
                    FindNextBidPrice(prices, ref bi, ref bbv);
                    FindNextOfferPrice(prices, ref oi, ref bov);
                }
                else if (bbv > bov)
                {
                    bbv -= bov;
                    FindNextOfferPrice(prices, ref oi, ref bov);
                }
                else
                {
                    bov -= bbv;
                    FindNextBidPrice(prices, ref bi, ref bbv);
                }
            }

            lastindex = oi;
            int tradeoffset = 0;
            mScalePrices.Clear();
            mPriceIndexes.Clear();
            for (int i = 0; i < prices.Count; i++)
            {
                // Only a row strictly between the cursors whose flags are exactly Trade qualifies,
                // and only the first one found. It moves the boundary up by one so that this row
                // takes index 0.
                if (i > oi && i < bi && prices[i].Flags == DepthRowChange.Trade)
                {
                    lastindex = i - 1;
                    tradeoffset = 1;
                    break;
                }
            }

            // Continuing the example, the indexes are 2, 1, -1 and -2, leaving 0 unused. With a
            // Trade-only row at 103.5 between 104 and 103, that row would get 0 and the bids would
            // keep -1 and -2.
            for (int i = 0; i < prices.Count; i++)
            {
                if (i <= lastindex)
                {
                    int index = lastindex - i + 1;
                    mScalePrices[index] = prices[i].TickPrice;
                    mPriceIndexes[prices[i].TickPrice] = index;
                }
                else
                {
                    int index = lastindex - i + tradeoffset;
                    mScalePrices[index] = prices[i].TickPrice;
                    mPriceIndexes[prices[i].TickPrice] = index;
                }
            }
        }

        /// <summary>
        /// Resets bbv, then advances bi to the next row with bid volume. If none remains, bi ends
        /// at prices.Count with bbv 0, which ends the matching loop.
        /// </summary>
        private void FindNextBidPrice(List<DepthPrice> prices, ref int bi, ref int bbv)
        {
            bbv = 0;
            if (bi >= prices.Count) return;

            do
            {
                bi++;
                if (bi < prices.Count && prices[bi].TradeableBidVolume > 0)
                {
                    bbv = prices[bi].TradeableBidVolume;
                }
            }
            while (bbv == 0 && bi < prices.Count);
        }
        /// <summary>
        /// Mirror image of the bid search: moves oi toward index 0 and ends at -1 with bov 0 when
        /// no offer row remains.
        /// </summary>
        private void FindNextOfferPrice(List<DepthPrice> prices, ref int oi, ref int bov)
        {
            bov = 0;
            if (oi < 0) return;

            do
            {
                oi--;
                if (oi >= 0 && prices[oi].TradeableOfferVolume > 0)
                {
                    bov = prices[oi].TradeableOfferVolume;
                }
            }
            while (bov == 0 && oi >= 0);
        }

        /// <summary>
        /// Returns null for an index with no row, such as 0 when no trade filled the gap.
        /// </summary>
        public override Price? GetIndexPrice(int scaleIndex)
        {
            if (mScalePrices.TryGetValue(scaleIndex, out var price))
            {
                return price;
            }
            return null;
        }

        /// <summary>
        /// Only prices present in the last rebuild have an index; any other price returns null.
        /// </summary>
        public override int? GetPriceIndex(Price price)
        {
            if (mPriceIndexes.TryGetValue(price, out var index))
            {
                return index;
            }
            return null;
        }

    }
    #endregion
}
