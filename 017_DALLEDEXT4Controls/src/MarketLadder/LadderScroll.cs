namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Flag indicated type of scroll request
    /// </summary>
    public enum LadderScroll
    {
        /// <summary>
        /// Automatic scroll, initiated internally by DOM control
        /// </summary>
        Auto,
        /// <summary>
        /// User-requested scroll, initiated by user
        /// </summary>
        User,
        /// <summary>
        /// Other auto scroll, initiated internally by DOM control, ladder never needs to center
        /// </summary>
        Other     
    }
}
