namespace DALLEDEX.T4Controls.MarketLadder
{
    ///<summary>
    /// Enum used to specify DOM column type (eg Total column, Price column, Bid column etc)
    ///</summary>
    public enum ColumnType
    {
        /// <summary>
        /// Undefined column type - this value is never used inside the control
        /// </summary>
        Undefined = -1,
        /// <summary>
        /// Total column index (displays the net size of the bids and asks for specific price)
        /// </summary>
        Total = 0,
        /// <summary>
        /// Price column index
        /// </summary>
        Price = 1,
        /// <summary>
        /// History column, static record of depth received for specified quote
        /// </summary>
        History = 2,
        /// <summary>
        /// Trade Column
        /// </summary>
        Trade = 3,
        /// <summary>
        /// My buy column index
        /// </summary>
        MyBid = 4,
        /// <summary>
        /// Buy DOM column
        /// </summary>
        Bid = 5,
        /// <summary>
        /// Offer DOM column
        /// </summary>
        Offer = 6,
        /// <summary>
        /// My sell column
        /// </summary>
        MyOffer = 7,
        /// <summary>
        /// Number of bid orders
        /// </summary>
        BidCnt = 8,
        /// <summary>
        /// Number of offer orders
        /// </summary>
        OfferCnt = 10,
        /// <summary>
        /// Used for user defined columns - do not use
        /// </summary>
        Custom = 11,
        /// <summary>
        /// Bid positions in quote
        /// </summary>
        BidPIQ = 12,
        /// <summary>
        /// Offer position in quote
        /// </summary>
        OfferPIQ = 13,
        // The front-end's name for the custom (user defined) columns.
        CustomPrice = Custom,
        // The front-end's alert tickets' name for the offer column.
        Ask = Offer,
        // Price columns the front-end's alert tickets name beside the ladder's own.
        BestBidPrice = 15,
        BestAskPrice = 16,
        Last = 17,
        TS = 18
    }
}
