using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Performance
{
	// GridController class for the PerformanceMonitor.
	public class PerformanceMonitorGridController
	{
		public readonly T4Grid Grid;		// perf grid
		private PerformanceMonitor mMonitor;

		public PerformanceMonitorGridController(T4Grid grid, PerformanceMonitor monitor)
		{
			Grid = grid;
			mMonitor = monitor;
			InitializeGrid();

			// if we passed in a monitor at startup, then subscribe to its events.
			if (mMonitor != null)
			{
				mMonitor.MonitorUpdated += Monitor_MonitorUpdated;
				mMonitor.MetricUpdated += Monitor_MetricUpdated;
			}
		}

		public PerformanceMonitor Monitor
		{
			get { return mMonitor; }
			set
			{
				// clear grid rows and unsubscribe from existing PerformanceMonitor, if exists.
				if (mMonitor != null)
				{
					mMonitor.MonitorUpdated -= Monitor_MonitorUpdated;
					mMonitor.MetricUpdated -= Monitor_MetricUpdated;					
				}
				// Rows from the old monitor are cleared even when the new value is null, so
				// assigning null leaves an empty grid.
				Grid.ClearRows();

				mMonitor = value;
				
				// subscript to new PerformanceMonitor and load it's metrics.
				if (value != null)
				{
					mMonitor.MonitorUpdated += Monitor_MonitorUpdated;
					mMonitor.MetricUpdated += Monitor_MetricUpdated;
					// Existing metrics are loaded once here; later changes arrive through the two
					// events subscribed above.
					foreach (Metric m in mMonitor)
					{
						Grid.AddRow(m.MetricData);
					}
				}
			}
		}

		// initializes grid format to make it look and behavior like a perf monitor.
		private void InitializeGrid()
		{
			// Asynchronous mode lets metric events raised on other threads post row updates to the
			// grid.
			Grid.AsyncMode = AsyncMode.Asynchronous;
			
			// perf monitor grid should be styles for not selection and not focusable.
			Grid.SelectionMode = SelectionMode.None;
			Grid.FocusMode = FocusMode.None;

			// group by context-id with indented group rows.
			Grid.GroupMode = GroupMode.RowGrouping;
			// Group rows are indented per category; selecting a group header selects all counters
			// under it.
			Grid.GroupSelectionMode = GroupSelectionMode.SelectAllGroupItems;
			Grid.IndentGroups = true;

			// load-only, do not allow editing.
			Grid.EditMode = EditMode.None;
			
			// define columns, and map from from data row array structure
			Grid.SetFindDataIndex(GridData.CounterID);
			
			GridColumn col;
			
			col = Grid.AddColumn("CounterID", "Id");
			col.DataIndex = GridData.CounterID;
			col.Visible = false;

			col = Grid.AddColumn("ComponentID", "Component Id");
			col.DataIndex = GridData.ComponentID;
			col.Visible = false;

			col = Grid.AddColumn("Category", "Category");
			col.DataIndex = GridData.Category;
			col.IsGrouped = true;
			// Category drives the row grouping, so its own column stays hidden to avoid repeating
			// the group header text.
			col.Visible = false;

			col = Grid.AddColumn("CounterName", "Counter");
			col.DataIndex = GridData.CounterName;
			// The template text only sizes the column for the longest expected counter name; it is
			// never shown as data.
			col.ValueTemplate = "Total Incremental Updates (per/sec) yadayadayada";	// Total Incremental Updates (per/sec) Total Incremental Updates (per/sec)

			col = Grid.AddColumn("CounterValue", "Value");
			col.DataIndex = GridData.CounterValue;
			col.Style.TextAlignment = TextAlignment.RightMiddle;
			// Only the value column stretches, so extra width goes to values rather than names.
			col.Stretch = 1;

			col = Grid.AddColumn("CounterOrdinal", "CounterOrdinal");
			col.DataIndex = GridData.CounterOrdinal;
			col.Visible = false;
			
			// sort by ordinal, as this is the easiest way to get things in the same order we received them.
			Grid.Columns["CounterOrdinal"].SortDirection = SortDirection.Ascending;
			Grid.Columns["ComponentID"].SortDirection = SortDirection.Ascending;
			Grid.Columns["Category"].SortDirection = SortDirection.Ascending;
		}

		// reloads all metrics in response to a full update of the monitor.
		private void Monitor_MonitorUpdated(object sender, System.EventArgs e)
		{
			Grid.ClearRows();
			foreach (Metric m in mMonitor)
			{
				Grid.AddRow(m.MetricData);
			}
		}

		// update single metric when it changes.
		private void Monitor_MetricUpdated(object sender, MetricUpdatedEventArgs e)
		{
			// A metric not yet in the grid is added rather than dropped, so counters created after
			// a full load still appear.
			GridRow row = Grid.FindRow(e.Metric.MetricID);
			if (row != null)
				Grid.UpdateRow(row, e.Metric.MetricData);
			else
				Grid.AddRow(e.Metric.MetricData);
		}

		/// <summary>
		/// Indexes into each metric's MetricData array; they must match the order in which Metric
		/// builds that array.
		/// </summary>
		private static class GridData
		{
			public const int CounterID = 0;
			public const int ComponentID = 1;
			public const int Category = 2;
			public const int CounterName = 3;
			public const int CounterValue = 4;
			public const int CounterOrdinal = 5;
			public const int CounterPrecision = 6;
		}
	}
}
