namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Used to passing in new scoll values, the value is interpreted using the unit selected.
    /// </summary>
    public enum ScrollUnit
    {
        /// <summary>
        /// Interpret new X and Y values as direct pixel offset
        /// </summary>
        Pixels,
        /// <summary>
        /// Interpret new X and Y values as depth table row
        /// </summary>
        Rows,
        /// <summary>
        /// Interpret new X and Y values as depth table column. (not implemented)
        /// </summary>
        Pages
    }
}
