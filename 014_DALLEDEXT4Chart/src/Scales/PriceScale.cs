/*
 * ValuePosition and PositionValue both map between pixels and prices through two ranges:
 * mPlotRange, the pixel span, and mScaleRange, the prices shown. In optimized mode, SetScaleRange
 * writes mScaleRange directly, and IntervalSize is derived from it. In manual mode,
 * ApplyManualRange rebuilds mScaleRange from mCentre and mIntervalSize whenever the plot, centre
 * or zoom changes. Leaving optimized mode first freezes the fitted range, so the view does not
 * jump. Manual zoom is relative to mCommittedIntervalSize, which changes only through
 * SetScaleInterval, a freeze, or CommitZoomLevel at the end of a drag.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Scales
{
    /// <summary>
    /// The main chart's price scale: a linear scale in whole price ticks of the market. With
    /// OptimizeScale on it follows the value range of the data (SetScaleRange); otherwise it
    /// keeps its own centre and zoom, changed by scrolling and dragging (ScrollBy, ZoomBy, the
    /// Scroller) or set with SetScaleInterval / CenterOn. IntervalMultiplier is the number of
    /// ticks of one scale step (the brick or box size of Renko and Point and Figure charts).
    /// Labels are formatted in the market's display format.
    /// </summary>
    internal class PriceScale : IPriceScale
    {
        /// <summary>
        /// Limits for pixels per scale step in manual mode; every zoom path passes through Clamp.
        /// </summary>
        private const float MinIntervalSize = 0.05f;
        private const float MaxIntervalSize = 200f;

        /// <summary>
        /// Used only to reach the chart, for its graphics, font and foreground colour.
        /// </summary>
        private readonly ChartPanel mPanel;
        /// <summary>
        /// May be null; Increment and FormatScaleValue then fall back to 0.01 and two decimals.
        /// </summary>
        private readonly IMarket mMarket;

        /// <summary>
        /// The pixel span may be given in either order; the larger end is taken as the bottom.
        /// </summary>
        private Range<float> mPlotRange = Range<float>.Empty;
        private Range<double> mScaleRange = Range<double>.Empty;

        private bool mOptimizeScale = true;
        private int mIntervalMultiplier = 1;

        // pixels per scale step, and the price at the middle of the plot, while not optimized
        private float mIntervalSize = 8f;
        /// <summary>
        /// The base for ZoomBy, so repeated calls during a gesture do not compound: from 8,
        /// ZoomBy(0.1) twice gives 8.8 both times.
        /// </summary>
        private float mCommittedIntervalSize = 8f;
        /// <summary>
        /// NaN means no centre yet. In that state ScrollBy does nothing and ApplyManualRange leaves
        /// the range as it is.
        /// </summary>
        private double mCentre = double.NaN;

        public PriceScale(ChartPanel panel, IMarket market)
        {
            mPanel = panel;
            mMarket = market;
        }

        #region Scale geometry

        private double Increment
        {
            get
            {
                // A missing market, or an increment of zero or less, gives 0.01 so that divisions
                // by the step stay finite.
                double inc = mMarket != null ? Convert.ToDouble(mMarket.MinPriceIncrement) : 0;
                return inc > 0 ? inc : 0.01;
            }
        }

        /// <summary>
        /// Price of one scale step.
        /// </summary>
        private double StepValue
        {
            // With an increment of 0.25 and a multiplier of 4, one step is 1.0 in price.
            get { return Increment * Math.Max(1, mIntervalMultiplier); }
        }

        private float PlotHeight
        {
            get { return mPlotRange.IsEmpty ? 0 : Math.Abs(mPlotRange.End - mPlotRange.Start); }
        }

        public int IntervalMultiplier
        {
            get { return mIntervalMultiplier; }
            // Values below 1 are stored as 1.
            set { mIntervalMultiplier = Math.Max(1, value); }
        }

        /// <summary>
        /// Pixels of one scale step.
        /// </summary>
        public float IntervalSize
        {
            get
            {
                // Fitted size: range 100 to 110, step 0.25, 40 steps over a 400 px plot gives 10
                // px per step. Otherwise the manual size is returned.
                if (mOptimizeScale && !mScaleRange.IsEmpty && PlotHeight > 0)
                {
                    double steps = (mScaleRange.End - mScaleRange.Start) / StepValue;
                    return steps > 0 ? (float)(PlotHeight / steps) : mIntervalSize;
                }
                return mIntervalSize;
            }
        }

        public bool OptimizeScale
        {
            get { return mOptimizeScale; }
            set
            {
                // Only the change from optimized to manual freezes, and it does so before the flag
                // changes, so IntervalSize still returns the fitted size.
                if (!value && mOptimizeScale)
                    FreezeCurrentRange();
                mOptimizeScale = value;
            }
        }

        public Range<double> ValueRange
        {
            get { return mScaleRange; }
        }

        /// <summary>
        /// Keeps the range now shown as the manual centre and zoom.
        /// </summary>
        private void FreezeCurrentRange()
        {
            if (mScaleRange.IsEmpty) return;
            // Without a range there is nothing to freeze, and mCentre keeps its value.
            mIntervalSize = mCommittedIntervalSize = IntervalSize;
            mCentre = (mScaleRange.Start + mScaleRange.End) / 2.0;
        }

        private void ApplyManualRange()
        {
            // Plot 400 px, 10 px per step, step 0.25: half = 200 / 10 × 0.25 = 5, so a centre of
            // 105 shows 100 to 110.
            if (double.IsNaN(mCentre) || PlotHeight <= 0) return;
            double half = (PlotHeight / 2.0) / mIntervalSize * StepValue;
            mScaleRange = new Range<double>(mCentre - half, mCentre + half);
        }

        public void SetPlotRange(Range<float> plotrange)
        {
            mPlotRange = plotrange;
            // In optimized mode the price range stays as it is, and IntervalSize follows the new
            // height instead.
            if (!mOptimizeScale)
                ApplyManualRange();
        }

        /// <summary>
        /// The data's value range: shown whole (padded by one step each side) while the scale is
        /// optimized; otherwise only used to find a centre when there is none yet.
        /// </summary>
        public void SetScaleRange(Range<double> scalerange)
        {
            if (scalerange.IsEmpty) return;
            if (mOptimizeScale)
            {
                // Min and Max accept a reversed range. Data from 100 to 110 with a step of 0.25
                // shows 99.75 to 110.25.
                double lo = Math.Min(scalerange.Start, scalerange.End) - StepValue;
                double hi = Math.Max(scalerange.Start, scalerange.End) + StepValue;
                mScaleRange = new Range<double>(lo, hi);
                mCentre = (lo + hi) / 2.0;
            }
            else if (double.IsNaN(mCentre))
            {
                mCentre = (scalerange.Start + scalerange.End) / 2.0;
                ApplyManualRange();
            }
        }

        /// <summary>
        /// Shows steps of intervalsize pixels around centre (the scale stops following the data).
        /// </summary>
        public void SetScaleInterval(float intervalsize, double centre)
        {
            mOptimizeScale = false;
            // Sizes are clamped, so 500 becomes 200; the clamped size also becomes the committed
            // zoom.
            mIntervalSize = mCommittedIntervalSize = Clamp(intervalsize);
            mCentre = centre;
            ApplyManualRange();
        }

        /// <summary>
        /// Centres the scale on the middle of the range, moved by offset pixels.
        /// </summary>
        public void CenterOn(Range<double> centerrange, double offset)
        {
            if (centerrange.IsEmpty) return;
            if (mOptimizeScale)
                FreezeCurrentRange();
            mOptimizeScale = false;
            mCentre = (centerrange.Start + centerrange.End) / 2.0 + offset / mIntervalSize * StepValue;
            ApplyManualRange();
        }

        /// <summary>
        /// Moves the scale by pixels (positive: up to higher prices).
        /// </summary>
        public void ScrollBy(float pixels)
        {
            if (mOptimizeScale)
                FreezeCurrentRange();
            mOptimizeScale = false;
            // The switch to manual still takes place even when there is no centre to move.
            if (double.IsNaN(mCentre)) return;
            mCentre += pixels / mIntervalSize * StepValue;
            ApplyManualRange();
        }

        /// <summary>
        /// Changes the step size by a fraction of the last committed one (positive: zoom in).
        /// </summary>
        public void ZoomBy(float fraction)
        {
            if (mOptimizeScale)
                FreezeCurrentRange();
            mOptimizeScale = false;
            // A committed size of 8 with fraction 0.5 gives 12. A fraction of -1 gives 0, which is
            // clamped to 0.05.
            mIntervalSize = Clamp(mCommittedIntervalSize * (1f + fraction));
            ApplyManualRange();
        }

        public void CommitZoomLevel()
        {
            mCommittedIntervalSize = mIntervalSize;
        }

        /// <summary>
        /// Used by the drag zoom. The committed size changes only at CommitZoomLevel, and no freeze
        /// is done here.
        /// </summary>
        private void SetIntervalSize(float size)
        {
            mOptimizeScale = false;
            mIntervalSize = Clamp(size);
            ApplyManualRange();
        }

        private static float Clamp(float size)
        {
            return Math.Max(MinIntervalSize, Math.Min(MaxIntervalSize, size));
        }

        public float ValuePosition(double val)
        {
            // Returns NaN with no plot, no range, or a range of zero width. With bottom 400, range
            // 100 to 110 and height 400, the value 105 maps to 200.
            if (mPlotRange.IsEmpty || mScaleRange.IsEmpty || mScaleRange.End == mScaleRange.Start)
                return float.NaN;
            float bottom = Math.Max(mPlotRange.Start, mPlotRange.End);
            return (float)(bottom - (val - mScaleRange.Start) / (mScaleRange.End - mScaleRange.Start) * PlotHeight);
        }

        public double PositionValue(float pos, bool snaptonearest)
        {
            // The inverse of ValuePosition; with snapping, the result is rounded to a whole tick.
            if (mPlotRange.IsEmpty || mScaleRange.IsEmpty || PlotHeight <= 0)
                return double.NaN;
            float bottom = Math.Max(mPlotRange.Start, mPlotRange.End);
            double val = mScaleRange.Start + (bottom - pos) / PlotHeight * (mScaleRange.End - mScaleRange.Start);
            return snaptonearest ? RoundToScale(val) : val;
        }

        public double RoundToScale(double value)
        {
            double inc = Increment;
            // With an increment of 0.25, 100.13 gives 400.52 ticks, which rounds to 401, giving
            // 100.25; the midpoint 100.125 also goes to 401.
            return Math.Round(value / inc, MidpointRounding.AwayFromZero) * inc;
        }

        public string FormatScaleValue(double value)
        {
            return mMarket != null ? mMarket.PriceToDisplay(RoundToScale(value)) : value.ToString("N2");
        }

        /// <summary>
        /// Label steps: whole multiples of the step price, far enough apart for a label.
        /// </summary>
        /// <summary>
        /// Labels only at multiples of this many ticks (the brick or box size), or null.
        /// </summary>
        public int? ForcedLabelStepping { get; set; }

        /// <summary>
        /// Tries the base unit times 1, 2, 5, 10, 20, 50 and so on, until that many steps span at
        /// least 30 px. At 8 px per step with unit 0.25, 1 gives 8 px, 2 gives 16 px and 5 gives 40
        /// px, so 1.25 is chosen. A size of zero returns the base unit.
        /// </summary>
        private double MajorUnit
        {
            get
            {
                double unit = ForcedLabelStepping.HasValue && ForcedLabelStepping.Value > 0 ? Increment * ForcedLabelStepping.Value : StepValue;
                float size = IntervalSize;
                int[] factors = { 1, 2, 5 };
                for (double mag = 1; size > 0 && mag < 1e9; mag *= 10)
                    foreach (int f in factors)
                        if (size * f * mag >= 30)
                            return unit * f * mag;
                return unit;
            }
        }

        private float[] Positions(double unit)
        {
            var result = new List<float>();
            if (mScaleRange.IsEmpty || unit <= 0) return result.ToArray();
            // Starts at the first multiple of the unit at or above the range start; the 1000 cap
            // bounds the loop when the unit is tiny.
            double first = Math.Ceiling(mScaleRange.Start / unit) * unit;
            for (double v = first; v <= mScaleRange.End && result.Count < 1000; v += unit)
                result.Add(ValuePosition(v));
            return result.ToArray();
        }

        public float[] GetMajorIntervalPositions()
        {
            return Positions(MajorUnit);
        }

        public float[] GetMinorIntervalPositions()
        {
            // Minor ticks fall halfway between major ones, and every second minor tick coincides
            // with a major one.
            return Positions(MajorUnit / 2);
        }

        /// <summary>
        /// The width of the wider of the lowest and highest labels, plus 7 px for the tick and gap;
        /// without a range it measures a formatted 0. Each call creates and disposes a Graphics.
        /// </summary>
        public float GetTotalWdith()
        {
            using (var g = mPanel.Chart.CreateGraphics())
            {
                Font font = mPanel.Chart.Font;
                string lo = FormatScaleValue(mScaleRange.IsEmpty ? 0 : mScaleRange.Start);
                string hi = FormatScaleValue(mScaleRange.IsEmpty ? 0 : mScaleRange.End);
                SizeF s1 = g.MeasureString(lo, font), s2 = g.MeasureString(hi, font);
                return (float)Math.Ceiling(Math.Max(s1.Width, s2.Width) + 7);
            }
        }

        #endregion

        #region Painting

        public void Paint(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale)
        {
            // Nothing is drawn when painting is off or either range is empty.
            if (!paintscale || mScaleRange.IsEmpty || mPlotRange.IsEmpty) return;

            double unit = MajorUnit;
            double first = Math.Ceiling(mScaleRange.Start / unit) * unit;
            Color fore = mPanel.Chart.DisplayProperties.ForeColor;
            using (var brush = new SolidBrush(fore))
            using (var pen = new Pen(fore))
            using (var fmt = new StringFormat(StringFormat.GenericTypographic))
            {
                // A left scale puts its ticks on the right edge and right-aligns the text against
                // them. A right scale puts ticks on the left edge and starts the text 6 px in.
                fmt.Alignment = scalepos == ValueScalePosition.Left ? StringAlignment.Far : StringAlignment.Near;
                fmt.LineAlignment = StringAlignment.Center;
                fmt.FormatFlags |= StringFormatFlags.NoWrap;
                for (double v = first; v <= mScaleRange.End; v += unit)
                {
                    float y = ValuePosition(v);
                    // Labels whose position falls outside the rectangle are skipped; the text box
                    // is two font heights tall, centred on the tick.
                    if (y < rect.Top || y > rect.Bottom) continue;
                    if (scalepos == ValueScalePosition.Left)
                    {
                        g.DrawLine(pen, rect.Right - 4, y, rect.Right, y);
                        g.DrawString(FormatScaleValue(v), font, brush, new RectangleF(rect.Left, y - font.Height, rect.Width - 6, 2 * font.Height), fmt);
                    }
                    else
                    {
                        g.DrawLine(pen, rect.Left, y, rect.Left + 4, y);
                        g.DrawString(FormatScaleValue(v), font, brush, new RectangleF(rect.Left + 6, y - font.Height, rect.Width - 6, 2 * font.Height), fmt);
                    }
                }
            }
        }

        public void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color color)
        {
            // The one-colour overload derives the fill from the outline colour.
            PaintTrackLabel(g, rect, font, scalepos, paintscale, trackval, color, DrawingUtil.Lighten(color, 180));
        }

        public void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color outlinecolor, Color fillcolor)
        {
            if (!paintscale) return;
            float y = ValuePosition(trackval);
            // The label is hidden when the value is off the scale or its position is outside the
            // rectangle.
            if (float.IsNaN(y) || y < rect.Top || y > rect.Bottom) return;

            string text = FormatScaleValue(trackval);
            SizeF size = g.MeasureString(text, font);
            // The box is at least as wide as the text plus 2 px and is centred vertically on the
            // value's position.
            var box = new RectangleF(rect.Left + 1, y - size.Height / 2, Math.Max(rect.Width - 2, size.Width + 2), size.Height);
            using (var fill = new SolidBrush(fillcolor))
            using (var pen = new Pen(outlinecolor))
            using (var brush = new SolidBrush(outlinecolor))
            {
                g.FillRectangle(fill, box);
                g.DrawRectangle(pen, box.X, box.Y, box.Width, box.Height);
                g.DrawString(text, font, brush, box.X + 1, box.Y);
            }
        }

        #endregion

        #region Scrolling

        public ScrollerParams ScrollerParameters
        {
            // Captures the step size at the moment the drag starts; the drag zoom measures from
            // that fixed size.
            get { return new ScrollerParams(this, IntervalSize); }
        }

        internal class ScrollerParams
        {
            public readonly PriceScale Scale;
            public readonly float IntervalSize;

            public ScrollerParams(PriceScale scale, float intvlsize)
            {
                Scale = scale;
                IntervalSize = intvlsize;
            }
        }

        /// <summary>
        /// Drags the scale up and down, or (zoom mode) stretches it: every 8 px of downward
        /// drag widens a step by 1 px.
        /// </summary>
        internal class Scroller : IMouseHandler
        {
            private readonly ScrollerParams mScrollerParams;
            private readonly float mStartPos;
            private readonly ScrollType mScrollType;
            private float mLastPos;

            public enum ScrollType
            {
                None,
                DragScroll,
                DragZoom,
            }

            public static Scroller CreateScroller(ScrollerParams scrollerparams, Point startpt, bool zoommode)
            {
                // With no parameters there is no scroller, and the caller receives null.
                if (scrollerparams == null) { return null; }
                return new Scroller(scrollerparams, startpt.Y, zoommode ? ScrollType.DragZoom : ScrollType.DragScroll);
            }

            private Scroller(ScrollerParams scrollerparams, float startpos, ScrollType scrolltype)
            {
                mScrollerParams = scrollerparams;
                mStartPos = mLastPos = startpos;
                mScrollType = scrolltype;
                // A drag scroll leaves optimized mode at the start, which freezes the view. A drag
                // zoom leaves it on its first move, through SetIntervalSize.
                if (scrolltype == ScrollType.DragScroll && scrollerparams.Scale.OptimizeScale)
                    scrollerparams.Scale.OptimizeScale = false;
            }

            public ScrollType MouseScrollType { get { return mScrollType; } }

            public void MouseMove(MouseEventArgs e)
            {
                if (mScrollType == ScrollType.DragScroll)
                {
                    // dragging down shows higher prices
                    mScrollerParams.Scale.ScrollBy(e.Y - mLastPos);
                    mLastPos = e.Y;
                }
                else if (mScrollType == ScrollType.DragZoom)
                {
                    // Measured from the start, not the last move: starting at 8 px, 40 px down
                    // gives 13 and 40 px up gives 3.
                    mScrollerParams.Scale.SetIntervalSize(mScrollerParams.IntervalSize + (e.Y - mStartPos) / 8f);
                }
            }

            public void MouseDown(MouseEventArgs e) { }

            public void MouseUp(MouseEventArgs e)
            {
                // Only a zoom drag commits, so the next ZoomBy starts from the dragged size.
                if (mScrollType == ScrollType.DragZoom)
                    mScrollerParams.Scale.CommitZoomLevel();
            }

            public void MouseLeave(EventArgs e) { }

            public void Cancel() { }
        }

        #endregion

        #region IConfigurable

        /// <summary>
        /// Identity for the configuration system; no property is hidden or disabled.
        /// </summary>
        public string ObjectName { get { return "Price Scale"; } }

        public string ObjectId { get { return "PriceScale"; } }

        public string Category { get { return "Scale"; } }

        public bool FilterProperty(string propertyname) { return false; }

        public bool IsEnabled(string propertyname) { return true; }

        #endregion
    }
}
