namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Specifies columns used for the price display in DOM
    /// </summary>
    public enum PriceDisplayMode : int
    {
        /// <summary>
        /// Specifies standard markets displayed in regular price based DOM
        /// </summary>
        Price,
        /// <summary>
        /// Specifies markets based on yield instead of price
        /// </summary>
        Yield = 2,
        /// <summary>
        /// Specifies display mode where yield and price are both displayed in adjacent columns
        /// </summary>
        Pit = 3
    }
}
