/*
 * Looks up the bar at index plus an offset and reads the market attached to its Tag. It then turns
 * that market's minimum price increment and decimals into a number through
 * Price.MinPriceIncrementToNumerator. Out-of-range bars, null bars and bars without a market give
 * null.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingField]
    internal sealed class NUMERATOR : NumValueRef
    {
        ChartData.BarDataSeries mBars;
        NumValueRef mOffset;
        public NUMERATOR(ChartData.BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[] { mOffset };
            }
        }
        public override double? GetNumValue(int index)
        {
            // The offset is evaluated at the same index. For example, index 10 with offset -2
            // reads bar 8.
            int? offsetvalue = mOffset.GetIntValue(index);
            if (!offsetvalue.HasValue)
            {
                return null;
            }
            int indexwithoffset = offsetvalue.Value + index;
            // The shifted index must fall within 0..Count-1, or null is returned.
            if (indexwithoffset < 0 || indexwithoffset >= mBars.Count)
            {
                return null;
            }
            else
            {
                ChartData.IBarDataPoint bp = mBars[indexwithoffset];
                if (bp != null && bp.Tag is MarketData.IMarket)
                {
                    // The value comes from bp.Tag read as a market; a bar without one gives null.
                    MarketData.IMarket market = bp.Tag as MarketData.IMarket;
                    return Convert.ToDouble(Price.MinPriceIncrementToNumerator(market.MinPriceIncrement, market.Decimals));
                }
                else
                {
                    return null;
                }
            }
        }
        public override int GetAggregation()
        {
            // The offset is read at index 0 only. The figure is the negated offset, so -3 gives 3,
            // and a null offset gives 0.
            int? offsetvalue = mOffset.GetIntValue(0);
            return (offsetvalue != null) ? -1 * offsetvalue.Value : 0;
        }
    }
}
