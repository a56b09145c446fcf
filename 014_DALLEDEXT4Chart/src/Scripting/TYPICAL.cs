/*
 * Computes the typical price of the bar at the current index plus an offset, which is the mean of
 * its high, low and close.
 */
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingField]
        internal sealed class TYPICAL : NumValueRef
        {
            BarDataSeries mBars;
            NumValueRef mOffset;

            public TYPICAL(BarDataSeries series, NumValueRef offset)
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

                // For example, offset -1 at index 10 reads bar 9. A negative target, or one at or
                // past the bar count, gives null.
                var j = i.Value + index;
                if (j < 0 || j >= mBars.Count)
                    return null;

                var a = mBars[j];
                if (a != null)
                {
                    // For example, high 12, low 8 and close 10 give 30 / 3 = 10. A missing bar
                    // gives null.
                    return (a.High + a.Low + a.Close) / 3;
                }
                else
                    return null;
            }
            /// <summary>
            /// Returns the offset negated, so offset -2 gives 2; a null offset counts as zero.
            /// </summary>
            public override int GetAggregation()
            {
                var i = mOffset.GetIntValue(0);
                return (i.HasValue ? -1 * i.Value : 0);
            }
        }
    }
}
