/*
 * Carries a pull request's market, side and optional price; the price is exposed as PricePrice and
 * may be null.
 */
using System;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart {
    public class OrderPullEventArgs : EventArgs {
        internal OrderPullEventArgs(IMarket market, Price? price, BuySell side) {
            Market = market;
            PricePrice = price;
            Side = side;
        }

        public BuySell Side { get; }
        public Price? PricePrice { get; }
        public IMarket Market { get; }
    }
}
