/*
 * Takes the square root of a numeric script expression at each bar and passes null through
 * unchanged.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class SQRT : NumValueRef
        {
            NumValueRef mVal;

            public SQRT(NumValueRef val)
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
            /// <summary>
            /// Math.Sqrt returns NaN for a negative input, so -4 gives NaN rather than null; only a
            /// missing operand gives null. For example, 9 gives 3.
            /// </summary>
            public override double? GetNumValue(int index)
            {
                var a = mVal.GetNumValue(index);
                if (a.HasValue)
                {
                    return Math.Sqrt(a.Value);
                }
                else
                    return null;
            }
            /// <summary>
            /// Only the current index is read, so the operand's aggregation is returned as is.
            /// </summary>
            public override int GetAggregation()
            {
                return mVal.GetAggregation();
            }
        }
    }
}
