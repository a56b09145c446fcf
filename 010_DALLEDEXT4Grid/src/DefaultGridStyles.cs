namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Contains named Styles used by the grid.
	/// </summary>
	public class DefaultGridStyles
	{
		/// <summary>
		/// Every property asks the grid by name on each read, so results reflect the grid's current
		/// styles rather than a cached copy.
		/// </summary>
		private IStyleableGrid mGrid;
		
		internal interface IStyleableGrid
		{
			/// <summary>
			/// Style names passed in are fixed strings; the grid must know each of them, including
			/// "GroupRow" for the group header.
			/// </summary>
			Style GetStyle(string styleName);
		}
		
		internal DefaultGridStyles(IStyleableGrid grid)
		{
			mGrid = grid;
		}
		
		/// <summary>
		/// The default Style that contains base styling for the grid.
		/// </summary>
		public Style Grid
		{
			get { return mGrid.GetStyle("Grid"); }
		}
		
		/// <summary>
		/// Styling information used for normal, unfocused, unselected rows.
		/// </summary>
		public Style Row
		{
			get { return mGrid.GetStyle("Row"); }
		}
		
		/// <summary>
		/// Styling information used for the column headers.
		/// </summary>
		public Style ColumnHeader
		{
			get { return mGrid.GetStyle("ColumnHeader"); }
		}
		
		/// <summary>
		/// Styling information used for the row header column.
		/// </summary>
		public Style RowHeader
		{
			get { return mGrid.GetStyle("RowHeader"); }
		}
		
		/// <summary>
		/// Styling information for selected rows.
		/// </summary>
		public Style SelectedRow
		{
			get { return mGrid.GetStyle("SelectedRow"); }
		}
		
		/// <summary>
		/// Styling information for the Group header rows.
		/// </summary>
		public Style GroupHeader
		{
			// The lookup key is "GroupRow", not "GroupHeader"; renaming either side breaks this
			// property.
			get { return mGrid.GetStyle("GroupRow"); }
		}
		
		/// <summary>
		/// Styling information for focused rows.
		/// </summary>
		public Style Focused
		{
			get { return mGrid.GetStyle("Focused"); }
		}
		
		/// <summary>
		/// Styling information for editor buttons contained in header rows.  This style is not used for drawing row editor buttons.
		/// </summary>
		public Style EditorButton
		{
			get { return mGrid.GetStyle("EditorButton"); }
		}
	}
}
