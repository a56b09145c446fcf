using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
    /// <summary>
    /// Develops event subscription list used for callbacks when specific changes are detected in the order book.
    /// </summary>
    [FlagsAttribute]
    public enum PriceFlags
    {
        /// <summary>
        /// No price is subscribed.  Setting DOM Itemflags to None has the same effect as setting it to null.  However, None is reported if requested - null is not.
        /// </summary>
        None = 0x0,
        /// <summary>
        /// The Last Trade price of the market. Last trade price exists for all depth types.
        /// </summary>
        LastTradePrice = 0x0001,
        /// <summary>
        /// The Settlement Price of the market. Settlement price exists only in markets supporting the depth mode SettlementPrice.
        /// </summary>
        SettlementPrice = 0x0002,
        /// <summary>
        /// The High Price for the market. High price exists for all depth types.
        /// </summary>
        HighPrice = 0x0004,
        /// <summary>
        /// The Low Price for the market. Low price exists for all depth types.
        /// </summary>
        LowPrice = 0x0008,
        /// <summary>
        /// Average Open Price The price at which a specific desk position was opened.
        /// </summary>
        AvgOpenPriceLong = 0x0010,
        /// <summary>
        /// Average Open Price The price at which a specific desk position was opened.
        /// </summary>
        AvgOpenPriceShort = 0x0020,
        /// <summary>
        /// Price is gradiated based on price volume history data received by Connect.
        /// </summary>
        History = 0x0040,
        LastTrade = LastTradePrice,
        TradeEvent = 0x0080
    };
}
