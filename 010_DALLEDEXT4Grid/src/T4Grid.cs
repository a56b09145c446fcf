/*
 * A themed, scrollable Windows Forms grid control that holds its columns itself and hands rows,
 * sorting, grouping and filtering to a DataManager. The constructor wires the DataManager, a
 * RowCollection over it, two auto-scrollers, the editor focus helper and a repeating update timer.
 * Most properties only store a setting; those that change row order or layout call the
 * DataManager's ReSort or SetGroupColumns and then DoRefresh. Row methods pass a deferUpdateState
 * flag that is true only in Asynchronous mode; CommitChanges later flushes what was deferred.
 * Column methods reject duplicates, take ownership, re-apply sort, group and frozen settings, and
 * refit the header height.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Controllers;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.TextRendering;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Helpers;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid;

public partial class T4Grid : ThemeScrollControl, DefaultGridStyles.IStyleableGrid, IDisposable
{
    /// <summary>
    /// Set once by Dispose so a second Dispose(true) call does not dispose the buffers and timer
    /// again.
    /// </summary>
    private bool mDisposed;

    private GridColumnCollection mColumns = new GridColumnCollection();

    private BestFitType mAutoSizeOnFontChange;

    private bool mAutoSizeRowHeights;

    private bool mAdvancedAsyncQueuing = true;

    private bool mDisplaySortGlyphs = true;

    private bool mBottomUpScrolling;

    private Hashtable mStyleCollection = new Hashtable();

    private AsyncMode mAsyncMode = AsyncMode.Asynchronous;

    private PrintStyles mDefaultPrintStyles = new PrintStyles();

    /// <summary>
    /// Placeholder only; the constructor replaces it with the font height plus 4, and BestFit may
    /// recompute it.
    /// </summary>
    private int mDefaultRowHeight = 17;

    private bool mColumnDragEnabled = true;

    private bool mColumnSizingEnabled = true;

    private bool mColumnHeaderVisible = true;

    private int mColumnHeaderHeight = 17;

    private bool mRowHeaderVisible;

    private int mRowHeaderWidth = 14;

    private int mGroupRowHeight = 17;

    private GridLines mShowGridLines = GridLines.Horizontal;

    private Color mGridlineColor = Color.DarkGray;

    private Color mGridAppWorkspaceColor = SystemColors.AppWorkspace;

    private Color mColumnHeaderBorderColor = Color.DarkGray;

    private int mBestFitMaxRows;

    private GroupMode mGroupMode;

    private GroupCollapseMode mGroupCollapseMode;

    private GroupSelectionMode mGroupSelectionMode;

    private ScrollBehavior mScrollBehavior;

    private SelectionMode mSelectionMode = SelectionMode.SingleRow;

    private bool mSelectOnRightButton = true;

    private EditMode mEditMode;

    private FocusMode mFocusMode = FocusMode.CellFocus;

    private bool mIndentGroups = true;

    /// <summary>
    /// Counters used by BeginUpdate/EndUpdate; they start at zero.
    /// </summary>
    private int mBeginUpdateCounter;

    private int mBeginUpdateCounterBlocks;

    /// <summary>
    /// Template for group row captions: GetGroupRowHeaderText replaces "%cap%" with the column
    /// caption and appends the cell text. With caption "Status" and cell "Open", the result is
    /// "Status: Open".
    /// </summary>
    private string mGroupRowPrefix = "%cap%: ";

    private bool mWrapColumnFocus = true;

    private bool mWrapRowFocus;

    private DataManager mDataMgr;

    private IDataRow mFocusedRow;

    private GridColumn mFocusedColumn;

    private EditorCollection mEditors = new EditorCollection();

    private List<IDataRow> mSelectedRows = new List<IDataRow>();

    private RowCollection mRowCollection;

    private MouseState mMouseState;

    private List<GridColumn> mLeftFrozenColumns = new List<GridColumn>();

    /// <summary>
    /// The RightFrozenColumns property returns these in reverse order.
    /// </summary>
    private List<GridColumn> mRightFrozenColumns = new List<GridColumn>();

    private DefaultGridStyles mDefaultStyles;

    private Timer mUpdateTimer;

    private bool mAllowUserSorting = true;

    /// <summary>
    /// Tick interval of mUpdateTimer in milliseconds. AsyncQueueingInterval keeps it between 50 and
    /// 10000.
    /// </summary>
    private int mUpdateInterval = 100;

    private PruneMethod mPruneMethod = PruneMethod.LastSorted;

    private bool mLimitRows;

    private int mRowLimit;

    /// <summary>
    /// Passed to the DataManager through VisibleRowLimit, which stores it without clamping.
    /// </summary>
    private int mVisibleRowLimit = -1;

    private bool mAllColumnsSameWidth;

    private FocusHelper mEditorHelper;

    private bool mAutoOpenComboEditors;

    /// <summary>
    /// Matches TextRenderMode.PerfectMeasureGDIPlus, so the TextRenderMode setter does nothing
    /// until a different mode is chosen.
    /// </summary>
    private ITextRenderer mTextRenderer = new PerfectMeasureGDIPlusTextRenderer();

    internal GridMetrics Metrics = new GridMetrics();

    private BufferedGraphicsContext mBufferContext;

    private BufferedGraphics mBackBuffer;

    private BufferedGraphics mBackBuffer2;

    /// <summary>
    /// Cells queued for repaint as (row, col) pairs. The HashSet stores each pair only once.
    /// </summary>
    private HashSet<(int row, int col)> mRefreshCells = new HashSet<(int, int)>();

    private Hashtable mRowBuffers = new Hashtable();

    private GridColumn mDragSizeColumn;

    private int mDragSizeCurrPosition = -1;

    private int mDragSizeColumnEdge;

    private GridColumn mDragMoveColumn;

    private int mDragMoveCurrPosition = -1;

    private int mDragMoveStartPosition = -1;

    private const int DragMoveSensitivity = 8;

    private GridAutoScroller mDragMoveAutoScroller;

    private IDataRow mSelectionStartRow;

    private GridAutoScroller mSelectionAutoScroller;

    private int mLastDirection;

    private List<IDataRow> mOldSelection = new List<IDataRow>();

    private List<GridController> mRegisteredControllers = new List<GridController>();

    private ActiveEditor mActiveEditor;

    private IDataRow mMouseDownRow;

    private GridColumn mMouseDownColumn;

    public void DumpGroupingToTrace()
    {
        mDataMgr.DumpGroupingToTrace();
    }

    public T4Grid()
    {
        // Painting is done entirely by the control (UserPaint, all painting in WM_PAINT) and the
        // control repaints on resize. These styles are only set outside design mode.
        if (!DesignMode)
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, value: true);
        }
        ActiveCursor = null;
        // Context for the back buffers that Dispose releases.
        mBufferContext = new BufferedGraphicsContext();
        BackColor = GridAppWorkspace;
        mEditorHelper = new FocusHelper();
        mEditorHelper.CloseEditor += mEditorHelper_CloseEditor;
        // The DataManager must exist before the RowCollection, which is built on it, and before
        // any property setter that calls ReSort or SetGroupColumns.
        mDataMgr = new DataManager(this);
        mRowCollection = new RowCollection(this, mDataMgr);
        // Header and row heights follow the current font. A font 13 pixels high gives 13 + 4 = 17
        // for both.
        mDefaultRowHeight = base.Font.Height + 4;
        mColumnHeaderHeight = base.Font.Height + 4;
        // Scrolls horizontally one pixel per step while a column is dragged toward an edge.
        mDragMoveAutoScroller = new GridAutoScroller(this, AutoScrollScrollbar.Horizontal)
        {
            ScrollType = AutoScrollType.Pixel,
            ScrollInterval = 250,
            ScrollAmount = 1,
            ReverseDirection = false,
        };
        // Scrolls vertically one line per step while a mouse selection is extended past the
        // visible rows.
        mSelectionAutoScroller = new GridAutoScroller(this, AutoScrollScrollbar.Vertical)
        {
            ScrollType = AutoScrollType.Line,
            ScrollInterval = 250,
            ScrollAmount = 1,
            ReverseDirection = false,
        };
        InitializeGridStyles();
        // The Windows Forms timer raises Tick on the UI thread every mUpdateInterval ms, starting
        // now and running until Dispose.
        mUpdateTimer = new Timer();
        mUpdateTimer.Tick += mUpdateTimer_Tick;
        mUpdateTimer.Interval = mUpdateInterval;
        mUpdateTimer.Start();
    }

    protected override void Dispose(bool disposing)
    {
        // Only managed resources are released, and only on the first disposing call. The buffer
        // fields are set to null after disposal so nothing else uses them.
        if (disposing && !mDisposed)
        {
            mUpdateTimer?.Dispose();
            mBackBuffer?.Dispose();
            mBackBuffer = null;
            mBackBuffer2?.Dispose();
            mBackBuffer2 = null;
            mBufferContext?.Dispose();
            mBufferContext = null;
            mDisposed = true;
        }
        // Runs on every call so the base control always gets its own dispose pass.
        base.Dispose(disposing);
    }

    public Performance.PerformanceMonitor PerformanceMonitor => Metrics.Monitor;

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool TrackPerformance
    {
        get
        {
            return Metrics.Tracking;
        }
        set
        {
            Metrics.Tracking = value;
        }
    }

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool HighestQualityRendering { get; set; }

    public Cursor ActiveCursor { get; set; }

    public bool AutoOpenComboEditors
    {
        get
        {
            return mAutoOpenComboEditors;
        }
        set
        {
            mAutoOpenComboEditors = value;
        }
    }

    public static void RegisterEditorThemeStyles(IEditorThemeStyles styles)
    {
        EditorThemeStyles = styles;
    }

    public TextRenderMode TextRenderMode
    {
        get
        {
            return mTextRenderer.TextRenderMode;
        }
        set
        {
            // The renderer is replaced only when the mode actually changes. A value outside the
            // three cases keeps the current renderer, but the grid is still refreshed.
            if (mTextRenderer.TextRenderMode != value)
            {
                switch (value)
                {
                    case TextRenderMode.Basic:
                        mTextRenderer = new BasicTextRenderer();
                        break;
                    case TextRenderMode.PerfectMeasureGDI:
                        mTextRenderer = new PerfectMeasureGDITextRenderer();
                        break;
                    case TextRenderMode.PerfectMeasureGDIPlus:
                        mTextRenderer = new PerfectMeasureGDIPlusTextRenderer();
                        break;
                }
                // Text metrics differ between renderers, so the grid is refreshed after the swap
                // (DoRefresh with true).
                DoRefresh(true);
            }
        }
    }

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool BottomUpScrolling
    {
        get
        {
            return mBottomUpScrolling;
        }
        set
        {
            if (mBottomUpScrolling != value)
            {
                mBottomUpScrolling = value;
            }
        }
    }

    public bool DisplaySortGlyphs
    {
        get
        {
            return mDisplaySortGlyphs;
        }
        set
        {
            mDisplaySortGlyphs = value;
        }
    }

    [Category("T4Grid")]
    public bool AutoSizeRowHeights
    {
        get
        {
            return mAutoSizeRowHeights;
        }
        set
        {
            mAutoSizeRowHeights = value;
        }
    }

    [Category("T4Grid")]
    public string GroupRowPrefix
    {
        get
        {
            return mGroupRowPrefix;
        }
        set
        {
            mGroupRowPrefix = value;
        }
    }

    [Browsable(false)]
    public int AsyncQueueingInterval
    {
        get
        {
            return mUpdateInterval;
        }
        set
        {
            // Clamps to the range 50 to 10000 ms: 20 becomes 50, 20000 becomes 10000, and 250 is
            // kept.
            int interval = value;
            interval = Math.Max(50, interval);
            interval = Math.Min(10000, interval);
            mUpdateInterval = interval;
            // The timer may be null, so the new interval is only applied to it when it exists.
            if (mUpdateTimer != null)
            {
                mUpdateTimer.Interval = mUpdateInterval;
            }
        }
    }

    [Browsable(false)]
    public bool AdvancedAsyncQueueing
    {
        get
        {
            return mAdvancedAsyncQueuing;
        }
        set
        {
            mAdvancedAsyncQueuing = value;
        }
    }

    [Category("T4Grid")]
    public bool LimitRows
    {
        get
        {
            // True only when the flag is set and RowLimit is positive. For example, LimitRows =
            // true with RowLimit 0 reads as false.
            return mLimitRows && mRowLimit > 0;
        }
        set
        {
            mLimitRows = value;
            // Resorting lets the DataManager apply or remove the row limit at once.
            mDataMgr.ReSort();
        }
    }

    [Category("T4Grid")]
    public int RowLimit
    {
        get
        {
            return mRowLimit;
        }
        set
        {
            // Negative limits are stored as 0, which makes LimitRows read false.
            mRowLimit = Math.Max(0, value);
            mDataMgr.ReSort();
        }
    }

    public int VisibleRowLimit
    {
        get
        {
            return mVisibleRowLimit;
        }
        set
        {
            mVisibleRowLimit = value;
            mDataMgr.ReSort();
            DoRefresh(false);
        }
    }

    [Category("T4Grid")]
    public PruneMethod PruneMethod
    {
        get
        {
            return mPruneMethod;
        }
        set
        {
            mPruneMethod = value;
            mDataMgr.ReSort();
        }
    }

    [Browsable(false)]
    public bool IsEditing => mActiveEditor != null;

    [Browsable(false)]
    public IGridEditor ActiveEditor => mActiveEditor?.Editor;

    [Category("T4Grid")]
    public int ColumnHeaderHeight
    {
        get
        {
            return mColumnHeaderHeight;
        }
        set
        {
            mColumnHeaderHeight = value;
            // Header height affects layout only while the header is shown, so a hidden header is
            // not redrawn.
            if (mColumnHeaderVisible)
            {
                DoRefresh(false);
            }
        }
    }

    [Category("T4Grid")]
    public bool ColumnHeaderVisisble
    {
        get
        {
            return mColumnHeaderVisible;
        }
        set
        {
            mColumnHeaderVisible = value;
            DoRefresh(false);
        }
    }

    [Category("T4Grid")]
    public bool RowHeaderVisisble
    {
        get
        {
            return mRowHeaderVisible;
        }
        set
        {
            mRowHeaderVisible = value;
            DoRefresh(false);
        }
    }

    [Category("T4Grid")]
    public int RowHeaderWidth
    {
        get
        {
            return mRowHeaderWidth;
        }
        set
        {
            mRowHeaderWidth = value;
            if (mRowHeaderVisible)
            {
                DoRefresh(false);
            }
        }
    }

    [Category("T4Grid")]
    public BestFitType AutoSizeOnFontChange
    {
        get
        {
            return mAutoSizeOnFontChange;
        }
        set
        {
            mAutoSizeOnFontChange = value;
        }
    }

    [Category("T4Grid")]
    public GridLines GridLines
    {
        get
        {
            return mShowGridLines;
        }
        set
        {
            mShowGridLines = value;
            DoRefresh(false);
        }
    }

    [Browsable(false)]
    public DefaultGridStyles DefaultGridStyles
    {
        get
        {
            // Created lazily on first read and then reused.
            if (mDefaultStyles == null)
            {
                mDefaultStyles = new DefaultGridStyles(this);
            }
            return mDefaultStyles;
        }
    }

    [Browsable(false)]
    public PrintStyles DefaultPrintStyles => mDefaultPrintStyles;

    [Category("T4Grid")]
    public AsyncMode AsyncMode
    {
        get
        {
            return mAsyncMode;
        }
        set
        {
            mAsyncMode = value;
        }
    }

    [Category("T4Grid")]
    public bool AllowUserSorting
    {
        get
        {
            return mAllowUserSorting;
        }
        set
        {
            mAllowUserSorting = value;
        }
    }

    [Browsable(false)]
    public RowCollection Rows => mRowCollection;

    [Category("T4Grid")]
    public int BestFitMaxRows
    {
        get
        {
            return mBestFitMaxRows;
        }
        set
        {
            mBestFitMaxRows = value;
        }
    }

    [Browsable(false)]
    public GridColumnCollection Columns => mColumns;

    [Browsable(false)]
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public IEnumerable<GridColumn> DisplayedColumns
    {
        get
        {
            // The iterator is deferred: render columns are computed when enumeration starts, and
            // again on each new enumeration.
            RenderColumn[] c = GetRenderColumns();
            foreach (RenderColumn renderColumn in c)
            {
                yield return renderColumn.Column;
            }
        }
    }

    [Browsable(false)]
    public int RowCount => mDataMgr.RowCount;

    [Browsable(false)]
    public int DisplayRowCount => mDataMgr.VisibleRowCount;

    [Category("T4Grid")]
    public FocusMode FocusMode
    {
        get
        {
            return mFocusMode;
        }
        set
        {
            SetFocusMode(value);
        }
    }

    [Category("T4Grid")]
    public bool WrapColumnFocus
    {
        get
        {
            return mWrapColumnFocus;
        }
        set
        {
            mWrapColumnFocus = value;
        }
    }

    [Category("T4Grid")]
    public bool WrapRowFocus
    {
        get
        {
            return mWrapRowFocus;
        }
        set
        {
            mWrapRowFocus = value;
        }
    }

    /// <summary>
    /// A new GridRow wrapper is created on each read; null when no row has focus.
    /// </summary>
    [Browsable(false)]
    public GridRow FocusedRow =>  mFocusedRow == null ? null :  new GridRow(this, mFocusedRow);

    [Browsable(false)]
    public GridColumn FocusedColumn => mFocusedColumn;

    [Category("T4Grid")]
    public GroupMode GroupMode
    {
        get
        {
            return mGroupMode;
        }
        set
        {
            // Switching to None clears grouping before the mode changes.
            if (value == GroupMode.None)
            {
                ClearGrouping();
            }
            mGroupMode = value;
            // Re-applying the current group columns makes the DataManager rebuild grouping under
            // the new mode.
            mDataMgr.SetGroupColumns(mDataMgr.Grouping.Columns);
            DoRefresh(false);
        }
    }

    public GroupCollapseMode GroupCollapseMode
    {
        get
        {
            return mGroupCollapseMode;
        }
        set
        {
            // Regrouping and refreshing happen only when the value changes.
            if (value != mGroupCollapseMode)
            {
                mGroupCollapseMode = value;
                mDataMgr.SetGroupColumns(mDataMgr.Grouping.Columns);
                DoRefresh(false);
            }
        }
    }

    [Category("T4Grid")]
    public GroupSelectionMode GroupSelectionMode
    {
        get
        {
            return mGroupSelectionMode;
        }
        set
        {
            mGroupSelectionMode = value;
        }
    }

    [Category("T4Grid")]
    public EditMode EditMode
    {
        get
        {
            return mEditMode;
        }
        set
        {
            mEditMode = value;
        }
    }

    [Category("T4Grid")]
    public bool IndentGroups
    {
        get
        {
            return mIndentGroups;
        }
        set
        {
            mIndentGroups = value;
            DoRefresh(false);
        }
    }

    [Category("T4Grid")]
    public Color GridlineColor
    {
        get
        {
            return mGridlineColor;
        }
        set
        {
            mGridlineColor = value;
        }
    }

    [Category("T4Grid")]
    public Color GridAppWorkspace
    {
        get
        {
            return mGridAppWorkspaceColor;
        }
        set
        {
            mGridAppWorkspaceColor = value;
        }
    }

    [Category("T4Grid")]
    public Color ColumnHeaderBorderColor
    {
        get
        {
            return mColumnHeaderBorderColor;
        }
        set
        {
            mColumnHeaderBorderColor = value;
        }
    }

    [Browsable(false)]
    public GridColumn[] LeftFrozenColumns => mLeftFrozenColumns.ToArray();

    [Browsable(false)]
    public GridColumn[] RightFrozenColumns
    {
        get
        {
            // ToArray gives a copy, so reversing it leaves the stored list unchanged.
            GridColumn[] array = mRightFrozenColumns.ToArray();
            Array.Reverse(array);
            return array;
        }
    }

    [Category("T4Grid")]
    public ScrollBehavior ScrollBehavior
    {
        get
        {
            return mScrollBehavior;
        }
        set
        {
            mScrollBehavior = value;
        }
    }

    [Category("T4Grid")]
    public SelectionMode SelectionMode
    {
        get
        {
            return mSelectionMode;
        }
        set
        {
            // The selection is cleared on every assignment, even if the mode stays the same, so
            // rows chosen under the old mode are not kept.
            ClearSelection();
            mSelectionMode = value;
        }
    }

    public bool SelectOnRightButton
    {
        get
        {
            return mSelectOnRightButton;
        }
        set
        {
            mSelectOnRightButton = value;
        }
    }

    [Category("T4Grid")]
    public int DefaultRowHeight
    {
        get
        {
            return mDefaultRowHeight;
        }
        set
        {
            mDefaultRowHeight = value;
        }
    }

    [Category("T4Grid")]
    public bool AllColumnsSameWidth
    {
        get
        {
            return mAllColumnsSameWidth;
        }
        set
        {
            if (mAllColumnsSameWidth != value)
            {
                mAllColumnsSameWidth = value;
                // Widths are synchronized only when the option is turned on. Turning it off keeps
                // the current widths.
                if (mAllColumnsSameWidth)
                {
                    SyncronizeColumnWidths();
                }
            }
        }
    }

    [Category("T4Grid")]
    [DefaultValue(true)]
    public bool ColumnDragEnabled
    {
        get
        {
            return mColumnDragEnabled;
        }
        set
        {
            mColumnDragEnabled = value;
        }
    }

    [Category("T4Grid")]
    [DefaultValue(true)]
    public bool ColumnSizingEnabled
    {
        get
        {
            return mColumnSizingEnabled;
        }
        set
        {
            mColumnSizingEnabled = value;
        }
    }

    [Category("T4Grid")]
    public int GroupRowHeight
    {
        get
        {
            return mGroupRowHeight;
        }
        set
        {
            if (mGroupRowHeight != value)
            {
                mGroupRowHeight = value;
                // Negative heights are stored as 0.
                mGroupRowHeight = Math.Max(0, mGroupRowHeight);
                // Group row height changes row layout, so the current sort and group columns are
                // re-applied so the DataManager rebuilds with the new height.
                mDataMgr.SetSortAndGroupColumns(mDataMgr.SortedColumns, mDataMgr.GroupedColumns);
                DoRefresh(false);
            }
        }
    }

    /// <summary>
    /// Header display height plus the summed height of all visible rows, i.e. the full scrollable
    /// content height.
    /// </summary>
    public int TotalDisplayHeight => ColHeaderDisplayHeight + mDataMgr.TotalVisibleRowHeight;

    public string GetGroupRowHeaderText(GridColumn col, GridRow row)
    {
        GridColumn[] groupedColumns = mDataMgr.GroupedColumns;
        // The grouping level is the column's index in the grouped columns. With grouped columns
        // [A, B], B gives level 1. A column not in the list gives the list's length, here 2.
        int level = 0;
        foreach (GridColumn gridColumn in groupedColumns)
        {
            if (col != gridColumn)
            {
                level++;
                continue;
            }
            break;
        }
        string cellText = FormattedCellValue(row.DataRow, col);
        string formattedValue = mGroupRowPrefix.Replace("%cap%", col.Caption) + cellText;
        CustomFormatGroupRowTextEventArgs customFormatGroupRowTextEventArgs = new CustomFormatGroupRowTextEventArgs(mDataMgr, row, level, cellText, formattedValue);
        // Handlers may replace FormattedValue; whatever the event args hold afterwards is
        // returned.
        OnCustomFormatGroupRowText(customFormatGroupRowTextEventArgs);
        return customFormatGroupRowTextEventArgs.FormattedValue;
    }

    public GridColumn AddColumn(string name, string caption)
    {
        // Column names must be unique; a duplicate name throws before anything is changed.
        if (mColumns.Contains(name))
        {
            throw new ArgumentException("Grid column already exists with name '" + name + "'.", "name");
        }
        GridColumn gridColumn = new GridColumn(this, name);
        gridColumn.Caption = caption;
        mColumns.Add(gridColumn);
        // A new caption may need a taller header, so the header height is refit after each add.
        mColumnHeaderHeight = BestFitColumnHeaderHeight();
        DoRefresh(false);
        return gridColumn;
    }

    public void AddColumn(GridColumn column)
    {
        // Checks run in order: null, same instance already present, then same name. Any failure
        // throws before the column is added.
        if (column == null)
        {
            throw new ArgumentException("Argument cannot be null.", "column");
        }
        if (mColumns.Contains(column))
        {
            throw new ArgumentException("GridColum already exists in the grid.", "column");
        }
        if (mColumns.Contains(column.Name))
        {
            throw new ArgumentException("A column with the same name already exists in the grid. Grid columns must have unique names.", "column");
        }
        mColumns.Add(column);
        // Ownership is set only after the column is in the collection.
        column.SetOwner(this);
        // Self-assignment runs the SortDirection setter again now that the column has an owner.
        column.SortDirection = column.SortDirection;
        if (column.IsGrouped)
        {
            // The grouped flag is cleared through SetIsGrouped first, so setting IsGrouped to true
            // runs the public setter from a cleared state.
            column.SetIsGrouped(false);
            column.IsGrouped = true;
        }
        // Self-assignment runs the FixedLocation setter again now that the column has an owner.
        column.FixedLocation = column.FixedLocation;
        mColumnHeaderHeight = BestFitColumnHeaderHeight();
        DoRefresh(false);
    }

    public void AddColumns(GridColumn[] columns)
    {
        List<GridColumn> sortColumns = new List<GridColumn>();
        List<GridColumn> groupColumns = new List<GridColumn>();
        foreach (GridColumn gridColumn in columns)
        {
            // Each column is checked and added in turn. A bad entry throws after earlier entries
            // were already added and owned, and before SetSortAndGroupColumns runs.
            if (gridColumn == null)
            {
                throw new ArgumentException("Argument cannot be null.", "column");
            }
            if (mColumns.Contains(gridColumn))
            {
                throw new ArgumentException("GridColum already exists in the grid.", "column");
            }
            if (mColumns.Contains(gridColumn.Name))
            {
                throw new ArgumentException("A column with the same name already exists in the grid. Grid columns must have unique names.", "column");
            }
            mColumns.Add(gridColumn);
            gridColumn.SetOwner(this);
            gridColumn.FixedLocation = gridColumn.FixedLocation;
            // Grouped columns go only to the group list, even if they also have a sort direction.
            if (gridColumn.SortDirection != SortDirection.None && !gridColumn.IsGrouped)
            {
                sortColumns.Add(gridColumn);
            }
            if (gridColumn.IsGrouped)
            {
                groupColumns.Add(gridColumn);
            }
        }
        // The collected sort and group columns are applied in a single DataManager call after all
        // columns are added.
        mDataMgr.SetSortAndGroupColumns(sortColumns.ToArray(), groupColumns.ToArray());
        mColumnHeaderHeight = BestFitColumnHeaderHeight();
        DoRefresh(false);
    }

    public void ClearColumns()
    {
        // Sorting and grouping are cleared before the columns are released, so the DataManager
        // drops its references to them first.
        mDataMgr.SetSortAndGroupColumns(new GridColumn[0], new GridColumn[0]);
        foreach (GridColumn mColumn in mColumns)
        {
            // Each column is detached from this grid before the collection is emptied.
            mColumn.SetOwner(null);
        }
        mColumns.Clear();
        mLeftFrozenColumns.Clear();
        mRightFrozenColumns.Clear();
        DoRefresh(false);
    }

    public void BestFitAllColumns()
    {
        BeginUpdate();
        try
        {
            // With equal widths enabled, the widths are synchronized instead of fitting each
            // column to its content.
            if (mAllColumnsSameWidth)
            {
                SyncronizeColumnWidths();
            }
            else
            {
                BestFitAllColumnsImp();
            }
        }
        catch (Exception ex)
        {
            // Errors are logged and not rethrown, so a failed fit leaves the widths reached so
            // far.
            Tracing.ErrorTrace("T4Grid.BestFitAllColumns(), Error: {0}", ex);
        }
        finally
        {
            // Row buffers are kept: column widths do not change row order.
            EndUpdate(true);
        }
    }

    public void BestFit(BestFitType type)
    {
        BeginUpdate();
        try
        {
            // The flags are tested separately, so one call can fit columns, rows and group rows.
            // When Columns is not set, only the header height is refit.
            if ((type & BestFitType.Columns) == BestFitType.Columns)
            {
                // This nested call has its own BeginUpdate/EndUpdate pair inside this method's
                // outer pair.
                BestFitAllColumns();
            }
            else
            {
                mColumnHeaderHeight = BestFitColumnHeaderHeight();
            }
            if ((type & BestFitType.Rows) == BestFitType.Rows)
            {
                Style style = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["Row"]);
                using GraphicsCache graphicsCache = new GraphicsCache();
                Graphics graphics = CreateGraphics();
                graphicsCache.Add(graphics);
                // New default row height = row font height plus top and bottom margins. A 13-pixel
                // font with margins of 2 and 2 gives 17.
                mDefaultRowHeight = graphicsCache.GetFont(style, base.Font).Height + style.MarginTop + style.MarginBottom;
                BeginUpdate();
                try
                {
                    foreach (IDataRow gridRow in mDataMgr.GridRows)
                    {
                        // Each grid row is fitted with the shared Graphics and cache, inside a
                        // nested update block.
                        BestFitRowHeight(gridRow, graphics, graphicsCache);
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("T4Grid.BestFit(), Error: {0}", ex);
                }
                finally
                {
                    EndUpdate();
                }
            }
            // Group row height is fitted only in RowGrouping mode and only when the GroupRow flag
            // is set.
            if (GroupMode == GroupMode.RowGrouping && (type & BestFitType.GroupRow) == BestFitType.GroupRow)
            {
                Style style = new Style("", (Style)mStyleCollection["Grid"], (Style)mStyleCollection["GroupRow"]);
                using GraphicsCache graphicsCache = new GraphicsCache();
                int groupRowHeight = graphicsCache.GetFont(style, base.Font).Height + style.MarginTop + style.MarginBottom;
                // Assigned through the property so negatives are clamped and the regroup and
                // refresh run.
                GroupRowHeight = groupRowHeight;
            }
        }
        catch (Exception ex)
        {
            // Errors from any stage are logged and swallowed. EndUpdate(true) still runs in
            // finally.
            Tracing.ErrorTrace("T4Grid.BestFit(), Error: {0}", ex);
        }
        finally
        {
            EndUpdate(true);
        }
    }

    public void MoveColumn(GridColumn col, int colindex)
    {
        mColumns.MoveColumn(col, colindex);
        DoRefresh(false);
    }

    public void RemoveColumn(string colname)
    {
        // An unknown name throws; otherwise the lookup goes to the overload that takes a
        // GridColumn.
        if (!mColumns.Contains(colname))
        {
            throw new ArgumentException("T4Grid::RemoveColumn Error: No column exists with the name '" + colname + "'.", "colname");
        }
        RemoveColumn(mColumns[colname]);
    }

    public void RemoveColumn(GridColumn col)
    {
        if (col == null)
        {
            throw new ArgumentException("T4Grid::RemoveColumn Invalid (null) parameter.", "col");
        }
        // The column's sort is removed first so the DataManager no longer sorts on it when it
        // leaves the collection.
        SortColumn(col, SortDirection.None, true);
        mColumns.Remove(col);
        mColumnHeaderHeight = BestFitColumnHeaderHeight();
        DoRefresh(false);
    }

    public void CommitChanges()
    {
        // Must be called on the UI thread; any other thread throws before anything is flushed.
        if (base.InvokeRequired)
        {
            throw new ApplicationException("T4Grid::CommitChanges(), Error: CommitChanges is not thread safe and must be called on the GUI thread.");
        }
        // Only Asynchronous mode defers updates, so in other modes there is nothing to flush and
        // the call does nothing.
        if (mAsyncMode == AsyncMode.Asynchronous)
        {
            mDataMgr.FlushBuffer();
        }
    }

    public void ClearRows()
    {
        // In Asynchronous mode the change is deferred until the next flush; in other modes it is
        // applied at once.
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        mDataMgr.ClearRows(deferUpdateState);
    }

    public bool SetRowData(IGridDataObject dataobject)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        bool rowGrouped = false;
        // Height -1 is passed as the row height. The DataManager sets rowGrouped by reference, and
        // its value is returned.
        mDataMgr.AddRow(dataobject, -1, deferUpdateState, ref rowGrouped);
        return rowGrouped;
    }

    public bool SetRowData(object[] rowdata)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        bool rowGrouped = false;
        mDataMgr.AddRow(rowdata, -1, deferUpdateState, ref rowGrouped);
        return rowGrouped;
    }

    public void BeginBatchUpdate()
    {
        // In other modes the misuse is only logged; the batch is still started.
        if (mAsyncMode != AsyncMode.Asynchronous)
        {
            Tracing.ErrorTrace("T4Grid.BeginBatchUpdate(), Batch updates only allowed on Asynchronous grid. Use Begin/EndUpdate instead.");
        }
        mDataMgr.BeginBatchUpdate();
    }

    public void EndBatchUpdate()
    {
        if (mAsyncMode != AsyncMode.Asynchronous)
        {
            Tracing.ErrorTrace("T4Grid.EndBatchUpdate(), Batch updates only allowed on Asynchronous grid. Use Begin/EndUpdate instead.");
        }
        mDataMgr.EndBatchUpdate();
    }

    public GridRow AddRow(params object[] rowdata)
    {
        // Height -1 is passed as the row height.
        return AddRow(rowdata, -1);
    }

    public GridRow AddRow(IGridDataObject dataobject)
    {
        return AddRow(dataobject, -1);
    }

    public GridRow AddRow(object[] rowdata, int height)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        IDataRow dataRow = mDataMgr.AddRow(rowdata, height, deferUpdateState);
        // A null result from the DataManager gives null, not a wrapper around null.
        if (dataRow != null)
        {
            return new GridRow(this, dataRow);
        }
        return null;
    }

    public GridRow AddRow(IGridDataObject dataobject, int height)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        // Unlike the object[] overload, the result is always wrapped, even if the DataManager
        // returns null.
        return new GridRow(this, mDataMgr.AddRow(dataobject, height, deferUpdateState));
    }

    public void RemoveRow(GridRow row)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        // A null row is logged and ignored rather than thrown.
        if (row == null)
        {
            Tracing.ErrorTrace("T4Grid.RemoveRow(), Invalid (null) parameter.");
        }
        else
        {
            // The row is removed from the selection and focus before the DataManager removes it,
            // so the grid keeps no reference to it afterwards.
            if (mSelectedRows.Contains(row.DataRow))
            {
                mSelectedRows.Remove(row.DataRow);
            }
            if (mFocusedRow == row.DataRow)
            {
                mFocusedRow = null;
            }
            mDataMgr.RemoveRow(row.DataRow, deferUpdateState);
        }
    }

    public IRowFilter GetRowFilter()
    {
        return mDataMgr.RowFilter;
    }

    public void SetRowFilter(IRowFilter filter)
    {
        // The filter is stored on the DataManager, then the grid is redrawn.
        mDataMgr.RowFilter = filter;
        DoRefresh(false);
    }

    public void UpdateRow(GridRow row, object[] rowdata)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        mDataMgr.UpdateRow(row.DataRow, rowdata, deferUpdateState);
    }

    public void UpdateRow(GridRow row, IGridDataObject dataobject)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        mDataMgr.UpdateRow(row.DataRow, dataobject, deferUpdateState);
    }

    public void UpdateRow(GridRow row, int[] dataindicies, object[] rowdata)
    {
        bool deferUpdateState = mAsyncMode == AsyncMode.Asynchronous;
        // The arrays are paired by position and must be the same length. Indices [0, 3] with data
        // ["a", 5] write "a" to data index 0 and 5 to data index 3.
        if (dataindicies.Length != rowdata.Length)
        {
            throw new ArgumentException("T4Grid::UpdateRow data index array length does not match row data array length.", "dataindicies, rowdata");
        }
        mDataMgr.UpdateRow(row.DataRow, dataindicies, rowdata, deferUpdateState);
    }
}
