/*
 * Bit flags naming mini-market regions such as the price scale, the depth display and individual
 * header cells. They combine with OR to cover several areas at once, and None is zero.
 */
using System;

namespace DALLEDEX.T4Controls.MiniMarket
{
    [Flags]
    public enum DisplayArea
    {
        None                = 0x00,
        PriceScale          = 0x01,
        DepthDisplay        = 0x02,
        MarketHeader        = 0x04,
        HighPriceHeader     = 0x08,
        LowPriceHeader      = 0x10,
        MarketModeHeader    = 0x20,
        TTVHeader           = 0x40,
        NetChangeHeader     = 0x80,
        MarketHeaderCaption = 0x100,
        PriceScaleToggleButton = 0x200
    }
}
