/*
 * Computes the population standard deviation of a numeric expression over a trailing window ending
 * at the current index. The squared deviations are divided by the full window length rather than
 * one less.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class STDDEVP : NumValueRef
        {
            NumValueRef mFieldRef;
            NumValueRef mPeriods;

            public STDDEVP(NumValueRef fldref, NumValueRef periods)
            {
                mFieldRef = fldref;
                mPeriods = periods;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[]{
                        mFieldRef
                        , mPeriods
                    }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                double ave = 0;
                // A null window length gives null. A missing value anywhere in the window stops
                // the first pass and also gives null.
                int? k = mPeriods.GetIntValue(index);
                if (!k.HasValue)
                    return null;

                for (int i = 0; i < k.Value; i++)
                {
                    var d = mFieldRef.GetNumValue(index - i);
                    if (d.HasValue)
                        ave += d.Value;
                    else
                        return null;
                }
                ave /= k.Value;

                double v = 0.0;
                for (int i = 0; i < k.Value; ++i)
                {
                    // Every value was present in the first pass, so the cast reads it directly.
                    // For example, 2, 4 and 6 give a mean of 4, squared deviations summing to 8,
                    // then 8 / 3 and a result of about 1.633.
                    double dval = (double)mFieldRef.GetNumValue(index - i);
                    v += Math.Pow(dval - ave, 2);
                }
                v /= (k.Value);
                return Math.Sqrt(v);
            }
            /// <summary>
            /// Adds the window length read at index 0 to the field's aggregation, or zero when the
            /// length has no value.
            /// </summary>
            public override int GetAggregation()
            {
                var k = mPeriods.GetIntValue(0);
                return mFieldRef.GetAggregation() + (k.HasValue ? k.Value : 0);
            }
        }
    }
}
