/*
 * Handles column sizing and drag-moving, row selection and scroll-step sizes for the grid control.
 * The best-fit routines build a Style chain (Grid, then Row or ColumnHeader, then the column's own
 * style) and let CustomRowStyle and CustomCellStyle handlers adjust it. They measure text through
 * mTextRenderer with a GraphicsCache, then pass the result through a Custom best-fit event before
 * applying it. Drag-move and row selection share state in mMouseState, mDragMoveColumn,
 * mSelectionStartRow and mSelectedRows, and two auto-scrollers start and stop with the pointer
 * position. Most changes end in DoRefresh, which must run on the UI thread and repaints only when
 * the mBeginUpdateCounter batch counter is zero.
 */
using System;
using System.Linq;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using System.Collections.Generic;
using static DALLEDEX.T4Grid.DefaultGridStyles;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Controls;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.WinAPI;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.TextRendering;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Summary description for Grid.
    /// </summary>
    public partial class T4Grid : ThemeScrollControl, IStyleableGrid
    {
        #region Resizing/Moving
        /// <summary>
        /// Starts, retargets or stops the drag-move auto-scroller from the pointer x. It scrolls
        /// when x falls within 10 pixels of either edge of the scrollable area, and the amount
        /// grows with how far past that band the pointer is.
        /// </summary>
        private void StartColumnDragMoveAutoScroll(int x)
        {
            // Frozen columns stay pinned, so dragging one never scrolls the scrollable area.
            if (mDragMoveColumn.FixedLocation != ColumnFixedLocation.None)
            {
                return;
            }

            Rectangle r = GetScrollableRect();

            // An x of -1 is excluded from the left band. With r.Left = 100 and x = 95,
            // ScrollAmount is 100 - 95 + 10 = 15 pixels every 20 ms.
            if (x != -1 && x < r.Left + 10)
            {
                mDragMoveAutoScroller.ScrollDirection = AutoScrollDirection.Decreasing;
                mDragMoveAutoScroller.ScrollInterval = 20;
                mDragMoveAutoScroller.ScrollAmount = r.Left - x + 10;
                // Settings are updated on every call, but Start runs only when the scroller is
                // idle, so repeated mouse moves just retarget a running scroller.
                if (!mDragMoveAutoScroller.Active)
                {
                    mDragMoveAutoScroller.Start();
                }
            }
            else if (x > r.Right - 10)
            {
                mDragMoveAutoScroller.ScrollDirection = AutoScrollDirection.Increasing;
                mDragMoveAutoScroller.ScrollInterval = 20;
                // With r.Right = 600 and x = 595, ScrollAmount is 595 - 600 + 10 = 5. Moving
                // further right makes it larger.
                mDragMoveAutoScroller.ScrollAmount = x - r.Right + 10;
                if (!mDragMoveAutoScroller.Active)
                {
                    mDragMoveAutoScroller.Start();
                }
            }
            else
            {
                // Inside the middle region the pointer is not near an edge, so any running scroll
                // stops.
                mDragMoveAutoScroller.Stop();
            }
        }

        private void StopColumnDragMoveAutoScroll()
        {
            mDragMoveAutoScroller.Stop();
        }

        /// <summary>
        /// Finishes a column drag at x and clears the drag state. For a scrollable column, x picks
        /// the target display index; for a frozen column, it reorders within the same frozen list.
        /// An x of -1 skips the reordering but still resets state and raises ColumnDragMoved.
        /// </summary>
        private void EndColumnDragMove(int x)
        {
            // The auto-scroller is stopped before the state check, so it halts even when no column
            // move was in progress.
            StopColumnDragMoveAutoScroll();
            if (mMouseState != MouseState.MovingColumn)
            {
                return;
            }

            if (x != -1)
            {
                int old_x = x;
                int use_x = 0;

                // Resolves which rendered column is under x, giving frozen columns priority where
                // bounds overlap.
                RenderColumn dropcol = ComputeColumnDragMoveDropColumn(x);

                if (dropcol != null && dropcol.Column != mDragMoveColumn)
                {
                    // unfrozen columns...
                    //
                    if (mDragMoveColumn.FixedLocation == ColumnFixedLocation.None)
                    {

                        // Target index example: dragging from index 2 onto the column at index 5
                        // gives movepos 5, and 4 if x is nearer that column's left edge. Dragging
                        // from 7 onto 5 gives 6, then 5 if nearer the left edge.
                        int movepos = dropcol.Column.DisplayIndex;

                        if (movepos < mDragMoveColumn.DisplayIndex)
                        {
                            movepos++;
                        }

                        // see which half we are over...
                        //
                        if (Math.Abs(x - dropcol.HeaderXBounds.Start) < (Math.Abs(x - dropcol.HeaderXBounds.End)))
                        {
                            movepos--;
                        }

                        // MoveColumn is only called when the target differs from the current
                        // display index, so dropping in place does nothing.
                        if ((movepos) > mDragMoveColumn.DisplayIndex || (movepos) < mDragMoveColumn.DisplayIndex)
                        {
                            mColumns.MoveColumn(mDragMoveColumn, movepos);
                        }
                    }

                    // frozen columns..
                    //
                    else if (mDragMoveColumn.FixedLocation == ColumnFixedLocation.Left && mDragMoveColumn != dropcol.Column && mLeftFrozenColumns.Contains(dropcol.Column))
                    {
                        // The dragged column is removed first, so IndexOf returns the drop
                        // column's index in the shortened list and Insert puts the dragged column
                        // in front of it.
                        mLeftFrozenColumns.Remove(mDragMoveColumn);

                        int movepos = mLeftFrozenColumns.IndexOf(dropcol.Column);

                        movepos = use_x > old_x ? movepos + 1 : movepos;

                        mLeftFrozenColumns.Insert(movepos, mDragMoveColumn);
                    }
                    else if (mDragMoveColumn.FixedLocation == ColumnFixedLocation.Right && mDragMoveColumn != dropcol.Column && mRightFrozenColumns.Contains(dropcol.Column))
                    {
                        mRightFrozenColumns.Remove(mDragMoveColumn);

                        int movepos = mRightFrozenColumns.IndexOf(dropcol.Column);

                        movepos = use_x > old_x ? movepos + 1 : movepos;

                        mRightFrozenColumns.Insert(movepos, mDragMoveColumn);

                    }
                }
            }

            // -1 is the value this code uses for no position, as the resets of
            // mDragMoveCurrPosition and mDragMoveStartPosition below also show.
            UpdateColumnDragMove(-1);
            // The column is kept in a local because mDragMoveColumn is cleared before the event is
            // raised.
            GridColumn col = mDragMoveColumn;

            mMouseState = MouseState.None;
            mDragMoveCurrPosition = -1;
            mDragMoveStartPosition = -1;
            mDragMoveColumn = null;
            // The event is raised on every finished drag, including drags that moved nothing.
            OnColumnDragMoved(new ColumnChangedEventArgs(col));
            DoRefresh(false);
        }

        /// <summary>
        /// Returns the rendered column whose header spans x, or null if none does. A start bound
        /// counts as inside and an end bound does not.
        /// </summary>
        private RenderColumn ComputeColumnDragMoveDropColumn(int x)
        {
            var visiblerendercols = GetRenderColumns();

            RenderColumn dropcol = null;

            // see which col the point is over
            //
            for (int i = 0; i < visiblerendercols.Length; i++)
            {
                if (x >= visiblerendercols[i].HeaderXBounds.Start && x < visiblerendercols[i].HeaderXBounds.End)
                {
                    // When header bounds overlap, a frozen column replaces an earlier match, while
                    // a scrollable column only fills an empty slot. A later frozen match also
                    // replaces an earlier frozen one.
                    if (dropcol == null || visiblerendercols[i].Column.FixedLocation != ColumnFixedLocation.None)
                    {
                        dropcol = visiblerendercols[i];
                    }
                }
            }

            return dropcol;
        }

        // searches for the highest column width
        //
        internal int SyncronizeColumnWidths()
        {
            // Stays 0 when there are no columns, and 0 is then returned.
            int maxwidth = 0;

            BeginUpdate();
            try
            {
                // Best-fits every column first, so the maximum is taken over fitted widths.
                // Example: fitted widths 60, 120 and 90 give every column a width of 120.
                BestFitAllColumnsImp();
                foreach (GridColumn col in mColumns)
                {
                    maxwidth = Math.Max(maxwidth, col.Width);
                }
                foreach (GridColumn col in mColumns)
                {
                    col.SetColumnWidth(maxwidth);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.SyncronizeColumnWidths(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate();
            }
            return maxwidth;
        }

        /// <summary>
        /// SyncronizeColumnWidths - sets all cols to the given width and returns it. good for rows with large textblobs.
        /// </summary>
        /// <returns></returns> 
        internal int SyncronizeColumnWidths(int colwidth)
        {
            BeginUpdate();
            try
            {
                foreach (GridColumn col in mColumns)
                {
                    col.SetColumnWidth(colwidth);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.SyncronizeColumnWidths(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate();
            }
            return colwidth;
        }

        // just iterate over all columns and do the width adjustments,
        // need to do the bestfits to find the max height of all cols to
        // use for the col header height for all cols
        //
        private void BestFitAllColumnsImp()
        {
            // Runs inside an update batch so the per-column width changes do not each trigger a
            // repaint.
            BeginUpdate();
            try
            {
                using (GraphicsCache gc = new GraphicsCache())
                {
                    // The one Graphics is registered in the cache, and every column is measured
                    // against it.
                    Graphics g = this.CreateGraphics();
                    gc.Add(g);

                    int maxheight = 0;
                    foreach (GridColumn col in mColumns)
                    {
                        // BestFitColumn sets the column's layout width and returns the height of
                        // its measured caption. The tallest caption becomes the shared header
                        // height.
                        int height = BestFitColumn(col, false, g, gc);
                        maxheight = Math.Max(maxheight, height);
                    }
                    // The header height is set to the tallest measured caption even if that is 0,
                    // which happens when there are no columns.
                    mColumnHeaderHeight = maxheight;
                    LayoutColumns();
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.BestFitAllColumnsImp(), Error: {0}", ex);
            }
            finally
            {
                // EndUpdate(false) also resets paint buffers, because the column widths have
                // changed.
                EndUpdate(false);
            }
        }

        /// <summary>
        /// Best-fits one column's width and returns the caption height measured for it. A
        /// CustomBestFitColumnWidth handler can take over the width by setting Handled and
        /// BestWidth; otherwise DefaultBestWidth is used.
        /// </summary>
        internal int BestFitColumn(GridColumn col, bool refresh, Graphics g, GraphicsCache gc)
        {
            int maxwidth = 0;
            Size colhdrsize = Size.Empty;
            // colhdrsize is only filled by the out parameter when this delegate runs. If it never
            // runs, the method returns a height of 0.
            var customEvent = new CustomBestFitColumnWidthEventArgs(this, col, () =>
            {
                return GetColumnBestFit(col, out colhdrsize, g, gc);
            });

            OnCustomBestFitColumnWidth(customEvent);

            if (customEvent.Handled)
            {
                maxwidth = customEvent.BestWidth;
            }
            else
            {
                maxwidth = customEvent.DefaultBestWidth;
            }

            // A width of 0 leaves the column unchanged and skips the refresh.
            if (maxwidth != 0)
            {
                col.SetLayoutWidth(maxwidth);

                if (refresh)
                {
                    this.DoRefresh(false);
                }
            }

            return colhdrsize.Height;
        }

        /// <summary>
        /// Measures the header caption and then, depending on settings, either a sample of row
        /// values or the column's ValueTemplate, and returns the widest result. colHdrSz always
        /// holds the caption size.
        /// </summary>
        private int GetColumnBestFit(GridColumn col, out Size colHdrSz, Graphics g, GraphicsCache gc)
        {
            int maxwidth = 0;
            // The header measurement uses only the Grid and ColumnHeader styles, without
            // col.HeaderStyle.
            Style colhstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["ColumnHeader"]);

            colHdrSz = BestFitColumnSize(col.Caption, colhstyle, g, gc);
            maxwidth = Math.Max(colHdrSz.Width, maxwidth);

            // compute interval for measuring existing data in rows, user selectable.
            if (col.ValueTemplate == string.Empty && mBestFitMaxRows >= 0)
            {
                Style rowstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["Row"]);
                int rowcount = 0;
                foreach (IDataRow row in mDataMgr.DisplayRows)
                {
                    // check out custom row style
                    //
                    Style mergedrowstyle = (Style)rowstyle.Clone();
                    CustomRowStyleEventArgs rowStyleArgs = new CustomRowStyleEventArgs(new GridRow(this, row), mergedrowstyle);
                    OnCustomRowStyle(rowStyleArgs);

                    // check custom cell style
                    //
                    string value = FormattedCellValue(row, col);
                    // The cell style inherits from the per-row merged style and the column style,
                    // and a CustomCellStyle handler may still change it before it is measured.
                    Style colstyle = new Style("", mergedrowstyle, col.Style);
                    OnCustomCellStyle(new CustomCellStyleEventArgs(new GridRow(this, row), col, colstyle, false, false));

                    maxwidth = Math.Max(BestFitColumnSize(value, colstyle, g, gc).Width, maxwidth);

                    rowcount++;

                    // break at the desired row limit.
                    // if mBestFitMaxRows == 0 then break at the end.
                    //
                    if (mBestFitMaxRows != 0 && rowcount >= mBestFitMaxRows)
                    {
                        break;
                    }
                }
            }
            else if (col.ValueTemplate != string.Empty)
            {
                Style rowstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["Row"]);
                maxwidth = Math.Max(BestFitColumnSize(col.ValueTemplate, rowstyle, g, gc).Width, maxwidth);
            }

            return maxwidth;
        }

        /// <summary>
        /// Measures one string in a cell style and returns its outer size. Width is left plus right
        /// margin plus text width. Height is top plus bottom margin plus text height plus one
        /// pixel.
        /// </summary>
        private Size BestFitColumnSize(string fmtvalue, Style cellstyle, Graphics g, GraphicsCache gc)
        {
            float fwidth = 0;
            Font font = gc.GetFont(cellstyle, this.Font);
            StringFormat strfmt = gc.GetStringFormat(cellstyle, fmtvalue);
            SizeF sz = mTextRenderer.MeasureString(g, fmtvalue, font, strfmt);
            float fvwidth = cellstyle.MarginLeft + cellstyle.MarginRight + sz.Width;
            
            fwidth = cellstyle.MarginTop + cellstyle.MarginBottom + sz.Height + 1;

            // Both values are truncated, not rounded. Margins 2 + 2 with a text width of 40.6 give
            // 44, and margins 1 + 1 with a text height of 13.4 plus 1 give 16.
            return new Size((int)fvwidth, (int)fwidth);
        }

        /// <summary>
        /// Fits one row's height to its visible cells. A CustomBestFitRowHeight handler can
        /// override it through Handled and BestHeight; otherwise DefaultBestHeight is used.
        /// </summary>
        internal void BestFitRowHeight(IDataRow row, Graphics g, GraphicsCache gc)
        {
            int maxheight = 0;
            var custom = new CustomBestFitRowHeightEventArgs(this, new GridRow(this, row), () => 
            { 
                return GetRowBestFitHeight(row, g, gc); 
            });

            OnCustomBestFitRowHeight(custom);
            
            if (custom.Handled)
            {
                maxheight = custom.BestHeight;
            }
            else
            {
                maxheight = custom.DefaultBestHeight;
            }

            // A height of 0 leaves the row as it is. SetRowHeight already refreshes, so the grid
            // is refreshed twice on this path.
            if (maxheight != 0)
            {
                SetRowHeight(row, maxheight);
                this.DoRefresh(false);
            }
        }

        /// <summary>
        /// Starts from DefaultRowHeight, so the result is never smaller than it. Hidden columns are
        /// ignored.
        /// </summary>
        private int GetRowBestFitHeight(IDataRow row, Graphics g, GraphicsCache gc)
        {
            int maxheight = this.DefaultRowHeight;

            Style gridstyle = (Style)mStyleCollection["Grid"];
            Style rowstyle = new Style("", gridstyle, (Style)mStyleCollection["Row"]);

            // One row style is shared by all columns of this row, and the CustomRowStyle handler
            // may change it once before the columns are measured.
            OnCustomRowStyle(new CustomRowStyleEventArgs(new GridRow(this, row), rowstyle));

            foreach (GridColumn col in mColumns)
            {
                if (col.Visible)
                {
                    Style colstyle = new Style("", rowstyle, col.Style);

                    // check out custom cell style
                    //
                    OnCustomCellStyle(new CustomCellStyleEventArgs(new GridRow(this, row), col, colstyle, false, false));

                    string value = FormattedCellValue(row, col);

                    // The height comes from BestFitCellHeight using the current column width, so
                    // wrapped text is measured at the width that will be drawn.
                    maxheight = Math.Max(BestFitCellHeight(value, colstyle, col.Width, g, gc), maxheight);
                }
            }
            return maxheight;
        }

        /// <summary>
        /// Computes the same height as GetRowBestFitHeight, with the measuring written inline. Any
        /// exception is traced and the height reached so far is returned, at least
        /// DefaultRowHeight.
        /// </summary>
        internal int ComputeRowBestFitHeight(IDataRow row, Graphics g, GraphicsCache gc)
        {
            int rowht = this.DefaultRowHeight;

            try
            {
                Style gridstyle = (Style)mStyleCollection["Grid"];
                Style rowstyle = new Style("", gridstyle, (Style)mStyleCollection["Row"]);

                OnCustomRowStyle(new CustomRowStyleEventArgs(new GridRow(this, row), rowstyle));

                foreach (GridColumn col in mColumns)
                {
                    if (col.Visible)
                    {
                        Style colstyle = new Style("", rowstyle, col.Style);

                        // check out custom cell style
                        //
                        OnCustomCellStyle(new CustomCellStyleEventArgs(new GridRow(this, row), col, colstyle, false, false));
                        string value = FormattedCellValue(row, col);
                        
                        Font font = gc.GetFont(colstyle, this.Font);
                        StringFormat strfmt = gc.GetStringFormat(colstyle, value);

                        SizeF valuesize = SizeF.Empty;

                        if (colstyle.WordWrap)
                        {
                            // Wrapping is measured against the text area inside the margins. A
                            // column 100 wide with margins of 3 and 3 wraps at 94.
                            int actualwidth = col.Width - colstyle.MarginLeft - colstyle.MarginRight;
                            valuesize = mTextRenderer.MeasureString(g, value, font, actualwidth, strfmt);
                        }
                        else
                        {
                            valuesize = mTextRenderer.MeasureString(g, value, font, strfmt);
                        }

                        // The measured height is rounded up before the margins are added, so 13.2
                        // becomes 14.
                        rowht = Math.Max(colstyle.MarginTop + colstyle.MarginBottom + (int)Math.Ceiling(valuesize.Height), rowht);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.ComputeRowBestFitHeight(), Exception Caught: {0}", ex);
            }
            return rowht;
        }

        /// <summary>
        /// Returns the height of one cell: vertical margins plus the text height rounded up. With
        /// word wrap on, the text is measured at the column width minus the horizontal margins;
        /// otherwise it is measured unwrapped.
        /// </summary>
        private int BestFitCellHeight(string fmtvalue, Style cellstyle, int colwidth, Graphics g, GraphicsCache gc)
        {
            Font font = gc.GetFont(cellstyle, this.Font);
            StringFormat strfmt = gc.GetStringFormat(cellstyle, fmtvalue);

            SizeF valuesize = SizeF.Empty;

            if (cellstyle.WordWrap)
            {
                valuesize = mTextRenderer.MeasureString(g, fmtvalue, font,
                    (colwidth - cellstyle.MarginLeft - cellstyle.MarginRight), strfmt);
            }
            else
            {
                valuesize = mTextRenderer.MeasureString(g, fmtvalue, font, strfmt);
            }

            return cellstyle.MarginTop + cellstyle.MarginBottom + (int)Math.Ceiling(valuesize.Height);
        }

        /// <summary>
        /// Returns the tallest caption height among all columns, or 0 when there are none. Unlike
        /// GetColumnBestFit, the style here also includes each column's HeaderStyle.
        /// </summary>
        private int BestFitColumnHeaderHeight()
        {
            using (GraphicsCache gc = new GraphicsCache())
            {
                Graphics g = this.CreateGraphics();
                gc.Add(g);

                int maxheight = 0;

                foreach (GridColumn col in mColumns)
                {
                    // to avoid overriding any existing header style params,
                    // construct style for a empty header cell.
                    //
                    Style colhstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["ColumnHeader"]);
                    colhstyle = new Style("", colhstyle, col.HeaderStyle);

                    Size txtsize = BestFitColumnSize(col.Caption, colhstyle, g, gc);

                    int colheight = txtsize.Height;

                    maxheight = Math.Max(maxheight, colheight);
                }

                return maxheight;
            }
        }

        #endregion

        #region Row Selection

        /// <summary>
        /// Empties the selection. Each row's selection state changes here, so each one's
        /// mRowBuffers entry is also removed, as in AddRowSelection and RemoveRowSelection.
        /// </summary>
        private void ClearRowSelection()
        {
            if (mSelectedRows.Count > 0)
            {
                foreach (IDataRow row in mSelectedRows)
                {
                    if (mRowBuffers.Contains(row))
                    {
                        mRowBuffers.Remove(row);
                    }
                }
                mSelectedRows.Clear();
            }
        }

        /// <summary>
        /// Returns true only when the row was newly added. A row already selected is not added a
        /// second time, but its buffer entry is still dropped.
        /// </summary>
        private bool AddRowSelection(IDataRow row)
        {
            if (mRowBuffers.Contains(row))
            {
                mRowBuffers.Remove(row);
            }

            if (!mSelectedRows.Contains(row))
            {
                mSelectedRows.Add(row);
                return true;
            }

            return false;
        }

        private bool RemoveRowSelection(IDataRow row)
        {
            // A row removed from the selection also loses focus, so mFocusedRow never points to a
            // row that was just deselected here.
            if (mFocusedRow == row)
            {
                mFocusedRow = null;
            }

            if (mRowBuffers.Contains(row))
            {
                mRowBuffers.Remove(row);
            }

            if (mSelectedRows.Contains(row))
            {
                mSelectedRows.Remove(row);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Row selection without group expansion; -1 means no group level.
        /// </summary>
        private void SelectRow(IDataRow row, GridColumn col, bool drag)
        {
            this.SelectRow(row, col, drag, -1);
        }

        /// <summary>
        /// Sets col to setchecked on every given row in one update batch. Old values are read
        /// before each update, so the commit event carries the before and after values.
        /// </summary>
        private void ToggleSelectedBoolValues(IDataRow[] rows, bool setchecked, GridColumn col)
        {
            BeginUpdate();
            try
            {
                foreach (IDataRow row in rows)
                {
                    // Each row has its own try block, so a failure on one row is traced and the
                    // rest are still updated.
                    try
                    {
                        object old_value = row.RowData[col.DataIndex];
                        mDataMgr.UpdateRow(row, new int[] { col.DataIndex }, new object[] { setchecked }, false);

                        if (EditValueCommitted != null)
                        {
                            object newvalue = row.RowData[col.DataIndex];
                            GridEditorEventArgs e = new GridEditorEventArgs(this, new GridRow(this, row), col, old_value, newvalue);

                            // BeginInvoke queues EditValueCommitted on the UI thread instead of
                            // calling it directly, so handlers run after this loop and batch have
                            // finished.
                            BeginInvoke(EditValueCommitted, new object[] { this, e });
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ToggleSelectedBoolValues(), Error: {0}", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.ToggleSelectedBoolValues(), Error: {0}", ex);
            }
            finally
            {
                // EndUpdate(true) keeps the paint buffers and only repaints.
                EndUpdate(true);
            }
        }

        /// <summary>
        /// Same as ToggleSelectedBoolValues, but writes a CheckState value to each row.
        /// </summary>
        private void ToggleSelectedCheckStateValues(IDataRow[] rows, CheckState setState, GridColumn col)
        {
            BeginUpdate();
            try
            {
                foreach (IDataRow row in rows)
                {
                    try
                    {
                        object old_value = row.RowData[col.DataIndex];
                        mDataMgr.UpdateRow(row, new int[] { col.DataIndex }, new object[] { setState }, false);

                        if (EditValueCommitted != null)
                        {
                            object newvalue = row.RowData[col.DataIndex];
                            GridEditorEventArgs e = new GridEditorEventArgs(this, new GridRow(this, row), col, old_value, newvalue);

                            BeginInvoke(EditValueCommitted, new object[] { this, e });
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ToggleSelectedBoolValues(), Error: {0}", ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.ToggleSelectedBoolValues(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate(true);
            }
        }

        /// <summary>
        /// Updates the selection for a click or drag on row. In SingleRow mode only row is
        /// selected. In MultiRow mode Shift selects a range from mSelectionStartRow, Ctrl toggles a
        /// row or extends a saved selection, and a plain click selects one row or, with grouplevel
        /// &gt;= 0, that group's display rows. SelectionChanged is raised only when the set of
        /// selected rows actually differs.
        /// </summary>
        private void SelectRow(IDataRow row, GridColumn col, bool drag, int grouplevel)
        {
            // While dragging, a row that is already the last selected row needs no work. This
            // skips repeated mouse moves over the same row.
            if (drag && mSelectedRows.Count > 0 && mSelectedRows[mSelectedRows.Count - 1] == row)
            {
                return;
            }

            // GetAsyncKeyState sets its high bit (0x8000) while a key is held, so these flags read
            // the live Ctrl and Shift state.
            bool ctrldn = (User32.GetAsyncKeyState(Keys.ControlKey) & 32768) != 0;
            bool shiftdn = (User32.GetAsyncKeyState(Keys.ShiftKey) & 32768) != 0;

            // toggle selected bool or checkstate if user clicks on checkbox,
            // and toggle all checkbox values if the row is selected if that row has focus.
            //
            if (!drag && mSelectedRows.Contains(row) && mEditMode != EditMode.EditOff && col != null && col.ColumnEditor != null && col.ColumnEditor is CheckBoxEditor)
            {
                // block toggle
                if (row == mFocusedRow && col == mFocusedColumn)
                {
                    return;
                }

                object val = row[col.DataIndex];
                if (val is bool)
                {
                    bool old_val = (bool)val;
                    ToggleSelectedBoolValues(this.GetCheckboxToggleRows(), !old_val, col);
                }
                else if ((val = row[col.DataIndex]) is CheckState)
                {
                    CheckState old_val = (CheckState)val;
                    ToggleSelectedCheckStateValues(this.GetCheckboxToggleRows(), old_val == CheckState.Checked ? CheckState.Unchecked : CheckState.Checked, col);
                }
                // The toggle ends the mouse gesture, so a following drag does not select rows.
                mMouseState = MouseState.None;
                return;
            }

            // Focus moves before the mode check, so even with SelectionMode.None the clicked cell
            // still gets focus.
            this.SetFocus(row, col);

            if (mSelectionMode == SelectionMode.None)
            {
                return;
            }

            // A snapshot of the previous selection, used as a set (only the keys matter), to
            // detect changes at the end.
            Hashtable oldselection = new Hashtable();

            foreach (IDataRow r in mSelectedRows)
            {
                oldselection[r] = null;
            }

            if (mSelectionMode == SelectionMode.SingleRow)
            {
                this.ClearRowSelection();
                this.AddRowSelection(row);
            }
            else if (mSelectionMode == SelectionMode.MultiRow)
            {
                // normal mouse down, set the starting selection row.
                if (!drag && !shiftdn)
                {
                    mSelectionStartRow = row;
                }

                if (shiftdn)
                {
                    this.ClearRowSelection();
                    // A Shift selection replaces everything with the rows between the anchor and
                    // row.
                    foreach (IDataRow r in mDataMgr.GetRowsBetween(row, mSelectionStartRow))
                    {
                        this.AddRowSelection(r);
                    }
                }
                else if (ctrldn) // control selection
                {
                    if (!drag)
                    {
                        mSelectionStartRow = row;
                        // mOldSelection stores the selection as it was before this Ctrl click, so
                        // a following Ctrl drag can restore it and add a range.
                        mOldSelection.Clear();
                        mOldSelection.AddRange(mSelectedRows);

                        if (mSelectedRows.Contains(row))
                        {
                            this.RemoveRowSelection(row);
                        }
                        else
                        {
                            this.AddRowSelection(row);
                        }
                    }
                    else if (row != mSelectionStartRow)
                    {
                        this.ClearRowSelection();
                        // On a Ctrl drag the saved selection is restored straight into
                        // mSelectedRows, without touching mRowBuffers, and the range from the
                        // anchor is added on top.
                        mSelectedRows.AddRange(mOldSelection); // restore old selection

                        foreach (IDataRow r in mDataMgr.GetRowsBetween(row, mSelectionStartRow))
                        {
                            this.AddRowSelection(r);
                        }
                    }
                }
                else // normal mouse down
                {
                    if (!drag)
                    {
                        mSelectionStartRow = row;

                        this.ClearRowSelection();

                        // A non-negative grouplevel selects all display rows of that group, as
                        // GetDisplayGroupRows returns them for row and that level.
                        if (grouplevel >= 0)
                        {
                            foreach (IDataRow r in mDataMgr.GetDisplayGroupRows(row, grouplevel))
                            {
                                this.AddRowSelection(r);
                            }
                        }
                        else
                        {
                            this.AddRowSelection(row);
                        }
                    }
                    else    //drag
                    {
                        // A plain drag replaces the selection with the range between the anchor
                        // and the current row.
                        this.ClearRowSelection();

                        foreach (IDataRow r in mDataMgr.GetRowsBetween(row, mSelectionStartRow))
                        {
                            this.AddRowSelection(r);
                        }
                    }
                }
            }

            // Selection change test: a different count is a change. With equal counts, any
            // selected row missing from the snapshot is a change. An empty selection at both times
            // is not.
            if (mSelectedRows.Count != oldselection.Count)
            {
                OnSelectionChanged();
            }
            else if (mSelectedRows.Count > 0)
            {
                bool rowschanged = false;
                foreach (IDataRow r in mSelectedRows)
                {
                    if (!oldselection.ContainsKey(r))
                    {
                        rowschanged = true;
                        break;
                    }
                }

                if (rowschanged)
                {
                    OnSelectionChanged();
                }
            }
        }

        /// <summary>
        /// Rows a checkbox toggle applies to: all selected rows, or else just the focused row, or
        /// else an empty array.
        /// </summary>
        private IDataRow[] GetCheckboxToggleRows()
        {
            if (mSelectedRows.Count > 0)
            {
                return mSelectedRows.ToArray();
            }
            else if (mFocusedRow != null)
            {
                return new IDataRow[] { mFocusedRow };
            }

            return new IDataRow[] { };
        }

        /// <summary>
        /// Ends a row-selection drag: stops auto-scroll, resets the mouse state and drops the saved
        /// Ctrl selection.
        /// </summary>
        private void EndSelectRows()
        {
            this.StopRowSelectionAutoScroll();
            mMouseState = MouseState.None;
            mOldSelection.Clear();
        }

        /// <summary>
        /// Drives selection auto-scroll from the pointer y. Above the top of the scrollable area
        /// plus 10 it scrolls up in fixed steps of 1000 every 125 ms. Below the client bottom minus
        /// 10 it scrolls down by half the distance into that band. Anywhere else it stops.
        /// </summary>
        private void StartRowSelectionAutoScroll(int y)
        {
            Rectangle r = GetScrollableRect();

            if (y < r.Top + 10)
            {
                if (mLastDirection != -1)
                {
                    mLastDirection = -1;
                }
                mSelectionAutoScroller.ScrollDirection = AutoScrollDirection.Decreasing;
                mSelectionAutoScroller.ScrollInterval = 125;
                mSelectionAutoScroller.ScrollAmount = 1000;
                if (!mSelectionAutoScroller.Active)
                {
                    mSelectionAutoScroller.Start();
                }
            }
            else if (y > this.ClientRectangle.Bottom - 10)
            {
                if (mLastDirection != 1)
                {
                    mLastDirection = 1;
                }
                mSelectionAutoScroller.ScrollDirection = AutoScrollDirection.Increasing;
                mSelectionAutoScroller.ScrollInterval = 125;
                // With y 30 pixels below the client bottom, the amount is (30 + 10) / 2 = 20.
                mSelectionAutoScroller.ScrollAmount = (y - this.ClientRectangle.Bottom + 10) / 2;
                if (!mSelectionAutoScroller.Active)
                {
                    mSelectionAutoScroller.Start();
                }
            }
            else
            {
                mSelectionAutoScroller.Stop();
            }
        }

        private void StopRowSelectionAutoScroll()
        {
            mSelectionAutoScroller.Stop();
            // The direction resets to 0 whenever auto-scroll stops.
            mLastDirection = 0;
        }
        #endregion

        /// <summary>
        /// Toggles, not only collapses, the group at row and level. It raises GroupCollapseToggle
        /// and then rebuilds the paint buffers.
        /// </summary>
        private void CollapseGroup(IDataRow row, int level)
        {
            mDataMgr.ToggleCollapseGroup(row, level);
            OnGroupCollapseToggle(new GroupRowCollapseToggledEventArgs(mDataMgr, new GridRow(this, row), level));
            this.DoRefresh(false);
        }

        /// <summary>
        /// Computes the vertical line and page scroll steps from the rows now visible.
        /// GetDisplayRows updates adjscrollpos through ref, and the code treats the updated value
        /// as the top of the first returned row. If no rows are visible, both steps stay 0.
        /// </summary>
        private void ComputeVScrollIntervals(ScrollDirection direction, int nrows, ref int vLineDelta, ref int vPageDelta)
        {
            vLineDelta = 0;
            vPageDelta = 0;

            Rectangle r = GetScrollableRect();
            int adjscrollpos = this.VerticalScrollPosition;
            IDataRow[] dr_current = mDataMgr.GetDisplayRows(ref adjscrollpos, r.Height);

            if (dr_current.Length == 0)
                return;

            if (direction == ScrollDirection.Forward)
            {
                // Forward example: at position 105, with the first row starting at 100 and 20
                // high, and nrows = 1, the line step is |105 - (100 + 20)| = 15. This moves the
                // next row to the top.
                int max_rows = Math.Min(nrows, dr_current.Length);

                int currheight = 0;

                for (int i = 0; i < max_rows; i++)
                {
                    currheight += dr_current[i].GroupedHeight;
                }

                vLineDelta = Math.Abs(this.VerticalScrollPosition - (adjscrollpos + currheight));

                int nextheight = 0;
                // The page step adds the heights of the visible rows from index 1 up to, but not
                // including, the last. The partly visible bottom row therefore stays on screen
                // after paging.
                for (int i = 1; i < dr_current.Length - 1; i++)
                {
                    nextheight += dr_current[i].GroupedHeight;
                }

                vPageDelta = vLineDelta + nextheight;
            }
            else
            {
                if (nrows > 1)
                {
                    // To step back more than one row, the lookup starts nrows default row heights
                    // higher, for example 3 * 20 = 60 pixels.
                    adjscrollpos -= nrows * mDefaultRowHeight;
                    dr_current = mDataMgr.GetDisplayRows(ref adjscrollpos, r.Height);
                }

                if (dr_current.Length == 0)
                {
                    // With no rows above, the line step is the whole current position, so one step
                    // back reaches the top.
                    vLineDelta = this.VerticalScrollPosition;
                }
                else if (adjscrollpos == this.VerticalScrollPosition && adjscrollpos > 0)
                {
                    // this scenario happens when you have an uneven scroll delta amount,
                    // and GDR<Range> matches a just starting row exactly.  If it doesnt jump the top
                    // entire row, it can keep the same scroll pos eternally upward.

                    adjscrollpos--;

                    // this should always be valid since adjscrollpos > 0
                    IDataRow[] rows = mDataMgr.GetDisplayRows(ref adjscrollpos, 1);

                    if (rows.Length != 0)
                    {
                        vLineDelta = rows[0].Height;
                    }
                    else
                    {
                        vLineDelta = dr_current[0].Height;
                    }
                }
                else
                {
                    vLineDelta = Math.Abs(this.VerticalScrollPosition - adjscrollpos);

                    // account for group row height
                    // only works for one group, multiple will
                    // break this!
                    if (mGroupMode == GroupMode.RowGrouping &&
                        dr_current[0].StartsGroup >= 0)
                    {
                        // Height of the group header rows above the first row. For example, a
                        // group row height of 20, 2 levels, and StartsGroup 0 give 40.
                        int groupheight = mGroupRowHeight * (mDataMgr.Grouping.Levels - dr_current[0].StartsGroup);
                        
                        if (this.VerticalScrollPosition - adjscrollpos > groupheight)
                        {
                            // If the distance exceeds the group headers, the step skips them. A
                            // distance of 50 with 40 of headers gives 10.
                            vLineDelta = Math.Abs(this.VerticalScrollPosition - adjscrollpos - groupheight);
                        }
                        else
                        {
                            // Otherwise the step stops on a group header boundary. A distance of
                            // 30 with 20-pixel headers gives floor(1.5) - 1 = 0 headers, so the
                            // step is 30.
                            int ngroups = (int)(Math.Floor((float)(this.VerticalScrollPosition - adjscrollpos) / (float)mGroupRowHeight) - 1);
                            int adjheight = ngroups * mGroupRowHeight;
                            vLineDelta = Math.Abs(this.VerticalScrollPosition - (adjscrollpos + adjheight));
                        }
                    }
                }

                // try to page up to a full visible range, but sometimes it will trail
                // off the top half visible.
                int pagedelta = this.VerticalScrollPosition - r.Height;
                IDataRow[] pagerows = this.mDataMgr.GetDisplayRows(ref pagedelta, 1);

                if (pagerows.Length != 0)
                {
                    // Page back example: position 500 and viewport 300 give 200. If that resolves
                    // to a row starting at 190 with grouped height 20, the step is |500 - 210| =
                    // 290. If no row is found, a full viewport height is used.
                    vPageDelta = Math.Abs(this.VerticalScrollPosition - (pagedelta + pagerows[0].GroupedHeight));
                }
                else
                {
                    vPageDelta = r.Height;
                }
            }

            return;
        }

        /// <summary>
        /// Computes the horizontal line and page scroll steps from the scrollable columns now
        /// visible. GetScrollableDisplayColumns updates adjscrollpos through ref, and the code
        /// treats the updated value as the left edge of the first returned column.
        /// </summary>
        private void ComputeHScrollIntervals(ScrollDirection direction, int nrows, ref int hLineDelta, ref int hPageDelta)
        {
            hLineDelta = 0;
            hPageDelta = 0;

            // lots of special cases, since its user perceived,
            // we have to shift left by horrizontal scroll and frozen left col
            // width, and right width, blarg....

            int adjscrollpos = this.HorizontalScrollPosition;

            GridColumn[] cols = this.GetScrollableDisplayColumns(ref adjscrollpos, this.ClientSize.Width);

            if (direction == ScrollDirection.Forward)
            {
                // Forward example: at position 130, with the first column starting at 100 and 50
                // wide, the step is 20 and aligns the next column. When already aligned, the step
                // is a full column width.
                if (this.HorizontalScrollPosition != adjscrollpos + cols[0].Width)
                {
                    hLineDelta = Math.Abs(this.HorizontalScrollPosition - (adjscrollpos + cols[0].Width));
                }
                else
                {
                    hLineDelta = cols[0].Width;
                }

                int nextcolwidth = 0;
                // As with rows, the page step skips the last visible column, so that partly shown
                // column stays on screen.
                for (int i = 1; i < cols.Length - 1; i++)
                {
                    nextcolwidth += cols[i].Width;
                }

                hPageDelta = hLineDelta + nextcolwidth;
            }
            else
            {
                // undo current scroll to check for overscrolling...
                //
                // adjust scrollpos to get the previous col...
                //
                if (this.HorizontalScrollPosition == adjscrollpos)
                {
                    adjscrollpos--;

                    if (GetScrollableDisplayColumns(ref adjscrollpos, this.ClientSize.Width).Length != 0)
                    {
                        hLineDelta = Math.Abs(this.HorizontalScrollPosition - (adjscrollpos));
                    }
                    else
                    {
                        hLineDelta = cols[0].Width;
                    }
                }
                else
                {
                    hLineDelta = Math.Abs(this.HorizontalScrollPosition - (adjscrollpos));
                }

                // try to page up to a full visible range, but sometimes it will trail
                // off the top half visible.

                int pagedelta = this.HorizontalScrollPosition - this.ClientSize.Width;
                GridColumn[] pagecols = this.GetScrollableDisplayColumns(ref pagedelta, this.ClientSize.Width);

                if (pagecols.Length != 0)
                {
                    // The page step is never smaller than the line step. A full client width is
                    // used if no column is found.
                    hPageDelta = Math.Abs(Math.Max(this.HorizontalScrollPosition - (pagedelta + pagecols[0].Width), hLineDelta));
                }
                else
                {
                    hPageDelta = this.ClientSize.Width;
                }
            }

            return;
        }

        // column freezing stuff
        //
        // term "freeze", means to pin a column on one edge or another,
        //                left or right, just like a table in excel.
        //                Only supports left and right freeze, no row freezing.
        //
        #region Column Freezing
        internal void FreezeColumn(GridColumn column, ColumnFixedLocation location)
        {
            // A column is first removed from both frozen lists, so it ends up in at most one.
            // ColumnFixedLocation.None just unfreezes it.
            if (mLeftFrozenColumns.Contains(column))
            {
                mLeftFrozenColumns.Remove(column);
            }

            if (mRightFrozenColumns.Contains(column))
            {
                mRightFrozenColumns.Remove(column);
            }

            if (location == ColumnFixedLocation.Left)
            {
                // Left-frozen columns are appended, so a newly frozen column sits rightmost in the
                // left group.
                mLeftFrozenColumns.Add(column);
            }
            else if (location == ColumnFixedLocation.Right)
            {
                // Right-frozen columns are inserted at the front, so a newly frozen column sits
                // leftmost in the right group.
                mRightFrozenColumns.Insert(0, column);
            }

            this.DoRefresh(false);
        }

        // XPoint Limit of left frozen columns
        //
        internal int GetLeftFrozenColumnTotalWidth()
        {
            // With no left-frozen columns the limit is 0, with no extra pixel.
            if (mLeftFrozenColumns.Count == 0)
            {
                return 0;
            }

            int colwidth = 0;
            foreach (GridColumn col in mLeftFrozenColumns)
            {
                // Hidden columns and columns 1 pixel wide or narrower are not counted.
                if (col.Visible && col.Width > 1)
                {
                    colwidth += col.Width;
                }
            }

            // One extra pixel is added to a non-empty total. Widths 50, 1 and 80 give 50 + 80 + 1
            // = 131.
            colwidth++;

            return colwidth;
        }

        // XBound start of right frozen columns
        //
        internal Rectangle GetRightFrozenColumnRect()
        {
            // An empty rectangle means no right-frozen area.
            if (mRightFrozenColumns.Count == 0)
            {
                return new Rectangle(0, 0, 0, 0);
            }

            int colwidth = 0;
            foreach (GridColumn col in mRightFrozenColumns)
            {
                if (col.Visible && col.Width > 1)
                {
                    colwidth += col.Width;
                }
            }

            colwidth++;

            // By default the frozen block is anchored to the client's right edge. A client 800
            // wide with 100 pixels of frozen columns (101 with the extra pixel) starts at 699.
            int start_x_point = this.ClientRectangle.Right - colwidth;

            int frozenleft_w_hscrollwidth = this.mColumns.TotalVisibleColumnWidth();

            // When all visible columns fit in the client, the block instead sits right after the
            // other columns. A total of 500 in an 800-wide client starts it at 500 - 101 = 399.
            if (frozenleft_w_hscrollwidth <= this.ClientRectangle.Width)
            {
                start_x_point = frozenleft_w_hscrollwidth - colwidth;
            }

            return new Rectangle(start_x_point, this.ClientRectangle.Y, colwidth, this.ClientRectangle.Height);
        }
        #endregion

        // update col visibilty, updates auto scroll properly
        //
        internal void SetColumnVisible(GridColumn col, bool visible)
        {
            // No-op when the visibility does not change. Otherwise layout and repaint happen
            // before ColumnVisibleChanged is raised.
            if (col.Visible != visible)
            {
                this.mColumns.SetColumnVisible(col, visible);
                this.LayoutColumns();
                this.DoRefresh(false);
                OnColumnVisibleChanged(new ColumnChangedEventArgs(col));
            }
        }

        internal void SetColumnWidth(GridColumn col, int width)
        {
            // No-op for an unchanged width. Otherwise only this column's layout is redone before
            // the repaint.
            if (col.Width != width)
            {
                col.SetColumnWidth(width);
                this.LayoutColumns(col);
                this.DoRefresh(false);
            }
        }

        /// <summary>
        /// Closes one update batch. Paint buffers are reset first unless preserverbuffer is true,
        /// but repainting only happens once the counter reaches zero.
        /// </summary>
        internal void EndUpdate(bool preserverbuffer)
        {
            mBeginUpdateCounter--;
            this.DoRefresh(preserverbuffer);
        }

        internal void DoRefresh(bool preserverbuffer)
        {
            // Refreshing from another thread throws instead of marshalling, so callers must
            // already be on the UI thread.
            if (this.InvokeRequired)
            {
                throw new ApplicationException("*** GRID REFRESH NOT ON GUI THREAD. ****");
            }

            if (!preserverbuffer)
            {
                this.ResetPaintBuffers();
                // mRefreshCells is cleared under a lock, matching other code that locks on it.
                lock (mRefreshCells)
                {
                    mRefreshCells.Clear();
                }
            }

            // Inside an update batch the buffers are still reset, but scrollbar updates and the
            // repaint wait until the counter is zero.
            if (mBeginUpdateCounter != 0)
            {
                return;
            }

            this.UpdateScrollbars();
            base.Refresh();
        }

        #region Interface
        internal void SetRowHeight(IDataRow row, int newheight)
        {
            // Negative heights are clamped to 0 before being stored in the data manager.
            if (newheight < 0) newheight = 0;
            mDataMgr.SetRowHeight(row, newheight);
            this.DoRefresh(false);
        }

        #endregion

        #region Helpers

        // test for cols in any mouse move state
        //
        private bool IsColumnInMouseState(GridColumn col)
        {
            bool retval = false;

            // Only the sizing and moving states refer to a column. Every other mouse state returns
            // false.
            switch (mMouseState)
            {
                case MouseState.SizingColumn: retval = (mDragSizeColumn == col); break;
                case MouseState.MovingColumn: retval = (mDragMoveColumn == col); break;
            }

            return retval;
        }
        #endregion
    }
}
