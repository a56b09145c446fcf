using System;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
    /// <summary>
    /// Encapsulates a single point of data
    /// </summary>
    public interface IDataPoint
    {
        /// <summary>
        /// The time of the data point
        /// Note: The time is expected to be in the sessions time zone
        /// </summary>
        DateTime Time { get; }
    }
}
