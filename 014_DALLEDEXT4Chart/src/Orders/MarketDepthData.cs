/*
 * Immutable snapshot of best bid, best offer and last trade prices, each paired with a flag.
 */
namespace DALLEDEX.T4Chart.Orders
{
    public sealed class MarketDepthData
    {
        /// <summary>
        /// The constructor stores every flag and price unchecked, so readers check each Has flag
        /// before using the paired price.
        /// </summary>
        public readonly bool HasBestBid;
        public readonly bool HasBestOffer;
        public readonly bool HasLastTrade;
        public readonly double BestBid;
        public readonly double BestOffer;
        public readonly double LastTrade;

        public MarketDepthData(bool hasbbid, double bbid,
            bool hasboffer, double boffer,
            bool hasltrade, double ltrade)
        {
            HasBestBid = hasbbid;
            HasBestOffer = hasboffer;
            HasLastTrade = hasltrade;
            BestBid = bbid;
            BestOffer = boffer;
            LastTrade = ltrade;
        }
    }
}
