/*
 * Reads any script expression at a bar shifted by an offset and returns the value untyped, so the
 * same node serves numeric, boolean and other expressions.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        [ScriptingFunction]
        internal sealed class SHIFT : ValueRef
        {
            ValueRef mVal;
            NumValueRef mOffset;

            public SHIFT(ValueRef val, NumValueRef offset)
            {
                mVal = val;
                mOffset = offset;
            }

            public override ValueRef[] Children
            {
                get
                {
                    return new ValueRef[] {
                        mVal
                        , mOffset
                    }
                    ;
                }
            }

            public override System.Type Type { get { return typeof(object); } }

            /// <summary>
            /// For example, index 5 with offset -2 reads index 3. The shifted index is not
            /// range-checked here and is handed straight to the wrapped expression, which decides
            /// what an out-of-range index returns.
            /// </summary>
            public override object GetValue(int index)
            {
                var k = mOffset.GetIntValue(index);
                if (!k.HasValue)
                    return null;

                var j = k.Value + index;
                return mVal.GetValue(j);
            }
        }
    }
}
