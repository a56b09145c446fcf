/*
 * Draws one price panel of a forward-curve chart from a list of market snapshots. The panel draws
 * a title, price axes on the left, right or both sides, a category axis, highlighted market
 * columns, dashed gridlines, optional volume bars along the bottom, and bid, offer, settlement and
 * last-trade series as connected dotted lines. UpdateLayout splits the chart area into rectangles
 * in mLayout and passes the vertical plot ranges to the price and volume axes. UpdateOnDepthUpdate
 * rescales both axes from the data using those same ranges. Paint then reads mLayout and the axes,
 * so layout has to run before painting; until then every rectangle is empty. GetHitInfo maps a
 * mouse point back to a price through the same price axis.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Types.Extensions;
using static DALLEDEX.T4Controls.ForwardCurves.ForwardCurvesSettings;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    internal class PricePanel : IChartPanel
    {
        private readonly ForwardCurvePriceChart mChart;
        private PriceAxis mPriceAxis;
        private ValueAxis mVolumeAxis;
        private PanelLayout mLayout = new PanelLayout();
        /// <summary>
        /// Fraction of the plot height taken by the volume underlay, counted up from the plot
        /// bottom. It is static, so every panel shares it.
        /// </summary>
        private static float VolumeUnderlayHeightRatio = .33f;
        /// <summary>
        /// Bar width as a fraction of the category interval, after DrawBar has rounded the interval
        /// to an odd pixel count.
        /// </summary>
        private float mBarWidthPct = .5f;
        /// <summary>
        /// Opacity of the volume bars and their outlines: 255 * .32 gives an alpha of 81 after
        /// truncation.
        /// </summary>
        private float mVolumePlotAlphaPct = .32f;

        /// <summary>
        /// Rectangles for one layout pass, built in UpdateLayout and swapped into mLayout as a
        /// whole. Every bound starts as Rectangle.Empty, so a panel that has not been laid out
        /// draws into zero-sized areas.
        /// </summary>
        private class PanelLayout
        {
            public Range<int> PriceAxisPlotRange
            {
                get { return Range.Of(PlotAreaBounds.Top, PlotAreaBounds.Bottom); }
            }
            /// <summary>
            /// The volume axis covers only the lowest part of the plot. For example, Top 50 and
            /// Bottom 350 give h = 99 and the range 251..350, so the bars sit under the price
            /// lines.
            /// </summary>
            public Range<int> VolumeAxisPlotRange
            {
                get
                {
                    var h = (int)(PlotAreaBounds.Height * VolumeUnderlayHeightRatio);
                    return Range.Of(PlotAreaBounds.Bottom - h, PlotAreaBounds.Bottom);
                }
            }
            public Rectangle PanelBounds { get; set; } = Rectangle.Empty;
            public Rectangle TitleBounds { get; set; } = Rectangle.Empty;
            public Rectangle PlotAreaBounds { get; set; } = Rectangle.Empty;
            public Rectangle LeftPriceAxisBounds { get; set; } = Rectangle.Empty;
            public Rectangle RightPriceAxisBounds { get; set; } = Rectangle.Empty;
            public Rectangle CategoryAxisBounds { get; set; } = Rectangle.Empty;
        }

        /// <summary>
        /// Gives both axes a default scale and a market conversion with an empty plot range. This
        /// lets axis widths and labels be computed before the first data update replaces the scale.
        /// </summary>
        public PricePanel(ForwardCurvePriceChart chart)
        {
            mChart = chart;

            mPriceAxis = new PriceAxis();
            var priceRange = Range.Of(new Price(1000.0m), new Price(3000.0m));
            Price.IMarketConversion market = new Price.Market("", "", new Price(100.0m), 1, 1.0);
            mPriceAxis.SetScalePriceRange(priceRange, market, Range<int>.Empty, mChart.Settings.ScaleMargin);

            mVolumeAxis = new ValueAxis();
            // Uses |= so the tight-scale behavior is added to the axis's existing options and does
            // not replace them.
            mVolumeAxis.Options.BehaviorOptions |= ValueScaleOptions.ScaleBehavior.ScaleTight;
            mVolumeAxis.SetScaleValueRange(Range.Of(0.0m, 1000.0m), market, Range<int>.Empty);
        }

        public string Title { get; set; }

        /// <summary>
        /// Only a left-side or two-sided axis reserves width; otherwise 0 is returned and the chart
        /// gives no space on that side. GetRightAxisWidth mirrors this, and both ask the same price
        /// axis for its width.
        /// </summary>
        public int GetLeftAxisWidth(PaintArgs p)
        {
            if (mChart.Settings.AxisPosition == ValueAxisPosition.Left || mChart.Settings.AxisPosition == ValueAxisPosition.Both)
                return mPriceAxis.GetOptimalWidth(p);

            return 0;
        }

        public int GetRightAxisWidth(PaintArgs p)
        {
            if (mChart.Settings.AxisPosition == ValueAxisPosition.Right || mChart.Settings.AxisPosition == ValueAxisPosition.Both)
                return mPriceAxis.GetOptimalWidth(p);

            return 0;
        }

        /// <summary>
        /// The axis's data price range converted to cash values through the axis's market. The
        /// result is empty when there is no data range or no market is set.
        /// </summary>
        public Range<decimal> DataValueRange
        {
            get
            {
                var result = Range<decimal>.Empty;
                var r = mPriceAxis.DataPriceRange;

                if (!r.IsEmpty && mPriceAxis.Market != null)
                {
                    result = Range.Of(r.Start.ToCash(mPriceAxis.Market), r.End.ToCash(mPriceAxis.Market));
                }

                return result;
            }
        }

        /// <summary>
        /// Draws in a fixed order because each step paints over the ones before it. The background
        /// fill must come before the highlight columns and gridlines, the series come after the
        /// volume bars, and the plot border comes last so it stays on top.
        /// </summary>
        public void Paint(PaintArgs p)
        {
            if (!string.IsNullOrEmpty(Title))
            {
                var sf = new StringFormat(StringFormat.GenericTypographic);
                sf.Alignment = StringAlignment.Center;
                sf.LineAlignment = StringAlignment.Near;
                sf.FormatFlags |= StringFormatFlags.NoWrap;

                p.GC.Add(sf);
                var titleBrush = p.GC.CreateBrush(Theme.Instance.Styles.FlatStyleDisplay.FontColor);
                p.Graphics.DrawString(Title, p.TitleFont, titleBrush, mLayout.TitleBounds, sf);
            }

            // If several markets are highlighted, the last one wins here; -1 means none. Only this
            // single index goes to the category axis, while the loop further down shades a column
            // for every highlighted market.
            int plotHighlightedIndex = -1;
            if (mChart.Link != null)
            {
                for (int i = 0; i < p.Data.Count; i++)
                {
                    MarketSnapshot ss = p.Data[i];
                    if (mChart.Link.IsMarketHighlighted(ss.Market))
                    {
                        plotHighlightedIndex = i;
                    }
                }
            }

            if (mChart.Settings.AxisPosition == ValueAxisPosition.Left || mChart.Settings.AxisPosition == ValueAxisPosition.Both)
                mPriceAxis.Paint(p, mLayout.LeftPriceAxisBounds, ValueAxisPosition.Left);

            if (mChart.Settings.AxisPosition == ValueAxisPosition.Right || mChart.Settings.AxisPosition == ValueAxisPosition.Both)
                mPriceAxis.Paint(p, mLayout.RightPriceAxisBounds, ValueAxisPosition.Right);

            // Sets the category axis to span the category bounds horizontally so that
            // GetIndexPosition maps market indices into the plot width.
            p.CategoryAxis.PlotRange = Range.Of(mLayout.CategoryAxisBounds.Left, mLayout.CategoryAxisBounds.Right);
            p.CategoryAxis.Paint(p, mLayout.CategoryAxisBounds, plotHighlightedIndex);

            p.Graphics.FillRectangle(p.GC.CreateBrush(mChart.Settings.PlotBackgroundColor), mLayout.PlotAreaBounds);

            // Each highlighted market gets a translucent column one interval wide, centred on its
            // index. With an interval of 40 and a position of 220, the column spans x = 200..240
            // over the full plot height.
            if (mChart.Link != null)
            {
                for (int i = 0; i < p.Data.Count; i++)
                {
                    MarketSnapshot ss = p.Data[i];
                    if (mChart.Link.IsMarketHighlighted(ss.Market))
                    {
                        var width = p.CategoryAxis.IntervalSize;
                        var leftIndex = p.CategoryAxis.GetIndexPosition(i) - width / 2.0f;

                        RectangleF highlightedRect = new RectangleF(leftIndex, mLayout.PlotAreaBounds.Y, width, mLayout.PlotAreaBounds.Height);
                        var highlightBrush = p.GC.CreateBrush(100, GetHighlightedColor(mChart.Settings.PlotBackgroundColor));
                        p.Graphics.FillRectangle(highlightBrush, highlightedRect);
                    }
                }
            }

            Pen gridlinePen = new Pen(mChart.Settings.GridlineColor);
            gridlinePen.DashStyle = DashStyle.Dash;
            p.GC.Add(gridlinePen);

            // Vertical gridlines follow the category axis positions and horizontal ones follow the
            // price axis positions, and both share one dashed pen.
            float[] xPositions = p.CategoryAxis.GetGridLinePositions();
            for (int i = 0; i < xPositions.Length; i++)
            {
                p.Graphics.DrawLine(gridlinePen, xPositions[i], mLayout.PlotAreaBounds.Top, xPositions[i], mLayout.PlotAreaBounds.Bottom);
            }

            float[] yPositions = mPriceAxis.GetGridLinePositions();
            for (int i = 0; i < yPositions.Length; i++)
            {
                p.Graphics.DrawLine(gridlinePen, mLayout.PlotAreaBounds.Left, yPositions[i], mLayout.PlotAreaBounds.Right, yPositions[i]);
            }

            // With no snapshots, the volume bars and series are skipped, but the empty plot and
            // its border are still drawn.
            if (p.Data.Count > 0)
            {
                if (mChart.Settings.ShowVolume == VolumeDisplay.Underlay)
                {
                    // A missing TotalTraded counts as 0, so only markets with positive volume get
                    // a bar.
                    int alpha = (int)(255.0f * mVolumePlotAlphaPct);
                    Color fill = GetHighlightedColor(Theme.Instance.Styles.TradeVolumeDisplay.PlotColor);
                    Pen line = p.GC.CreatePen(alpha, mChart.Settings.GridlineColor);

                    var leftBrush = p.GC.CreateBrush(alpha, fill);
                    var pp = new List<PointF>();
                    for (int i = 0; i < p.Data.Count; i++)
                    {
                        MarketSnapshot ss = p.Data[i];
                        decimal volume = ss.TotalTraded.HasValue ? (decimal)ss.TotalTraded.Value : 0m;

                        if (volume > 0)
                        {
                            DrawBar(i, volume, leftBrush, line, p);
                        }
                    }
                }

                // Saves the graphics state so that high-quality smoothing applies only to the
                // series lines. The finally block restores the state even if drawing throws. An
                // exception is logged, the remaining series are skipped, and the border is still
                // drawn.
                var gs = p.Graphics.Save();
                p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                try
                {
                    // A snapshot without a price breaks the line: the points gathered so far are
                    // drawn and the list is cleared. The call after the loop draws the trailing
                    // segment. For example, bids at indices 0, 1, 3 and 4 with none at 2 give two
                    // separate lines, 0–1 and 3–4. The offer, settlement and last-trade blocks
                    // below follow the same pattern.
                    if (mChart.Settings.PlotBestBids)
                    {
                        Pen linePen = p.GC.CreatePen(Theme.Instance.Styles.BidDisplay.PlotColor, 2);
                        Pen dotPen = p.GC.CreatePen(Theme.Instance.Styles.BidDisplay.PlotColor, 1);
                        Color dotFill = GetHighlightedColor(Theme.Instance.Styles.BidDisplay.PlotColor);
                        var dotBrush = p.GC.CreateBrush(dotFill);
                        var pointList = new List<PointF>();
                        for (int i = 0; i < p.Data.Count; i++)
                        {
                            MarketSnapshot ss = p.Data[i];
                            float x = mChart.CategoryAxis.GetIndexPosition(i);
                            if (ss.BestBidPrice.HasValue)
                            {
                                float y = mPriceAxis.GetPricePosition(ss.BestBidPrice.Value);
                                pointList.Add(new PointF(x, y));
                            }
                            else
                            {
                                PlotLine(pointList, linePen, dotPen, dotBrush, p);
                                pointList.Clear();
                            }
                        }
                        PlotLine(pointList, linePen, dotPen, dotBrush, p);
                    }

                    if (mChart.Settings.PlotBestOffers)
                    {
                        Pen linePen = p.GC.CreatePen(Theme.Instance.Styles.OfferDisplay.PlotColor, 2);
                        Pen dotPen = p.GC.CreatePen(Theme.Instance.Styles.OfferDisplay.PlotColor, 1);
                        Color dotFill = GetHighlightedColor(Theme.Instance.Styles.OfferDisplay.PlotColor);
                        var dotBrush = p.GC.CreateBrush(dotFill);
                        var pointList = new List<PointF>();
                        for (int i = 0; i < p.Data.Count; i++)
                        {
                            MarketSnapshot ss = p.Data[i];
                            float x = mChart.CategoryAxis.GetIndexPosition(i);
                            if (ss.BestOfferPrice.HasValue)
                            {
                                float y = mPriceAxis.GetPricePosition(ss.BestOfferPrice.Value);
                                pointList.Add(new PointF(x, y));
                            }
                            else
                            {
                                PlotLine(pointList, linePen, dotPen, dotBrush, p);
                                pointList.Clear();
                            }
                        }
                        PlotLine(pointList, linePen, dotPen, dotBrush, p);
                    }

                    if (mChart.Settings.PlotSettlments)
                    {
                        Pen linePen = p.GC.CreatePen(Theme.Instance.Styles.SettlementDisplay.PlotColor, 2);
                        Pen dotPen = p.GC.CreatePen(Theme.Instance.Styles.SettlementDisplay.PlotColor, 1);
                        Color dotFill = GetHighlightedColor(Theme.Instance.Styles.SettlementDisplay.PlotColor);
                        var dotBrush = p.GC.CreateBrush(dotFill);
                        var pointList = new List<PointF>();
                        for (int i = 0; i < p.Data.Count; i++)
                        {
                            MarketSnapshot ss = p.Data[i];
                            float x = mChart.CategoryAxis.GetIndexPosition(i);
                            if (ss.SettlementPrice.HasValue)
                            {
                                float y = mPriceAxis.GetPricePosition(ss.SettlementPrice.Value);
                                pointList.Add(new PointF(x, y));
                            }
                            else
                            {
                                PlotLine(pointList, linePen, dotPen, dotBrush, p);
                                pointList.Clear();
                            }
                        }
                        PlotLine(pointList, linePen, dotPen, dotBrush, p);
                    }

                    // Last trade is drawn last and with a 3-pixel pen, so it lies over the other
                    // series.
                    if (mChart.Settings.PlotLastTrade)
                    {
                        Pen linePen = p.GC.CreatePen(Theme.Instance.Styles.TradeDisplay.PlotColor, 3);
                        Pen dotPen = p.GC.CreatePen(Theme.Instance.Styles.TradeDisplay.PlotColor, 1);
                        Color dotFill = GetHighlightedColor(Theme.Instance.Styles.TradeDisplay.PlotColor);
                        var dotBrush = p.GC.CreateBrush(dotFill);
                        var pointList = new List<PointF>();
                        for (int i = 0; i < p.Data.Count; i++)
                        {
                            MarketSnapshot ss = p.Data[i];
                            float x = mChart.CategoryAxis.GetIndexPosition(i);
                            if (ss.LastTradePrice.HasValue)
                            {
                                float y = mPriceAxis.GetPricePosition(ss.LastTradePrice.Value);
                                pointList.Add(new PointF(x, y));
                            }
                            else
                            {
                                PlotLine(pointList, linePen, dotPen, dotBrush, p);
                                pointList.Clear();
                            }
                        }
                        PlotLine(pointList, linePen, dotPen, dotBrush, p);
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PricePanel.Paint(), Error: {0}", ex);
                }
                finally
                {
                    p.Graphics.Restore(gs);
                }
            }

            p.Graphics.DrawRectangle(p.GC.CreatePen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor), mLayout.PlotAreaBounds);
        }

        /// <summary>
        /// Moves brightness 0.25 toward the middle, giving a visibly different shade of the same
        /// color. For example, 0.8 becomes 0.55, 0.3 becomes 0.55, and exactly 0.5 becomes 0.75. It
        /// is used for dot fills, volume fills and highlight columns.
        /// </summary>
        private Color GetHighlightedColor(Color c)
        {
            var b = c.GetBrightness();
            if (b > 0.5f)
            {
                return c.SetBrightness(b - .25f);
            }

            return c.SetBrightness(b + .25f);
        }

        /// <summary>
        /// Draws a polyline only when there are at least two points, because a single point has no
        /// segment to connect. Every point then gets an 8-pixel circle centred on it, filled first
        /// and then outlined. An empty list draws nothing.
        /// </summary>
        private void PlotLine(List<PointF> points, Pen linePen, Pen dotPen, Brush dotBrush, PaintArgs p)
        {
            float radius = 8f;
            float r2 = radius / 2f;
            if (points.Count > 1)
            {
                p.Graphics.DrawLines(linePen, points.ToArray());
            }

            foreach (PointF point in points)
            {
                p.Graphics.FillEllipse(dotBrush, point.X - r2, point.Y - r2, radius, radius);
                p.Graphics.DrawEllipse(dotPen, point.X - r2, point.Y - r2, radius, radius);
            }
        }

        /// <summary>
        /// Widens the price range only with prices from series that are enabled, so hidden series
        /// do not stretch the scale. Volume is always gathered, whatever the volume display
        /// setting. The first snapshot's market drives the conversion for both axes. Empty data
        /// leaves both axes unchanged.
        /// </summary>
        public void UpdateOnDepthUpdate(List<MarketSnapshot> data)
        {
            Range<Price> priceRange = Range<Price>.Empty;
            Range<decimal> volumeRange = Range<decimal>.Empty;
            for (int i = 0; i < data.Count; i++)
            {
                var ss = data[i];

                if (mChart.Settings.PlotLastTrade && ss.LastTradePrice.HasValue)
                {
                    priceRange = priceRange.Expanded(ss.LastTradePrice.Value);
                }

                if (mChart.Settings.PlotSettlments && ss.SettlementPrice.HasValue)
                {
                    priceRange = priceRange.Expanded(ss.SettlementPrice.Value);
                }

                if (mChart.Settings.PlotBestBids && ss.BestBidPrice.HasValue)
                {
                    priceRange = priceRange.Expanded(ss.BestBidPrice.Value);
                }

                if (mChart.Settings.PlotBestOffers && ss.BestOfferPrice.HasValue)
                {
                    priceRange = priceRange.Expanded(ss.BestOfferPrice.Value);
                }

                if (ss.TotalTraded.HasValue)
                {
                    volumeRange = volumeRange.Expanded((decimal)ss.TotalTraded.Value);
                }
            }

            if (data.Count > 0)
            {
                // Uses the plot ranges from the current mLayout, so the scale maps onto the last
                // computed layout.
                mPriceAxis.SetScalePriceRange(priceRange, data[0].Market, mLayout.PriceAxisPlotRange, mChart.Settings.ScaleMargin);
                mVolumeAxis.SetScaleValueRange(volumeRange, data[0].Market, mLayout.VolumeAxisPlotRange);
            }
        }

        /// <summary>
        /// Stacks the title, plot area and category axis vertically within the panel. For example,
        /// a panel height of 400, a 16-pixel title font (giving 20) and a 30-pixel category axis
        /// leave a plot height of 350. Horizontally, the plot width is the chart width minus both
        /// axis widths. A chart 800 wide with axes of 60 each gives a plot 680 wide starting at X +
        /// 60, with the right axis at X + 740.
        /// </summary>
        public void UpdateLayout(ForwardCurvePriceChart.ChartLayout chartLayout, int panelIndex, PaintArgs p)
        {
            var panelBounds = chartLayout.PanelBounds[panelIndex];
            int titleHeight = 0;
            if (!string.IsNullOrEmpty(Title))
            {
                // Adds 4 pixels of padding below the title text.
                titleHeight = p.TitleFont.Height + 4;
            }

            int categoryHeight = mChart.CategoryAxis.GetOptimalHeight(p);
            int plotAreaHeight = panelBounds.Height - categoryHeight - titleHeight;
            int w = chartLayout.Bounds.Width;
            int plotWidth = w - chartLayout.LeftAxisWidth - chartLayout.RightAxisWidth;

            var layout = new PanelLayout();
            layout.PanelBounds = panelBounds;
            
            // Without a title, TitleBounds stays empty, so its Height of 0 moves nothing below it.
            if (titleHeight > 0)
                layout.TitleBounds = new Rectangle(chartLayout.Bounds.X + chartLayout.LeftAxisWidth, panelBounds.Y, plotWidth, titleHeight);

            // The left axis starts at the panel's X, while the title, plot and right axis are
            // placed from the chart bounds' X.
            if (chartLayout.LeftAxisWidth > 0)
                layout.LeftPriceAxisBounds = new Rectangle(layout.PanelBounds.X, layout.PanelBounds.Y + layout.TitleBounds.Height, chartLayout.LeftAxisWidth, plotAreaHeight);

            if (chartLayout.RightAxisWidth > 0)
                layout.RightPriceAxisBounds = new Rectangle(chartLayout.Bounds.X + chartLayout.LeftAxisWidth + plotWidth, layout.PanelBounds.Y + layout.TitleBounds.Height, chartLayout.RightAxisWidth, plotAreaHeight);

            layout.PlotAreaBounds = new Rectangle(chartLayout.Bounds.X + chartLayout.LeftAxisWidth, layout.PanelBounds.Y + layout.TitleBounds.Height, plotWidth, plotAreaHeight);

            // The category axis sits directly under the plot and matches its width.
            layout.CategoryAxisBounds = new Rectangle(layout.PlotAreaBounds.X, layout.PlotAreaBounds.Bottom, layout.PlotAreaBounds.Width, categoryHeight);

            // The new layout is swapped in first, then both axes are given its plot ranges, so
            // their pixel mapping matches the rectangles Paint will use.
            mLayout = layout;
            mPriceAxis.SetPlotRange(layout.PriceAxisPlotRange, mChart.Settings.ScaleMargin);
            mVolumeAxis.SetPlotRange(layout.VolumeAxisPlotRange);
        }

        public PriceAxis PriceAxis
        {
            get
            {
                return mPriceAxis;
            }
        }

        /// <summary>
        /// Always reports the price panel region. A price is filled in whenever Y lies within the
        /// price axis plot range, whatever X is, so points over an axis also get a price.
        /// InPlotArea is set only inside the plot rectangle.
        /// </summary>
        public HitInfo GetHitInfo(Point location)
        {
            var hitInfo = new HitInfo(location);
            hitInfo.Hit = HitInfo.HitRegion.PricePanel;

            if (mPriceAxis.PlotRange.Contains(location.Y))
            {
                hitInfo.Price = mPriceAxis.GetPositionPrice(location.Y, true);
            }

            if (mLayout.PlotAreaBounds.Contains(location))
            {
                hitInfo.InPlotArea = true;
            }

            return hitInfo;
        }

        /// <summary>
        /// Draws one volume bar with smoothing off, so the edges land on whole pixels; the previous
        /// graphics state is restored afterwards. The interval is rounded up and made odd, then
        /// scaled by mBarWidthPct. For example, an interval of 40 becomes 41, giving a sweep of
        /// 20.5 and a delta of 9.75. At idxPos 220, the bar spans 210..230.
        /// </summary>
        private void DrawBar(int index, decimal val, Brush barBrush, Pen outlinePen, PaintArgs p)
        {
            var gs = p.Graphics.Save();
            try
            {
                p.Graphics.SmoothingMode = SmoothingMode.None;
                float sweep = (int)Math.Ceiling(mChart.CategoryAxis.IntervalSize);
                sweep += sweep % 2.0f == 0 ? 1.0f : 0.0f;
                sweep *= mBarWidthPct;
                float delta = (sweep - 1.0f) / 2.0f;
                float idxPos = (int)Math.Round(mChart.CategoryAxis.GetIndexPosition(index), 0);
                // For a non-negative value, the bar runs from the value's position down to zero;
                // for a negative value, it runs from zero down to the value.
                int valTopPos = (int)Math.Round(mVolumeAxis.GetValuePosition(val >= 0 ? val : 0.0m), 0);
                int valBottomPos = (int)Math.Round(mVolumeAxis.GetValuePosition(val >= 0 ? 0.0m : val), 0);

                // Bars narrower than 2 pixels collapse to a single vertical line. Only bars at
                // least 3 pixels wide get side and cap outlines.
                if (sweep >= 2)
                {
                    int leftPos = (int)Math.Round(idxPos - delta, 0);
                    int rightPos = (int)Math.Round(idxPos + delta, 0);
                    int topPos = valTopPos;
                    int botPos = valBottomPos;
                    Rectangle fillRect = new Rectangle(leftPos, topPos, rightPos - leftPos, botPos - topPos);
                    p.Graphics.FillRectangle(barBrush, fillRect);

                    if (sweep >= 3)
                    {
                        p.Graphics.DrawLine(outlinePen, leftPos, topPos, leftPos, botPos);
                        p.Graphics.DrawLine(outlinePen, rightPos, topPos, rightPos, botPos);
                        // The cap is drawn at the value end of the bar: the top for positive
                        // values and the bottom for negative ones.
                        p.Graphics.DrawLine(outlinePen, leftPos, val >= 0 ? topPos : botPos, rightPos, val >= 0 ? topPos : botPos);
                    }
                }
                else
                {
                    p.Graphics.DrawLine(outlinePen, idxPos, valTopPos, idxPos, valBottomPos);
                }
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }
    }
}
