/*
 * Holds one side's price quotes for one market, ordered best-first on demand, and takes volume off
 * the top to build new collections. Add, Take and TakeBest share one list with a lazy sort flag:
 * the indexer, enumeration and Take sort only when the flag is false. Averages are volume-weighted
 * over the whole list. The Step methods shift single lots one price step by list position without
 * touching the flag.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader
{
    class PriceQuotes: IEnumerable<PriceQuote>
    {
        private Market mMarket;
        private BuySell mSide;
        private List<PriceQuote> mQuotes = new List<PriceQuote>();
        /// <summary>
        /// True when mQuotes is already best-first. Add and Remove clear it. Clear sets it because
        /// an empty list is ordered.
        /// </summary>
        private bool mSorted = false;

        public PriceQuotes(Market market, BuySell side)
        {
            mMarket = market;
            mSide = side;
        }

        public Market Market
        {
            get
            {
                return mMarket;
            }
        }

        public BuySell Side
        {
            get
            {
                return mSide;
            }
        }

        public int Count
        {
            get
            {
                return mQuotes.Count;
            }
        }

        public PriceQuote this[int index]
        {
            get
            {
                // Indexing sorts first, so index 0 is the best price. Count does not sort.
                SortQuotes();
                return mQuotes[index];
            }
        }

        public double AveragePriceValue
        {
            get
            {
                int qty = TotalVolume;
                if (qty > 0)
                {
                    // Volume-weighted mean, e.g. 2 lots at 100 and 3 at 101 give (200 + 303) / 5 =
                    // 100.6. An empty list returns 0.0 instead of dividing by zero.
                    return mQuotes.Sum(q => Convert.ToDouble((decimal)q.Price.Value) * q.Volume) / qty;
                }
                else
                {
                    return 0.0;
                }
            }
        }

        public Price? AveragePrice
        {
            get
            {
                int qty = TotalVolume;
                if (qty > 0)
                {
                    // Same weighting computed in decimal and wrapped in a Price. It is null rather
                    // than zero when there is no volume.
                    return new Price(mQuotes.Sum(q => (decimal)q.Price.Value * (decimal)q.Volume) / (decimal)qty);
                }
                else
                {
                    return null;
                }
            }
        }

        public int TotalVolume
        {
            get
            {
                return mQuotes.Sum(q => q.Volume);
            }
        }

        public void Add(PriceQuote quote)
        {
            // Quotes with zero or negative volume are dropped, so every stored quote has positive
            // volume.
            if (quote.Volume > 0)
            {
                mQuotes.Add(quote);
                mSorted = false;
            }
        }

        public void Remove(PriceQuote quote)
        {
            // List.Remove drops only the first equal quote, and only positive-volume quotes are
            // looked up.
            if (quote.Volume > 0)
            {
                mQuotes.Remove(quote);
                mSorted = false;
            }
        }

        public void Add(IEnumerable<PriceQuote> quotes)
        {
            // Applies the same positive-volume filter as the single Add.
            mQuotes.AddRange(quotes.Where(q => q.Volume > 0));
            mSorted = false;
        }

        public void Clear()
        {
            mQuotes.Clear();
            mSorted = true;
        }

        /// <summary>
        /// Removes up to qty lots from the front and returns them as a new collection. With
        /// pbSorted false, the current list order decides what is taken.
        /// </summary>
        public PriceQuotes Take(int qty, bool pbSorted=true)
        {
            if (pbSorted)
                SortQuotes();

            PriceQuotes ret = new PriceQuotes(mMarket, mSide);
            // With volumes 3 and 5 and qty 4, the first quote goes whole, leaving 1. The second is
            // then split: 1 lot is returned and 4 stay.
            while (qty > 0 && mQuotes.Count > 0)
            {
                if (mQuotes[0].Volume <= qty)
                {
                    qty -= mQuotes[0].Volume;
                    ret.Add(mQuotes[0]);
                    mQuotes.RemoveAt(0);
                }
                else
                {
                    // A partial fill splits the quote into the taken part and a smaller remainder
                    // at the same price.
                    ret.Add(mQuotes[0].NewVolume(qty));
                    mQuotes[0] = mQuotes[0].NewVolume(mQuotes[0].Volume - qty);
                    qty = 0;
                }
            }
            // The result keeps the source's order, so it is only marked sorted when the source was
            // sorted.
            ret.mSorted = pbSorted;
            return ret;
        }

        /// <summary>
        /// Unlike Take, this draws only from the single best quote. The result holds at most one
        /// quote and may have fewer than qty lots.
        /// </summary>
        public PriceQuotes TakeBest(int qty)
        {
            SortQuotes();

            PriceQuotes ret = new PriceQuotes(mMarket, mSide);
            if (qty>0 && mQuotes.Count > 0)
            {
                if (mQuotes[0].Volume <= qty)
                {
                    qty -= mQuotes[0].Volume;
                    ret.Add(mQuotes[0]);
                    mQuotes.RemoveAt(0);
                }
                else
                {
                    ret.Add(mQuotes[0].NewVolume(qty));
                    mQuotes[0] = mQuotes[0].NewVolume(mQuotes[0].Volume - qty);
                    qty = 0;
                }
            }
            ret.mSorted = true;
            return ret;
        }

        //Move one lot of the last quote in the list one tick toward the inside market
        public void StepImproveDepth()
        {
            if (mQuotes.Count > 0)
            {
                // Works on the last quote in the list.
                PriceQuote toMove = mQuotes[mQuotes.Count - 1];
                mQuotes.RemoveAt(mQuotes.Count - 1);

                PriceQuote newQuote = toMove.NewVolume(1);
                // The sign of the price step comes from the side's integer value.
                newQuote = newQuote.IncrementPrice((int)mSide);
                toMove = toMove.NewVolume(toMove.Volume - 1);

                // A moved lot whose new price matches the new last quote is merged into it.
                // Otherwise it becomes a separate one-lot quote.
                if (mQuotes.Count > 0 && mQuotes[mQuotes.Count - 1].Price.Value == newQuote.Price.Value)
                    mQuotes[mQuotes.Count - 1] = mQuotes[mQuotes.Count - 1].NewVolume(mQuotes[mQuotes.Count - 1].Volume + 1);
                else
                    mQuotes.Add(newQuote);

                // The remainder goes back after the moved lot. A quote of 1 lot simply disappears
                // here.
                if (toMove.Volume > 0)
                    mQuotes.Add(toMove);
            }
        }

        //Move one lot of the first quote in the list one tick away from the inside market
        public void StepDiminshDepth()
        {
            // Works on the first quote and steps the opposite way from StepImproveDepth, inserting
            // at the front.
            if (mQuotes.Count > 0)
            {
                PriceQuote toMove = mQuotes[0];
                mQuotes.RemoveAt(0);

                PriceQuote newQuote = toMove.NewVolume(1);
                newQuote = newQuote.IncrementPrice(-1 * (int)mSide);
                toMove = toMove.NewVolume(toMove.Volume - 1);

                // Merges with the new first quote at an equal price, as at the other end.
                if (mQuotes.Count > 0 && mQuotes[0].Price.Value == newQuote.Price.Value)
                    mQuotes[0] = mQuotes[0].NewVolume(mQuotes[0].Volume + 1);
                else
                    mQuotes.Insert(0, newQuote);

                // The remainder is reinserted ahead of the moved lot.
                if (toMove.Volume > 0)
                    mQuotes.Insert(0, toMove);
            }
        }

        /// <summary>
        /// Same steps as StepDiminshDepth: one lot of the first quote moves by the negated side
        /// step.
        /// </summary>
        public void StepImproveOrder()
        {
            if (mQuotes.Count > 0)
            {
                PriceQuote toMove = mQuotes[0];
                mQuotes.RemoveAt(0);

                PriceQuote newQuote = toMove.NewVolume(1);
                newQuote = newQuote.IncrementPrice(-1 * (int)mSide);
                toMove = toMove.NewVolume(toMove.Volume - 1);

                if (mQuotes.Count > 0 && mQuotes[0].Price.Value == newQuote.Price.Value)
                    mQuotes[0] = mQuotes[0].NewVolume(mQuotes[0].Volume + 1);
                else
                    mQuotes.Insert(0, newQuote);

                if (toMove.Volume > 0)
                    mQuotes.Insert(0, toMove);
            }
        }

        /// <summary>
        /// Same steps as StepImproveDepth: one lot of the last quote moves by the side step.
        /// </summary>
        public void StepDimishOrder()
        {
            if (mQuotes.Count > 0)
            {
                PriceQuote toMove = mQuotes[mQuotes.Count - 1];
                mQuotes.RemoveAt(mQuotes.Count - 1);

                PriceQuote newQuote = toMove.NewVolume(1);
                newQuote = newQuote.IncrementPrice((int)mSide);
                toMove = toMove.NewVolume(toMove.Volume - 1);

                if (mQuotes.Count > 0 && mQuotes[mQuotes.Count - 1].Price.Value == newQuote.Price.Value)
                    mQuotes[mQuotes.Count - 1] = mQuotes[mQuotes.Count - 1].NewVolume(mQuotes[mQuotes.Count - 1].Volume + 1);
                else
                    mQuotes.Add(newQuote);

                if (toMove.Volume > 0)
                    mQuotes.Add(toMove);
            }
        }

        public IEnumerator<PriceQuote> GetEnumerator()
        {
            // Sorting happens when enumeration starts.
            SortQuotes();
            foreach (PriceQuote q in mQuotes)
                yield return q;
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }


        private void SortQuotes()
        {
            if (!mSorted)
            {
                // Buy sorts highest price first and Sell lowest first. Any other side value is
                // left in place but still marked sorted.
                if (mSide == BuySell.Buy)
                {
                    mQuotes.Sort((PriceQuote a, PriceQuote b) => b.Price.Value.CompareTo(a.Price.Value));
                }
                else if (mSide == BuySell.Sell)
                {
                    mQuotes.Sort((PriceQuote a, PriceQuote b) => a.Price.Value.CompareTo(b.Price.Value));
                }
                mSorted = true;
            }
        }
    }
}
