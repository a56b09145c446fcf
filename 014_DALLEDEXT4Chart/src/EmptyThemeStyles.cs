/*
 * Supplies a fixed default theme in which each color, font and flag property returns a constant.
 * Bids are blue, offers red, trades green and settlements yellow; every font is Arial at size 10
 * in regular style, and the custom titlebar is off. Nothing is stored or settable, so every
 * instance answers the same values.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart {
    internal class EmptyThemeStyles : IThemeStyles {
        public Color BidColor {
            get { return Color.Blue; }
        }

        /// <summary>
        /// LightBlue backs the Blue bid text, much as Pink backs the Red offer text.
        /// </summary>
        public Color BidBackgroundColor {
            get { return Color.LightBlue; }
        }

        public Color BidPlotColor {
            get { return Color.Blue; }
        }

        public Color OfferColor {
            get { return Color.Red; }
        }

        public Color OfferBackgroundColor {
            get { return Color.Pink; }
        }

        public Color OfferPlotColor {
            get { return Color.Red; }
        }

        public Color TradeColor {
            get { return Color.Green; }
        }

        public Color TradePlotColor {
            get { return Color.Green; }
        }

        public Color SettlementColor {
            get { return Color.Yellow; }
        }

        public Color SettlementPlotColor {
            get { return Color.Yellow; }
        }

        /// <summary>
        /// Positive and negative values reuse Blue and Red, the same colors as bids and offers.
        /// </summary>
        public Color PositiveValueColor {
            get { return Color.Blue; }
        }

        public Color NegativeValueColor {
            get { return Color.Red; }
        }

        public Color GridColumnHighlightColor {
            get { return Color.LightGray; }
        }

        public string ChartTimeScaleFontFamily {
            get { return "Arial"; }
        }

        /// <summary>
        /// Sizes are floats, and 10 is returned for each of the three font groups.
        /// </summary>
        public float ChartTimeScaleFontSize {
            get { return 10; }
        }

        public FontStyle ChartTimeScaleFontStyle {
            get { return FontStyle.Regular; }
        }

        public string ChartPriceScaleFontFamily {
            get { return "Arial"; }
        }

        public float ChartPriceScaleFontSize {
            get { return 10; }
        }

        public FontStyle ChartPriceScaleFontStyle {
            get { return FontStyle.Regular; }
        }

        public string ChartContentFontFamily {
            get { return "Arial"; }
        }

        public float ChartContentFontSize {
            get { return 10; }
        }

        public FontStyle ChartContentFontStyle {
            get { return FontStyle.Regular; }
        }

        public bool ShowCustomTitlebar {
            get { return false; }
        }
    }
}
