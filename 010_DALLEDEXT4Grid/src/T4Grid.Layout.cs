using System;
using System.Collections.Generic;
using System.Drawing;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Column layout, cell text and cell style of the grid.
    /// </summary>
    public partial class T4Grid
    {
        /// <summary>
        /// Width of the group indent left of the cells: one group row height per grouped column
        /// when rows are grouped (RowGrouping) with IndentGroups on, else 0.
        /// </summary>
        internal int GetRowIndent()
        {
            if (mGroupMode != GroupMode.RowGrouping || !mIndentGroups)
            {
                return 0;
            }
            return mDataMgr.GroupedColumns.Length * mGroupRowHeight;
        }

        /// <summary>
        /// The scrollable (not frozen, visible, non-zero width) columns that show in a view of the
        /// given width scrolled to scrollpos. On return scrollpos is the content offset of the first
        /// column returned (the one under scrollpos).
        /// </summary>
        internal GridColumn[] GetScrollableDisplayColumns(ref int scrollpos, int width)
        {
            List<GridColumn> result = new List<GridColumn>();
            int start = 0;
            int first = scrollpos;
            bool found = false;
            foreach (GridColumn col in mColumns)
            {
                if (!col.Visible || col.FixedLocation != ColumnFixedLocation.None || col.Width <= 0)
                {
                    continue;
                }
                if (start + col.Width > scrollpos)
                {
                    if (!found)
                    {
                        found = true;
                        first = start;
                    }
                    if (start >= scrollpos + width)
                    {
                        break;
                    }
                    result.Add(col);
                }
                start += col.Width;
            }
            if (found)
            {
                scrollpos = first;
            }
            return result.ToArray();
        }

        /// <summary>
        /// The columns as they are drawn now, left to right: the left frozen columns after the row
        /// header, the scrolled columns that show, then the right frozen columns. Cells of scrolled
        /// columns sit right of the group indent; the header of the first one also covers the indent.
        /// </summary>
        internal RenderColumn[] GetRenderColumns()
        {
            List<RenderColumn> result = new List<RenderColumn>();

            int x = ClientRectangle.X + (mRowHeaderVisible ? mRowHeaderWidth : 0);
            foreach (GridColumn col in mLeftFrozenColumns)
            {
                if (!col.Visible || col.Width <= 1) continue;
                Range<int> bounds = Range.Of(x, x + col.Width);
                result.Add(new RenderColumn(col, bounds, bounds));
                x += col.Width;
            }

            Rectangle scrollable = GetScrollableRect();
            int indent = GetRowIndent();
            int left = scrollable.X + indent;
            int right = left + scrollable.Width;
            int scrollpos = HorizontalScrollPosition;
            GridColumn[] cols = GetScrollableDisplayColumns(ref scrollpos, scrollable.Width);
            int cx = left + scrollpos - HorizontalScrollPosition;
            bool firstcol = true;
            foreach (GridColumn col in cols)
            {
                Range<int> cellbounds = Range.Of(cx, cx + col.Width);
                Range<int> hdrbounds = firstcol ? Range.Of(Math.Min(scrollable.X, cx), cx + col.Width) : cellbounds;
                if (cellbounds.End > left && cellbounds.Start < right)
                {
                    result.Add(new RenderColumn(col, hdrbounds, cellbounds));
                    firstcol = false;
                }
                cx += col.Width;
            }

            if (mRightFrozenColumns.Count > 0)
            {
                int rx = GetRightFrozenColumnRect().X;
                foreach (GridColumn col in mRightFrozenColumns)
                {
                    if (!col.Visible || col.Width <= 1) continue;
                    Range<int> bounds = Range.Of(rx, rx + col.Width);
                    result.Add(new RenderColumn(col, bounds, bounds));
                    rx += col.Width;
                }
            }

            return result.ToArray();
        }

        /// <summary>
        /// The text a cell shows: the row's value at the column's data index formatted by the
        /// column's format type and string, then passed through CustomFormatCellDisplayText.
        /// </summary>
        internal string FormattedCellValue(IDataRow row, GridColumn col)
        {
            string value = string.Empty;
            object rawvalue = row[col.DataIndex];
            if (rawvalue != null)
            {
                try
                {
                    switch (col.FormatType)
                    {
                        case FormatType.DateTime:
                            value = col.FormatString != string.Empty ? string.Format(col.FormatString, rawvalue) : string.Format("{0:G}", rawvalue);
                            break;
                        case FormatType.Numeric:
                        case FormatType.Other:
                            value = col.FormatString != string.Empty ? string.Format(col.FormatString, rawvalue) : string.Format("{0}", rawvalue);
                            break;
                        default:
                            value = string.Format("{0}", rawvalue);
                            break;
                    }
                }
                catch (FormatException e)
                {
                    Tracing.ErrorTrace("T4Grid.FormattedCellValue(), Error: Column format string or value caused a FormatException: {0}", e);
                    value = "<error>";
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("T4Grid.FormattedCellValue(), Error: Formatting failed with exception: {0}", e);
                    value = "<error>";
                }
            }

            CustomFormatTextEventArgs args = new CustomFormatTextEventArgs(new GridRow(this, row), col, rawvalue, value);
            OnCustomFormatCellDisplayText(args);
            return args.FormattedValue;
        }

        /// <summary>
        /// The style a cell is drawn with: grid and row styles, CustomRowStyle, the column's style,
        /// the selected-row style (unless the cell has focus), then CustomCellStyle.
        /// </summary>
        internal Style GetCellRenderingStyle(IDataRow row, GridColumn col)
        {
            Style rowstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["Row"]);
            GridRow gridrow = new GridRow(this, row);
            OnCustomRowStyle(new CustomRowStyleEventArgs(gridrow, rowstyle));

            bool selected = mSelectedRows.Contains(row);
            bool focused = mFocusMode == FocusMode.CellFocus && mFocusedRow == row && mFocusedColumn == col;

            Style cellstyle = new Style("", rowstyle, col.Style);
            if (selected && !focused)
            {
                cellstyle = new Style("", cellstyle, (Style)mStyleCollection["SelectedRow"]);
            }
            if (focused)
            {
                cellstyle = new Style("", cellstyle, (Style)mStyleCollection["Focused"]);
            }

            OnCustomCellStyle(new CustomCellStyleEventArgs(gridrow, col, cellstyle, focused, selected));
            return cellstyle;
        }
    }
}
