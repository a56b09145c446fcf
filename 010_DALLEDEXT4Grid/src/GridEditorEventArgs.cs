namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Provides a GridRow, GridColumn, and old and new value for events involving user or code driven edits of the data in the grid.
	/// </summary>
	public class GridEditorEventArgs
	{
		private T4Grid mGrid;
		private GridRow mGridRow;
		private GridColumn mGridColumn;
		private object mOldValue;
		private object mNewValue;
		
		/// <summary>
		/// Values are captured when the event is raised; the args do not track later edits.
		/// </summary>
		internal GridEditorEventArgs(T4Grid grid, GridRow row, GridColumn col, object oldvalue, object newvalue)
		{
			mGrid = grid;
			mGridRow = row;
			mGridColumn = col;
			mOldValue = oldvalue;
			mNewValue = newvalue;
		}
		
		/// <summary>
		/// The grid for which this edit event applies.
		/// </summary>
		public T4Grid Grid
		{
			get { return mGrid; }
		}
		
		/// <summary>
		/// The row being edited.
		/// </summary>
		public GridRow Row
		{
			get { return mGridRow; }
		}
		
		/// <summary>
		/// The column for the current edit.
		/// </summary>
		public GridColumn Column
		{
			get { return mGridColumn; }
		}
		
		/// <summary>
		/// The original value of the cell being edited.
		/// </summary>
		public object OldValue
		{
			get { return mOldValue; }
		}
		
		/// <summary>
		/// The new value in the cell being edited.
		/// </summary>
		public object NewValue
		{
			get { return mNewValue; }
		}
	}
}
