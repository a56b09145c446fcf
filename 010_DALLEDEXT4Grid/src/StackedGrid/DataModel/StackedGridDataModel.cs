using System.Collections.Generic;
using System.Linq;

using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid.StackedGrid.DataModel
{
    /// <summary>
    /// Working model for a level in the render view. Holds the filter, sorting and column model for a level.
    /// </summary>
    internal class LevelViewModel
    {
        public readonly int                     Level;
        /// <summary>
        /// Returning true hides the row: the result is stored directly in StackedGridRow.Filtered.
        /// </summary>
        public readonly System.Predicate<StackedGridRow>    RowFilter;
        public readonly StackedRowComparer      RowSortComparer;
        public readonly StackedGridColumnCollection     Columns;

        public LevelViewModel(int level, System.Predicate<StackedGridRow> filter, StackedRowComparer comparer, StackedGridColumnCollection columns)
        {
            Level = level;
            RowFilter = filter;
            RowSortComparer = comparer;
            Columns = columns;
        }
    }

    /// <summary>
    /// The actual data model for the rendering view.
    /// </summary>
    internal class StackedGridDataModel
    {
        public static StackedGridDataModel Empty = new StackedGridDataModel(
            new TreeSetSpan<StackedGridRow>(),
            new Dictionary<System.Tuple<int, object>, StackedGridRow>(),
            new Dictionary<RowAddress, StackedGridRow>()
            );

        readonly TreeSetSpan<StackedGridRow> mDisplayRows;

        /// <summary>
        /// Keyed by (level, RowID), so a RowID needs to be unique only within its level.
        /// </summary>
        readonly Dictionary<System.Tuple<int, object>, StackedGridRow> mRowsByID;
        readonly Dictionary<RowAddress, StackedGridRow> mRowsByAddress;

        public StackedGridDataModel(TreeSetSpan<StackedGridRow> displayRows
                        , Dictionary<System.Tuple<int, object>, StackedGridRow> rowsByID
                        , Dictionary<RowAddress, StackedGridRow> rowsByAddress)
        {
            mDisplayRows    = displayRows;
            mRowsByID       = rowsByID;
            mRowsByAddress  = rowsByAddress;
        }

        /// <summary>
        /// Sum of the top-level rows' Span values, which already include expanded descendants and
        /// their header bands.
        /// </summary>
        public int                              TotalVisibleRowHeight   { get { return mDisplayRows.TotalSpan; } }
        public IEnumerable<StackedGridRow>      Rows                    { get { return mDisplayRows; } }

        /// <summary>
        /// Returns one list per level, each holding the rows that intersect the viewport from ttop
        /// to ttop + height. Child positions are relative to the end of their parent's header band
        /// and are made absolute here.
        /// </summary>
        public List<List<RenderRow>>            GetRenderRows(int nLevels, int ttop, int height)
        {
            var renderRows = new List<List<RenderRow>>();

            for (var i = 0; i < nLevels; i++)
                renderRows.Add(new List<RenderRow>());

            foreach (var row in mDisplayRows.ItemsSpanning(Range.Of(ttop, ttop + height)))
            {
                var rowSpan = mDisplayRows.GetSpanRange(row);

                //actual span of the row's child row headers...
                var rowHeaderSpan = Range.Of(rowSpan.Start, rowSpan.Start + row.Height + row.ChildRowsHeaderHeight);
                renderRows[0].Add(new RenderRow() { Row = row, RowSpan = rowHeaderSpan});
                
                // Child levels are walked only when more than one level was requested.
                if (renderRows.Count > 1 && row.Expanded)
                {
                    // Moves the viewport into the child coordinate space. With ttop 150 and height
                    // 200 against a header end of 138, this gives 12 to 212. Max(0, …) clamps the
                    // range when the viewport starts above the child area.
                    var childSpan = Range.Of(System.Math.Max(0, ttop - rowHeaderSpan.End), System.Math.Max(0, ttop + height - rowHeaderSpan.End));
                    GetRenderLevelRows(row, rowHeaderSpan.End, childSpan, renderRows, 1);
                }
            }

            return renderRows;
        }

        void                                    GetRenderLevelRows(StackedGridRow parentRow, int ttop, Range<int> span, List<List<RenderRow>> renderRows, int level)
        {
            // ChildRows stays null until a row has been expanded at least once.
            if (parentRow.ChildRows == null || parentRow.ChildRows.Count == 0)
                return;

            foreach (var row in parentRow.ChildRows.ItemsSpanning(span))
            {
                var rowSpan = parentRow.ChildRows.GetSpanRange(row);

                //actual span of the row's child row headers...
                var rowHeaderSpan = Range.Of(ttop + rowSpan.Start, ttop + rowSpan.Start + row.Height + row.ChildRowsHeaderHeight);
                renderRows[level].Add(new RenderRow() { Row = row, RowSpan = rowHeaderSpan });

                if (level < renderRows.Count - 1 && row.Expanded)
                {
                    var childSpan = Range.Of(System.Math.Max(0, span.Start - (rowHeaderSpan.End - ttop)), System.Math.Max(0, span.End - (rowHeaderSpan.End - ttop)));
                    GetRenderLevelRows(row, rowHeaderSpan.End, childSpan, renderRows, level + 1);
                }
            }
        }

        /// <summary>
        /// Takes the full path from the top level. Returns null when no row has that address.
        /// </summary>
        public StackedGridRow                   GetRowWithAddress(int[] address)
        {
            StackedGridRow row;
            return mRowsByAddress.TryGetValue(new RowAddress(address), out row) ? row : null;
        }

        public StackedGridRow                   GetRowWithID(int level, object rowID)
        {
            StackedGridRow row;
            return mRowsByID.TryGetValue(new System.Tuple<int, object>(level, rowID), out row) ? row : null;
        }

        /// <summary>
        /// Endpoints can arrive in either order, so the walk is done both ways and the longer list
        /// is kept. For display order A, B, C, D with start C and end A, the first pass stops at A
        /// and yields [A], while the second yields [A, B, C].
        /// </summary>
        public List<StackedGridRow>             GetRowsBetween(StackedGridRow startRow, StackedGridRow endRow)
        {
            var rows = new List<StackedGridRow>();
            foreach (var r in mDisplayRows)
            {
                if (WalkChildRows(r, startRow, endRow, rows))
                    break;
            }

            var invrows = new List<StackedGridRow>();
            foreach (var r in mDisplayRows)
            {
                if (WalkChildRows(r, endRow, startRow, invrows))
                    break;
            }

            return rows.Count > invrows.Count ? rows : invrows;
        }

        /// <summary>
        /// Depth-first walk in display order that descends only into expanded rows. Collecting
        /// starts at whichever endpoint is met first and stops at endRow. Returning true ends all
        /// enclosing loops.
        /// </summary>
        private bool                            WalkChildRows(StackedGridRow currentRow, StackedGridRow startRow, StackedGridRow endRow, List<StackedGridRow> rows)
        {
            // The row is added before the end check, so endRow itself is part of the result.
            if (rows.Count > 0 || currentRow == startRow || currentRow == endRow)
                    rows.Add(currentRow);

            if (currentRow == endRow)
                return true;

            if (currentRow.Expanded)
                foreach (var child in currentRow.ChildRows)
                    if (WalkChildRows(child, startRow, endRow, rows))
                        return true;
            return false;
        }

        /// <summary>
        /// RowSpan is the absolute pixel range of the row plus its child header band.
        /// </summary>
        public class RenderRow
        {
            public StackedGridRow                       Row                 { get; set; }
            public Range<int>                           RowSpan             { get; set; }

            public override string                      ToString()          { return $"{Row}, span: {RowSpan}"; }
        }
    }

    /// <summary>
    /// A single row item that goes in the data model.
    /// </summary>
    internal class StackedGridRow : ISpannable
    {

        public int                              Height { get; }
        public readonly object                  RowID;
        public readonly System.Tuple<int, object>   ModelID;

        public int                              ChildRowsHeaderHeight { get; set; }

        public bool                             Filtered { get; set; }
        public bool                             Expanded { get; set; }

        public RowAddress                       RowAddress { get; private set; }

        public object[]                         RowData { get; set; }

        public TreeSetSpan<StackedGridRow>      ChildRows { get; set; }

        /// <summary>
        /// Create a new row
        /// </summary>
        /// <param name="id">ID of the row.</param>
        /// <param name="address">Address of the row.</param>
        /// <param name="height">Display height of this row.</param>
        public StackedGridRow(object id, int[] address, int height)
        {
            RowID   = id;
            Height  = height;

            // Copied because callers reuse one address buffer and overwrite its last index for
            // every row.
            var addr = new int[address.Length];
            System.Array.Copy(address, addr, address.Length);
            RowAddress = new RowAddress(addr);
            // ModelID is fixed here from the level of the initial address; UpdateRowAddress does
            // not change it.
            ModelID = new System.Tuple<int, object>(RowAddress.Level, id);
        }

        /// <summary>
        /// Deep copy of the row and its child tree, so later working-model edits do not alter a
        /// view snapshot. RowData elements are copied as references.
        /// </summary>
        public StackedGridRow(StackedGridRow row)
        {
            RowID               = row.RowID;
            ModelID             = row.ModelID;
            Height              = row.Height;

            ChildRowsHeaderHeight = row.ChildRowsHeaderHeight;
            Filtered            = row.Filtered;
            Expanded            = row.Expanded;
            RowAddress          = row.RowAddress;

            if (row.RowData != null)
            {
                RowData = new object[row.RowData.Length];
                System.Array.Copy(row.RowData, RowData, RowData.Length);
            }

            if (row.ChildRows != null)
            {
                // Keeps the source comparer, so the copied children stay in the same order.
                ChildRows = new TreeSetSpan<StackedGridRow>(row.ChildRows.Comparer);
                foreach (var c in row.ChildRows)
                {
                    var newrow = new StackedGridRow(c);
                    ChildRows.Add(newrow);
                }
            }
        }

        public void UpdateRowAddress(int[] address)
        {
            var addr = new int[address.Length];
            System.Array.Copy(address, addr, address.Length);
            RowAddress = new RowAddress(addr);
        }

        /// <summary>
        /// A negative last index marks a placeholder row that shows no-rows text.
        /// </summary>
        public bool                             IsEmpty { get { return RowAddress[RowAddress.Length - 1] < 0; } }

        /// <summary>
        /// The row is expanded and child rows would be visible if the row is expanded.
        /// </summary>
        public bool                             HasDisplayableChildren  { get { return Expanded && ChildRows != null && ChildRows.TotalSpan > 0; } }

        public override string                  ToString() { return $"lvl: {RowAddress.Level}, addr: {RowAddress}, id: {RowID}"; }

        /// <summary>
        /// For example, Height 20 with children totalling 60 and a header of 18 gives 98 when
        /// expanded and 20 when collapsed. An expanded row whose children total 0 gets no header
        /// band, and a filtered row has a span of 0.
        /// </summary>
        public int Span
        {
            get
            {
                if (Filtered)
                    return 0;
                int span = Height;
                if (Expanded && ChildRows != null)
                {
                    var childSpan = ChildRows.TotalSpan;
                    span += childSpan > 0 ? childSpan + ChildRowsHeaderHeight : 0;
                }
                return span;
            }
        }

        /// <summary>
        /// Equality compares RowID only. A row at another level with the same RowID is therefore
        /// equal too.
        /// </summary>
        public override bool Equals(object obj)
        {
            var row = obj as StackedGridRow;
            return row != null && this.RowID.Equals(row.RowID);
        }

        public static bool operator == (StackedGridRow a, StackedGridRow b)
        {
            // The casts to object avoid calling this operator again recursively.
            if ((object)a == null)
                return (object)b == null;
            return a.Equals(b);
        }

        public static bool operator != (StackedGridRow a, StackedGridRow b)
        {
            if ((object)a == null)
                return (object)b != null;
            return !a.Equals(b);
        }

    }

    /// <summary>
    /// Comparer used to sort the rows within a level or child row list.
    /// </summary>
    internal sealed class StackedRowComparer : System.Collections.Generic.IComparer<StackedGridRow>
    {
        /// <summary>
        /// Has no sort columns, so every data comparison returns 0 and the row address alone
        /// decides the order.
        /// </summary>
        public static readonly StackedRowComparer           Empty = new StackedRowComparer();

        List<int>                                           mColumnIndicies;
        List<SortDirection>                                 mSortDirections;

        T4Grid.CustomCompareRowsHandler                            mCustomComparer;

        public StackedRowComparer()
        {
            mColumnIndicies = new List<int>();
            mSortDirections = new List<SortDirection>();
        }

        public StackedRowComparer(List<DALLEDEX.T4Grid.GridData.RowSort> sorts, T4Grid.CustomCompareRowsHandler customcomparer)
        {
            var columns = new List<int>();
            var directions = new List<SortDirection>();
            // List order is sort priority. Entries with Direction Null are dropped.
            foreach (var s in sorts)
            {
                if (s.Direction != SortDirection.Null)
                {
                    columns.Add(s.DataIndex);
                    directions.Add(s.Direction);
                }
            }

            mColumnIndicies = columns;
            mSortDirections = directions;

            mCustomComparer = customcomparer;
        }

        public void                                         DumpSortToTrace()
        {
            Tracing.InfoTrace("RowComparer.DumpSortToTrace()");
            Tracing.InfoTrace("------------------------------");

            Tracing.InfoTrace(" Sort:");
            for (int i = 0; i < mColumnIndicies.Count; i++)
            {
                Tracing.InfoTrace("   DataIndex: {0, 10}, Dir: {1}", mColumnIndicies[i], mSortDirections[i]);
            }

            Tracing.InfoTrace(" Customer Comparer: {0}", mCustomComparer);
        }

        public int Compare(object x, object y)
        {
            return Compare(x as StackedGridRow, y as StackedGridRow);
        }

        public int                                          Compare(StackedGridRow x, StackedGridRow y)
        {
            // Null rows compare as equal rather than throwing.
            if (x == null || y == null)
            {
                Tracing.ErrorTrace("RowComparer::Compare(), Error: One or more parameters passed to Compare() are null.");
                return 0;
            }

            // Rows with equal RowID compare as 0 whatever their data.
            if (x == y)
                return 0;

            var xdata = x.RowData;
            var ydata = y.RowData;

            var compareResult = Compare(xdata, ydata);
            // The row address breaks ties, so rows with equal sort values keep adapter order and
            // distinct rows never compare as 0.
            if (compareResult == 0)
                compareResult = x.RowAddress.CompareTo(y.RowAddress);

            return compareResult;
        }

        public int                                          Compare(object[] rowDataX, object[] rowDataY)
        {
            if (rowDataX == null || rowDataY == null)
            {
                Tracing.ErrorTrace("RowComparer::Compare(), Error: One or more parameters passed to Compare() are null.");
                return 0;
            }

            int                                             result = 0;

            /* If there aren't any specified columns to sort by, just return 0
             * to indicate that the row ordering doesn't change.
             */
            if (mColumnIndicies.Count == 0)
                return 0;

            /* Compare each column we're sorting by
             */
            int BreakLoop = mColumnIndicies.Count;
            for (int ix = 0; ix < BreakLoop; ix++)
            {
                int dataIndex = mColumnIndicies[ix];
                SortDirection direction = mSortDirections[ix];

                // Values that are not IComparable are treated like null.
                System.IComparable iComparableX = rowDataX[dataIndex] as System.IComparable;
                System.IComparable iComparableY = rowDataY[dataIndex] as System.IComparable;

                if (iComparableX != null && iComparableY != null)
                {
                    try
                    {
                        // Two strings compare ordinally, which is culture-independent. A string
                        // paired with another type goes through CompareTo, which can throw
                        // ArgumentException.
                        if (iComparableX is string)
                        {
                            if (iComparableY is string)
                                result = string.CompareOrdinal(iComparableX as string, iComparableY as string);
                            else
                                result = iComparableX.CompareTo(iComparableY);
                        }
                        else
                            result = iComparableX.CompareTo(iComparableY);
                    }
                    catch (System.ArgumentException)
                    {
                        /* Something went wrong while trying to compare the object. (e.g., One of the
                         * items might be "(null)".
                         * 
                         * In this situation, we treat the values as equal and let the row address
                         * decide the ordering, so the result stays deterministic.
                         */
                        Tracing.ErrorTrace("RowComparer.Compare(), IComparer.Compare() failed. Comparing RowId's instead.");
                        // Returning here also skips any remaining sort columns for this pair.
                        return 0; //Let row address be the sorter of last resort
                    }
                }
                else if (iComparableX == null && iComparableY == null)
                    result = 0;
                else if (iComparableX == null && iComparableY != null)
                    result = -1;
                else if (iComparableX != null && iComparableY == null)
                    result = 1;

                /* If the result isn't 0, then we have a definative ordering and we're done.
                 * Otherwise, we'll proceed to the other columns and try to sort by those.
                 */
                if (result != 0)
                    return result * (direction == SortDirection.Descending ? -1 : 1);
            }

            return 0;
        }
    }

    /// <summary>
    /// The internal data model used to generate a data model for the view on demand.
    /// </summary>
    internal class WorkingDataModel
    {
        private StackedGridDataAdapter mAdapter;
        private List<LevelViewModel>        mLevelModels;
        private List<int>                   mRowHeights;

        /// <summary>
        /// Only the presence of a (level, RowID) key is checked; any row found here is expanded,
        /// even when its stored value is false.
        /// </summary>
        private Dictionary<System.Tuple<int, object>, bool> mInitialRowState;

        readonly StackedGridMetrics         Metrics;

        /// <summary>
        /// The complete working set (and cache) of rows. This isn't the set that's in the view model
        /// since the actual view only holds complete set of top level rows, but only those rows that
        /// are displayable child rows (based on the expansion state of the parents) would be in the model.
        /// 
        /// If a filter is in use, then rows that don't match the filter are in the collection, but are marked
        /// with the Filtered flag.
        /// </summary>
        TreeSetSpan<StackedGridRow> mRows = new TreeSetSpan<StackedGridRow>();

        /// <summary>
        /// Working cache of rows by ID.
        /// </summary>
        Dictionary<System.Tuple<int, object>, StackedGridRow> mRowsByID = new Dictionary<System.Tuple<int, object>, StackedGridRow>();

        /// <summary>
        /// Working cache of rows by their address (the dimensional index).
        /// </summary>
        Dictionary<RowAddress, StackedGridRow> mRowsByAddress = new Dictionary<RowAddress, StackedGridRow>();

        public WorkingDataModel(StackedGridMetrics metrics)
        {
            Metrics = metrics;
        }

        /// <summary>
        /// Generate a view model from the working data model.
        /// </summary>
        /// <returns>The model for the view.</returns>
        public StackedGridDataModel GetModel()
        {
            if (Metrics.Tracking)
                Metrics.GetModelTime.Start();

            var totalModelRows = new Dictionary<System.Tuple<int, object>, StackedGridRow>(mRowsByID.Count);
            var totalModelRowsByAddress = new Dictionary<RowAddress, StackedGridRow>(mRowsByAddress.Count);
            var displayModelRows = new TreeSetSpan<StackedGridRow>(mRows.Comparer);

            foreach (var row in mRowsByID.Values)
            {
                var modelrow = new StackedGridRow(row);
                totalModelRows[modelrow.ModelID] = modelrow; //total model data set
                totalModelRowsByAddress[row.RowAddress] = modelrow;

                // Filtered top-level rows stay reachable by ID and address but are left out of the
                // display set.
                if (row.RowAddress.Level == 0 && !modelrow.Filtered)
                    displayModelRows.Add(modelrow); //top level display data set
            }

            if (Metrics.Tracking)
            {
                Metrics.GetModelTime.Stop();
                Metrics.GetModelCalls.Increment();
                Metrics.TotalRowCount.SetValue(totalModelRows.Count);
                Metrics.DisplayRowCount.SetValue(displayModelRows.Count);
            }


            return new StackedGridDataModel(displayModelRows, totalModelRows, totalModelRowsByAddress);
        }

        public void SetInitialRowState(Dictionary<System.Tuple<int, object>, bool> state)
        {
            mInitialRowState = state;
        }

        /// <summary>
        /// Set the adapter, level and row height information needed to generate the working data model.
        /// </summary>
        /// <param name="adapter">Data source.</param>
        /// <param name="levelModels">Models for each level of the view.</param>
        /// <param name="rowHeights">The row height for each level of the view.</param>
        public void                 InitializeModel(StackedGridDataAdapter adapter, List<LevelViewModel> levelModels, List<int> rowHeights, Dictionary<System.Tuple<int, object>, bool> initialrowstate)
        {
            // Must be set before initialization, because InitializeRows reads it while creating
            // rows.
            mInitialRowState = initialrowstate;
            InitializeModel(adapter, levelModels, rowHeights);
        }

        /// <summary>
        /// Set the adapter, level and row height information needed to generate the working data model.
        /// </summary>
        /// <param name="adapter">Data source.</param>
        /// <param name="levelModels">Models for each level of the view.</param>
        /// <param name="rowHeights">The row height for each level of the view.</param>
        public void                 InitializeModel(StackedGridDataAdapter adapter, List<LevelViewModel> levelModels, List<int> rowHeights)
        {
            // The caches are cleared first so rows from a previous adapter are not reused by ID.
            // On a level-count mismatch the model is left empty.
            mRows.Clear();
            mRowsByID.Clear();
            mRowsByAddress.Clear();

            mAdapter = adapter;
            mLevelModels = levelModels;
            mRowHeights = rowHeights;

            if (levelModels.Count != adapter.GetLevelCount())
            {
                Tracing.ErrorTrace("WorkingDataModel.InitializeModel(), levelModels size does not match adapter level count.");
                return;
            }

            mRows = InitializeRows(RowAddress.Empty);
        }

        /// <summary>
        /// Get a row within the working set.
        /// </summary>
        /// <param name="rowID">ID of the row to get.</param>
        /// <returns>The row that matches the rowID, or null if no row matching that ID can be found.</returns>
        public StackedGridRow       GetRowWithID(int level, object rowID)
        {
            StackedGridRow row;
            return mRowsByID.TryGetValue(new System.Tuple<int, object>(level, rowID), out row) ? row : null;
        }

        /// <summary>
        /// Updates the underlying data model on a row expansion request. This function could take any amount
        /// of time to complete, depending on how many child rows have to be rebuilt.
        /// </summary>
        /// <param name="row">Row that the expansion has been requested on.</param>
        public void                 UpdateOnExpand(StackedGridRow row)
        {
            // Captured before the child collection is rebuilt.
            var parentAddress = row.RowAddress.ParentAddress;

            // The first expansion builds the children; later expansions refresh the existing ones
            // from the adapter.
            if (row.ChildRows == null)
                row.ChildRows = InitializeRows(row.RowAddress);
            else
                UpdateRows(row.RowAddress, row.ChildRows);

            /* On a row expansion we'll trigger a re-sort by removing the row
             * from the list and adding it back in again.
             */
            if (parentAddress.IsEmpty)
            {
                mRows.Remove(row);
                mRows.Add(row);
            }
            else
            {
                var parentRow = mRowsByAddress[parentAddress];
                parentRow.ChildRows.Remove(row);
                parentRow.ChildRows.Add(row);

                /* We propigate changes up the the parent... */
                UpdateOnExpand(parentRow);
            }
        }

		public void				    ExpandAll(StackedGridView gridView)
		{
           ExpandAllRows(mRows, true);
		}

        public void					CollapseAll(StackedGridView gridView)
		{
			ExpandAllRows(mRows, false);
		}

        private void                ExpandAllRows(IEnumerable<StackedGridRow> rows, bool expand)
        {
            // Snapshot, because UpdateOnExpand removes and re-adds rows in the very collection
            // being walked.
            var rowlist = new List<StackedGridRow>(rows);
            foreach (var r in rowlist)
            {
                // A no-rows placeholder has no children to build, as the view gives it no
                // expand glyph.
                if (r.Expanded != expand && !r.IsEmpty)
                {
                    r.Expanded = expand;
                    UpdateOnExpand(r);
                }
                // Children are visited after the parent's update, so newly built children are
                // expanded too. When collapsing, descendants are collapsed as well.
                if (r.ChildRows != null)
                    ExpandAllRows(r.ChildRows, expand);
            }
        }

        /// <summary>
        /// Update the working set because of a data update. The adapter should have already been set by
        /// the parent view because of DataChanged event.
        /// </summary>
        public void                                         UpdateOnDataUpdate(List<LevelViewModel> levelModels)
        {
            // Nothing happens until InitializeModel has supplied an adapter.
            if (mAdapter == null)
                return;

            if (Metrics.Tracking)
                Metrics.UpdateOnDataUpdateTime.Start();

            mLevelModels = levelModels;

            // Incremental path: only rows whose update counter changed are reloaded.
            if (levelModels.Count == mAdapter.GetLevelCount())
                UpdateRows(RowAddress.Empty, mRows);
            else
                Tracing.ErrorTrace("WorkingDataModel.UpdateOnDataUpdate(), levelModels size does not match adapter level count.");

            if (Metrics.Tracking)
            {
                Metrics.UpdateOnDataUpdateTime.Stop();
                Metrics.UpdateOnDataUpdateCalls.Increment();
            }
        }

        /// <summary>
        /// Update the model on a data change. This would occur when the sort or filter configuration changes.
        /// </summary>
        /// <param name="levelModels">Level models containing sort and filter information for the levels.</param>
        public void                 UpdateOnDataChange(List<LevelViewModel> levelModels)
        {
            if (Metrics.Tracking)
                Metrics.UpdateOnDataChangeTime.Start();

            mLevelModels = levelModels;

            if (levelModels.Count != mAdapter.GetLevelCount())
            {
                Tracing.ErrorTrace("WorkingDataModel.UpdateSortFilter(), levelModels size does not match adapter level count.");
                return;
            }

            // Full rebuild. Cached rows are reused by ID, so expansion state survives a sort or
            // filter change.
            mRows = InitializeRows(RowAddress.Empty);

            if (Metrics.Tracking)
            {
                Metrics.UpdateOnDataChangeTime.Stop();
                Metrics.UpdateOnDataChangeCalls.Increment();
            }
        }

        /// <summary>
        /// Initialize rows for a row. The set up row information will be available in the returned collection.
        /// </summary>
        /// <param name="parentAddress">Parent row address the rows will recursively descend from. (Use an invalid row address for root rows.)</param>
        /// <returns>Collection of rows under the parent.</returns>
        private TreeSetSpan<StackedGridRow> InitializeRows(RowAddress parentAddress)
        {
            var levelCount = mAdapter.GetLevelCount();

            if (parentAddress.Length >= levelCount)
                return new TreeSetSpan<StackedGridRow>();

            var addr = new int[parentAddress.Length + 1];
            for (var ix = 0; ix < (parentAddress.Length); ix++)
                addr[ix] = parentAddress[ix];

            var levelModel = mLevelModels[parentAddress.Length];
            var rows = new TreeSetSpan<StackedGridRow>(levelModel.RowSortComparer);

            var rowCount = mAdapter.GetRowCount(parentAddress);
            for (var ixRow = 0; ixRow < rowCount; ixRow++)
            {
                addr[addr.Length - 1] = ixRow;
                var rowID = mAdapter.GetRowID(RowAddress.Of(addr));

                StackedGridRow row;
                // The lookup level is the new row's depth, addr.Length - 1.
                if (!mRowsByID.TryGetValue(new System.Tuple<int, object>(addr.Length - 1, rowID), out row))
                {
                    row = new StackedGridRow(rowID, addr, mRowHeights[parentAddress.Length]);
                    row.ChildRowsHeaderHeight = levelModel.Columns.ColumnHeaderHeight;

                    mRowsByID[row.ModelID] = row;
                    mRowsByAddress[row.RowAddress] = row;
                    if (mInitialRowState != null)
                    {
                        bool expanded;
                        if (mInitialRowState.TryGetValue(System.Tuple.Create(row.RowAddress.Level, row.RowID), out expanded))
                            row.Expanded = true;
                    }
                }
                else
                {
                    StackedGridRow mapped;
                    if (mRowsByAddress.TryGetValue(row.RowAddress, out mapped) && ReferenceEquals(mapped, row))
                        mRowsByAddress.Remove(row.RowAddress);
                    row.UpdateRowAddress(addr);
                    mRowsByAddress[row.RowAddress] = row;
                }

                // RowData is reloaded for every row here, sized by the record count of its level.
                row.RowData = new object[mAdapter.GetRecordCount(parentAddress.Length)];
                mAdapter.UpdateRowData(RowAddress.Of(addr), row.RowData);
                // The filter runs after the data load, because the predicate works on RowData.
                row.Filtered = levelModel.RowFilter(row);

                // Children are built only for visible expanded rows; collapsed rows keep whatever
                // children they already had.
                if (!row.Filtered && row.Expanded)
                    row.ChildRows = InitializeRows(row.RowAddress);

                // Filtered rows stay in the caches but not in the returned set.
                if (!row.Filtered)
                    rows.Add(row);
            }

            /* The Displayed row set is empty. Check if the adapter has some text
             * it would like to display. If it does, build a 1 row row header to
             * display that text.
             */
            if (rows.Count == 0)
            {
                var emptyText = mAdapter.NoRowText(parentAddress.Length);
                if (!string.IsNullOrEmpty(emptyText))
                {
                    addr[addr.Length - 1] = -1;

                    var row = new StackedGridRow("<empty>", addr, mRowHeights[parentAddress.Length]);
                    row.ChildRowsHeaderHeight = levelModel.Columns.ColumnHeaderHeight;
                    row.RowData = new object[]{emptyText};
                    rows.Add(row);
                }
            }

            return rows;
        }

        /// <summary>
        /// Proprigate changes in the data model up to the rows being displayed. As rows are added or
        /// removed from the data model simply update the collection here.
        /// </summary>
        /// <param name="parentAddress">Parent address of the rows being updated.</param>
        /// <param name="updateRows">Collection of rows that are being update (modifications made here.)</param>
        /// <returns>True if there is any change to the rows.</returns>
        private bool                                        UpdateRows(RowAddress parentAddress, TreeSetSpan<StackedGridRow> updateRows)
        {
            var totalTimer = new Util.PerformanceTimer(true);
            var countDataChanges = 0;
            var countEmptyChanges = 0;
            var countBackfilled = 0;

            var levelCount = mAdapter.GetLevelCount();

            bool                                            hasChange = false;

            if (updateRows == null)
                return false;

            if (parentAddress.Length >= levelCount)
                return false;

            var addr = new int[parentAddress.Length + 1];
            for (var ix = 0; ix < (parentAddress.Length); ix++)
                addr[ix] = parentAddress[ix];

            var levelModel = mLevelModels[parentAddress.Length];
            var rowData = new object[mAdapter.GetRecordCount(parentAddress.Length)];

            var rowCount = mAdapter.GetRowCount(parentAddress);

            // The no-rows placeholder gives way once the level has rows.
            if (rowCount > 0 && updateRows.Count == 1 && updateRows.GetFirstItem().IsEmpty)
            {
                updateRows.Clear();
                hasChange = true;
            }

            for (var ixRow = 0; ixRow < rowCount; ixRow++)
            {
                addr[addr.Length - 1] = ixRow;
                var rowID = mAdapter.GetRowID(RowAddress.Of(addr));

                /* Insert a new row... */
                StackedGridRow row;
                // Key level is the row's depth, addr.Length - 1, as in InitializeRows.
                if (!mRowsByID.TryGetValue(new System.Tuple<int, object>(addr.Length - 1, rowID), out row))
                {
                    row = new StackedGridRow(rowID, addr, mRowHeights[parentAddress.Length]);
                    row.ChildRowsHeaderHeight = levelModel.Columns.ColumnHeaderHeight;

                    mRowsByID[row.ModelID] = row;
                    mRowsByAddress[row.RowAddress] = row;
                    row.RowData = new object[mAdapter.GetRecordCount(parentAddress.Length)];

                    /* Update the row data... because it wouldn't impact any sort or filter the rows has to exist before this... */
                    mAdapter.UpdateRowData(RowAddress.Of(addr), row.RowData);

                    countBackfilled++;

                    if (mInitialRowState != null)
                    {
                        bool expanded;
                        if (mInitialRowState.TryGetValue(System.Tuple.Create(row.RowAddress.Level, row.RowID), out expanded))
                            row.Expanded = true;
                    }

                    row.Filtered = levelModel.RowFilter(row);

                    if (!row.Filtered && row.Expanded)
                        row.ChildRows = InitializeRows(row.RowAddress);

                    updateRows.Add(row);
                    hasChange = true;
                }
                else
                {
                    bool rowChange = false;

                    var newRowVersion = mAdapter.GetRowUpdateCounter(RowAddress.Of(addr));

                    /* Existing row... check the data for change... */
                    var rowVersionIndex = mAdapter.GetRowUpdateCounterIndex(parentAddress.Length);
                    if (rowVersionIndex >= 0)
                    {
                        // A -1 in the counter slot forces a reload, as does a counter that differs
                        // from the adapter's.
                        if ((-1).Equals(row.RowData[rowVersionIndex]) || !newRowVersion.Equals(row.RowData[rowVersionIndex]))
                        {
                            if ((-1).Equals(row.RowData[rowVersionIndex]))
                                countEmptyChanges++;

                            /* Row data has changed. Remove the row from consideration... it may not match any more after this data change... */
                            updateRows.Remove(row);

                            /* The encoded row version in the RowData does not match the actual one in the adapter... so we update. This is changed by
                             * the adapter on any alteration of data in any row directly. This gives us an opportunity to skip updating all data in all
                             * rows when we do an UpdateOnDataUpdate(), since only rows with an updated version will need to refresh the data values.
                             */
                            mAdapter.UpdateRowData(RowAddress.Of(addr), row.RowData);
                            rowChange = true;
                            countDataChanges++;

                            /* RowData change may have changed inclusion in the filter set... so recalculate */
                            row.Filtered = levelModel.RowFilter(row);
                        }
                    }

                    if (!row.Filtered && row.Expanded)
                    {
                        /* Even if we aren't changing this row, may be changing a child... because of this we'll want to
                         * mark this row as changed, so it can be removed if necessary from the parent update list in our recursive row update
                         * call...
                         */
                        if (UpdateRows(RowAddress.Of(addr), row.ChildRows) && !rowChange)
                        {
                            updateRows.Remove(row);
                            rowChange = true;
                        }

                    }

                    // Re-inserting with current data and span places the row correctly; filtered
                    // rows stay out.
                    if (!row.Filtered & rowChange)
                        updateRows.Add(row);

                    hasChange |= rowChange;
                }
            }

            return hasChange;
        }

        /// <summary>
        /// Check for a matching row address
        /// </summary>
        /// <param name="a">1 of 2 arrays to check.</param>
        /// <param name="b">The other array to check.</param>
        /// <returns>True if both addresses hold the same indices.</returns>
        static private bool         MatchingRowAddress(int[] a, int[] b)
        {
            if (a.Length != b.Length)
                return false;
            for (int ix = 0; ix < a.Length; ix++)
                if (a[ix] != b[ix])
                    return false;
            return true;
        }


        public int TotalVisibleRowHeight { get { return mRows.TotalSpan; } }
        public IEnumerable<StackedGridRow> Rows { get { return mRows; } }

        /// <summary>
        /// Get a view model for a level.
        /// </summary>
        /// <param name="level">Level for which a model is requested.</param>
        /// <returns>The level view model.</returns>
        public LevelViewModel       GetLevelView(int level)
        {
            // Returns null for a level beyond the configured levels.
            if (level < mLevelModels.Count)
                return mLevelModels[level];
            return null;
        }
    }

}
