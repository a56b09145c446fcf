/*
 * Raises one numeric script expression to the power of another at each bar index, and gives null
 * when either operand has no value.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class POW : NumValueRef
        {
            NumValueRef mVal;
            NumValueRef mPow;

            public POW(NumValueRef val, NumValueRef pow)
            {
                mVal = val;
                mPow = pow;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mVal
                        , mPow
                     }
                    ;
                }
            }
            /// <summary>
            /// Math.Pow does the work, so 2 and 3 give 8. A negative base with a fractional power
            /// gives NaN rather than null, since only a missing operand maps to null.
            /// </summary>
            public override double? GetNumValue(int index)
            {
                var a = mVal.GetNumValue(index);
                var p = mPow.GetNumValue(index);

                if (a.HasValue && p.HasValue)
                {
                    return Math.Pow(a.Value, p.Value);
                }
                else
                    return null;
            }
            /// <summary>
            /// Both operands are read at the same index, so this reports the larger of their two
            /// aggregation values.
            /// </summary>
            public override int GetAggregation()
            {
                return Math.Max(mVal.GetAggregation(), mPow.GetAggregation());
            }
        }
    }
}
