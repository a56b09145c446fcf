/*
 * Holds server-supplied data points grouped by trade date and enumerates them all as IDataPoint.
 * It also reports the time span they cover and has an explicit finalize step.
 */
namespace DALLEDEX.T4Chart.ChartData.Collections.ServerData {
    using System.Collections.Generic;
    using System;
    using Antlr.Runtime;

    interface IServerDataCollection : IEnumerable<IDataPoint> {
        /// <summary>
        /// Registers a trade date, with a compression flag and an estimated capacity for its
        /// points.
        /// </summary>
        void AddTradeDate(DateTime tradedate, bool cancompress, int estcapacity);
        void AddDataPoint(DateTime tradedate, IDataPoint pt);
        TimeRange DataPointTimeRange { get; }
        void FinalizeCollection();
    }

}
