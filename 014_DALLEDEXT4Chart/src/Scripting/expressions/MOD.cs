/*
 * Returns the floating-point remainder of the first operand divided by the second at each index.
 * It returns null when either value is missing or the divisor is zero. Non-numeric operands are
 * logged, and both are replaced with NumValue.Empty.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingFunction]
    internal sealed class MOD : NumValueRef
    {
        NumValueRef mRVal, mLVal;
        public MOD(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            // If either cast fails, both operands are replaced, so the node never runs with only
            // one valid side.
            if (mRVal == null || mLVal == null)
            {
                Tracing.ErrorTrace("MOD(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}", rval != null ? rval.GetType().Name : "<null>", lval != null ? lval.GetType().Name : "<null>");
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }
        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[] { mRVal, mLVal };
            }
        }
        public override double? GetNumValue(int index)
        {
            double? r = mRVal.GetNumValue(index);
            double? l = mLVal.GetNumValue(index);
            // The zero check on the divisor keeps double % from producing NaN.
            if (r.HasValue && l.HasValue && l.Value != 0)
            {
                // C# % on doubles keeps the sign of the dividend. For example, 7.5 % 2 is 1.5 and
                // -7 % 3 is -1.
                return mRVal.GetNumValue(index) % mLVal.GetNumValue(index);
            }
            else
            {
                return null;
            }
        }
        public override int GetAggregation()
        {
            // The aggregation is the larger of the two operands' figures.
            return Math.Max(mRVal.GetAggregation(), mLVal.GetAggregation());
        }
    }
}
