/*
 * Computes the sample standard deviation of a numeric expression over a trailing window of bars
 * ending at the current index. The squared deviations are divided by one less than the window
 * length.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class STDDEV : NumValueRef
        {
            NumValueRef mVal;
            NumValueRef mPeriods;

            public STDDEV(NumValueRef fldref, NumValueRef periods)
            {
                mVal = fldref;
                mPeriods = periods;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[]{
                        mVal
                        , mPeriods
                    }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                double ave = 0;
                // The window length is read per index. A null length, or any missing value inside
                // the window, makes the whole result null.
                var k = mPeriods.GetIntValue(index);
                if (!k.HasValue)
                    return null;

                for (int i = 0; i < k.Value; i++)
                {
                    var d = mVal.GetNumValue(index - i);
                    if (d.HasValue)
                        ave += d.Value;
                    else
                        return null;
                }
                ave /= k.Value;

                double v = 0.0;
                // The second pass reads the same values again; all of them were present in the
                // first pass, so d.Value is read directly. For example, 2, 4 and 6 give a mean of
                // 4, squared deviations summing to 8, then 8 / 2 = 4 and a result of 2.
                for (int i = 0; i < k.Value; ++i)
                {
                    var d = mVal.GetNumValue(index - i);
                    v += Math.Pow(d.Value - ave, 2);
                }
                v /= (k.Value - 1);
                return Math.Sqrt(v);
            }
            /// <summary>
            /// Adds the window length read at index 0 to the operand's aggregation, or adds zero
            /// when the length has no value.
            /// </summary>
            public override int GetAggregation()
            {
                var k = mPeriods.GetIntValue(0);
                return mVal.GetAggregation() + (k.HasValue ? k.Value : 0);
            }
        }
    }
}
