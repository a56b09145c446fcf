namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Single item available to customize user visual display.
    /// </summary>
    public enum PriceDisplayMode
    {
        /// <summary>
        /// Price bid offer display (default)
        /// </summary>
        Price,
        /// <summary>
        /// NetChange display
        /// </summary>
        NetChange  
    };
}
