/*
 * A spread-matrix controller supplies its grid, font, top market mode, curve link and item
 * settings. The settings choose outright and spread price display modes, bid/offer and last-trade
 * display, and spread last-trade highlighting.
 */
using DALLEDEX.T4Controls.ForwardCurves;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    interface IMatrixGridController
    {
        IMatrixItemSettings Settings { get; }
        T4Grid.T4Grid Grid { get; }
        System.Drawing.Font Font { get; }
        MarketMode TopMarketMode { get; }
        CurveLink Link { get; }
    }

    interface IMatrixItemSettings
    {
        PriceDisplayMode OutrightPriceDisplayMode { get; }
        PriceDisplayMode SpreadPriceDisplayMode { get; }
        MarketDisplay BidOfferDisplay { get; }
        MarketDisplay LastTradeDisplay { get; }
        bool HighlightSpreadMarketslastTrade { get; }
    };
}
