/*
 * Categories of ladder depth values: last and total traded, bid and offer with implied variants,
 * MyBid and MyOffer.
 */
namespace DALLEDEX.T4Controls.MarketLadder
{
    enum DepthType
    {
        LastTrade,
        TotalTraded,
        Bid,
        BidImplied,
        Offer,
        OfferImplied,
        MyBid,
        MyOffer
    }
}
