/*
 * Kinds of data series updates raised through DataSeriesUpdatedEventArgs.
 */
namespace DALLEDEX.T4Chart.DataProvider {
    enum DataSeriesUpdateType {
        Unknown,
        NewLiveTrades,
        NewHistory,
        Cleared,
        Recompute,
        /// <summary>
        /// Aliases: Live and NewLiveTrades share one value, so they compare equal, as do Historical
        /// and NewHistory.
        /// </summary>
        Live = NewLiveTrades,
        Historical = NewHistory
}

}
