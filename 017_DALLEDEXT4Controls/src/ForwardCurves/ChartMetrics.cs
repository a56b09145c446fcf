/*
 * Holds a performance monitor for the forward curve price chart. Switching tracking on registers a
 * market-count counter and a paint-time timer on it, and switching it off clears the monitor's
 * metrics.
 */
using DALLEDEX.T4Grid.Performance;
using DALLEDEX.T4Controls.ForwardCurves.Chart;

namespace DALLEDEX.T4Controls.ForwardCurves {
    class ChartMetrics {

        public PerformanceMonitor Monitor { get; private set; }

        public CounterMetric MarketCount { get; private set; }
        public TimerMetric PaintTime { get; private set; }
        public ChartMetrics() {
            Monitor = new PerformanceMonitor();
        }

        public bool Tracking {
            // Tracking reads as on whenever the monitor holds any metric, so it reflects the
            // setter's effect rather than a separate flag.
            get => (Monitor.Count == 0 ? false : true);
            set {
                if(value == false)
                    Monitor.ClearMetrics();
                else { // on
                    // Clearing first keeps a repeated switch-on from registering the two metrics
                    // twice.
                    Monitor.ClearMetrics();
                    Monitor.BeginUpdate();
                    MarketCount = Monitor.CreateCounter(nameof(ForwardCurvePriceChart), "Data", "Total Markets", 0);
                    PaintTime = Monitor.CreateTimer(nameof(ForwardCurvePriceChart), "Last Paint", "Paint Time", 0, 1);
                    Monitor.EndUpdate();
                }
            }
        }
    }
}
