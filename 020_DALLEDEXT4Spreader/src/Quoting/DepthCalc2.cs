/*
 * Builds an implied depth book for a spread market from the depth of its leg markets, and later
 * maps a quoted implied price back to the leg quotes that produced it. CalcImpliedDepth runs once
 * per instance: it copies each leg's outright depth, and optionally its implied depth, into
 * DepthLeg books. It then repeatedly takes the top of every leg, prices that set through the
 * market's IPriceCalc and consumes the used volume, until maxdepth levels are built or a leg runs
 * dry. Each level is appended in the same step to mImpliedBids or mImpliedOffers as a PriceQuote
 * and to mBidLegQuotes or mOfferLegQuotes as a LegQuotes. BestBid, BestOffer, the list properties
 * and GetUnderlyingQuotes only read these lists, so they return empty results until
 * CalcImpliedDepth has run.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Quoting;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Implied depth calculation algorithms - optimised and combined.
    /// </summary>
    public class DepthCalc2
    {
        /// <summary>
        /// Spread market whose LegMarkets feed the calculation; it also supplies the price
        /// calculator and the market passed to every PriceQuote and rounding call here.
        /// </summary>
        private SpreaderMarket mMarket = null;
        /// <summary>
        /// One implied bid per pass of the bid loop; in Ratio mode sorted highest first after the
        /// calculation, otherwise kept in the order generated.
        /// </summary>
        private List<PriceQuote> mImpliedBids = new List<PriceQuote>();
        /// <summary>
        /// One implied offer per pass of the offer loop; in Ratio mode sorted lowest first after
        /// the calculation, otherwise kept in the order generated.
        /// </summary>
        private List<PriceQuote> mImpliedOffers = new List<PriceQuote>();
        /// <summary>
        /// Leg quotes behind each implied bid, appended in the same pass as the matching
        /// mImpliedBids entry; GetUnderlyingQuotes searches this list by implied price.
        /// </summary>
        private List<LegQuotes> mBidLegQuotes = new List<LegQuotes>();
        private List<LegQuotes> mOfferLegQuotes = new List<LegQuotes>();
        /// <summary>
        /// Set at the start of CalcImpliedDepth; once true, later calls return at once, so an
        /// instance holds a single calculation.
        /// </summary>
        private bool mCalculated = false;

        /// <summary>
        /// Orders PriceQuotes by price, ascending by default and descending when reversed;
        /// CalcImpliedDepth uses the reversed form for bids and the default form for offers.
        /// </summary>
        public class PriceQuoteComparer : IComparer<PriceQuote>
        {
            private bool mbReverseSortingOrder;

            public PriceQuoteComparer()
            {
                mbReverseSortingOrder = false;
            }

            public PriceQuoteComparer(bool pbReverseSortingOrder)
            {
                mbReverseSortingOrder = pbReverseSortingOrder;
            }

            public bool ReverseSortingOrder
            {
                get { return mbReverseSortingOrder; }
                set { mbReverseSortingOrder = value; }
            }

            /// <summary>
            /// A null quote sorts before any non-null one; non-null quotes are compared on
            /// Price.Value, so each must carry a price.
            /// </summary>
            public int Compare(PriceQuote poFirstQuote, PriceQuote poSecondQuote)
            {
                PriceQuote oFirstQuote = poFirstQuote;
                PriceQuote oSecondQuote = poSecondQuote;

                // Reversing swaps the arguments instead of negating the result, so null ordering
                // flips too. Example: prices 10 and 11 in reverse order compare 11 with 10, return
                // 1, and 11 sorts ahead of 10.
                if (mbReverseSortingOrder)
                {
                    oFirstQuote = poSecondQuote;
                    oSecondQuote = poFirstQuote;
                }

                if (oFirstQuote == null)
                {
                    if (oSecondQuote == null)
                    {
                        // Equal
                        return 0;
                    }
                    else
                    {
                        return -1;
                    }
                }
                else if (oSecondQuote == null)
                {
                    return 1;
                }
                else
                {
                    if (oFirstQuote.Price.Value > oSecondQuote.Price.Value)
                    {
                        return 1;
                    }
                    else if (oFirstQuote.Price.Value == oSecondQuote.Price.Value)
                    {
                        return 0;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }
        }

        /// <summary>
        /// Same ordering rules as PriceQuoteComparer, applied to ImpliedPrice, so the LegQuotes
        /// lists can be sorted into the same price order as the implied quote lists.
        /// </summary>
        public class LegQuotesComparer : IComparer<LegQuotes>
        {
            private bool mbReverseSortingOrder;

            public LegQuotesComparer()
            {
                mbReverseSortingOrder = false;
            }

            public LegQuotesComparer(bool pbReverseSortingOrder)
            {
                mbReverseSortingOrder = pbReverseSortingOrder;
            }

            public bool ReverseSortingOrder
            {
                get { return mbReverseSortingOrder; }
                set { mbReverseSortingOrder = value; }
            }

            public int Compare(LegQuotes poFirstQuote, LegQuotes poSecondQuote)
            {
                LegQuotes oFirstQuote = poFirstQuote;
                LegQuotes oSecondQuote = poSecondQuote;

                if (mbReverseSortingOrder)
                {
                    oFirstQuote = poSecondQuote;
                    oSecondQuote = poFirstQuote;
                }

                if (oFirstQuote == null)
                {
                    if (oSecondQuote == null)
                    {
                        // Equal
                        return 0;
                    }
                    else
                    {
                        return -1;
                    }
                }
                else if (oSecondQuote == null)
                {
                    return 1;
                }
                else
                {
                    if (oFirstQuote.ImpliedPrice.Value > oSecondQuote.ImpliedPrice.Value)
                    {
                        return 1;
                    }
                    else if (oFirstQuote.ImpliedPrice.Value == oSecondQuote.ImpliedPrice.Value)
                    {
                        return 0;
                    }
                    else
                    {
                        return -1;
                    }
                }
            }
        }
        /// <summary>
        /// One implied level: its implied price, its side, and the per-leg quotes, one for each leg
        /// in leg order, that were priced to produce it.
        /// </summary>
        public class LegQuotes
        {
            private Market mMarket;
            private Price? mImpliedPrice;
            private BuySell mLegSide;
            private PriceQuote[] mLegQuotes;

            public LegQuotes(Price? impliedPrice, BuySell side, PriceQuote[] legquotes)
            {
                mImpliedPrice = impliedPrice;
                mLegSide = side;
                mLegQuotes = legquotes;
            }

            public Price? ImpliedPrice
            {
                get { return mImpliedPrice; }
            }
            
            public BuySell LegSide
            {
                get { return mLegSide; }
            }

            public PriceQuote[] UnderlyingQuotes
            {
                get { return mLegQuotes; }
            }

            /// <summary>
            /// Returns a new LegQuotes carrying q's implied price and side and, per leg, q's price,
            /// side and type, with volume summed from both instances at the same index. The length
            /// comes from q, so this instance must have at least as many leg quotes. Example: q
            /// volumes {3,2} and these {1,4} give {4,6}.
            /// </summary>
            public LegQuotes Aggregate(LegQuotes q)
            {
                PriceQuote[] combinedQuotes = new PriceQuote[q.UnderlyingQuotes.Length];
                for (int i = 0; i < combinedQuotes.Length; i++)
                    combinedQuotes[i] = new PriceQuote(mMarket, q.UnderlyingQuotes[i].Price, q.UnderlyingQuotes[i].Volume + mLegQuotes[i].Volume,q.UnderlyingQuotes[i].Side,q.UnderlyingQuotes[i].Type );
                return new LegQuotes(q.ImpliedPrice, q.LegSide, combinedQuotes);
            }
        }

        /// <summary>
        /// ctor
        /// </summary>
        /// <param name="market"></param>
        public DepthCalc2(SpreaderMarket market)
        {
            // Only stores the market; the implied book stays empty until CalcImpliedDepth runs.
            mMarket = market;
        }

        /// <summary>
        /// Best bid implied price.
        /// </summary>
        public PriceQuote BestBid
        {
            // Takes the first implied bid, passes its price through RoundDown, and re-tags it as
            // QuoteType.Depth; returns PriceQuote.Empty when there are no bids. A null price
            // becomes the default Price before rounding.
            get
            {
                return (mImpliedBids.Count > 0)
                    ? new PriceQuote(
                        mMarket,
                        mImpliedBids[0].Price.GetValueOrDefault().RoundDown(mMarket),
                        mImpliedBids[0].Volume,
                        mImpliedBids[0].Side, 
                        QuoteType.Depth)
                    : PriceQuote.Empty;
            }
        }

        /// <summary>
        /// Best ask implied price.
        /// </summary>
        public PriceQuote BestOffer
        {
            // Mirror of BestBid using the first implied offer and RoundUp; GetUnderlyingQuotes
            // applies the same rounding in its fallback search so a published price can be traced
            // back.
            get
            {
                return (mImpliedOffers.Count > 0) 
                    ? new PriceQuote(
                        mMarket,
                        mImpliedOffers[0].Price.GetValueOrDefault().RoundUp(mMarket),
                        mImpliedOffers[0].Volume,
                        mImpliedOffers[0].Side, 
                        QuoteType.Depth)
                    : PriceQuote.Empty;
            }
        }

        /// <summary>
        /// Implied bids list sorted by price descending.
        /// </summary>
        public IList<PriceQuote> ImpliedBids
        {
            get
            {
                // Wraps the internal list rather than copying it; callers see its current contents
                // but cannot modify it.
                return mImpliedBids.AsReadOnly();
            }
        }

        /// <summary>
        /// Implied offers list sorted by price ascending.
        /// </summary>
        public IList<PriceQuote> ImpliedOffers
        {
            get
            {
                return mImpliedOffers.AsReadOnly();
            }
        }

        /// <summary>
        /// Leg quotes behind each implied bid, appended alongside ImpliedBids and, in Ratio mode,
        /// sorted by the same key.
        /// </summary>
        public IList<LegQuotes> BidQuotes
        {
            get
            {
                return mBidLegQuotes.AsReadOnly();
            }
        }

        /// <summary>
        /// Leg quotes behind each implied offer, appended alongside ImpliedOffers and, in Ratio
        /// mode, sorted by the same key.
        /// </summary>
        public IList<LegQuotes> OfferQuotes
        {
            get
            {
                return mOfferLegQuotes.AsReadOnly();
            }
        }


        /// <summary>
        /// Get the individual quotes for the underlying book at the price specified.
        /// </summary>
        /// <param name="impliedPrice">Price to match.</param>
        /// <param name="side">Side of the implied book to search.</param>
        /// <returns>Underlying quotes for the price.</returns>
        public PriceQuote[] GetUnderlyingQuotes(Price? impliedPrice, BuySell side)
        {
            // Remains null when no level matches, in which case an empty array is returned rather
            // than null.
            DepthCalc2.LegQuotes prices = null;
            if (side == BuySell.Buy)
            {
                if (mBidLegQuotes.Count > 0)
                {
                    // The walk assumes bid levels run from highest to lowest implied price, as the
                    // Ratio sort leaves them. It keeps overwriting prices while a level is at or
                    // above the requested price and stops at the first one below, so the result is
                    // the lowest level still at or above it. Example: levels 10.5, 10.2, 9.8 and a
                    // request of 10.0 return the 10.2 quotes.
                    foreach (DepthCalc2.LegQuotes l in mBidLegQuotes)
                    {
                        if (l.ImpliedPrice.Value < impliedPrice.Value)
                        {
                            break;
                        }
                        else
                        {
                            prices = l;
                        }
                    }
                }

                // Failed to find a direct match between the recent implied prices.
                if (prices == null)
                {
                    // The full bid and offer books are only formatted for the trace when there is
                    // at least one bid level to report.
                    if (mBidLegQuotes.Count > 0)
                    {
                        // Builds a "(p1,p2,...)" string from the raw implied prices; TrimEnd
                        // removes the trailing comma, and an empty book gives "()".
                        string bids = "(";
                        foreach (DepthCalc2.LegQuotes l in mBidLegQuotes)
                        {
                            bids += l.ImpliedPrice.Value.ToString() + ",";
                        }
                        bids = bids.TrimEnd(',');
                        bids += ")";

                        string offers = "(";
                        foreach (DepthCalc2.LegQuotes l in mOfferLegQuotes)
                        {
                            offers += l.ImpliedPrice.Value.ToString() + ",";
                        }
                        offers = offers.TrimEnd(',');
                        offers += ")";

                        Tracing.InfoTrace("DepthCalc2.GetUnderlyingQuotes(), price: {0}, side: {1}, top bid: {2}, best bid (rounded): {3}, Implied Bid Book: {4}, Implied Offer Book: {5}", impliedPrice, side, mBidLegQuotes[0].ImpliedPrice.Value, BestBid.Price.Value, bids, offers);
                    }
                    else
                    {
                        Tracing.InfoTrace("DepthCalc2.GetUnderlyingQuotes(), price: {0}, side: {1}, top bid: {2}", impliedPrice, side, "<none>");
                    }

                    // Attempt to find the closest match
                    foreach (DepthCalc2.LegQuotes l in mBidLegQuotes)
                    {
                        if (l.ImpliedPrice.GetValueOrDefault().RoundDown(mMarket) < impliedPrice.Value)
                        {
                            break;
                        }
                        else
                        {
                            prices = l;
                        }
                    }

                    // Warns only when the book has levels but neither pass matched; an empty book
                    // was already traced above.
                    if (prices == null && mBidLegQuotes.Count > 0)
                    {
                        Tracing.WarnTrace("DepthCalc2.GetUnderlyingQuotes(), No Book Match for fillable quote. price: {0}, side: {1}, top bid: {2}, best bid (rounded): {3}", impliedPrice, side, mBidLegQuotes[0].ImpliedPrice.Value, BestBid.Price.Value);
                    }
                }
            }
            else if (side == BuySell.Sell)
            {
                if (mOfferLegQuotes.Count > 0)
                {
                    // Mirror of the bid walk for offers, assuming lowest price first: keeps levels
                    // at or below the requested price and stops at the first above, returning the
                    // highest such level. Example: levels 10.1, 10.3, 10.6 and a request of 10.4
                    // return the 10.3 quotes.
                    foreach (DepthCalc2.LegQuotes l in mOfferLegQuotes)
                    {
                        if (l.ImpliedPrice.Value > impliedPrice.Value)
                        {
                            break;
                        }
                        else
                        {
                            prices = l;
                        }
                    }
                }

                // Failed to find a direct match between the recent implied prices.
                if (prices == null)
                {
                    if (mOfferLegQuotes.Count > 0)
                    {
                        // Same diagnostic formatting as on the bid side, listing offers first.
                        string offers = "(";
                        foreach (DepthCalc2.LegQuotes l in mOfferLegQuotes)
                        {
                            offers += l.ImpliedPrice.Value.ToString() + ",";
                        }
                        offers = offers.TrimEnd(',');
                        offers += ")";

                        string bids = "(";
                        foreach (DepthCalc2.LegQuotes l in mBidLegQuotes)
                        {
                            bids += l.ImpliedPrice.Value.ToString() + ",";
                        }
                        bids = bids.TrimEnd(',');
                        bids += ")";

                        Tracing.InfoTrace("DepthCalc2.GetUnderlyingQuotes(), price: {0}, side: {1}, top offer: {2}, best offer (rounded): {3}, Implied Offer Book: {4}, Implied Bid Book: {5}", impliedPrice, side,
                            mOfferLegQuotes[0].ImpliedPrice.Value, BestOffer.Price.Value, offers, bids);
                    }
                    else
                    {
                        Tracing.InfoTrace("DepthCalc2.GetUnderlyingQuotes(), price: {0}, side: {1}, top offer: {2}", impliedPrice, side, "<none>");
                    }

                    // Attempt to find the closest match
                    foreach (DepthCalc2.LegQuotes l in mOfferLegQuotes)
                    {
                        // Second pass for offers compares prices after RoundUp, the rounding
                        // BestOffer applies.
                        if (l.ImpliedPrice.GetValueOrDefault().RoundUp(mMarket) > impliedPrice.Value)
                        {
                            break;
                        }
                        else
                        {
                            prices = l;
                        }
                    }

                    if (prices == null && mOfferLegQuotes.Count > 0)
                    {
                        Tracing.WarnTrace("DepthCalc2.GetUnderlyingQuotes(), No Book Match for fillable quote. price: {0}, side: {1}, top offer: {2}, best offer (rounded): {3}", impliedPrice, side, mOfferLegQuotes[0].ImpliedPrice.Value, BestOffer.Price.Value);
                    }
                }
            }

            // A side that is neither Buy nor Sell also reaches here with prices null and gets an
            // empty array.
            if (prices != null)
                return prices.UnderlyingQuotes;
            else
                return new PriceQuote[] { };
        }

        /// <summary>
        /// Calculate implied depth for this market.
        /// </summary>
        /// <param name="maxdepth">Maximum depth - to avoid infinite loops.</param>
        /// <param name="poSpreadDefinition">Spread definition.</param>
        public void CalcImpliedDepth(int maxdepth, SpreadDefinition poSpreadDefinition)
        {
            // Avoid performing calculation more than once
            if (mCalculated)
                return;
            // The flag is set before any work, so a second call returns immediately even if this
            // one fails part way.
            mCalculated = true;

            // Cloned order books for leg depth..
            List<DepthLeg> coClonedLegBooks = new List<DepthLeg>();
            // Scratch maps keyed by price, reused for every leg and cleared at the start of each;
            // keying by price lets outright and implied volume at one price merge into a single
            // level.
            Dictionary<Price, PriceQuote> htClonedBuyDepthLevels = new Dictionary<Price, PriceQuote>();
            Dictionary<Price, PriceQuote> htClonedSellDepthLevels = new Dictionary<Price, PriceQuote>();

            // Leg order must match poSpreadDefinition.Legs, because the loops below index both
            // with the same i.
            for (int i = 0; i < mMarket.LegMarkets.Count; i++)
            {
                // Create a clone of the original order books 
                LegMarket m = mMarket.LegMarkets[i];
                MarketDepth oMarketDepth = m.Market.GetDepth();
                List<PriceQuote> cols = new List<PriceQuote>();
                List<PriceQuote> cals = new List<PriceQuote>();

                // Clone of buy depth levels..
                htClonedBuyDepthLevels.Clear();

                // Clone buy depth levels..
                for (int j = 0; j < oMarketDepth.Bids.Count; j++)
                {
                    PriceVolume bid = oMarketDepth.Bids.GetByIndex(j);
                    // Empty levels are skipped; if two outright levels share a price, the later
                    // one overwrites the earlier instead of adding to it.
                    if (!bid.IsEmpty)
                    {
                        // Store cloned buy depth level..
                        htClonedBuyDepthLevels[bid.Price.Value] = new PriceQuote(mMarket, bid.Price, bid.Volume, BuySell.Buy, QuoteType.None);
                    }
                }

                // Clone of sell depth levels..
                htClonedSellDepthLevels.Clear();

                // Clone sell depth levels..
                for (int j = 0; j < oMarketDepth.Offers.Count; j++)
                {
                    PriceVolume offer = oMarketDepth.Offers.GetByIndex(j);
                    if (!offer.IsEmpty)
                    {
                        // Store cloned sell depth level..
                        htClonedSellDepthLevels[offer.Price.Value] = new PriceQuote(mMarket, offer.Price, offer.Volume, BuySell.Sell, QuoteType.None);
                    }
                }

                // Combine implied buy depth levels..
                if (poSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices &&
                    oMarketDepth.Market.IsOrderTypeSupported(OrderType.Combination))
                {
                    // Leg implied levels are merged only when the spread definition asks for them
                    // and the leg market supports combination orders. Volume at an existing price
                    // is stacked: an outright bid of 100 x5 plus an implied bid of 100 x3 becomes
                    // one level of 100 x8.
                    for (int j = 0; j < oMarketDepth.ImpliedBids.Count; j++)
                    {
                        PriceVolume bid = oMarketDepth.ImpliedBids.GetByIndex(j);
                        if (!bid.IsEmpty)
                        {
                            if (htClonedBuyDepthLevels.ContainsKey(bid.Price.Value))
                            {
                                // Stack volume with already existing cloned buy depth level..
                                PriceQuote oDepthLevel = (PriceQuote)htClonedBuyDepthLevels[bid.Price.Value];
                                htClonedBuyDepthLevels[bid.Price.Value] = new PriceQuote(mMarket, oDepthLevel.Price, oDepthLevel.Volume + bid.Volume, BuySell.Buy, QuoteType.None);
                            }
                            else
                            {
                                // Store cloned buy depth level..
                                htClonedBuyDepthLevels[bid.Price.Value] = new PriceQuote(mMarket, bid.Price, bid.Volume, BuySell.Buy, QuoteType.None);
                            }
                        }
                    }
                }

                // Combine implied sell depth levels..
                if (poSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices &&
                    oMarketDepth.Market.IsOrderTypeSupported(OrderType.Combination))
                {
                    for (int j = 0; j < oMarketDepth.ImpliedOffers.Count; j++)
                    {
                        PriceVolume offer = oMarketDepth.ImpliedOffers.GetByIndex(j);
                        if (!offer.IsEmpty)
                        {
                            if (htClonedSellDepthLevels.ContainsKey(offer.Price.Value))
                            {
                                // Stack volume with already existing cloned sell depth level..
                                PriceQuote oDepthLevel = (PriceQuote)htClonedSellDepthLevels[offer.Price.Value];
                                htClonedSellDepthLevels[offer.Price.Value] = new PriceQuote(mMarket, oDepthLevel.Price, oDepthLevel.Volume + offer.Volume, BuySell.Sell, QuoteType.None);
                            }
                            else
                            {
                                // Store cloned sell depth level..
                                htClonedSellDepthLevels[offer.Price.Value] = new PriceQuote(mMarket, offer.Price, offer.Volume, BuySell.Sell, QuoteType.None);
                            }
                        }
                    }
                }

                // Regenerate cloned buy depth levels..
                foreach (KeyValuePair<Price, PriceQuote> lDepthLevel in htClonedBuyDepthLevels)
                {
                    // The level lists follow dictionary enumeration order, which .NET does not
                    // define; no sorting is done before they are handed to DepthLeg.
                    cols.Add(lDepthLevel.Value);
                }

                // Regenerate cloned sell depth levels..
                foreach (KeyValuePair<Price, PriceQuote> lDepthLevel in htClonedSellDepthLevels)
                {
                    // Sell levels are collected the same way as buy levels, with no sorting.
                    cals.Add(lDepthLevel.Value);
                }

                // Note: For ratio spread, the leg sides are ignored and they are basically treated as buys.
                coClonedLegBooks.Add(new DepthLeg(m.Market, 
                    poSpreadDefinition.QuotationMethod == QuotationMethod.Ratio? BuySell.Buy : m.LegDefinition.LegSide, 
                    m.LegDefinition.TradeRatio, cols, cals));
            }

            // Turns one quote per leg into an implied spread price; every call here passes
            // BuySell.Buy and true.
            IPriceCalc oPriceCalc = mMarket.PriceCalc;

            // Use book build-up strategy for ratio spread..
            int lImpliedBids = 0;
            // Ratio mode: each pass takes the top of every leg, with buy legs giving their best
            // bid and sell legs their best offer. The level volume is the smallest top volume,
            // while each leg quote keeps its own full volume.
            if (poSpreadDefinition.QuotationMethod == QuotationMethod.Ratio)
            {
                for (; lImpliedBids < maxdepth; )
                {
                    int lVolume = 0;
                    List<PriceQuote> oLegQuotes = new List<PriceQuote>();
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        PriceQuote quote = (poSpreadDefinition.Legs[i].LegSide == BuySell.Buy) ? coClonedLegBooks[i].BestBuy : coClonedLegBooks[i].BestSell;
                        lVolume = i == 0 ? quote.Volume : Math.Min(lVolume, quote.Volume);
                        oLegQuotes.Add(new PriceQuote(mMarket, quote.Price, quote.Volume, (poSpreadDefinition.Legs[i].LegSide == BuySell.Buy) ? BuySell.Buy : BuySell.Sell, QuoteType.None));
                    }

                    // make sure quotes are valid..
                    bool lInvalid = false;
                    // The Ratio loop ends at the first leg quote without a price or with volume
                    // below 1, or when maxdepth levels exist.
                    foreach (PriceQuote lQuote in oLegQuotes)
                    {
                        if (!lQuote.Price.HasValue || lQuote.Volume < 1)
                        {
                            lInvalid = true;
                            break;
                        }
                    }

                    if (lInvalid)
                    {
                        // At least 1 invalid quote.. 
                        break;
                    }

                    // Create a synthetic quote..  
                    Price? impliedPrice = oPriceCalc.ComputeImpliedPrice(BuySell.Buy, oLegQuotes.ToArray(), true);
                    PriceQuote implied = new PriceQuote(mMarket, impliedPrice, lVolume, BuySell.Buy, QuoteType.None);
                    // The implied bid and its LegQuotes are added in the same pass, which keeps
                    // the two lists in step before sorting.
                    mImpliedBids.Add(implied);
                    lImpliedBids++;

                    // Add the quotes related to this calc
                    mBidLegQuotes.Add(new LegQuotes(impliedPrice, BuySell.Buy, oLegQuotes.ToArray()));

                    // Update books
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        // Each leg is passed the full volume of its own top level, not the smaller
                        // level volume. Example: leg A best 5 lots and leg B best 3 give a level
                        // of 3, but A is passed 5 and B 3.
                        if (poSpreadDefinition.Legs[i].LegSide == BuySell.Sell)
                            coClonedLegBooks[i].Sell(coClonedLegBooks[i].BestSell.Volume);
                        else
                            coClonedLegBooks[i].Buy(coClonedLegBooks[i].BestBuy.Volume);
                    }
                }
            }
            // Use book build-up strategy for Dyanmic Ratio spread..
            else 
            {
                // Dynamic mode: loops while every leg has buy depth. Each leg's BestBuy is used
                // regardless of leg side, because the side was already given to DepthLeg. The
                // level volume is the smallest BestBuy volume, while each leg quote takes its
                // volume from GetUnderlyingQuoteVolume at that price and its side from the
                // DepthLeg.
                while (this.LegsHaveBuyDepth(coClonedLegBooks) && lImpliedBids < maxdepth)
                {
                    int lVolume = 0;
                    List<PriceQuote> oLegQuotes = new List<PriceQuote>();

                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        PriceQuote quote = coClonedLegBooks[i].BestBuy;
                        lVolume = i == 0 ? quote.Volume : Math.Min(lVolume, quote.Volume);
                        oLegQuotes.Add(new PriceQuote(mMarket, quote.Price, coClonedLegBooks[i].GetUnderlyingQuoteVolume(quote.Price,BuySell.Buy), coClonedLegBooks[i].Side, QuoteType.None));
                    }

                    // Create a synthetic quote..  
                    Price? impliedPrice = oPriceCalc.ComputeImpliedPrice(BuySell.Buy, oLegQuotes.ToArray(), true);
                    PriceQuote implied = new PriceQuote(mMarket, impliedPrice, lVolume, BuySell.Buy, QuoteType.None);
                    mImpliedBids.Add(implied);
                    lImpliedBids++;

                    // Add the quotes related to this calc
                    mBidLegQuotes.Add(new LegQuotes(impliedPrice, BuySell.Buy, oLegQuotes.ToArray()));

                    // Update books
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        // Only the matched level volume is passed to every leg. Example: leg A
                        // best 5 and leg B best 3 pass 3 to both, unlike the Ratio path, which
                        // passes 5 and 3.
                        coClonedLegBooks[i].Buy(lVolume);                                   
                    }
                }
            }

            // Sort bid levels..
            if ((poSpreadDefinition.QuotationMethod == QuotationMethod.Ratio) && (mImpliedBids.Count > 0))
            {
                // Only Ratio mode sorts. The bid and leg-quote lists are sorted separately with
                // the same descending key, so index 0 of each is the highest implied price, which
                // BestBid and GetUnderlyingQuotes read first.
                mImpliedBids.Sort(new PriceQuoteComparer(true));
                mBidLegQuotes.Sort(new LegQuotesComparer(true));
            }

            //////////////////////////
            // ask side implied depth
            //////////////////////////

            // Use book build-up strategy for ratio spread..
            int lImpliedOffers = 0;
            // Offer side in Ratio mode flips the legs: buy legs give their best offer, sell legs
            // their best bid, and the leg quote sides are reversed to match.
            if (poSpreadDefinition.QuotationMethod == QuotationMethod.Ratio)
            {
                for (; lImpliedOffers < maxdepth; )
                {
                    int lVolume = 0;
                    List<PriceQuote> oLegQuotes = new List<PriceQuote>();
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        PriceQuote quote = (poSpreadDefinition.Legs[i].LegSide == BuySell.Buy) ? coClonedLegBooks[i].BestSell : coClonedLegBooks[i].BestBuy;
                        lVolume = i == 0 ? quote.Volume : Math.Min(lVolume, quote.Volume);
                        oLegQuotes.Add(new PriceQuote(mMarket, quote.Price, quote.Volume, (poSpreadDefinition.Legs[i].LegSide == BuySell.Buy) ? BuySell.Sell : BuySell.Buy, QuoteType.None));
                    }

                    // make sure quotes are valid.
                    bool lInvalid = false;
                    // Same stopping rule as the bid side: any leg without a price or with volume
                    // below 1 ends the offer loop.
                    foreach (PriceQuote lQuote in oLegQuotes)
                    {
                        if (!lQuote.Price.HasValue || lQuote.Volume < 1)
                        {
                            lInvalid = true;
                            break;
                        }
                    }

                    if (lInvalid)
                    {
                        // At least 1 invalid quote.. 
                        break;
                    }

                    // Create a synthetic quote..                
                    Price? impliedPrice = oPriceCalc.ComputeImpliedPrice(BuySell.Buy, oLegQuotes.ToArray(), true);
                    // The implied price still comes from ComputeImpliedPrice with BuySell.Buy on
                    // the flipped leg quotes; the resulting quote is tagged Sell.
                    PriceQuote implied = new PriceQuote(mMarket, impliedPrice, lVolume, BuySell.Sell, QuoteType.None);
                    mImpliedOffers.Add(implied);
                    lImpliedOffers++;

                    // Add the quotes related to this calc
                    mOfferLegQuotes.Add(new LegQuotes(impliedPrice, BuySell.Buy, oLegQuotes.ToArray()));


                    // Update books
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        // Flipped consumption: sell legs pass their full best bid volume to Buy
                        // and buy legs their full best offer volume to Sell.
                        if (poSpreadDefinition.Legs[i].LegSide == BuySell.Sell)
                            coClonedLegBooks[i].Buy(coClonedLegBooks[i].BestBuy.Volume);
                        else
                            coClonedLegBooks[i].Sell(coClonedLegBooks[i].BestSell.Volume);
                    }
                }
            }
            // Use book build-up strategy for Dyanmic Ratio spread..
            else
            {
                // Dynamic offer side mirrors the bid loop, using each leg's BestSell and
                // GetUnderlyingQuoteVolume for the Sell side.
                while (this.LegsHaveSellDepth(coClonedLegBooks) && lImpliedOffers < maxdepth)
                {
                    int lVolume = 0;
                    List<PriceQuote> oLegQuotes = new List<PriceQuote>();

                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        PriceQuote quote = coClonedLegBooks[i].BestSell;
                        lVolume = i == 0 ? quote.Volume : Math.Min(lVolume, quote.Volume);
                        oLegQuotes.Add(new PriceQuote(mMarket, quote.Price, coClonedLegBooks[i].GetUnderlyingQuoteVolume(quote.Price,BuySell.Sell), coClonedLegBooks[i].Side, QuoteType.None));
                    }

                    // Create a synthetic quote..                
                    Price? impliedPrice = oPriceCalc.ComputeImpliedPrice(BuySell.Buy, oLegQuotes.ToArray(), true);
                    PriceQuote implied = new PriceQuote(mMarket, impliedPrice, lVolume, BuySell.Sell, QuoteType.None);
                    mImpliedOffers.Add(implied);
                    lImpliedOffers++;

                    // Add the quotes related to this calc
                    mOfferLegQuotes.Add(new LegQuotes(impliedPrice, BuySell.Buy, oLegQuotes.ToArray()));

                    // Update books
                    for (int i = 0; i < coClonedLegBooks.Count; i++)
                    {
                        // Passes only the matched level volume to each leg's Sell.
                        coClonedLegBooks[i].Sell(lVolume);                        
                    }
                } 
            }

            // Sort ask levels..
            if ((poSpreadDefinition.QuotationMethod == QuotationMethod.Ratio) && (mImpliedOffers.Count > 0))
            {
                // Ratio offers and their leg quotes are sorted ascending with the default
                // comparers, so index 0 is the lowest implied price.
                mImpliedOffers.Sort(new PriceQuoteComparer());
                mOfferLegQuotes.Sort(new LegQuotesComparer());
            }           
        }


        /// <summary>
        /// True only when every leg reports buy depth; an empty list returns true.
        /// </summary>
        private bool LegsHaveBuyDepth(List<DepthLeg> legs)
        {
            for (int i = 0; i < legs.Count; i++)
            {
                if (!legs[i].HasBuyDepth)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// True only when every leg reports sell depth; an empty list returns true.
        /// </summary>
        private bool LegsHaveSellDepth(List<DepthLeg> legs)
        {
            for (int i = 0; i < legs.Count; i++)
            {
                if (!legs[i].HasSellDepth)
                    return false;
            }
            return true;
        }
    }
}
