/*
 * Keeps a running sum of its operand, in which null values and missing earlier sums count as zero.
 * Each sum is cached per index. Example: operand values 2, null, 5 give 2, 2, 7.
 */
using System;

using System.Collections.Generic;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
	[ScriptingFunction]
	internal sealed class ACCUM : NumValueRef
	{
		private NumValueRef mVal;
		/// <summary>
		/// Highest index computed so far; it is recomputed on the next call at or above it.
		/// </summary>
		private int mMALastIdx = 0;
		private List<double?> mMAPrevVals = new List<double?>();
		public ACCUM(NumValueRef val)
		{
			mVal = val;
			
		}

		public override ValueRef[] Children
		{
			get { return new ValueRef[] { mVal }; }
		}
		public override double? GetNumValue(int index)
		{
			// The cache is grown so that every index up to the requested one can be assigned.
			while (mMAPrevVals.Count - 1 < index)
			{
				mMAPrevVals.Add(null);
			}
			// Requests below the last computed index are answered from the cache without rereading
			// the operand.
			if (index >= mMALastIdx)
			{
				int start = Math.Min(mMALastIdx, index);
				for (int i = start; i <= index; i++)
				{
					double? val = mVal.GetNumValue(i);
					double? prev = i == 0 ? (double?)null : mMAPrevVals[i - 1] != null ? (double?)(mMAPrevVals[i - 1].Value) : null;
					double accum = 0;
					accum += (val != null ? val.Value : 0);
					accum += (prev != null ? prev.Value : 0);
					mMAPrevVals[i] = accum;
					mMALastIdx = i;
				}
			}
			if (index >= mMAPrevVals.Count || index < 0)
				return null;
			return mMAPrevVals[index];
		}
		public override int GetAggregation()
		{
			return mVal.GetAggregation();
		}
	}

}
