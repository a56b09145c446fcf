/*
 * Read-only theme settings: colors for bids, offers, trades, settlements, positive and negative
 * values and the grid column highlight, three fonts, and whether a custom titlebar is shown.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart
{
    public interface IThemeStyles
    {
        #region Properties

        /// <summary>
        /// Bids and offers each get a text, a background and a plot color; trades and settlements
        /// get only text and plot colors.
        /// </summary>
        Color BidColor { get; }
        Color BidBackgroundColor { get; }
        Color BidPlotColor { get; }
        Color OfferColor { get; }
        Color OfferBackgroundColor { get; }
        Color OfferPlotColor { get; }
        Color TradeColor { get; }
        Color TradePlotColor { get; }
        Color SettlementColor { get; }
        Color SettlementPlotColor { get; }
        Color PositiveValueColor { get; }
        Color NegativeValueColor { get; }
        Color GridColumnHighlightColor { get; }
        /// <summary>
        /// Each font comes as separate family, size and style values rather than one Font object.
        /// </summary>
        string ChartTimeScaleFontFamily { get; }
        float ChartTimeScaleFontSize { get; }
        FontStyle ChartTimeScaleFontStyle { get; }
        string ChartPriceScaleFontFamily { get; }
        float ChartPriceScaleFontSize { get; }
        FontStyle ChartPriceScaleFontStyle { get; }
        string ChartContentFontFamily { get; }
        float ChartContentFontSize { get; }
        FontStyle ChartContentFontStyle { get; }
        bool ShowCustomTitlebar { get; }

        #endregion
    }
}
