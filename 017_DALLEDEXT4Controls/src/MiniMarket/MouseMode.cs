/*
 * Mouse state over the market header caption: none, hovering or pressed.
 */
namespace DALLEDEX.T4Controls.MiniMarket
{
    internal enum MouseMode
    {
        None = 0,
        MarketHeaderCaptionHover,
        MarketHeaderCaptionDown,
    }
}
