/*
 * Implements a Windows Forms grid control that shows hierarchical rows as stacked levels. Each
 * level has its own column set, header band, expand/collapse gutter and row height. Row data comes
 * from a StackedGridDataAdapter. A WorkingDataModel is built or updated by actions on a background
 * EventQueueThread, and each finished StackedGridDataModel snapshot is handed back to the UI
 * thread with BeginInvoke, where it replaces mDataModel and triggers DoRefresh. OnPaint draws into
 * a BufferedGraphics back buffer and records every drawn cell, glyph and header in mHitRegions.
 * The mouse and keyboard handlers use those regions to drive selection, column sizing, column
 * moving, sorting and in-place editing through IGridEditor controls, while a Timer polls the
 * adapter for changes.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.WinAPI;
using DALLEDEX.T4Grid.Performance;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.UserEdit.Helpers;
using DALLEDEX.T4Grid.TextRendering;
using DALLEDEX.T4Grid.Scroll;

using DALLEDEX.T4Grid.StackedGrid.DataModel;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridView : ThemeScrollControl, DefaultGridStyles.IStyleableGrid
    {
        /// <summary>
        /// One StackedGridColumnCollection per level, indexed by level number. AddEmptyColumnLevels
        /// grows this list so that every adapter level has an entry before layout, painting or
        /// header measurement index into it.
        /// </summary>
        public readonly List<StackedGridColumnCollection> mColumns = new List<StackedGridColumnCollection>();
        /// <summary>
        /// Client hooks for styling, custom drawing, filtering, scrolling and edit notifications.
        /// Most are raised through the On... wrappers below, which trace a throwing handler instead
        /// of letting the exception escape into painting, layout or input processing.
        /// </summary>
        public event EventHandler<StackedGridCustomRowStyleEventArgs> CustomRowStyle;
        public event EventHandler<StackedGridCustomEmptyRowStyleEventArgs> CustomEmptyRowStyle;
        public event EventHandler<StackedGridCustomCellStyleEventArgs> CustomCellStyle;
        public event EventHandler<StackedGridCustomFormatTextEventArgs> CustomFormatCellDisplayText;
        public event EventHandler<StackedGridCustomDrawGridCellEventArgs> CustomDrawGridCell;
        public event EventHandler<StackedGridCustomDrawEmptyRowEventArgs> CustomDrawEmptyRow;
        public event EventHandler<StackedGridCustomFilterRowEventArgs> CustomFilterRow;
        public event EventHandler<StackedGridRowCollapseToggledEventArgs> RowCollapseToggled;
        public event EventHandler SelectionChanged;
        public event EventHandler<StackedGridCustomCellEditorEventArgs> CustomGridCellEditor;
        public event EventHandler<StackedGridEditorEventArgs> EditValueChanged;
        public event EventHandler<StackedGridEditorEventArgs> EditValueCommitted;
        public event EventHandler<StackedGridColumnChangedEventArgs> ColumnWidthChanged;
        public event EventHandler<ScrollPositionChangedEventArgs> ScrollPositionChanged;
        public event EventHandler<StackedGridCustomDrawColumnHeaderCellEventArgs> CustomDrawColumnHeaderCell;
        public event EventHandler<PrePaintEventArgs> PrePaint;
        public event EventHandler<PostPaintEventArgs> PostPaint;
        public event EventHandler<StackedGridCustomBestFitColumnWidthEventArgs> CustomBestFitColumnWidth;
        public event EventHandler<StackedGridColumnChangedEventArgs> ColumnDragMoved;
        public event EventHandler<CustomizeGridEditorEventArgs> CustomizeGridEditor;
        /// <summary>
        /// Static, so one handler sees the editors of every grid instance. BeginEditCell raises it
        /// after the editor has been positioned and loaded, and before the per-instance
        /// CustomizeGridEditor.
        /// </summary>
        public static event EventHandler<CustomizeGridEditorEventArgs> GlobalCustomizeGridEditor;

        /// <summary>
        /// Raised at the start of PaintGridArea. PaintGridArea passes the Tag of these args to
        /// every custom-draw args object and to PostPaint, so a handler can share per-paint data
        /// across those calls.
        /// </summary>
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
                    Tracing.ErrorTrace("StackedGridView.OnPrePaint(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised at the end of PaintGridArea, after rows and nested headers are drawn but before
        /// OnPaint draws the scrollbars and copies the back buffer to the screen.
        /// </summary>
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
                    Tracing.ErrorTrace("StackedGridView.OnPostPaint(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Called from BestFitColumn. The args carry a delegate that measures the default best
        /// width, so a handler can accept the measured width or set Handled and supply its own.
        /// </summary>
        internal void OnCustomBestFitColumnWidth(StackedGridCustomBestFitColumnWidthEventArgs e)
        {
            if (CustomBestFitColumnWidth != null)
            {
                try
                {
                    CustomBestFitColumnWidth(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomBestFitColumnWidth(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Called for every painted non-empty row, and again from GetCellRenderStyle and
        /// GetColumnBestFit. Handlers change the style in place, and the caller always passes a
        /// clone, so those changes never reach the shared base styles.
        /// </summary>
        protected void OnCustomRowStyle(StackedGridCustomRowStyleEventArgs e)
        {
            if (CustomRowStyle != null)
            {
                try
                {
                    CustomRowStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomRowStyle(), Error: CustomRowStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Used for placeholder rows whose IsEmpty is true. The args carry the length of the row
        /// address instead of a view row, because an empty row has no data to wrap.
        /// </summary>
        protected void OnCustomEmptyRowStyle(StackedGridCustomEmptyRowStyleEventArgs e)
        {
            if (CustomEmptyRowStyle != null)
            {
                try
                {
                    CustomEmptyRowStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomEmptyRowStyle(), Error: CustomRowStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Runs after the row, column and selection styles have been layered, so a handler sees the
        /// final cell style together with the focused and selected flags and can still override it.
        /// </summary>
        protected void OnCustomCellStyle(StackedGridCustomCellStyleEventArgs e)
        {
            if (CustomCellStyle != null)
            {
                try
                {
                    CustomCellStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomCellStyle(), Error: CustomCellStyle - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised for every header cell and every header gutter block; the gutter call passes a
        /// null column. If Handled is set, the default fill, border, caption, sort glyph and focus
        /// rectangle are all skipped.
        /// </summary>
        internal void OnCustomDrawColumnHeaderCell(StackedGridCustomDrawColumnHeaderCellEventArgs e)
        {
            if (CustomDrawColumnHeaderCell != null)
            {
                try
                {
                    CustomDrawColumnHeaderCell(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomDrawColumnHeaderCell(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// If a handler sets Handled, PaintGridArea skips its own background, text and editor glyph
        /// painting for that cell. The hit region and the focus rectangle are still added, so
        /// clicking and focus keep working on custom-drawn cells.
        /// </summary>
        protected void OnCustomDrawGridCell(StackedGridCustomDrawGridCellEventArgs e)
        {
            if (CustomDrawGridCell != null)
            {
                try
                {
                    CustomDrawGridCell(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomDrawGridCell(), Error: CustomDrawGridCell - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised for placeholder rows that span all render columns of a level; an unhandled call
        /// falls back to PaintGridCell with the placeholder text.
        /// </summary>
        protected void OnCustomDrawEmptyRow(StackedGridCustomDrawEmptyRowEventArgs e)
        {
            if (CustomDrawEmptyRow != null)
            {
                try
                {
                    CustomDrawEmptyRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomDrawEmptyRow(), Error: CustomDrawEmptyRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised by FormattedCellValue after the built-in formatting. Whatever FormattedValue
        /// holds afterwards is the text that gets painted and measured for best fit.
        /// </summary>
        protected void OnCustomFormatCellDisplayText(StackedGridCustomFormatTextEventArgs e)
        {
            if (CustomFormatCellDisplayText != null)
            {
                try
                {
                    CustomFormatCellDisplayText(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomFormatCellDisplayText(), Error: CustomFormatCellDisplayText - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised by EndColumnDragSize after the new width has been applied and the columns have
        /// been laid out again, so handlers read the final width.
        /// </summary>
        protected void OnColumnWidthChanged(StackedGridColumnChangedEventArgs e)
        {
            if (ColumnWidthChanged != null)
            {
                try
                {
                    ColumnWidthChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnColumnWidthChanged(), Error: ColumnWidthChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised by EndColumnDragMove on every finish of a move drag, including an Escape cancel
        /// and a drop onto the column's own position.
        /// </summary>
        protected virtual void OnColumnDragMoved(StackedGridColumnChangedEventArgs e)
        {
            if (ColumnDragMoved != null)
            {
                try
                {
                    ColumnDragMoved(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnColumDragMoved(), Error: Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised from OnScrollPositionUpdated after any active edit has been cancelled, with the
        /// new positions and limits for both axes.
        /// </summary>
        protected void OnScrollPositionChanged(ScrollPositionChangedEventArgs e)
        {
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

        /// <summary>
        /// Raised by BeginEditCell with the editor registered for the column, which may be null. A
        /// handler may swap in another editor, or leave the Editor property null so that no edit
        /// starts.
        /// </summary>
        protected void OnCustomGridCellEditor(StackedGridCustomCellEditorEventArgs e)
        {
            if (CustomGridCellEditor != null)
            {
                try
                {
                    CustomGridCellEditor(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomGridCellEditor(), Error: CustomGridCellEditor - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Called by SelectRow only when the selected set actually differs, and unconditionally by
        /// ClearSelection and by the SelectionMode setter through it.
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

            //  Refresh to update styles for selected rows.

            DoRefresh(true);
        }

        /// <summary>
        /// Raised while a non-checkbox editor is open, with the value still in the row data and the
        /// editor's current value. Nothing is committed to the adapter at this point.
        /// </summary>
        protected void OnEditValueChanged(StackedGridEditorEventArgs e)
        {
            if (EditValueChanged != null)
            {
                try
                {
                    EditValueChanged(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnEditValueChanged(), Error: EditValueChanged - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        protected void OnEditValueCommitted(StackedGridEditorEventArgs e)
        {
            if (EditValueCommitted != null)
            {
                try
                {
                    EditValueCommitted(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnEditValueCommitted(), Error: EditValueCommitted - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Called from the per-level filter predicate built in UpdateLevelModelsAndRowHeights. That
        /// predicate belongs to level models that queued update actions pass to WorkingDataModel,
        /// so a handler can be called off the UI thread.
        /// </summary>
        protected void OnCustomFilterRow(StackedGridCustomFilterRowEventArgs e)
        {
            if (CustomFilterRow != null)
            {
                try
                {
                    CustomFilterRow(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomFilterRow(), Error: CustomFilterRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Raised on the UI thread after the new snapshot is installed, with the working row's
        /// Expanded state after the toggle.
        /// </summary>
        protected void OnRowCollapseToggled(StackedGridRowCollapseToggledEventArgs e)
        {
            if (RowCollapseToggled != null)
            {
                try
                {
                    RowCollapseToggled(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.OnCustomExpandRow(), Error: CustomExpandRow - Client handler raised exception during event call. {0}", ex);
                }
            }
        }

        /// <summary>
        /// Mutable model that queued update actions create or modify. Every change ends with
        /// GetModel producing a snapshot that is then posted to the UI thread.
        /// </summary>
        private WorkingDataModel mWorkingModel;
        /// <summary>
        /// Snapshot used by painting, hit testing, selection and scrolling on the UI thread. It is
        /// only assigned in the constructor and inside BeginInvoke callbacks, so UI code never
        /// reads a model while the queue thread is changing it.
        /// </summary>
        private StackedGridDataModel mDataModel ;

        /// <summary>
        /// Change cursors passed by ref to CheckUpdated on each timer tick, so the adapter can
        /// report only what changed since the previous poll.
        /// </summary>
        private int mLastChangeIndex;
        private int mLastUpdateIndex;
        private bool mDisposed;

        /// <summary>
        /// Polls the adapter for changes. It runs as a one-shot: each tick stops it, and it is
        /// restarted only after any update it started has been applied.
        /// </summary>
        private Timer mUpdateTimer;
        /// <summary>
        /// Runs model work off the UI thread, in order. It is started in OnHandleCreated because
        /// its actions finish with BeginInvoke, and Control.BeginInvoke needs a window handle.
        /// </summary>
        private EventQueueThread<Action> mUpdateQueue;
        /// <summary>
        /// Nesting depth of BeginUpdate and BeginSort. While it is nonzero, DoRefresh does not
        /// paint, OnPaint returns early and the timer skips polling the adapter.
        /// </summary>
        private int mBeginUpdateCounter;
        /// <summary>
        /// Nesting depth of BeginSort only. EndSort queues a filter and sort pass when this count
        /// returns to zero.
        /// </summary>
        private int mBeginSortCounter;

        [Category("StackedGridView"), DefaultValue(true)]
        public bool AllowUserSorting { get; set; } = true;
        /// <summary>
        /// Sort glyphs are also skipped for columns 10 pixels wide or narrower, whatever this flag
        /// says.
        /// </summary>
        public bool DisplaySortGlyphs { get; set; } = true;
        [Category("StackedGridView"), DefaultValue(true)]
        public bool ColumnDragEnabled { get; set; } = true;
        [Category("StackedGridView"), DefaultValue(true)]
        public bool ColumnSizingEnabled { get; set; } = true;
        /// <summary>
        /// When set, BeginEditCell drops down a ComboBox editor as soon as it has been shown and
        /// focused.
        /// </summary>
        public bool AutoOpenComboEditors { get; set; }
        [Category("StackedGridView"), DefaultValue(true)]
        public bool WrapColumnFocus { get; set; } = true;
        [Category("StackedGridView"), DefaultValue(false)]
        public bool WrapRowFocus { get; set; }
        [Category("StackedGridView")]
        public int WheelScrollRows { get; set; } = 3;
        /// <summary>
        /// Pen color for the cell and glyph gridlines drawn by PaintGridCell and
        /// PaintRowExpandCollapseGlyph, according to the GridLines setting.
        /// </summary>
        [Category("StackedGridView")]
        public Color GridlineColor { get; set; } = Color.DarkGray;
        /// <summary>
        /// Fills the back buffer before each paint and clears the design-time background; it shows
        /// wherever no row or header is drawn.
        /// </summary>
        [Category("StackedGridView")]
        public Color GridAppWorkspace { get; set; } = SystemColors.AppWorkspace;
        [Category("StackedGridView")]
        public Color ColumnHeaderBorderColor { get; set; } = Color.DarkGray;

        /// <summary>
        /// Created lazily on first access and bound to this grid as its styleable target.
        /// </summary>
        [Browsable(false)]
        public DefaultGridStyles DefaultGridStyles
        {
            get
            {
                if (mDefaultStyles == null)
                {
                    mDefaultStyles = new DefaultGridStyles(this);
                }
                return mDefaultStyles;
            }
        }

        /// <summary>
        /// Changing the gridline mode throws away the back buffer and repaints, because every cell
        /// border depends on it.
        /// </summary>
        [Category("StackedGridView")]
        public GridLines GridLines
        {
            get
            {
                return this.mShowGridLines;
            }
            set
            {
                mShowGridLines = value;
                DoRefresh(false);
            }
        }
        private GridLines mShowGridLines = GridLines.Horizontal;

        [Browsable(false)]
        public bool IsEditing
        {
            get
            {
                return mActiveEditor != null;
            }
        }

        /// <summary>
        /// The IGridEditor of the edit in progress, or null when IsEditing is false.
        /// </summary>
        [Browsable(false)]
        public IGridEditor ActiveEditor
        {
            get
            {
                if (mActiveEditor != null)
                {
                    return mActiveEditor.Editor;
                }
                return null;
            }
        }

        /// <summary>
        /// OnFontChanged passes this value to BestFit, so a font change can re-fit columns, rows or
        /// both; None disables it.
        /// </summary>
        [Category("StackedGridView")]
        public BestFitType AutoSizeOnFontChange { get; set; }

        /// <summary>
        /// Caps how many currently rendered rows GetColumnBestFit measures per column. Zero means
        /// all rendered rows. A negative value measures only the header caption, or the
        /// ValueTemplate when the column has one.
        /// </summary>
        [Category("StackedGridView")]
        public int BestFitMaxRows {
            get { return mBestFitMaxRows; }
            set { mBestFitMaxRows = value; }
        }
        
        /// <summary>
        /// CellFocus draws a focus rectangle on the focused cell. ScrollOnly makes the arrow and
        /// page keys scroll in OnKeyDown. None makes SetFocus ignore every request.
        /// </summary>
        [Category("StackedGridView")]
        public FocusMode FocusMode
        {
            get { return mFocusMode; }
            set { SetFocusMode(value); }
        }

        [Category("StackedGridView"), DefaultValue(EditMode.None)]
        public EditMode EditMode { get; set; }

        /// <summary>
        /// Rebuilt on each full paint: OnPaint clears it, then the level-0 header, row glyphs, row
        /// cells and nested headers add regions in paint order. ComputeHitInfo returns the first
        /// region that contains the point, so earlier entries win wherever regions overlap.
        /// </summary>
        private List<StackedGridHitInfo> mHitRegions = new List<StackedGridHitInfo>();

        /// <summary>
        /// The setter clears the selection, raising SelectionChanged, before switching mode, so no
        /// selection made under the old mode survives.
        /// </summary>
        [Category("StackedGridView")]
        public SelectionMode SelectionMode
        {
            get
            {
                return this.mSelectionMode;
            }
            set
            {
                ClearSelection();
                this.mSelectionMode = value;
            }
        }

        /// <summary>
        /// When true, a right press on a row cell that is not selected selects it. A right press on
        /// a row that is already selected returns early in OnMouseDown, whatever this setting is.
        /// </summary>
        [Category("StackedGridView")]
        public bool SelectOnRightButton { get; set; } = true;

        /// <summary>
        /// Named base styles created by InitializeGridStyles. Painting and measuring look up
        /// "Grid", "Row", "SelectedRow" and "ColumnHeader" with the indexer, so those entries must
        /// always exist.
        /// </summary>
        private Dictionary<string,Style> mStyleCollection = new Dictionary<string, Style>();
        /// <summary>
        /// Draws and measures every cell and header string, so measured best-fit widths match what
        /// gets painted.
        /// </summary>
        private ITextRenderer mTextRenderer = new PerfectMeasureGDIPlusTextRenderer();

        /// <summary>
        /// SetFocus(null) commits any active edit before clearing focus; the refresh that follows
        /// drops the back buffer.
        /// </summary>
        public void ClearFocus()
        {
            SetFocus(null);
            DoRefresh(true);
        }

        /// <summary>
        /// Raises SelectionChanged even when nothing was selected before.
        /// </summary>
        public void ClearSelection()
        {
            ClearRowSelection();
            OnSelectionChanged();
            DoRefresh(true);
        }

        /// <summary>
        /// Wraps the current selection in view rows, in the order rows were added. Because
        /// AddRowSelection recurses, ancestors added with a row come before it.
        /// </summary>
        public List<StackedGridViewRow> GetSelectedRows()
        {
            List<StackedGridViewRow> selections = new List<StackedGridViewRow>();
            foreach (StackedGridRow row in mSelectedRows)
            {
                selections.Add(new StackedGridViewRow(row, this));
            }
            return selections;
        }

        /// <summary>
        /// Each argument is a row address with one index per level. Addresses with no row in the
        /// current snapshot are skipped, SelectionChanged is not raised, and SingleRow mode uses
        /// only the first address.
        /// </summary>
        public void SelectRows(params int[][] rowSelection)
        {
            ClearRowSelection();

            if (mSelectionMode == SelectionMode.None || rowSelection == null || rowSelection.Length == 0)
            {
                return;
            }

            if (mSelectionMode == SelectionMode.SingleRow)
            {
                StackedGridRow row = mDataModel.GetRowWithAddress(rowSelection[0]);
                if (row != null)
                {
                    // In SingleRow mode this flag evaluates to false, so only the addressed row is
                    // selected, without its ancestors.
                    AddRowSelection(row, (mSelectionMode == SelectionMode.MultiRow ? true : false));
                }
                return;
            } else if (mSelectionMode == SelectionMode.MultiRow)
            {
                foreach (int[] addr in rowSelection)
                {
                    StackedGridRow row = mDataModel.GetRowWithAddress(addr);
                    if (row != null)
                    {
                        // In MultiRow mode the flag is true, so the ancestors of each addressed
                        // row are selected as well.
                        AddRowSelection(row, (mSelectionMode == SelectionMode.MultiRow ? true : false));
                    }
                }
            }
            DoRefresh(true);
        }

        /// <summary>
        /// Looks the row up by level and ID in the current snapshot. With append false the old
        /// selection is cleared first, even when selection is disabled or the ID is unknown.
        /// SelectionChanged is not raised.
        /// </summary>
        public void SelectRow(int level, object rowID, bool append)
        {
            if (!append)
            {
                ClearRowSelection();
            }

            if (mSelectionMode == SelectionMode.None)
            {
                return;
            }

            StackedGridRow row = mDataModel.GetRowWithID(level, rowID);
            if (row != null)
            {
                AddRowSelection(row, (mSelectionMode == SelectionMode.MultiRow ? true : false));
            }
            DoRefresh(true);
        }

        public bool IsRowSelected(int level, object rowID)
        {
            StackedGridRow row = mDataModel.GetRowWithID(level, rowID);
            if (row != null)
            {
                return mSelectedRows.Contains(row);
            }
            return false;
        }

        public bool IsRowSelected(int[] rowAddress)
        {
            StackedGridRow row = mDataModel.GetRowWithAddress(rowAddress);
            if (row != null)
            {
                return mSelectedRows.Contains(row);
            }
            return false;
        }

        /// <summary>
        /// Regions come from the most recent paint, so the result reflects what was last drawn, not
        /// the current model. The returned StackedGridHitInfo is the same object stored in
        /// mHitRegions, with its HitPoint overwritten.
        /// </summary>
        public StackedGridHitInfo ComputeHitInfo(int x, int y)
        {
            if (!InClientArea(x, y))
            {
                return StackedGridHitInfo.Empty;
            }
            foreach (StackedGridHitInfo hit in mHitRegions)
            {
                if (hit.BoundingRect.Contains(x, y))
                {
                    hit.HitPoint = new Point(x, y);
                    return hit;
                }
            }
            return StackedGridHitInfo.Empty;
        }

        public StackedGridHitInfo ComputeHitInfo(Point point)
        {
            return this.ComputeHitInfo(point.X, point.Y);
        }

        /// <summary>
        /// Returns false for an unknown row, as IsRowCollapsed also does, so the two are not exact
        /// opposites.
        /// </summary>
        public bool IsRowExpanded(int level, object rowID)
        {
            StackedGridRow row = mDataModel.GetRowWithID(level, rowID);
            if (row != null)
            {
                return row.Expanded;
            }
            return false;
        }

        public bool IsRowCollapsed(int level, object rowID)
        {
            StackedGridRow row = mDataModel.GetRowWithID(level, rowID);
            if (row != null)
            {
                return !row.Expanded;
            }
            return false;
        }

        /// <summary>
        /// The editor control is added to the grid hidden, so BeginEditCell can later move, size
        /// and show it. Registering also marks the column editable. A null editor skips the control
        /// checks but is still registered.
        /// </summary>
        public void AddEditor(StackedGridColumn col, IGridEditor editor)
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
            this.mEditors.AddEditor(col, editor);
            col.Editable = true;
        }

        /// <summary>
        /// Named registration; unlike the column overload it does not change any column's Editable
        /// flag.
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
            this.mEditors.AddEditor(name, editor);
        }

        /// <summary>
        /// Only parents and hides the control; the editor is not registered in mEditors, so
        /// ContainsEditor returns false for it.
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

        /// <summary>
        /// An editor instance can be shared by several columns or names. Its control is removed
        /// from the grid only when no registration still refers to it.
        /// </summary>
        public void RemoveEditor(StackedGridColumn col)
        {

            IGridEditor editor = this.mEditors.GetEditor(col);
            this.mEditors.RemoveEditor(col);
            if (editor != null && !this.mEditors.Contains(editor))
            {
                this.Controls.Remove(editor.Control);
            }
        }

        public void RemoveEditor(string name)
        {
            IGridEditor editor = this.mEditors.GetEditor(name);
            this.mEditors.RemoveEditor(name);
            if (editor != null && !this.mEditors.Contains(editor) && this.Controls.Contains(editor.Control))
            {
                this.Controls.Remove(editor.Control);
            }
        }

        public IGridEditor GetEditor(StackedGridColumn col)
        {
            return this.mEditors.GetEditor(col);
        }

        public IGridEditor GetEditor(string name)
        {
            return this.mEditors.GetEditor(name);
        }

        /// <summary>
        /// The editors are copied out before the collection is cleared, so each control can still
        /// be found and removed afterwards.
        /// </summary>
        public void ClearEditors()
        {
            IGridEditor[] editors = this.mEditors.GetAllEditors();
            this.mEditors.Clear();
            foreach (IGridEditor editor in editors)
            {
                if (this.Controls.Contains(editor.Control))
                {
                    this.Controls.Remove(editor.Control);
                }
            }
        }

        /// <summary>
        /// With cancel true the editor's value is discarded; otherwise it goes through the type
        /// checks and commit in EndEditCell.
        /// </summary>
        public void EndGridEdit(bool cancel)
        {
            this.EndEditCell(cancel);
        }

        /// <summary>
        /// Captures the level models as they stand at call time, so the queued action uses the sort
        /// and filter state from the moment of the call, even if mLevelModels is replaced before it
        /// runs.
        /// </summary>
        public void BeginUpdateFilterSort()
        {
            List<LevelViewModel> levels = mLevelModels;
            mUpdateQueue.Enqueue(() =>
            {
                //  This only needs to update the row states adn paint buffers, and does not need to do table structure refresh.
                if (mWorkingModel == null)
                {
                    mWorkingModel = new WorkingDataModel(this.Metrics);
                    mWorkingModel.InitializeModel(mDataAdapter, mLevelModels, mRowHeights);
                }
                else
                {
                    //  Update work, filter, sort
                    mWorkingModel.UpdateOnDataChange(levels);
                }

                // The snapshot is taken on the queue thread; only the assignment of mDataModel and
                // the repaint are posted to the UI thread.
                StackedGridDataModel newModel = mWorkingModel.GetModel();
                this.BeginInvoke(() =>
                {
                    mDataModel = newModel;
                    DoRefresh(false);
                });
            });
        }

        /// <summary>
        /// Flag Changed triggers a filter and sort rebuild; any other value only refreshes row
        /// values and keeps order, filter and sort. onComplete always runs on the UI thread, even
        /// when the update throws, and mUpdateTimer_Tick relies on this to resume polling.
        /// </summary>
        public void BeginUpdateFromAdapterData(StackedGridDataAdapter.UpdateType update, bool preservePaintBuffers, Action onComplete)
        {
            List<LevelViewModel> levels = mLevelModels;
            mUpdateQueue.Enqueue(() =>
            {
                try
                {
                    if (mWorkingModel == null)
                    {
                        mWorkingModel = new WorkingDataModel(this.Metrics);
                        mWorkingModel.InitializeModel(mDataAdapter, mLevelModels, mRowHeights);
                    }
                    else
                    {
                        // Bitwise test, so a combined UpdateType value that includes Changed also
                        // takes the rebuild path.
                        if ((update & StackedGridDataAdapter.UpdateType.Changed) == StackedGridDataAdapter.UpdateType.Changed)
                        {
                            mWorkingModel.UpdateOnDataChange(levels);
                        }
                        else
                        {
                            //  Default to update data; updates rendered rows but maintains row order, filter and sort.
                            mWorkingModel.UpdateOnDataUpdate(levels);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // On failure no new snapshot is published, and the grid keeps showing the
                    // previous model.
                    Tracing.ErrorTrace("StackedGridView.BeginUpdateFromAdapterData(), Update action raised an unhandled exception: {0}", ex);
                    if (onComplete != null)
                    {
                        this.BeginInvoke(onComplete);
                    }
                    return;
                }
                StackedGridDataModel newModel = mWorkingModel.GetModel();
                this.BeginInvoke(() =>
                {
                    mDataModel = newModel;
                    DoRefresh(preservePaintBuffers);
                    if (onComplete != null)
                    {
                        try
                        {
                            onComplete();
                        }
                        catch (Exception e)
                        {
                            Tracing.ErrorTrace("StackedGridView.BeginUpdateFromAdapterData(), onComplete callback raised an unhandled exception: {0}", e);
                        }
                    }
                });
            });
        }

        /// <summary>
        /// Never null: SetDataAdapter replaces a null argument with StackedGridDataAdapter.Empty,
        /// so the many GetLevelCount calls need no null check.
        /// </summary>
        private StackedGridDataAdapter mDataAdapter = StackedGridDataAdapter.Empty;
        /// <summary>
        /// Rebuilds the level models and row heights on the calling thread, then queues a brand-new
        /// WorkingDataModel, so row state built for the previous adapter is dropped. The queued
        /// action reads the fields when it runs, so back-to-back calls both build from the latest
        /// adapter.
        /// </summary>
        public void SetDataAdapter(StackedGridDataAdapter adapter)
        {
            if (adapter == null)
            {
                adapter = StackedGridDataAdapter.Empty;
            }
            mDataAdapter = adapter;
            UpdateLevelModelsAndRowHeights();
            mUpdateQueue.Enqueue(() =>
            {
                mWorkingModel = new WorkingDataModel(this.Metrics);
                mWorkingModel.InitializeModel(mDataAdapter, mLevelModels, mRowHeights);
                StackedGridDataModel newModel = mWorkingModel.GetModel();
                this.BeginInvoke(() =>
                {
                    mDataModel = newModel;
                    DoRefresh(false);
                });
            });
        }

        /// <summary>
        /// Initial value only: the constructor overwrites it with the font height plus 4, and
        /// BestFit with the Rows flag overwrites it again.
        /// </summary>
        private int mDefaultRowHeight = 17;
        /// <summary>
        /// One height per level. GetRowHeight and PaintGridArea fall back to mDefaultRowHeight for
        /// any level beyond the list.
        /// </summary>
        private List<int> mRowHeights = new List<int>();

        private int mDefaultColumnHeaderHeight = 20;
        /// <summary>
        /// Width of one expand/collapse glyph column. GetGutter and ContentWidth multiply it by the
        /// level depth.
        /// </summary>
        private int mLevelGutterWidth = 32;

        /// <summary>
        /// Expansion states parsed by SetRowStateSerialized, keyed by level and row ID string.
        /// Entries build up across calls, and a later entry for the same key overwrites the earlier
        /// one.
        /// </summary>
        private Dictionary<Tuple<int,object>,bool> mInitialRowState = new Dictionary<Tuple<int, object>, bool>();

        /// <summary>
        /// Replaces the column set of one level, after creating empty collections for all lower
        /// levels. A duplicate column object or name throws ArgumentException after the earlier
        /// columns are already added, leaving the level partly filled. Header heights are then
        /// measured again and a data update is queued.
        /// </summary>
        public void SetColumns(int level, IEnumerable<StackedGridColumn> columns, ColumnHeaderOptions options)
        {
            AddEmptyColumnLevels(level + 1);
            mColumns[level].Clear();
            mColumns[level].ColumnHeaderOptions = options;
            foreach (StackedGridColumn col in columns)
            {
                if (mColumns[level].Contains(col))
                {
                    throw new ArgumentException("GridColum already exists in the grid.", "column");
                }
                if (mColumns[level].Contains(col.Name))
                {
                    throw new ArgumentException("A column with the same name already exists in the grid. Grid columns must have unique names.", "column");
                }
                mColumns[level].Add(col);
            }

            UpdateLevelModelsAndRowHeights();
            BeginUpdateFromAdapterData(StackedGridDataAdapter.UpdateType.None, false, null);
        }

        /// <summary>
        /// Returns the live collection for a known level and an empty array for any other level.
        /// </summary>
        public IEnumerable<StackedGridColumn> GetColumns(int level)
        {
            if (level < mColumns.Count)
            {
                return mColumns[level];
            }
            return new StackedGridColumn[0];
        }

        /// <summary>
        /// Always replaced as a whole list and never changed in place, so a reference captured by a
        /// queued action stays consistent.
        /// </summary>
        private List<LevelViewModel> mLevelModels = new List<LevelViewModel>();

        /// <summary>
        /// Shared with every WorkingDataModel created here and with the paint code, which records
        /// rendered row counts and paint time when tracking is on.
        /// </summary>
        internal readonly StackedGridMetrics Metrics = new StackedGridMetrics();

        public StackedGridView()
        {

            if (!DesignMode)
            {
                // User painting with all painting done in WM_PAINT, and a redraw on resize.
                // Together with the back buffer this avoids flicker.
                this.SetStyle(ControlStyles.ResizeRedraw | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint, true);
            }

            // Owns the memory for mBackBuffer; OnPaint allocates from it, and Dispose releases it.
            mBufferContext = new BufferedGraphicsContext();

            BackColor = GridAppWorkspace;

            // The helper raises CloseEditor when the editor must close, for example on a click
            // outside it, and the edit is then committed.
            this.mEditorHelper = new FocusHelper();
            mEditorHelper.CloseEditor += (sender, e) =>
            {
                EndEditCell(false);
            };

            // Row and header heights start from the control's font so text fits before any best
            // fit has been run.
            mDefaultRowHeight = this.Font.Height + 4;
            mDefaultColumnHeaderHeight = this.Font.Height + 4;

            // Pixel-based horizontal scroller used while dragging a column;
            // StartColumnDragMoveAutoScroll overwrites its interval and amount on each move.
            mDragMoveAutoScroller = new GridAutoScroller(this, AutoScrollScrollbar.Horizontal);
            mDragMoveAutoScroller.ScrollType = AutoScrollType.Pixel;
            mDragMoveAutoScroller.ScrollInterval = 250;
            mDragMoveAutoScroller.ScrollAmount = 1;
            mDragMoveAutoScroller.ReverseDirection = false;

            // Line-based vertical scroller used while drag-selecting rows;
            // StartRowSelectionAutoScroll sets its direction, interval and amount.
            mSelectionAutoScroller = new GridAutoScroller(this, AutoScrollScrollbar.Vertical);
            mSelectionAutoScroller.ScrollType = AutoScrollType.Line;
            mSelectionAutoScroller.ScrollInterval = 250;
            mSelectionAutoScroller.ScrollAmount = 1;
            mSelectionAutoScroller.ReverseDirection = false;

            InitializeGridStyles();

            // An empty working model and the Empty snapshot let painting and hit testing run
            // before any adapter is set.
            mWorkingModel = new WorkingDataModel(this.Metrics);
            mDataModel = StackedGridDataModel.Empty;

            // Constructed here but started only when the window handle exists; actions queued
            // before that wait until then.
            mUpdateQueue = new EventQueueThread<Action>("StackedGridView.OnUpdateQueue", OnUpdateQueue);

            // Starts polling right away. The tick handler skips adapter checks while an update
            // batch is open.
            mUpdateTimer = new Timer();
            mUpdateTimer.Tick += mUpdateTimer_Tick;
            mUpdateTimer.Interval = mUpdateInterval;
            mUpdateTimer.Start();
        }

        /// <summary>
        /// Receives queued actions in batches. Each action has its own try/catch, so one failing
        /// action does not stop the rest of the batch.
        /// </summary>
        private void OnUpdateQueue(IEnumerable<Action> actions)
        {
            foreach (Action action in actions)
            {
                try
                {
                    action();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("StackedGridView.OnUpdateQueue(), Update action threw and unhandled exception: {0}", e);
                }
            }
        }

        /// <summary>
        /// The timer is disposed first so no tick can queue new work, then the update queue, then
        /// the graphics buffers. mDisposed keeps a second call from disposing them again.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && !mDisposed)
            {
                if (mUpdateTimer != null)
                {
                    mUpdateTimer.Dispose();
                    mUpdateTimer = null;
                }
                if (mUpdateQueue != null)
                {
                    mUpdateQueue.Dispose();
                    mUpdateQueue = null;
                }
                mBackBuffer?.Dispose();
                mBackBuffer = null;
                mBufferContext?.Dispose();
                mBufferContext = null;
                mDisposed = true;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Timer interval in milliseconds between adapter polls.
        /// </summary>
        private int mUpdateInterval = 100;
        private FocusMode mFocusMode = FocusMode.CellFocus;

        /// <summary>
        /// The context outlives each buffer; only mBackBuffer is thrown away when size, data or
        /// layout changes.
        /// </summary>
        private BufferedGraphicsContext mBufferContext;
        private BufferedGraphics mBackBuffer;

        /// <summary>
        /// The drag in progress: None, SizingColumn, MovingColumn or SelectingRows. Each drag
        /// starts only from None, and Escape or mouse-up returns the state to None.
        /// </summary>
        private MouseState mMouseState = MouseState.None;

        /// <summary>
        /// Row and column under the last mouse press. OnMouseUp compares them with the release
        /// point for EditOnInput and then clears them.
        /// </summary>
        private StackedGridRow mMouseDownRow;
        private StackedGridColumn mMouseDownColumn;

        private int mBestFitMaxRows;

        private DefaultGridStyles mDefaultStyles;

        /// <summary>
        /// Pixels the mouse must travel, with the left button held after a press on a header,
        /// before a column move starts.
        /// </summary>
        private const int DragMoveSensitivity = 8;


        private SelectionMode mSelectionMode = SelectionMode.SingleRow;

        /// <summary>
        /// State of a column-resize drag: the column, its level, the left edge X taken when sizing
        /// began, and the X of the XOR line last drawn, where -1 means no line is drawn.
        /// </summary>
        private StackedGridColumn mDragSizeColumn;
        private int mDragSizeColumnLevel;
        private int mDragSizeColumnEdge = -1;
        private int mDragSizeCurrPosition = -1;
        
        /// <summary>
        /// State of a column-move drag. The current position is the X of the drawn drop line, or -1
        /// when none is drawn. The start position is the X of the left press on a header, or -1
        /// when there is none.
        /// </summary>
        private StackedGridColumn mDragMoveColumn;
        private int mDragMoveColumnLevel;
        private int mDragMoveCurrPosition = -1;
        private int mDragMoveStartPosition = -1;
        private GridAutoScroller mDragMoveAutoScroller;

        /// <summary>
        /// Selected rows in the order they were added. They are row objects from whichever snapshot
        /// was current when they were selected.
        /// </summary>
        private List<StackedGridRow> mSelectedRows = new List<StackedGridRow>();
        /// <summary>
        /// Anchor for shift-click and drag ranges; set by a plain or ctrl press on a row cell.
        /// </summary>
        private StackedGridRow mSelectionStartRow;
        /// <summary>
        /// Selection at the moment of a ctrl-press. Each ctrl-drag step starts again from it and
        /// adds the dragged range, so dragging back shrinks the added range.
        /// </summary>
        private List<StackedGridRow> mOldSelection = new List<StackedGridRow>();

        private GridAutoScroller mSelectionAutoScroller;
        private int mLastDirection = 0;

        private EditorCollection mEditors = new EditorCollection();
        /// <summary>
        /// Non-null exactly while an edit is open; EndEditCell clears it before tearing the editor
        /// down.
        /// </summary>
        private ActiveEditor mActiveEditor;
        /// <summary>
        /// Watches the active editor control and raises CloseEditor when the edit must end.
        /// </summary>
        private FocusHelper mEditorHelper;

        /// <summary>
        /// Hit info of the focused cell as it was last painted. Its BoundingRect places the editor,
        /// so scrolling cancels any edit in OnScrollPositionUpdated.
        /// </summary>
        private StackedGridHitInfo mFocus;

        static StackedGridView()
        {
            CompatabilityMode = Environment.OSVersion.Version.Major < 6;
        }

        private static readonly bool CompatabilityMode;

        /// <summary>
        /// Calls nest and need a matching EndUpdate. Until the count returns to zero, DoRefresh,
        /// OnPaint and adapter polling all hold off.
        /// </summary>
        public void BeginUpdate()
        {
            mBeginUpdateCounter++;
        }

        /// <summary>
        /// Clamps the count at zero, so an extra EndUpdate does no harm, and repaints with a fresh
        /// buffer once the outermost batch ends.
        /// </summary>
        public void EndUpdate()
        {
            mBeginUpdateCounter--;
            if (mBeginUpdateCounter <= 0)
            {
                mBeginUpdateCounter = 0;
                DoRefresh(false);
            }
        }

        /// <summary>
        /// Raises both counters, so a sort batch also holds off painting.
        /// </summary>
        public void BeginSort()
        {
            mBeginUpdateCounter++;
            mBeginSortCounter++;
        }

        /// <summary>
        /// When the sort count reaches zero the filter and sort pass is queued first, then a
        /// repaint follows if no outer update is open. For example, BeginUpdate, BeginSort, EndSort
        /// queues the sort but repaints only at the later EndUpdate.
        /// </summary>
        public void EndSort()
        {
            mBeginUpdateCounter--;
            mBeginSortCounter--;
            if (mBeginSortCounter <= 0)
            {
                mBeginSortCounter = 0;
                BeginUpdateFilterSort();
            }
            if (mBeginUpdateCounter <= 0)
            {
                mBeginUpdateCounter = 0;
                DoRefresh(false);
            }
        }

        /// <summary>
        /// The Columns flag best-fits every level's columns, which also sets their header heights;
        /// without it only header heights are measured again. The Rows flag sets every level's row
        /// height from the default cell font and rebuilds the working model from a new instance.
        /// </summary>
        public void BestFit(BestFitType type)
        {
            BeginUpdate();
            try
            {
                if ((type & BestFitType.Columns) == BestFitType.Columns)
                    for (int x = 0; x < mColumns.Count; x++)
                        BestFitAllColumns(x);
                else
                    BestFitColumnHeaderHeights();

                if ((type & BestFitType.Rows) == BestFitType.Rows)
                {
                    Style defaultCellStyle = new Style("", mStyleCollection["Grid"], mStyleCollection["Row"]);
                    using (GraphicsCache gc = new GraphicsCache())
                    {

                        Graphics g = CreateGraphics();
                        gc.Add(g);

                        // Row height is the font height plus the style's top and bottom margins;
                        // for example a 13-pixel font with 2-pixel margins gives 17.
                        int hscrollmax = gc.GetFont(defaultCellStyle, this.Font).Height + defaultCellStyle.MarginTop + defaultCellStyle.MarginBottom;

                        mDefaultRowHeight = hscrollmax;
                        int levelcount = mDataAdapter.GetLevelCount();
                        List<int> deflevelheightlist = new List<int>();
                        while (deflevelheightlist.Count < levelcount)
                        {
                            deflevelheightlist.Add(mDefaultRowHeight);
                        }
                        // A new list is assigned rather than the old one changed, because queued
                        // actions may still be reading the previous list.
                        mRowHeights = deflevelheightlist;
                        mUpdateQueue.Enqueue(() =>
                        {
                            mWorkingModel = new WorkingDataModel(this.Metrics);
                            mWorkingModel.InitializeModel(mDataAdapter, mLevelModels, mRowHeights);
                            StackedGridDataModel newModel = mWorkingModel.GetModel();
                            this.BeginInvoke(() =>
                            {
                                mDataModel = newModel;
                                DoRefresh(false);
                            });
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.BestFit(), Error: {0}", ex);
            }
            finally
            {
                // Matches the BeginUpdate at the top. This overload always calls DoRefresh, which
                // paints only when the count is back at zero.
                this.EndUpdate(false);
            }
        }


        /// <summary>
        /// With AllColumnsSameWidth every column of the level gets the widest best-fit width;
        /// otherwise each column is fitted on its own and stretch columns are laid out again.
        /// </summary>
        public void BestFitAllColumns(int level)
        {
            BeginUpdate();
            try
            {
                if ((mColumns[level].ColumnHeaderOptions & ColumnHeaderOptions.AllColumnsSameWidth) == ColumnHeaderOptions.AllColumnsSameWidth)
                {
                    SyncronizeColumnWidths(level);
                }
                else
                {
                    BestFitAllColumnsImp(level);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("T4Grid.BestFitAllColumns(), Error: {0}", ex);
            }
            finally
            {
                this.EndUpdate(false);
            }
        }        
       
        /// <summary>
        /// Runs on the update queue; the grid is passed to the working model along with the
        /// request.
        /// </summary>
        public void ExpandAll()
        {
            if (mWorkingModel != null)
            {
                mUpdateQueue.Enqueue(() =>
                {
                    mWorkingModel.ExpandAll(this);
                    StackedGridDataModel newModel = mWorkingModel.GetModel();
                    this.BeginInvoke(() =>
                    {
                        mDataModel = newModel;
                        DoRefresh(false);
                    });
                });
            }
        }

        /// <summary>
        /// Queued like ExpandAll; the new snapshot replaces the displayed one on the UI thread.
        /// </summary>
        public void CollapseAll()
        {
            if (mDataModel != null)
            {
                mUpdateQueue.Enqueue(() =>
                {
                    mWorkingModel.CollapseAll(this);
                    StackedGridDataModel newModel = mWorkingModel.GetModel();
                    this.BeginInvoke(() =>
                    {
                        mDataModel = newModel;
                        DoRefresh(false);
                    });
                });
            }
        }

        /// <summary>
        /// Flips the Expanded flag of the working row, so calling this on a row that is already
        /// expanded collapses it. Unknown IDs are ignored without any event.
        /// </summary>
        public void ExpandRow(int level, object rowID)
        {
            mUpdateQueue.Enqueue(() =>
            {
                if (mWorkingModel != null)
                {
                    StackedGridRow workingRow = mWorkingModel.GetRowWithID(level, rowID);
                    if (workingRow != null)
                    {
                        workingRow.Expanded = !workingRow.Expanded;

                        mWorkingModel.UpdateOnExpand(workingRow);
                        StackedGridDataModel newModel = mWorkingModel.GetModel();
                        this.BeginInvoke(() =>
                        {
                            mDataModel = newModel;
                            DoRefresh(false);
                            // The event carries the working row, not the snapshot row, together
                            // with its state after the flip.
                            OnRowCollapseToggled(new StackedGridRowCollapseToggledEventArgs(new StackedGridViewRow(workingRow, this), workingRow.Expanded));
                        });
                    }
                }
            });
        }

        /// <summary>
        /// Builds a separate, fully expanded model from the adapter with its own metrics, so the
        /// result includes collapsed descendants and the displayed model is not touched. As an
        /// iterator, the model is built on the first MoveNext on the calling thread.
        /// </summary>
        public IEnumerable<StackedGridViewRow> GetRowSnapshot(bool selectedOnly)
        {
            var expandedSnapshot = new WorkingDataModel(new StackedGridMetrics());
            expandedSnapshot.InitializeModel(mDataAdapter, mLevelModels, mRowHeights);
            expandedSnapshot.ExpandAll(null);
            StackedGridDataModel dataModelSnapshot = expandedSnapshot.GetModel();
            if (selectedOnly)
            {
                // Selection is matched by RowID alone, so rows with equal IDs on different levels
                // all match.
                HashSet<object> selectedIDs = new HashSet<object>();
                foreach (StackedGridRow row in mSelectedRows)
                {
                    selectedIDs.Add(row.RowID);
                }
                foreach(StackedGridRow row in dataModelSnapshot.Rows)
                {
                    if (selectedIDs.Contains(row.RowID))
                    {
                        yield return new StackedGridViewRow(row, this);
                    }
                }
            } else
            {
                foreach(StackedGridRow row in dataModelSnapshot.Rows)
                {
                    yield return new StackedGridViewRow(row, this);
                }
            }
            yield break;
        }

        /// <summary>
        /// Wraps every row in the current snapshot's Rows list, at the moment of the call.
        /// </summary>
        public List<StackedGridViewRow> GetDisplayedRows()
        {
            List<StackedGridViewRow> displayed = new List<StackedGridViewRow>();
            foreach (StackedGridRow row in mDataModel.Rows)
            {
                displayed.Add(new StackedGridViewRow(row, this));
            }
            return displayed;
        }

        /// <summary>
        /// Paints data rows from the deepest level up to level 0. It then paints, for each nested
        /// level, a column header above the first row of every parent group, and adds hit regions
        /// for glyphs and cells. The level-0 header is painted by OnPaint outside the clip set
        /// here.
        /// </summary>
        private void PaintGridArea(Graphics g)
        {
            var state = g.Save();
            //  Get clip rectangle for grid area.
            var drawRect = this.ScrollableRectangle;

            var paintArgs = new PrePaintEventArgs();
            OnPrePaint(paintArgs);


            // The clip starts one pixel below the top header band, so rows scrolled under it never
            // overwrite the header or its bottom border.
            g.SetClip(new Rectangle(
                        this.ClientRectangle.X,
                        drawRect.Y + 1,
                        this.ClientRectangle.Width,
                        drawRect.Height - 1));


            // RowSpan values are content coordinates; subtracting the scroll offset and adding the
            // area top gives client Y.
            int offset = VerticalScrollPosition;
            try
            {
                using (GraphicsCache gc = new GraphicsCache())
                {
                    //  Populate Style Collections.

                    Style gridStyle = mStyleCollection["Grid"];
                    Style defaultCellStyle = new Style("", gridStyle, mStyleCollection["Row"]);
                    Style selectedCellStyle = mStyleCollection["SelectedRow"];

                    //  Get render columns for each level.

                    List<List<RenderColumn>> cols = new List<List<RenderColumn>>();
                    // Render columns for every level are computed once per paint and shared by all
                    // rows of that level.
                    for (int level = 0; level < mDataAdapter.GetLevelCount(); level++)
                    {
                        cols.Add(this.GetRenderColumns(level, this.HorizontalScrollPosition));
                    }

                    //  Get render rows.
                    List<List<StackedGridDataModel.RenderRow>> rows = mDataModel.GetRenderRows(mDataAdapter.GetLevelCount(), VerticalScrollPosition, drawRect.Height);

                    int rowNum = 0;
                    for (int level = rows.Count - 1; level >= 0; level--)
                    {
                        List<StackedGridDataModel.RenderRow> rowList = rows[level];
                        List<RenderColumn> colList = cols[level];
                        // Levels without an entry in mRowHeights use the default row height.
                        int rowheight = mDefaultRowHeight;
                        if (level < mRowHeights.Count)
                        {
                            rowheight = mRowHeights[level];
                        }                        
                        foreach (StackedGridDataModel.RenderRow rowInfo in rowList)
                        {
                            var rowState = g.Save();
                            try
                            {
                                bool isSelectedRow = mSelectedRows.Contains(rowInfo.Row);
                                // Each row gets its own clone, so a CustomRowStyle handler cannot
                                // change the shared default style for later rows.
                                Style rowstyle = (Style)defaultCellStyle.Clone();
                                
                                if (!rowInfo.Row.IsEmpty)
                                {
                                    this.OnCustomRowStyle(new StackedGridCustomRowStyleEventArgs(new StackedGridViewRow(rowInfo.Row, this), rowstyle));
                                }
                                else
                                {
                                    this.OnCustomEmptyRowStyle(new StackedGridCustomEmptyRowStyleEventArgs(rowInfo.Row.RowAddress.Length, rowstyle));
                                }

                                var layoutState = g.Save();

                                try
                                {
                                    // Only levels that have children get a glyph. It sits just
                                    // left of the level's first column: with three levels, level 0
                                    // uses X 0 to 32 and level 1 uses X 32 to 64, while the leaf
                                    // level has none.
                                    if (level < mDataAdapter.GetLevelCount() - 1)
                                    {
                                        Style expandcollapesegstyle = (Style)rowstyle.Clone();
                                        // The arrow is drawn light gray when the row has nothing
                                        // to expand, black otherwise.
                                        expandcollapesegstyle.ForeColor = (rowInfo.Row.HasDisplayableChildren == true ? Color.Black : Color.LightGray);
                                        var expandcollapserect = new Rectangle(this.GetGutter(level) - mLevelGutterWidth, drawRect.Top + rowInfo.RowSpan.Start - offset, mLevelGutterWidth, rowheight);
                                        PaintRowExpandCollapseGlyph(g, gc, expandcollapesegstyle, expandcollapserect, rowInfo.Row.Expanded, rowInfo.Row.IsEmpty);
                                        if (!rowInfo.Row.IsEmpty)
                                        {
                                            // Placeholder rows get a painted glyph cell but no hit
                                            // region, so they cannot be toggled.
                                            mHitRegions.Add(new StackedGridHitInfo(StackedGridHitInfo.HitType.RowExpandCollapseGlyph, expandcollapserect, level, rowInfo.Row, null, this));
                                        }
                                    }

                                    // A placeholder row spans the combined range of all render
                                    // columns of its level and shows the string in its first data
                                    // slot, or "No Rows" when that is not a string.
                                    if (rowInfo.Row.IsEmpty)
                                    {
                                        Range<int> xbounds = default(Range<int>);
                                        foreach (RenderColumn col in colList)
                                        {
                                            xbounds = xbounds.Expanded(col.XBounds);
                                        }
                                        var rowcellrect = new Rectangle(xbounds.Start, drawRect.Top + rowInfo.RowSpan.Start - offset, xbounds.Diff(), rowheight);

                                        string cellvalue = rowInfo.Row.RowData[0] as string;
                                        if (cellvalue == null)
                                        {
                                            cellvalue = "No Rows";
                                        }
                                        var customargs = new StackedGridCustomDrawEmptyRowEventArgs(this, level, cellvalue, rowstyle, g, gc, rowcellrect, paintArgs.Tag, false);
                                        OnCustomDrawEmptyRow(customargs);
                                        if (!customargs.Handled)
                                        {
                                            PaintGridCell(g, gc, rowstyle, rowcellrect, cellvalue);
                                        }
                                    }
                                    else
                                    {
                                        foreach (RenderColumn rendercol in colList)
                                        {
                                            StackedGridColumn col = rendercol.Column;
                                            string cellvalue = this.FormattedCellValue(rowInfo.Row, col);
                                            // A cell counts as focused only in CellFocus mode,
                                            // when both its row and its column are the focused
                                            // ones.
                                            bool focused = (mFocus != null && mFocus.Row != null && mFocus.Column != null && mFocusMode == FocusMode.CellFocus &&
                                                (rowInfo.Row == mFocus.Row && col == mFocus.Column));

                                            // Styles are layered as row style, then column style,
                                            // then the selection style. The focused cell skips the
                                            // selection layer, so it keeps its normal colors
                                            // inside the focus rectangle.
                                            var cellstyle = new Style("", rowstyle, col.Style);
                                            if (isSelectedRow && !focused)
                                            {
                                                cellstyle = new Style("", cellstyle, selectedCellStyle);
                                            }

                                            this.OnCustomCellStyle(new StackedGridCustomCellStyleEventArgs(new StackedGridViewRow(rowInfo.Row, this), col, cellstyle, focused, isSelectedRow));

                                            var rowcellrect = new Rectangle(rendercol.XBounds.Start, drawRect.Top + rowInfo.RowSpan.Start - offset, rendercol.XBounds.Diff(), rowheight);
                                            CellFlags flags = isSelectedRow ? CellFlags.Selected : CellFlags.None;
                                            // The default drawing steps are left for the code
                                            // below; a handler that sets Handled replaces all of
                                            // them for this cell.
                                            StackedGridCustomDrawGridCellEventArgs customargs = new StackedGridCustomDrawGridCellEventArgs(this, new StackedGridViewRow(rowInfo.Row, this), col, cellvalue, flags, cellstyle, g, gc, rowcellrect, paintArgs.Tag, false);
                                            OnCustomDrawGridCell(customargs);
                                            if (!customargs.Handled)
                                            {
                                                IGridEditor editor = mEditors.GetEditor(col);
                                                // Whenever editing is enabled, editable columns
                                                // using a CheckBoxEditor or ColorEditor show their
                                                // value as a glyph instead of formatted text, even
                                                // when no editor is open.
                                                if ((int)EditMode != (int)EditMode.None && col.Editable && editor is CheckBoxEditor)
                                                {
                                                    customargs.DrawCellBackground();
                                                    customargs.DrawCellBorder();
                                                    Rectangle checkrect = rowcellrect;
                                                    checkrect.Offset(0, 1);
                                                    object rval = rowInfo.Row.RowData[col.DataIndex];
                                                    // Values that are neither bool nor CheckState are
                                                    // drawn unchecked.
                                                    CheckState rstate = CheckState.Unchecked;
                                                    if (rval is bool)
                                                    {
                                                        bool rv = (bool)rval;
                                                        rstate = (rv ? CheckState.Checked : CheckState.Unchecked);
                                                    }
                                                    if (rval is CheckState)
                                                    {
                                                        CheckState rv = (CheckState)rval;
                                                        rstate = rv;
                                                    }
                                                    CheckBoxEditor.DrawItem(g, checkrect, rstate, false);
                                                }
                                                else if ((int)EditMode != (int)EditMode.None && col.Editable && editor is ColorEditor)
                                                {
                                                    customargs.DrawCellBackground();
                                                    customargs.DrawCellBorder();
                                                    object rval = rowInfo.Row.RowData[col.DataIndex];
                                                    // A value that is not a Color is drawn as white.
                                                    ColorEditor.DrawItem(g, rowcellrect, (rval != null && rval.GetType() == typeof(Color) ? (Color)rval : Color.White));
                                                }
                                                else
                                                {
                                                    PaintGridCell(g, gc, cellstyle, rowcellrect, cellvalue);
                                                }
                                            }
                                            // The region is added even for custom-drawn cells, so
                                            // clicks and focus work the same for every cell.
                                            mHitRegions.Add(new StackedGridHitInfo(StackedGridHitInfo.HitType.RowCell, rowcellrect, level, rowInfo.Row, col, this));
                                            if (focused)
                                                DrawFocusRectangle(g, rowcellrect);
                                        }
                                    }
                                }
                                finally
                                {
                                    g.Restore(layoutState);
                                    rowNum++;
                                }
                            }
                            finally
                            {
                                g.Restore(rowState);
                            }
                        }
                    }

                    //  Paint headers from bottom up.

                    for (int level = rows.Count - 1; level > 0; level--)
                    {
                        List<StackedGridDataModel.RenderRow> rowList = rows[level];
                        // Rows sharing a ParentAddress are consecutive, so this gives one header
                        // per parent group, drawn with its bottom edge at the top of the group's
                        // first rendered row. Level 0 is skipped because OnPaint draws its header.
                        RowAddress prevAddress = RowAddress.Empty;
                        foreach (StackedGridDataModel.RenderRow rowInfo in rowList)
                        {
                            RowAddress addr = rowInfo.Row.RowAddress.ParentAddress;
                            if (!prevAddress.Equals(addr))
                            {
                                prevAddress = addr;
                                this.PaintColumnHeader(level,
                                                        drawRect.Top + rowInfo.RowSpan.Start - offset,
                                                        g, gc);
                            }
                        }
                    }

                    // rowNum counts every row painted at any level during this paint.
                    if (this.Metrics.Tracking)
                        this.Metrics.RenderedRows.SetValue(rowNum);


                    var paintPostArgs = new PostPaintEventArgs(g, paintArgs.Tag);
                    OnPostPaint(paintPostArgs);
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                g.Restore(state);
            }
        }
        

        /// <summary>
        /// Inset by one pixel on the left and top so the dotted rectangle is not drawn over the
        /// cell's top or left gridline.
        /// </summary>
        private void DrawFocusRectangle(Graphics g, Rectangle focusrect)
        {
            focusrect.X += 1;
            focusrect.Width -= 1;
            focusrect.Y += 1;
            focusrect.Height -= 1;
            ControlPaint.DrawFocusRectangle(g, focusrect);
        }

        /// <summary>
        /// Returns the X where a level's first column starts. Non-leaf level L gets (L+1) times the
        /// gutter width; the leaf level shares its parent's offset. With three levels the results
        /// are 32, 64, 64; with one level, 0; any other level gets 0.
        /// </summary>
        private int GetGutter(int level)
        {
            if (level < mDataAdapter.GetLevelCount() - 1)
            {
                return (level + 1) * mLevelGutterWidth;
            }
            else if (level == mDataAdapter.GetLevelCount() - 1)
            {
                return level * mLevelGutterWidth;
            }
            return 0;
        }

        /// <summary>
        /// Fills the background, draws gridlines for the current GridLines mode, then draws the
        /// text inside the style margins. The clip is restored at the end so the caller's clip is
        /// unchanged.
        /// </summary>
        private void PaintGridCell(Graphics g, GraphicsCache gc, Style style, Rectangle rect, string value)
        {
            var gState = g.Save();
            Style gridStyle = mStyleCollection["Grid"];

            Brush bgBrush = gc.GetBackgroundBrush(style);
            g.FillRectangle(bgBrush, rect.X, rect.Y, rect.Width, rect.Height);
            Pen gridPen = gc.GetPen(GridlineColor);
            if (mShowGridLines == GridLines.Both)
            {
                g.DrawRectangle(gridPen, rect.X, rect.Y, rect.Width, rect.Height);
            }
            else if (mShowGridLines == GridLines.Horizontal)
            {
                g.DrawLine(gridPen, rect.Left, rect.Top, rect.Right, rect.Top);
                g.DrawLine(gridPen, rect.Left, rect.Bottom, rect.Right, rect.Bottom);
            }
            else if (mShowGridLines == GridLines.Vertical)
            {
                g.DrawLine(gridPen, rect.Left, rect.Top, rect.Left, rect.Bottom);
                g.DrawLine(gridPen, rect.Right, rect.Top, rect.Right, rect.Bottom);
            }
            // The text box is inset by the style margins; with 2-pixel margins a 100 by 17 cell
            // gives a 96 by 13 text area.
            Rectangle cellRect = new Rectangle(style.MarginLeft + rect.X, style.MarginTop + rect.Y, 
                                                rect.Width - (style.MarginLeft + style.MarginRight), 
                                                rect.Height - (style.MarginTop + style.MarginBottom));
            // The clip is the full cell, intersected with the current clip, so text can never
            // spill into the next cell or above the grid area.
            g.SetClip(rect, CombineMode.Intersect);

            Font font = gc.GetFont(style, this.Font);
            StringFormat sf = gc.GetStringFormat(style, value);
            mTextRenderer.DrawString(g, value, font, style.ForeColor, style.BackColor, cellRect, sf);

            g.Restore(gState);
        }

        /// <summary>
        /// Draws the gutter background and gridlines, and for non-empty rows a down or right arrow
        /// sized to 60 percent of the smaller side and centered. For a 32 by 17 cell the arrow box
        /// is 10 by 10.
        /// </summary>
        private void PaintRowExpandCollapseGlyph(Graphics g, GraphicsCache gc, Style style, Rectangle rect, bool expanded, bool isempty)
        {
            Style gridStyle = mStyleCollection["Grid"];
            Brush bgBrush = gc.GetBackgroundBrush(style);
            g.FillRectangle(bgBrush, rect.X, rect.Y, rect.Width, rect.Height);
            Pen gridPen = gc.GetPen(GridlineColor);
            if (mShowGridLines == GridLines.Both)
            {
                g.DrawRectangle(gridPen, rect.X, rect.Y, rect.Width, rect.Height);
            }
            else if (mShowGridLines == GridLines.Horizontal)
            {
                g.DrawLine(gridPen, rect.Left, rect.Top, rect.Right, rect.Top);
            }
            else if (mShowGridLines == GridLines.Vertical)
            {
                g.DrawLine(gridPen, rect.Left, rect.Top, rect.Left, rect.Bottom);
                g.DrawLine(gridPen, rect.Right, rect.Top, rect.Right, rect.Bottom);
            }

            if (!isempty)
            {

                int dim = (int)(Math.Min(rect.Height, rect.Width) * 0.6f);
                Rectangle glyphRect = new Rectangle(0, 0, dim, dim);
                if (expanded)
                {
                    DrawingUtil.DrawArrowDown(g,
                                                gc,
                                                DrawingUtil.CenterRect(glyphRect, rect),
                                                ThemeScrollControl.DefaultScrollbarStyle.ArrowForecolor);
                }
                else
                {
                    DrawingUtil.DrawArrowRight(g,
                                                gc,
                                                DrawingUtil.CenterRect(glyphRect, rect),
                                                ThemeScrollControl.DefaultScrollbarStyle.ArrowForecolor);
                }
            }
        }

       

        /// <summary>
        /// Negative DataIndex values select diagnostic columns from DiagDataIndex; those skip
        /// CustomFormatCellDisplayText. Other values use the column's FormatType. A null value
        /// gives an empty string, but the event is still raised with the null raw value.
        /// </summary>
        internal string FormattedCellValue(StackedGridRow row, StackedGridColumn col)
        {
            string value = String.Empty;
            // A negative index that is not a defined DiagDataIndex value shows "<error>" instead
            // of throwing.
            if (col.DataIndex < 0)
            {
                if (Enum.IsDefined(typeof(DiagDataIndex), col.DataIndex))
                {
                    DiagDataIndex diagEnum = (DiagDataIndex)col.DataIndex;
                    switch (diagEnum)
                    {
                        case DiagDataIndex.StackedChildRowCount:
                            value = row.ChildRows != null ? row.ChildRows.Count.ToString() : "-";
                            break;
                        case DiagDataIndex.RowId:
                            value = row.RowID.ToString();
                            break;
                        default:
                            value = $"<error: {diagEnum}> not supported";
                            break;
                    }
                }
                else
                {
                    value = "<error>";
                }
            }
            else
            {
                object rawvalue = row.RowData[col.DataIndex];
                if (rawvalue != null)
                {
                    try
                    {
                        switch (col.FormatType)
                        {
                            case FormatType.None:
                                value = String.Format("{0}", rawvalue);
                                break;
                            case FormatType.DateTime:
                                // FormatString is a full composite format. For example "{0:N2}"
                                // turns 1234.5 into "1,234.50" under an en-US culture; an empty
                                // string falls back to "{0:G}" for dates and "{0}" otherwise.
                                value = (col.FormatString != String.Empty ? String.Format(col.FormatString, rawvalue) : String.Format("{0:G}", rawvalue));
                                break;
                            case FormatType.Numeric:
                                value = (col.FormatString != String.Empty ? String.Format(col.FormatString, rawvalue) : String.Format("{0}", rawvalue));
                                break;
                            case FormatType.Other:
                                value = (col.FormatString != String.Empty ? String.Format(col.FormatString, rawvalue) : String.Format("{0}", rawvalue));
                                break;
                            default:
                                value = String.Format("{0}", rawvalue);
                                break;
                        }
                    }
                    catch (FormatException e)
                    {
                        Tracing.ErrorTrace("T4Grid.FormattedCellValue(), Error: Column format string or value caused a FormatException: {0}", e.ToString());
                        value = "<error>";
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("T4Grid.FormattedCellValue(), Error: Formatting failed with exception: {0}", e);
                        value = "<error>";
                    }

                }
                // The handler receives the raw value and the text built so far; any failure above
                // has already replaced that text with "<error>".
                var args = new StackedGridCustomFormatTextEventArgs(new StackedGridViewRow(row, this), col, rawvalue, value);
                OnCustomFormatCellDisplayText(args);
                value = args.FormattedValue;
            }
            return value;
        }

        /// <summary>
        /// Applies the same style layering PaintGridArea uses for one cell and raises the same
        /// style events, so the caller gets the style the cell would be painted with. Handlers
        /// therefore run once more for each call.
        /// </summary>
        internal Style GetCellRenderStyle(StackedGridRow row, StackedGridColumn col)
        {
            Style gridStyle = mStyleCollection["Grid"];
            Style defaultCellStyle = new Style("", gridStyle, mStyleCollection["Row"]);
            Style selectedCellStyle = mStyleCollection["SelectedRow"];

            //  Determine cell styling.

            bool isSelectedRow = mSelectedRows.Contains(row);
            Style rowstyle = (Style)defaultCellStyle.Clone();

            if (!row.IsEmpty)
            {
                this.OnCustomRowStyle(new StackedGridCustomRowStyleEventArgs(new StackedGridViewRow(row, this), rowstyle));
            }
            else
            {
                this.OnCustomEmptyRowStyle(new StackedGridCustomEmptyRowStyleEventArgs(row.RowAddress.Length, rowstyle));
            }

            bool focused = (mFocus != null && mFocus.Row != null && mFocus.Column != null && mFocusMode == FocusMode.CellFocus &&
                                (row == mFocus.Row && col == mFocus.Column));

            Style cellstyle = new Style("", rowstyle, col.Style);
            if (isSelectedRow && !focused)
            {
                cellstyle = new Style("", cellstyle, selectedCellStyle);
            }

            this.OnCustomCellStyle(new StackedGridCustomCellStyleEventArgs(new StackedGridViewRow(row, this), col, cellstyle, focused, isSelectedRow));

            return cellstyle;
        }

        /// <summary>
        /// A point within 3 pixels of a header cell's right edge counts as a sizing handle. So does
        /// a point within 3 pixels of its left edge, when another rendered column lies to its left,
        /// which lets the boundary be grabbed from either side. The first rendered column's left
        /// edge has no handle.
        /// </summary>
        private bool TestColumnSizingHandle(int x, StackedGridHitInfo hit)
        {
            if (hit.Hit == StackedGridHitInfo.HitType.ColumnHeaderCell && hit.Column != null)
            {
                if (Math.Abs(x - hit.BoundingRect.Right) < 4)
                {
                    return true;
                }
                else if (Math.Abs(x - hit.BoundingRect.Left) < 4)
                {
                    //  Get render columns for each level.

                    List<RenderColumn> cols = GetRenderColumns(hit.Level, this.HorizontalScrollPosition);
                    RenderColumn priorRenderCol = null;
                    for (int i = 0; i < cols.Count; i++)
                    {
                        if (cols[i].Column == hit.Column)
                        {
                            break;
                        }
                        else
                        {
                            priorRenderCol = cols[i];
                        }
                    }
                    if (priorRenderCol != null)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Only starts from an idle mouse state on a header cell that has a column. A press near
        /// the right edge sizes that column; a press near the left edge sizes the column to its
        /// left, anchored at that column's start.
        /// </summary>
        private void BeginColumnDragSize(int x, StackedGridHitInfo hit)
        {
            if (this.mMouseState != MouseState.None)
            {
                return;
            }
            if (x < 0)
            {
                return;
            }
            if (hit.Hit != StackedGridHitInfo.HitType.ColumnHeaderCell)
            {
                return;
            }
            if (hit.Column == null)
            {
                return;
            }

            if (Math.Abs(x - hit.BoundingRect.Right) < 4)
            {
                mDragSizeColumn = hit.Column;
                mDragSizeColumnEdge = hit.BoundingRect.Left;
            }
            else if (Math.Abs(x - hit.BoundingRect.Left) < 4)
            {
                //  Get render columns for each level.

                List<RenderColumn> cols = GetRenderColumns(hit.Level, this.HorizontalScrollPosition);
                RenderColumn priorRenderCol = null;
                for (int i = 0; i < cols.Count; i++)
                {
                    if (cols[i].Column == hit.Column)
                    {
                        break;
                    }
                    else
                    {
                        priorRenderCol = cols[i];
                    }
                }
                if (priorRenderCol != null)
                {
                    mDragSizeColumn = priorRenderCol.Column;
                    mDragSizeColumnEdge = priorRenderCol.XBounds.Start;
                }
            }
            if (mDragSizeColumn != null)
            {
                mDragSizeColumnLevel = hit.Level;
                this.mMouseState = MouseState.SizingColumn;
                // The header repaints first, showing the focus rectangle for the sized column, and
                // only then is the XOR line drawn. Drawing the line before a repaint would have it
                // wiped out.
                DoRefresh(true);
                UpdateColumnDragSizePosition(x);
            }
        }

        private void UpdateColumnDragSizePosition(int x)
        {
            using (Graphics paintcontext = this.CreateGraphics())
            {
                UpdateColumnDragSizePosition(paintcontext, x);
            }
        }

        /// <summary>
        /// Uses the GDI R2_NOT raster operation, so drawing the same rectangle twice restores the
        /// pixels. The previous line is inverted again to erase it, then a 2-pixel line is inverted
        /// at the new X. A negative x only erases.
        /// </summary>
        private void UpdateColumnDragSizePosition(Graphics g, int x)
        {
            int lastPosX = (mDragSizeCurrPosition - this.HorizontalScrollPosition);
            Point lastLineTop = new Point(lastPosX, this.ClientRectangle.Top);
            if (mDragSizeCurrPosition >= 0)
            {
                lastLineTop.Offset(-1, 0);
                Rectangle prevDragLine = new Rectangle(lastLineTop, new Size(2, this.ClientRectangle.Height));

                IntPtr lhdc = g.GetHdc();
                int old = Gdi32.SetROP2(lhdc, Gdi32.R2_NOT);
                Gdi32.Rectangle(lhdc, prevDragLine.Left, prevDragLine.Top, prevDragLine.Right, prevDragLine.Bottom);
                Gdi32.SetROP2(lhdc, old);
                g.ReleaseHdc(lhdc);
            }
            if (x >= 0)
            {
                lastPosX = (mDragSizeCurrPosition - this.HorizontalScrollPosition);
                int edgeposX = mDragSizeColumnEdge - this.HorizontalScrollPosition;
                // The line cannot move left of the column's start edge, so the width from the drag
                // never goes below about one pixel.
                if (x < edgeposX)
                {
                    x = edgeposX;
                }
                mDragSizeCurrPosition = x + this.HorizontalScrollPosition;
                lastLineTop = new Point(x, this.ClientRectangle.Top);
                lastLineTop.Offset(-1, 0);
                Rectangle dragline = new Rectangle(lastLineTop, new Size(2, this.ClientRectangle.Height));

                IntPtr hdc = g.GetHdc();
                int orop = Gdi32.SetROP2(hdc, Gdi32.R2_NOT);
                Gdi32.Rectangle(hdc, dragline.Left, dragline.Top, dragline.Right, dragline.Bottom);
                Gdi32.SetROP2(hdc, orop);
                g.ReleaseHdc(hdc);
            }
            else
            {
                mDragSizeCurrPosition = -1;
            }
        }

        /// <summary>
        /// An x of -1 cancels the resize, as Escape does: the line is erased and no width changes.
        /// Otherwise the width becomes the release X minus the start edge plus 1, at least 1; an
        /// edge at 100 and a release at 180 give 81.
        /// </summary>
        private void EndColumnDragSize(int x)
        {
            if (mMouseState != MouseState.SizingColumn)
            {
                return;
            }
            UpdateColumnDragSizePosition(-1);
            mMouseState = MouseState.None;
            if (x != -1)
            {
                Rectangle visrect = this.ScrollableRectangle;
                mDragSizeCurrPosition = x;
                //  Set Column width
                int width = mDragSizeCurrPosition - mDragSizeColumnEdge + 1;
                mDragSizeColumn.SetLayoutWidth(Math.Max(1, width));// Use Layout width to prevent blowing out of column max width constraints.
                // With AllColumnsSameWidth the resized width is copied to every column of the
                // level; otherwise the stretch columns are laid out again around the resized
                // column.
                if ((mColumns[mDragSizeColumnLevel].ColumnHeaderOptions & ColumnHeaderOptions.AllColumnsSameWidth) == ColumnHeaderOptions.AllColumnsSameWidth)
                {
                    foreach (StackedGridColumn col in mColumns[mDragSizeColumnLevel])
                    {
                        col.Width = mDragSizeColumn.Width;
                    }
                    DoRefresh(false);
                }
                else
                {
                    LayoutColumns(mDragSizeColumnLevel, mDragSizeColumn);
                    DoRefresh(false);
                }

                OnColumnWidthChanged(new StackedGridColumnChangedEventArgs(mDragSizeColumn));
            }

            mDragSizeCurrPosition = -1;
            mDragSizeColumnEdge = -1;
            mDragSizeColumn = null;
        }

        /// <summary>
        /// The caller passes the X of the original press, so the drop line starts where the drag
        /// began rather than where the threshold was crossed.
        /// </summary>
        private void BeginColumnDragMove(int x, StackedGridHitInfo hit)
        {
            if (this.mMouseState != MouseState.None)
            {
                return;
            }
            if (hit.Column == null)
            {
                return;
            }

            mDragMoveColumn = hit.Column;
            mDragMoveColumnLevel = hit.Level;
            this.UpdateColumnDragMove(x);
            mMouseState = MouseState.MovingColumn;
            DoRefresh(true);
        }

        private void UpdateColumnDragMove(int x)
        {
            using (Graphics paintcontext = this.CreateGraphics())
            {
                UpdateColumnDragMove(paintcontext, x);
            }
        }

        /// <summary>
        /// The drop line snaps to whichever boundary of the column under the pointer is nearer.
        /// When the pointer is over no rendered column of the dragged level, the method returns
        /// without drawing.
        /// </summary>
        private void UpdateColumnDragMove(Graphics g, int x)
        {
            RenderColumn col = ComputeColumnDragMoveDropColumn(x);
            if (col == null)
            {
                return;
            }
            int droppos = -1;
            if (Math.Abs(x - col.XBounds.Start) < Math.Abs(x - col.XBounds.End))
            {
                droppos = col.XBounds.Start;
            }
            else
            {
                droppos = col.XBounds.End;
            }

            int lastPosX = this.mDragMoveCurrPosition;
            Point lastLineTop = new Point(lastPosX, this.ClientRectangle.Top);
            Point lastLineBottom = new Point(lastPosX, this.ClientRectangle.Bottom);
            if (mDragMoveCurrPosition >= 0)
            {
                lastLineTop.Offset(-1, 0);
                lastLineBottom.Offset(1, 0);
                Rectangle prevDragLineTop = new Rectangle(lastLineTop, new Size(2, this.ClientRectangle.Height));

                IntPtr lhdc = g.GetHdc();
                int old = Gdi32.SetROP2(lhdc, Gdi32.R2_NOT);
                Gdi32.Rectangle(lhdc, prevDragLineTop.Left, prevDragLineTop.Top, prevDragLineTop.Right, prevDragLineTop.Bottom);
                Gdi32.SetROP2(lhdc, old);
                g.ReleaseHdc(lhdc);
            }
            if (x >= 0)
            {
                mDragMoveCurrPosition = droppos;
                lastPosX = this.mDragMoveCurrPosition;
                lastLineTop = new Point(lastPosX, this.ClientRectangle.Top);
                lastLineBottom = new Point(lastPosX, this.ClientRectangle.Bottom);
                lastLineTop.Offset(-1, 0);
                lastLineBottom.Offset(1, 0);
                Rectangle dragLineTop = new Rectangle(lastLineTop, new Size(2, this.ClientRectangle.Height));

                IntPtr hdc = g.GetHdc();
                int orop = Gdi32.SetROP2(hdc, Gdi32.R2_NOT);
                Gdi32.Rectangle(hdc, dragLineTop.Left, dragLineTop.Top, dragLineTop.Right, dragLineTop.Bottom);
                Gdi32.SetROP2(hdc, orop);
                g.ReleaseHdc(hdc);
            }
            else
            {
                mDragMoveCurrPosition = -1;
            }
        }

        /// <summary>
        /// Inside 10 pixels of either edge the grid scrolls every 20 ms by an amount that grows
        /// with the distance into the band. For example, at the left edge 0 an x of 4 scrolls 6
        /// pixels per tick. An x of -1 never starts a leftward scroll.
        /// </summary>
        private void StartColumnDragMoveAutoScroll(int x)
        {
            Rectangle scrollableRect = this.ScrollableRectangle;

            if (x != -1 && x < scrollableRect.Left + 10)
            {
                mDragMoveAutoScroller.ScrollDirection = AutoScrollDirection.Decreasing;
                mDragMoveAutoScroller.ScrollInterval = 20;
                mDragMoveAutoScroller.ScrollAmount = scrollableRect.Left - x + 10;
                if (!mDragMoveAutoScroller.Active)
                {
                    mDragMoveAutoScroller.Start();
                }
            }
            else if (x > scrollableRect.Right - 10)
            {
                mDragMoveAutoScroller.ScrollDirection = AutoScrollDirection.Increasing;
                mDragMoveAutoScroller.ScrollInterval = 20;
                mDragMoveAutoScroller.ScrollAmount = x - scrollableRect.Right + 10;
                if (!mDragMoveAutoScroller.Active)
                {
                    mDragMoveAutoScroller.Start();
                }
            }
            else
            {
                mDragMoveAutoScroller.Stop();
            }
        }

        private void StopColumnDragMoveAutoScroll()
        {
            mDragMoveAutoScroller.Stop();
        }

        /// <summary>
        /// Works out the target display index from the drop column and the side nearer the pointer.
        /// Dropping column 4 on column 1 nearer its right edge gives 2, nearer its left gives 1.
        /// Dropping column 1 on column 3 gives 3 or 2 the same way. A drop onto the dragged column
        /// itself changes nothing.
        /// </summary>
        private void EndColumnDragMove(int x)
        {
            this.StopColumnDragMoveAutoScroll();
            if (mMouseState != MouseState.MovingColumn)
            {
                return;
            }
            if (x != -1)
            {
                RenderColumn dropCol = ComputeColumnDragMoveDropColumn(x);
                if (dropCol != null && dropCol.Column != mDragMoveColumn)
                {
                    int displayidx = dropCol.Column.DisplayIndex;
                    if (displayidx < mDragMoveColumn.DisplayIndex)
                    {
                        displayidx++;
                    }
                    if (Math.Abs(x - dropCol.XBounds.Start) < Math.Abs(x - dropCol.XBounds.End))
                    {
                        displayidx--;
                    }

                    if (displayidx > mDragMoveColumn.DisplayIndex ||
                        displayidx < mDragMoveColumn.DisplayIndex)
                    {
                        mColumns[mDragMoveColumnLevel].MoveColumn(mDragMoveColumn, displayidx);
                    }
                }
            }
            this.UpdateColumnDragMove(-1);
            StackedGridColumn movedCol = mDragMoveColumn;
            mMouseState = MouseState.None;

            mDragMoveCurrPosition = -1;
            mDragMoveStartPosition = -1;
            mDragMoveColumn = null;

            // The event is raised before the final repaint and carries the moved column even if
            // its position did not change.
            OnColumnDragMoved(new StackedGridColumnChangedEventArgs(movedCol));

            DoRefresh(false);
        }

        /// <summary>
        /// Returns the first render column of the dragged column's level whose half-open X range
        /// contains x, or null.
        /// </summary>
        private RenderColumn ComputeColumnDragMoveDropColumn(int x)
        {
            List<RenderColumn> cols = GetRenderColumns(mDragMoveColumnLevel, this.HorizontalScrollPosition);
            RenderColumn dropCol = null;
            for (int i = 0; i < cols.Count; i++)
            {
                if (x >= cols[i].XBounds.Start &&
                    x < cols[i].XBounds.End)
                {
                    if (dropCol == null)
                    {
                        dropCol = cols[i];
                    }

                }
            }
            return dropCol;
        }

        /// <summary>
        /// The sort state lives in the level's column collection. The level models are rebuilt so
        /// each comparer picks up the new sort, and then the filter and sort pass is queued.
        /// </summary>
        public void SortColumn(StackedGridColumn col, int level, SortDirection dir, bool preservesort)
        {
            if (col == null)
            {
                Tracing.ErrorTrace("StackedGridView.SortColumn(), Invalid (null) column.");
                return;
            }

            mColumns[level].SortColum(col, dir, preservesort);

            UpdateLevelModelsAndRowHeights();
            BeginUpdateFilterSort();
        }

        private bool IsRowSelected(StackedGridRow row)
        {
            return mSelectedRows.Contains(row);
        }

        private void ClearRowSelection()
        {
            mSelectedRows.Clear();
        }

        /// <summary>
        /// With includeParentRows, ancestors are added first, by trimming the last index off the
        /// address recursively; for example [2,0,5] adds [2], then [2,0], then the row itself.
        /// Returns whether this row was newly added.
        /// </summary>
        private bool AddRowSelection(StackedGridRow row, bool includeParentRows)
        {
            if (includeParentRows)
            {
                if (row.RowAddress.Length > 1)
                {
                    int[] parentaddr = new int[row.RowAddress.Length - 1];
                    for (int i = 0; i < parentaddr.Length; i++)
                    {
                        parentaddr[i] = row.RowAddress[i];
                    }
                    StackedGridRow parentrow = mDataModel.GetRowWithAddress(parentaddr);
                    if (parentrow != null)
                    {
                        AddRowSelection(parentrow, true);
                    }
                }
            }
            if (!mSelectedRows.Contains(row))
            {
                mSelectedRows.Add(row);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Deselecting the focused row also clears focus, so no focus rectangle is left on an
        /// unselected row.
        /// </summary>
        private bool RemoveRowSelection(StackedGridRow row)
        {
            if (mFocus != null &&
                mFocus.Row == row)
            {
                mFocus = null;
            }
            if (mSelectedRows.Contains(row))
            {
                mSelectedRows.Remove(row);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Commits the new bool value for each row through the adapter. A failure on one row is
        /// traced and the loop goes on. EditValueCommitted is posted with BeginInvoke only for rows
        /// the adapter accepted, so handlers run after this method returns.
        /// </summary>
        private void ToggleSelectedBoolValues(List<StackedGridRow> rows, bool setchecked, StackedGridColumn col)
        {
            BeginUpdate();
            try
            {
                foreach (StackedGridRow row in rows)
                {
                    try
                    {
                        //  Set value of row in data adapterto checked value.
                        object olddata = row.RowData[col.DataIndex];
                        // The old value is read from the row object the caller passed, before the
                        // adapter changes anything.
                        bool setvalok = mDataAdapter.CommitGridEdit(this, row.RowAddress, col.DataIndex, setchecked);

                        if (setvalok && EditValueCommitted != null)
                        {
                            var args = new StackedGridEditorEventArgs(new StackedGridViewRow(row, this), col, olddata, setchecked);
                            this.BeginInvoke(EditValueCommitted, this, args);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StackedGridView.ToggleSelectedBoolValues(), Error: {0}", e);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StackedGridView.ToggleSelectedBoolValues(), Error: {0}", e);
            }
            finally
            {
                this.EndUpdate(true);
            }
        }

        /// <summary>
        /// Same as ToggleSelectedBoolValues for CheckState values, except that EditValueCommitted
        /// is posted for each row whatever CommitGridEdit returns.
        /// </summary>
        private void ToggleSelectedCheckStateValues(List<StackedGridRow> rows, CheckState setState, StackedGridColumn col)
        {
            BeginUpdate();
            try
            {
                foreach (StackedGridRow row in rows)
                {
                    try
                    {
                        object olddata = row.RowData[col.DataIndex];
                        mDataAdapter.CommitGridEdit(this, row.RowAddress, col.DataIndex, setState);

                        if (EditValueCommitted != null)
                        {
                            var args = new StackedGridEditorEventArgs(new StackedGridViewRow(row, this), col, olddata, setState);
                            this.BeginInvoke(EditValueCommitted, this, args);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StackedGridView.ToggleSelectedBoolValues(), Error: {0}", e);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("T4Grid.ToggleSelectedBoolValues(), Error: {0}", e);
            }
            finally
            {
                this.EndUpdate(true);
            }
        }
        
        /// <summary>
        /// Applies a press or drag-move on a row cell: it may toggle a checkbox column, moves
        /// focus, then updates the selection by mode and modifier keys, and raises SelectionChanged
        /// only when the selected set differs.
        /// </summary>
        private void SelectRow(StackedGridHitInfo hit, bool drag)
        {
            // During a drag, nothing is recomputed while the pointer stays on the row added last,
            // so mouse moves inside one row do no work.
            if (drag && mSelectedRows.Count > 0 && mSelectedRows[mSelectedRows.Count - 1] == hit.Row)
            {
                return;
            }
            // GetAsyncKeyState sets the high bit while the key is physically down at the time of
            // the call, so the live keyboard is read rather than the modifier state stored with
            // the mouse message.
            bool ctrldown = ((User32.GetAsyncKeyState(Keys.ControlKey) & 0x8000) != 0);
            bool shiftdown = ((User32.GetAsyncKeyState(Keys.ShiftKey) & 0x8000) != 0);

            IGridEditor editor = null;
            if (this.EditMode != EditMode.None && hit.Column != null &&
                hit.Column.Editable)
            {
                editor = mEditors.GetEditor(hit.Column);
            }


            // The checkbox value is read from the current snapshot's row with the same level and
            // ID, because hit.Row may belong to an older snapshot.
            StackedGridRow focusCopy = mDataModel.GetRowWithID(hit.Level, hit.Row.RowID);

            // A fresh press on an already-selected row in an editable checkbox column toggles the
            // value for all toggle rows and leaves selection and focus unchanged. A press on the
            // focused cell itself returns here without toggling.
            if (!drag && mSelectedRows.Contains(hit.Row) && this.EditMode != EditMode.None && editor is CheckBoxEditor)
            {
                //  Reverse data value of checkbox if in editable mode.

                if (hit == mFocus)
                {
                    return;
                }
                else
                {
                    //  Reverse value of current cell data.
                    mMouseState = MouseState.None;
                    {
                        object chkval = focusCopy.RowData[hit.Column.DataIndex];
                        if (chkval is bool)
                        {
                            var bval = (bool)chkval;
                            // The new value is the inverse of the clicked row's value and goes to
                            // every toggle row, so a mixed selection becomes uniform.
                            ToggleSelectedBoolValues(GetCheckboxToggleRows(), !bval, hit.Column);
                        }
                        if (chkval is CheckState)
                        {
                            var cstate = (CheckState)chkval;
                            ToggleSelectedCheckStateValues(GetCheckboxToggleRows(), (cstate == CheckState.Checked ? CheckState.Unchecked : CheckState.Checked), hit.Column);
                        }
                    }
                }
                return;
            }

            // Focus moves before the selection-mode check, so a click focuses the cell even when
            // selection is disabled.
            SetFocus(hit);

            if (mSelectionMode == SelectionMode.None)
            {
                return;
            }

            // A copy of the selection before this change, used below to decide whether to raise
            // SelectionChanged.
            List<StackedGridRow> oldsel = new List<StackedGridRow>(mSelectedRows);

            if (mSelectionMode == SelectionMode.SingleRow)
            {
                ClearRowSelection();
                AddRowSelection(hit.Row, false);
            }
            else if (mSelectionMode == SelectionMode.MultiRow)
            {
                if (!drag && !shiftdown)
                {
                    mSelectionStartRow = hit.Row;
                }
                // Shift replaces the selection with the range between the anchor and the clicked
                // row, and selects their ancestors too.
                if (shiftdown)
                {
                    this.ClearRowSelection();
                    foreach (StackedGridRow row in this.mDataModel.GetRowsBetween(hit.Row, mSelectionStartRow))
                    {
                        this.AddRowSelection(row, true);
                    }
                }
                else if (ctrldown)
                {
                    // A ctrl press toggles just the clicked row and saves the selection as it
                    // stood before the toggle. A ctrl drag then restores that saved selection and
                    // adds the range from the anchor on each step.
                    if (!drag)
                    {
                        mSelectionStartRow = hit.Row;
                        mOldSelection.Clear();
                        mOldSelection.AddRange(mSelectedRows);

                        if (mSelectedRows.Contains(hit.Row))
                        {
                            this.RemoveRowSelection(hit.Row);
                        }
                        else
                        {
                            this.AddRowSelection(hit.Row, true);
                        }
                    }
                    else
                    {
                        if (hit.Row != mSelectionStartRow)
                        {
                            this.ClearRowSelection();
                            this.mSelectedRows.AddRange(mOldSelection);
                            foreach (StackedGridRow row in this.mDataModel.GetRowsBetween(hit.Row, mSelectionStartRow))
                            {
                                this.AddRowSelection(row, true);
                            }
                        }
                    }
                }
                else
                {
                    // A plain press selects only the clicked row and its ancestors; a plain drag
                    // replaces the selection with the range from the anchor.
                    if (!drag)
                    {
                        mSelectionStartRow = hit.Row;
                        this.ClearRowSelection();
                        this.AddRowSelection(hit.Row, true);
                    }
                    else
                    {
                        this.ClearRowSelection();
                        foreach (StackedGridRow row in this.mDataModel.GetRowsBetween(hit.Row, mSelectionStartRow))
                        {
                            this.AddRowSelection(row, true);
                        }
                    }
                }
            }

            //  A selection has changed
            if (mSelectedRows.Count != oldsel.Count)
            {
                this.OnSelectionChanged();
            }
            else if (mSelectedRows.Count > 0)
            {
                //  Row contents have changed
                bool selchanged = false;
                // With equal counts, the selection changed only if some current row is missing
                // from the old list.
                foreach (StackedGridRow row in mSelectedRows)
                {
                    if (!oldsel.Contains(row))
                    {
                        selchanged = true;
                        break;
                    }
                }
                if (selchanged)
                {
                    this.OnSelectionChanged();
                }
            }
        }

        /// <summary>
        /// Returns the selected rows, or else the focused row, or else an empty list. It always
        /// returns a new list, so the toggle loops are not affected by later selection changes.
        /// </summary>
        private List<StackedGridRow> GetCheckboxToggleRows()
        {
            if (mSelectedRows.Count > 0)
            {
                return new List<StackedGridRow>(mSelectedRows);
            }
            else if (mFocus != null && mFocus.Row != null)
            {
                return new List<StackedGridRow> { mFocus.Row };
            }
            else
            {
                return new List<StackedGridRow>();
            }
        }

        /// <summary>
        /// Stops auto-scroll and drops the saved ctrl selection; the current selection itself is
        /// kept.
        /// </summary>
        private void EndSelectRows()
        {
            this.StopRowSelectionAutoScroll();
            mMouseState = MouseState.None;
            mOldSelection.Clear();
        }

        /// <summary>
        /// Above the top band of the row area, the grid scrolls up by a fixed amount every 125 ms.
        /// Within 10 pixels of the bottom of the client area, or below it, the amount grows with
        /// depth; with a bottom of 400, a y of 410 gives (410 - 400 + 10) / 2 = 10.
        /// </summary>
        private void StartRowSelectionAutoScroll(int y)
        {
            if (y < ScrollableRectangle.Top + 10)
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
            mLastDirection = 0;
        }

        private void SetFocusMode(FocusMode fmode)
        {
            mFocusMode = fmode;
            DoRefresh(false);
        }

        /// <summary>
        /// In FocusMode None the request is ignored and focus stays as it was. Otherwise any open
        /// edit is committed, the new hit becomes focus, and EditOnFocus starts editing at once for
        /// an editable column.
        /// </summary>
        private void SetFocus(StackedGridHitInfo hit)
        {
            bool focuschanged = false;

            if (mFocusMode != FocusMode.None)
            {
                focuschanged = true;
                EndEditCell(false);

                mFocus = hit;
                if (hit != null && hit.Column != null &&
                    this.EditMode == EditMode.EditOnFocus && hit.Column.Editable)
                {
                    BeginEditCell();
                }
            }

            if (focuschanged)
            {
                DoRefresh(true);
            }
        }

        private void MoveToNextRow()
        {

        }

        private void MoveToNextPage()
        {

        }

        private void MoveToPreviousRow() { }
        private void MoveToPreviousPage() { }

        private void MoveToNextColumn() { }
        private void MoveToPreviousColumn() { }

        private GridColumn[] GetLogicalDisplayColumns()
        {
            return new GridColumn[0];
        }

        private void IPopupEditor_ShowPopup(object sender, UserEdit.PopupEventArgs e)
        {
            //  Deregister the editor now; otherwise it would close the pop up.
            //
            mEditorHelper.DeregisterEditor();
        }

        /// <summary>
        /// Registers the editor again after its popup closes, so clicks outside the editor once
        /// more close the edit.
        /// </summary>
        private void IPopupEditor_ClosePopup(object sender, EventArgs e)
        {
            if (mActiveEditor != null)
            {

                mEditorHelper.RegisterEditor(this, mActiveEditor.Editor.Control);
            }
        }

        /// <summary>
        /// Opens an editor over the focused row cell when its column is editable. Any previous edit
        /// is committed first. CustomGridCellEditor may replace the editor or leave it null, which
        /// cancels. Checkbox editors toggle the value at once and are never shown.
        /// </summary>
        private void BeginEditCell()
        {
            EndEditCell(false);
            if (mFocus != null &&
                mFocus.Hit == StackedGridHitInfo.HitType.RowCell &&
                mFocus.Row != null &&
                mFocus.Column != null && mFocus.Column.Editable)
            {
                var editor = mEditors.GetEditor(mFocus.Column);
                var args = new StackedGridCustomCellEditorEventArgs(this, new StackedGridViewRow(mFocus.Row, this), mFocus.Column, editor);
                OnCustomGridCellEditor(args);

                if (args.Editor == null)
                {
                    //  Event handler did not supply a cell editor so just return.
                    return;
                }

                // The editor is placed over the cell's rectangle from the last paint and given the
                // cell's width.
                mActiveEditor = new ActiveEditor(args.Editor);
                mActiveEditor.Editor.Control.Location = mFocus.BoundingRect.Location;
                mActiveEditor.Editor.Control.Width = mFocus.BoundingRect.Width;

                // Registration lets the helper raise CloseEditor, which commits the edit, when the
                // user leaves the editor.
                mEditorHelper.RegisterEditor(this, mActiveEditor.Editor.Control);

                if (mActiveEditor.Editor is IPopupEditor)
                {
                    IPopupEditor popedit = mActiveEditor.Editor as IPopupEditor;

                    popedit.ShowPopup += IPopupEditor_ShowPopup;
                    popedit.PopupClosed += IPopupEditor_ClosePopup;
                }
                if (mActiveEditor.Editor.Control is ComboBox)
                {
                    // A ComboBox height cannot be set through Height, so its edit field is sized
                    // with CB_SETITEMHEIGHT, where -1 targets the selection field. Other controls
                    // take the cell height directly.
                    const int CB_SETITEMHEIGHT = 0x153;
                    User32.SendMessage(mActiveEditor.Editor.Control.Handle, CB_SETITEMHEIGHT, new IntPtr(-1), new IntPtr(mFocus.BoundingRect.Height - 6));
                }
                else
                {
                    mActiveEditor.Editor.Control.Height = mFocus.BoundingRect.Height;
                }

                // Opening a checkbox editor flips the value for all toggle rows right away and
                // loads the new value into the editor.
                if (mActiveEditor.Editor is CheckBoxEditor)
                {
                    //  Toggle the state.
                    //
                    StackedGridRow focusCopy = mDataModel.GetRowWithID(mFocus.Level, mFocus.Row.RowID);
                    object chkval = focusCopy.RowData[mFocus.Column.DataIndex];
                    if (chkval is bool)
                    {
                        bool bval = (bool)chkval;
                        bool checkvalue = !bval;
                        ToggleSelectedBoolValues(GetCheckboxToggleRows(), checkvalue, mFocus.Column);

                        mActiveEditor.Editor.SetEditorValue(checkvalue);
                    }
                    if (chkval is CheckState)
                    {
                        CheckState cstate = (CheckState)chkval;
                        CheckState newvalue = (cstate == CheckState.Checked ? CheckState.Unchecked : CheckState.Checked);
                        ToggleSelectedCheckStateValues(GetCheckboxToggleRows(), newvalue, mFocus.Column);
                        mActiveEditor.Editor.SetEditorValue(newvalue);
                    }

                }
                else
                {
                    // When the data index is beyond the row data, the error is traced and the
                    // editor keeps whatever value it held before.
                    if (mFocus.Row.RowData.Length > mFocus.Column.DataIndex)
                    {
                        mActiveEditor.Editor.SetEditorValue(mFocus.Row.RowData[mFocus.Column.DataIndex]);
                    }
                    else
                    {
                        Tracing.ErrorTrace("StackedGridView.BeginEditCell(), Error: Row data array does not contain data index.");
                    }
                }

                // Exactly these three handlers are removed again in EndEditCell.
                IGridEditorEvents geditev = mActiveEditor.Editor as IGridEditorEvents;
                if (geditev != null)
                {
                    geditev.EditorValueChanged += IGridEditorEvents_EditorValueChagned;
                    geditev.CommitEditor += IGridEditorEvents_CommitEditor;
                    geditev.CancelEditor += IGridEditorEvents_CancelEditor;
                }


                if (GlobalCustomizeGridEditor != null)
                {
                    try
                    {
                        GlobalCustomizeGridEditor(this, new CustomizeGridEditorEventArgs(mActiveEditor.Editor));
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StackedGridView.BeginEditCell(), Event T4Grid.GlobalCustomizeGridEditor raised an unhandled exception: {0}", e);
                    }
                }

                if (CustomizeGridEditor != null)
                {
                    try
                    {
                        CustomizeGridEditor(this, new CustomizeGridEditorEventArgs(mActiveEditor.Editor));
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StackedGridView.BeginEditCell(), Event CustomizeGridEditor raised an unhandled exception: {0}", e);
                    }
                }


                // A checkbox editor is neither shown nor focused, so its LostFocus never fires; it
                // stays the active editor until something else ends the edit.
                if (!(mActiveEditor.Editor is CheckBoxEditor))
                {
                    mActiveEditor.Editor.Control.Show();
                    mActiveEditor.Editor.Control.Focus();
                }
                if (AutoOpenComboEditors && mActiveEditor.Editor.Control is ComboBox)
                {
                    ((ComboBox)mActiveEditor.Editor.Control).DroppedDown = true;
                }

                // Losing focus commits the edit, so tabbing or clicking away keeps the typed
                // value.
                mActiveEditor.Editor.Control.LostFocus += ActiveEditControl_LostFocus;
            }
        }

        /// <summary>
        /// A checkbox editor's change is committed at once to all toggle rows. Any other editor
        /// only raises EditValueChanged with the row's current value and the editor's value.
        /// </summary>
        private void IGridEditorEvents_EditorValueChagned(object sender, EventArgs e)
        {
            var iedit = sender as IGridEditor;
            CheckBoxEditor cedit = iedit as CheckBoxEditor;
            if (cedit != null)
            {
                if (cedit.UsesCheckState)
                {
                    ToggleSelectedCheckStateValues(GetCheckboxToggleRows(), cedit.CheckState, mFocus.Column);
                }
                else
                {
                    ToggleSelectedBoolValues(GetCheckboxToggleRows(), cedit.Checked, mFocus.Column);
                }
            }
            else
            {
                if (iedit != null)
                {
                    try
                    {
                        object olddata = mFocus.Row.RowData[mFocus.Column.DataIndex];
                        object newdata = iedit.GetEditorValue();

                        OnEditValueChanged(new StackedGridEditorEventArgs(new StackedGridViewRow(mFocus.Row, this), mFocus.Column, olddata, newdata));
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("StackedGridView.IGridEditorEvents_EditorValueChagned(), Error retrieving edit values. {0}", ex);
                        Tracing.ErrorTrace("   FocusedRow: {0}, FocusedCol: {1}", mFocus.Row, mFocus.Column);
                    }
                }
            }
        }

        //  Variant to end edit since the editor is raising propper close events
        private void IGridEditorEvents_CommitEditor(object sender, EventArgs e)
        {
            EndEditCell(false);
        }

        private void IGridEditorEvents_CancelEditor(object sender, EventArgs e)
        {
            EndEditCell(true);
        }

        /// <summary>
        /// Commits the edit; EndEditCell removes this handler before the control is hidden.
        /// </summary>
        private void ActiveEditControl_LostFocus(object sender, EventArgs e)
        {
            EndEditCell(false);
        }

        /// <summary>
        /// Needs both an active editor and a full focus. Without focus the editor stays active and
        /// shown.
        /// </summary>
        private void EndEditCell(bool cancel)
        {
            if (mActiveEditor != null && mFocus != null &&
                mFocus.Row != null && mFocus.Column != null)
            {
                IGridEditor editor = mActiveEditor.Editor;
                // Cleared before teardown starts, so any EndEditCell call triggered during
                // teardown finds no active editor and returns.
                mActiveEditor = null;
                object newvalue = editor.GetEditorValue();

                editor.Control.LostFocus -= this.ActiveEditControl_LostFocus;

                mEditorHelper.DeregisterEditor();

                if (editor is IPopupEditor)
                {
                    (editor as IPopupEditor).ShowPopup -= IPopupEditor_ShowPopup;
                    (editor as IPopupEditor).PopupClosed -= IPopupEditor_ClosePopup;
                }

                IGridEditorEvents geditev = editor as IGridEditorEvents;
                if (geditev != null)
                {
                    geditev.EditorValueChanged -= IGridEditorEvents_EditorValueChagned;
                    geditev.CommitEditor -= IGridEditorEvents_CommitEditor;
                    geditev.CancelEditor -= IGridEditorEvents_CancelEditor;
                }

                // Checkbox editors are skipped because they commit as they toggle; a cancel also
                // skips the commit.
                if (!(editor is CheckBoxEditor) && !cancel)
                {
                    try
                    {
                        object olddata = mFocus.Row.RowData[mFocus.Column.DataIndex];
                        // When the types differ, the new value is converted to the stored value's
                        // type; for example the string "7" becomes the int 7 when the cell holds
                        // an int.
                        if (olddata != null && newvalue != null && olddata.GetType() != newvalue.GetType())
                        {
                            try
                            {
                                newvalue = Convert.ChangeType(newvalue, olddata.GetType());
                            }
                            catch (Exception)
                            {
                                Tracing.InfoTrace("StackedGridView.EndEditCell(), Error: Unable to convert new edit value to base type. New: {0}, Base: {1}", newvalue.GetType().Name, olddata.GetType().Name);
                            }
                        }

                        // If the stored value is non-null and the new value is null or still of
                        // another type, the edit is traced and dropped without a commit. When the
                        // stored value is null, any new value is committed as it is.
                        if (olddata != null)
                        {
                            if (newvalue == null || newvalue.GetType() != olddata.GetType())
                            {
                                if (newvalue != null)
                                {
                                    Tracing.ErrorTrace("StackedGridView.EndEditCell(), Error: Unable to save edit value becuase types do not match. New: {0}, Base: {1}", newvalue.GetType().Name, olddata.GetType().Name);
                                }
                                else
                                {
                                    Tracing.ErrorTrace("StackedGridView.EndEditCell(), Error: Unable to save edit value becuase types do not match. New: {0}, Base: {1}", "<null>", olddata.GetType().Name);
                                }
                                editor.Control.Hide();
                                editor = null;
                                return;
                            }
                        }

                        // The adapter decides whether the value is accepted; its result controls
                        // both the posted event and the repaint.
                        bool setvalok = mDataAdapter.CommitGridEdit(this, mFocus.Row.RowAddress, mFocus.Column.DataIndex, newvalue);

                        if (setvalok && EditValueCommitted != null)
                        {
                            //  Raise an ActiveCell value changed event.
                            var args = new StackedGridEditorEventArgs(new StackedGridViewRow(mFocus.Row, this), mFocus.Column, olddata, newvalue);
                            // Posted rather than raised, so handlers run after the editor is torn
                            // down and see a consistent grid.
                            this.BeginInvoke(EditValueCommitted, this, args);
                        }
                        if (setvalok)
                        {
                            DoRefresh(true);
                        }
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("StackedGridView.EndEditCell(), Error: {0}", e);
                    }
                }
                editor.Control.Hide();
            }
        }

        internal bool ContainsEditor(IGridEditor editor)
        {
            return mEditors.Contains(editor);
        }

        /// <summary>
        /// Levels beyond mRowHeights fall back to the default row height.
        /// </summary>
        private int GetRowHeight(int level)
        {
            if (level < mRowHeights.Count)
            {
                return mRowHeights[level];
            }
            return mDefaultRowHeight;
        }


        /// <summary>
        /// Works out the pixel distance for scrolling nrows rows and one page in the given
        /// direction, from the rows of all levels sorted by Y. Any exception, such as on an empty
        /// model, is traced and leaves both deltas at 0.
        /// </summary>
        private void ComputeVScrollIntervals(ScrollDirection direction, int nrows, ref int vLineDelta, ref int vPageDelta)
        {
            vLineDelta = 0;
            vPageDelta = 0;
            try
            {
                if (direction == ScrollDirection.Forward)
                {
                    //  Get render rows.
                    //
                    List<StackedGridDataModel.RenderRow> renderedRows = mDataModel.GetRenderRows(mDataAdapter.GetLevelCount(), VerticalScrollPosition, ScrollableRectangle.Height).Flatten((a, b) =>
                    {
                        return a.RowSpan.Start.CompareTo(b.RowSpan.Start);
                    });

                    int firstRow = 0;
                    // Skips rows whose bottom lies above the scroll position; the loop stops at
                    // the last row at the latest.
                    while (renderedRows[firstRow].RowSpan.Start + this.GetRowHeight(renderedRows[firstRow].Row.RowAddress.Length) < this.VerticalScrollPosition && firstRow < renderedRows.Count - 1)
                    {
                        ++firstRow;
                    }
                    // Forward line step ends at the bottom of the nrows-th row from the first
                    // visible one. With 17-pixel rows at 0, 17, 34 and scroll at 0, three rows
                    // give 51.
                    int nextRow = Math.Min((firstRow + nrows) - 1, renderedRows.Count - 1);

                    int nextRowEnd = renderedRows[nextRow].RowSpan.Start + this.GetRowHeight(renderedRows[nextRow].Row.RowAddress.Length);
                    vLineDelta = Math.Abs(VerticalScrollPosition - nextRowEnd);

                    StackedGridDataModel.RenderRow lastVisible = renderedRows[renderedRows.Count - 1];
                    // A forward page reaches the top of the last rendered row, and never less than
                    // one line step.
                    vPageDelta = Math.Max(vLineDelta, lastVisible.RowSpan.Start - this.VerticalScrollPosition);
                }
                else
                {
                    // For reverse scrolling, rows are fetched from a window starting an estimated
                    // nrows rows plus separating headers higher up; with 17-pixel rows, 20-pixel
                    // headers and nrows 3 that is 91 pixels.
                    List<StackedGridDataModel.RenderRow> renderedRows = mDataModel.GetRenderRows(mDataAdapter.GetLevelCount(), VerticalScrollPosition - (nrows * mDefaultRowHeight + ((nrows-1)*mDefaultColumnHeaderHeight)), ScrollableRectangle.Height).Flatten((a, b) =>
                    {
                        return a.RowSpan.Start.CompareTo(b.RowSpan.Start);
                    });
                    int firstRow = 0;
                    while (renderedRows[firstRow].RowSpan.Start + this.GetRowHeight(renderedRows[firstRow].Row.RowAddress.Length) < this.VerticalScrollPosition && firstRow < renderedRows.Count-1)
                    {
                        ++firstRow;
                    }

                    int prevRowIdx;
                    // When the first row is partly above the view, one fewer step back is needed,
                    // because scrolling to that row's own top already counts as one row.
                    if (nrows > 1)
                    {
                        if (renderedRows[firstRow].RowSpan.Start < VerticalScrollPosition)
                        {
                            prevRowIdx = Math.Max(0, firstRow - (nrows - 1));
                        } else
                        {
                            prevRowIdx = Math.Max(0, firstRow - nrows);
                        }
                    }
                    else
                    {
                        prevRowIdx = Math.Max(0, firstRow - nrows);
                    }

                    vLineDelta = Math.Abs(renderedRows[prevRowIdx].RowSpan.Start - this.VerticalScrollPosition);

                    // A reverse page lands on the first row of the window one viewport height
                    // above the current position, clamped at 0.
                    renderedRows = mDataModel.GetRenderRows(mDataAdapter.GetLevelCount(), Math.Max(0, VerticalScrollPosition - ScrollableRectangle.Height), ScrollableRectangle.Height).Flatten((a, b) =>
                    {
                        return a.RowSpan.Start.CompareTo(b.RowSpan.Start);
                    });
                    vPageDelta = Math.Abs(renderedRows[0].RowSpan.Start - VerticalScrollPosition);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StackedGrid.ComputeVScrollInterval(), Error: {0}", e);
            }
        }

        /// <summary>
        /// A column paired with its X range for one scroll position. Column is null for the gutter
        /// entry added by GetRenderColumnsWithLogicalCorrdinates.
        /// </summary>
        internal class RenderColumn
        {
            private StackedGridColumn mColumn;

            public readonly Range<int> XBounds;

            public RenderColumn(StackedGridColumn col, Range<int> cellxbounds)
            {
                this.mColumn = col;
                this.XBounds = cellxbounds;
            }

            public StackedGridColumn Column
            {
                get
                {
                    return this.mColumn;
                }
            }

            public override string ToString()
            {
                return String.Format("{0} x:{1}", this.mColumn, this.XBounds);
            }
        }

        /// <summary>
        /// Forward, both conditional branches yield the width of the leftmost rendered column as
        /// the line step, and a page adds the widths between the first and last rendered columns.
        /// Rendered widths 80, 60, 100 and 50 give a line of 80 and a page of 240.
        /// </summary>
        private void ComputeHScrollIntervals(ScrollDirection direction, int nrows, ref int hLineDelta, ref int hPageDelta)
        {
            hLineDelta = 0;
            hPageDelta = 0;
            int currentPos = this.HorizontalScrollPosition;
            if (direction == ScrollDirection.Forward)
            {
                //  Get render columns for each level.

                List<List<RenderColumn>> cols = new List<List<RenderColumn>>();
                for (int level = 0; level < mDataAdapter.GetLevelCount(); level++)
                {
                    cols.Add(this.GetRenderColumns(level, this.HorizontalScrollPosition));
                }

                List<RenderColumn> colList = cols.Flatten((a, b) =>
                {
                    return a.XBounds.Start.CompareTo(b.XBounds.Start);
                });

                if (this.HorizontalScrollPosition != currentPos + colList[0].XBounds.Diff())
                {
                    hLineDelta = Math.Abs(this.HorizontalScrollPosition - (currentPos + colList[0].XBounds.Diff()));
                }
                else
                {
                    hLineDelta = colList[0].XBounds.Diff();
                }

                int pageDelta = 0;
                for (int i = 1; i < colList.Count - 1; i++)
                {
                    int colDelta = colList[i].XBounds.Diff();
                    pageDelta += colDelta;
                }
                hPageDelta = hLineDelta + pageDelta;
            }
            else
            {
                // Reverse steps use content coordinates one pixel left of the current position.
                // The line step is the distance back to the start of the first column found there,
                // or to the gutter entry at 0.
                List<List<RenderColumn>> cols = new List<List<RenderColumn>>();
                for (int level = 0; level < mDataAdapter.GetLevelCount(); level++)
                {
                    cols.Add(this.GetRenderColumnsWithLogicalCorrdinates(level, this.HorizontalScrollPosition - 1));
                }
                List<RenderColumn> colList = cols.Flatten((a, b) =>
                {
                    return a.XBounds.Start.CompareTo(b.XBounds.Start);
                });

                if (colList.Count > 0)
                {
                    hLineDelta = Math.Abs(colList[0].XBounds.Start - this.HorizontalScrollPosition);
                }
                else
                {
                    // When no columns are found, the reverse line step is a fixed 40 pixels.
                    hLineDelta = 40;
                }
                // A reverse page is always the full client width.
                hPageDelta = this.ClientSize.Width;
            }
        }

        /// <summary>
        /// Levels without a column collection use the default header height.
        /// </summary>
        private int GetColumnHeaderHeight(int level)
        {
            if (level < mColumns.Count)
            {
                return mColumns[level].ColumnHeaderHeight;
            }
            return mDefaultColumnHeaderHeight;
        }


        /// <summary>
        /// "Grid" is the base every painted style is layered on: 2-pixel margins, black on white,
        /// no word wrap. The other named styles only set colors on top of it.
        /// </summary>
        private void InitializeGridStyles()
        {
            Style gridstyle = new Style("Grid");
            mStyleCollection.Add(gridstyle.Name, gridstyle);
            gridstyle.AllMargins = 2;
            gridstyle.BackColor = Color.White;
            gridstyle.ForeColor = Color.Black;
            gridstyle.TextAlignment = TextAlignment.GeneralMiddle;
            gridstyle.WordWrap = false;

            Style defrowstyle = new Style("Row");
            mStyleCollection.Add(defrowstyle.Name, defrowstyle);

            Style colhdrstyle = new Style("ColumnHeader");
            mStyleCollection.Add(colhdrstyle.Name, colhdrstyle);
            colhdrstyle.BackColor = SystemColors.ControlLight;

            Style rowhdrstyle = new Style("RowHeader");
            mStyleCollection.Add(rowhdrstyle.Name, rowhdrstyle);
            rowhdrstyle.BackColor = SystemColors.ControlLight;

            Style selstyle = new Style("SelectedRow");
            mStyleCollection.Add(selstyle.Name, selstyle);
            selstyle.BackColor = SystemColors.Highlight;
            selstyle.ForeColor = SystemColors.HighlightText;

            Style grouprowstyle = new Style("GroupRow");
            mStyleCollection.Add(grouprowstyle.Name, grouprowstyle);
            grouprowstyle.BackColor = SystemColors.ControlLight;

            Style focusedcellstyle = new Style("Focused");
            mStyleCollection.Add(focusedcellstyle.Name, focusedcellstyle);
        }

        

        /// <summary>
        /// The next OnPaint allocates a new back buffer sized to the current display rectangle.
        /// </summary>
        private void ResetPaintBuffers()
        {
            mBackBuffer?.Dispose();
            mBackBuffer = null;
        }

        /// <summary>
        /// Throws unless called on the UI thread. A false argument drops the back buffer so OnPaint
        /// reallocates it; OnPaint clears and redraws the whole buffer either way. Painting happens
        /// only when no update batch is open, and base.Refresh paints synchronously.
        /// </summary>
        internal void DoRefresh(bool preserverbuffer)
        {
            if (this.InvokeRequired)
            {
                throw new ApplicationException("*** GRID REFRESH NOT ON GUI THREAD. ****");
            }
            if (!preserverbuffer)
            {
                ResetPaintBuffers();
            }
            if (this.mBeginUpdateCounter == 0)
            {
                UpdateScrollbars();
                base.Refresh();
            }
        }

        /// <summary>
        /// Internal variant that does not clamp the counter and always calls DoRefresh, which
        /// paints only at zero.
        /// </summary>
        internal void EndUpdate(bool preserverbuffer)
        {
            mBeginUpdateCounter--;
            DoRefresh(preserverbuffer);
        }

        /// <summary>
        /// Resets every level to the default header height, then sets each level to its tallest
        /// caption, measured with Grid, ColumnHeader and the column's header style layered
        /// together. A level with no columns keeps the default.
        /// </summary>
        private void BestFitColumnHeaderHeights()
        {
            for (int i = 0; i < mColumns.Count; i++)
            {
                mColumns[i].ColumnHeaderHeight = mDefaultColumnHeaderHeight;
            }

            using (GraphicsCache gc = new GraphicsCache())
            {
                Graphics g = CreateGraphics();
                gc.Add(g);

                for (int level = 0; level < mColumns.Count; level++)
                {
                    StackedGridColumnCollection cols = mColumns[level];
                    int levelheaderheight = 0;
                    foreach (StackedGridColumn col in cols)
                    {
                        var cellstyle = new Style("", mStyleCollection["Grid"], mStyleCollection["ColumnHeader"]);
                        cellstyle = new Style("", cellstyle, col.HeaderStyle);
                        Size size = this.BestFitColumnSize(col.Caption, cellstyle, g, gc);
                        int fmtdheight = size.Height;
                        levelheaderheight = Math.Max(levelheaderheight, fmtdheight);
                        cols.ColumnHeaderHeight = levelheaderheight;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the measured text size plus the style margins, with one extra pixel of height,
        /// cut to whole pixels. Text measuring 45.6 by 13.2 with 2-pixel margins gives 49 by 18.
        /// </summary>
        private Size BestFitColumnSize(string fmtvalue, Style cellstyle, Graphics g, GraphicsCache gc)
        {
            float height = 0;
            Font font = gc.GetFont(cellstyle, this.Font);
            StringFormat sf = gc.GetStringFormat(cellstyle, fmtvalue);
            SizeF sz = mTextRenderer.MeasureString(g, fmtvalue, font, sf);

            float width = cellstyle.MarginLeft + cellstyle.MarginRight + sz.Width;
            height = cellstyle.MarginTop + cellstyle.MarginBottom + sz.Height + 1;

            return new Size((int)width, (int)height);
        }

        /// <summary>
        /// Best-fits every column of the level, then gives all of them the widest width found.
        /// Returns that width, or 0 when the level has no columns or the fit fails.
        /// </summary>
        internal int SyncronizeColumnWidths(int level)
        {
            int width = 0;
            this.BeginUpdate();
            try
            {
                var cols = mColumns[level];
                this.BestFitAllColumnsImp(level);
                foreach (StackedGridColumn col in cols)
                {
                    width = Math.Max(width, col.Width);
                }
                foreach (StackedGridColumn col in cols)
                {
                    col.Width = width;
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("StackedGridView.SyncronizeColumnWidths(), Error: {0}", e);
            }
            finally
            {
                this.EndUpdate();
            }
            return width;
        }

        /// <summary>
        /// Best-fits each column of the level, sets the header height to the tallest caption, then
        /// lays out the stretch columns on every level.
        /// </summary>
        private void BestFitAllColumnsImp(int level)
        {
            this.BeginUpdate();
            try
            {
                var cols = mColumns[level];

                using (GraphicsCache gc = new GraphicsCache())
                {
                    Graphics g = this.CreateGraphics();
                    gc.Add(g);

                    int maxheaderheight = 0;
                    foreach (StackedGridColumn col in cols)
                    {
                        int headerheight = this.BestFitColumn(col, level, false, g, gc);
                        maxheaderheight = Math.Max(maxheaderheight, headerheight);
                    }
                    cols.ColumnHeaderHeight = maxheaderheight;
                    LayoutColumns();
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("T4Grid.BestFitAllColumnsImp(), Error: {0}", e);
            }
            finally
            {
                this.EndUpdate(false);
            }
        }

        /// <summary>
        /// The args hold a delegate that runs GetColumnBestFit on demand. colHdrSz is captured by
        /// that delegate and filled only when it runs. A resulting width of 0 leaves the column
        /// unchanged.
        /// </summary>
        private int BestFitColumn(StackedGridColumn col, int level, bool refresh, Graphics g, GraphicsCache gc)
        {
            int maxwidth = 0;


            Size colHdrSz = Size.Empty;
            var args = new StackedGridCustomBestFitColumnWidthEventArgs(col, () =>
            {
                return GetColumnBestFit(col, level, out colHdrSz, g, gc);
            });
            OnCustomBestFitColumnWidth(args);
            if (args.Handled)
            {
                maxwidth = args.BestWidth;
            }
            else
            {
                maxwidth = args.DefaultBestWidth;
            }


            if (maxwidth != 0)
            {
                col.Width = maxwidth;
                if (refresh)
                {
                    LayoutColumns(level, col);
                    DoRefresh(false);
                }
            }
            return colHdrSz.Height;
        }


        /// <summary>
        /// Starts from PreferredWidth, widens to fit the header caption, then to fit the widest
        /// formatted value among the rendered rows of this level, or the ValueTemplate text when
        /// one is set.
        /// </summary>
        private int GetColumnBestFit(StackedGridColumn col, int level, out Size colHdrSz, Graphics g, GraphicsCache gc)
        {
            int width = (col.PreferredWidth > 0 ? col.PreferredWidth : 0);
            Style cellstyle = new Style("", mStyleCollection["Grid"], mStyleCollection["ColumnHeader"]);
            colHdrSz = this.BestFitColumnSize(col.Caption, cellstyle, g, gc);
            width = Math.Max(colHdrSz.Width, width);

            if (col.ValueTemplate == String.Empty && mBestFitMaxRows >= 0)
            {
                Style dataStyle = new Style("", mStyleCollection["Grid"], mStyleCollection["Row"]);
                int nrows = 0;
                // Only rows rendered at the current scroll position are measured, so the result
                // depends on what is on screen.
                List<List<StackedGridDataModel.RenderRow>> rows = mDataModel.GetRenderRows(mDataAdapter.GetLevelCount(), VerticalScrollPosition, ScrollableRectangle.Height);

                if (level >= 0 && level <= rows.Count - 1)
                {
                    foreach (StackedGridDataModel.RenderRow row in rows[level])
                    {
                        StackedGridRow dRow = row.Row;
                        Style rowstyle = (Style)dataStyle.Clone();
                        var customargs = new StackedGridCustomRowStyleEventArgs(new StackedGridViewRow(dRow, this), rowstyle);
                        this.OnCustomRowStyle(customargs);

                        string value = this.FormattedCellValue(dRow, col);

                        Style cellstyle2 = new Style("", rowstyle, col.Style);
                        this.OnCustomCellStyle(new StackedGridCustomCellStyleEventArgs(new StackedGridViewRow(dRow, this), col, cellstyle2, false, false));

                        width = Math.Max(BestFitColumnSize(value, cellstyle2, g, gc).Width, width);

                        nrows++;
                        // Stops after mBestFitMaxRows measured rows, unless the limit is 0.
                        if (mBestFitMaxRows != 0 && nrows >= mBestFitMaxRows)
                        {
                            break;
                        }
                    }
                }
            }
            else if (col.ValueTemplate != String.Empty)
            {
                Style dataStyle = new Style("", mStyleCollection["Grid"], mStyleCollection["Row"]);
                width = Math.Max(BestFitColumnSize(col.ValueTemplate, dataStyle, g, gc).Width, width);
            }
            return width;
        }

        /// <summary>
        /// Stops the timer and polls the adapter. When an update is found, the timer restarts only
        /// from the completion callback after the update has been applied, so polling never starts
        /// a second update while one is still in progress. While an update batch is open, polling
        /// is skipped.
        /// </summary>
        private void mUpdateTimer_Tick(object sender, EventArgs e)
        {
            mUpdateTimer.Stop();
            if (mBeginUpdateCounter == 0)
            {
                try
                {
                    if (mDataAdapter != null)
                    {
                        StackedGridDataAdapter.UpdateType updtype = mDataAdapter.CheckUpdated(ref mLastChangeIndex, ref mLastUpdateIndex);

                        if (updtype != StackedGridDataAdapter.UpdateType.None)
                        {
                            this.BeginUpdateFromAdapterData(updtype, true, () =>
                            {
                                if (mUpdateTimer != null)
                                {
                                    mUpdateTimer.Start();
                                }
                            });
                            return;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("StackedGridView.mUpdateTimer_Tick(), Error calling ProcessCellInvalidations: {0}", ex);
                    DoRefresh(false);
                }
            }
            if (mUpdateTimer != null)
            {
                mUpdateTimer.Start();
            }
        }

        /// <summary>
        /// Lays out stretch columns on every adapter level, for example after a resize or a best
        /// fit.
        /// </summary>
        private void LayoutColumns()
        {
            for (int level = 0; level < mDataAdapter.GetLevelCount(); level++)
            {
                LayoutColumns(level, null);
            }
        }

        /// <summary>
        /// Gives each level's stretch columns the width left over after the gutter and fixed
        /// columns. Shares go by Stretch ratio, rounded down; columns that hit MaxWidth leave the
        /// second pass, which spreads the remainder evenly. ignoreCol keeps its own width. Example:
        /// width 500, gutter 32 and a fixed 100 leave 368, so stretches 1 and 3 get 92 and 276.
        /// </summary>
        private void LayoutColumns(int level, StackedGridColumn ignoreCol)
        {
            List<StackedGridColumn> stretchGrow = new List<StackedGridColumn>();
            int colwidthfill = GetGutter(level);
            float totalStretch = 0;
            foreach (StackedGridColumn col in mColumns[level])
            {
                if (col.Visible)
                {
                    if (col.Stretch > 0)
                    {
                        if (ignoreCol == null || col != ignoreCol)
                        {
                            stretchGrow.Add(col);
                            totalStretch += col.Stretch;
                            continue;
                        }
                    }
                    colwidthfill += col.Width;
                }
            }
            if (stretchGrow.Count > 0)
            {
                Rectangle visrect = this.ScrollableRectangle;
                int availspace = visrect.Width - colwidthfill;
                List<StackedGridColumn> stretchGrow2 = new List<StackedGridColumn>(stretchGrow);
                foreach (StackedGridColumn col in stretchGrow)
                {
                    // SetLayoutWidth may cap the width, which is why the actual Width is added to
                    // the running total afterwards rather than colstretch.
                    int colstretch = (int)Math.Floor((col.Stretch / totalStretch) * availspace);
                    col.SetLayoutWidth(colstretch);

                    colwidthfill += col.Width;
                    if (col.Width < colstretch && col.Width == col.MaxWidth)
                    {
                        stretchGrow2.Remove(col);
                    }
                }
                int i = 0;

                while (i < mColumns.Count && (visrect.Width - colwidthfill > 0 && stretchGrow2.Count > 0))
                {
                    int width = visrect.Width - colwidthfill;
                    if (width > 0 && stretchGrow2.Count > 0)
                    {
                        // When the leftover is smaller than the number of columns, such as 1 pixel
                        // for 2 columns, the last column takes it all and leaves the list.
                        int divw = width / stretchGrow2.Count;

                        if (divw > 0)
                        {
                            foreach (StackedGridColumn col in stretchGrow2)
                            {
                                var colwidth = col.Width;
                                col.Width += divw;
                                colwidthfill += col.Width - colwidth;
                            }
                        }
                        else
                        {
                            StackedGridColumn col = stretchGrow2[stretchGrow2.Count - 1];
                            int w = col.Width;
                            col.Width = w + (visrect.Width - colwidthfill);
                            stretchGrow2.RemoveAt(stretchGrow2.Count - 1);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// posY is the bottom edge of the header band. Non-leaf levels get a gutter block left of
        /// the first column. Each header cell is added as a hit region. A level with no render
        /// columns gets a full-width placeholder caption and no hit region.
        /// </summary>
        private void PaintColumnHeader(int level, int posY, Graphics g, GraphicsCache gc)
        {
            var state = g.Save();
            try
            {
                Style defaultCellStyle = new Style("", mStyleCollection["Grid"], mStyleCollection["ColumnHeader"]);
                List<RenderColumn> cols = this.GetRenderColumns(level, this.HorizontalScrollPosition);
                int colheight = this.GetColumnHeaderHeight(level);
                if (cols.Count > 0)
                {
                    if (level < mDataAdapter.GetLevelCount() - 1)
                    {
                        //  Render left gutter block

                        Rectangle segrect = new Rectangle(cols[0].XBounds.Start - mLevelGutterWidth, posY - colheight, mLevelGutterWidth, colheight);
                        Style colstyle2 = new Style("", defaultCellStyle, cols[0].Column.HeaderStyle);
                        PaintColumnHeaderGutterSegment(g, gc, segrect, colstyle2);
                        mHitRegions.Add(new StackedGridHitInfo(StackedGridHitInfo.HitType.ColumHeaderGutterSegment, segrect, level, null, null, this));
                    }

                    for (int x = 0; x < cols.Count; x++)
                    {
                        Rectangle segrect = new Rectangle(cols[x].XBounds.Start, posY - colheight, cols[x].XBounds.Diff(), colheight);
                        Style colstyle2 = new Style("", defaultCellStyle, cols[x].Column.HeaderStyle);
                        PaintColumnHeaderCell(g, gc, cols[x].Column, segrect, colstyle2);
                        mHitRegions.Add(new StackedGridHitInfo(StackedGridHitInfo.HitType.ColumnHeaderCell, segrect, level, null, cols[x].Column, this));
                    }
                }
                else
                {
                    Rectangle segrect = new Rectangle(this.ClientRectangle.Left, posY - colheight, this.ClientRectangle.Width, colheight);
                    Style colstyle2 = new Style("", defaultCellStyle);
                    colstyle2.TextAlignment = TextAlignment.CenterMiddle;
                    PaintColumnHeaderCell(g, gc, new StackedGridColumn("nc", "<<< No Columns >>>", -1), segrect, colstyle2);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StackedGridView.PaintColumnHeader(), Error: {0}", ex);
            }
            finally
            {
                g.Restore(state);
            }
        }

        /// <summary>
        /// Raises CustomDrawColumnHeaderCell with a null column, so a handler can tell gutter
        /// blocks from real header cells.
        /// </summary>
        private void PaintColumnHeaderGutterSegment(Graphics g, GraphicsCache gc, Rectangle rect, Style style)
        {
            var state = g.Save();

            bool colInMouseState = false;
            var args = new StackedGridCustomDrawColumnHeaderCellEventArgs(this, null, rect, style, g, gc, colInMouseState);
            OnCustomDrawColumnHeaderCell(args);
            if (!args.Handled)
            {
                Pen borderpen = gc.GetPen(ColumnHeaderBorderColor);
                Brush bgbrush = gc.GetBrush(style.BackColor);

                g.FillRectangle(bgbrush, rect.X, rect.Y, rect.Width, rect.Height);
                g.DrawRectangle(borderpen, rect.X, rect.Y, rect.Width, rect.Height);
            }
            g.Restore(state);

        }

        /// <summary>
        /// Draws fill, border and caption inside the margins, then the sort glyph and, while the
        /// column is being sized or moved, a focus rectangle.
        /// </summary>
        private void PaintColumnHeaderCell(Graphics g, GraphicsCache gc, StackedGridColumn col, Rectangle rect, Style style)
        {
            var state = g.Save();
            bool colInMouseState = ((mMouseState == MouseState.SizingColumn || mMouseState == MouseState.MovingColumn) && IsColumnInMouseState(col));
            var args = new StackedGridCustomDrawColumnHeaderCellEventArgs(this, col, rect, style, g, gc, colInMouseState);
            OnCustomDrawColumnHeaderCell(args);
            if (!args.Handled)
            {
                Pen borderpen = gc.GetPen(ColumnHeaderBorderColor);
                Brush bgbrush = gc.GetBrush(style.BackColor);
                g.FillRectangle(bgbrush, rect.X, rect.Y, rect.Width, rect.Height);
                g.DrawRectangle(borderpen, rect.X, rect.Y, rect.Width, rect.Height);
                Rectangle txtrect = new Rectangle(style.MarginLeft + rect.X, style.MarginTop + rect.Y,
                                                    rect.Width - (style.MarginLeft + style.MarginRight),
                                                    rect.Height - (style.MarginTop + style.MarginBottom));
                g.SetClip(txtrect, CombineMode.Intersect);


                Font font = gc.GetFont(style, this.Font);
                StringFormat sf = gc.GetStringFormat(style, col.Caption);
                mTextRenderer.DrawString(g, col.Caption, font, style.ForeColor, style.BackColor, txtrect, sf);

                //  Render sorting glyph
                if (this.DisplaySortGlyphs && col.Width > 10)
                {
                    if (col.SortDirection != SortDirection.Unsorted)
                    {
                        GraphicsPath glyphpath = new GraphicsPath();
                        gc.AddItem(glyphpath);


                        // The glyph is a triangle 2*dim wide and dim high, with dim a quarter of
                        // the header height plus one; a 20-pixel header gives dim 6 and width 12.
                        int dim = rect.Height / 4 + 1;
                        dim += dim % 1;
                        int width = dim * 2;
                        glyphpath.AddLine(width, dim, 0, dim);
                        glyphpath.AddLine(0, dim, dim, 0);
                        glyphpath.AddLine(dim, 0, width, dim);
                        System.Drawing.Drawing2D.Matrix mat = new System.Drawing.Drawing2D.Matrix();

                        // A descending glyph is moved to the origin, turned 180 degrees and moved
                        // back, so it points the other way within the same box.
                        if (col.SortDirection == SortDirection.Descending)
                        {

                            mat.Translate(width / -2.0f, dim / -2.0f);
                            glyphpath.Transform(mat);
                            mat.Reset();
                            mat.Rotate(180);
                            glyphpath.Transform(mat);
                            mat.Reset();
                            mat.Translate(width / 2.0f, dim / 2.0f);
                            glyphpath.Transform(mat);
                            mat.Reset();
                        }
                        // Places the glyph against the right margin, 1.25 glyph widths in, and
                        // centers it vertically.
                        mat.Translate(rect.Right - style.MarginRight - (width * 1.25f), rect.Top + (rect.Height - dim) / 2.0f);
                        glyphpath.Transform(mat);
                        g.FillPath(SystemBrushes.ControlDark, glyphpath);
                    }
                }

                if (colInMouseState)
                {
                    Rectangle focusrect = Rectangle.Round(rect);
                    focusrect.X += 1;
                    focusrect.Width -= 1;
                    focusrect.Y += 1;
                    focusrect.Height -= 1;
                    ControlPaint.DrawFocusRectangle(g, focusrect);
                }
            }
            g.Restore(state);
        }

        /// <summary>
        /// True only for the column that the current size or move drag acts on.
        /// </summary>
        private bool IsColumnInMouseState(StackedGridColumn col)
        {
            bool colInMouseState = false;
            switch (mMouseState)
            {
                case MouseState.SizingColumn:
                    colInMouseState = (mDragSizeColumn == col);
                    break;
                case MouseState.MovingColumn:
                    colInMouseState = (mDragMoveColumn == col);
                    break;
            }
            return colInMouseState;
        }

        /// <summary>
        /// Returns the visible columns that overlap the view at scrollPos, with X in client
        /// coordinates, stopping after the first column that passes the right edge. With gutter 32,
        /// widths of 100 and scrollPos 150, the first column is skipped and the second spans -18 to
        /// 82.
        /// </summary>
        private List<RenderColumn> GetRenderColumns(int level, int scrollPos)
        {
            Rectangle visrect = this.ScrollableRectangle;

            List<RenderColumn> cols = new List<RenderColumn>();

            int gutter = GetGutter(level);
            StackedGridColumn firstcell = null;

            int cellstart = gutter;
            int width = 0;
            int start = scrollPos;
            foreach (StackedGridColumn col in mColumns[level])
            {
                if (col.Visible)
                {
                    if (cellstart + col.Width > scrollPos)
                    {
                        if (firstcell == null)
                        {
                            firstcell = col;
                        }
                        int x = visrect.X + cellstart - start;
                        int cwidth = col.Width;
                        Range<int> xbounds = new Range<int>(x, x + col.Width);
                        cols.Add(new RenderColumn(col, xbounds));
                        width += col.Width;
                        if (xbounds.End > visrect.Right)
                        {
                            break;
                        }
                    }
                    cellstart += col.Width;
                }
            }
            return cols;
        }

        /// <summary>
        /// Like GetRenderColumns, but X stays in content coordinates, without subtracting the
        /// scroll. A gutter entry from 0 to the gutter width is added while the first column is
        /// still in view; that check reads column 0 of the level.
        /// </summary>
        private List<RenderColumn> GetRenderColumnsWithLogicalCorrdinates(int level, int scrollPos)
        {
            Rectangle visrect = this.ScrollableRectangle;

            List<RenderColumn> cols = new List<RenderColumn>();

            int gutter = GetGutter(level);
            StackedGridColumn firstcell = null;

            int cellStart = gutter;
            int width = 0;

            StackedGridColumnCollection sgcols = mColumns[level];
            if (gutter > 0)
            {
                if (cellStart + sgcols[0].Width > scrollPos)
                {
                    cols.Add(new RenderColumn(null, Range.Of<int>(0, gutter)));
                }
            }

            foreach (StackedGridColumn col in sgcols)
            {
                if (col.Visible)
                {
                    if (cellStart + col.Width > scrollPos)
                    {
                        if (firstcell == null)
                        {
                            firstcell = col;
                        }
                        int x = visrect.X + cellStart;
                        int cwidth = col.Width;
                        Range<int> xbounds = Range.Of<int>(x, x + col.Width);
                        cols.Add(new RenderColumn(col, xbounds));
                        width += col.Width;
                        if (xbounds.End - scrollPos > visrect.Right)
                        {
                            break;
                        }
                    }
                    cellStart += col.Width;
                }
            }
            return cols;
        }

        /// <summary>
        /// Adds empty column collections, with the default header height, until there are count levels.
        /// </summary>
        private void AddEmptyColumnLevels(int count)
        {
            while (mColumns.Count < count)
            {
                StackedGridColumnCollection col = new StackedGridColumnCollection(mColumns.Count, GetGutter(mColumns.Count));
                col.ColumnHeaderHeight = mDefaultColumnHeaderHeight;
                mColumns.Add(col);
            }
        }

        /// <summary>
        /// Measures header heights again, makes sure there is a column collection per level, builds
        /// a level model for each level from the current sort and filter, and resets every level's
        /// row height to the default.
        /// </summary>
        private void UpdateLevelModelsAndRowHeights()
        {
            BestFitColumnHeaderHeights();

            AddEmptyColumnLevels(mDataAdapter.GetLevelCount());

            var levelmodels = new List<LevelViewModel>();
            for (int i = 0; i < mDataAdapter.GetLevelCount(); i++)
            {
                // The comparer is built from the sort state at this moment; SortColumn calls this
                // method again so a new sort takes effect.
                var sorter = new StackedRowComparer(mColumns[i].GetRowSort(), null);
                // With no handler attached the predicate returns false for every row; otherwise it
                // returns whatever the handler put in Filtered.
                Predicate<StackedGridRow> filter = row =>
                {
                    if (CustomFilterRow != null)
                    {
                        var args = new StackedGridCustomFilterRowEventArgs(new StackedGridViewRow(row, this), false);
                        OnCustomFilterRow(args);
                        return args.Filtered;
                    }
                    return false;
                };
                // Level numbers given to LevelViewModel are 1-based, while mColumns is indexed
                // from 0.
                levelmodels.Add(new LevelViewModel(i + 1, filter, sorter, mColumns[i]));
            }
            mLevelModels = levelmodels;

            var defRowList = new List<int>();
            while(defRowList.Count < mDataAdapter.GetLevelCount())
            {
                defRowList.Add(mDefaultRowHeight);
            }
            mRowHeights = defRowList;
        }

        /// <summary>
        /// The handle now exists, so queued actions can BeginInvoke their results; actions queued
        /// earlier run now.
        /// </summary>
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            if (mUpdateQueue != null)
            {
                mUpdateQueue.Start();
            }
        }

        
        /// <summary>
        /// A public Refresh always drops the back buffer as well.
        /// </summary>
        public override void Refresh()
        {
            DoRefresh(false);
        }

        /// <summary>
        /// Arrow keys are marked as input keys, so they reach OnKeyDown instead of moving focus to
        /// another control.
        /// </summary>
        protected override bool IsInputKey(Keys keyData)
        {
            switch (keyData)
            {
                case Keys.Down:
                case Keys.Up:
                case Keys.Left:
                case Keys.Right:
                    return true;
            }
            return base.IsInputKey(keyData);
        }

        /// <summary>
        /// Outside design mode the background is not erased, because OnPaint fills the whole area
        /// from the back buffer; erasing first would flicker.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (this.DesignMode)
            {
                e.Graphics.Clear(GridAppWorkspace);
            }
        }

        /// <summary>
        /// Paints the level-0 header, the grid area and the scrollbars into the back buffer, then
        /// copies it to the screen in one step. Hit regions are rebuilt during this paint, so they
        /// always match the last full paint.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            try
            {
                if (this.Metrics.Tracking)
                    this.Metrics.PaintTime.Start();

                using (var gc = new GraphicsCache())
                {
                    // While an update batch is open nothing is drawn, and the screen keeps
                    // whatever it showed before.
                    if (this.mBeginUpdateCounter != 0)
                    {
                        return;
                    }
                    if (mBackBuffer == null)
                    {
                        mBackBuffer = mBufferContext.Allocate(e.Graphics, DisplayRectangle);
                    }

                    mBackBuffer.Graphics.Clear(GridAppWorkspace);

                    //  Reset HitRegions for mouse processing
                    mHitRegions.Clear();
                    // posY is the bottom edge of the header, so the level-0 header fills the band
                    // from the top of the client area.
                    this.PaintColumnHeader(0,
                                        this.ClientRectangle.Y + mColumns[0].ColumnHeaderHeight,                                        
                                        mBackBuffer.Graphics ,gc);

                    PaintGridArea(mBackBuffer.Graphics);

                    //  paint scrollbars
                    PaintScrollbars(mBackBuffer.Graphics, gc);

                    mBackBuffer.Render(e.Graphics);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StackedGridView.OnPaint(), Error: {0}", ex);
            }
            if (this.Metrics.Tracking)
                this.Metrics.PaintTime.Stop();
        }

        /// <summary>
        /// Column stretch depends on the visible width, and the back buffer was sized to the old
        /// size, so both are redone.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            try
            {
                LayoutColumns();

                ResetPaintBuffers();
                base.OnSizeChanged(e);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StackedGridView.OnSizeChanged(), Error: {0}", ex);
            }
        }

        protected override void OnLeave(EventArgs e)
        {
            base.OnLeave(e);
        }

        /// <summary>
        /// With no drag in progress it only sets the cursor: a split cursor over sizing handles,
        /// and the start of a column move once the left button has travelled more than 8 pixels
        /// from the header press. During a drag it updates that drag.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (!InClientArea(e.Location)) return;

            

            StackedGridHitInfo hit = this.ComputeHitInfo(e.X, e.Y);
            if (mMouseState == MouseState.None)
            {
                if (hit.Hit == StackedGridHitInfo.HitType.ColumnHeaderCell && mMouseState == MouseState.None)
                {
                    if ((this.ColumnSizingEnabled) && (TestColumnSizingHandle(e.X, hit)))
                    {
                        Cursor.Current = Cursors.VSplit;
                    }
                    else if (this.ColumnDragEnabled && e.Button == MouseButtons.Left && Math.Abs(mDragMoveStartPosition - e.X) > DragMoveSensitivity)
                    {
                        //  Start drag move
                        Cursor.Current = Cursors.Default;
                        this.BeginColumnDragMove(mDragMoveStartPosition, hit);
                    }
                    else
                    {
                        Cursor.Current = Cursors.Default;
                    }
                }
                else if (mMouseState == MouseState.None)
                {
                    Cursor.Current = Cursors.Default;
                }
            }
            else
            {
                if (mMouseState == MouseState.SizingColumn)
                {
                    // An x of -1 is mapped to 0, so a move event never turns into an erase-only
                    // call.
                    UpdateColumnDragSizePosition((e.X == -1 ? 0 : e.X));
                }
                else if (mMouseState == MouseState.MovingColumn)
                {
                    UpdateColumnDragMove(e.X);
                    StartColumnDragMoveAutoScroll(e.X);
                }
                else if (mMouseState == MouseState.SelectingRows)
                {
                    // Drag selection extends only while the pointer is over a row; auto-scroll is
                    // still updated everywhere.
                    if (hit.Row != null)
                    {
                        SelectRow(hit, true);
                    }
                    StartRowSelectionAutoScroll(e.Y);
                }
            }
        }

        /// <summary>
        /// Commits any open edit first. A right press inside the selection returns before anything
        /// else, leaving selection and focus as they were.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            if (!InClientArea(e.Location)) return;
            this.Focus();
            try
            {
                this.EndEditCell(false);

                //  Determine hit region.
                StackedGridHitInfo hit = this.ComputeHitInfo(e.X, e.Y);

                if (e.Button == MouseButtons.Right)
                {
                    if (hit.Row != null)
                    {
                        if (this.IsRowSelected(hit.Row))
                        {
                            return;
                        }
                    }
                }

                // Saved for OnMouseUp, which starts an EditOnInput edit only when press and
                // release hit the same cell.
                mMouseDownRow = hit.Row != null ? hit.Row : null;
                mMouseDownColumn = hit.Column;

                // The glyph toggle is queued on the model thread; the row is looked up again in
                // the working model by level and ID.
                if (hit.Hit == StackedGridHitInfo.HitType.RowExpandCollapseGlyph)
                {
                    mUpdateQueue.Enqueue(() =>
                    {
                        if (mWorkingModel != null)
                        {
                            StackedGridRow workingRow = mWorkingModel.GetRowWithID(hit.Row.RowAddress.Level, hit.Row.RowID);
                            if (workingRow != null)
                            {
                                workingRow.Expanded = !workingRow.Expanded;
                                mWorkingModel.UpdateOnExpand(workingRow);
                                StackedGridDataModel newModel = mWorkingModel.GetModel();
                                this.BeginInvoke(() =>
                                {
                                    mDataModel = newModel;
                                    DoRefresh(false);
                                    OnRowCollapseToggled(new StackedGridRowCollapseToggledEventArgs(new StackedGridViewRow(workingRow, this), workingRow.Expanded));
                                });
                            }
                        }
                    });
                }
                // A press on a sizing handle starts a resize. A left press elsewhere on a header
                // only records its X; the move starts later in OnMouseMove once the threshold is
                // passed.
                if (hit.Hit == StackedGridHitInfo.HitType.ColumnHeaderCell && mMouseState == MouseState.None)
                {
                    if ((this.ColumnSizingEnabled) && (TestColumnSizingHandle(e.X, hit)))
                    {
                        this.BeginColumnDragSize(e.X, hit);
                        Cursor.Current = Cursors.VSplit;
                    }
                    else if (hit.Column != null)
                    {
                        //  save move data.

                        if (this.ColumnDragEnabled && e.Button == MouseButtons.Left)
                        {
                            mDragMoveStartPosition = e.X;
                        }
                        Cursor.Current = Cursors.Default;
                    }
                }
                else if (hit.Hit == StackedGridHitInfo.HitType.RowCell)
                {

                    //  Always set active cell on mouse down.
                    Cursor.Current = Cursors.Default;

                    // A left press, or a right press when SelectOnRightButton is set, selects the
                    // cell's row. Drag selection follows only for the left button, because a right
                    // press ends it at once.
                    if ((e.Button == MouseButtons.Left || (e.Button == MouseButtons.Right && this.SelectOnRightButton)) &&
                        hit.Column != null)
                    {
                        SelectRow(hit, false);
                        if (mSelectionMode != SelectionMode.None)
                        {
                            mMouseState = MouseState.SelectingRows;
                        }
                        if (e.Button != MouseButtons.Left)
                        {
                            this.EndSelectRows();
                        }
                    }
                }
                else
                {
                    Cursor.Current = Cursors.Default;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StackedGridView.OnMouseDown(), Error: {0}", ex);
            }
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            if (!InClientArea(e.Location)) return;

            try
            {
                // Only left-button releases end drags or start edits.
                if (e.Button != MouseButtons.Left)
                {
                    return;
                }

                StackedGridHitInfo hit = this.ComputeHitInfo(e.X, e.Y);
                // With EditOnInput, an edit starts only when both press and release hit the
                // already focused cell. The focused cell is matched by its row and column.
                if (hit.Row != null && hit.Column != null &&
                    hit.Row.Equals(mMouseDownRow) && hit.Column == mMouseDownColumn &&
                    this.EditMode == EditMode.EditOnInput && mFocus != null &&
                    hit.Row.Equals(mFocus.Row) && hit.Column == mFocus.Column)
                {
                    BeginEditCell();
                }

                mMouseDownRow = null;
                mMouseDownColumn = null;
                // Finishes whichever drag was in progress, using the release X.
                switch (mMouseState)
                {
                    case MouseState.SizingColumn:
                        this.EndColumnDragSize(e.X);
                        Cursor.Current = Cursors.Default;
                        break;
                    case MouseState.MovingColumn:
                        this.EndColumnDragMove(e.X);
                        break;
                    case MouseState.SelectingRows:
                        this.EndSelectRows();
                        break;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StackedGridView.OnMouseUp(), Error: {0}", ex);
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            switch (e.KeyCode)
            {
                // Escape cancels an in-progress resize or column move by passing -1, leaving
                // widths and order unchanged.
                case Keys.Escape:
                    switch (mMouseState)
                    {
                        case MouseState.SizingColumn:
                            this.EndColumnDragSize(-1);
                            Cursor.Current = Cursors.Default;
                            break;
                        case MouseState.MovingColumn:
                            this.EndColumnDragMove(-1);
                            Cursor.Current = Cursors.Default;
                            break;
                    }
                    break;
                // Arrow and page keys only scroll, and only in ScrollOnly focus mode.
                case Keys.Down:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollVerticalLine(ScrollDirection.Forward);
                    }
                    break;
                case Keys.Up:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollVerticalLine(ScrollDirection.Reverse);
                    }
                    break;
                case Keys.PageDown:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollVerticalPage(ScrollDirection.Forward);
                    }
                    break;
                case Keys.PageUp:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollVerticalPage(ScrollDirection.Reverse);
                    }
                    break;
                case Keys.Left:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollHorizontalLine(ScrollDirection.Reverse);
                    }
                    break;
                case Keys.Right:
                    if (mFocusMode == FocusMode.ScrollOnly)
                    {
                        this.ScrollHorizontalLine(ScrollDirection.Forward);
                    }
                    break;
                default:
                    break;
            }
            base.OnKeyDown(e);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (!InClientArea(e.Location)) return;

            StackedGridHitInfo hit = this.ComputeHitInfo(e.X, e.Y);
            //  UserSortable column click header
            //  for sorting
            if (mMouseState == MouseState.None &&
                AllowUserSorting &&
                hit.Hit == StackedGridHitInfo.HitType.ColumnHeaderCell &&
                hit.Column != null &&
                hit.Column.UserSortable)
            {
                // Shift passes preservesort to the column collection's sort.
                bool preserve = (ModifierKeys & Keys.Shift) != 0;

                // An unsorted or descending column becomes ascending; an ascending one becomes
                // descending.
                this.SortColumn(hit.Column, hit.Level, (hit.Column.SortDirection == SortDirection.Ascending ? SortDirection.Descending : SortDirection.Ascending), preserve);
            }
        }

        /// <summary>
        /// A double click on a sizing handle best-fits the column left of that boundary, found with
        /// the same rules as TestColumnSizingHandle. For same-width levels all columns of the level
        /// are synchronized instead. A resize drag started by the second press is cancelled first.
        /// </summary>
        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            if (!InClientArea(e.Location)) return;

            StackedGridHitInfo hit = this.ComputeHitInfo(e.X, e.Y);
            if (hit.Hit == StackedGridHitInfo.HitType.ColumnHeaderCell)
            {
                if (hit.Column != null && this.TestColumnSizingHandle(e.Location.X, hit))
                {
                    StackedGridColumn col = null;
                    if (Math.Abs(e.Location.X - hit.BoundingRect.Right) < 4)
                    {
                        col = hit.Column;
                    }
                    else if (Math.Abs(e.Location.X - hit.BoundingRect.Left) < 4)
                    {

                        List<RenderColumn> cols = GetRenderColumns(hit.Level, this.HorizontalScrollPosition);
                        RenderColumn priorRenderCol = null;
                        for (int i = 0; i < cols.Count; i++)
                        {
                            if (cols[i].Column == hit.Column)
                            {
                                break;
                            }
                            else
                            {
                                priorRenderCol = cols[i];
                            }
                        }
                        if (priorRenderCol != null)
                        {
                            col = priorRenderCol.Column;
                        }
                    }
                    if (mMouseState == MouseState.SizingColumn)
                    {
                        this.EndColumnDragSize(-1);
                    }
                    if ((mColumns[hit.Level].ColumnHeaderOptions & ColumnHeaderOptions.AllColumnsSameWidth) == ColumnHeaderOptions.AllColumnsSameWidth)
                    {
                        this.SyncronizeColumnWidths(hit.Level);
                    }
                    else
                    {
                        using (GraphicsCache gc = new GraphicsCache())
                        {
                            Graphics g = this.CreateGraphics();
                            gc.Add(g);
                            this.BestFitColumn(col, hit.Level, true, g, gc);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Refits according to AutoSizeOnFontChange once the base class has applied the new font.
        /// </summary>
        protected override void OnFontChanged(EventArgs e)
        {      
            base.OnFontChanged(e);
            if (this.AutoSizeOnFontChange != BestFitType.None)
            {
                this.BestFit(AutoSizeOnFontChange);
            }
        }

        /// <summary>
        /// The client area minus the level-0 header band; rows scroll and are clipped inside it.
        /// </summary>
        protected override Rectangle ScrollableRectangle
        {
            get
            {
                int x = this.ClientRectangle.X;
                int width = this.ClientRectangle.Width;
                int y = this.ClientRectangle.Y + this.GetColumnHeaderHeight(0);
                int height = this.ClientRectangle.Height - this.GetColumnHeaderHeight(0);
                return new Rectangle(x, y, width, height);
            }
        }

        /// <summary>
        /// The widest level, counting its visible columns plus (level + 1) gutter widths; level 1
        /// with 400 pixels of columns gives 400 + 64 = 464.
        /// </summary>
        protected override int ContentWidth
        {
            get
            {
                //  Compute max width of all levels.

                int maxwidth = 0;
                for (int level = 0; level < mColumns.Count; level++)
                {
                    maxwidth = Math.Max(maxwidth, mColumns[level].TotalVisibleColumnWidth() + (level + 1) * mLevelGutterWidth);
                }
                return maxwidth;
            }
        }

        /// <summary>
        /// Total height of all rows visible in the current snapshot, as computed by the model.
        /// </summary>
        protected override int ContentHeight
        {
            get
            {
                return mDataModel.TotalVisibleRowHeight;
            }
        }

        /// <summary>
        /// Horizontal steps always go one column at a time.
        /// </summary>
        protected override int GetHScrollLineDelta(ScrollDirection direction)
        {
            int lineDelta = 0;
            int pageDelta = 0;
            this.ComputeHScrollIntervals(direction, 1, ref lineDelta, ref pageDelta);
            return lineDelta;
        }

        protected override int GetHScrollPageDelta(ScrollDirection direction)
        {
            int lineDelta = 0;
            int pageDelta = 0;
            this.ComputeHScrollIntervals(direction, 1, ref lineDelta, ref pageDelta);
            return pageDelta;
        }

        /// <summary>
        /// lines comes from the caller, so a multi-line scroll step covers that many rows.
        /// </summary>
        protected override int GetVScrollLineDelta(ScrollDirection direction, int lines)
        {
            int lineDelta = 0;
            int pageDelta = 0;
            this.ComputeVScrollIntervals(direction, lines, ref lineDelta, ref pageDelta);
            return lineDelta;
        }

        protected override int GetVScrollPageDelta(ScrollDirection direction)
        {
            int lineDelta = 0;
            int pageDelta = 0;
            this.ComputeVScrollIntervals(direction, 1, ref lineDelta, ref pageDelta);
            return pageDelta;
        }

        /// <summary>
        /// The editor sits at the cell rectangle from before the scroll, so the edit is cancelled
        /// rather than left floating over another cell.
        /// </summary>
        protected override void OnScrollPositionUpdated()
        {
            this.EndEditCell(true);

            ScrollPositionChangedEventArgs args = new ScrollPositionChangedEventArgs(HorizontalScrollPosition, HorizontalScrollLimit, VerticalScrollPosition, VerticalScrollLimit);
            OnScrollPositionChanged(args);

            this.DoRefresh(true);
        }

        /// <summary>
        /// Animation frames repaint without dropping the buffer, avoiding a reallocation on each
        /// frame.
        /// </summary>
        protected override void OnScrollAnimationUpdate()
        {
            this.DoRefresh(true);
        }

        /// <summary>
        /// Returns the live named style, so changes to it affect all later painting; unknown names
        /// give null.
        /// </summary>
        public Style GetStyle(string styleName)
        {
            if (mStyleCollection.ContainsKey(styleName))
            {
                return mStyleCollection[styleName];
            }
            return null;
        }

        public PerformanceMonitor PerformanceMonitor
        {
            get { return  this.Metrics.Monitor; }
        }

        /// <summary>
        /// Turns on recording of render counts and paint time in Metrics.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool TrackPerformance
        {
            get { return  this.Metrics.Tracking; }
            set { this.Metrics.Tracking = value; }
        }

        /// <summary>
        /// Writes "level|id|True" for each displayed row that has displayable children and is
        /// expanded, joined by commas, for example "0|42|True,1|7|True". Collapsed rows are left
        /// out, and any failure gives an empty string.
        /// </summary>
        public string GetRowStateSerialized()
        {
            string rowstate = "";
            try
            {
                var visible = this.GetDisplayedRows();
                var states = new List<string>();
                foreach (var row in visible)
                {
                    if (row.HasDisplayableChildren && row.IsExpanded)
                    {
                        // The row ID is written with ToString, so the ID read back is only its
                        // text form.
                        states.Add($"{row.RowAddress.Level}|{row.RowID.ToString()}|{row.IsExpanded.ToString()}");
                    }
                }
                if (states.Count > 0)
                {
                    rowstate = String.Join(",", states.ToArray());
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace($"StackedGridView.GetRowStateSerialized(), Error: {e}");
            }
            return rowstate;
        }

        /// <summary>
        /// Parses the format written by GetRowStateSerialized. Items without exactly three parts
        /// are skipped, a bad level becomes 0 and a bad flag becomes false. The state is passed to
        /// the working model at once on the calling thread when one exists.
        /// </summary>
        public void SetRowStateSerialized(string state)
        {
            try
            {
                if (!String.IsNullOrWhiteSpace(state))
                {
                    var stateArray = state.Split(',');
                    foreach (var stateItem in stateArray) 
                    {
                        var stateParts = stateItem.Split('|');
                        if (stateParts.Length == 3)
                        {
                            if (!int.TryParse(stateParts[0], out var level))
                            {
                                level = 0;
                             }
                            // The row ID is kept as the string that was read back, not converted
                            // to the original ID type.
                            var rowid = stateParts[1];

                            if (!bool.TryParse(stateParts[2], out var expanded))
                            {
                                expanded = false;
                            }
                            // A later item for the same level and ID overwrites the earlier one,
                            // and entries from earlier calls are kept.
                            this.mInitialRowState[Tuple.Create(level, (object)rowid)] = expanded;
                        }
                    }
                    if (this.mInitialRowState.Count > 0 && mWorkingModel != null)
                    {
                        this.mWorkingModel.SetInitialRowState(mInitialRowState);
                    }
                }

            }
            catch (Exception e)
            {
                Tracing.ErrorTrace($"StackedGridView.ExpandSerializedRows(), Error: {e}");
            }
        }
    }
}
