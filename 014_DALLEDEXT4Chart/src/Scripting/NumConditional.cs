/*
 * Evaluates a ternary expression per data index, where the boolean condition selects the true or
 * false numeric branch. A missing condition, or a null condition result, yields null.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// Conditional, implements the ternary operator '?:' where NumExpression and 
	/// conditional returns the num value.
	/// </summary>
	internal sealed class NumConditional : NumValueRef
	{
		private BoolValueRef mExprRef = null;
		private NumValueRef mTrueRef = null;
		private NumValueRef mFalseRef = null;

		public NumConditional(BoolValueRef logicalexpr, NumValueRef tvref, NumValueRef fvref)
		{
			this.mExprRef = logicalexpr;
			this.mTrueRef = tvref;
			this.mFalseRef = fvref;
		}

		public override ValueRef[] Children
		{
			get
			{
				return new ValueRef[] { this.mExprRef, this.mTrueRef, this.mFalseRef };
			}
		}

		public override double? GetNumValue(int index)
		{
			if (this.mExprRef == null) return null;
			bool? iff = this.mExprRef.GetBoolValue(index);
			if (iff != null)
			{
				// Only an explicit false selects the false branch. Just the chosen branch is
				// evaluated for that index.
				if (iff == false)
				{
					return this.mFalseRef.GetNumValue(index);
				}
				return this.mTrueRef.GetNumValue(index);
			}
			return null;
		}

		/// <summary>
		/// The result is the larger aggregation of the two branches; the condition's aggregation is
		/// not considered.
		/// </summary>
		public override int GetAggregation()
		{
			return Math.Max(this.mTrueRef.GetAggregation(), this.mFalseRef.GetAggregation());
		}
	}
}
