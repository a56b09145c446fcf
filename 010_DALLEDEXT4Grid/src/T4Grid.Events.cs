/*
 * Raises the grid's public and internal events, updates the grid after row add, remove and update,
 * and runs the mouse-driven sizing and moving of columns. Most events go through a matching On
 * method that calls the subscribers inside a try block, so an exception from client code is logged
 * through Tracing.ErrorTrace and the grid carries on. Several of those methods first offer the
 * event args to each registered GridController whose Handles flags include that event, and they
 * stop at the first controller that returns Handled. Column sizing and column moving share
 * mMouseState so that only one mouse operation runs at a time. Both draw a two-pixel inverted
 * guide line with GDI, and drawing it a second time at the same place erases it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using System.Security;

using DALLEDEX.T4Grid.WinAPI;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.Controllers;

using Rectangle = System.Drawing.Rectangle;
using Point = System.Drawing.Point;
using static DALLEDEX.T4Grid.DefaultGridStyles;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// Represents a Grid control.
    /// </summary>
    public partial class T4Grid : ThemeScrollControl, IStyleableGrid
    {

        #region Internal Event Callers

        /// <summary>
        /// Internal entry point so that other classes in the assembly can reach the protected style
        /// hook. It only forwards, so any controller dispatch and exception logging happen in
        /// OnCustomCellStyle.
        /// </summary>
        internal void RaiseCustomCellStyle(CustomCellStyleEventArgs e)
        {
            OnCustomCellStyle(e);
        }

        internal void RaiseCustomDrawGridCell(CustomDrawGridCellEventArgs e)
        {
            OnCustomDrawGridCell(e);
        }

        internal void RaiseCustomGroupRowStyle(CustomGroupRowStyleEventArgs e)
        {
            OnCustomGroupRowStyle(e);
        }

        /// <summary>
        /// OnGroupRowCollapsible is already internal, so this forwarder gives callers a Raise-named
        /// entry point for the same behaviour.
        /// </summary>
        internal void RaiseGroupRowCollapsible(GroupRowCollapsibleEventArgs e)
        {
            OnGroupRowCollapsible(e);
        }

        internal void RaiseCustomFormatGroupRowText(CustomFormatGroupRowTextEventArgs e)
        {
            OnCustomFormatGroupRowText(e);
        }
        internal void RaiseCustomDrawGroupRow(CustomDrawGroupRowEventArgs e)
        {
            OnCustomDrawGroupRow(e);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets a DisplayBufferMode value indicating the display buffering mode used.
        /// </summary>
        DisplayBufferMode BufferMode
        {
            // Fixed value with no setter, so the grid always reports double buffering whatever the
            // other display settings are.
            get { return DisplayBufferMode.DoubleBuffered; }
        }

        #endregion

        /// <summary>
        /// Registered controllers get the first chance: the first one that returns Handled
        /// suppresses both the controllers after it and the public EndAddRow event. Null entries in
        /// the controller list are skipped.
        /// </summary>
        protected void OnEndAddRow(AsyncCompletionEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller != null && controller.Handles.HasFlag(Handles.EndAddRow))
                {
                    if (controller.EndAddRow(e) == HandlerResult.Handled)
                        return;
                }
            }

            if (EndAddRow != null)
            {
                // An exception from a subscriber is logged and swallowed, so DoAddRow still goes
                // on to adjust the scroll position and refresh.
                try
                {
                    EndAddRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnEndAddRow(), Error: EndAddRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Unlike the add-row path, this goes straight to subscribers and gives registered
        /// controllers no chance to handle it.
        /// </summary>
        protected void OnEndUpdateRow(AsyncCompletionEventArgs e)
        {
            if (EndUpdateRow != null)
            {
                try
                {
                    EndUpdateRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnEndUpdateRow(), Error: EndUpdateRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnEndRemoveRow(AsyncCompletionEventArgs e)
        {
            if (EndRemoveRow != null)
            {
                try
                {
                    EndRemoveRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnEndRemoveRow(), Error: EndRemoveRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        public event T4Grid.PanicEventHandler Panic;

        /// <summary>
        /// Notifies subscribers of a grid panic condition. An exception thrown by a handler is only
        /// traced, so raising Panic never throws back into the caller.
        /// </summary>
        protected void OnPanic(PanicEventArgs e)
        {
            if (Panic != null)
            {
                try
                {
                    Panic(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnPanic(), Error: Panic - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// The refresh runs after the handlers whether or not there are subscribers and whether or
        /// not one throws, so a selection change always leads to a repaint. Each call passes a new
        /// EventArgs instance.
        /// </summary>
        protected void OnSelectionChanged()
        {
            if (SelectionChanged != null)
            {
                try
                {
                    SelectionChanged(this, new EventArgs());
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnSelectionChanged(), Error: SelectionChanged - Client handler raised exception during event call. {0}", ex);
                }
            }

            // The refresh comes after the handlers so that any state they change, such as styles
            // or selection, shows up in the same repaint.
            DoRefresh(true);
        }

        /// <summary>
        /// Per-row styling hook with no controller dispatch. Handlers change the passed args, which
        /// the caller reads back after this returns.
        /// </summary>
        protected void OnCustomRowStyle(CustomRowStyleEventArgs e)
        {
            if (CustomRowStyle != null)
            {
                try
                {
                    CustomRowStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomRowStyle(), Error: CustomRowStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// These three completion events are raised by DoAddRow, DoUpdateRow and DoRemoveRow, each
        /// with the affected row wrapped in a new GridRow.
        /// </summary>
        public event T4Grid.AsyncCompletionEventHandler EndAddRow;
        public event T4Grid.AsyncCompletionEventHandler EndUpdateRow;
        public event T4Grid.AsyncCompletionEventHandler EndRemoveRow;

        public event T4Grid.CustomRowStyleEventHandler CustomRowStyle;
        public event T4Grid.CustomCellStyleEventHandler CustomCellStyle;
        public event T4Grid.CustomFormatTextEventHandler CustomFormatCellDisplayText;
        public event T4Grid.CustomDrawGroupRowEventHandler CustomDrawGroupRow;
        public event T4Grid.CustomFormatGroupRowTextEventHandler CustomFormatGroupRowText;
        public event T4Grid.CustomGroupRowStyleEventHandler CustomGroupRowStyle;
        public event T4Grid.GroupRowCollapsibleEventHandler GroupRowCollapsible;
        public event EventHandler<GroupRowCollapseToggledEventArgs> GroupRowCollapseToggle;
        public event EventHandler<GroupHeaderRowClickEventArgs> GroupHeaderRowClick;
        public event T4Grid.CustomDrawGridCellEventHandler CustomDrawGridCell;
        public event T4Grid.CustomFilterEventHandler CustomFilterRow;
        public event T4Grid.CustomSortEventHandler CustomSortRows;

        public event System.EventHandler SelectionChanged;

        public event T4Grid.RowCountChangedEventHandler RowCountChanged;
        public event T4Grid.CustomGridCellEditorEventHandler CustomGridCellEditor;
        public event T4Grid.EditValueChangedEventHandler EditValueChanged;
        public event T4Grid.EditValueCommittedEventHandler EditValueCommitted;

        public event T4Grid.ColumnChangedEventHandler ColumnVisibleChanged;
        public event T4Grid.ColumnChangedEventHandler ColumnWidthChanged;

        public event T4Grid.ScrollPositionChangedEventHandler ScrollPositionChanged;

        public event EventHandler FilterSortChanged;
        public event T4Grid.DataFlushCompleteEventHandler DataFlushComplete;

        public event EventHandler<CustomDrawHeaderCellEventArgs> CustomDrawColumnHeaderCell;
        public event EventHandler<CustomDrawRowHeaderCellEventArgs> CustomDrawRowHeaderCell;
        public event EventHandler<PrePaintEventArgs> PrePaint;
        public event EventHandler<PostPaintEventArgs> PostPaint;
        public event EventHandler<CustomBestFitColumnWidthEventArgs> CustomBestFitColumnWidth;
        public event EventHandler<CustomBestFitRowHeightEventArgs> CustomBestFitRowHeight;
        /// <summary>
        /// Internal, so only code in this assembly can subscribe. OnOffsetRow raises it only when
        /// no registered controller reports the offset as Handled.
        /// </summary>
        internal event EventHandler<RowOffsetEventArgs> OffsetRow;
        public event EventHandler<CustomizeGridEditorEventArgs> CustomizeGridEditor;

        /// <summary>
        /// Declared static, so a subscription applies to every grid instance and lasts until it is
        /// explicitly removed, not just for the life of one grid.
        /// </summary>
        public static event System.EventHandler<CustomizeGridEditorEventArgs> GlobalCustomizeGridEditor;

        /// <summary>
        /// Controllers that declare CustomCellStyle are asked in list order, and the first Handled
        /// result skips the rest and the public event. Unlike some other dispatch loops here, this
        /// one does not test entries for null.
        /// </summary>
        protected void OnCustomCellStyle(CustomCellStyleEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller.Handles.HasFlag(Handles.CustomCellStyle))
                {
                    if (controller.CustomCellStyle(e) == HandlerResult.Handled)
                        return;
                }
            }

            if (CustomCellStyle != null)
            {
                try
                {
                    CustomCellStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomCellStyle(), Error: CustomCellStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomFormatCellDisplayText(CustomFormatTextEventArgs e)
        {
            if (CustomFormatCellDisplayText != null)
            {
                try
                {
                    CustomFormatCellDisplayText(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomFormatCellDisplayText(), Error: CustomFormatCellDisplayText - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomDrawGroupRow(CustomDrawGroupRowEventArgs e)
        {
            if (CustomDrawGroupRow != null)
            {
                try
                {
                    CustomDrawGroupRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomDrawGroupRow(), Error: CustomDrawGroupRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomFormatGroupRowText(CustomFormatGroupRowTextEventArgs e)
        {
            if (CustomFormatGroupRowText != null)
            {
                try
                {
                    CustomFormatGroupRowText(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomFormatGroupRowText(), Error: CustomFormatGroupRowText - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomGroupRowStyle(CustomGroupRowStyleEventArgs e)
        {
            if (CustomGroupRowStyle != null)
            {
                try
                {
                    CustomGroupRowStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomGroupRowStyle(), Error: CustomGroupRowStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Internal rather than protected, so group row code elsewhere in the assembly calls it
        /// directly as well as through RaiseGroupRowCollapsible.
        /// </summary>
        internal void OnGroupRowCollapsible(GroupRowCollapsibleEventArgs e)
        {
            if (GroupRowCollapsible != null)
            {
                try
                {
                    GroupRowCollapsible(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnGroupRowCollapsible(), Error: GroupRowCollapsible - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        internal void OnGroupCollapseToggle(GroupRowCollapseToggledEventArgs e)
        {
            if (GroupRowCollapseToggle != null)
            {
                try
                {
                    GroupRowCollapseToggle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnGroupCollapseToggle(), Error: GroupCollapseToggle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        internal void OnGroupHeaderRowClick(GroupHeaderRowClickEventArgs e)
        {
            if (GroupHeaderRowClick != null)
            {
                try
                {
                    GroupHeaderRowClick(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnGroupHeaderRowClick(), Error: Event handler caused an unhandled exception: {0}", ex);
                }
            }
        }

        protected void OnCustomDrawGridCell(CustomDrawGridCellEventArgs e)
        {
            if (CustomDrawGridCell != null)
            {
                try
                {
                    CustomDrawGridCell(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomDrawGridCell(), Error: CustomDrawGridCell - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomFilterRow(CustomFilterEventArgs e)
        {
            if (CustomFilterRow != null)
            {
                try
                {
                    CustomFilterRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomFilterRow(), Error: CustomFilterRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomSortRows(CustomSortEventArgs e)
        {
            if (CustomSortRows != null)
            {
                try
                {
                    CustomSortRows(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomSortRows(), Error: CustomSortRows - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnRowCountChanged(RowCountChangedEventArgs e)
        {
            if (RowCountChanged != null)
            {
                try
                {
                    RowCountChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnRowCountChanged(), Error: RowCountChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnCustomGridCellEditor(CustomGridCellEditorEventArgs e)
        {
            if (CustomGridCellEditor != null)
            {
                try
                {
                    CustomGridCellEditor(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomGridCellEditor(), Error: CustomGridCellEditor - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnEditValueChanged(GridEditorEventArgs e)
        {
            if (EditValueChanged != null)
            {
                try
                {
                    EditValueChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnEditValueChanged(), Error: EditValueChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnEditValueCommitted(GridEditorEventArgs e)
        {
            if (EditValueCommitted != null)
            {
                try
                {
                    EditValueCommitted(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnEditValueCommitted(), Error: EditValueCommitted - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnColumnVisibleChanged(ColumnChangedEventArgs e)
        {
            if (ColumnVisibleChanged != null)
            {
                try
                {
                    ColumnVisibleChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnColumnVisibleChanged(), Error: ColumnVisibleChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnColumnWidthChanged(ColumnChangedEventArgs e)
        {
            if (ColumnWidthChanged != null)
            {
                try
                {
                    ColumnWidthChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnColumnWidthChanged(), Error: ColumnWidthChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Scroll changes are offered to controllers that declare ScrollPositionChanged before
        /// public subscribers see them. A Handled result hides the change from the
        /// ScrollPositionChanged event entirely.
        /// </summary>
        protected void OnScrollPositionChanged(ScrollPositionChangedEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller != null && controller.Handles.HasFlag(Handles.ScrollPositionChanged))
                {
                    if (controller.ScrollPositionChanged(e) == HandlerResult.Handled)
                        return;
                }
            }

            if (ScrollPositionChanged != null)
            {
                try
                {
                    ScrollPositionChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnScrollPositionChanged(), Error: ScrollPositionChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        internal void OnFilterSortChanged(EventArgs e)
        {
            if (FilterSortChanged != null)
            {
                try
                {
                    FilterSortChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnFilterSortChanged(), Error: FilterSortChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        internal void OnDataFlushComplete(DataFlushCompleteEventArgs e)
        {
            if (DataFlushComplete != null)
            {
                try
                {
                    DataFlushComplete(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnDataFlushComplete(), Error: DataFlushComplete - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        internal void OnCustomDrawColumnHeaderCell(CustomDrawHeaderCellEventArgs e)
        {
            if (CustomDrawColumnHeaderCell != null)
            {
                try
                {
                    CustomDrawColumnHeaderCell(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomDrawColumnHeaderCell(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// When a controller handles the drawing, e.Handled is set here so the caller sees the cell
        /// as drawn. When a subscriber runs instead, e.Handled is whatever that subscriber leaves
        /// in it.
        /// </summary>
        internal void OnCustomDrawRowHeaderCell(CustomDrawRowHeaderCellEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller != null && controller.Handles.HasFlag(Handles.CustomDrawRowHeaderCell))
                {
                    if (controller.CustomDrawRowHeaderCell(e) == HandlerResult.Handled)
                    {
                        e.Handled = true;
                        return;
                    }
                }
            }

            if (CustomDrawRowHeaderCell != null)
            {
                try
                {
                    CustomDrawRowHeaderCell(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomDrawRowHeaderCell(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        internal void OnPrePaint(PrePaintEventArgs e)
        {
            if (PrePaint != null)
            {
                try
                {
                    PrePaint(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnPrePaint(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        internal void OnPostPaint(PostPaintEventArgs e)
        {
            if (PostPaint != null)
            {
                try
                {
                    PostPaint(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnPostPaint(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        internal void OnCustomBestFitColumnWidth(CustomBestFitColumnWidthEventArgs e)
        {
            if (CustomBestFitColumnWidth != null)
            {
                try
                {
                    CustomBestFitColumnWidth(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomBestFitColumnWidth(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        internal void OnCustomBestFitRowHeight(CustomBestFitRowHeightEventArgs e)
        {
            if (CustomBestFitRowHeight != null)
            {
                try
                {
                    CustomBestFitRowHeight(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnCustomBestFitRowHeight(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Row offsets go to controllers first, and the internal OffsetRow event is only a
        /// fallback. As in OnCustomCellStyle, controller entries are not tested for null.
        /// </summary>
        internal void OnOffsetRow(RowOffsetEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller.Handles.HasFlag(Handles.OffsetRow))
                {
                    if (controller.OffsetRow(e) == HandlerResult.Handled)
                        return;
                }
            }

            if (OffsetRow != null)
            {
                try
                {
                    OffsetRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnOffsetRow(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// There is no public event behind this: only controllers can change the render order, and
        /// if none handles it the args come back unchanged.
        /// </summary>
        internal void OnCustomRowRenderOrder(CustomRowRenderOrderEventArgs e)
        {
            foreach (GridController controller in mRegisteredControllers)
            {
                if (controller.Handles.HasFlag(Handles.CustomRowRenderOrder))
                {
                    if (controller.CustomRowRenderOrder(e) == HandlerResult.Handled)
                        return;
                }
            }
        }

        public event EventHandler<ColumnChangedEventArgs> ColumnDragMoved;

        internal void OnColumnDragMoved(ColumnChangedEventArgs e)
        {
            if (ColumnDragMoved != null)
            {
                try
                {
                    ColumnDragMoved(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.OnColumDragMoved(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Any open editor is closed before the row appears, then completion is announced, then the
        /// view is kept steady. Under stable scrolling, a visible new row that sorts at or before
        /// the current top display row pushes the content down. The method therefore scrolls
        /// forward by that row's height. For example, with the top row at scroll position 100 and a
        /// 20-pixel row inserted above it, the view moves to 120 and the old top row stays at the
        /// top.
        /// </summary>
        internal void DoAddRow(IDataRow row)
        {
            EndGridEdit(false);

            AsyncCompletionEventArgs eventargs = new AsyncCompletionEventArgs(new GridRow(this, row));
            OnEndAddRow(eventargs);

            // Stable positioning applies with bottom-up scrolling, with ScrollBehavior.Stable, or
            // with StableSelected only while at least one row is selected.
            if (mBottomUpScrolling || mScrollBehavior == ScrollBehavior.Stable || (mScrollBehavior == ScrollBehavior.StableSelected && mSelectedRows.Count > 0))
            {
                // A filtered row takes up no display space, so adding one leaves the scroll
                // position as it is.
                if (!mDataMgr.IsRowFiltered(row))
                {
                    // The scroll position is passed by reference and only one row is asked for, to
                    // find the row currently shown at the top. If no rows come back, no scrolling
                    // happens.
                    int index = VerticalScrollPosition;
                    IDataRow[] rows = mDataMgr.GetDisplayRows(ref index, 1);
                    if (rows.Length > 0)
                    {
                        IDataRow toprow = rows[0];
                        int comp = mDataMgr.CompareRows(row, toprow);
                        // A result of zero also scrolls, so a row that compares equal to the top
                        // row is treated as inserted above it.
                        if (comp <= 0)
                            ScrollVerticalBy(row.Height, ScrollDirection.Forward);
                    }
                }
            }

            DoRefresh(false);
        }

        /// <summary>
        /// The removed row is taken out of the current selection, the previous selection and the
        /// focus, where the focused column is cleared too, before anything else. Because selection
        /// is cleaned first, removing the only selected row makes the StableSelected condition
        /// false for this same removal. The scroll correction here reverses by the row's height,
        /// and it runs before the EndRemoveRow event, whereas DoAddRow raises its event first.
        /// </summary>
        internal void DoRemoveRow(IDataRow row)
        {
            EndGridEdit(false);

            if (mSelectedRows.Contains(row))
            {
                mSelectedRows.Remove(row);
            }

            if (mOldSelection.Contains(row))
            {
                mOldSelection.Remove(row);
            }

            // Clearing the focused column along with the row leaves no focus cell that points at a
            // row no longer in the grid.
            if (mFocusedRow != null && row == mFocusedRow)
            {
                mFocusedRow = null;
                mFocusedColumn = null;
            }

            int index = VerticalScrollPosition;
            if (mBottomUpScrolling || mScrollBehavior == ScrollBehavior.Stable || (mScrollBehavior == ScrollBehavior.StableSelected && mSelectedRows.Count > 0))
            {
                IDataRow[] rows = mDataMgr.GetDisplayRows(ref index, 1);

                if (rows.Length > 0)
                {
                    IDataRow toprow = rows[0];
                    int comp = mDataMgr.CompareRows(row, toprow);
                    // Mirror of the add case: if the removed row sorted at or before the top
                    // display row, the content moves up by its height. For example, removing a
                    // 20-pixel row above a top row at position 120 scrolls back to 100.
                    if (comp <= 0)
                        ScrollVerticalBy(row.Height, ScrollDirection.Reverse);
                }
            }

            AsyncCompletionEventArgs eventargs = new AsyncCompletionEventArgs(new GridRow(this, row));
            OnEndRemoveRow(eventargs);

            DoRefresh(false);
        }

        /// <summary>
        /// An update does not close the editor or move the scroll position. It announces
        /// completion, drops the row's cached render buffer so the next paint rebuilds it from the
        /// new data, and refreshes.
        /// </summary>
        internal void DoUpdateRow(IDataRow row)
        {
            AsyncCompletionEventArgs eventargs = new AsyncCompletionEventArgs(new GridRow(this, row));
            OnEndUpdateRow(eventargs);

            if (mRowBuffers.Contains(row))
                mRowBuffers.Remove(row);

            DoRefresh(true);
        }

        /// <summary>
        /// Raises the RowCountChanged event.
        /// </summary>
        /// <param name="totalrows">Number of rows in data model.</param>
        /// <param name="displayrows">Number of rows displayed in grid.</param>
        internal void OnRowCountChanged(int totalrows, int displayrows)
        {
            // Convenience overload that packs the total row count and the displayed row count into
            // event args for the protected raiser.
            OnRowCountChanged(new RowCountChangedEventArgs(totalrows, displayrows));
        }

        /// <summary>
        /// With no subscriber, the incoming filter state is returned and no args are created.
        /// Otherwise the result is whatever Filtered holds after the handlers run, including when a
        /// handler threw and the exception was logged.
        /// </summary>
        internal bool CustomFilterGridRow(GridRow row, bool filterstate)
        {
            if (CustomFilterRow != null)
            {
                CustomFilterEventArgs eventargs = new CustomFilterEventArgs(row, filterstate);
                OnCustomFilterRow(eventargs);
                return eventargs.Filtered;
            }
            else
                return filterstate;
        }

        /// <summary>
        /// Same pattern as filtering: the built-in comparison result passes through unless a
        /// CustomSortRows subscriber changes CompareResult. groupcompare is forwarded so handlers
        /// can tell group ordering from row ordering.
        /// </summary>
        internal int CustomCompareRows(IDataRow row1, IDataRow row2, int compresult, bool groupcompare)
        {
            if (CustomSortRows != null)
            {
                CustomSortEventArgs eventargs = new CustomSortEventArgs(new GridRow(this, row1), new GridRow(this, row2), compresult, groupcompare);
                OnCustomSortRows(eventargs);
                return eventargs.CompareResult;
            }
            else
                return compresult;
        }

        /// <summary>
        /// Throws away every cached paint surface: the per-row buffers are cleared, and both back
        /// buffers are disposed and set to null. The null-conditional calls let this run when a
        /// buffer was never created.
        /// </summary>
        private void ResetPaintBuffers()
        {
            mRowBuffers.Clear();

            mBackBuffer?.Dispose();
            mBackBuffer = null;

            mBackBuffer2?.Dispose();
            mBackBuffer2 = null;
        }

        /// <summary>
        /// Reports whether x is over a column sizing grip in the header. A grip is within 3 pixels
        /// of a header edge, because Math.Abs(...) &lt; 4 accepts distances from 0 to 3. For
        /// example, with a header ending at 200, any x from 197 to 203 hits the right-edge grip. A
        /// left-edge hit counts only when some render column comes before the hit column, because
        /// that edge then belongs to the previous column.
        /// </summary>
        private bool TestColumnSizingHandle(int x, HitInfo hit)
        {
            if (hit.InColumnHeader && hit.Column != null)
            {
                if (Math.Abs(x - hit.ColumnHeaderBounds.End) < 4)
                    return true;
                else if (Math.Abs(x - hit.ColumnHeaderBounds.Start) < 4)
                {
                    RenderColumn[] cols = GetRenderColumns();
                    RenderColumn prev = null;

                    // Walks the render columns in order and keeps the last one seen before the hit
                    // column. prev stays null when the hit column is first.
                    for (int i = 0; i < cols.Length; ++i)
                    {
                        // The object casts force a reference comparison, so an == overload on the
                        // column type cannot affect the match.
                        if ((object)cols[i].Column == (object)hit.Column)
                            break;
                        else
                            prev = cols[i];
                    }
                    if (prev != null)
                        return true;
                    else
                        return false;
                }
                else
                    return false;
            }
            return false;
        }
        /// <summary>
        /// Initializes the grid column sizing operation.
        /// </summary>
        /// <param name="x">Mouse x-position.</param>
        /// <param name="hit">Routine expects the specified HitInfo to be the result of being hit tested with x on the mouse down event</param>
        private void BeginColumnDragSize(int x, HitInfo hit)
        {
            // Sizing starts only when no other mouse operation is active, x is not negative, and
            // the hit is on a header column. This is the same edge test as TestColumnSizingHandle.
            // A right-edge grip sizes the hit column, and a left-edge grip sizes the previous
            // render column. mDragSizeColumnEdge records the left cell edge of the column being
            // sized, which later acts as the minimum line position and the base for the new width.
            if (mMouseState != MouseState.None)
                return;
            if (x < 0) 
                return;
            if (!hit.InColumnHeader || hit.Column == null)
                return;

            if (Math.Abs(x - hit.ColumnHeaderBounds.End) < 4)
            {
                mDragSizeColumn = hit.Column;
                mDragSizeColumnEdge = hit.ColumnCellBounds.Start;
            }
            else if (Math.Abs(x - hit.ColumnHeaderBounds.Start) < 4)
            {
                RenderColumn[] cols = GetRenderColumns();
                RenderColumn prev = null;

                for (int i = 0; i < cols.Length; ++i)
                {
                    if ((object)cols[i].Column == (object)hit.Column)
                        break;
                    else
                        prev = cols[i];
                }
                if (prev != null)
                {
                    mDragSizeColumn = prev.Column;
                    mDragSizeColumnEdge = prev.CellXBounds.Start;
                }
            }
            // mDragSizeColumn is only non-null here if an edge matched, which relies on
            // EndColumnDragSize clearing it after every drag.
            if (mDragSizeColumn != null)
            {
                mMouseState = MouseState.SizingColumn;
                // The grid is repainted before the first guide line is drawn. Passing x here draws
                // the line at the grab point.
                DoRefresh(true);
                UpdateColumnDragSizePosition(x);
            }
        }

        private void UpdateColumnDragSizePosition(int x)
        {
            // A Graphics object is created for each call and disposed afterwards, so mouse-move
            // handlers can call this without a paint event.
            using (System.Drawing.Graphics g = CreateGraphics())
            {
                UpdateColumnDragSizePosition(g, x);
            }
        }

        /// <summary>
        /// mDragSizeCurrPosition is stored in content coordinates: for columns that are not fixed
        /// it includes the horizontal scroll offset, and that offset is subtracted again before
        /// drawing. The old line is drawn a second time to erase it, then a new one is drawn at x.
        /// For example, with a scroll offset of 50 and x of 300, the stored value is 350, and the
        /// next call erases at 350 - 50 = 300. A negative x only erases and sets the stored
        /// position to -1.
        /// </summary>
        private void UpdateColumnDragSizePosition(System.Drawing.Graphics g, int x)
        {
            int x1 = mDragSizeCurrPosition - (mDragSizeColumn.FixedLocation == ColumnFixedLocation.None ? HorizontalScrollPosition : 0);
            Point pos = new Point(x1, ClientRectangle.Top);
            if (mDragSizeCurrPosition >= 0)
            {
                pos.Offset(-1, 0);
                Rectangle rc = new Rectangle(pos, new Size(2, ClientRectangle.Height));
                IntPtr dc = g.GetHdc();
                // R2_NOT inverts the destination pixels, so the same two-pixel rectangle drawn
                // twice restores the original image. The previous raster mode is put back before
                // the device context is released.
                int rop = Gdi32.SetROP2(dc, Gdi32.R2_NOT);
                Gdi32.Rectangle(dc, rc.Left, rc.Top, rc.Right, rc.Bottom);
                Gdi32.SetROP2(dc, rop);
                g.ReleaseHdc(dc);
            }

            if (x >= 0)
            {
                x1 = mDragSizeCurrPosition - (mDragSizeColumn.FixedLocation == ColumnFixedLocation.None ? HorizontalScrollPosition : 0);
                // x2 is the left edge of the column being sized, in client coordinates. Clamping x
                // to it keeps the line from passing that edge. For example, with the edge at 100,
                // no scroll and x at 80, the line is drawn at 100.
                int x2 = mDragSizeColumnEdge - (mDragSizeColumn.FixedLocation == ColumnFixedLocation.None ? HorizontalScrollPosition : 0);

                if (x < x2)
                    x = x2;
                mDragSizeCurrPosition = x + (mDragSizeColumn.FixedLocation == ColumnFixedLocation.None ? HorizontalScrollPosition : 0);
                pos = new Point(x, ClientRectangle.Top);
                pos.Offset(-1, 0);
                Rectangle rc = new Rectangle(pos, new Size(2, ClientRectangle.Height));
                IntPtr dc = g.GetHdc();
                int rop = Gdi32.SetROP2(dc, Gdi32.R2_NOT);
                Gdi32.Rectangle(dc, rc.Left, rc.Top, rc.Right, rc.Bottom);
                Gdi32.SetROP2(dc, rop);
                g.ReleaseHdc(dc);
            }
            else
                mDragSizeCurrPosition = -1;
        }

        /// <summary>
        /// The guide line is erased first in every case, and the mouse state returns to None. An x
        /// of -1 means the drag was cancelled and the width is left alone. Otherwise the width is x
        /// - edge + 1, with a minimum of 1: with the edge at 100 and x at 180 that gives 81, and an
        /// x left of the edge gives 1.
        /// </summary>
        private void EndColumnDragSize(int x)
        {
            if (mMouseState != MouseState.SizingColumn)
                return;

            UpdateColumnDragSizePosition(-1);
            mMouseState = MouseState.None;

            // Cancelled.
            if ( x == -1 )
            {
                // Do nothing.
            }
            else
            {
                GetScrollableRect();
                mDragSizeCurrPosition = x;

                int w = mDragSizeCurrPosition - mDragSizeColumnEdge + 1;

                mDragSizeColumn.SetLayoutWidth(Math.Max(1, w));
                // When all columns share one width, the dragged column's resulting width is pushed
                // to every column. Otherwise only the layout from this column onward is recomputed
                // and repainted.
                if (mAllColumnsSameWidth)
                    SyncronizeColumnWidths(mDragSizeColumn.Width);
                else
                {
                    LayoutColumns(mDragSizeColumn);
                    DoRefresh(false);
                }

                // Subscribers are notified in both branches, after the new width has been applied.
                OnColumnWidthChanged(new ColumnChangedEventArgs(mDragSizeColumn));
            }

            // Resetting these fields marks that no sizing drag is in progress. BeginColumnDragSize
            // depends on mDragSizeColumn being null so that it can tell whether a grip was found.
            mDragSizeCurrPosition = -1;
            mDragSizeColumnEdge = -1;
            mDragSizeColumn = null;
        }

        /// <summary>
        /// The hit test uses y = 1, the top pixel row of the client area, so only the horizontal
        /// position decides which column is picked up. The guide line is drawn before the state
        /// changes to MovingColumn, and the grid is then refreshed.
        /// </summary>
        private void BeginColumnDragMove(int x)
        {
            if (mMouseState != MouseState.None)
                return;

            HitInfo hit = ComputeHitInfo(x, 1);

            if (hit.Column == null)
                return;

            mDragMoveColumn = hit.Column;
            UpdateColumnDragMove(x);
            mMouseState = MouseState.MovingColumn;
            DoRefresh(true);
        }

        private void UpdateColumnDragMove(int x)
        {
            using (System.Drawing.Graphics g = CreateGraphics())
            {
                UpdateColumnDragMove(g, x);
            }
        }

        /// <summary>
        /// Finds the column under x and snaps the guide line to whichever of its header edges is
        /// nearer. For a header spanning 100 to 200, x = 140 snaps to 100 and x = 160 snaps to 200.
        /// A tie at 150 goes to 200, because the test is a strict less-than. If no drop column is
        /// found, the method returns before erasing, so the previous line stays on screen.
        /// </summary>
        private void UpdateColumnDragMove(System.Drawing.Graphics g, int x)
        {
            RenderColumn dropcc = ComputeColumnDragMoveDropColumn(x);

            if (dropcc == null)
                return;

            int halfmin = -1;

            if (Math.Abs(x - dropcc.HeaderXBounds.Start) < Math.Abs(x - dropcc.HeaderXBounds.End))
                halfmin = dropcc.HeaderXBounds.Start;
            else
                halfmin = dropcc.HeaderXBounds.End;


            int currpos = mDragMoveCurrPosition;
            Point pos = new Point(currpos, ClientRectangle.Top);
            Point endpos = new Point(currpos, ClientRectangle.Bottom);
            // Erases the previous guide line by inverting it again, but only if one was drawn,
            // which is marked by a non-negative stored position.
            if (mDragMoveCurrPosition >= 0)
            {
                pos.Offset(-1, 0);
                endpos.Offset(1, 0);
                Rectangle rc = new Rectangle(pos, new Size(2, ClientRectangle.Height));
                IntPtr dc = g.GetHdc();
                int rop = Gdi32.SetROP2(dc, Gdi32.R2_NOT);
                Gdi32.Rectangle(dc, rc.Left, rc.Top, rc.Right, rc.Bottom);
                Gdi32.SetROP2(dc, rop);
                g.ReleaseHdc(dc);
            }
            // The new line is drawn at the snapped edge, not at the mouse position. A negative x
            // leaves the old line erased and sets the stored position to -1.
            if (x >= 0)
            {
                mDragMoveCurrPosition = halfmin;
                currpos = mDragMoveCurrPosition;
                pos = new Point(currpos, ClientRectangle.Top);
                endpos = new Point(currpos, ClientRectangle.Bottom);
                pos.Offset(-1, 0);
                endpos.Offset(1, 0);
                Rectangle rc = new Rectangle(pos, new Size(2, ClientRectangle.Height));
                IntPtr dc = g.GetHdc();
                int rop = Gdi32.SetROP2(dc, Gdi32.R2_NOT);
                Gdi32.Rectangle(dc, rc.Left, rc.Top, rc.Right, rc.Bottom);
                Gdi32.SetROP2(dc, rop);
                g.ReleaseHdc(dc);
            }
            else
                mDragMoveCurrPosition = -1;
        }
    }
}
