/*
 * Gives the settlement price in effect at the close of a bar, chosen by an offset from the current
 * index. The price is looked up in the bar series' settlement list rather than read from the bar
 * itself.
 */
using System;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingField]
        internal sealed class SETTLE : NumValueRef
        {
            BarDataSeries mBars;
            NumValueRef mOffset;

            public SETTLE(BarDataSeries series, NumValueRef offset)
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
                var i = mOffset.GetIntValue(index);
                if (!i.HasValue)
                    return null;

                // The offset is added to the index, so offset -1 at index 10 reads bar 9. A target
                // below zero or at or past the bar count gives null.
                var j = i.Value + index;
                if (j < 0 || j >= mBars.Count)
                    return null;

                var a = mBars[j];
                if (a != null)
                {
                    // Looks up the settlement item that GetClosestSmallerItem returns for the
                    // bar's close time. If there is no such item, or the bar is missing, the
                    // result is null.
                    var v = mBars.Settlements.GetClosestSmallerItem(a.CloseTime);
                    if (v != null)
                    {
                        return v.Value;
                    }
                }

                return null;
            }
            /// <summary>
            /// Returns the offset negated, so offset -3 gives 3, or zero when the offset has no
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
