namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Displays the quote position and size in the DOM
    /// </summary>
    public enum PIQDisplay
    {
        /// <summary>
        /// None of the position is displayed
        /// </summary>
        None,
        /// <summary>
        /// Only position of the user-requested size would be displayed
        /// </summary>
        Contracts,
        /// <summary>
        /// Only number of the existing orders is displayed
        /// </summary>
        Orders,
        /// <summary>
        /// Both are displayed as (x/y), where x is the position of the user-requested order and y is number of orders in the quote
        /// </summary>
        Both
    }
}
