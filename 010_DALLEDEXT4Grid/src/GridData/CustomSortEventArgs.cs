using System.CodeDom.Compiler;
using System.Configuration.Assemblies;

using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.GridData
{
	/// <summary>
	/// Event args for the <see>DALLEDEX.T4Grid.T4Grid.Compare</see> event.
	/// </summary>
	internal class CustomSortEventArgs
	{
		private readonly object mItem1;
		private readonly object mItem2;
		private int mCompareResult;

		/// <summary>
		/// compresult is the default result, which handlers may replace through CompareResult.
		/// </summary>
		internal CustomSortEventArgs(object item1, object item2, int compresult)
		{
			mItem1 = item1;
			mItem2 = item2;
			mCompareResult = compresult;
		}

		/// <summary>
		/// Gets the first value to compare.
		/// </summary>
		public object Item1 => mItem1;

		/// <summary>
		/// Gets the second value to compare.
		/// </summary>
		public object Item2 => mItem2;

#pragma warning disable
		/// <summary>
		/// Gets or sets the comparison result. Value must be <i>-1</i> if <b>Item1</b> is less than <b>Item2</b>.<br></br>
		/// Value must be <i>0</i> if <b>Item1</b> is equal to <b>Item2</b>.<br></br>
		/// Value must be <i>1</i> if <b>Item1</b> is greater than <b>Item2</b>.
		/// </summary>
		public int CompareResult
		{
			// The result is read back after handlers run, so the last handler to set it decides
			// the order.
			get { return mCompareResult; }
			set { mCompareResult = value; }
		}
#pragma warning restore
	}
}
