/*
 * Compares two numeric sub-expressions at each bar index and returns true when they differ, false
 * when they are equal, and null when either is missing. If the operands were not numeric, both are
 * NumValue.Empty and the result is false without evaluating anything.
 */
namespace DALLEDEX.T4Chart.Scripting.expressions
{
    internal sealed class NOTEQ : BoolValueRef
    {
        NumValueRef mRVal, mLVal;
        public NOTEQ(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            if (mRVal == null || mLVal == null)
            {
                Tracing.ErrorTrace("NOTEQ(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}", rval != null ? rval.GetType().Name : "<null>", lval != null ? lval.GetType().Name : "<null>");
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
        public override bool? GetBoolValue(int index)
        {
            // This reference check catches the substitution done in the constructor and answers
            // false directly.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
            {
                return false;
            }

            double? rv = mRVal.GetNumValue(index);
            double? lv = mLVal.GetNumValue(index);
            if (rv.HasValue && lv.HasValue)
            {
                // This is exact double equality, so 0.1+0.2 and 0.3 count as different.
                return (rv.Value == lv.Value) ? false : true; 
            }
            else
            {
                return null;
            }
        }
    } 
}
