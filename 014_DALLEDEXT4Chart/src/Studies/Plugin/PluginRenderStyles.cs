/*
 * Serves the chart's display colors and font to plug-ins, implementing both the plug-in
 * render-style and theme-style interfaces from one object. Each color getter forwards to the
 * DisplayProperties given at construction. PluginStudy.Paint builds one of these for every paint,
 * from the paint's display properties and the chart font.
 */
using System.Drawing;
using DALLEDEX.Plugin;
using DALLEDEX.Plugin.Chart;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    class PluginRenderStyles : IRenderStyles, DALLEDEX.Plugin.IThemeStyles
    {
        private readonly DisplayProperties mDisplayProperties;

        public PluginRenderStyles(DisplayProperties displayProperties, Font font)
        {
            mDisplayProperties = displayProperties;
            // The font is stored once here; its setter is private, so it cannot change afterwards.
            this.Font = font;
        }

        public Color PlotForegroundColor
        {
            get { return mDisplayProperties.ForeColor; }
        }

        public Color PlotBackgroundColor
        {
            get { return mDisplayProperties.BackColor; }
        }

        public Font Font { get; private set; }

        public Color BidPlotColor
        {
            get { return mDisplayProperties.BidPlotColor; }
        }

        public Color OfferPlotColor
        {
            get { return mDisplayProperties.OfferPlotColor; }
        }

        public Color TradePlotColor
        {
            get { return mDisplayProperties.TradePlotColor; }
        }

        public Color SettlementPlotColor
        {
            get { return mDisplayProperties.SettlementPlotColor; }
        }

        public Color PositiveValueColor
        {
            get { return mDisplayProperties.PositiveValColor; }
        }

        public Color NegativeValueColor
        {
            get { return mDisplayProperties.NegativeValColor; }
        }
    }
}
