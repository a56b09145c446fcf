/*
 * Holds, unchanged after construction, the ladder's visible display-row index range, the matching
 * visible price range and the center price. Only code in the same assembly can create one; readers
 * get the three values back through read-only properties.
 */
using System;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public class LadderDisplayData
    {
        private readonly Range<int> mVisibleDisplayRange;
        private readonly Range<Price> mVisisbleTickPriceRange;
        private readonly Price? mCenterTickPrice;

        internal LadderDisplayData(
            Range<int> rng,
            Range<Price> prcRng,
            Price? center)
        {
            mVisibleDisplayRange = rng;
            mVisisbleTickPriceRange = prcRng;
            mCenterTickPrice = center;
        }

        public Range<int> VisibleDisplayRange
        {
            get { return mVisibleDisplayRange; }
        }

        public Range<Price> VisisbleTickPriceRange
        {
            get { return mVisisbleTickPriceRange; }
        }

        public Price? CenterTickPrice
        {
            get { return mCenterTickPrice; }
        }
    }
}
