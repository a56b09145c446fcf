/*
 * Extends the paint arguments with what order drawing needs: a list of order handles, a list of
 * fill regions, and a font.
 */
namespace DALLEDEX.T4Chart {
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.Orders;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.Util;
    using DALLEDEX.T4Grid.Util;

    internal class OrderPaintArgs : PaintArgs {
        public OrderPaintArgs(ChartPanel panel, System.Drawing.Graphics g, GraphicsCache gc, System.Drawing.RectangleF rect, TimeRange range, TimeScale timescale, TradeDateScale tradedatescale, IValueScale valuescale, bool buffered, BarInterval chartinterval, System.DateTime lastbartime, DisplayProperties disp, System.Drawing.Font font, System.Collections.Generic.List<OrderHandle> ordHandles, System.Collections.Generic.List<IObjectRegion<Fill>> fillRegions)
            : base(panel, g, gc, rect, range, timescale, tradedatescale, valuescale, buffered, chartinterval, lastbartime, disp) {
            OrderHandles = ordHandles;
            FillRegions = fillRegions;
            Font = font;
        }
        /// <summary>
        /// Copies every field of an existing PaintArgs and adds the two lists; this overload takes
        /// no font, so Font stays null.
        /// </summary>
        public OrderPaintArgs(PaintArgs p, System.Collections.Generic.List<OrderHandle> ordHandles, System.Collections.Generic.List<IObjectRegion<Fill>> fillRegions)
            : base(p.Panel, p.Graphics, p.GC, p.PlotRect, p.PlotRange, p.TimeScale, p.TradeDateScale, p.ValueScale, p.IsBuffered, p.ChartInterval, p.LastBarTime, p.DisplayProperties) {
            OrderHandles = ordHandles; FillRegions = fillRegions;
        }

        /// <summary>
        /// The lists are stored by reference, not copied, so entries added to them are visible to
        /// the caller that supplied them.
        /// </summary>
        public System.Collections.Generic.List<OrderHandle> OrderHandles { get; }
        public System.Collections.Generic.List<IObjectRegion<Fill>> FillRegions { get; }
        public System.Drawing.Font Font { get; }
    }
}
