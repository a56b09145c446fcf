/*
 * Gives the money value of one minimum price move for the market attached to a bar, chosen by an
 * offset from the current index. The market comes from the bar's tag, so each bar can carry its
 * own market. Bars outside the series give null.
 */
using System;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingField]
        internal sealed class TICKVALUE : NumValueRef
        {
            BarDataSeries mBars;
            NumValueRef mOffset;

            public TICKVALUE(BarDataSeries series, NumValueRef offset)
            {
                mBars = series;
                mOffset = offset;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mOffset
                     }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                // A null offset gives null. Otherwise the offset is added to the index, so -1 at
                // index 4 reads bar 3, and a target outside the series gives null.
                var i = mOffset.GetIntValue(index);
                if (!i.HasValue)
                    return null;

                var j = i.Value + index;
                if (j < 0 || j >= mBars.Count)
                    return null;

                var a = mBars[j];
                // A bar whose tag is not a market has no tick value, as a missing bar has none.
                if (a != null && a.Tag is IMarket)
                {
                    IMarket m = a.Tag as IMarket;
                    // For example, a point value of 50 with an increment of 0.25 gives 12.5 per
                    // tick.
                    return ((double)(m.PointValue)) * (Convert.ToDouble(m.MinPriceIncrement));
                }
                else
                    return null;
            }
            /// <summary>
            /// Returns the offset negated, so offset -2 gives 2, or zero when the offset has no
            /// value.
            /// </summary>
            public override int GetAggregation()
            {
                var i = mOffset.GetIntValue(0);
                return (i.HasValue ? -1 * i.Value : 0);
            }
        }
    }
}
