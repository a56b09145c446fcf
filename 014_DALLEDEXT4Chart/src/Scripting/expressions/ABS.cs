/*
 * Returns the absolute value of its operand at each index and passes null through; aggregation
 * comes from the operand.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
	[ScriptingFunction]
	internal sealed class ABS : NumValueRef
	{
		private NumValueRef mVal;

		public ABS(NumValueRef val)
		{
			mVal = val;
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[] { mVal }; }
		}
		public override double? GetNumValue(int index)
		{
			double? val = mVal.GetNumValue(index);
			if (val != null)
			{
				return Math.Abs(val.Value);
			}
			return null;
		}
		public override int GetAggregation()
		{
			return mVal.GetAggregation();
		}
	}
}
