/*
 * Evaluates to the smallest of several numeric sub-expressions at a given bar index. If any input
 * is null at that index, the result is null. Its aggregation figure is the largest of its
 * children's figures, as in MAX.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingFunction]
    internal sealed class MIN : NumValueRef
    {
        NumValueRef[] mVals;
        /// <summary>
        /// params accepts any number of arguments. With none, GetNumValue returns null and
        /// GetAggregation returns 0.
        /// </summary>
        public MIN(params NumValueRef[] vals)
        {
            mVals = vals;
        }
        public override ValueRef[] Children
        {
            get
            {
                return mVals;
            }
        }
        public override double? GetNumValue(int index)
        {
            double? retval = null;
            // Example: inputs 5, 2, 8 make retval 5, then 2, then stay 2.
            foreach (NumValueRef val in mVals)
            {
                double? valval = val.GetNumValue(index);
                if (valval.HasValue)
                {
                    if (retval.HasValue)
                    {
                        retval = Math.Min(valval.Value, retval.Value);
                    }
                    else
                    {
                        retval = valval.Value;
                    }
                }
                else
                {
                    // One missing input makes the result null rather than being ignored.
                    return null;
                }
            }
            return retval;
        }
        public override int GetAggregation()
        {
            // The aggregation takes the largest child figure, not the smallest, and never goes
            // below 0.
            int mx = 0;
            for (int i = 0; i < mVals.Length; ++i)
            {
                mx = Math.Max(mVals[i].GetAggregation(), mx);
            }
            return mx;
        }
    }
}
