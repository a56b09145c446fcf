/*
 * Carries what one paint pass needs: the graphics surface and its cache of pens and brushes, the
 * category axis, the fonts and the market snapshots. It also formats indicator axis labels for
 * each display mode.
 */
namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    using System.Collections.Generic;
    using System.Drawing;
    using DALLEDEX.T4Controls.Util;
    using DALLEDEX.T4Grid.Util;
    using System;

    internal class PaintArgs
    {
        public PaintArgs(bool repaint, List<MarketSnapshot> data)
        {
            this.IsRepaint = repaint;
            this.Data = data;
        }

        public Graphics Graphics { get; set; }
        public GraphicsCache GC { get; set; }
        public CategoryAxis CategoryAxis { get; set; }
        public Font TitleFont { get; set; }
        public Font AxisFont { get; set; }
        public Font AxisFontHighlight { get; set; }
        public Font PlotAreaFont { get; set; }

        public List<MarketSnapshot> Data { get; }
        public bool Repaint { get; set; }
        public bool IsRepaint { get; }

        /// <summary>
        /// Net change uses the first snapshot's market price display when there is data. Otherwise
        /// fixed formats apply: 1.5 gives "+1.50" while 0 gives "0.00". Percent always signs zero
        /// and above, so 0 gives "+0.00%". Volume uses N0, so 12345 gives "12,345" in a culture
        /// with comma grouping.
        /// </summary>
        public string FormatIndicatorValue(decimal v, IndicatorPanel.IndicatorDisplay display)
        {
            switch (display)
            {
                case IndicatorPanel.IndicatorDisplay.NetChange:
                    var p = new Price(v);
                    if (this.Data != null && this.Data.Count > 0)
                    {
                        return Price.ToDisplay(this.Data[0].Market, p, PriceDisplayOption.Adaptive);
                    }
                    else
                    {
                        return v > decimal.Zero ? "+" + v.ToString("N2") : v.ToString("N2");
                    }

                case IndicatorPanel.IndicatorDisplay.PctNetChange:
                    return string.Format("{0}{1:N2}%", v >= decimal.Zero ? "+" : string.Empty, v);

                default:
                    return v.ToString("N0");
            }
        }
    }
}
