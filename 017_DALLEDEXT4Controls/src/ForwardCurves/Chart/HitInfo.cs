using System.Drawing;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    /// <summary>
    /// What lies under a point of a forward-curve chart: the panel, whether it is in the plot
    /// area, the market of the category there, and the price (price panel) or value (indicator
    /// panel) at that height.
    /// </summary>
    public class HitInfo
    {
        public enum HitRegion
        {
            None,
            PricePanel,
            IndicatorPanel
        }

        public HitInfo(Point location)
        {
            Location = location;
        }

        public Point Location { get; }

        public HitRegion Hit { get; set; } = HitRegion.None;

        public bool InPlotArea { get; set; }

        public Market Market { get; set; }

        public Price? Price { get; set; }

        public decimal? Value { get; set; }

        public override string ToString()
        {
            return string.Format("Hit: {0}, InPlotArea: {1}, Market: {2}, Price: {3}, Value: {4}", Hit, InPlotArea, Market != null ? Market.MarketID : "<None>", Price, Value);
        }
    }
}
