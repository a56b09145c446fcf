using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart;

namespace DALLEDEX.T4Controls.Chart.Markets.Util
{
    /// <summary>
    /// Internal class used by the Chart/Market code (OnlineDataAdapter) and  (this is in this namespace so that the ExpiryMonth can refer to it)
    /// </summary>
    internal class ExpiryMarket
    {
        /// <summary>
        /// Wraps one market together with the dates for which its data should be used; an empty
        /// ActiveDates means no restriction.
        /// </summary>
        public ExpiryMarket(Market mkt)
        {
            this.Market = mkt;
        }
        public Market Market;
        public DateRange ActiveDates = new DateRange();
    }

    /// <summary>
    /// Groups the markets that share one contract expiry month and can be enumerated and used as an
    /// int expiry date.
    /// </summary>
    internal class ExpiryMonth : IEnumerable<ExpiryMarket>
    {
        private List<ExpiryMarket> mMarkets = new List<ExpiryMarket>();
        private DateRange mExpiryDateRange = new DateRange();

        public ExpiryMonth(Market mkt)
        {
            ExpiryMarket ecm = new ExpiryMarket(mkt);
            mMarkets.Add(ecm);
        }

        public ExpiryMonth(Market mkt, DateRange activedates)
        {
            ExpiryMarket ecm = new ExpiryMarket(mkt);
            ecm.ActiveDates = activedates;
            mMarkets.Add(ecm);
        }

        /// <summary>
        /// Lets an expiry month be compared or sorted as its expiry date; returns -1 when the month
        /// holds no markets.
        /// </summary>
        public static implicit operator int(ExpiryMonth cmkt)
        {
            return cmkt.ExpiryDate;
        }

        public int ExpiryDate
        {
            get
            {
                if (mMarkets.Count == 0)
                    return -1;
                else
                {
                    // The first market's expiry is taken as the month's expiry, so every market
                    // added should share it.
                    return mMarkets[0].Market.ExpiryDate;
                }               
            }
        }

        /// <summary>
        /// Latest last trading date among the markets, counting a date only when it falls inside
        /// that market's active range or the range is empty; MinValue when nothing qualifies.
        /// </summary>
        public DateTime LastTradedDate
        {
            get
            {
                DateTime dt = DateTime.MinValue;
                foreach (ExpiryMarket ecm in mMarkets)
                {
                    DateTime t = ecm.Market.LastTradingDate;
                    if (t > dt && (ecm.ActiveDates.IsEmpty || ecm.ActiveDates.Contains(t)))
                    {
                        dt = ecm.Market.LastTradingDate;
                    }
                }
                return dt;
            }
        }

        public void AddMarket(Market mkt)
        {
            ExpiryMarket n = new ExpiryMarket(mkt);
            mMarkets.Add(n);
        }

        public void AddMarket(Market mkt, DateRange activedates)
        {
            ExpiryMarket n = new ExpiryMarket(mkt);
            n.ActiveDates = activedates;
            mMarkets.Add(n);
        }


        public int MarketCount
        {
            get
            {
                return mMarkets.Count;
            }
        }

