/*
 * Shifts another numeric expression along the bar axis. The value at an index is the inner
 * expression's value at index plus the offset, with the offset itself evaluated at that index.
 */
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingFunction]
    internal sealed class OFFSET : NumValueRef
    {
        NumValueRef mVal, mOffset;
        public OFFSET(NumValueRef val, NumValueRef offset)
        {
            mVal = val;
            mOffset = offset;
        }
        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[] { mVal, mOffset };
            }
        }
        public override double? GetNumValue(int index)
        {
            int? offsetvalue = mOffset.GetIntValue(index);
            if (!offsetvalue.HasValue)
            {
                return null;
            }
            // Example: index 20 with offset -5 reads the inner value at 15. No bounds check is
            // done here; the inner node decides what an out-of-range index gives.
            int indexwithoffset = offsetvalue.Value + index;
            return mVal.GetNumValue(indexwithoffset);
        }
        public override int GetAggregation()
        {
            // Adds the negated offset, read at index 0, to the inner figure; a null offset counts
            // as 0.
            int negoffset = -1 * mOffset.GetIntValue(0).GetValueOrDefault();
            return mVal.GetAggregation() + negoffset;
        }
    }
}
