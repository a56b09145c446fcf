/*
 * Computes the mean absolute deviation of one numeric expression over a trailing window whose
 * length comes from a second expression. A first pass sums the window to get the average, and a
 * second pass sums absolute distances from that average. Both passes divide by the window length.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingFunction]
    internal sealed class MEANDEV : NumValueRef
    {
        NumValueRef mVal, mPeriods;
        public MEANDEV(NumValueRef fldref, NumValueRef periods)
        {
            mVal = fldref;
            mPeriods = periods;
        }
        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[] { mVal, mPeriods };
            }
        }
        public override double? GetNumValue(int index)
        {
            double avg = 0;
            // The window length is read at the current index, so it can differ from bar to bar.
            int? periodsvalue = mPeriods.GetIntValue(index);
            if (!periodsvalue.HasValue)
            {
                return null;
            }
            // The window covers index, index-1, ... index-periods+1. Example: periods 3 with
            // values 2,4,6 gives avg 4, deviations 2,0,2 and result 4/3.
            for (int k = 0; k < periodsvalue.Value; ++k)
            {
                double? val = mVal.GetNumValue(index - k);
                if (val.HasValue)
                {
                    avg += val.Value;
                }
                else
                {
                    // Any missing value in the window aborts with null. This is also what lets the
                    // second loop read .Value without checking.
                    return null;
                }
            }
            avg = avg / periodsvalue.Value;
            double meandev = 0;
            for (int k = 0; k < periodsvalue.Value; ++k)
            {
                 double? val = mVal.GetNumValue(index - k);
                 meandev += Math.Abs(val.Value - avg);
            }
            meandev = meandev / periodsvalue.Value;
            return meandev;
        }
        public override int GetAggregation()
        {
            // Periods is read at index 0 only. The figure is the child's plus that periods value,
            // or the child's alone when periods is null.
            int? periodsvalue = mPeriods.GetIntValue(0);
            return mVal.GetAggregation() + ((periodsvalue.HasValue) ? periodsvalue.Value : 0);
        }
    }
}
