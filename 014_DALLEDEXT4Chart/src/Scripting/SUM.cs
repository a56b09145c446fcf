/*
 * Computes a running sum of a numeric expression over a trailing window of periods and stores one
 * result per bar index. Sums are updated incrementally: each new sum is the previous sum plus the
 * entering value minus the value leaving the window. When no previous sum exists, the window is
 * summed in full. A resume index marks where computation continues on the next call, and older
 * indexes are served from the stored list.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class SUM : NumValueRef
        {
            ScriptContext mScriptContext;
            NumValueRef mFieldRef;
            NumValueRef mPeriods;

            /// <summary>
            /// Index from which the next computation resumes. It is clamped into the range of
            /// existing bars after every call.
            /// </summary>
            private int mMALastIdx = 0;
            /// <summary>
            /// Stored window sum per bar index. An entry is null where it is not yet computed or
            /// where its window had a missing value.
            /// </summary>
            private List<double?> mMAPrevVals = new List<double?>();

            public SUM(ScriptContext context, NumValueRef field, NumValueRef periods)
            {
                mScriptContext = context;
                mFieldRef = field;
                mPeriods = periods;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mFieldRef
                        , mPeriods
                    }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                if (mFieldRef == null)
                    return null;

                // Grows the list so every index up to the requested one has a slot.
                while (mMAPrevVals.Count - 1 < index)
                {
                    mMAPrevVals.Add(null); //just prefill with nulls
                }

                var k = mPeriods.GetIntValue(index);
                // Only an index at or after the resume point is computed. Earlier indexes return
                // what is already stored, even when that is still null.
                if (k.HasValue && (index >= mMALastIdx))
                {
                    //SUM(x,n)=SUM(x,n-1)+x-x[n]
                    int periods = k.Value;
                    try
                    {
                        //we need to recompute all since last time we run compute for this function including all inputs
                        var startIdx = Math.Min(mMALastIdx, index);
                        for (int i = startIdx; i <= index; ++i)
                        {
                            var fr = mFieldRef.GetNumValue(i);
                            if (!fr.HasValue)
                            {
                                // A missing input leaves a null sum at this bar, which makes the
                                // next bar sum its window in full.
                                mMAPrevVals[i] = null;
                                mMALastIdx = i;
                                continue;
                            }

                            double fr_va = fr.Value;
                            double? pv = (i > 0 ? mMAPrevVals[i - 1] : null); // prev sum
                            if (pv.HasValue)
                            {
                                // For example, with periods 3, values 10, 11, 12 give a previous
                                // sum of 33. A new value of 13 drops the value three bars back,
                                // 10, giving 33 + 13 - 10 = 36.
                                var xv = (mFieldRef.GetNumValue(i - periods));// value leaving the window
                                double pv_va = pv.Value;
                                // If the leaving value is null, reading .Value throws. The catch
                                // below traces it, the loop stops, and the later bars keep
                                // whatever was stored for them.
                                double xv_va = xv.Value;

                                var f = (double)(pv_va + ((fr_va) - xv_va));
                                mMAPrevVals[i] = f;
                                mMALastIdx = i;
                            }
                            else
                            {
                                // Sums the full window ending at i, or stores null if any value in
                                // it is missing. This result seeds the incremental path for the
                                // following bars.
                                double? c = 0.0;
                                for (int n = 0; n < periods; ++n)
                                {
                                    var fr_inner = mFieldRef.GetNumValue(i - n);
                                    if (fr_inner.HasValue)
                                    {
                                        c += fr_inner;
                                    }
                                    else
                                    {
                                        c = null;
                                        break;
                                    }
                                }
                                mMAPrevVals[i] = c;
                                mMALastIdx = i;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("SUM.GetValue(), Computation failed. {0}", ex);
                    }

                }

                // Clamps the resume point so it is never below zero and never past the last bar.
                mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));

                if (index >= mMAPrevVals.Count || index < 0)
                    return null;
                else
                    return mMAPrevVals[index];
            }
            /// <summary>
            /// Adds the period count read at index 0 to the field's aggregation, or zero when the
            /// count has no value.
            /// </summary>
            public override int GetAggregation()
            {
                var i = mPeriods.GetIntValue(0);
                return mFieldRef.GetAggregation() + (i.HasValue ? i.Value : 0);
            }
        }
    }
}
