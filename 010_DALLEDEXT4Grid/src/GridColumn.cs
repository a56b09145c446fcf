using System;
using System.Drawing;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid
{

	/// <summary>
	/// Represents a column in a T4Grid.  A GridColumn is not tied to a specific grid, and a grid column can be added to multiple grids at the same time.
	/// </summary>
	public class GridColumn
	{
		
		/// <summary>
		/// A new GUID string per instance, so ColumnID stays unique even when two columns share a
		/// Name.
		/// </summary>
		private string mColumnID = Guid.NewGuid().ToString();
		private string mCaption = string.Empty;
		/// <summary>
		/// -1 means not yet mapped to a data field.
		/// </summary>
		private int mDataIndex = -1;
		/// <summary>
		/// -1 means hidden; ResetColumnDisplayIndexes in the collection keeps this true.
		/// </summary>
		private int mDisplayIndex = -1;
		private ColumnFixedLocation mFixedLocation;
		private string mFormatString = string.Empty;
		private FormatType mFormatType;
		private Style mHeaderStyle;
		private string mName = string.Empty;
		private SortDirection mSortDir;
		private Style mStyle;
		private bool mIsGrouped;
		private string mValueTemplate = string.Empty;
		private bool mVisible = true;
		/// <summary>
		/// The starting width of 150 is above the minimum of 3; only the named constructor uses it
		/// unclamped.
		/// </summary>
		private int mWidth = 150;
		private int mMergeLevel = -1;
		private float mStretch;
		private int mMinWidth = 3;
		private int mMaxWidth = int.MaxValue;
		private bool mSortOnDisplayValue;
		private bool mCanEdit = true;
		private bool mUserSortable = true;
		private object mTag;
		private T4Grid mGrid;
		
		/// <summary>
		/// Creates a new GridColumn.
		/// </summary>
		/// <param name="grid">The grid to add the column as.</param>
		/// <param name="name">The short name of the column.</param>
		public GridColumn(T4Grid grid, string name)
		{
			mGrid = grid;
			mName = name;
			mHeaderStyle = new Style(string.Empty);
		}
		
		/// <summary>
		/// Initializes a new T4Grid column with the specified properties.
		/// </summary>
		/// <param name="name">Short name of the column.</param>
		/// <param name="caption">Caption that will be shown to the user.</param>
		/// <param name="dataindex">Index of this column in the DataFields.</param>
		/// <param name="formattype">Determines how we will figure out what the value is.</param>
		/// <param name="formatstring">Provides a way of formatting the value.</param>
		/// <param name="visible">Determines if this column will be visible.</param>
		/// <param name="width">Width of the column that will be used by the grid.</param>
		public GridColumn(string name, string caption, int dataindex, FormatType formattype, string formatstring, bool visible, int width)
		{
			// Without an owner, setters store values locally until SetOwner is called.
			mGrid = null;
			mName = name;
			mCaption = caption;
			mDataIndex = dataindex;
			mFormatType = formattype;
			mFormatString = formatstring;
			mVisible = visible;
			// Clamped only to the minimum here; a width over MaxWidth is not reduced at this
			// point.
			mWidth = Math.Max(mMinWidth, width);
			mHeaderStyle = new Style(string.Empty);
		}
		
		/// <summary>
		/// Used when passing a GridColumn to ColumnChooser or other dialog.
		/// </summary>
		public object Tag
		{
			get { return mTag; }
			set { mTag = value; }
		}
		
		/// <summary>
		/// Gets the ColumnID, which is a unique id generated for each GridColumn. This can be used to reference
		/// a column when restoring the layout.
		/// </summary>
		public string ColumnID
		{
			get { return mColumnID; }
		}
		
		/// <summary>
		/// Caption that will be shown in the header of the column.
		/// </summary>
		public string Caption
		{
			get { return mCaption; }
			set
			{
				mCaption = value;
				OnPropertyChanged();
			}
		}
		
		/// <summary>
		/// If editing is enabled on the grid, determines if the cells in this column can be edited.
		/// </summary>
		public bool Editable
		{
			get { return mCanEdit; }
			set { mCanEdit = value; }
		}
		
		/// <summary>
		/// Determines if the user can sort the column by clicking on it.
		/// </summary>
		public bool UserSortable
		{
			get { return mUserSortable; }
			set { mUserSortable = value; }
		}
		
		/// <summary>
		/// Allows you to set a custom editor for this column.
		/// </summary>
		public IGridEditor ColumnEditor
		{
			// Editors are kept by the grid per column, so an unowned column has none and setting
			// one is dropped.
			get
			{
				if (mGrid == null) {
					return null;
				}
				return mGrid.GetEditor(this);
			}
			set{
				if (mGrid != null)
				{
					mGrid.AddEditor(this, value);
				}
			}
		}
		
		/// <summary>
		/// Maps to the index in the DataFields for the data values in this column.
		/// </summary>
		public int DataIndex
		{
			get { return mDataIndex; }
			set
			{
				mDataIndex = value;
				OnPropertyChanged();
			}
		}

		/// <summary>
		/// Index as it currently exists in the GridColumns collection.  If this column is currently visible, this index will correspond to the column's position in the grid, where 0 is the first column to the right of the row header column.
		/// </summary>
		public int DisplayIndex
		{
			get { return mDisplayIndex; }
			// Set by the column collection when it renumbers; assigning here does not move the
			// column.
			set { mDisplayIndex = value; }
		}
		
		/// <summary>
		/// Determines if this column will be anchored on the left or right side of the grid.  Anchored columns are not scrolled away like other columns.
		/// </summary>
		public ColumnFixedLocation FixedLocation
		{
			get { return mFixedLocation; }
			set{
				mFixedLocation = value;
				// Freezing is applied at once when owned; an unowned column keeps the value for
				// later.
				if (mGrid != null)
					mGrid.FreezeColumn(this, mFixedLocation);
			}
		}
		
		/// <summary>
		/// Optional format string for the value in the cell.  This format string is compatible with the Value.ToString(format) method.
		/// </summary>
		public string FormatString
		{
			get { return mFormatString; }
			set
			{
				mFormatString = value;
				OnPropertyChanged();
			}
		}
		
		/// <summary>
		/// Determines how to locate the value of the cell represented by this object, either using the Value object returned from DataObject.GetValue, or the result of IDataObject.ToString.
		/// </summary>
		public FormatType FormatType
		{
			get { return mFormatType; }
			set
			{
				mFormatType = value;
				OnPropertyChanged();
			}
		}
		
		/// <summary>
		/// Gets the T4Grid that owns this column, if any.
		/// </summary>
		public T4Grid Grid
		{
			get { return mGrid; }
		}
		
		/// <summary>
		/// Style information used to render the header.
		/// </summary>
		public Style HeaderStyle
		{
			get { return mHeaderStyle; }
		}
		
		/// <summary>
		/// Short name of the column, no spaces, that consumers use to get values out of the grid.
		/// </summary>
		public string Name
		{
			get { return mName; }
		}

		/// <summary>
		/// When set, sorts the grid by this column.  Get returns the current sort direction if this column is sorted.
		/// </summary>
		public SortDirection SortDirection
		{
			get { return mSortDir; }
			// When owned, the grid sorts and records the direction itself; mSortDir is only
			// written directly when unowned.
			set{
				if (mGrid != null)
					mGrid.SortColumn(this, value, false);
				else
					mSortDir = value;
			}
		}
		
		/// <summary>
		/// Sets the sort direction without resorting the grid.
		/// </summary>
		internal void SetSortDirection(SortDirection val) {
			mSortDir = val;
		}
		
		/// <summary>
		/// The only purpose of this setter is to allow the assignment of grouping without causing the grid 
		/// to resort and regroup for each column.
		/// 
		/// When IsGrouped is set and there is a parent grid, we want to have this column our group column.
		/// </summary>
		public bool IsGrouped
		{
			get { return mIsGrouped; }
			// When owned, the grid decides grouping and updates mIsGrouped through SetIsGrouped.
			set{
				if (mGrid != null) {
					if (value) {
						mGrid.GroupColumn(this);
					} else {
						mGrid.UnGroupColum(this);
					}
				} else {
					mIsGrouped = value;
				}
			}
		}
		
		/// <summary>
		/// Sets the mIsGrouped flag without causing the grid to regroup and resort.
		/// </summary>
		internal void SetIsGrouped(bool val) {
			mIsGrouped = val;
		}
		
		/// <summary>
		/// When this column is grouped, determines at which level (starting at 1 for the first group, and going upower) this column is merged.  When set to the default value of -1, the column is not merged, and when set to 0, it is merged to all levels.  For example, if a grid is grouped by ClientName, CaseNumber, and Status, setting this column to 0 will merge the column at each level; setting it to 2 will merge the column size the CaseNumber and Status groups; setting the column to 3 will merge it at just the Status group.
		/// </summary>
		public int MergeLevel
		{
			get { return mMergeLevel; }
			set { mMergeLevel = value; }
		}
		
		/// <summary>
		/// Determines if the grid's sorting behavior will use the underlying value, or the value returned by ToString().
		/// </summary>
		public bool SortOnDisplayValue
		{
			get { return mSortOnDisplayValue; }
			set { mSortOnDisplayValue = value; }
		}
		
		/// <summary>
		/// Lets you specify a specialized style for rendering these cells.
		/// </summary>
		public Style Style
		{
			get
			{
				// Created lazily on first read and then reused, so callers may change the returned
				// Style in place.
				if (mStyle == null) {
					mStyle = new Style(string.Empty);
				}
				return mStyle;
			}
		}
		
		/// <summary>
		/// The width of this column as it is current rendered by the grid.  Set this to adjust the width, must be greater than 0 and less than the MaxWidth.
		/// </summary>
		public int Width
		{
			get { return mWidth; }
			// Only the minimum is applied here; the maximum is not, and the grid decides the final
			// width when owned.
			set{
				if (mGrid != null)
					mGrid.SetColumnWidth(this, Math.Max(mMinWidth, value));
				else
					mWidth = Math.Max(mMinWidth, value);
			}
		}
		
		/// <summary>
		/// Sets the stored width of the column directly.
		/// </summary>
		/// <param name="value">The new width.</param>
		internal void SetColumnWidth(int value)
		{
			mWidth = value;
		}
		
		/// <summary>
		/// Used by the layout engine to set the actual width of the column.
		/// </summary>
		/// <param name="width">The width that the grid layout wants.</param>
		internal void SetLayoutWidth(int width)
		{
			width = Math.Max(mMinWidth, width);
			width = Math.Min(mMaxWidth, width);
			mWidth = width;
		}
		
		/// <summary>
		/// Determines the minimum width of this column.  When user is dragging column dividers to adjust the width of the column, the mouse will stop moving the column at this width.
		/// </summary>
		public int MinWidth
		{
			get { return mMinWidth; }
			set
			{
				mMinWidth = value;
				// Raising the minimum above the current width widens the column through Width, and
				// so through the grid when owned.
				if (mWidth < mMinWidth) {
					Width = mMinWidth;
				}
			}
		}
		
		/// <summary>
		/// Determines the maximum width of this column.  When the user is dragging column dividers to adjust the width of the column, the mouse will stop moving the column at this width.
		/// </summary>
		public int MaxWidth
		{
			get { return mMaxWidth; }
			set{
				mMaxWidth = value;
				// Goes through Width, which clamps only to MinWidth, so a MaxWidth below MinWidth
				// leaves the width at MinWidth.
				if (mWidth > mMaxWidth) {
					Width = mMaxWidth;
				}
			}
		}
		
		/// <summary>
		/// Determines if this column restrains it's width when the grid is larger than the total width of the columns.  Expanding columns will expand to fill the expanded width, shrinking columns will continue to shrink to their MinWidth.
		/// </summary>
		public float Stretch
		{
			get { return mStretch; }
			set
			{
				mStretch = value;
				OnPropertyChanged();
			}
		}
		
		/// <summary>
		/// Allows you to specify a value that should be used instead of the Values returned by the IDataRow, but that should still be used for sorting, if enabled.
		/// </summary>
		public string ValueTemplate
		{
			get { return mValueTemplate; }
			set { mValueTemplate = value; }
		}
		
		/// <summary>
		/// True if this column is visible.
		/// </summary>
		public bool Visible
		{
			get { return mVisible; }
			set{
				if (mGrid != null)
					mGrid.SetColumnVisible(this, value);
				else
					mVisible = value;
			}
		}
		
		/// <summary>
		/// Used by the GridColumnCollection to set this column to visible without causing displayindexes to be reset for each column.
		/// </summary>
		public void SetVisible(bool visible)
		{
			mVisible = visible;
		}
		
		/// <summary>
		/// Adjusts the width of this column to just enough to fit all of the column values.  This can be a slow operation when the grid contains large amounts of data.
		/// </summary>
		public void BestFitWidth()
		{
			if (mGrid != null) {
				// The cache disposes the Graphics made by CreateGraphics when the using block
				// ends.
				using (GraphicsCache cache = new GraphicsCache()) {
					Graphics g = mGrid.CreateGraphics();
					cache.Add(g);
					mGrid.BestFitColumn(this, true, g, cache);
				}
			}
		}
		
		/// <summary>
		/// Moves this column in the grid to the specified display index.  If the column is moved beyond the maximum possible display index, it will be placed at the end of the column list.  If the column is moved to a negative display index, it will be made invisible.
		/// </summary>
		/// <param name="columnindex">The column's new DisplayIndex</param>
		public void MoveTo(int columnindex)
		{
			if (mGrid != null) {
				mGrid.MoveColumn(this, columnindex);
			}
		}
		
		internal void SetOwner(T4Grid grid) {
			mGrid = grid;
		}
		
		/// <summary>
		/// Only a refresh is requested; with no owner the change just waits for the next layout.
		/// </summary>
		private void OnPropertyChanged() {
			if (mGrid != null) {
				mGrid.DoRefresh(false);
			}
		}
		
		/// <summary>
		/// Returns the caption for this column.
		/// </summary>
		public override string ToString()
		{
			return this.mCaption;
		}
	}
}
