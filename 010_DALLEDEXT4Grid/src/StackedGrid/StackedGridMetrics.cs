/*
 * Groups the grid view's performance metrics under one PerformanceMonitor: row counts, call counts
 * and timings for data updates, data changes and model builds, and the last paint's time and
 * rendered rows. Turning Tracking on clears the monitor and registers every counter and timer
 * again inside one BeginUpdate/EndUpdate pair. Turning it off only clears the monitor.
 */
using DALLEDEX.T4Grid.Performance;

namespace DALLEDEX.T4Grid.StackedGrid
{
    class StackedGridMetrics
    {
        /// <summary>
        /// Created once in the constructor; Tracking only clears and refills it.
        /// </summary>
        public PerformanceMonitor Monitor { get; private set; }

        // we track total and displayed rows
        public CounterMetric TotalRowCount { get; private set; }
        public CounterMetric DisplayRowCount { get; private set; }

        // number of updatedata calls
        public CounterMetric UpdateOnDataUpdateCalls { get; private set; }
        public TimerMetric UpdateOnDataUpdateTime { get; private set; }

        // number of updatedata change calls
        public CounterMetric UpdateOnDataChangeCalls { get; private set; }
        public TimerMetric UpdateOnDataChangeTime { get; private set; }

        // number of getmodel calls
        public CounterMetric GetModelCalls { get; private set; }
        public TimerMetric GetModelTime { get; private set; }

        // paint time metric
        public TimerMetric PaintTime { get; private set; }

        // rendered rows
        public CounterMetric RenderedRows { get; private set; }

        public StackedGridMetrics()
        {
            Monitor = new PerformanceMonitor();
        }

        /// <summary>
        /// Derived from the monitor's metric count rather than stored, so it reads true exactly
        /// while the monitor holds metrics.
        /// </summary>
        public bool Tracking
        {
            get
            {
                return Monitor.Count > 0;
            }
            set
            {
                // Turning tracking off leaves the properties pointing at the cleared metric
                // objects, and before tracking is first turned on they are null. Use them only
                // while Tracking is true.
                if (value == false)
                {
                    Monitor.ClearMetrics();
                }
                else
                {
                    // Clearing first means that turning tracking on again while it is already on
                    // replaces every metric with a fresh one.
                    Monitor.ClearMetrics();

                    // Every metric is registered under StackedGridView with a section name (Data,
                    // Updates or Last Paint) and a display label.
                    Monitor.BeginUpdate();

                    TotalRowCount = Monitor.CreateCounter(
                        "StackedGridView", "Data", "Total Rows", 0);

                    DisplayRowCount = Monitor.CreateCounter(
                        "StackedGridView", "Data", "Disp Rows", 0);

                    UpdateOnDataUpdateCalls = Monitor.CreateCounter(
                        "StackedGridView", "Updates", "UpdateOnDataUpdate() calls", 0);

                    UpdateOnDataUpdateTime = Monitor.CreateTimer(
                        "StackedGridView", "Updates", "UpdateOnDataUpdate() time", 0, 1);

                    UpdateOnDataChangeCalls = Monitor.CreateCounter(
                        "StackedGridView", "Updates", "UpdateOnDataChange() calls", 0);

                    UpdateOnDataChangeTime = Monitor.CreateTimer(
                        "StackedGridView", "Updates", "UpdateOnDataChange() time", 0, 1);

                    GetModelCalls = Monitor.CreateCounter(
                        "StackedGridView", "Updates", "GetModel() calls", 0);

                    GetModelTime = Monitor.CreateTimer(
                        "StackedGridView", "Updates", "GetModel() time", 0, 1);

                    PaintTime = Monitor.CreateTimer(
                        "StackedGridView", "Last Paint", "Paint Time", 0, 1);
 
                    RenderedRows = Monitor.CreateCounter(
                        "StackedGridView", "Last Paint", "Rendered Rows", 0);

                    Monitor.EndUpdate();
                }
            }
        }
    }
}
