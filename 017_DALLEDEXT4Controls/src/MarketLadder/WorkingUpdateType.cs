namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Type of working order update
    /// </summary>
    enum WorkingUpdateType
    {
        /// <summary>
        /// No update requested
        /// </summary>
        None,
        /// <summary>
        /// Working order, pending, ... may have changed
        /// </summary>
        Refresh,
        /// <summary>
        /// Update in progress, cached for future refresh
        /// </summary>
        Update
    }
}
