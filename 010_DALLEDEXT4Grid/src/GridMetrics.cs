/*
 * Holds the grid's performance metrics, which exist in a PerformanceMonitor only while tracking is
 * on. Setting Tracking to true clears the monitor and then rebuilds the whole metric set inside
 * one BeginUpdate/EndUpdate pair, assigning each metric to a property the grid code can update.
 * Setting it to false only clears the monitor. Tracking is read back from whether the monitor
 * holds any metric, so no separate flag is kept.
 */
using DALLEDEX.T4Grid.Performance;

namespace DALLEDEX.T4Grid
{
	class GridMetrics
	{

		/// <summary>
		/// Created once in the constructor and kept for the object's lifetime, so turning tracking
		/// off and on again reuses the same monitor.
		/// </summary>
		private PerformanceMonitor mPerformanceMonitor;

		#region Metrics

		/// <summary>
		/// Each metric property stays null until Tracking is first set to true, because only that
		/// setter assigns them.
		/// </summary>
		public CounterMetric TotalRowCount { get; private set; }
		public CounterMetric ColumnCount { get; private set; }
		public TimerMetric PaintTime { get; private set; }
		public InfoMetric BufferedPaint { get; private set; }
		public CounterMetric RenderedRows { get; private set; }
		public CounterMetric BufferedRows { get; private set; }
		public TimerMetric PaintTimeAvg5 { get; private set; }
		public CounterMetric PaintCount { get; private set; }
		public InfoMetric AsyncUpdates { get; private set; }
		public TimerMetric FlushTime { get; private set; }
		public CounterMetric TotalUpdates { get; private set; }
		public CounterMetric BufferedUpdates { get; private set; }
		public CounterMetric BufferedUpdateVoids { get; private set; }
		public CounterMetric BufferedGroupUpdates { get; private set; }
		public CounterMetric BufferedGroupUpdateVoids { get; private set; }
		public CounterMetric BufferedAdds { get; private set; }
		public CounterMetric BufferedRemoves { get; private set; }
		public TimerMetric FlushTime1SecAvg { get; private set; }
		#endregion

		public GridMetrics()
		{
			mPerformanceMonitor = new PerformanceMonitor();
		}

		public bool Tracking
		{
			get { return mPerformanceMonitor.Count > 0; }
			set
			{
				// Turning tracking off does not reset the properties, so they keep pointing at the
				// metric objects from the last time tracking was enabled.
				if (!value)
				{
					mPerformanceMonitor.ClearMetrics();
					return;
				}

				// Clearing first makes enabling an already tracking grid rebuild the set instead
				// of adding a second copy next to the first.
				mPerformanceMonitor.ClearMetrics();

				// Every create call below runs between this BeginUpdate and the EndUpdate at the
				// end of the setter.
				mPerformanceMonitor.BeginUpdate();

				//Data Metrics
				TotalRowCount = mPerformanceMonitor.CreateCounter("T4Grid", "Data", "Total Rows", 0);
				ColumnCount = mPerformanceMonitor.CreateCounter("T4Grid", "Data", "Total Columns", 0);
				ColumnCount = mPerformanceMonitor.CreateCounter("T4Grid", "Data", "Visible Columns", 0);

				//Last Paint Metrics
				PaintTime = mPerformanceMonitor.CreateTimer("T4Grid", "Last Paint", "Paint Time", 0, 1);
				BufferedPaint = mPerformanceMonitor.CreateInfo("T4Grid", "Last Paint", "Buffered", 0);
				RenderedRows = mPerformanceMonitor.CreateCounter("T4Grid", "Last Paint", "Rendered Rows", 0);
				BufferedRows = mPerformanceMonitor.CreateCounter("T4Grid", "Last Paint", "Buffered Rows", 0);

				//Paint
				PaintTimeAvg5 = mPerformanceMonitor.CreateTimer("T4Grid", "Paint", "Paint Time (avg 5)", 0, 5);
				PaintCount = mPerformanceMonitor.CreateCounter("T4Grid", "Paint", "Paint Count", 0);

				//Last Data Flush
				AsyncUpdates = mPerformanceMonitor.CreateInfo("T4Grid", "Last Update", "Async", 0);
				FlushTime = mPerformanceMonitor.CreateTimer("T4Grid", "Last Update", "Flush Time", 0, 1);
				TotalUpdates = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Total Updates", 0);
				BufferedUpdates = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered Updates", 0);
				BufferedUpdateVoids = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered Update Voids", 0);
				BufferedGroupUpdates = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered Group Updates", 0);
				BufferedGroupUpdateVoids = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered GroupUpdate Voids", 0);
				BufferedAdds = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered Adds", 0);
				BufferedRemoves = mPerformanceMonitor.CreateCounter("T4Grid", "Last Update", "Buffered Removes", 0);

				//Flush Metrics
				FlushTime1SecAvg = mPerformanceMonitor.CreateTimer("T4Grid", "Update", "Flush Time (avg 1s)", 0, 10);

				mPerformanceMonitor.EndUpdate();

			}
		}

		/// <summary>
		/// Gives callers the monitor itself, so they can read or display the metrics it currently
		/// holds.
		/// </summary>
		public PerformanceMonitor Monitor
		{
			get { return mPerformanceMonitor; }
		}
	}
}
