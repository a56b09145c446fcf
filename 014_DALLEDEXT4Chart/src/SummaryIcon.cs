/*
 * Icons a summary entry can show; None is explicitly 0 and the other members count up from 1.
 */
namespace DALLEDEX.T4Chart
{
    public enum SummaryIcon
    {
        None = 0,
        Empty,
        PriceOHLC,
        PriceHLC,
        PriceCandleStick,
        PriceLine,
        Line,
        Area,
        Bar,
        Sar,
        NetChgUp,
        NetChgDown,
        HistBars,
        MarketStateIndicator
    }
}
