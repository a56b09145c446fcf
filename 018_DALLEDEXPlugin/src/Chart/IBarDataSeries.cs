/*
 * A series of bar points that also exposes market state, settlement and trade-date series.
 */
namespace DALLEDEX.Plugin.Chart
{
    public interface IBarDataSeries : IDataSeries<IBarDataPoint>
    {
        IDataSeries<IMarketState> MarketStates { get; }
        IDataSeries<IMarketSettlement> MarketSettlements { get; }
        IDataSeries<ITradeDate> TradeDates { get; }
    }
}
