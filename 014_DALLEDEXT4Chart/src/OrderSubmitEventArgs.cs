/*
 * Describes a new order request: the market, the side, a limit price that may be null, and a
 * screen rectangle, all fixed at construction because every property is get-only.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart {
    public class OrderSubmitEventArgs : EventArgs {
        internal OrderSubmitEventArgs(IMarket market, Price? price, BuySell side, Rectangle rect) {
            Market = market;
            LimitPrice = price;
            Side = side;
            PriceRect = rect;
        }

        public Rectangle PriceRect { get; }
        public BuySell Side { get; }
        public Price? LimitPrice { get; }
        public IMarket Market { get; }
    }
}
