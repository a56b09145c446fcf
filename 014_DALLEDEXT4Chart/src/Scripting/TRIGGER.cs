/*
 * Turns a boolean or numeric script expression into a numeric 1 or 0 at each bar, so that a
 * condition can be used as a number.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class TRIGGER : NumValueRef
        {
            ValueRef mVal;

            public TRIGGER(ValueRef vref)
            {
                mVal = vref;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mVal
                     }
                    ;
                }
            }
            public override double? GetNumValue(int index)
            {
                // A boolean operand maps true to 1.0 and false to 0.0. A null boolean falls
                // through to the null return.
                var bval = mVal as BoolValueRef;
                if (bval != null)
                {
                    var b = bval.GetBoolValue(index);
                    if (b.HasValue)
                    {
                        return (b.Value ? 1.0 : 0.0);
                    }
                }
                else
                {
                    //also try to convert a numeric value into a boolean
                    var nval = mVal as NumValueRef;
                    // A numeric operand counts as true when it is not zero, so 0 gives 0.0 while
                    // 2.5 or -1 give 1.0. NaN is not equal to zero, so it also gives 1.0.
                    if (nval != null)
                    {
                        var n = nval.GetNumValue(index);
                        if (n.HasValue)
                        {
                            return (n.Value == 0 ? 0.0 : 1.0);
                        }
                    }
                }
                // Reached for null values and for an operand that is neither boolean nor numeric.
                return null;
            }
            public override int GetAggregation()
            {
                // Only a numeric operand reports its own aggregation. A boolean or any other
                // operand counts as zero.
                if (mVal is NumValueRef)
                {
                    return ((NumValueRef)mVal).GetAggregation();
                }
                else
                    return 0;
            }
        }
    }
}
