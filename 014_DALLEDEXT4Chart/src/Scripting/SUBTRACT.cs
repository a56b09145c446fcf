/*
 * Subtracts one numeric script expression from another at each bar, and reports any non-numeric
 * operands when the node is built.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        internal sealed class SUBTRACT : NumValueRef
        {
            NumValueRef mRVal;
            NumValueRef mLVal;

            /// <summary>
            /// Any value refs are accepted, but both must be numeric. If either is not, the error
            /// is traced with both type names, or "&lt;null&gt;" for a missing operand, and both
            /// operands are replaced by NumValue.Empty.
            /// </summary>
            public SUBTRACT(ValueRef rval, ValueRef lval)
            {
                mRVal = rval as NumValueRef;
                mLVal = lval as NumValueRef;

                if ( mRVal == null || mLVal == null)
                {
                    Tracing.ErrorTrace("SUBTRACT(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}"
                        , rval != null ? rval.GetType().Name : "<null>"
                        , lval != null ? lval.GetType().Name : "<null>");
                    mRVal = NumValue.Empty;
                    mLVal = NumValue.Empty;
                }
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[]{
                        mRVal
                        , mLVal
                    }
                    ;
                }
            }
            /// <summary>
            /// The constructor's first argument is the minuend, so SUBTRACT(a, b) gives a - b; for
            /// example, 7 and 3 give 4. A null on either side gives null.
            /// </summary>
            public override double? GetNumValue(int index)
            {
                var L = mRVal.GetNumValue(index);
                var R = mLVal.GetNumValue(index);

                if ( L.HasValue && R.HasValue)
                {
                    return (L.Value - R.Value);
                }
                else
                    return null;
            }
            /// <summary>
            /// Both operands are read at the same index, so the larger of their aggregations is
            /// reported.
            /// </summary>
            public override int GetAggregation()
            {
                return Math.Max(mRVal.GetAggregation(), mLVal.GetAggregation());
            }
        }
    }
}
