using System.Drawing;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid
{
	
	/// <summary>
	/// A GridRow is the object that represents a rendered row in the grid.  The grid may contain GridRow objects that are preceded by a group row.  In this case, the grid will show a single group row, followed by 1 or more grid rows.
	/// </summary>
	public class GridRow
	{
		private T4Grid mGrid;
		private IDataRow mDataRow;
		
		internal GridRow(T4Grid grid, IDataRow row)
		{
			mGrid = grid;
			mDataRow = row;
		}

		/// <summary>
		/// Compares a GridRow and returns true if they represent the same row in the grid.  The GridRow class is not a singleton class; the grid creates a new GridRow object each time a row is added.
		/// </summary>
		/// <param name="obj">The GridRow to compare to this GridRow</param>
		public override bool Equals(object obj)
		{
			GridRow gridrow = (obj as GridRow);
			if (gridrow == null)
				return false;

			return mDataRow == gridrow.mDataRow;
		}

		/// <summary>
		/// Uses the underlying data row to get the hash code.
		/// </summary>
		public override int GetHashCode() => mDataRow.GetHashCode();

		/// <summary>
		/// Gets the underlying data behind this row.
		/// </summary>
		internal IDataRow DataRow
		{
			get { return mDataRow; }
		}

		/// <summary>
		/// Get the data object that contains all of the fields to be put in the grid.
		/// </summary>
		public IGridDataObject RowData
		{
			get { return mDataRow.RowData; }
		}

		/// <summary>
		/// How many rows starting at index 0 starts a new group at each row level.
		/// </summary>
		public int StartsGroup
		{
			get
			{
				return mDataRow.StartsGroup;
			}
		}

		/// <summary>
		/// Returns the number of fields in the row
		/// </summary>
		public int FieldCount
		{
			get { return mDataRow.RowData.FieldCount; }
		}
		
		/// <summary>
		/// Shortcut to quickly get access to DataObject.GetValue.
		/// </summary>
		/// <param name="dataindex">Index of the field in the row data.</param>
		public object this[int dataindex] => mDataRow[dataindex];

		/// <summary>
		/// Gets and sets the row height.  Resets this to 0 to have grid use the grid default height.
		/// </summary>
		public int Height
		{
			get { return mDataRow.Height; }
			// The grid applies the height, so it can relayout; 0 falls back to the grid default.
			set { mGrid.SetRowHeight(mDataRow, value); }
		}
		
		/// <summary>
		/// True if this row is selected.
		/// </summary>
		public bool IsSelected
		{
			get { return mGrid.IsRowSelected(this); }
		}

		/// <summary>
		/// True if this row is focused.
		/// </summary>
		public bool IsFocused
		{
			// Compares data rows, not wrappers, because each GridRow is a fresh object.
			get { return (mGrid.FocusedRow != null &&
							(mGrid.FocusedRow.DataRow == this.DataRow)); }
		}
		
		/// <summary>
		/// Shortcut to get access to the display value of a certain cell.
		/// </summary>
		/// <param name="colname">Name of the column to get the cell value for.</param>
		public string GetCellDisplayValue(string colname)
		{
			// An unknown column name gives an empty string, not an error.
			GridColumn col = mGrid.Columns[colname];
			if (col != null) {
				return mGrid.FormattedCellValue(mDataRow, col);
			} else {
				return string.Empty;
			}
		}
		
		/// <summary>
		/// Shortcut to get access to the formatted display value of a certain cell.
		/// </summary>
		/// <param name="column">The column whose cell value we want.</param>
		public string GetCellDisplayValue(GridColumn column)
		{
			return column != null ? mGrid.FormattedCellValue(mDataRow, column) : string.Empty;
		}

		/// <summary>
		/// Shortcut to get access to the display value of a certain cell.
		/// </summary>
		/// <param name="columndisplayindex">Index of the column to get the cell value for (not the column index in the grid.Columns collection).</param>
		[System.Obsolete("Don't use this. Use one of the  other overloads.", true)]
		public string GetCellDisplayValue(int columndisplayindex)
		{
			if (mGrid.Columns.Count > columndisplayindex) {
				GridColumn col = mGrid.Columns[columndisplayindex];
				if (col != null) {
					return mGrid.FormattedCellValue(mDataRow, col);
				}
			}
			return string.Empty;
		}

		/// <summary>
		/// Returns the Style that would be used to render a specific cell in the grid.  The Style is created according to the normal rendering priority; that specified in the DataRow.GetRowStyle, then GridRow style, then cell specific style.
		/// </summary>
		/// <param name="colname">The name of the column to get the style for.</param>
		public Style GetCellDisplayStyle(string colname)
		{
			// An unknown name passes a null column on to the grid.
			GridColumn gridColumn = mGrid.Columns[colname];
			return mGrid.GetCellRenderingStyle(mDataRow, gridColumn);
		}

		/// <summary>
		/// Returns the Style that would be used to render a specific cell in the grid.  The Style is created according to the normal rendering priority; that specified in the DataRow.GetRowStyle, then GridRow style, then cell specific style.
		/// </summary>
		/// <param name="column">The column to get the style for.</param>
		public Style GetCellDisplayStyle(GridColumn column) => mGrid.GetCellRenderingStyle(mDataRow, column);

		///<summary>
		///Adjusts the Height property of this row to the smallest size needed to fit all
		///of the data in the row. This is a slow operation.
		///</summary>
		public void BestFitRowHeight()
		{
			// The cache disposes the Graphics when the using block ends.
			using (GraphicsCache cache = new GraphicsCache()) {
				Graphics g = mGrid.CreateGraphics();
				cache.Add(g);
				mGrid.BestFitRowHeight(mDataRow, g, cache);
			}
		}
	}
}
