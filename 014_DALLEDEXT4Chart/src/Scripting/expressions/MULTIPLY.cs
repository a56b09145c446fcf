/*
 * Multiplies two numeric sub-expressions at each bar index, giving null when either side is
 * missing. The aggregation figure is the larger of the two operands' figures.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    internal sealed class MULTIPLY : NumValueRef
    {
        NumValueRef mRVal, mLVal;
        public MULTIPLY(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            // A non-numeric operand is logged with both type names, and both sides are replaced by
            // NumValue.Empty instead of keeping one valid side.
            if (mRVal == null || mLVal == null)
            {
                Tracing.ErrorTrace("MULTIPLY(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}", rval != null ? rval.GetType().Name : "<null>", lval != null ? lval.GetType().Name : "<null>");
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
            // Both factors must be present. For example, 2.5 and -4 give -10.
            if (r.HasValue && l.HasValue)
            {
                return r.Value * l.Value;
            }
            else
            {
                return null;
            }
        }
        public override int GetAggregation()
        {
            // Takes the larger operand figure, so the product's figure matches its deepest side.
            return Math.Max(mRVal.GetAggregation(), mLVal.GetAggregation());
        }
    }
}
