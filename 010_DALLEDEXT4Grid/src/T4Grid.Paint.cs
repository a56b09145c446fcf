/*
 * Paints the grid into a back buffer and then copies it to the screen in one step. The rows are
 * painted first and the column header after them, so the header covers the top. Each cell, header
 * and group row is first offered to its CustomDraw or format event, and default drawing runs only
 * if no handler marks it handled. Mouse input goes first to the registered controllers. Otherwise
 * it drives one state at a time: a press records a header column or a selection anchor, moves
 * extend the selection or start a column size or move, and the release sorts, ends the drag or
 * starts an edit. Key input moves the focus or opens the editor on the focused cell.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Controllers;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Painting and mouse handling of the grid: column header, row headers, group rows and the
    /// cells of the rows in view, each through its CustomDraw event first; clicks select rows,
    /// sort by header, size columns and toggle groups.
    /// </summary>
    public partial class T4Grid
    {
        /// <summary>
        /// Header column under a left press that has not yet become a drag. It is set on press and
        /// cleared on release or when a drag starts, so only a press and release without a drag
        /// sorts.
        /// </summary>
        private GridColumn mHeaderDownColumn;
        /// <summary>
        /// X position of that press, kept so a later column move starts from where the press
        /// happened.
        /// </summary>
        private int mHeaderDownX;

        protected override void OnPaint(PaintEventArgs e)
        {
            // The buffer is created on first paint and sized to the ClientRectangle at that
            // moment.
            if (mBackBuffer == null)
            {
                mBackBuffer = mBufferContext.Allocate(e.Graphics, ClientRectangle);
            }
            Graphics g = mBackBuffer.Graphics;

            // The Tag a PrePaint handler sets is handed back in PostPaint, so state can pass
            // between the two events of one paint.
            PrePaintEventArgs pre = new PrePaintEventArgs();
            OnPrePaint(pre);

            using (GraphicsCache gc = new GraphicsCache())
            {
                // The whole client area is cleared first, so any space not covered by rows or
                // headers shows the workspace color.
                g.FillRectangle(gc.GetBrush(GridAppWorkspace), ClientRectangle);
                RenderColumn[] columns = GetRenderColumns();
                PaintRows(g, gc, columns);
                // The header is painted after the rows and so stays on top of them.
                PaintColumnHeader(g, gc, columns);
                PaintScrollbars(g, gc);
            }

            // PostPaint gets the screen Graphics after the buffer is rendered, so handlers draw
            // over the finished grid.
            mBackBuffer.Render(e.Graphics);
            OnPostPaint(new PostPaintEventArgs(e.Graphics, pre.Tag));
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // Everything is painted in OnPaint.
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            // The back buffer is sized to the client area when it is allocated, so the paint
            // buffers are reset on every size change.
            ResetPaintBuffers();
        }

        private void PaintColumnHeader(Graphics g, GraphicsCache gc, RenderColumn[] columns)
        {
            if (!mColumnHeaderVisible)
            {
                return;
            }

            // The Grid style is merged with the ColumnHeader style; the corner cell and every
            // header cell start from this merged style.
            Style headerstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["ColumnHeader"]);
            if (mRowHeaderVisible)
            {
                Rectangle corner = new Rectangle(ClientRectangle.X, ClientRectangle.Y, mRowHeaderWidth, mColumnHeaderHeight);
                g.FillRectangle(gc.GetBackgroundBrush(headerstyle), corner);
                g.DrawRectangle(gc.GetPen(ColumnHeaderBorderColor), corner);
            }

            foreach (RenderColumn rc in columns)
            {
                // The cell width is the span of the column's header bounds, and the height is the
                // fixed header height.
                Rectangle rect = new Rectangle(rc.HeaderXBounds.Start, ClientRectangle.Y, Types.Range.Diff(rc.HeaderXBounds), mColumnHeaderHeight);
                // The column's own HeaderStyle is layered over the shared header style for this
                // cell only.
                Style style = new Style("", headerstyle, rc.Column.HeaderStyle);
                CustomDrawHeaderCellEventArgs args = new CustomDrawHeaderCellEventArgs(this, rc.Column, rect, style, g, gc, false);
                OnCustomDrawColumnHeaderCell(args);
                if (!args.Handled)
                {
                    args.DrawCellBackground();
                    args.DrawCellBorder();
                    args.DrawCellContents();
                    args.DrawSortGylph();
                }
            }
        }

        private void PaintRows(Graphics g, GraphicsCache gc, RenderColumn[] columns)
        {
            // The row area is the client area minus the header strip when the header is visible.
            Rectangle area = new Rectangle(ClientRectangle.X, ClientRectangle.Y + (mColumnHeaderVisible ? mColumnHeaderHeight : 0),
                                           ClientRectangle.Width, ClientRectangle.Height - (mColumnHeaderVisible ? mColumnHeaderHeight : 0));
            if (area.Height <= 0)
            {
                return;
            }

            // GetDisplayRows takes the scroll position by ref and may move it to where the first
            // returned row begins. The difference then shifts that row up. For example, scroll 50
            // with the row starting at 40 gives y = area.Top - 10, so the row shows partly.
            int offset = VerticalScrollPosition;
            IDataRow[] rows = mDataMgr.GetDisplayRows(ref offset, area.Height);
            int y = area.Top + (offset - VerticalScrollPosition);

            // Clipping to the row area keeps a partly scrolled top row from drawing under the
            // header. The saved state restores the clip for the header pass.
            GraphicsState state = g.Save();
            g.SetClip(area);
            int levels = mDataMgr.GroupedColumns.Length;
            foreach (IDataRow row in rows)
            {
                // Rows starting below the area are not drawn, so the loop stops at the first one.
                if (y > area.Bottom)
                {
                    break;
                }
                // Rows with no grouped height take no space and are skipped.
                if (row.GroupedHeight <= 0)
                {
                    continue;
                }

                int datatop = y;
                // A row that starts a group gets one header for each level from its StartsGroup to
                // the deepest level, stacked above its cells. For example, StartsGroup 1, 3 levels
                // and a group row height of 20 draw headers at levels 1 and 2, and the cells start
                // 40 lower.
                if (mGroupMode == GroupMode.RowGrouping && row.StartsGroup >= 0)
                {
                    for (int level = row.StartsGroup; level < levels; level++)
                    {
                        int indent = mIndentGroups ? level * mGroupRowHeight : 0;
                        Rectangle grouprect = new Rectangle(area.X + indent, datatop, area.Width - indent, mGroupRowHeight);
                        PaintGroupRow(g, gc, row, level, grouprect, area);
                        datatop += mGroupRowHeight;
                    }
                }

                // Cells are drawn only if the grouped height left after the headers still holds
                // the row's own height. For example, GroupedHeight 60 minus 40 of headers leaves
                // 20, which fits a row of height 20. A row whose grouped height holds only headers
                // shows just those headers.
                if (y + row.GroupedHeight - datatop >= row.Height)
                {
                    PaintRowCells(g, gc, row, columns, datatop);
                }
                y += row.GroupedHeight;
            }
            g.Restore(state);
        }

        private void PaintRowCells(Graphics g, GraphicsCache gc, IDataRow row, RenderColumn[] columns, int top)
        {
            GridRow gridrow = new GridRow(this, row);
            // One selection lookup per row serves the row header and every cell.
            bool selected = mSelectedRows.Contains(row);

            if (mRowHeaderVisible)
            {
                Style rhstyle = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["RowHeader"]);
                // The row header sits at the left client edge with the row's own height.
                Rectangle rhrect = new Rectangle(ClientRectangle.X, top, mRowHeaderWidth, row.Height);
                CustomDrawRowHeaderCellEventArgs rh = new CustomDrawRowHeaderCellEventArgs(this, row, rhrect, rhstyle, g, gc, selected, false);
                OnCustomDrawRowHeaderCell(rh);
                if (!rh.Handled)
                {
                    rh.DrawCellBackground();
                    rh.DrawCellBorder();
                    rh.DrawCellContents();
                }
            }

            foreach (RenderColumn rc in columns)
            {
                GridColumn col = rc.Column;
                Rectangle rect = new Rectangle(rc.CellXBounds.Start, top, Types.Range.Diff(rc.CellXBounds), row.Height);
                // Style and formatted text are computed before the event, so a handler sees and
                // can change what default drawing would use.
                Style style = GetCellRenderingStyle(row, col);
                string text = FormattedCellValue(row, col);
                CustomDrawGridCellEventArgs args = new CustomDrawGridCellEventArgs(this, gridrow, col, text,
                    selected ? CellFlags.Selected : CellFlags.None, false, style, g, gc, rect, null);
                OnCustomDrawGridCell(args);
                if (args.Handled)
                {
                    continue;
                }

                args.DrawCellBackground();
                args.DrawCellBorder();
                object value = row[col.DataIndex];
                // With editing enabled and a CheckBoxEditor column, a bool or CheckState value is
                // drawn as a check box instead of text.
                if (mEditMode != EditMode.EditOff && col.ColumnEditor is CheckBoxEditor && (value is bool || value is CheckState))
                {
                    // A bool maps to Checked or Unchecked; any other value is already a
                    // CheckState.
                    CheckState check = value is bool b ? (b ? CheckState.Checked : CheckState.Unchecked) : (CheckState)value;
                    Rectangle cbrect = rect;
                    // The check box is drawn one pixel lower than the cell.
                    cbrect.Offset(0, 1);
                    CheckBoxEditor.DrawItem(g, cbrect, check, false);
                }
                else
                {
                    args.DrawCellContents();
                }
            }
        }

        private void PaintGroupRow(Graphics g, GraphicsCache gc, IDataRow row, int level, Rectangle rect, Rectangle area)
        {
            GridRow gridrow = new GridRow(this, row);
            Style style = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["GroupRow"]);
            // Handlers get the same Style instance that is later used for drawing, so changes they
            // make take effect.
            OnCustomGroupRowStyle(new CustomGroupRowStyleEventArgs(mDataMgr, gridrow, level, style));

            GroupRowCollapsibleEventArgs collapsible = new GroupRowCollapsibleEventArgs(mDataMgr, gridrow, level);
            RaiseGroupRowCollapsible(collapsible);

            GridColumn col = mDataMgr.GroupedColumns[level];
            string value = FormattedCellValue(row, col);
            // The default group text is the column caption, a colon and the formatted value. The
            // format event can replace it, and only its FormattedValue is drawn.
            CustomFormatGroupRowTextEventArgs format = new CustomFormatGroupRowTextEventArgs(mDataMgr, gridrow, level, value, col.Caption + ": " + value);
            RaiseCustomFormatGroupRowText(format);

            // The collapse glyph box is a square one pixel inside the left end of the group row,
            // with a side of the row height minus 2.
            Rectangle collapserect = new Rectangle(rect.Left + 1, rect.Top + 1, rect.Height - 2, rect.Height - 2);
            // The indent strip is as wide as the row is tall and runs from the row's bottom edge
            // down to the bottom of the row area.
            Rectangle indentrect = new Rectangle(rect.Left, rect.Bottom - 1, rect.Height, area.Bottom - rect.Bottom + 1);
            // Text begins after the glyph square and is inset by the style margins on every side.
            Rectangle textrect = new Rectangle(style.MarginLeft + rect.X + rect.Height, style.MarginTop + rect.Y,
                                               rect.Width - (style.MarginLeft + style.MarginRight + rect.Height),
                                               rect.Height - (style.MarginTop + style.MarginBottom));

            CustomDrawGroupRowEventArgs args = new CustomDrawGroupRowEventArgs(this, mDataMgr, gridrow, level, format.FormattedValue,
                                                                               style, g, gc, rect, collapserect, textrect, indentrect);
            RaiseCustomDrawGroupRow(args);
            if (args.Handled)
            {
                return;
            }
            args.DrawGroupRowBackgroundAndBorders();
            // The collapse glyph is drawn only if the collapsible event leaves DrawCollapseGlyph
            // set.
            if (collapsible.DrawCollapseGlyph)
            {
                args.DrawExpandCollapseGlyph();
            }
            args.DrawGroupRowText();
        }

        private bool ControllersHandle(Handles which, MouseEventArgs e)
        {
            // Controllers are asked in registration order, and the first one that returns Handled
            // ends the search. Null entries and controllers not flagged for this event are
            // skipped.
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller == null || !controller.Handles.HasFlag(which)) continue;
                // Any event other than MouseDown or MouseMove goes to MouseUp.
                HandlerResult result = which == Handles.MouseDown ? controller.MouseDown(e)
                                     : which == Handles.MouseMove ? controller.MouseMove(e)
                                     : controller.MouseUp(e);
                if (result == HandlerResult.Handled) return true;
            }
            return false;
        }

        protected override void OnMouseDown2(MouseEventArgs e)
        {
            base.OnMouseDown2(e);
            // The grid takes focus before anything else, so keyboard navigation follows a click.
            Focus();
            // Controllers see every button; the grid's own handling below is for the left button
            // only.
            if (ControllersHandle(Handles.MouseDown, e) || e.Button != MouseButtons.Left)
            {
                return;
            }

            HitInfo hit = ComputeHitInfo(e.Location);
            if (hit.InColumnHeader)
            {
                // A press on a sizing handle starts a resize. Any other header press only records
                // the column, and the release or a later move decides between sort and move.
                if (mColumnSizingEnabled && TestColumnSizingHandle(e.X, hit))
                {
                    BeginColumnDragSize(e.X, hit);
                }
                else
                {
                    mHeaderDownColumn = hit.Column;
                    mHeaderDownX = e.X;
                }
                return;
            }

            if (hit.Row == null)
            {
                return;
            }

            if (hit.OnGroupCollapseButton)
            {
                CollapseGroup(hit.Row.DataRow, hit.GroupHeaderLevel);
                return;
            }

            if (hit.InGroupHeader)
            {
                // A left click elsewhere on a group header goes to the grid's owner, with the
                // header's bounds as PaintGroupRow draws them.
                if (e.Button == MouseButtons.Left)
                {
                    int level = hit.GroupHeaderLevel;
                    int indent = mIndentGroups ? level * mGroupRowHeight : 0;
                    // The header's top is the row's top less the scroll, plus the header strip and
                    // one group row height for each level between where the row starts its groups
                    // and this level. For example, RowTop 100, scroll 40, header 24, StartsGroup 0
                    // and level 1 with 20 px group rows give 104.
                    int top = ClientRectangle.Y + (mColumnHeaderVisible ? mColumnHeaderHeight : 0) + hit.RowTop - VerticalScrollPosition + (level - hit.Row.StartsGroup) * mGroupRowHeight;
                    OnGroupHeaderRowClick(new GroupHeaderRowClickEventArgs(mDataMgr, hit.Row, level, e.Location,
                                                                           new Rectangle(ClientRectangle.X + indent, top, ClientRectangle.Width - indent, mGroupRowHeight)));
                }
                return;
            }

            // The press selects without drag, and the row and column are stored so the release can
            // tell if it landed on the same cell.
            SelectRow(hit.Row.DataRow, hit.Column, false);
            mMouseDownRow = hit.Row.DataRow;
            mMouseDownColumn = hit.Column;
            // From here, moves with the left button extend the selection as a drag.
            mMouseState = MouseState.SelectingRows;
        }

        protected override void OnMouseMove2(MouseEventArgs e)
        {
            base.OnMouseMove2(e);
            if (ControllersHandle(Handles.MouseMove, e))
            {
                return;
            }

            if (mMouseState == MouseState.SizingColumn)
            {
                UpdateColumnDragSizePosition(e.X);
                return;
            }

            if (mMouseState == MouseState.MovingColumn)
            {
                UpdateColumnDragMove(e.X);
                return;
            }

            // A header pressed and dragged a few pixels starts moving the column.
            if (mHeaderDownColumn != null && mColumnDragEnabled && e.Button == MouseButtons.Left && Math.Abs(e.X - mHeaderDownX) > 4)
            {
                mHeaderDownColumn = null;
                BeginColumnDragMove(mHeaderDownX);
                return;
            }

            HitInfo hit = ComputeHitInfo(e.Location);
            if (mMouseState == MouseState.SelectingRows && e.Button == MouseButtons.Left)
            {
                // Group headers are skipped while dragging a selection; only data rows extend it.
                if (hit.Row != null && !hit.InGroupHeader)
                {
                    SelectRow(hit.Row.DataRow, hit.Column, true);
                }
                return;
            }

            // When no drag is under way, the cursor shows a split over a column sizing handle.
            Cursor = hit.InColumnHeader && mColumnSizingEnabled && TestColumnSizingHandle(e.X, hit) ? Cursors.VSplit : Cursors.Default;
        }

        protected override void OnMouseUp2(MouseEventArgs e)
        {
            base.OnMouseUp2(e);
            if (ControllersHandle(Handles.MouseUp, e))
            {
                return;
            }

            if (mMouseState == MouseState.SizingColumn)
            {
                EndColumnDragSize(e.X);
                return;
            }

            if (mMouseState == MouseState.MovingColumn)
            {
                EndColumnDragMove(e.X);
                return;
            }

            if (mMouseState == MouseState.SelectingRows)
            {
                mMouseState = MouseState.None;
                // The selection drag ends before the edit check, so the editor opens with the
                // mouse state already cleared.
                EndSelectRows();
                // With EditOnInput, an edit starts when press and release hit the focused cell.
                HitInfo up = ComputeHitInfo(e.Location);
                // An edit starts only if the press and the release were on the same cell, the mode
                // is EditOnInput and that cell holds the focus.
                if (up.Row != null && up.Row.DataRow == mMouseDownRow && up.Column == mMouseDownColumn &&
                    mEditMode == EditMode.EditOnInput && mFocusedRow == mMouseDownRow && mFocusedColumn == mMouseDownColumn)
                {
                    BeginEditCell();
                }
                // The stored press cell is cleared in every case, so the next release compares
                // against a fresh press.
                mMouseDownRow = null;
                mMouseDownColumn = null;
                return;
            }

            GridColumn down = mHeaderDownColumn;
            mHeaderDownColumn = null;
            if (down != null && mAllowUserSorting)
            {
                HitInfo hit = ComputeHitInfo(e.Location);
                if (hit.InColumnHeader && hit.Column == down)
                {
                    // Ascending becomes Descending; any other direction, including none, becomes
                    // Ascending.
                    SortDirection dir = down.SortDirection == SortDirection.Ascending ? SortDirection.Descending : SortDirection.Ascending;
                    // The Ctrl state at release is passed to SortColumn as keep.
                    bool keep = (Control.ModifierKeys & Keys.Control) != 0;
                    SortColumn(down, dir, keep);
                }
            }
        }

        protected override bool IsInputKey(Keys keyData)
        {
            // The key code is masked out of keyData, so arrows with modifiers also count as input
            // keys. The arrows then reach OnKeyDown instead of being taken for focus changes.
            switch (keyData & Keys.KeyCode)
            {
                case Keys.Up:
                case Keys.Down:
                case Keys.Left:
                case Keys.Right:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        /// <summary>A cell has the focus: the editor opens there.</summary>
        private bool HasFocusedCell => mFocusedRow != null && mFocusedColumn != null;

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // While an editor is open, keys belong to the editor and the grid ignores them.
            if (e.Handled || IsEditing)
            {
                return;
            }
            switch (e.KeyCode)
            {
                case Keys.Down: MoveToNextRow(); break;
                case Keys.Up: MoveToPreviousRow(); break;
                case Keys.PageDown: MoveToNextPage(); break;
                case Keys.PageUp: MoveToPreviousPage(); break;
                case Keys.Right: MoveToNextColumn(); break;
                case Keys.Left: MoveToPreviousColumn(); break;
                case Keys.F2:
                case Keys.Enter:
                    // F2 and Enter do nothing when editing is off or no cell has focus, but they
                    // are still marked handled.
                    if (mEditMode != EditMode.EditOff && HasFocusedCell) BeginEditCell();
                    break;
                default:
                    // Keys not listed here return without setting Handled, so they go on to other
                    // handling.
                    return;
            }
            e.Handled = true;
        }

        /// <summary>
        /// In EditOnInput mode a typed character opens the focused cell's editor; a text editor
        /// starts with that character. With no cell focused (a grid given the keyboard before any
        /// click) there is nothing to edit.
        /// </summary>
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            base.OnKeyPress(e);
            // Control characters such as Enter, Tab and Backspace never start an edit.
            if (e.Handled || IsEditing || mEditMode != EditMode.EditOnInput || char.IsControl(e.KeyChar) || !HasFocusedCell)
            {
                return;
            }
            BeginEditCell();
            // The typed character replaces the text box content, and the caret goes after it so
            // typing continues from there.
            if (mActiveEditor != null && mActiveEditor.Editor.Control is TextBoxBase box)
            {
                box.Text = e.KeyChar.ToString();
                box.SelectionStart = box.Text.Length;
            }
            e.Handled = true;
        }
    }
}
