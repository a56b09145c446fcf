/*
 * Provides a linear price scale where each index step is one price increment of the market, and
 * index 0 is the price last centered on.
 */
#region Namespace Imports

using System;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

#endregion // Namespace Imports

namespace DALLEDEX.T4Controls.MarketLadder.Scale
{
    #region class LadderPriceScale

    internal sealed class LadderPriceScale : PriceScale
    {
        private decimal mCenterPriceIncrements = 0;

        public LadderPriceScale(Price.IMarketConversion market, Range<int> plotrange, int intvlsz) : base(market, plotrange, intvlsz)
        {
        }

        public override void CenterOnPrice(Price price)
        {
            // Rounding first keeps the center on a valid tick, so index 0 maps back to a real
            // price.
            price = price.RoundToNearest(Market);
            mCenterPriceIncrements = price.ToIncrements(Market);
            base.CenterOnPrice(price);
        }

        public override Price? GetIndexPrice(int scaleIndex)
        {
            return Price.FromIncrements(Market, scaleIndex + mCenterPriceIncrements);
        }

        public override int? GetPriceIndex(Price price)
        {
            decimal increments = price.ToIncrements(Market);
            decimal diff = increments - mCenterPriceIncrements;
            // Values beyond the int range are clamped. The cast truncates toward zero, so 2.5
            // increments above center gives 2 and 2.5 below gives -2.
            if (diff > int.MaxValue) return int.MaxValue;
            else if (diff < int.MinValue) return int.MinValue;
            return (int)diff;
        }
    }
    #endregion
}
