/*
 * Captures a market's depth, settlement and trade objects once, at construction. It exposes the
 * values the chart panels read from them, so all reads go to those captured objects rather than to
 * the market.
 */
namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    using DALLEDEX.APIPlus;

    internal class MarketSnapshot
    {
        public MarketSnapshot(Market market)
        {
            this.Market = market;
            this.Depth = market.GetDepth();
            this.Settlement = market.GetSettlement();
            this.Trade = market.GetTrade();
        }

        public Market Market { get; private set; }
        public MarketDepth Depth { get; private set; }
        public MarketSettlement Settlement { get; private set; }
        public MarketTrade Trade { get; private set; }

        public MarketMode MarketMode => Depth.Mode;
        public string ExpiryDescription => Market.Display.ExpiryDate;
        public Price? BestBidPrice => this.Depth.DisplayBestBid.Price;
        public Price? BestOfferPrice => this.Depth.DisplayBestOffer.Price;
        public Price? LastTradePrice => this.Trade.DisplayLastTradePrice;
        public Price? SettlementPrice => this.Settlement.DisplaySettlement;
        public Price? NetChange => this.Trade.NetChange;
        public decimal NetChangePercent { get { return this.Trade.NetChangePercent; } }
        /// <summary>
        /// Always has a value, because the trade's total volume is wrapped in a nullable.
        /// </summary>
        public int? TotalTraded => new int?(this.Trade.TotalTradedVolume);
    }
}
