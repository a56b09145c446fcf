using System;
namespace DALLEDEX.T4Chart.DataProvider
{
    /// <summary>
    /// Event arguments for the DataSourceUpdated event
    /// </summary>
    internal class DataSeriesUpdatedEventArgs : System.EventArgs
    {
        /// <summary>
        /// A shared instance with Unknown type and empty ranges, used when an update has to be
        /// announced without details.
        /// </summary>
        public static readonly DataSeriesUpdatedEventArgs Empty = new DataSeriesUpdatedEventArgs(DataSeriesUpdateType.Unknown, TimeRange.Empty, DateRange.Empty);

        // Public Fields
        /// <summary>
        /// The type of update that took place
        /// </summary>
        public readonly DataSeriesUpdateType UpdateType;

        /// <summary>
        /// A range of time within the data that was affected by an update.
        /// </summary>
        public readonly TimeRange LiveUpdateTimeRange;

        /// <summary>
        /// A range of dates within the data that was affected by a history update.
        /// </summary>
        public readonly DateRange HistoricalUpdateTradeDateRange;

        public DataSeriesUpdatedEventArgs(DataSeriesUpdateType updatetype, TimeRange liveupdaterange, DateRange histupdaterange)
        {
            UpdateType = updatetype;
            LiveUpdateTimeRange = liveupdaterange;
            HistoricalUpdateTradeDateRange = histupdaterange;
        }
        
        public override string ToString()
        {
            return string.Format("{0}, Live: {1}, Hist: {2}", UpdateType, LiveUpdateTimeRange, HistoricalUpdateTradeDateRange);
        }
        
        /// <summary>
        /// Combines two pending updates into one. Cleared takes precedence when it comes last, and
        /// anything after a clear replaces it. Two live-trade updates stay live, and any other mix
        /// is treated as a history update.
        /// </summary>
        public static DataSeriesUpdatedEventArgs MergeArgs(DataSeriesUpdatedEventArgs prevargs, DataSeriesUpdatedEventArgs newargs)
        {
            DataSeriesUpdateType newtype;
            if (newargs.UpdateType == DataSeriesUpdateType.Cleared)
                newtype = DataSeriesUpdateType.Cleared;
            else if (prevargs.UpdateType == DataSeriesUpdateType.Cleared)
                newtype = newargs.UpdateType;
            else if (prevargs.UpdateType == DataSeriesUpdateType.NewLiveTrades && newargs.UpdateType == DataSeriesUpdateType.NewLiveTrades)
                newtype = DataSeriesUpdateType.NewLiveTrades;
            else
                newtype = DataSeriesUpdateType.NewHistory;

            // Both ranges are widened to cover the previous and the new update, whatever type is
            // chosen.
            return new DataSeriesUpdatedEventArgs(newtype,
                                                  prevargs.LiveUpdateTimeRange.Expanded(newargs.LiveUpdateTimeRange),
                                                  prevargs.HistoricalUpdateTradeDateRange.Expanded(newargs.HistoricalUpdateTradeDateRange));
        }
    }
}
