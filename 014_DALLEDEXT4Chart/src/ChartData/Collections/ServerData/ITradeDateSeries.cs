/*
 * Holds one trade date's data points, with an explicit finalize step and disposal.
 */
namespace DALLEDEX.T4Chart.ChartData.Collections.ServerData
{
    using System;
    using System.Collections.Generic;

    interface ITradeDateSeries : IDisposable
    {
        DateTime TradeDate { get; }
        void AddDataPoint(IDataPoint pt);
        void FinalizeSeries();
        IEnumerable<IDataPoint> DataPoints { get; }
    }
}
