/*
 * Maps prices to vertical pixel positions and paints price labels and ticks. SetScalePriceRange
 * stores the data range, market and plot range, then widens the range by a margin and rounds it to
 * multiples of 10 increments. IntervalSize, GetPricePosition and GetPositionPrice derive the pixel
 * mapping from that scale, measuring upward from PlotRange.End. Paint picks a label step that
 * fits, draws labels and ticks, and records the inner gridline positions that GetGridLinePositions
 * returns, so those reflect only the last Paint.
 */
namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;

    using DALLEDEX;
    using DALLEDEX.T4Grid.Types;
    using DALLEDEX.APIPlus;

    internal class PriceAxis
    {
        /// <summary>
        /// Reapplies the stored data range and market to a new plot range. Before any data, the
        /// stored range is empty, so SetScalePriceRange substitutes its default.
        /// </summary>
        public void SetPlotRange(Range<int> plotRange, int autoScaleMargin)
        {
            this.SetScalePriceRange(this.DataPriceRange, this.Market, plotRange, autoScaleMargin);
        }

        public void SetScalePriceRange(Range<Price> priceRange, Price.IMarketConversion market, Range<int> plotRange, int autoScaleMargin)
        {
            // An empty range or a null market falls back to a 1000 to 5000 price range; the market
            // is still stored as given.
            if (priceRange.IsEmpty || market == null)
            {
                priceRange = Range.Of(new Price(1000m), new Price(5000m));
            }

            this.DataPriceRange = priceRange;

            this.Market = market;
            this.PlotRange = plotRange;

            // calculate the scale priceRange considering the priceRange auto-scale margin.

            decimal minIncrements = priceRange.Start.ToIncrements(market);
            decimal maxIncrements = priceRange.End.ToIncrements(market);

            // Example: if Range.Diff gives a plot span of 400 with a 20% margin, the margin is 80
            // pixels and 240 are left for prices. Prices from 100 to 150 increments are then 50
            // increments at 4.8 pixels each.
            float scaleMarginDistance = Range.Diff(plotRange) * (autoScaleMargin / 100f);
            float priceDistance = (float)Math.Floor(Range.Diff(plotRange) - (2 * scaleMarginDistance));

            int priceRangeIncrements = (int)(maxIncrements - minIncrements);
            float pixelsPerPriceIncrement = priceDistance / priceRangeIncrements;

            // The margin on each side is ceil(80 / 4.8) = 17 increments, 34 in all. target rounds
            // 50 + 34 = 84 up to a multiple of 4, here 84 itself.
            int scaleMarginPriceIncrements = 2 * (int)Math.Ceiling(scaleMarginDistance / pixelsPerPriceIncrement);
            int target = (int)Math.Ceiling((priceRangeIncrements + scaleMarginPriceIncrements) / 4f) * 4;

            // The extra increments are split evenly, rounding up, on each side: (84 - 50) / 2 = 17
            // moves the range to 83 through 167.
            maxIncrements += (int)Math.Ceiling((target - priceRangeIncrements) / 2f);
            minIncrements -= (int)Math.Ceiling((target - priceRangeIncrements) / 2f);

            // round to a 10 interval for cleaner label display

            if (maxIncrements % 10 != 0)
            {
                // 167 has a remainder of 7, so it rises to 170.
                maxIncrements += 10 - (maxIncrements % 10);
            }

            if (minIncrements % 10 != 0)
            {
                // 83 loses its remainder of 3 and becomes 80, giving a scale of 80 to 170
                // increments.
                minIncrements -= (minIncrements % 10);
            }

            this.ScalePriceRange = Range.Of(Price.FromIncrements(market, minIncrements), Price.FromIncrements(market, maxIncrements));
        }

        public Price.IMarketConversion Market { get; set; } = null;
        public Range<int> PlotRange { get; set; } = Range<int>.Empty;
        public Range<Price> DataPriceRange { get; private set; } = Range<Price>.Empty;
        public Range<Price> ScalePriceRange { get; private set; } = Range<Price>.Empty;

        /// <summary>
        /// Pixels per price increment. A zero-width scale or any result below 0.01 gives 0.01, so
        /// GetPositionPrice never divides by zero.
        /// </summary>
        public float IntervalSize
        {
            get
            {
                var priceRange = this.ScalePriceRange.End - this.ScalePriceRange.Start;
                var priceIncrements = priceRange.ToIncrements(this.Market);

                var plotRange = this.PlotRange.End - this.PlotRange.Start;

                if (priceIncrements == 0) return 0.01f;

                var intervalSize = (plotRange / (float)priceIncrements);
                return Math.Max(0.01f, intervalSize);
            }
        }

        public float GetPricePosition(Price price)
        {
            // The scale start sits at PlotRange.End. Start - price is negative for higher prices,
            // so each increment above the start moves the position up by one IntervalSize.
            var priceRange = this.ScalePriceRange.Start - price;
            return this.PlotRange.End + (((float)priceRange.ToIncrements(this.Market)) * this.IntervalSize);
        }

        public Price? GetPositionPrice(int pos, bool roundToNearest)
        {
            // Positions outside the plot range are traced and return null instead of an
            // extrapolated price.
            if (!this.PlotRange.Contains(pos))
            {
                Tracing.ErrorTrace("PriceAxis.GetPositionPrice(), Invalid position '{0}' is outside the plot range: {1}", pos, this.PlotRange);
                return null;
            }

            // Measures from the plot end, the bottom of the range, as GetPricePosition does, and
            // adds the scale start.
            var ticks = ((this.PlotRange.End - pos) / (decimal)this.IntervalSize) + this.ScalePriceRange.Start.ToIncrements(this.Market);
            var price = Price.FromIncrements(this.Market, ticks);

            if (roundToNearest)
            {
                return price.RoundToNearest(this.Market);
            }
            else
            {
                return price;
            }
        }

        /// <summary>
        /// Measures only the labels at the two scale ends, then adds the 4-pixel tick and 2-pixel
        /// margin.
        /// </summary>
        public int GetOptimalWidth(PaintArgs p)
        {
            var sp = Price.ToDisplay(this.Market, this.ScalePriceRange.Start);
            var ep = Price.ToDisplay(this.Market, this.ScalePriceRange.End);

            var format = new StringFormat(StringFormat.GenericTypographic);
            format.Trimming = StringTrimming.None;
            format.Alignment = StringAlignment.Near;
            format.LineAlignment = StringAlignment.Near;
            format.FormatFlags |= StringFormatFlags.NoWrap;
            p.GC.Add(format);

            var ts = p.Graphics.MeasureString(sp, p.AxisFont, int.MaxValue, format);
            var te = p.Graphics.MeasureString(ep, p.AxisFont, int.MaxValue, format);

            var textWidth = (int)Math.Ceiling(Math.Max(ts.Width, te.Width));
            return (int)(textWidth + this.mTickWidth + this.mLabelMargin);
        }

        public void Paint(PaintArgs p, Rectangle bounds, ForwardCurvesSettings.ValueAxisPosition position)
        {
            // Nothing is painted without a market or with an empty or inverted plot range, and the
            // gridline positions from the previous Paint are kept in that case.
            if (this.Market == null) return;
            if (this.PlotRange.End - this.PlotRange.Start <= 0) return;

            float intervalSize = this.IntervalSize;

            var valueFormat = new StringFormat(StringFormat.GenericTypographic);
            valueFormat.Trimming = StringTrimming.None;
            valueFormat.Alignment = position == ForwardCurvesSettings.ValueAxisPosition.Left ? StringAlignment.Far : StringAlignment.Near;
            valueFormat.LineAlignment = StringAlignment.Near;
            valueFormat.FormatFlags |= StringFormatFlags.NoWrap;
            p.GC.Add(valueFormat);

            var labelPen = p.GC.CreatePen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor);
            var labelBrush = p.GC.CreateBrush(Theme.Instance.Styles.FlatStyleDisplay.FontColor);

            // y axis
            var priceSpan = this.ScalePriceRange.End - this.ScalePriceRange.Start;
            var priceIncrements = priceSpan.ToIncrements(this.Market);
            var plotSpan = this.PlotRange.End - this.PlotRange.Start;
            var labelHeight = p.AxisFont.Height + 4;

            // value increment interval.
            decimal valueLabelIncrementInterval = 1m;
            // The step grows until the label count times the label height fits the plot span. Each
            // new step is moved up to a divisor of the increment count, so the labels reach the
            // scale end exactly. Example: with 90 increments, 17-pixel labels and 400 pixels,
            // steps 2 and 3 still need 765 and 510 pixels, 4 does not divide 90, and 5 needs 306,
            // so labels fall every 5 increments.
            while (valueLabelIncrementInterval < priceIncrements && (priceIncrements / valueLabelIncrementInterval) * labelHeight > plotSpan)
            {
                valueLabelIncrementInterval++;

                while ((priceIncrements % valueLabelIncrementInterval) != 0)
                {
                    valueLabelIncrementInterval++;
                }
            }

            // paint labels
            var priceAtY = this.ScalePriceRange.Start;
            // Labels start with the scale start at the plot end and step upward by the label
            // interval in both price and pixels.
            float pos = this.PlotRange.End;

            this.mGridLinePositions.Clear();

            while (priceAtY <= this.ScalePriceRange.End)
            {
                var priceString = Price.ToDisplay(this.Market, priceAtY);
                var topRowTextSize = p.Graphics.MeasureString(priceString, p.AxisFont, int.MaxValue, valueFormat);

                var r = new RectangleF()
                {
                    X = position == ForwardCurvesSettings.ValueAxisPosition.Left ? bounds.X : bounds.X + this.mLabelMargin + this.mTickWidth,
                    Y = pos - (topRowTextSize.Height / 2),
                    Width = bounds.Width - this.mLabelMargin - this.mTickWidth,
                    Height = topRowTextSize.Height
                };

                p.Graphics.DrawString(priceString, p.AxisFont, labelBrush, r, valueFormat);

                if (position == ForwardCurvesSettings.ValueAxisPosition.Left)
                {
                    p.Graphics.DrawLine(labelPen, bounds.Right - this.mTickWidth, pos, (float)bounds.Right, pos);
                }

                else
                {
                    p.Graphics.DrawLine(labelPen, (float)bounds.Left, pos, bounds.Left + this.mTickWidth, pos);
                }

                // Only labels strictly between the plot edges become gridlines, comparing exact
                // float positions.
                if (pos != this.PlotRange.Start && pos != this.PlotRange.End)
                {
                    this.mGridLinePositions.Add(pos);
                }

                priceAtY = priceAtY.AddIncrements(this.Market, valueLabelIncrementInterval);
                pos -= (float)valueLabelIncrementInterval * intervalSize;
            }
        }

        /// <summary>
        /// Returns a copy of the positions recorded by the last Paint.
        /// </summary>
        public float[] GetGridLinePositions()
        {
            return this.mGridLinePositions.ToArray();
        }

        float mAutoScaleMargin = 20;
        /// <summary>
        /// Tick length in pixels; GetOptimalWidth adds it to the label width, and Paint uses it to
        /// offset the label rectangles.
        /// </summary>
        float mTickWidth = 4;
        float mLabelMargin = 2;
        List<float> mGridLinePositions = new List<float>();
    }
}
