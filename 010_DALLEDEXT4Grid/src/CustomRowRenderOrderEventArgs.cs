using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Event arguments for when you need to provide the order of rows to use for rendering them in the grid.
	/// </summary>
	public class CustomRowRenderOrderEventArgs : System.EventArgs
	{
		internal IDataRow[] Rows;
		
		/// <summary>
		/// The array is stored as given, not copied, so reordering it in place is what the grid
		/// sees afterwards.
		/// </summary>
		internal CustomRowRenderOrderEventArgs(IDataRow[] rows)
		{
			Rows = rows;
		}
	}
}
