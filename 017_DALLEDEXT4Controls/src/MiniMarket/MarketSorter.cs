/*
 * Compares markets by where their IDs appear in the list given at construction, so sorting follows
 * that list's order.
 */
using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Controls.MiniMarket
{
    internal class MarketSorter : IComparer<DALLEDEX.APIPlus.Market>
    {
        private List<string> mMarketOrder = new List<string>();
        public MarketSorter(params string[] marketids) { mMarketOrder.AddRange(marketids); }

        #region IComparer Members
        public int Compare(APIPlus.Market x, APIPlus.Market y)
        {
            DALLEDEX.APIPlus.Market a = x;
            DALLEDEX.APIPlus.Market b = y;

            // An ID not in the list gets index -1 and sorts ahead of every listed ID.
            int ai = mMarketOrder.IndexOf(a.MarketID);
            int bi = mMarketOrder.IndexOf(b.MarketID);

            if (ai < bi)
                return -1;
            if (ai > bi)
                return 1;
            return 0;
        }
        #endregion IComparer Members
    }
}
