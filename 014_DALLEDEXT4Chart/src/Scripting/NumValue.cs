/*
 * A fixed numeric script value with no children that returns the same nullable double for every
 * index. Empty wraps null, so it stands for a missing number.
 */
namespace DALLEDEX.T4Chart.Scripting
{
    internal sealed class NumValue : NumValueRef
    {
        public static readonly NumValue Empty;
        static NumValue()
        {
            Empty = new NumValue(null);
        }
        private double? mValue = null;

        public NumValue(double? val)
        {
            mValue = val;
        }

        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[0];
            }
        }

        public override double? GetNumValue(int index)
        {
            return mValue;
        }

        public override int GetAggregation()
        {
            return 0;
        }
    }
}
