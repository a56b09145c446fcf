namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event arguments for a CustomSort.
	/// </summary>
	public class CustomSortEventArgs : System.EventArgs
	{
		private GridRow mRow1;
		private GridRow mRow2;
		private int mCompareResult;
		private bool mGroupCompare;
		
		/// <summary>
		/// This overload leaves GroupCompare false, so it is for ordinary row comparisons only.
		/// </summary>
		internal CustomSortEventArgs(GridRow row1, GridRow row2, int compresult)
		{
			mRow1 = row1;
			mRow2 = row2;
			mCompareResult = compresult;
		}
		
		/// <summary>
		/// compresult is the standard comparison's result; if a handler leaves it alone, the
		/// standard order stands.
		/// </summary>
		internal CustomSortEventArgs(GridRow row1, GridRow row2, int compresult, bool groupcompare)
		{
			mRow1 = row1;
			mRow2 = row2;
			mCompareResult = compresult;
			mGroupCompare = groupcompare;
		}
		
		/// <summary>
		/// First row to compare in the sort, as it currently exists in the row array.
		/// </summary>
		public GridRow Row1
		{
			get { return mRow1; }
		}
		
		/// <summary>
		/// Second row to compare in the sort, as it currently exists in the row array.
		/// </summary>
		public GridRow Row2
		{
			get { return mRow2; }
		}
		
		/// <summary>
		/// True if this sort is for grouping the data.
		/// </summary>
		public bool GroupCompare
		{
			get { return mGroupCompare; }
		}
		
		/// <summary>
		/// The current status of the standard comparison. Set this to 1 if Row1 should come after Row2, or -1 if Row1 should come before Row2. Leave unchanged to do standard sort.
		/// </summary>
		public int CompareResult
		{
			// Only the sign is meant to matter: negative puts Row1 first, positive puts Row2
			// first.
			get { return mCompareResult; }
			set { mCompareResult = value; }
		}
	}
}
