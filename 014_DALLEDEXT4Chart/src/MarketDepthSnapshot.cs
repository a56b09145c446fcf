/*
 * Pairs bid and offer price arrays; the array references are kept as given, not copied.
 */
namespace DALLEDEX.T4Chart {
    internal class MarketDepthSnapshot {
        public readonly double[] BidPrices;
        public readonly double[] OfferPrices;

        public MarketDepthSnapshot(double[] bidPrices, double[] offerPrices) {
            BidPrices = bidPrices;
            OfferPrices = offerPrices;
        }
    }
}
