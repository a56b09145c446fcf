/*
 * The smallest shape of a chart point: only a timestamp, Time.
 */
using System;

namespace DALLEDEX.T4Chart.ChartData
{
    public interface IDataPoint
    {
        DateTime Time { get; }
    }
}
