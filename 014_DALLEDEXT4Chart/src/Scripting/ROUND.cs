/*
 * Rounds a numeric script expression to a whole number at each bar and passes null through
 * unchanged.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class ROUND : NumValueRef
        {
            NumValueRef mVal;

            public ROUND(NumValueRef val)
            {
                mVal = val;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mVal
                     }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                var a = mVal.GetNumValue(index);
                if (a.HasValue)
                {
                    // Midpoints round away from zero, so 2.5 becomes 3 and -2.5 becomes -3. The
                    // default banker's rounding would give 2 and -2.
                    return Math.Round(a.Value, 0, MidpointRounding.AwayFromZero);
                }
                else
                    return null;
            }
            /// <summary>
            /// Only the current index is read, so the operand's aggregation passes through as is.
            /// </summary>
            public override int GetAggregation()
            {
                return mVal.GetAggregation();
            }
        }
    }
}
