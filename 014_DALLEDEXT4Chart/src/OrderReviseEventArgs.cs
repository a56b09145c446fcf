/*
 * Describes an order revision: the market, the side, the old and new prices (either may be null),
 * a screen rectangle, and the PostRevise action given at construction.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart {
    public class OrderReviseEventArgs : EventArgs {
        internal OrderReviseEventArgs(IMarket market, Price? revisePrice, Price? newPrice, BuySell side, Rectangle rect, Action postRevise) {
            Market = market;
            RevisePrice = revisePrice;
            NewPrice = newPrice;
            Side = side;
            PriceRect = rect;
            PostRevise = postRevise;
        }

        public Rectangle PriceRect { get; }
        public BuySell Side { get; }
        public Price? RevisePrice { get; }
        public Price? NewPrice { get; }
        public IMarket Market { get; }
        public Action PostRevise { get; }
    }
}
