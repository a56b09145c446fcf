/*
 * Takes the sine of a numeric script expression at each bar, with the input in radians as Math.Sin
 * expects, and passes null through unchanged.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class SIN : NumValueRef
        {
            NumValueRef mVal;

            public SIN(NumValueRef val)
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
            /// An infinite input gives NaN instead of null, because only a missing operand maps to
            /// null.
            /// </summary>
            public override double? GetNumValue(int index)
            {
                var a = mVal.GetNumValue(index);
                if (a.HasValue)
                {
                    return Math.Sin(a.Value);
                }
                else
                    return null;
            }
            /// <summary>
            /// Only the current index is read, so the operand's aggregation passes through
            /// unchanged.
            /// </summary>
            public override int GetAggregation()
            {
                return mVal.GetAggregation();
            }
        }
    }
}
