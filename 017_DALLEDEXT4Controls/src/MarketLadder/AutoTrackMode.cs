namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Auto-Tracking mode
    /// </summary>
    public enum AutoTrackMode
    {
        /// <summary>
        /// Quotes are centered in DOM automatically only when ReCenter method is called
        /// </summary>
        Centered = 2,
        /// <summary>
        /// Quotes are scrolled instead of being re-centered with each depth update
        /// </summary>
        Smooth = 3,
        /// <summary>
        /// Quotes are centered when they are about to fall off the display (outside top or bottom price quote rows).  
        /// </summary>
        AutoRecenter = 4,
        /// <summary>
        /// Quotes autotrack with depth updates automatically
        /// </summary>
        Depth = 5
    }
}
