/*
 * Identifies a mini-market header: Market, MarketMode, TTV, high and low price, and net change.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    public enum Header
    {
        Market,
        MarketMode,
        TTV,
        HighPrice,
        LowPrice,
        NetChange
    }
}
