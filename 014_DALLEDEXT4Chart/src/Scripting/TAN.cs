/*
 * Takes the tangent of a numeric script expression at each bar, with the input in radians, and
 * passes null through unchanged.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class TAN : NumValueRef
        {
            NumValueRef mVal;

            public TAN(NumValueRef val)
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
            /// Near odd multiples of pi/2 the result becomes very large rather than null; only a
            /// missing operand gives null. For example, 0 gives 0.
            /// </summary>
            public override double? GetNumValue(int index)
            {
                var a = mVal.GetNumValue(index);
                if (a.HasValue)
                {
                    return Math.Tan(a.Value);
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
