/*
 * Draws one chart panel of per-market bars showing net change, percent net change or traded
 * volume. Around the bars it paints a value axis on the left, right or both sides, dashed
 * gridlines, a zero line and a rotated title. UpdateLayout places the plot and axis rectangles and
 * sets the value axis plot range. UpdateOnDepthUpdate rescales the value axis to the snapshots
 * using that layout's vertical range, so its scale depends on the last layout. Paint and
 * GetHitInfo then read both the layout and the value axis.
 */
namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Drawing2D;

    using DALLEDEX;
    using DALLEDEX.APIPlus;
    using DALLEDEX.T4Grid.Types;
    using DALLEDEX.T4Grid.Types.Extensions;
    using DALLEDEX.T4Controls.Util;

    /// <summary>
    ///     A chart panel that displays volume, net change or percent net change bars for each market.
    /// </summary>
    internal class IndicatorPanel : IChartPanel
    {
        /// <summary>
        /// Selects which snapshot value is charted, and with it the bar values, the axis range, the
        /// label format and the default title.
        /// </summary>
        public enum IndicatorDisplay
        {
            Volume,
            NetChange,
            PctNetChange,
        }

        public IndicatorPanel(ForwardCurvePriceChart chart, IndicatorDisplay display)
        {
            this.mChart = chart;
            this.Display = display;

            mValueAxis = new ValueAxis();
            // Gives the axis a -100 to 100 scale, a market built from empty strings and a price of
            // 100, and an empty plot range, so it has a scale before any data or layout exists.
            // UpdateLayout and UpdateOnDepthUpdate later replace these.
            mValueAxis.SetScaleValueRange(Range.Of(-100m, 100m), new Price.Market(string.Empty, string.Empty, new Price(100m), 1, 1d, string.Empty, null), Range<int>.Empty);
        }

        /// <summary>
        /// When null or empty, Paint falls back to a localized name for the Display mode.
        /// </summary>
        public string Title { get; set; }

        public int GetLeftAxisWidth(PaintArgs p)
        {
            // Returns the width the formatted labels need only when the settings put an axis on
            // this side, otherwise 0.
            return (this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Left || this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Both)
                ? mValueAxis.GetOptimalWidth(p, v => p.FormatIndicatorValue(v, Display))
                : 0;
        }

        public int GetRightAxisWidth(PaintArgs p)
        {
            return (this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Right || this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Both)
                ? mValueAxis.GetOptimalWidth(p, v => p.FormatIndicatorValue(v, Display))
                : 0;
        }

        public Range<decimal> DataValueRange => mValueAxis.DataValueRange;

        /// <summary>
        /// Paints in layers, each over the earlier ones: axes, background, highlight bands, dashed
        /// gridlines, bars and zero line, then the rotated title and the plot outline. All
        /// rectangles come from the last UpdateLayout.
        /// </summary>
        public void Paint(PaintArgs p)
        {
            if (this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Left || this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Both)
            {
                // Each axis is painted into its own bounds, with labels formatted by
                // PaintArgs.FormatIndicatorValue for the current mode.
                this.mValueAxis.Paint(p, this.mLayout.LeftValueAxisBounds, ForwardCurvesSettings.ValueAxisPosition.Left, v => p.FormatIndicatorValue(v, Display));
            }

            if (this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Right || this.mChart.Settings.AxisPosition == ForwardCurvesSettings.ValueAxisPosition.Both)
            {
                this.mValueAxis.Paint(p, this.mLayout.RightValueAxisBounds, ForwardCurvesSettings.ValueAxisPosition.Right, v => p.FormatIndicatorValue(v, Display));
            }

            // Fill background.
            p.Graphics.FillRectangle(p.GC.CreateBrush(mChart.Settings.PlotBackgroundColor), this.mLayout.PlotAreaBounds);

            // Highlight bands are drawn only when a link object is attached. Each highlighted
            // market gets a full-height band one category interval wide, centered on its x
            // position.
            if (this.mChart.Link != null)
            {
                // fill background of selected market.
                for (int m = 0; m < p.Data.Count; m++)
                {
                    var snapshot = p.Data[m];

                    if (this.mChart.Link.IsMarketHighlighted(snapshot.Market))
                    {
                        var w = p.CategoryAxis.IntervalSize;
                        // Example: with an interval of 20 and an index position of 150, the band
                        // spans x from 140 to 160.
                        var x = p.CategoryAxis.GetIndexPosition(m) - w / 2;
                        var r = new RectangleF(x, this.mLayout.PlotAreaBounds.Y, w, this.mLayout.PlotAreaBounds.Height);
                        // The band is drawn before the gridlines and bars, so those stay on top of
                        // it.
                        var b = p.GC.CreateBrush(100, GetHighlightedColor(mChart.Settings.PlotBackgroundColor));

                        p.Graphics.FillRectangle(b, r);
                    }
                }
            }

            // draw gridlines
            var gridPen = new Pen(mChart.Settings.GridlineColor) { DashStyle = DashStyle.Dash };
            p.GC.Add(gridPen);

            var gridXPositions = p.CategoryAxis.GetGridLinePositions();
            for (int i = 0; i < gridXPositions.Length; i++)
            {
                p.Graphics.DrawLine(gridPen, gridXPositions[i], mLayout.PlotAreaBounds.Top, gridXPositions[i], mLayout.PlotAreaBounds.Bottom);
            }

            var gridYPositions = this.mValueAxis.GetGridLinePositions();
            for (int i = 0; i < gridYPositions.Length; i++)
            {
                p.Graphics.DrawLine(gridPen, this.mLayout.PlotAreaBounds.Left, gridYPositions[i], this.mLayout.PlotAreaBounds.Right, gridYPositions[i]);
            }

            // paint bars
            if (p.Data.Count > 0)
            {
                // Bars are drawn inside a saved graphics state, so the smoothing change is undone
                // in finally even if drawing fails.
                var graphicsState = p.Graphics.Save();
                p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                // An exception while drawing bars or the zero line is traced and swallowed, so the
                // title and outline below are still painted.
                try
                {
                    for (int i = 0; i < p.Data.Count; i++)
                    {
                        var snapshot = p.Data[i];
                        // Index i in p.Data is also the category index, so the data order must
                        // match the category axis.
                        var x = this.mChart.CategoryAxis.GetIndexPosition(i);
                        if (this.Display == IndicatorDisplay.NetChange)
                        {
                            // Markets without a net change get no bar. The color is the positive
                            // style for zero and above and the negative style below zero.
                            if (snapshot.NetChange.HasValue)
                            {
                                var value = snapshot.NetChange.Value.DecimalValue;
                                var barColor = value >= decimal.Zero
                                    ? Theme.Instance.Styles.PositiveDisplay.FontColor
                                    : Theme.Instance.Styles.NegativeDisplay.FontColor;
                                var barBrush = p.GC.CreateBrush(barColor);
                                var outlinePen = p.GC.CreatePen(mChart.Settings.GridlineColor); ;
                                this.DrawBar(i, value, barBrush, outlinePen, p);
                            }
                        }
                        else if (Display == IndicatorDisplay.PctNetChange)
                        {
                            // Percent net change is not nullable, so every market gets a bar here,
                            // even at 0.
                            var value = snapshot.NetChangePercent;
                            var barColor = value >= decimal.Zero
                                 ? Theme.Instance.Styles.PositiveDisplay.FontColor
                                 : Theme.Instance.Styles.NegativeDisplay.FontColor;
                            var barBrush = p.GC.CreateBrush(barColor);
                            var outlinePen = p.GC.CreatePen(mChart.Settings.GridlineColor); ;
                            this.DrawBar(i, value, barBrush, outlinePen, p);
                        }
                        else if (Display == IndicatorDisplay.Volume)
                        {
                            if (snapshot.TotalTraded.HasValue)
                            {
                                var value = (decimal)snapshot.TotalTraded.Value;
                                var barColor = Theme.Instance.Styles.PositiveDisplay.FontColor;
                                var barBrush = p.GC.CreateBrush(barColor);
                                var outlinePen = p.GC.CreatePen(mChart.Settings.GridlineColor); ;
                                this.DrawBar(i, value, barBrush, outlinePen, p);
                            }
                        }
                    }

                    // The zero line is drawn after the bars, so it sits on top of them. It is
                    // drawn only when zero's rounded pixel lies in the plot range.
                    var zeroLineYPos = (int)Math.Round(this.mValueAxis.GetValuePosition(decimal.Zero), 0);
                    if (this.mValueAxis.PlotRange.Contains(zeroLineYPos))
                    {
                        var pen = p.GC.CreatePen(Theme.Instance.Styles.FlatStyleDisplay.FontColor);
                        p.Graphics.DrawLine(pen, this.mLayout.PlotAreaBounds.Left, zeroLineYPos, this.mLayout.PlotAreaBounds.Right, zeroLineYPos);
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("IndicatorPanel.Paint(), Error: {0}", ex);
                }
                finally
                {
                    p.Graphics.Restore(graphicsState);
                }
            }

            // y-axis title

            var titleFormat = new StringFormat(StringFormat.GenericTypographic);
            titleFormat.Alignment = StringAlignment.Center;
            titleFormat.LineAlignment = StringAlignment.Center;
            titleFormat.FormatFlags |= StringFormatFlags.NoWrap;
            p.GC.Add(titleFormat);

            var title = this.Title;
            if (string.IsNullOrEmpty(title))
            {
                switch (this.Display)
                {
                    case IndicatorDisplay.NetChange: title = ResourceManager.GetResourceString(this.GetType(), "Net Change"); break;
                    case IndicatorDisplay.PctNetChange: title = ResourceManager.GetResourceString(this.GetType(), "% Net Change"); break;
                    case IndicatorDisplay.Volume: title = ResourceManager.GetResourceString(this.GetType(), "Volume"); break;
                }
            }

            // The title strip is as wide as the gap between a bar and its column edge,
            // ceil(interval) × (1 - mBarWidthPct) / 2. For example, an interval of 20.3 gives 21 ×
            // 0.25 = 5.25 pixels.
            float barAreaHeight = (int)Math.Ceiling(mChart.CategoryAxis.IntervalSize);
            barAreaHeight *= (1 - this.mBarWidthPct) / 2;
            // The bounds are centered on the origin: their width is the plot height and their
            // height is the strip width. After the translate and -90 degree rotation, the text
            // runs bottom to top along the plot's right edge.
            var titleBounds = new RectangleF(this.mLayout.PlotAreaBounds.Height / -2f, barAreaHeight / -2f, this.mLayout.PlotAreaBounds.Height, barAreaHeight);

            var titleGraphicsState = p.Graphics.Save();
            try
            {
                // Moves the origin half a strip inside the plot's right edge, at its vertical
                // middle, which is the center of the title bounds.
                p.Graphics.TranslateTransform(this.mLayout.PlotAreaBounds.Right - (barAreaHeight / 2f), this.mLayout.PlotAreaBounds.Top + (this.mLayout.PlotAreaBounds.Height / 2f));
                p.Graphics.RotateTransform(-90);

                var fontB = p.GC.CreateBrush(Theme.Instance.Styles.FlatStyleDisplay.FontColor);
                p.Graphics.DrawStringInBounds(title, p.TitleFont, fontB, titleBounds, titleFormat);
            }
            finally
            {
                p.Graphics.Restore(titleGraphicsState);
            }

            // outline
            p.Graphics.DrawRectangle(p.GC.CreatePen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor), this.mLayout.PlotAreaBounds);
        }

        /// <summary>
        /// Moves brightness 0.25 toward the middle: 0.9 becomes 0.65 and 0.2 becomes 0.45, so the
        /// band differs from both light and dark backgrounds.
        /// </summary>
        Color GetHighlightedColor(Color c)
        {
            // rather than merely changing the alpha, change the brightness of the color
            var fBrightness = c.GetBrightness();
            if (fBrightness > 0.5f)
            {
                return c.SetBrightness(fBrightness - 0.25f);
            }
            else
            {
                return c.SetBrightness(fBrightness + 0.25f);
            }
        }

        /// <summary>
        /// Draws one bar between zero and the value on the value axis, centered on the category
        /// position of index.
        /// </summary>
        private void DrawBar(int index, decimal val, Brush barBrush, Pen outlinePen, PaintArgs p)
        {
            var graphicsState = p.Graphics.Save();
            try
            {
                // first draw rectangular area representing the value for this market
                p.Graphics.SmoothingMode = SmoothingMode.None;

                // width is made odd so the bar can be centered on the pixel that represents this market
                float barWidth = (int)Math.Ceiling(mChart.CategoryAxis.IntervalSize);
                barWidth += barWidth % 2 == 0 ? 1 : 0;
                // Example: an interval of 20.3 gives ceil 21, which is already odd, and times 0.5
                // gives 10.5 with a half width of 4.75. An interval of 20 becomes 21 first.
                barWidth *= this.mBarWidthPct;
                float barHalfWidth = (barWidth - 1) / 2;

                var xPos = (int)Math.Round(mChart.CategoryAxis.GetIndexPosition(index), 0);
                // barEnd is the position of max(val, 0) and barStart that of min(val, 0), so the
                // bar always spans zero to the value whatever its sign.
                var barEnd = (int)Math.Round(mValueAxis.GetValuePosition(val >= decimal.Zero ? val : decimal.Zero), 0);
                var barStart = (int)Math.Round(mValueAxis.GetValuePosition(val >= decimal.Zero ? decimal.Zero : val), 0);

                // Bars narrower than 2 pixels are reduced to a single vertical line at the
                // category position.
                if (barWidth >= 2)
                {
                    // With xPos 100 and a half width of 4.75, the rectangle runs from x 95 to 105,
                    // 10 pixels wide.
                    var barStartX = (int)Math.Round(xPos - barHalfWidth, 0);
                    var barEndX = (int)Math.Round(xPos + barHalfWidth, 0);
                    var barStartY = barEnd;
                    var barEndY = barStart;

                    // The top is barEnd and the height is barStart - barEnd, which is positive
                    // only when the value axis puts larger values at smaller y.
                    var rect = new Rectangle(barStartX, barStartY, barEndX - barStartX, barEndY - barStartY);
                    p.Graphics.FillRectangle(barBrush, rect);

                    if (barWidth >= 3)
                    {
                        // draw edges
                        p.Graphics.DrawLine(outlinePen, barStartX, barStartY, barStartX, barEndY);
                        p.Graphics.DrawLine(outlinePen, barEndX, barStartY, barEndX, barEndY);
                        // The cap line goes at the value end, not at zero: barStartY for
                        // non-negative values and barEndY for negative ones.
                        p.Graphics.DrawLine(outlinePen, barStartX, val >= decimal.Zero ? barStartY : barEndY, barEndX, val >= decimal.Zero ? barStartY : barEndY);
                    }
            }
            else
                {
                    p.Graphics.DrawLine(outlinePen, xPos, barEnd, xPos, barStart);
                }
            }
            finally
            {
                p.Graphics.Restore(graphicsState);
            }
        }

        /// <summary>
        /// Rebuilds the data range from empty on each call, expanding it with every present value
        /// for the current mode. It then rescales the axis using the first snapshot's market and
        /// the plot range from the last UpdateLayout. Empty data leaves the previous scale in
        /// place.
        /// </summary>
        public void UpdateOnDepthUpdate(List<MarketSnapshot> data)
        {
            var dataValueRange = Range<decimal>.Empty;

            for (int i = 0; i < data.Count; i++)
            {
                var snapshot = data[i];
                switch (this.Display)
                {
                    case IndicatorDisplay.NetChange:
                        if (snapshot.NetChange.HasValue)
                        {
                            dataValueRange = dataValueRange.Expanded(snapshot.NetChange.Value.DecimalValue);
                        }
                        break;
                    case IndicatorDisplay.PctNetChange:
                        dataValueRange = dataValueRange.Expanded(snapshot.NetChangePercent);
                        break;
                    case IndicatorDisplay.Volume:
                        if (snapshot.TotalTraded.HasValue)
                        {
                            dataValueRange = dataValueRange.Expanded(snapshot.TotalTraded.Value);
                        }
                        break;
                }
            }

            if (data.Count > 0)
            {
                this.mValueAxis.SetScaleValueRange(dataValueRange, data[0].Market, this.mLayout.ValueAxisPlotRange);
            }
        }

        /// <summary>
        /// Splits the chart width into a left axis strip, the plot area and a right axis strip, all
        /// within this panel's vertical bounds. The plot area starts after the left axis width. The
        /// method ends by giving the value axis the plot area's vertical span.
        /// </summary>
        public void UpdateLayout(ForwardCurvePriceChart.ChartLayout chartLayout, int panelIndex, PaintArgs p)
        {
            var panelBounds = chartLayout.PanelBounds[panelIndex];

            // calculate areas

            int width = chartLayout.Bounds.Width;
            // Example: a chart 600 pixels wide with 50-pixel axes on both sides leaves a 500-pixel
            // plot area starting 50 pixels in from the chart's X.
            int plotAreaWidth = width - chartLayout.LeftAxisWidth - chartLayout.RightAxisWidth;

            var layout = new PanelLayout();
            layout.PanelBounds = panelBounds;

            // left value axis
            if (chartLayout.LeftAxisWidth > 0)
            {
                // Axis rectangles are set only for sides with a nonzero width; the other side
                // keeps Rectangle.Empty.
                layout.LeftValueAxisBounds = new Rectangle(
                    layout.PanelBounds.X,
                    layout.PanelBounds.Y,
                    chartLayout.LeftAxisWidth,
                    panelBounds.Height
                    );
            }

            // right value axis
            if (chartLayout.RightAxisWidth > 0)
            {
                layout.RightValueAxisBounds = new Rectangle(
                    chartLayout.Bounds.X + chartLayout.LeftAxisWidth + plotAreaWidth,
                    layout.PanelBounds.Y,
                    chartLayout.RightAxisWidth,
                    panelBounds.Height
                    );
            }

            // plot area
            layout.PlotAreaBounds = new Rectangle(
                chartLayout.Bounds.X + chartLayout.LeftAxisWidth,
                layout.PanelBounds.Y,
                plotAreaWidth,
                panelBounds.Height
                );

            // set the layout for the panel
            mLayout = layout;

            // set the plot range and axis for the value axis
            mValueAxis.SetPlotRange(Range.Of(layout.PanelBounds.Y, layout.PanelBounds.Y + layout.PlotAreaBounds.Height));
        }

        public ValueAxis ValueAxis
        {
            get
            {
                return mValueAxis;
            }
        }

        /// <summary>
        /// Every hit is tagged as the indicator panel. A value is attached only when y lies in the
        /// value axis plot range, and InPlotArea is set only inside the plot rectangle, so points
        /// over an axis strip carry a value without InPlotArea.
        /// </summary>
        public HitInfo GetHitInfo(Point location)
        {
            HitInfo hit = new HitInfo(location);
            hit.Hit = HitInfo.HitRegion.IndicatorPanel;

            if (this.mValueAxis.PlotRange.Contains(location.Y))
            {
                hit.Value = this.mValueAxis.GetPositionValue(location.Y);
            }

            if (this.mLayout.PlotAreaBounds.Contains(location))
            {
                hit.InPlotArea = true;
            }

            return hit;
        }

        // state

        private readonly ForwardCurvePriceChart mChart;

        public IndicatorDisplay Display { get; }
        private ValueAxis mValueAxis;
        /// <summary>
        /// Fraction of each category interval that a bar fills; Paint also uses it for the title
        /// strip width.
        /// </summary>
        private float mBarWidthPct = 0.5f;

        // UI state
        private PanelLayout mLayout = new PanelLayout();

        /// <summary>
        /// Rectangles set by UpdateLayout. All start empty, so a Paint before the first layout
        /// works with empty bounds.
        /// </summary>
        private class PanelLayout
        {
            public Rectangle PanelBounds { get; set; } = Rectangle.Empty;
            public Rectangle PlotAreaBounds { get; set; } = Rectangle.Empty;
            public Rectangle LeftValueAxisBounds { get; set; } = Rectangle.Empty;
            public Rectangle RightValueAxisBounds { get; set; } = Rectangle.Empty;

            public Range<int> ValueAxisPlotRange
            {
                get
                {
                    // This is the same vertical span that UpdateLayout passes to SetPlotRange,
                    // since the plot area shares the panel's Y and height.
                    return Range.Of(this.PlotAreaBounds.Top, this.PlotAreaBounds.Bottom);
                }
            }
        }
    }
}
