using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Grid.Printing
{
    #region GridPrintDocument

    /// <summary>
    /// GridPrintDocument handles printing the contents of a grid
    /// </summary>    
    internal class GridPrintDocument : PrintDocument
    {
        #region Private fields

        private PrintStyles mDocStyles;
        private PrintDocFitting mDocFitting;
        private ArrayList mColumns = new ArrayList();
        private ArrayList mRows = new ArrayList();
        private T4Grid mGrid;
        private DataManager mDataMgr;

        private int mColumnHeaderHeight;
        private int mPrintWidth = 0;
        private int mCurrentPage = 0;
        private int mCurrentRow = 0;
        private string mTitle = "";

        #endregion

        #region Constructor

        /// <summary>
        /// Creates an instance of a GridPrintDocument
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="datamgr"></param>
        /// <param name="docrows"></param>
        /// <param name="docfitting"></param>
        /// <param name="colhdrheight"></param>
        /// <param name="styles"></param>
        internal GridPrintDocument(T4Grid grid, DataManager datamgr, PrintDocRows docrows, PrintDocFitting docfitting, int colhdrheight, PrintStyles styles, string title)
        {
            // NewPages fitting is swapped for Truncate here, so the rest of the class only ever
            // sees Truncate or Shrink.
            if (docfitting == PrintDocFitting.NewPages)
            {
                System.Diagnostics.Trace.WriteLine("PrintDocFitting.NewPages has not yet been implemented.");
                docfitting = PrintDocFitting.Truncate;
            }

            mGrid = grid;
            mDataMgr = datamgr;
            mColumnHeaderHeight = colhdrheight;
            mDocStyles = styles;
            mDocFitting = docfitting;

            // Only visible columns are kept, and mPrintWidth is their summed width; Shrink later
            // divides the page width by this total.
            foreach (GridColumn col in mGrid.Columns)
            {
                if (col.Visible == true)
                {
                    mColumns.Add(col);
                    mPrintWidth += col.Width;
                }
            }

            // Any other PrintDocRows value leaves mRows empty, which prints a single page holding
            // only the column header.
            if (docrows == PrintDocRows.VisibleRows)
            {
                foreach (GridRow row in mGrid.Rows.VisibleRows)
                {
                    mRows.Add(row.DataRow);
                }
            }
            else if (docrows == PrintDocRows.SelectedRows)
            {
                foreach (GridRow row in mGrid.SelectedRows())
                {
                    mRows.Add(row.DataRow);
                }
            }

            mTitle = title;
        }

        #endregion

        #region Overridden methods        

        /// <summary>
        /// Overridden to handle BeginPrint
        /// </summary>
        /// <param name="e">Event arguments</param>
        protected override void OnBeginPrint(System.Drawing.Printing.PrintEventArgs e)
        {
            // Page and row counters are reset at the start of every print job, so the same
            // document can be printed or previewed more than once.
            base.OnBeginPrint(e);

            // Reset the information used in printing the pages
            mCurrentPage = 0;
            mCurrentRow = 0;
        }

        /// <summary>
        /// Overridden to handle EndPrint event
        /// </summary>
        /// <param name="e">Event argumens</param>
        protected override void OnEndPrint(System.Drawing.Printing.PrintEventArgs e)
        {
            base.OnEndPrint(e);
                        
            // Reset the information used in printing the pages
            mCurrentPage = 0;
            // Resetting again at the end leaves the document ready for a later preview or print
            // that starts straight from OnPrintPage.
            mCurrentRow = 0;
        }

        /// <summary>
        /// Overridden to handle actual printing
        /// </summary>
        /// <param name="e">Event arguments</param>
        protected override void OnPrintPage(System.Drawing.Printing.PrintPageEventArgs e)
        {
            base.OnPrintPage(e);

            // if fitting has been set to truncate then calculation the truncation of columns here
            if (mCurrentPage == 0 && mDocFitting == PrintDocFitting.Truncate)
            {
                ArrayList truncatedcols = new ArrayList(mColumns);
                mColumns.Clear();
                mPrintWidth = 0;

                foreach (GridColumn col in truncatedcols)
                {
                    // Columns are dropped from the first one that overflows, not just skipped.
                    // With margin width 700 and widths 300, 300, 200, 50, only the first two are
                    // kept, even though the 50 would still fit.
                    if (mPrintWidth + col.Width > e.MarginBounds.Width)
                    {
                        break;
                    }

                    mColumns.Add(col);
                    mPrintWidth += col.Width;
                }
            }
            
            // create a cache of graphics objects that will be used during the print process
            using (GraphicsCache gc = new GraphicsCache())
            {
                // save the graphics settings
                GraphicsState gs = e.Graphics.Save();

                // move the origin for this page, so that all printing begins there
                e.Graphics.TranslateTransform((float)e.MarginBounds.X, (float)e.MarginBounds.Y);

                Rectangle printarea = new Rectangle(0, 0, e.MarginBounds.Width, e.MarginBounds.Height);

                // Shrink scales the whole page by margin width / total width, for example 700 /
                // 1400 = 0.5. The logical print area then doubles to keep filling the physical
                // margins, and tables that already fit are never enlarged.
                if (mDocFitting == PrintDocFitting.Shrink)
                {
                    float scale = (float)e.MarginBounds.Width / (float)mPrintWidth;

                    if (scale < 1F)
                    {
                        e.Graphics.ScaleTransform(scale, scale);
                        printarea = new Rectangle(0, 0, (int)((float)e.MarginBounds.Width / scale), (int)((float)e.MarginBounds.Height / scale));
                    }
                    else
                    {
                        scale = 1F;
                    }
                }

                // this is the remaining area on the page used to print rows
                int bottom = printarea.Height;

                // this is where the vertical postion is for the current row
                int top = 0;
                // The column header is printed on every page, and its height comes off the space
                // left for rows.
                PrintColumnHeader(e.Graphics, gc, 0, top);
                top += mColumnHeaderHeight;
                bottom -= mColumnHeaderHeight;

                if (mRows.Count > 0)
                {
                    // buffer up the rows in order to print the maximum number possible on each page
                    ArrayList pagerows = new ArrayList();
                    int pageheight = 0;

                    // The fit test looks at the row at mCurrentRow before it is taken, so a row
                    // taller than the remaining space waits for the next page. A single row taller
                    // than a whole empty page is still taken as the first row of its page, and is
                    // cut off at the page edge.
                    DataRow row = mRows[mCurrentRow] as DataRow;

                    while ((mCurrentRow < mRows.Count) && (row.GroupedHeight <= bottom || pagerows.Count == 0))
                    {
                        row = mRows[mCurrentRow] as DataRow;

                        pagerows.Add(row);
                        pageheight += row.GroupedHeight;
                        bottom -= row.GroupedHeight;
                        mCurrentRow++;

                        if (mCurrentRow < mRows.Count)
                        {
                            // Look ahead to the next row so the loop condition tests the height of
                            // the row that would be added next.
                            row = mRows[mCurrentRow] as DataRow;
                        }
                    }

                    Rectangle pagerect = new Rectangle(0, top, printarea.Width, printarea.Height - top);
                    // Rows are drawn in logical coordinates after the header, still inside the
                    // margin translation and any shrink scale.
                    PrintPageRows(e.Graphics, pagerect, (DataRow[])pagerows.ToArray(typeof(DataRow)));
                }

                // The page number is increased before the footer is drawn, so the first page
                // prints as "Page 1".
                mCurrentPage++;

                // The header and footer are drawn after Restore, in page coordinates, so they are
                // never scaled or shifted by the margin transform.
                e.Graphics.Restore(gs);

                // restore the page to its' original state
                // calculate header and footer
                Rectangle pageheader = new Rectangle(e.MarginBounds.Left,
                                                     e.PageBounds.Top,
                                                     e.MarginBounds.Width,
                                                     e.MarginBounds.Top - e.PageBounds.Top - 4);
                PrintPageHeader(e.Graphics, gc, pageheader, mTitle);

                Rectangle pagefooter = new Rectangle(e.MarginBounds.Left,
                                                     e.MarginBounds.Bottom + 4,
                                                     e.MarginBounds.Width,
                                                     e.PageBounds.Bottom - e.MarginBounds.Bottom - 4);
                PrintPageFooter(e.Graphics, gc, pagefooter);

                // Printing continues while rows remain; Truncate keeps the columns chosen on page
                // 1 for later pages.
                if (mCurrentRow < mRows.Count)
                {
                    e.HasMorePages = true;
                }
                else
                {
                    e.HasMorePages = false;
                }
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Prints the currentpage header
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="gc">The graphics cache to use</param>
        /// <param name="rect">The rectangle to paint into</param>
        private void PrintPageHeader(Graphics g, GraphicsCache gc, Rectangle rect, string text)
        {
            // get the style information
            Font stringFont = gc.GetFont(mDocStyles.Grid, mGrid.Font);

            // This StringFormat is built fresh and registered with the cache, so it is disposed
            // together with the page's GraphicsCache.
            StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
            gc.Add(sf); // register this object for later cleanup

            sf.Alignment = StringAlignment.Center;
            sf.LineAlignment = StringAlignment.Center;

            g.DrawString(text, stringFont, Brushes.Black, rect, sf);
        }

        /// <summary>
        /// Prints the current page footer
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="gc">The graphics cache to use</param>
        /// <param name="rect">The rectangle to paint into</param>
        private void PrintPageFooter(Graphics g, GraphicsCache gc, Rectangle footerrect)
        {
            // get the style information
            Font stringFont = gc.GetFont(mDocStyles.Grid, mGrid.Font);

            StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
            gc.Add(sf); // register this object for later cleanup

            sf.Alignment = StringAlignment.Center;
            sf.LineAlignment = StringAlignment.Center;

            string pagetext = string.Format("Page {0}", mCurrentPage);
            g.DrawString(pagetext, stringFont, Brushes.Black, footerrect, sf);
        }

        /// <summary>
        /// Prints the column header for each page
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="left">The left side of where to begin printing the columns</param>
        /// <param name="top">The top of where to begine printing the columns</param>
        private void PrintColumnHeader(Graphics g, GraphicsCache gc, int left, int top)
        {
            // store the graphics state in order to restore it when done
            GraphicsState gs = g.Save(); 

            // create base stuff
            Style gridstyle = mDocStyles.Grid;
            // The header style is built by layering: grid style, then document column-header
            // style, then each column's own header style.
            Style columnheaderstyle = new Style("", gridstyle, mDocStyles.ColumnHeader);

            // draw all of the cells in the header
            for (int i = 0; i < mColumns.Count; i++)
            {
                GridColumn col = mColumns[i] as GridColumn;
                Rectangle cellrect = new Rectangle(left, top, col.Width, mColumnHeaderHeight);

                // create final style for column
                Style headerstyle = new Style("", columnheaderstyle, col.HeaderStyle);                

                // print cell
                PrintColumnHeaderCell(g, gc, col, cellrect, headerstyle);
                left += col.Width;
            }

            // restore the graphics state
            g.Restore(gs);            
        }

        /// <summary>
        /// Print a single cell in the column header
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="col">The grid column to print this cell for</param>
        /// <param name="rect">The location to print at</param>
        private void PrintColumnHeaderCell(Graphics g, GraphicsCache gc, GridColumn col, Rectangle rect, Style style)
        {
            // store the graphics state in order to restore it when done
            GraphicsState gs = g.Save();

            // get graphics objects
            Pen pen = gc.GetPen(mGrid.GridlineColor);

            // get the proper brush
            Brush bgbrush = gc.GetBackgroundBrush(style);

            // draw the background only
            g.FillRectangle(bgbrush, rect.X, rect.Y, rect.Width, rect.Height);
            // The border is always drawn here, whatever the grid's GridLines setting is.
            g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);

            Rectangle textarea = new Rectangle(style.MarginLeft + rect.X,
                                               style.MarginTop + rect.Y,
                                               rect.Width - (style.MarginLeft + style.MarginRight),
                                               rect.Height - (style.MarginTop + style.MarginBottom));

            // setup string printing
            Font stringFont = gc.GetFont(style, mGrid.Font);
            Brush stringBrush = gc.GetForegroundBrush(style);
            StringFormat sf = gc.GetStringFormat(style, col.Caption);
            sf.Trimming = StringTrimming.None;
 
            // One pixel is added above and below the text area so descenders are not clipped by
            // the cell edge.
            textarea.Inflate(0, 1);

            g.DrawString(col.Caption, stringFont, stringBrush, textarea, sf);

            // Sort arrows are skipped on very narrow columns, because the arrow takes up the
            // rightmost 11 pixels of the cell.
            if (col.Width > 10)
            {
                // Draw arrow for head cells with sort
                if (col.SortDirection == SortDirection.Descending)
                {
                    GraphicsPath arrow = new GraphicsPath();
                    gc.Add(arrow);

                    arrow.AddLine(rect.Right - 10, rect.Y + 4, rect.Right - 5, rect.Y + 4);
                    arrow.AddLine(rect.Right - 5, rect.Y + 4, rect.Right - 8, rect.Y + 7);
                    arrow.AddLine(rect.Right - 8, rect.Y + 7, rect.Right - 10, rect.Y + 4);
                    g.FillPath(SystemBrushes.ControlDark, arrow);

                }
                else if (col.SortDirection == SortDirection.Ascending)
                {
                    GraphicsPath arrow = new GraphicsPath();
                    gc.Add(arrow);

                    arrow.AddLine(rect.Right - 11, rect.Y + 8, rect.Right - 5, rect.Y + 8);
                    arrow.AddLine(rect.Right - 5, rect.Y + 8, rect.Right - 8, rect.Y + 4);
                    arrow.AddLine(rect.Right - 8, rect.Y + 4, rect.Right - 11, rect.Y + 8);
                    g.FillPath(SystemBrushes.ControlDark, arrow);
                }
            }

            g.Restore(gs);
        }

        private void PrintPageRows(Graphics g, Rectangle pagerect, DataRow[] rows)
        {
            GraphicsState gs = g.Save();

            // if indenting the groups then set up for that
            int indentsize = mGrid.GetRowIndent();

            Style gridstyle = mDocStyles.Grid;
            Style rowstyle = new Style("", gridstyle, mDocStyles.Row);
            Style groupstyle = new Style("", gridstyle, mDocStyles.GroupHeader);
            // Merge groups are keyed by GroupId and only live for this page, so a merged cell that
            // runs across a page break is drawn again on the next page.
            Hashtable mergegroups = new Hashtable();

            int top = pagerect.Top;

            using (GraphicsCache gc = new GraphicsCache())
            {
                foreach (DataRow row in rows)
                {
                    // skip hidden rows
                    if (row.GroupedHeight == 0)
                    {
                        continue;
                    }

                    GraphicsState rgs = g.Save();

                    // calculate the row style based on datarow
                    Style finalstyle = (Style)rowstyle.Clone();
                    // Each row gets its own clone of the row style, so changes made by a
                    // CustomRowStyle handler do not carry over to later rows.
                    CustomRowStyleEventArgs rse = new CustomRowStyleEventArgs(new GridRow(mGrid, row), finalstyle, true);                   
                    mGrid.RaiseCustomRowStyle(rse);

                    int left = pagerect.Left;
                    // top tracks the row's outer position, and originaltop moves down past any
                    // group header rows drawn above the cells.
                    int originaltop = top;

                    // draw the first group row if it starts off a group
                    if ((mGrid.GroupMode == GroupMode.RowGrouping) &&
                        (row.StartsGroup >= 0))
                    {
                        GraphicsState ggs = g.Save();
                        // Group rows are clipped to the page rectangle, since the indent strips
                        // below them reach to the page bottom.
                        g.SetClip(pagerect);

                        int groupwidth = mPrintWidth;

                        // print all group rows starting with this one
                        for (int lvl = row.StartsGroup; lvl < mDataMgr.GroupedColumns.Length; lvl++)
                        {
                            int groupleftindent = pagerect.Left;
                            int groupwidthindent = groupwidth;

                            if (mGrid.IndentGroups)
                            {
                                // Each level is indented by one group-row height. With a height of
                                // 20, level 2 starts 40 units in and is 40 units narrower.
                                groupleftindent += lvl * mGrid.GroupRowHeight;
                                groupwidthindent -= lvl * mGrid.GroupRowHeight;
                            }

                            Rectangle rowrect = new Rectangle(groupleftindent, originaltop, groupwidthindent, mGrid.GroupRowHeight);
                            PrintGroupRow(g, gc, groupstyle, rowrect, pagerect, row, lvl);
                            originaltop += mGrid.GroupRowHeight;
                        }

                        g.Restore(ggs);

                        // If we're not printing cell values don't bother to
                        // print anything more since they're only the group
                        // values
                        if (row.GroupedHeight == mGrid.GroupRowHeight)
                        {
                            g.Restore(rgs);
                            top += row.GroupedHeight;
                            continue;
                        }
                    }

                    foreach (GridColumn col in mColumns)
                    {
                        // don't bother drawing into cells that are unusable sizes
                        if (col.Width <= 1)
                        {
                            continue;
                        }

                        string val = mGrid.FormattedCellValue(row, col);

                        // create final cell style
                        Style finalCellStyle = new Style("", finalstyle, col.Style);

                        // raise Custom Cell Style event for this column
                        CustomCellStyleEventArgs rcsce = new CustomCellStyleEventArgs(new GridRow(mGrid, row), col,
                                                                                    finalCellStyle, false, false, true);
                        mGrid.RaiseCustomCellStyle(rcsce);

                        Rectangle rowrect = new Rectangle(left, originaltop, col.Width, row.Height);

                        // print the cell based on whether it is a merge group or normal cell
                        bool normalCell = true;
                        // In row grouping with indents, only the first printed column gives up the
                        // indent area on its left.
                        if (mGrid.GroupMode == GroupMode.RowGrouping &&
                            mGrid.IndentGroups && col == mColumns[0])
                        {
                            // shift cell and exclude the area it covers
                            rowrect = new Rectangle(left + indentsize, rowrect.Y, rowrect.Width - indentsize, rowrect.Height);
                        }
                        else if (mGrid.GroupMode == GroupMode.MergeGrouping ||
                                 mGrid.GroupMode == GroupMode.SortedMergeGrouping)
                        {
                            // In merge modes, a level of zero or more means this column takes part
                            // in merging. The first row of each group creates the record; later
                            // rows only make it taller.
                            int level = mDataMgr.Grouping.GetColumnGroupLevel(col);
                            GroupId groupId = mDataMgr.Grouping.GetGroupLevelId(row, level);

                            // Can this cell participate in a merge???
                            if (level >= 0 && !mergegroups.ContainsKey(groupId))
                            {
                                // This is a mergeable cell but no mergeable record
                                // created for it yet

                                // create a merge record for this cell
                                MergeGroup mergeGroup = new MergeGroup();
                                mergeGroup.GroupId = groupId;
                                mergeGroup.Row = row;
                                mergeGroup.Column = col;
                                mergeGroup.CellValue = val;
                                mergeGroup.CellStyle = finalCellStyle;
                                // The merge rectangle is anchored at top, not originaltop, so it
                                // starts at the row's outer top edge.
                                mergeGroup.CellRect = new Rectangle(rowrect.X,
                                                                    top, // Use full row base to anchor the mergegroup
                                                                    rowrect.Width,
                                                                    rowrect.Height);
                                mergegroups.Add(groupId, mergeGroup);
                                normalCell = false;
                            }
                            else if (level >= 0)
                            {
                                // This is a mergeable cell (and possible mergeable
                                // record created already)

                                MergeGroup mergeGroup = mergegroups[groupId] as MergeGroup;

                                // extend rectangle by height of row
                                mergeGroup.CellRect.Height += rowrect.Height;

                                // Dont draw a normal cell
                                normalCell = false;
                            }
                        }

                        if (normalCell == true)
                        {
                            // allow for cell customization
                            CellFlags cellFlags = CellFlags.None;

                            // Raise Custom Draw Grid Cell event
                            CustomDrawGridCellEventArgs cdgc = new CustomDrawGridCellEventArgs(mGrid, new GridRow(mGrid, row),
                                                                                col, val, cellFlags, false,
                                                                                finalCellStyle, g, gc, rowrect, true, false);
                            mGrid.RaiseCustomDrawGridCell(cdgc);

                            // Check if handled
                            if (!cdgc.Handled)
                            {
                                // The checkbox path is used only when editing is on and the column
                                // uses a CheckBoxEditor; the value test admits only bool.
                                object dataVal = row[col.DataIndex];

          
                                // Check value type and draw as such
                                if (mGrid.EditMode != EditMode.EditOff &&
                                    col.ColumnEditor != null && 
                                    col.ColumnEditor is CheckBoxEditor &&
                                    dataVal is bool)
                                {
                                    // draw cell background
                                    cdgc.DrawCellBackground();

                                    // draw the cell border
                                    cdgc.DrawCellBorder();

                                    // draw bool cell edit
                                    Rectangle cbrect = rowrect;

                                    // offset it by one for proper placement
                                    cbrect.Offset(0, 1);

                                    // draw unchecked checkbox into rect
                                    CheckState checkstate = CheckState.Unchecked;

                                    if (dataVal is bool)
                                    {
                                        bool value = (bool)dataVal;
                                        checkstate = value ? CheckState.Checked : CheckState.Unchecked;
                                    }
                                    else if (dataVal is CheckState)
                                    {
                                        // Set the int value based on indeterminate state
                                        CheckState value = (CheckState)dataVal;

                                        checkstate = value;
                                    }

                                    // draw the private editor graphic
                                    CheckBoxEditor.DrawItem(g, cbrect, checkstate, false);
                                }
                                else
                                {
                                    PrintGridCell(g, gc, finalCellStyle, rowrect, val);
                                }
                            }
                        }

                        left += col.Width;
                    }

                    g.Restore(rgs);
                    top += row.GroupedHeight;
                }
                
                // If we're doing merge grouping then print the merged groups
                foreach (MergeGroup group in mergegroups.Values)
                {
                    // allow for cell customization
                    CellFlags cellFlags = CellFlags.None;

                    // Raise Custom Draw Grid Cell event
                    CustomDrawGridCellEventArgs cdgc = new CustomDrawGridCellEventArgs(mGrid, new GridRow(mGrid, group.Row),
                                                                        group.Column, group.CellValue, cellFlags, false,
                                                                        group.CellStyle, g, gc, group.CellRect, true, false);
                    mGrid.RaiseCustomDrawGridCell(cdgc);

                    // Check if handled
                    if (!cdgc.Handled)
                    {
                        // This follows the same drawing rules as normal cells, but uses the merged
                        // rectangle, style and value.
                        object dataVal = group.Row[group.Column.DataIndex];

                        // Check value type and draw as such
                        if (mGrid.EditMode != EditMode.EditOff && 
                            group.Column.ColumnEditor != null && 
                            group.Column.ColumnEditor is CheckBoxEditor &&
                            dataVal is bool)
                        {
                            // draw cell background
                            cdgc.DrawCellBackground();

                            // draw the cell border
                            cdgc.DrawCellBorder();

                            // draw bool cell edit
                            Rectangle cbrect = group.CellRect;

                            // offset it by one for proper placement
                            cbrect.Offset(0, 1);

                            // draw unchecked checkbox into rect
                            CheckState checkstate = CheckState.Unchecked;

                            if (dataVal is bool)
                            {
                                bool value = (bool)dataVal;
                                checkstate = value ? CheckState.Checked : CheckState.Unchecked;
                            }
                            else if (dataVal is CheckState)
                            {
                                // Set the int value based on indeterminate state
                                CheckState value = (CheckState)dataVal;

                                checkstate = value;
                            }

                            // draw the private editor graphic
                            CheckBoxEditor.DrawItem(g, cbrect, checkstate, false);
                        }
                        else
                        {
                            PrintGridCell(g, gc, group.CellStyle, group.CellRect, group.CellValue);
                        }
                    }
                }
            }

            g.Restore(gs);
        }

        /// <summary>
        /// Print a single cell in the grid
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="rect">The location to print at</param>
        private void PrintGridCell(Graphics g, GraphicsCache gc, Style style, Rectangle rect, string value)
        {
            // store the graphics state in order to restore it when done
            GraphicsState gs = g.Save();

            // get the proper brush
            Style gridstyle = mDocStyles.Grid;
            Brush bgbrush = gc.GetBackgroundBrush(style);

            // draw the background only
            g.FillRectangle(bgbrush, rect.X, rect.Y, rect.Width, rect.Height);

            // get border color
            Pen pen = gc.GetPen(mGrid.GridlineColor);

            if (mGrid.GridLines == GridLines.Both)
            {
                g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
            }
            else if (mGrid.GridLines == GridLines.Horizontal)
            {
                g.DrawLine(pen, rect.Left, rect.Top, rect.Right, rect.Top);
                g.DrawLine(pen, rect.Left, rect.Bottom, rect.Right, rect.Bottom);
            }
            else if (mGrid.GridLines == GridLines.Vertical)
            {
                g.DrawLine(pen, rect.Left, rect.Top, rect.Left, rect.Bottom);
                g.DrawLine(pen, rect.Right, rect.Top, rect.Right, rect.Bottom);
            }
            
            Rectangle textarea = new Rectangle(style.MarginLeft + rect.X,
                                               style.MarginTop + rect.Y,
                                               rect.Width - (style.MarginLeft + style.MarginRight),
                                               rect.Height - (style.MarginTop + style.MarginBottom));

            // Text is clipped to the cell so that long values do not spill into nearby cells.
            g.SetClip(rect, CombineMode.Intersect);

            // setup string printing
            Font stringFont = gc.GetFont(style, mGrid.Font);
            Brush stringBrush = gc.GetForegroundBrush(style);
            StringFormat sf = gc.GetStringFormat(style, value);
            
            textarea.Inflate(0, 1);

            g.DrawString(value, stringFont, stringBrush, textarea, sf);

            g.Restore(gs);
        }

        /// <summary>
        /// Print a group row
        /// </summary>
        /// <param name="g">The graphics object to use</param>
        /// <param name="rect">The location of the row</param>
        /// <param name="row">The row</param>
        /// <param name="level">The level(row) within the current row that we're on</param>
        private void PrintGroupRow(Graphics g, GraphicsCache gc, Style style, Rectangle rect, Rectangle pagerect, DataRow row, int level)
        {
            // The style is cloned so that a CustomGroupRowStyle handler cannot change the shared
            // group style used for other group rows.
            Style finalstyle = (Style)style.Clone();
            CustomGroupRowStyleEventArgs cgse = new CustomGroupRowStyleEventArgs(mDataMgr, new GridRow(mGrid, row), level,
                                                                                 finalstyle, true);
            mGrid.RaiseCustomGroupRowStyle(cgse);

            bool canCollapse = true;
            bool drawCollapseGlyph = true;

            // raise event to get other values
            GroupRowCollapsibleEventArgs grce = new GroupRowCollapsibleEventArgs(mDataMgr, new GridRow(mGrid, row), level, true);
            mGrid.RaiseGroupRowCollapsible(grce);

            canCollapse = grce.CanCollapse;
            drawCollapseGlyph = grce.DrawCollapseGlyph;


            // Format the text for this group row
            GridColumn col = mDataMgr.GroupedColumns[level];

            string sVal = mGrid.FormattedCellValue(row, col);
            string groupRowText = col.Caption + ": " + sVal;

            CustomFormatGroupRowTextEventArgs cfgrte = new CustomFormatGroupRowTextEventArgs(mDataMgr, new GridRow(mGrid, row), level, sVal,
                                                                                             groupRowText, true);
            mGrid.RaiseCustomFormatGroupRowText(cfgrte);

            groupRowText = cfgrte.FormattedValue;

            // create a rectangle for the clickable arrow in the row
            Rectangle arrow = new Rectangle(rect.Left + 1, rect.Top + 1,
                                            rect.Height - 2, rect.Height - 2);

            // create rect for row indenting
            Rectangle indentrect = new Rectangle(rect.Left, rect.Bottom - 1, rect.Height, pagerect.Bottom - rect.Bottom + 1);

            // create inset text area for group rows                                               
            Rectangle textarea = new Rectangle(finalstyle.MarginLeft + rect.X + rect.Height, 
                                               finalstyle.MarginTop + rect.Y, 
                                               rect.Width - (finalstyle.MarginLeft + finalstyle.MarginRight + rect.Height),
                                               rect.Height - (finalstyle.MarginTop + finalstyle.MarginBottom));

            // check for custom drawing
            CustomDrawGroupRowEventArgs cdgr = new CustomDrawGroupRowEventArgs(mGrid, mDataMgr, new GridRow(mGrid, row), level,
                                                                                groupRowText, style, g, gc, rect, arrow, 
                                                                                textarea, indentrect, true);
            mGrid.RaiseCustomDrawGroupRow(cdgr);
            // Once a handler sets Handled, nothing else is drawn for this group row, including the
            // glyph and the indent strip.
            if (cdgr.Handled)
            {
                return;
            }

            // store the graphics state in order to restore it when done
            GraphicsState gs = g.Save();

            // get border color
            Pen pen = gc.GetPen(mGrid.GridlineColor);

            // get the proper brush
            Brush bgbrush = gc.GetBackgroundBrush(finalstyle);

            // draw the background only
            g.FillRectangle(bgbrush, rect.X, rect.Y, rect.Width, rect.Height);

            if (mGrid.GridLines == GridLines.Horizontal || mGrid.GridLines == GridLines.Both)
            {
                g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
            }

            if (mGrid.IndentGroups)
            {
                g.FillRectangle(bgbrush, indentrect.X, indentrect.Y, indentrect.Width, indentrect.Height);
                g.DrawLine(pen, indentrect.Left, indentrect.Top, indentrect.Left, indentrect.Bottom);
            }

            if (drawCollapseGlyph == true)
            {
                // get the proper brush for the rectangle
                Brush arrowbrush = canCollapse ? Brushes.White : Brushes.LightGray;
                Pen arrowrectpen = canCollapse ? SystemPens.ControlDarkDark : Pens.Gray;
                Pen arrowpen = canCollapse ? Pens.Black : Pens.Gray;

                Rectangle smallrect = new Rectangle(rect.Left, 
                                                    rect.Top, 
                                                    8, 8);

                // The 8x8 glyph box is centred vertically and inset horizontally by the same
                // amount. With a height of 20 the offset is 6.
                int adjust = (rect.Height / 2) - (smallrect.Height / 2);
                smallrect.Offset(adjust, adjust);

                // draw the arrow rect
                g.FillRectangle(arrowbrush, smallrect);
                g.DrawRectangle(arrowrectpen, smallrect);

                // the minus sign
                g.DrawLine(arrowpen, smallrect.Left + 2, smallrect.Top + 4,
                           smallrect.Right - 2, smallrect.Top + 4);

                // inside the selector, draw the + symbol only if collapsed
                if (mDataMgr.Grouping.IsCollapsed(mDataMgr.Grouping.GetGroupLevelId(row, level)))
                {
                    g.DrawLine(arrowpen, smallrect.Left + 4, smallrect.Top + 2,
                               smallrect.Left + 4, smallrect.Bottom - 2);
                }
            }

            // clip the text to the row
            g.SetClip(rect, CombineMode.Intersect);

            // setup string printing
            Font stringFont = gc.GetFont(finalstyle, mGrid.Font);
            Brush stringBrush = gc.GetForegroundBrush(finalstyle);
            StringFormat sf = gc.GetStringFormat(finalstyle, groupRowText);

            g.DrawString(groupRowText, stringFont, stringBrush, textarea, sf);

            g.Restore(gs);
        }
        #endregion

    }
    #endregion
}