        /// <summary>
        /// The expiry rule may have specified a range of expiry dates for the month to base itself on. Should choose only those Markets (MarketID's) that are acive for the expiry date
        /// and the expiry dates specified by the expiry rule. Also, if only a subset of markets actually qualify then the active dates for the qualifying markets must be restricted to the
        /// specified range but must never be extended.  After this method has been called ActiveDates for all markets can be used as the data source.
        /// </summary>
        /// <param name="expirydates"></param>
        public void SetExpiryDateRange(DateRange expirydates)
        {
            // Worked example of the split below: with expiry range Jan 1 to Mar 31 and ranged
            // markets ending Jan 31 and Feb 28, they get Jan 1 to Jan 31 and Feb 1 to Feb 28, and
            // the base market gets Mar 1 to Mar 31.
            mExpiryDateRange = expirydates;
            // Captured before removal so the error trace can still report the expiry after every
            // market is gone.
            int expiry_date = ExpiryDate;
            List<ExpiryMarket> remove_list = new List<ExpiryMarket>();
            // Markets with no active range are never removed here; they act as the base market
            // that fills gaps.
            foreach (ExpiryMarket m in mMarkets)
                if (!m.ActiveDates.IsEmpty && !m.ActiveDates.Intersects(mExpiryDateRange))
                    remove_list.Add(m);
            foreach (ExpiryMarket m in remove_list)
            {
                Tracing.DataTrace(" -> Removing market {0} from expiry month {1} because it is not active in the expiry month active period.", m.Market.MarketID, ExpiryDate);
                mMarkets.Remove(m);
            }
            if(mMarkets.Count == 0)
            {
                Tracing.ErrorTrace("ExpiryMonth.SetExpiryDateRange(), No markets left in expiry month!!!", expiry_date);
                return;
            }
            // A lone market is given the whole expiry range, even if its own range was narrower.
            if (mMarkets.Count == 1)    // single non-Spread market
            {
                mMarkets[0].ActiveDates = mExpiryDateRange;
                return;
            }
            else if (mMarkets.Count > 1)    // fun case, related calendar spread markets
            {
                ExpiryMarket base_market = null; // there should never be more than a single market that has an empty range
                List<ExpiryMarket> ranges = new List<ExpiryMarket>();
                foreach (ExpiryMarket m in mMarkets)
                    if (m.ActiveDates.IsEmpty)
                    {
                        if (base_market != null)
                        {
                            Tracing.ErrorTrace("ExpiryMonth.SetExpiryDateRange(), More than a single market (not a related market) for the contract/expiry month found.");
                            Tracing.ErrorTrace("   {0}", this.ToString());
                        }
                        base_market = m;
                    }
                    else
                        ranges.Add(m);
                // sort the list in asc order based on end date - to make the following processing easier
                ranges.Sort((x, y) => x.ActiveDates.EndDate.CompareTo(y.ActiveDates.EndDate));
                // Because ranges are sorted by end date, each market starts the day after the
                // previous one ends, giving contiguous non-overlapping periods.
                DateTime start = mExpiryDateRange.StartDate;    // keep track of the current start date
                foreach (ExpiryMarket m in ranges)
                {
                    // we found a market that covers the entire period - the markets should never have start past expiry start and end past expiry end - this should have been tested by rule...
                    if (m.ActiveDates.StartDate <= mExpiryDateRange.StartDate && m.ActiveDates.EndDate >= mExpiryDateRange.EndDate)    
                    {
                        // A market covering the whole period replaces all others, but later
                        // markets in the loop still run and may add nothing or overwrite its
                        // range.
                        mMarkets.Clear();   // clear out all other markets
                        mMarkets.Add(m);    // add this market
                        m.ActiveDates = mExpiryDateRange;
                    }
                    else
                    {
                        //if start date of the range is before the expiry start then start there
                        m.ActiveDates = new DateRange(start, m.ActiveDates.EndDate);
                        start = m.ActiveDates.EndDate.AddDays(1);   // next market should start the day after the end date of the last market
                    }
                }
                // if there is a period left over, use the base market to cover this period
                if(start <= mExpiryDateRange.EndDate && base_market != null)
                    base_market.ActiveDates = new DateRange(start, mExpiryDateRange.EndDate);
                else if (base_market != null)
                    mMarkets.Remove(base_market);   // no period left for the base market
                // now that we're done, resort based on start date ascending
                mMarkets.Sort((x,y) => x.ActiveDates.StartDate.CompareTo(y.ActiveDates.StartDate));
            }
        }
        
        /// <summary>
        /// Lists every market with its active dates, one per line after the first.
        /// </summary>
        public override string ToString()
        {
            if (mMarkets.Count == 0)
                return string.Format("Expiry: ?");
            else if (mMarkets.Count == 1)
                return string.Format("Expiry: {0}, Dates: {1}, Market: {2}", ExpiryDate, mExpiryDateRange, mMarkets[0].Market.MarketID);
            else
            {
                StringBuilder sb = new StringBuilder();
                sb.AppendFormat("Expiry: {0}, Dates: {1}, Market: {2}  {3}", ExpiryDate, mExpiryDateRange, mMarkets[0].Market.MarketID, mMarkets[0].ActiveDates);
                sb.Append("\r\n");
                for (int i = 1; i < mMarkets.Count; i++)
                    sb.AppendFormat("                         Market: {0}  {1}", mMarkets[i].Market.MarketID, mMarkets[i].ActiveDates);
                return sb.ToString();
            }
        }

        public IEnumerator<ExpiryMarket> GetEnumerator()
        {
            return mMarkets.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return mMarkets.GetEnumerator();
        }
    }
}
