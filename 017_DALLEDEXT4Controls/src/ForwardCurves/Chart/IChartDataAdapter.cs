
/*
 * Counted sequence of market snapshots that a forward-curve chart reads by index.
 */
namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    interface IChartDataAdapter
    {
        int Count { get; }
        MarketSnapshot GetMarketSnapshot(int index);
    }
}
