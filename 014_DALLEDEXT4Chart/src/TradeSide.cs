namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Aggressor side of a trade.
    /// </summary>
    public enum TradeSide
    {
        None,
        Bid,
        Offer
    }
}
