/*
 * Sets up one PerformanceMonitor and registers eleven chart metrics on it when constructed: five
 * counters and six timers, grouped under "Chart" into the Update, Paint, Data and Time Scale
 * categories. Each metric object is exposed as a read-only property so callers can record into it
 * directly. Monitor gives access to the whole set.
 */
using System;
using DALLEDEX.T4Grid.Performance;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Provides access to the chart counters and timer objects in the monitor instance.
    /// </summary>
    internal class ChartPerformanceMetrics
    {
        public PerformanceMonitor Monitor { get; private set; }

        /// <summary>
        /// A settable flag that nothing in this class reads or writes after construction.
        /// </summary>
        public bool Tracking { get; set; }

        public CounterMetric UpdateCount { get; private set; }
        public TimerMetric UpdateTimer { get; private set; }

        public CounterMetric PaintCount { get; private set; }
        public TimerMetric PaintTimer { get; private set; }
        public TimerMetric SecBufferCopyTime { get; private set; }
        public TimerMetric RenderTimer { get; private set; }

        public CounterMetric DataPointCount { get; private set; }

        public CounterMetric TimeScalePointCount { get; private set; }
        public CounterMetric TimeScaleUpdateCount { get; private set; }
        public TimerMetric TimeScaleUpdateTimer { get; private set; }
        public TimerMetric TimeScalePaintTimer{ get; private set; }

        public ChartPerformanceMetrics()
        {
            // The monitor must exist before any metric, because every metric below is created
            // through it.
            Monitor = new PerformanceMonitor();

            // The fourth argument runs from 0 through 10 across the eleven calls, one value per
            // metric in creation order.
            UpdateCount = Monitor.CreateCounter("Chart", "Update", "Updates", 0);
            UpdateTimer = Monitor.CreateTimer("Chart", "Update", "Update Time", 1, 1);
            PaintCount = Monitor.CreateCounter("Chart", "Paint", "Paints", 2);
            // The three paint timers share the Paint category and the same final argument.
            PaintTimer = Monitor.CreateTimer("Chart", "Paint", "Paint Time", 3, 5);
            SecBufferCopyTime = Monitor.CreateTimer("Chart", "Paint", "Secondary Buffer Copy", 4, 5);
            RenderTimer = Monitor.CreateTimer("Chart", "Paint", "BLT Time", 5, 5);

            DataPointCount = Monitor.CreateCounter("Chart", "Data", "Data Points", 6);

            TimeScalePointCount = Monitor.CreateCounter("Chart", "Time Scale", "Point Count", 7);
            TimeScaleUpdateCount = Monitor.CreateCounter("Chart", "Time Scale", "Update Count", 8);
            // Time scale update and paint timers sit in their own category, separate from the
            // chart-wide Update and Paint timers above.
            TimeScaleUpdateTimer = Monitor.CreateTimer("Chart", "Time Scale", "Update Time", 9, 1);
            TimeScalePaintTimer = Monitor.CreateTimer("Chart", "Time Scale", "Paint Time", 10, 1);
        }
    }
}
