/*
 * Combines two boolean script expressions with a logical OR at each bar index, as one node of the
 * scripting expression tree.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        internal sealed class OR : BoolValueRef
        {
            BoolValueRef mRVal;
            BoolValueRef mLVal;

            public OR(BoolValueRef rval, BoolValueRef lval)
            {
                mRVal = rval;
                mLVal = lval;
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
            /// Both operands are read at the same index, the constructor's first argument first. If
            /// either is null the result is null, so true OR null still gives null rather than
            /// true. For example, false and true give true.
            /// </summary>
            public override bool? GetBoolValue(int index)
            {
                var L = mRVal.GetBoolValue(index);
                var R = mLVal.GetBoolValue(index);

                if (L.HasValue && R.HasValue)
                {
                    return (L.Value || R.Value);
                }
                else
                    return null;
            }
        }
    }
}
