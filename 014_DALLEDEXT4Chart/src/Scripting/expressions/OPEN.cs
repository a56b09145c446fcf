/*
 * Returns the opening price of the bar at index plus an offset from the given series. It returns
 * null when the offset is missing, the shifted index falls outside 0..Count-1, or the bar is null.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingField]
    internal sealed class OPEN : NumValueRef
    {
        ChartData.BarDataSeries mBars;
        NumValueRef mOffset;
        public OPEN(ChartData.BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[]{ mOffset};
            }
        }
        public override double? GetNumValue(int index)
        {
            int? offsetvalue = mOffset.GetIntValue(index);
            if (!offsetvalue.HasValue)
            {
                return null;
            }
            // Example: index 0 with offset -1 gives -1, which the bounds check rejects.
            int indexwithoffset = offsetvalue.Value + index;
            if(indexwithoffset < 0 || indexwithoffset >= mBars.Count)
            {
                return null;
            }
            else
            {
                ChartData.IBarDataPoint bp = mBars[indexwithoffset];
                return bp != null ? bp.Open : (double?)null;
            }
        }
        public override int GetAggregation()
        {
            int? offsetvalue = mOffset.GetIntValue(0);
            // The offset is read at index 0 only. The figure is the negated offset, so -2 gives 2,
            // and a null offset gives 0.
            return (offsetvalue!=null) ? -1 * offsetvalue.Value : 0;
        }
    }
}
