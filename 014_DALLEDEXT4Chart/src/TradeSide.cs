namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Aggressor side of a trade.
    /// </summary>
    public enum TradeSide
    {
        None,
        Bid,
        Offer,
        // the names other parts of the chart use for the same sides
        Buy = Offer,
        Sell = Bid,
        Ask = Offer,
        Aggressor = Offer,
        Auction = Bid,
        Undefined = None,
        Unknown = None
}
}
