using System;
using System.Collections;
using System.Collections.Generic;

namespace DALLEDEX.T4Grid
{
	
	/// <summary>
	/// Represents a collection of GridColumn objects.
	/// </summary>
	public class GridColumnCollection : IEnumerable<GridColumn>
	{
		private List<GridColumn> mColumns = new List<GridColumn>();
		private Dictionary<string, GridColumn> mColumnsByName = new Dictionary<string, GridColumn>();
		
		internal GridColumnCollection()
		{
		}

		/// <summary>
		/// The height of the column header.  You can adjust this number if you customize the appearance of your column headers.
		/// </summary>
		public int ColumnHeaderHeight { get; set; }

		/// <summary>
		/// Not used by any code in this collection.
		/// </summary>
		internal ColumnHeaderOptions ColumnHeaderOptions { get; set; }

		/// <summary>
		/// Returns the number of columns in the collection.
		/// </summary>
		public int Count
		{
			get { return mColumns.Count; }
		}
		
		/// <summary>
		/// Returns the GridColumn with the specified name.
		/// </summary>
		public GridColumn this[string colname]
		{
			// An unknown name gives null rather than an exception.
			get {
				GridColumn value;
				mColumnsByName.TryGetValue(colname, out value);
				return value;
			}
		}
		
		/// <summary>
		/// Returns the GridColumn positioned at the specified index.  For column 0, use the GridSelectorColumn property.
		/// </summary>
		public GridColumn this[int index]
		{
			// Out-of-range indexes give null.
			get {
				if (index >= 0 && index < mColumns.Count) {
					return mColumns[index];
				}
				return null;
			}
		}
		
		/// <summary>
		/// Returns true if the specified column name is included in this collection.
		/// </summary>
		/// <param name="colname">The name of the column to search for.</param>
		public bool Contains(string colname)
		{
			return mColumnsByName.ContainsKey(colname);
		}
		
		/// <summary>
		/// Returns true if the specified IGridColumnInfo is included in this collection.
		/// </summary>
		/// <param name="col">The column to search for.</param>
		public bool Contains(GridColumn col)
		{
			return mColumns.Contains(col);
		}
		
		/// <summary>
		/// Called by the GridColumn to update the visibility of a column without causing the column display orders to be reset for each column.
		/// </summary>
		internal void SetColumnVisible(GridColumn col, bool visible)
		{
			// An early return avoids a needless renumbering.
			if (col.Visible == visible) {
				return;
			}
			col.SetVisible(visible);
			ResetColumnDisplayIndexes();
		}
		
		internal void Add(GridColumn col)
		{
			mColumns.Add(col);
			// Names must be unique; a duplicate name throws here, after the list add has already
			// happened, leaving the two stores out of step.
			mColumnsByName.Add(col.Name, col);

            ResetColumnDisplayIndexes();
        }
		
		/// <summary>
		/// Removes the column from the collection
		/// </summary>
		internal void Remove(GridColumn col)
		{
			mColumns.Remove(col);
			mColumnsByName.Remove(col.Name);

            ResetColumnDisplayIndexes();
        }
		
		/// <summary>
		/// Clears the columns out of the collection.
		/// </summary>
		internal void Clear()
		{
			// DisplayIndex values on the removed columns are left as they were.
			mColumns.Clear();
			mColumnsByName.Clear();
		}
		
		/// <summary>
		/// Moves the column to the specified display index.  If the display index is invalid, ignores the request.
		/// </summary>
		internal void MoveColumn(GridColumn col, int newindex)
		{
			// Targets beyond the last visible index are ignored here, not clamped to the end.
			if (newindex < 0 || newindex > GetMaxDisplayIndex()) {
				return;
			}
			
			// Maps a visible position to a list slot, so hidden columns between positions keep
			// their list places.
			int arrayindex = GetArrayIndexFromDisplayIndex(newindex);
			
			if (arrayindex == -1) {
				return;
			}
			
			// Removing first shifts later items down one, so moving a column right lands it just
			// past the target column's old slot.
			mColumns.Remove(col);
			mColumns.Insert(arrayindex, col);
			ResetColumnDisplayIndexes();
		}
		
		private void ResetColumnDisplayIndexes()
		{
			// Visible columns are numbered 0, 1, 2 in list order and hidden ones get -1; for
			// example visible, hidden, visible gives 0, -1, 1.
			int index = 0;
			foreach (GridColumn col in mColumns) {
				if (col.Visible) {
					col.DisplayIndex = index++;
				} else {
					col.DisplayIndex = -1;
				}
			}
		}
		
		private int GetArrayIndexFromDisplayIndex(int dispindex)
		{
			if (dispindex < 0) {
				return -1;
			}
			
			for (int i = 0; i < mColumns.Count; i++) {
				if (mColumns[i].DisplayIndex == dispindex) {
					return i;
				}
			}
			
			return -1;
		}
		private int GetMaxDisplayIndex()
		{
			// Scans backwards for the last visible column, but the loop never checks slot 0.
			for (int i = mColumns.Count - 1; i > 0; i += -1) {
				if (mColumns[i].DisplayIndex >= 0) {
					return mColumns[i].DisplayIndex;
				}
			}
			return -1;
		}
		
		internal int TotalVisibleColumnWidth()
		{
			int intWidth = 0;

			// Hidden columns add nothing; for example visible widths of 150 and 80 around a hidden
			// one give 230.
			foreach (GridColumn col in mColumns)
			{
				if (col.Visible) {
					intWidth += col.Width;
				}
			}
			
			return intWidth;
		}
		
		#region IEnumerable Interface Members
		
		/// <summary>
		/// Support for For Each loops.
		/// </summary>
		public IEnumerator<GridColumn> GetEnumerator()
		{
			return mColumns.GetEnumerator();
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return mColumns.GetEnumerator();
		}

		#endregion
	}
}
