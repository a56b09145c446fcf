/*
 * Instance methods of the T4Grid control that turn caller requests into calls on the data manager
 * (mDataMgr) and then ask for a repaint through DoRefresh. Sorting, grouping, manual sort,
 * expanding and collapsing groups, selection, focus and scrolling mostly follow one pattern: check
 * the input and the current mode (mGroupMode, mSelectionMode), update column flags or selection
 * state, pass whole sort or group column arrays to the data manager, then refresh. Cell
 * invalidations are collected by InvalidateCell under a lock on mRefreshCells.
 * ProcessCellInvalidations later takes them out and drops the cached row buffers of the affected
 * rows. Hit testing and row positions convert between client coordinates and content coordinates,
 * using the data manager's cumulative row heights and VerticalScrollPosition. BeginUpdate must be
 * paired with one EndUpdate or CancelUpdate, because all three share one counter.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Collections;
using System.Collections.Generic;
using System.Linq;


using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.Types;
using Range = DALLEDEX.T4Grid.Types.Range;

using DALLEDEX.T4Grid.Scroll;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Provides a smart high performance Grid Control capable of efficiently
    /// managing data sets containing millions of rows (assuming sufficient
    /// memory to store those rows). 
    /// </summary>
    public partial class T4Grid : ThemeScrollControl, DefaultGridStyles.IStyleableGrid
    { 

        #region Instance Method


        /// <summary>
        /// Only SortedMergeGrouping is accepted; any other group mode logs an error and returns
        /// without changing anything. The async flag follows the grid's AsyncMode and is passed on
        /// to the data manager.
        /// </summary>
        public void UpdateGroupRows(GridRow row, IGridDataObject dataobject)
        {

            if (mGroupMode != GroupMode.SortedMergeGrouping)
            {
                Tracing.ErrorTrace("T4Grid.UpdateGroupRows(), IGridDataObject group update not supported with anything but SortedMergeGrouping.");
                return;
            }

            bool async = (mAsyncMode == AsyncMode.Asynchronous);
            mDataMgr.UpdateGroupRows(row.DataRow, dataobject, async);

        }

        /// <summary>
        /// dataindicies and rowdata are treated as parallel arrays, so their lengths must match or
        /// an ArgumentException is thrown. Unlike the IGridDataObject overload, this one makes no
        /// group mode check before forwarding.
        /// </summary>
        public void UpdateGroupRows(GridRow row, int[] dataindicies, object[] rowdata, int grouplevel)
        {


            bool async = (mAsyncMode == AsyncMode.Asynchronous);

            if (dataindicies.Length != rowdata.Length)
            {
                throw new ArgumentException("T4Grid::UpdateRow data index array length does not match row data array length.", "dataindicies, rowdata");
            }

            mDataMgr.UpdateGroupRows(row.DataRow, dataindicies, rowdata, grouplevel, async);
        }

        /// <summary>
        /// Only records the (row, column) pair. No repaint happens here. The lock lets this run on
        /// a different thread from the one that drains the pairs in ProcessCellInvalidations.
        /// colidx is later used as an index into mColumns, and rowidx as an index into
        /// mDataMgr.GridRows.
        /// </summary>
        public void InvalidateCell(int rowidx, int colidx)
        {
            lock (mRefreshCells)
            {
                mRefreshCells.Add((rowidx, colidx));

            }
        }

        public void InvalidateRow(GridRow row)
        {
            // A refresh happens only when the row actually had a cached buffer. Rows that are not
            // buffered are ignored, and no repaint is requested for them.
            if (mRowBuffers.Contains(row.DataRow))
            {
                mRowBuffers.Remove(row.DataRow);

                DoRefresh(true);
            }
        }

        /// <summary>
        /// Takes pending cell invalidations and drops the cached row buffers of the affected rows.
        /// Returns true when a shown row was invalidated, so a repaint is needed.
        /// </summary>
        private bool ProcessCellInvalidations()
        {
            List<(int row, int cell)> refreshcells = new List<(int row, int cell)>();

            // The pending pairs are copied and cleared under the lock, so the lock is held only
            // for the copy. Invalidations that arrive while rows are processed below go into the
            // next pass.
            lock (mRefreshCells)
            {
                refreshcells.AddRange(mRefreshCells);
                mRefreshCells.Clear();
            }

            // The collection has already been cleared at this point. When there is no back buffer
            // yet, the pending cells are therefore discarded rather than kept for later.
            if (refreshcells.Count == 0 || mBackBuffer == null)
            {
                return false;
            }

            bool refresh = false;
            var rendcolumns = GetRenderColumns();
            // Column IDs of the rendered columns go into a set so each invalidated cell can be
            // checked against it quickly.
            var rendcolset = new HashSet<string>();
            foreach (var renderColumn in rendcolumns)
                rendcolset.Add(renderColumn.Column.ColumnID);

            // Only cells in columns currently being rendered count. Negative rows are
            // skipped. Each row is handled once, even if several of its cells were invalidated.
            var rowIndices = refreshcells
                                      .Where(cell => cell.row >= 0 &&  rendcolset.Contains(mColumns[cell.cell].ColumnID))
                                      .Select(cell => cell.row)
                                      .Distinct()
                                      .ToList();

            foreach (int rowIdx in rowIndices)
            {
                // The row index is resolved against GridRows through its TreeSet indexer, so it is
                // a position in that collection, not in the displayed rows.
                var dataRow = ((GridData.SortedCollection.TreeSet)mDataMgr.GridRows)[rowIdx];

                // Dropping the buffer makes the next paint rebuild this row. refresh becomes true
                // even if the row had no buffer.
                mRowBuffers.Remove(dataRow);
                refresh = true;
            }
            return refresh;
        }

        /// <summary>
        /// Returns 0 for a null row and in every group mode other than SortedMergeGrouping.
        /// </summary>
        public int GetVisibleGroupRowCount(GridRow row, int grouplevel)
        {
            if (row == null)
            {
                return 0;
            }

            if (GroupMode == GroupMode.SortedMergeGrouping)
            {
                return mDataMgr.GetVisibleGroupRowCount(row.DataRow, grouplevel);
            }

            return 0;
        }

        /// <summary>
        /// Each data row the data manager returns for the group level is wrapped in a new GridRow.
        /// A null row gives an empty array. No group mode check is made here.
        /// </summary>
        public GridRow[] GetGroupRows(GridRow row, int grouplevel)
        {
            if (row == null)
            {
                return new GridRow[0];
            }

            List<IDataRow> rows = new List<IDataRow>(mDataMgr.GetGroupRows(row.DataRow, grouplevel));
            List<GridRow> grows = new List<GridRow>();

            for (int i = 0; i < rows.Count; i++)
            {
                grows.Add(new GridRow(this, rows[i]));
            }

            return grows.ToArray();
        }

        /// <summary>
        /// An ungrouped column gives an array holding only the given row. A grouped column has its
        /// level found through Grouping.GetColumnGroupLevel, and the work is passed to the level
        /// overload.
        /// </summary>
        public GridRow[] GetGroupRows(GridRow row, GridColumn col)
        {
            if (row == null || col == null)
            {
                return new GridRow[0];
            }

            if (!col.IsGrouped)
            {
                return new GridRow[] { row };
            }

            int level = mDataMgr.Grouping.GetColumnGroupLevel(col);
            return GetGroupRows(row, level);
        }

        /// <summary>
        /// Grouped columns come first, in GroupedColumns order, then the sorted columns. In both
        /// lists, columns with SortDirection.None are left out.
        /// </summary>
        public GridColumn[] SortedGridColumns()
        {
            ArrayList array = new ArrayList();

            foreach (var col in mDataMgr.GroupedColumns)
            {
                if (col.SortDirection != SortDirection.None)
                {
                    array.Add(col);
                }

            }

            foreach (var col in mDataMgr.SortedColumns)
            {
                if (col.SortDirection != SortDirection.None)
                {
                    array.Add(col);
                }
            }

            return (GridColumn[])(array.ToArray(typeof(GridColumn)));
        }

        /// <summary>
        /// For an ungrouped column the sort list is rebuilt. Without preservesort, every existing
        /// sort is cleared and col becomes the only sort column, or none if dir is None. With
        /// preservesort, col is added to or removed from the existing list. Example: sorted [A],
        /// SortColumn(B, Ascending, true) gives [A, B], and SortColumn(A, None, true) then gives
        /// [B]. For a grouped column, only direction flags change and the sort list is passed back
        /// as it was.
        /// </summary>
        public void SortColumn(GridColumn col, SortDirection dir, bool preservesort)
        {
            if (col == null)
            {
                Tracing.ErrorTrace("T4Grid.SortColumn(), Null parameter passed for column.");
                return;
            }

            // A copy of SortedColumns is edited here and handed back through SetSortColumns at the
            // end.
            var sortedcolumns = new ArrayList(mDataMgr.SortedColumns);
            GridColumn[] sorts = null;

            if (!col.IsGrouped)
            {
                if (!preservesort)
                {
                    foreach (var cs in sortedcolumns)
                    {
                        ((GridColumn)cs).SetSortDirection(SortDirection.None);
                    }

                    sortedcolumns.Clear();

                    col.SetSortDirection(dir);

                    if (col.SortDirection != SortDirection.None)
                    {
                        sortedcolumns.Add(col);
                    }
                }
                else
                {
                    col.SetSortDirection(dir);

                    if (sortedcolumns.Contains(col))
                    {
                        if (col.SortDirection == SortDirection.None)
                        {
                            sortedcolumns.Remove(col);
                        }
                    }
                    else if (col.SortDirection != SortDirection.None)
                    {
                        sortedcolumns.Add(col);
                    }
                }
            }
            else
            {


                // Outside SortedMergeGrouping, a grouped column ignores a request for None, so it
                // keeps its current direction.
                if (mGroupMode != GroupMode.SortedMergeGrouping)
                {
                    if (dir != SortDirection.None)
                    {
                        col.SetSortDirection(dir);
                    }
                }
                else
                {
                    // In SortedMergeGrouping, preservesort is forced to false. Every grouped
                    // column is therefore reset to None, and only col receives dir.
                    preservesort = false;

                    if (!preservesort)
                    {
                        foreach (var cs in mDataMgr.GroupedColumns)
                        {
                            cs.SetSortDirection(SortDirection.None);
                        }

                        col.SetSortDirection(dir);

                    }
                    else
                    {
                        col.SetSortDirection(dir);
                    }
                }
            }

            // SetSortColumns is called even when only a grouped column's direction changed, in
            // which case the list is unchanged.
            sorts = (GridColumn[])(sortedcolumns.ToArray(typeof(GridColumn)));
            mDataMgr.SetSortColumns(sorts);

            DoRefresh(false);
        }

        public void SetManualSort()
        {
            // Freezes the current GridRows order into ManualSortIndex, then sorts by a hidden
            // column that reads it through GridDataIndex.ManualSortIndex.
            int msort = 0;
            foreach (IDataRow row in mDataMgr.GridRows)
            {
                // Rows are numbered from 0 in GridRows enumeration order. For example, three rows
                // get 0, 1 and 2, so sorting on this index reproduces the order they had at this
                // moment.
                row.ManualSortIndex = msort;
                msort++;
            }

            // The hidden column has an empty ID. Only its DataIndex ties it to the manual sort
            // values.
            var newsortcol = new GridColumn(this, "");
            newsortcol.DataIndex = GridDataIndex.ManualSortIndex;
            newsortcol.Visible = false;

            mDataMgr.SetSortColumns(new GridColumn[] { newsortcol });
            DoRefresh(false);
        }

        public bool ManualSort
        {
            get
            {
                var scols = mDataMgr.SortedColumns;
                // Manual sort is detected by GridDataIndex.ManualSortIndex on the first sort column.
                if (scols.Length > 0 && scols[0].DataIndex == GridDataIndex.ManualSortIndex)
                {
                    return true;
                }

                return false;
            }

            set
            {
                // Assigning the current value does nothing. Otherwise the DisplayRows are numbered
                // in their current order; true then sorts by the hidden manual sort column and
                // false drops it, leaving no sort.
                if (ManualSort != value)
                {
                    int msort = 0;
                    // Unlike SetManualSort, this numbers DisplayRows, not GridRows, so the
                    // captured order is the order currently displayed.
                    foreach (IDataRow row in mDataMgr.DisplayRows)
                    {
                        row.ManualSortIndex = msort;
                        msort++;
                    }

                    var newsortcol = new GridColumn(this, "");
                    newsortcol.DataIndex = GridDataIndex.ManualSortIndex;
                    newsortcol.SortDirection = SortDirection.Ascending;
                    newsortcol.Visible = false;

                    // Setting false passes an empty array. This removes every sort column, not
                    // only the hidden manual one.
                    mDataMgr.SetSortColumns(value ? new GridColumn[] { newsortcol } : new GridColumn[0]);
                    DoRefresh(false);
                }
            }
        }

        public GridColumn[] GroupedColumns()
        {
            return mDataMgr.GroupedColumns;
        }

        internal void GroupColumn(GridColumn col)
        {
            // Grouping a column that is already grouped does nothing.
            if (col.IsGrouped)
            {
                return;
            }

            ArrayList scol = new ArrayList(mDataMgr.SortedColumns);

            // Outside SortedMergeGrouping, a grouped column always carries a direction. An
            // unsorted column is given Ascending. A column that already sorts is taken out of the
            // sort list, so it is not also a separate sort key.
            if (mGroupMode != GroupMode.SortedMergeGrouping)
            {
                if (col.SortDirection == SortDirection.None)
                {
                    col.SetSortDirection(SortDirection.Ascending);
                }
                else if (scol.Contains(col))
                {
                    scol.Remove(col);
                }
            }

            col.SetIsGrouped(true);

            ArrayList gcol = new ArrayList(mDataMgr.GroupedColumns);
            // The new column is appended after the existing grouped columns.
            gcol.Add(col);

            var sortcols = (GridColumn[])(scol.ToArray(typeof(GridColumn)));
            var groupcols = (GridColumn[])(gcol.ToArray(typeof(GridColumn)));

            // Sort and group arrays are handed over together in one call.
            mDataMgr.SetSortAndGroupColumns(sortcols, groupcols);

            DoRefresh(false);
        }

        internal void UnGroupColum(GridColumn col)
        {
            if (!col.IsGrouped)
            {
                return;
            }

            // The column is removed from the group list and its sort direction is cleared. It is
            // not put back into the sort list, so it ends up unsorted.
            ArrayList cols = new ArrayList(mDataMgr.GroupedColumns);
            cols.Remove(col);

            col.SetIsGrouped(false);
            col.SetSortDirection(SortDirection.None);

            var gcols = (GridColumn[])(cols.ToArray(typeof(GridColumn)));

            mDataMgr.SetGroupColumns(gcols);

            DoRefresh(false);
        }

        public void ClearGrouping()
        {
            // Iterates over a copy of GroupedColumns while each column's group flag and direction
            // are reset, then installs an empty group list.
            foreach (GridColumn c in new ArrayList(mDataMgr.GroupedColumns))
            {
                c.SetIsGrouped(false);
                c.SetSortDirection(SortDirection.None);
            }

            mDataMgr.SetGroupColumns(new GridColumn[0]);
            DoRefresh(false);
        }

        public void CollapseGroup(GridRow row, int level)
        {
            // Collapsing and expanding need RowGrouping. In any other mode an error is logged and
            // nothing changes. level selects which group level of the row is affected.
            if (mGroupMode != GroupMode.RowGrouping)
            {
                Tracing.ErrorTrace("T4Grid.CollapseGroup(), RowGrouping is not in effect.");
                return;
            }

            mDataMgr.XXXCollapseGroup(row.DataRow, level);

            DoRefresh(false);

        }

        public void ExpandGroup(GridRow row, int level)
        {
            if (mGroupMode != GroupMode.RowGrouping)
            {
                Tracing.ErrorTrace("T4Grid.ExpandGroup(), RowGrouping is not in effect.");
                return;
            }

            mDataMgr.XXXExpandGroup(row.DataRow, level);

            DoRefresh(false);

        }

        public void CollapseAllGroups()
        {
            if (mGroupMode != GroupMode.RowGrouping)
            {
                Tracing.ErrorTrace("T4Grid.CollapseAllGroups(), RowGrouping is not in effect.");
                return;
            }

            // Acts on every group at once, and again only under RowGrouping.
            mDataMgr.CollapseAllGroups();
            DoRefresh(false);
        }

        public void ExpandAllGroups()
        {
            if (mGroupMode != GroupMode.RowGrouping)
            {
                Tracing.ErrorTrace("T4Grid.ExpandAllGroups(), RowGrouping is not in effect.");
                return;
            }

            mDataMgr.ExpandAllGroups();
            DoRefresh(false);
        }

        public IEnumerable<Group> Groups
        {
            get {
                // Each enumeration walks GridRows lazily and yields one Group for each run of
                // consecutive rows that share the same level-0 group id. The result relies on a
                // group's rows being next to each other. Example: ids A, A, B, A give three
                // Groups: A, B and A again.
                GroupId prev = null;

                foreach (IDataRow row in mDataMgr.GridRows)
                {
                    var rgid = mDataMgr.Grouping.GetGroupLevelId(row, 0);

                    if (prev == null || !rgid.Equals(prev))
                    {
                        yield return new Group(mDataMgr, row, 0);
                        prev = rgid;
                    }
                }
            }
        }

        public void ClearSelection()
        {
            // Clears the selection, raises the selection-changed notification, then repaints.
            ClearRowSelection();
            OnSelectionChanged();
            DoRefresh(true);
        }

    public GridRow[] SelectedRows()
        {
            ArrayList selrows = new ArrayList();

            // Each selected data row is wrapped in a new GridRow, in the order mSelectedRows
            // enumerates them.
            foreach (IDataRow r in mSelectedRows)
            {
                selrows.Add(new GridRow(this, r));
            }

            return (GridRow[])(selrows.ToArray(typeof(GridRow)));
        }

        public void SelectRows(params GridRow[] rowselection)
        {
            // The existing selection is cleared first, even when selection is disabled or the
            // input is null or empty. In those cases the method returns without calling DoRefresh.
            ClearRowSelection();

            if (mSelectionMode == SelectionMode.Disabled || rowselection == null || rowselection.Length == 0)
            {
                return;
            }

            // In SingleRow mode only the first element is looked at, and only if it is non-null
            // and displayed. This branch returns without calling DoRefresh.
            if (mSelectionMode == SelectionMode.SingleRow)
            {
                if (rowselection[0] != null && mDataMgr.IsRowDisplayed(rowselection[0].DataRow))
                {
                    AddRowSelection(rowselection[0].DataRow);
                }

                return;
            }
            else if (mSelectionMode == SelectionMode.MultiRow)
            {

                foreach (var row in rowselection)
                {
                    // In MultiRow mode, null rows and rows the data manager does not report as
                    // displayed are skipped silently.
                    if (row != null && mDataMgr.IsRowDisplayed(row.DataRow))
                    {
                        AddRowSelection(row.DataRow);
                    }
                }
            }

            DoRefresh(true);
        }

        public bool IsRowSelected(GridRow row)
        {
            // row is dereferenced directly, so a null row throws NullReferenceException.
            return mSelectedRows.Contains(row.DataRow);
        }

        
        public HitInfo ComputeHitInfo(int x, int y)
        {
            // Convenience overload that wraps the coordinates in a Point.
            return ComputeHitInfo(new Point(x, y));
        }

        /// <summary>
        /// Comput virtual mapping of grid row and column for a given screen point inside the client area.
        /// Will map the next lowest value if specified point falls between two rows or columns.
        /// Note, may return null grid column, grid row, or both.
        /// </summary>
        /// <param name="point">The screen mouse position</param>
        /// <returns>Computed HitInfo.</returns>
        public HitInfo ComputeHitInfo(Point point)
        {

            // Points outside the client area return HitInfo.Empty without any further lookup.
            if (!InClientArea(point))
            {
                return HitInfo.Empty;
            }

            // The scrollable rect starts below the column header. A point whose Y lies between
            // ClientRectangle.Y and rect.Top is therefore in the header.
            Rectangle rect = GetScrollableRect();

            RenderColumn rcol = null;
            GridRow grow = null;
            int ypos = -1;
            HitInfo.Flags flags = HitInfo.Flags.Empty;
            int groupcollapsed = -1;

            if (mColumnHeaderVisible)
            {
                if (point.Y >= ClientRectangle.Y && point.Y < rect.Top)
                {
                    flags |= HitInfo.Flags.InColumnHeader;
                }
            }

            if (mRowHeaderVisible)
            { // If row header columns are enabled.

                // The row header is a strip mRowHeaderWidth wide at the left edge. Setting
                // InRowHeader does not stop the column search below.
                if (point.X >= ClientRectangle.X)
                {

                    if (point.X < ClientRectangle.X + mRowHeaderWidth)
                    {
                        flags |= HitInfo.Flags.InRowHeader;
                    }
                }
            }

            RenderColumn[] displaycolumns = GetRenderColumns();

            for (int i = 0; i < displaycolumns.Length; i++)
            {
                // In the header, a column matches if either its header bounds or its cell bounds
                // contain X. Elsewhere, only the cell bounds count.
                if (!flags.HasFlag(HitInfo.Flags.InColumnHeader) || !displaycolumns[i].HeaderXBounds.Contains(point.X))
                {
                    if (!displaycolumns[i].CellXBounds.Contains(point.X))
                    {
                        continue;
                    }
                }

                // The first matching column is kept unless a later match has a FixedLocation. The
                // last fixed match wins, so a frozen column takes priority over a scrolled one
                // under the same X.
                if (rcol == null || displaycolumns[i].Column.FixedLocation != ColumnFixedLocation.None)
                {
                    rcol = displaycolumns[i];
                }
            }

            if (!flags.HasFlag(HitInfo.Flags.InColumnHeader))
            {
                // Converts the point to content Y. Example: scroll position 500, and a point 30 px
                // below rect.Top, gives 530. Rows are only looked up outside the column header; in
                // the header, grow stays null and ypos stays -1.
                int scrolloffset = VerticalScrollPosition + (point.Y - rect.Top);
                int topoffset = 0;

                // To accomodate the fact that that we are scrolling from the bottom
                // up we need to make an allowance in the case of the last/top record 
                // not filling up the height of the scroll area.
                if (mBottomUpScrolling)
                {
                    int h = mDataMgr.TotalVisibleRowHeight;
                    if (h<rect.Height)
                    {
                        // Example: total visible row height 300 and rect height 400 give topoffset
                        // 100, so content Y 150 maps to row content Y 50.
                        topoffset=rect.Height - h;
                    }
                }
                
                scrolloffset -= topoffset;

                // Asks for 1 pixel of rows, which returns just the row under the point. After the
                // call, scrolloffset is used as the top of that row in content coordinates.
                IDataRow[] rows = mDataMgr.GetDisplayRows(ref scrolloffset, 1);
                // The gap is added back once before the value becomes ypos.
                scrolloffset += topoffset;

                if (rows.Length > 0)
                {

                    IDataRow row = rows[0];

                    // In the merge group modes, a hit on a grouped column is moved to the row that
                    // GetRowStartingDisplayGroup returns for the column's MergeLevel.
                    if (mGroupMode == GroupMode.MergeGrouping || mGroupMode == GroupMode.SortedMergeGrouping)
                    {
                        if (rcol != null)
                        {
                            if (rcol.Column.IsGrouped)
                            {
                                row = mDataMgr.GetRowStartingDisplayGroup(row, rcol.Column.MergeLevel);
                            }
                        }
                    }

                    grow = new GridRow(this, row);
                    ypos = scrolloffset;

                    // StartsGroup >= 0 means group header bands sit at the top of this row. There
                    // is one band per level from StartsGroup to the last grouped column, each
                    // mGroupRowHeight tall.
                    if (row.StartsGroup >= 0)
                    {

                        int absrowy = VerticalScrollPosition + (point.Y - rect.Top);
                        // Example: 3 grouped columns, StartsGroup 1 and height 20 give 40 px of
                        // bands. A point 25 px below ypos gives floor(25/20) + 1 = level 2, whose
                        // band starts at ypos + 20.
                        int allgrouprowheight = mGroupRowHeight * (mDataMgr.GroupedColumns.Length - row.StartsGroup);

                        if (absrowy < ypos + allgrouprowheight)
                        {
                            groupcollapsed = (int)Math.Floor((double)(absrowy - ypos) / (double)mGroupRowHeight) + row.StartsGroup;
                            // With mIndentGroups, each level's band is shifted right by one band
                            // height per level. The width is reduced by the same amount whether or
                            // not indenting is on.
                            int x = ClientRectangle.X + (mIndentGroups ? groupcollapsed * mGroupRowHeight : 0);
                            int y = ypos + ((groupcollapsed - row.StartsGroup) * mGroupRowHeight);
                            int w = ClientRectangle.Width - (groupcollapsed * mGroupRowHeight);

                            Rectangle groupheaderbounds = new Rectangle(x, y, w, mGroupRowHeight);

                            // X is compared in client coordinates and Y in content coordinates. A
                            // miss on the band resets the level to -1. On a hit, the square of
                            // side mGroupRowHeight at the band's left edge is the collapse button.
                            if (!groupheaderbounds.Contains(new Point(point.X, absrowy)))
                            {
                                groupcollapsed = -1;
                            }
                            else
                            {
                                Rectangle collapsebox = new Rectangle(x, y, mGroupRowHeight, mGroupRowHeight);
                                if (collapsebox.Contains(new Point(point.X, absrowy)))
                                {
                                    flags |= HitInfo.Flags.OnGroupCollapseButton;
                                }
                            }
                        }
                    }
                }
            }

            return new HitInfo(point, rcol, grow, ypos, groupcollapsed, flags);
        }

        /// <summary>
        /// Computes the bounding rect of a cell for a specified row and column.
        /// </summary>
        /// <param name="row">The row corresponding with the matching cell.</param>
        /// <param name="col">The column corresponding with the matching cell.</param>
        /// <returns></returns>
        public Rectangle GetCellRect(GridRow row, GridColumn col)
        {
            // Null input returns Rectangle.Empty.
            if (row == null || col == null)
            {
                return Rectangle.Empty;
            }

            try
            {
                return GetCellRectangle(row.DataRow, col);
            }
            catch (Exception e)
            {
                // Exceptions from GetCellRectangle are logged and turned into Rectangle.Empty.
                // Callers see the same result as for null input.
                Tracing.ErrorTrace("T4Grid.GetCellRect(), Error: {0}", e);
            }

            return Rectangle.Empty;
        }

        /// <summary>
        /// Internal method used to determine the location and height of a grid row.
        /// </summary>
        /// <param name="row">The row for which the postion is being determined for.</param>
        /// <returns>A range from the top of the row to its bottom.</returns>
        internal Range<int> GetRowPosition(GridRow row)
        {

            // Filtered rows have no position and return an empty range.
            if (mDataMgr.IsRowFiltered(row.DataRow))
            {
                return Range<int>.Empty;
            }

            Rectangle r = GetScrollableRect();
            Rectangle colr = GetRightFrozenColumnRect();

            // The logic here can be confusing. We are computing the row position.
            int offset = r.Top + (mDataMgr.GetHeightToRow(row.DataRow) - VerticalScrollPosition);
            // The range is one pixel taller than row.Height.
            int height = row.Height + 1;

            // Under RowGrouping, a row that starts a group is shifted down by the extra height
            // GroupedHeight adds over Height.
            if (row.DataRow.StartsGroup >= 0 && mGroupMode == GroupMode.RowGrouping)
            {
                offset += row.DataRow.GroupedHeight - row.Height;
            }

            return Range.Of(offset, offset + height);
        }

        internal int? GetRowPosition(IDataRow row)
        {
            // Same calculation as the GridRow overload, returning only the top offset, or null for
            // a filtered row.
            if (mDataMgr.IsRowFiltered(row))
            {
                return null;
            }

            Rectangle rect = GetScrollableRect();
            Rectangle colRect = GetRightFrozenColumnRect();

            int offset = rect.Top + (mDataMgr.GetHeightToRow(row) - VerticalScrollPosition);

            if (row.StartsGroup >= 0 && mGroupMode == GroupMode.RowGrouping)
            {
                offset += row.GroupedHeight - row.Height;
            }

            return offset;
        }

        

        /// <summary>
        /// Computes a rectangle representing the group header bounds for a specify row.
        /// </summary>
        public Rectangle GetGroupHeaderBounds(GridRow row)
        {

            // Only RowGrouping has group header bounds; other modes return Rectangle.Empty.
            if (GroupMode == GroupMode.RowGrouping)
            {
                return GetVisibleGroupHeaderBounds(row.DataRow);
            }

            return Rectangle.Empty;
        }

        public bool IsGroupHeaderCollapsed(GridRow row, int groupLevel)
        {
            return false;
        }

        /// <summary>
        /// Signifies the begining of a series of events which should not require a repaint.
        /// </summary>
        public void BeginUpdate()
        {
            // Calls may nest. Each one must be matched by exactly one EndUpdate or CancelUpdate.
            mBeginUpdateCounter++;
        }

        /// <summary>
        /// Signifies the end of a series of events which should not require a repaint.
        /// </summary>
        public void EndUpdate()
        {
            mBeginUpdateCounter--;
            // DoRefresh is called on every EndUpdate, including inner ones of a nested pair.
            // Whether a repaint follows is left to DoRefresh.
            DoRefresh(false);
        }

        /// <summary>
        /// Signified the end of a series of events which should not require a repaint.
        /// This method however, does not cause a repaint or the requirement of one due to
        /// its events.
        /// </summary>
        public void CancelUpdate()
        {
            // Decrements the same counter as EndUpdate, but without calling DoRefresh.
            mBeginUpdateCounter--;
        }

        /// <summary>
        /// Should be called before call to Sort() method on any asynchrounous data source.
        /// </summary>
        public void BeginSort()
        {
            // Must be paired with EndSort, which is the one that requests the refresh.
            mDataMgr.BeginSort();
        }

        /// <summary>
        /// Should be called after call to Sort() method on asynchronous data source.
        /// </summary>
        public void EndSort()
        {
            mDataMgr.EndSort();
            DoRefresh(false);
        }

        /// <summary>
        /// Returns the data row which is currently topmost in the current view port.
        /// </summary>
        public GridRow GetTopViewportRow()
        {
            // Requests DefaultRowHeight pixels of rows starting at the scroll position. The first
            // one returned is the topmost row; null is returned when there are none.
            int yposition = VerticalScrollPosition;
            IDataRow[] rows = mDataMgr.GetDisplayRows(ref yposition, DefaultRowHeight);

            if (rows.Length > 0)
            {
                return new GridRow(this, rows[0]);
            }

            return null;
        }

        /// <summary>
        /// Returns an array of GridRows[] which are currently displayed in the grid control.
        /// </summary>
        public GridRow[] GetDisplayedRows()
        {
            Rectangle r = GetScrollableRect();

            int yposition = VerticalScrollPosition;
            // Collects the rows that cover the scrollable rect's height, starting at the scroll
            // position.
            IDataRow[] rows = mDataMgr.GetDisplayRows(ref yposition, r.Height);
            List<GridRow> grows = new List<GridRow>();

            for (int i = 0; i < rows.Length; i++)
            {
                grows.Add(new GridRow(this, rows[i]));
            }

            return grows.ToArray();
        }

        /// <summary>
        /// Scrolls the view port of the grid control to the specified row.
        /// </summary>
        public void ScrollToRow(GridRow row)
        {
            // Aligns the row's top with the top of the viewport. A null row or null data row logs
            // an error; exceptions are logged and not rethrown.
            if (row != null && row.DataRow != null)
            {
                try
                {
                    int pos = mDataMgr.GetHeightToRow(row.DataRow);
                    ScrollVerticalTo(pos);
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("T4Grid.ScrollToRow(), Error: {0}", e);
                }
            }
            else
            {
                Tracing.ErrorTrace("T4Grid.ScrollToRow(), row is null or not valid.");
            }
        }
        /// <summary>
        /// Scrolls the view port of the grid control to the specified row.
        /// If the method specified is Top, will attempt to scroll to the top of the grid control
        /// viewport. If method is Middle, will attempt to scroll to the top position in the middle
        /// of the viewport Grid Control view port. If method is Bottom, will attempt to scroll to
        /// the bottom of the Grid Control viewport.
        /// </summary>
        /// <param name="row">The target row to which the grid control viewport should be scrolled.</param>
        /// <param name="method">The relative position in which the target row should appear once scrolling is complete.</param>
        public void ScrollToRow(GridRow row, ScrollToRowMethod method)
        {
            if (row != null && row.DataRow != null)
            {
                try
                {
                    if (method == ScrollToRowMethod.Top)
                    {
                        int pos = mDataMgr.GetHeightToRow(row.DataRow);
                        ScrollVerticalTo(pos);
                    }
                    else if (method == ScrollToRowMethod.Middle)
                    {
                        Rectangle r = GetScrollableRect();
                        int pos = mDataMgr.GetHeightToRow(row.DataRow);
                        // Example: viewport 400, row height 20, row top 1000 scroll to 1000 - (200
                        // - 10) = 810, which centers the row.
                        ScrollVerticalTo(pos - ((r.Height / 2) - (row.Height / 2)));
                    }
                    else if (method == ScrollToRowMethod.Bottom)
                    {
                        Rectangle r = GetScrollableRect();
                        int pos = mDataMgr.GetHeightToRow(row.DataRow);
                        // Example: with the same numbers, 1000 - 400 + 20 = 620, which puts the
                        // row's bottom at the viewport's bottom.
                        ScrollVerticalTo(pos - r.Height + row.Height);
                    }
                    else if (method == ScrollToRowMethod.Smart)
                    {
                        Rectangle r = GetScrollableRect();
                        int pos = mDataMgr.GetHeightToRow(row.DataRow);

                        // Scrolls only when the row is not fully inside the viewport. It then
                        // scrolls to pos - r.Height / 2 (800 in the example above), which puts the
                        // row's top at mid-height. A method value not handled above does nothing.
                        if (pos < VerticalScrollPosition || pos > VerticalScrollPosition + r.Height - row.Height)
                        {
                            ScrollVerticalTo(pos - r.Height / 2);
                        }

                    }
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("T4Grid.ScrollToRow(), Error: {0}", e);
                }
            }
            else
            {
                Tracing.ErrorTrace("T4Grid.ScrollToRow(), row is null or not valid.");
            }
        }

        public void ScrollToColumn(GridColumn col, ScrollToColumnMethod method)
        {
            // Columns that are null, not in mColumns, hidden, or frozen on either side are
            // rejected with a logged error.
            if (col == null || !mColumns.Contains(col))
            {
                Tracing.ErrorTrace("T4Grid.ScrollToColum(), Specified column is null or invalid.");
                return;
            }

            if (!col.Visible)
            {
                Tracing.ErrorTrace("T4Grid.ScrollToColum(), Specified column is not visible.");
                return;
            }

            if (mLeftFrozenColumns.Contains(col) || mRightFrozenColumns.Contains(col))
            {
                Tracing.ErrorTrace("T4Grid.ScrollToColum(), Specified column is frozen and cannot be scrolled.");
                return;
            }

            if (method == ScrollToColumnMethod.Left)
            {
                Rectangle r = GetScrollableRect();
                int xpos = 0;
                // Adds up the widths of visible, non-fixed columns before col, which gives col's
                // left edge in the scrollable content.
                foreach (var ocol in mColumns)
                {
                    if (ocol.Visible && ocol.FixedLocation == ColumnFixedLocation.None)
                    {
                        if (ocol == col)
                        {
                            break;
                        }

                        xpos += ocol.Width;
                    }
                }

                ScrollHorizontalTo(xpos);
            }

            else if (method == ScrollToColumnMethod.Center)
            {
                Rectangle r = GetScrollableRect();
                int xpos = 0;
                foreach (var ocol in mColumns)
                {
                    if (ocol.Visible && ocol.FixedLocation == ColumnFixedLocation.None)
                    {
                        if (ocol == col)
                        {
                            break;
                        }

                        xpos += ocol.Width;
                    }
                }

                // Example: widths 100, 150 and 200, with col third, give xpos 250. A viewport of
                // 300 then gives 250 - 150 + 100 = 200. A column wider than the viewport is
                // left-aligned instead.
                if (col.Width < r.Width)
                {
                    ScrollHorizontalTo(xpos - (r.Width / 2) + (col.Width / 2));
                }
                else
                {
                    ScrollHorizontalTo(xpos);
                }
            }

            else if (method == ScrollToColumnMethod.Right)
            {
                Rectangle r = GetScrollableRect();
                int xpos = 0;
                foreach (var ocol in mColumns)
                {
                    if (ocol.Visible && ocol.FixedLocation == ColumnFixedLocation.None)
                    {
                        // The width is added before the match check, so the sum includes col. xpos
                        // is then its right edge, and subtracting the viewport width aligns that
                        // edge with the right side.
                        xpos += ocol.Width;

                        if (ocol == col)
                        {
                            break;
                        }
                    }
                }

                ScrollHorizontalTo(xpos - r.Width);
            }

            else
            {
                Rectangle r = GetScrollableRect();
                int xpos = HorizontalScrollPosition;
                // Default method: xpos is passed by ref and is used afterwards as a scroll target.
                // If col is the first scrollable column in view, it is aligned there. If col is
                // elsewhere in view, nothing scrolls. Otherwise the Center method is used.
                GridColumn[] displaycols = GetScrollableDisplayColumns(ref xpos, r.Width);

                if (displaycols[0] == col)
                {
                    ScrollHorizontalTo(xpos);
                }
                else
                {

                    foreach (var dcol in displaycols)
                    {
                        if (dcol == col)
                        {
                            return;
                        }
                    }
                    ScrollToColumn(col, ScrollToColumnMethod.Center);
                }
            }
        }

        public void ScrollToVerticalTop()
        {
            // These wrappers pass straight to ScrollVerticalTo, ScrollHorizontalTo,
            // ScrollVerticalLine and ScrollVerticalPage. The Bottom variants pass the full content
            // height or width as the target.
            ScrollToVerticalPosition(0);
        }

        public void ScrollToVerticalBottom()
        {
            ScrollToVerticalPosition(this.ContentHeight);
        }

        public void ScrollToHorizontalTop()
        {
            ScrollToHorizontalPosition(0);
        }

        public void ScrollToHortizontalBottom()
        {
            ScrollToHorizontalPosition(this.ContentWidth);
        }

        public void ScrollToVerticalPosition(int scrollposition)
        {
            ScrollVerticalTo(scrollposition);
        }

        public void ScrollToHorizontalPosition(int scrollposition)
        {
            ScrollHorizontalTo(scrollposition);
        }

        public void ScrollUpRow()
        {
            ScrollVerticalLine(ScrollDirection.Reverse);
        }

        public void ScrollDownRow()
        {
            ScrollVerticalLine(ScrollDirection.Forward);
        }

        public void ScrollUpPage()
        {
            ScrollVerticalPage(ScrollDirection.Reverse);
        }

        public void ScrollDownPage()
        {
            ScrollVerticalPage(ScrollDirection.Forward);
        }

        public int RowIDDataIndex
        {
            get
            {
                // Reads and writes the data manager's find index; the setter goes through
                // SetFindDataIndex.
                return mDataMgr.GetFindIndex();
            }
            set
            {
                SetFindDataIndex(value);
            }
        }

        public void SetFindDataIndex(int index)
        {
            mDataMgr.SetFindIndex(index);
        }

        /// <summary>
        /// Returns the first visible grid row which has a data magic value of the specified row data value.
        /// Returns null if row is not found or not displayed.
        /// </summary>
        public GridRow FindRow(object value)
        {

            // A null value is logged and returns null. Otherwise the data manager's match, if any,
            // is wrapped in a new GridRow.
            if (value == null)
            {
                Tracing.ErrorTrace("T4Grid.FindRow(), Find value cannot be null.");
                return null;
            }

            IDataRow row = mDataMgr.FindRow(value);

            if (row != null)
            {
                return new GridRow(this, row);
            }

            return null;
        }

        public void ClearFocus()
        {
            // Clears both the focused row and the focused column.
            SetFocus(null, null);
            DoRefresh(true);
        }

        public void FocusRow(GridRow row)
        {
            // Any open cell edit is ended first, with the same true flag that EndGridEdit passes
            // as cancel. A null row then clears only the focused row and keeps mFocusedColumn.
            EndEditCell(true);

            if (row == null)
            {
                SetFocus(null, mFocusedColumn);
            }
            else
            {
                SelectRow(row.DataRow, mFocusedColumn, false);
            }

            DoRefresh(true);
        }

        public void FocusColumn(GridColumn col)
        {
            // Changes the focused column and keeps the focused row.
            SetFocus(mFocusedRow, col);
            DoRefresh(true);
        }
        public void FocusCell(GridRow row, GridColumn col)
        {
            // A null row clears both row and column focus, even when col is given. Unlike
            // FocusRow, no open edit is ended here.
            if (row == null)
            {
                SetFocus(null, null);
            }
            else
            {
                SelectRow(row.DataRow, col, false);
            }

            DoRefresh(true);
        }
        public void FocusNextRow()
        {
            // These four pass straight to the MoveTo helpers, which decide bounds and repaint.
            MoveToNextRow();
        }

        public void FocusPreviousRow()
        {
            MoveToPreviousRow();
        }

        public void FocusNextColumn()
        {
            MoveToNextColumn();
        }

        public void FocusPreviousColumn()
        {
            MoveToPreviousColumn();
        }

        public void FocusFirstRow()
        {
            var row = mDataMgr.GetFirstDisplayRow();
            if (row == null)
            {
                return;
            }

            // The update counter brackets selection and scrolling, and EndUpdate runs in finally,
            // so the counter is restored even after an exception has been logged. The view scrolls
            // only when the row's top lies above the viewport.
            BeginUpdate();
            try
            {
                SelectRow(row, mFocusedColumn, false);

                int z = mDataMgr.GetHeightToRow(row);

                if (z < VerticalScrollPosition)
                {
                    ScrollVerticalTo(z);
                }

            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("T4Grid.FocusFirstRow(), Error: {0}", e);
            }
            finally
            {
                EndUpdate();
            }
        }

        public void FocusLastRow()
        {
            // Same bracket as FocusFirstRow, but it always scrolls so the last row's top becomes
            // the scroll position.
            var row = mDataMgr.GetLastDisplayRow();
            if (row == null)
            {
                return;
            }

            BeginUpdate();
            try
            {
                SelectRow(row, mFocusedColumn, false);

                int z = mDataMgr.GetHeightToRow(row);

                ScrollVerticalTo(z);

            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("T4Grid.FocusFirstRow(), Error: {0}", e);
            }
            finally
            {
                EndUpdate();
            }
        }

        public void AddEditor(GridColumn col, IGridEditor editor)
        {
            // An editor with a null Control is rejected. Its control is hidden and added as a
            // child only once, even if the same editor is registered under several keys. A null
            // editor is passed on to mEditors unchanged.
            if (editor != null && editor.Control == null)
            {
                throw new ArgumentException("Invalid editor, IGridEditor.Control must not be null.", "editor");
            }

            if (editor != null && editor.Control != null && !Controls.Contains(editor.Control))
            {
                editor.Control.Hide();
                Controls.Add(editor.Control);
            }

            mEditors.AddEditor(col, editor);

        }

        /// <summary>
        /// Name-keyed version of the column overload, with the same checks and hosting.
        /// </summary>
        public void AddEditor(string name, IGridEditor editor)
        {
            if (editor != null && editor.Control == null)
            {
                throw new ArgumentException("Invalid editor, IGridEditor.Control must not be null.", "editor");
            }

            if (editor != null && editor.Control != null && !Controls.Contains(editor.Control))
            {
                editor.Control.Hide();
                Controls.Add(editor.Control);
            }

            mEditors.AddEditor(name, editor);
        }

        /// <summary>
        /// Only hosts the editor's control. Nothing is added to mEditors here.
        /// </summary>
        internal void AddTempEditor(IGridEditor editor)
        {
            if (editor != null && editor.Control == null)
            {
                throw new ArgumentException("Invalid editor, IGridEditor.Control must not be null.", "editor");
            }

            if (editor != null && editor.Control != null && !Controls.Contains(editor.Control))
            {
                editor.Control.Hide();
                Controls.Add(editor.Control);
            }
        }

        public void RemoveEditor(GridColumn col)
        {
            IGridEditor ed = mEditors.GetEditor(col);
            mEditors.RemoveEditor(col);

            // The same editor may be registered under other keys. Its control is removed only when
            // mEditors no longer contains it.
            if (ed != null && !mEditors.Contains(ed))
            {
                Controls.Remove(ed.Control);
            }
        }

        public void RemoveEditor(string name)
        {

            // Name-keyed removal. The control is removed only when no registration remains and it
            // is still a child control.
            IGridEditor ed = mEditors.GetEditor(name);
            mEditors.RemoveEditor(name);

            if (ed != null && !mEditors.Contains(ed))
            {
                if (Controls.Contains(ed.Control))
                {
                    Controls.Remove(ed.Control);
                }
            }
        }

        public IGridEditor GetEditor(GridColumn col)
        {
            return mEditors.GetEditor(col);
        }

        public IGridEditor GetEditor(string name)
        {
            return mEditors.GetEditor(name);
        }

        public void ClearEditors()
        {

            // The editors are captured before mEditors is cleared, so their controls can still be
            // removed afterwards.
            IGridEditor[] eds = mEditors.GetAllEditors();

            mEditors.Clear();

            foreach (var ed in eds)
            {
                if (Controls.Contains(ed.Control))
                {
                    Controls.Remove(ed.Control);
                }
            }
        }

        public void EndGridEdit(bool cancel)
        {
            EndEditCell(cancel);
        }

        public System.Drawing.Printing.PrintDocument GetPrintDocument(string title = "")
        {

            // Prints all visible rows, shrunk to fit, with styles taken from the grid and its
            // current column header height.
            PrintStyles defaultstyles = new PrintStyles(this);
            System.Drawing.Printing.PrintDocument printdoc = new Printing.GridPrintDocument(this, mDataMgr, PrintDocRows.AllVisibleRows, PrintDocFitting.ShrinkToFit, mColumnHeaderHeight, defaultstyles, title);

            return printdoc;
        }

        /// <summary>
        /// Returns a ready-to-print (print-time customization optional) PrintDocument
        /// object based on grid control layout, rows, styles, and fitting.
        /// </summary>
        /// <param name="docrows">Specifies the grid rows that will be printed.</param>
        /// <param name="docstyles">Specifies the stying that will be used to print the document.</param>
        /// <param name="docfitting">Specifies how the printed document should be fit to the page.</param>
        /// <param name="title">The default title of the document printed.</param>
        public System.Drawing.Printing.PrintDocument GetPrintDocument(PrintDocRows docrows, PrintDocStyles docstyles, PrintDocFitting docfitting, string title = "")
        {

            PrintStyles gridprintstyles = null;

            // UseGridStyles builds styles from the grid. Any other choice uses a clone of
            // mDefaultPrintStyles.
            if (docstyles == PrintDocStyles.UseGridStyles)
            {
                gridprintstyles = new PrintStyles(this);
            }
            else
            {
                gridprintstyles = (mDefaultPrintStyles.Clone() as PrintStyles);
            }


            System.Drawing.Printing.PrintDocument printdoc = new Printing.GridPrintDocument(this, mDataMgr, docrows, docfitting, mColumnHeaderHeight, gridprintstyles, title);

            return printdoc;
        }

        internal void RaiseCustomRowStyle(CustomRowStyleEventArgs e)
        {
            // Lets other types in the assembly raise the custom row style event through
            // OnCustomRowStyle.
            OnCustomRowStyle(e);
        }

        #endregion Instance Methods
    }
}
