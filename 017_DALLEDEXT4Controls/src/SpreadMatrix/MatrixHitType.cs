namespace DALLEDEX.T4Controls.SpreadMatrix
{
	/// <summary>
    /// Enumeration indicating where the mouse pointer is over a matrix cell item.  The MatrixHitTestEvent handler (specified when 
    /// constructing the T4Spread control) is passed a ItemHitTestArgs hit argument whose ItemHitTest property is set to one of 
    /// these values.
	/// </summary>
    public enum MatrixHitType
    {
        /// <summary>
        /// None of the below.
        /// </summary>
        None,
        /// <summary>
        /// Cursor is over the best bid price.
        /// </summary>
        BestBidPrice,
        /// <summary>
        /// Cursor is over the best bid volume.
        /// </summary>
        BestBidVolume,
        /// <summary>
        /// Cursor is over the best offer price.
        /// </summary>
        BestOfferPrice,
        /// <summary>
        /// Cursor is over the best offer volume.
        /// </summary>
        BestOfferVolume,
        /// <summary>
        /// Cursor is over the total traded volume.
        /// </summary>
        TotalTradedVolume,
        /// <summary>
        /// Cursor is over the net change (% or ticks) - not necessarily exactly the value bit somewhere over the
        /// specific change column cell.
        /// </summary>
        NetChange,
        /// <summary>
        /// The cursor is over a market ID label.
        /// </summary>
        MarketLabel
    }
}
