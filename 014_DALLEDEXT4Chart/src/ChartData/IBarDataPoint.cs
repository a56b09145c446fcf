/*
 * Read-only view of one price bar: close time, open, high, low and close, volume and trade counts
 * with their bid and offer parts, trade date, a tag and IsLive. Time comes from IDataPoint.
 */
using System;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ChartData
{
    public interface IBarDataPoint : IDataPoint, IDataSourceValue
    {
        DateTime CloseTime { get; }
        double Open { get; }
        double High { get; }
        double Low { get; }
        double Close { get; }
        int Volume { get; }
        int VolumeAtBid { get; }
        int VolumeAtOffer { get; }
        int Trades { get; }
        int TradesAtBid { get; }
        int TradesAtOffer { get; }
        // T4GC 6.3.1 - LiveBarDataPoint, not provided by the api
        bool IsLive { get; }

        DateTime TradeDate { get; }
        object Tag { get; }
    }
}
