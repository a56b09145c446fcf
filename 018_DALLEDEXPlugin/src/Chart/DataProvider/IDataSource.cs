using System.Collections.Generic;
using System;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
    /// <summary>
    /// Provides access to a data source
    /// </summary>
    public interface IDataSource
    {
        /// <summary>
        /// Number of points in the data source
        /// </summary>
        int Count { get; }

        /// <summary>
        /// Indexer access to data points
        /// </summary>
        IDataPoint this[int index] { get; }

        /// <summary>
        /// Access a data point based on time
        /// </summary>
        IDataPoint this[DateTime dt] { get; }

        /// <summary>
        /// Retrieves the first item in the data source
        /// </summary>
        IDataPoint GetFirstItem();

        /// <summary>
        /// Retrieves the last item in the data source
        /// </summary>
        IDataPoint GetLastItem();

        /// <summary>
        /// Retrieves the item after the provided date
        /// </summary>
        IDataPoint GetNextItem(DateTime dt);

        /// <summary>
        /// Retrieves the item immediately preceeding the provided date
        /// </summary>
        IDataPoint GetPreceedingItem(DateTime dt);

        /// <summary>
        /// Retrieves the item on or nearest to the provided date
        /// </summary>
        IDataPoint GetNearestItem(DateTime dt);

        /// <summary>
        /// Retrieves the points between the provided ranges
        /// </summary>
        IEnumerable<IDataPoint> GetPointsBetween(TimeRange range, RangeType rangetype);
    }
}
