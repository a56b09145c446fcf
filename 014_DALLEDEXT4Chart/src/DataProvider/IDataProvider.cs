/*
 * Declares a provider that exposes a DataDefinition and an IDataSource, and raises an update
 * event. The source is an enumerable, disposable, time-indexed series of IDataSourceValue items.
 * Both the provider and the source declare a DataSourceUpdated event with the same argument type.
 * The source can be read by position, by time, by neighbouring time or over a range, and it can be
 * cut back from a given time onward.
 */
namespace DALLEDEX.T4Chart.DataProvider {
    using System;
    using System.Collections.Generic;
    using System.Collections;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.ComparativeChart.Chart;
    using DALLEDEX.T4Chart.ChartData;

    interface IDataProvider {
        event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        DataDefinition DataDefinition { get; }
        IDataSource Data { get;  } 
    }

    /// <summary>
    /// Besides positional and time-keyed access, the source raises CheckSubscription events and
    /// reports its subscription state.
    /// </summary>
    interface IDataSource : IEnumerable, IDisposable {
        event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;
        DataSeriesSubscriptionType GetSubscriptionState();
        int Count { get; }
        IDataSourceValue this[int index] { get; }
        
        /// <summary>
        /// Overload keyed by DateTime rather than by int position, so a call picks its lookup by
        /// argument type.
        /// </summary>
        IDataSourceValue this[DateTime dt] { get; }
        TimeRange TimeRange { get; } 
        IDataSourceValue GetFirstItem();
        IDataSourceValue GetLastItem();

        /// <summary>
        /// Three lookups relative to a time, by the names next, preceding and nearest; how ties and
        /// misses resolve is up to each implementation.
        /// </summary>
        IDataSourceValue GetNextItem(DateTime dt);
        IDataSourceValue GetPreceedingItem(DateTime dt);
        IDataSourceValue GetNearestItem(DateTime dt);

        /// <summary>
        /// Range query whose inclusiveness is controlled by the RangeType argument.
        /// </summary>
        IEnumerable GetPointsBetween(TimeRange range, T4Grid.Types.RangeType rangetype);
        
        /// <summary>
        /// Drops the points that follow purgeTime.
        /// </summary>
        void PurgePointsFollowing(DateTime purgeTime);
    }

}
