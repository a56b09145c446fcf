namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Color gradient direction
    /// </summary>
    public enum GradientDirection
    {
        /// <summary>
        /// No gradient display
        /// </summary>
        None,
        /// <summary>
        /// Gradient is left to right, ends painted in foreground color
        /// </summary>
        LeftToRight,
        /// <summary>
        /// Gradient is right to left, ends painted in user color
        /// </summary>
        RightToLeft,
    }
}
