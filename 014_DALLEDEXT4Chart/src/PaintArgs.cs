/*
 * Bundles the state for one paint pass into a single object whose properties are all read-only:
 * the panel, graphics and cache, plot rectangle and time range, the time, trade-date and value
 * scales, the buffering flag, chart interval, last bar time and display properties.
 */
namespace DALLEDEX.T4Chart {
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Grid.Util;

    internal class PaintArgs {
        public PaintArgs(ChartPanel panel, System.Drawing.Graphics g, GraphicsCache gc, System.Drawing.RectangleF rect, TimeRange range, TimeScale timescale,
                    TradeDateScale tradedatescale, IValueScale valuescale, bool buffered, BarInterval chartinterval, System.DateTime lastbartime, DisplayProperties disp) {
            Panel = panel; Graphics = g; GC = gc; PlotRect = rect; PlotRange = range; TimeScale = timescale; TradeDateScale = tradedatescale; ValueScale = valuescale; IsBuffered = buffered; ChartInterval = chartinterval; LastBarTime = lastbartime; DisplayProperties = disp;
        }

        public ChartPanel Panel { get; }
        public System.Drawing.Graphics Graphics { get; }
        public GraphicsCache GC { get; }
        public System.Drawing.RectangleF PlotRect { get; }
        public TimeRange PlotRange { get; }
        public TimeScale TimeScale { get; }
        public TradeDateScale TradeDateScale { get; }
        public IValueScale ValueScale { get; }
        /// <summary>
        /// The true initializer is overwritten, because the constructor always assigns IsBuffered
        /// from its argument.
        /// </summary>
        public bool IsBuffered { get; } = true;
        public BarInterval ChartInterval { get; }
        public System.DateTime LastBarTime { get; }
        public DisplayProperties DisplayProperties { get; }
    }
}
