/*
 * Computes the percentage rate of change of a numeric expression over a number of periods by
 * comparing each bar's value with the value that many bars earlier. Any exception during
 * evaluation is traced and turned into a null result.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class ROC : NumValueRef
        {
            private NumValueRef mFieldRef;
            private NumValueRef mPeriodsRef = null;
            public ROC(NumValueRef fldref, NumValueRef perref)
            {
                this.mFieldRef = fldref;
                this.mPeriodsRef = perref;
            }
            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[]{
                        this.mFieldRef
                        , this.mPeriodsRef
                    }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                double? result = null;
                try
                {
                    if (mFieldRef == null || mPeriodsRef == null)
                        return null;

                    // The period count is read at the same index, so it may vary per bar. For
                    // example, 110 now and 100 five bars back, with periods 5, give 100 * (110 -
                    // 100) / 100 = 10.
                    int? periods = mPeriodsRef.GetIntValue(index);
                    if (periods.HasValue)
                    {
                        double? fr = mFieldRef.GetNumValue(index);
                        double? process = mFieldRef.GetNumValue(index - periods.Value);
                        if (fr.HasValue && process.HasValue)
                        {
                            // When the earlier value is zero, the double division gives infinity
                            // or NaN instead of throwing.
                            result = 100 * ((fr.Value - process.Value) / process.Value);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ROC.GetNumValue(), Computation failed. {0}", ex);
                }
                return result;
            }
            /// <summary>
            /// Adds the period count read at index 0 to the field's own aggregation, counting zero
            /// periods when that count has no value.
            /// </summary>
            public override int GetAggregation()
            {
                var i = mPeriodsRef.GetIntValue(0);
                return mFieldRef.GetAggregation() + (i.HasValue ? i.Value : 0);
            }
        }
    }
}
