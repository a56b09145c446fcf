/*
 * Chooses, for each index, between two color branches based on a nullable boolean expression.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// INTERNAL Dot not use!
	/// </summary>
	internal sealed class	ColorConditional : ColorValueRef
	{
		private ValueRef		mExprRef;
		private ColorValueRef	mTrueRef;
		private ColorValueRef	mFalseRef;

		public ColorConditional (ValueRef expr, ColorValueRef tvref, ColorValueRef fvref)
		{
			mExprRef = expr;
			mTrueRef = tvref;
			mFalseRef = fvref;
		}

		public override ValueRef[] Children
		{
			// The children are listed as the condition first, then the true branch, then the false
			// branch.
			get { return new ValueRef[] { mExprRef, mTrueRef, mFalseRef }; }
		}

		public override Color? GetColorValue (int index)
		{
			// Only the chosen branch is evaluated, and a null condition yields null rather than
			// falling back to the false branch.
			bool? b = mExprRef.GetBoolValue (index);
			if (b.HasValue)
			{
				if (b.Value == false)
				{
					return mFalseRef.GetColorValue (index);
				}
				else
				{
					return mTrueRef.GetColorValue (index);
				}
			}
			else
			{
				return null;
			}
		}
	}
}
