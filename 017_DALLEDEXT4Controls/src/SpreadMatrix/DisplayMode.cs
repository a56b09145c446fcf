namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Determines how spreads are to be treated.
    /// </summary>
    public enum DisplayMode
    {
        /// <summary>
        /// Has not been set for the given T4Spread control - never used.
        /// </summary>
        Undefined,  
        /// <summary>
        /// Calendar spreads are always priced buy sell, sell buy etc rather than bid/offer of the SPD.
        /// </summary>
        CalendarSpreads,
        /// <summary>
        /// Calendar spreads are displayed using buy/sell rather than the actual market bid/offer of the spread.
        /// </summary>
        CalendarSpreadsSellBuy,
        /// <summary>
        /// Bufferfly and Condor spreads are always calculated and not taken from the market bid/offer of the BUT and CDR markets. 
        /// </summary>
        ButterflyCondorSpreads 
    };
}
