/*
 * Maps decimal values to pixel positions along a chart's value axis and draws that axis's labels
 * and ticks. SetScaleValueRange stores the data and pixel ranges and derives a rounded scale range
 * and major unit; SetPlotRange reuses the stored data range to do the same. A flag chooses between
 * a linear scale and a decade-based logarithmic one. GetValuePosition and GetPositionValue convert
 * between values and pixels through that scale, GetOptimalWidth measures the widest label, and
 * Paint draws labels at major units, thinned to fit the font. Paint also records the label
 * positions that GetGridLinePositions returns, so a scale must be computed before the other calls
 * give meaningful results.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

using static DALLEDEX.Price;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    internal class ValueAxis
    {
        #region Properties

        public IMarketConversion Market { get; set; } = null;

        /// <summary>
        /// Pixel span that the axis maps onto; with an IsNormal range, larger values land nearer
        /// Start, because the mapping counts down from End.
        /// </summary>
        public Range<int> PlotRange { get; set; } = Range<int>.Empty;

        /// <summary>
        /// Raw data extent as passed to SetScaleValueRange; the compute methods round outward from
        /// it.
        /// </summary>
        public Range<decimal> DataValueRange { get; private set; } = Range<decimal>.Empty;

        /// <summary>
        /// Rounded extent set by ComputeLinearScale or ComputeLogScale; every value/pixel
        /// conversion and both label loops read this rather than DataValueRange.
        /// </summary>
        public Range<decimal> ScaleValueRange { get; private set; } = Range<decimal>.Empty;

        public ValueScaleOptions Options { get; set; } = new ValueScaleOptions();

        private decimal ScaleMinorUnit { get; set; } = 10;

        /// <summary>
        /// Step between labelled values: 20 until a scale is computed, then derived from the data
        /// magnitude (linear) or set to 10 (log).
        /// </summary>
        private decimal ScaleMajorUnit { get; set; } = 20;

        /// <summary>
        /// Pixel length of each tick and the gap beside a label; both also narrow the label
        /// rectangle in Paint.
        /// </summary>
        private float mTickWidth = 4f;
        private float mLabelMargin = 2f;

        private bool mComputed = false;

        /// <summary>
        /// Positions of the labels drawn by the latest Paint, cleared at the start of each Paint
        /// that passes the empty-plot check.
        /// </summary>
        private List<float> mGridLinePositions = new List<float>();

        #endregion Properties

        #region Public methods

        /// <summary>
        /// Keeps the stored data range and market and recomputes the scale for the new pixel span.
        /// </summary>
        public void SetPlotRange(Range<int> plotRange)
        {
            SetScaleValueRange(DataValueRange, Market, plotRange);
        }

        public void SetScaleValueRange(Range<decimal> valueRange, IMarketConversion market, Range<int> plotRange)
        {
            DataValueRange = valueRange;
            Market = market;
            PlotRange = plotRange;

            // An empty data range falls back to 0..100, but the compute methods read
            // DataValueRange rather than this local, so the fallback does not reach them.
            if (valueRange.IsEmpty)
                valueRange = Range.Of(0m, 100m);

            // A failure is traced and swallowed; errors raised before the compute methods' final
            // assignments leave the previous scale range and units in place.
            try
            {
                // The logarithmic bit is tested by masking, so it is honoured whatever other flags
                // are combined with it.
                if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) == ValueScaleOptions.ScaleBehavior.ScaleLogarithmic)
                    ComputeLogScale();
                else
                    ComputeLinearScale();

                mComputed = true;
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ValueAxis.SetScaleValueRange(), Error computing scale: {0}", e);
            }
        }

        /// <summary>
        /// Linear example: with PlotRange 0..200 (IsNormal) and scale 0..100, value 25 maps to 200
        /// - 200/100*25 = 150.
        /// </summary>
        public float GetValuePosition(decimal value)
        {
            // logarithmic
            if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) == ValueScaleOptions.ScaleBehavior.ScaleLogarithmic)
            {
                // Position is proportional to decades above the scale start: with scale 0.1..1000
                // (dl = 4) and dp = 200, value 10 lies 2 decades up and maps to End - 50*2. A
                // value of zero gives an infinite position and a negative value gives NaN.
                var r = ScaleValueRange;
                var v = (double)value;
                var dp = Math.Abs(PlotRange.End - PlotRange.Start);
                var dc = (double)r.End;
                var de = (double)r.Start;
                var lc = Math.Log10(dc);
                var le = Math.Log10(de);
                var dl = Math.Abs(lc - le);

                double ov;

                if (PlotRange.IsNormal)
                    ov = (PlotRange.End - dp / dl * (Math.Log10(v) - Math.Log10((double)r.Start)));
                else
                    ov = (PlotRange.Start + dp / dl * (Math.Log10(v) - Math.Log10((double)r.Start)));

                return (float)ov;
            }
            //end-logarithmic
            else
            {
                var dp = Math.Abs(PlotRange.End - PlotRange.Start);
                // A zero-width scale range makes the decimal division below throw
                // DivideByZeroException.
                var dv = Math.Abs(ScaleValueRange.End - ScaleValueRange.Start);
                decimal ov;
                if (PlotRange.IsNormal)
                    ov = (decimal)PlotRange.End - dp / dv * (value - ScaleValueRange.Start);
                else
                    ov = (decimal)PlotRange.Start + dp / dv * (value - ScaleValueRange.Start);
                return (float)ov;
            }
        }

        /// <summary>
        /// Inverse of GetValuePosition: linearly, with PlotRange 0..200 and scale 0..100, pixel 150
        /// gives 0 + 100/200*(200-150) = 25. Logarithmically, with scale 0.1..1000, pixel End-100
        /// gives 0.1*10^(4/200*100) = 10.
        /// </summary>
        public decimal GetPositionValue(int pos)
        {

            //logarithmic
            if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) == ValueScaleOptions.ScaleBehavior.ScaleLogarithmic)
            {
                var r = ScaleValueRange;
                var dp = Math.Abs(PlotRange.End - PlotRange.Start);
                var dc = (double)r.End;
                var de = (double)r.Start;
                var lc = Math.Log10(dc);
                var le = Math.Log10(de);
                var dl = Math.Abs(lc - le);
                decimal v;
                if (PlotRange.IsNormal)
                    v = ScaleValueRange.Start * (decimal)Math.Pow(10, dl / dp * (PlotRange.End - pos));
                else
                    v = ScaleValueRange.Start * (decimal)Math.Pow(10, dl / dp * (pos - PlotRange.Start));
                return v;
            }
            // end-logarithmic
            else
            {
                var dp = Math.Abs(PlotRange.End - PlotRange.Start);
                var dv = Math.Abs(ScaleValueRange.End - ScaleValueRange.Start);
                decimal v;
                if (PlotRange.IsNormal)
                    v = ScaleValueRange.Start + dv / dp * (PlotRange.End - pos);
                else
                    v = ScaleValueRange.Start + dv / dp * (pos - PlotRange.Start);
                return v;
            }
        }

        /// <summary>
        /// Returns the widest label Paint would draw plus the label margin. It returns 0 for an
        /// empty plot span or scale range, or when an error is traced. It thins labels using
        /// PlotRange's length, while Paint uses its bounds' height, so the two agree only when
        /// those spans match.
        /// </summary>
        public int GetOptimalWidth(PaintArgs p, Func<decimal, string> formatValue)
        {
            if ((PlotRange.End - PlotRange.Start) <= 0)
                return 0;
            if (ScaleValueRange.Start == ScaleValueRange.End)
                return 0;

            int maxWidth = 0;
            try
            {
                var format = new StringFormat(StringFormat.GenericTypographic);
                format.Trimming = StringTrimming.None;
                format.Alignment = StringAlignment.Center;
                format.LineAlignment = StringAlignment.Center;
                format.FormatFlags |= StringFormatFlags.NoWrap;
                p.GC.Add(format);

                int dp = Math.Abs(PlotRange.End - PlotRange.Start);
                decimal dv = Math.Abs(ScaleValueRange.End - ScaleValueRange.Start);
                decimal dvppixel = ((decimal)dp / dv * ScaleMajorUnit);
                // Number of major units a label needs: with 200 pixels over a range of 100 and
                // major 20, one unit is 40 pixels; a 12-pixel font needs ceil(16/40) = 1, so every
                // unit is labelled. Over 40 pixels a unit is 8 pixels and ceil(16/8) = 2, so every
                // second unit is labelled.
                int uheightpixel = (int)Math.Ceiling(((decimal)p.AxisFont.Height + 4) / dvppixel);
                // The loop runs over whole multiples of the major unit: scale -40..120 with major
                // 20 gives u from -2 to 6.
                int units1 = (int)Math.Round(ScaleValueRange.Start / ScaleMajorUnit, 0);
                int units2 = (int)Math.Round(ScaleValueRange.End / ScaleMajorUnit, 0);

                for (int u = units1; u <= units2; u++)
                {
                    decimal unitValue = u * ScaleMajorUnit;
                    float posValue = GetValuePosition(unitValue);

                    // C# remainder keeps the dividend's sign, so negative multiples such as -2 % 2
                    // still give 0 and are labelled.
                    if ((u % uheightpixel) == 0)
                    {
                        string label = formatValue(unitValue);
                        SizeF size = p.Graphics.MeasureString(label, p.AxisFont, Int32.MaxValue, format);
                        maxWidth = Math.Max(maxWidth, (int)Math.Ceiling(size.Width + mLabelMargin));
                    }
                }
            }
            catch (Exception exc)
            {
                Tracing.ErrorTrace("ValueAxis.GetOptimalWidth(), Error: {0}", exc);
            }

            return maxWidth;
        }

        /// <summary>
        /// Draws labels and ticks into bounds on the side given by position and refills the list
        /// that GetGridLinePositions copies, so grid positions should be read after this call.
        /// </summary>
        public void Paint(PaintArgs p, Rectangle bounds, ForwardCurvesSettings.ValueAxisPosition position, Func<decimal, string> formatValue)
        {
            if ((PlotRange.End - PlotRange.Start) <= 0)
                return;

            // State is restored in finally, so the smoothing change does not outlast this call,
            // even after a traced error.
            var state = p.Graphics.Save();
            try
            {
                // setup graphics context
                p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;
                Pen gridLinePen = p.GC.CreatePen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor);
                Brush fontBrush = p.GC.CreateBrush(Theme.Instance.Styles.FlatStyleDisplay.FontColor);

                // setup format string
                var format = new StringFormat(StringFormat.GenericTypographic);
                format.Trimming = StringTrimming.None;
                // A left-hand axis right-aligns its labels toward the plot; a right-hand axis
                // left-aligns them.
                format.Alignment = position == ForwardCurvesSettings.ValueAxisPosition.Left ? StringAlignment.Far : StringAlignment.Near;
                format.LineAlignment = StringAlignment.Center;
                format.FormatFlags |= StringFormatFlags.NoWrap;
                p.GC.Add(format);

                // layout the units
                int dp = Math.Abs(bounds.Bottom - bounds.Top);
                decimal dv = Math.Abs(ScaleValueRange.End - ScaleValueRange.Start);

                decimal dvppixel = ((decimal)dp / dv * ScaleMajorUnit);
                // height in pixel of each unit for distributing values on the axis
                int uheightpixel = (int)Math.Ceiling(((decimal)p.AxisFont.Height + 4) / dvppixel);

                mGridLinePositions.Clear();

                int units1 = (int)Math.Round(ScaleValueRange.Start / ScaleMajorUnit, 0);
                int units2 = (int)Math.Round(ScaleValueRange.End / ScaleMajorUnit, 0);
                for (int u = units1; u <= units2; u++)
                {
                    decimal unitValue = u * ScaleMajorUnit;
                    float posValue = GetValuePosition(unitValue);

                    if ((u % uheightpixel) == 0)
                    {
                        mGridLinePositions.Add(posValue);

                        // draw value
                        string label = formatValue(unitValue);
                        SizeF size = p.Graphics.MeasureString(label, p.AxisFont, Int32.MaxValue, format);
                        // Each label is centred vertically on its value's position; on a
                        // right-hand axis it starts past the tick and margin.
                        RectangleF rect = new RectangleF
                        {
                            X = position == ForwardCurvesSettings.ValueAxisPosition.Left ? bounds.X : bounds.X + mLabelMargin + mTickWidth,
                            Y = posValue - size.Height / 2f,
                            Width = bounds.Width - mLabelMargin - mTickWidth,
                            Height = size.Height
                        };
                        p.Graphics.DrawString(label, p.AxisFont, fontBrush, rect, format);

                        // draw tick
                        if (position == ForwardCurvesSettings.ValueAxisPosition.Left)
                        {
                            p.Graphics.DrawLine(gridLinePen,
                                bounds.Right - mTickWidth, posValue, bounds.Right, posValue);
                        }
                        else
                        {
                            p.Graphics.DrawLine(gridLinePen,
                                bounds.Left, posValue, bounds.Left + mTickWidth, posValue);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Tracing.ErrorTrace("ValueAxis.Paint(), Render error: {0}", exc);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Returns a copy of the list; it is empty before the first Paint and keeps the older
        /// positions when Paint returns early.
        /// </summary>
        public float[] GetGridLinePositions()
        {
            return mGridLinePositions.ToArray();
        }

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// Picks a major unit of a fifth, half or whole of the data's top power of ten and rounds
        /// the range outward to it. rmin stays at or below 0 and rmax at or above 0, so zero is
        /// always inside the scale.
        /// </summary>
        private void ComputeLinearScale()
        {
            var range = DataValueRange;
            // pmax is the larger magnitude of the two ends; a range whose ends are both zero uses
            // 10 so the logarithm is defined.
            var pmax = Math.Abs(range.Start) > Math.Abs(range.End) ? Math.Abs(range.Start) : Math.Abs(range.End);
            if (pmax == 0)
                pmax = 10;
            int pwr = (int)Math.Floor(Math.Log10((double)pmax));
            decimal pp = (decimal)Math.Pow(10, pwr);

            decimal[] majors = new decimal[] { pp / 5, pp / 2, pp };
            decimal[] minors = new decimal[] { majors[0] / 5, majors[1] / 5, majors[2] / 5 };

            // automatically find a good divisions size based upon decades
            var majorMinor = 0; // default: smallest
            // Data 0..350 gives pmax 350 and pp 100; 350 exceeds 200 but not 400, so major is 50
            // and minor 10. Above 400 the major would be 100, and at or below 200 it would be 20.
            if (Math.Floor(pmax) > Math.Ceiling(2 * pp) && pmax <= 4 * pp)
                majorMinor = 1;
            else if (pmax > 4 * pp)
                majorMinor = 2;

            // determine major and minor units
            var major = majors[majorMinor];
            var minor = minors[majorMinor];

            // A range wholly above zero leaves negative false and rmin at 0; one wholly below
            // leaves rmax at 0.
            var positive = range.End >= 0;
            var negative = range.Start < 0;

            var max = range.End >= 0 ? range.End : 0;
            var min = range.Start < 0 ? -range.Start : 0;

            // Symmetric mode mirrors the larger magnitude onto both sides, so -50..350 is rounded
            // as -350..350.
            if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleSymmetric) == ValueScaleOptions.ScaleBehavior.ScaleSymmetric)
            {
                positive = negative = true;
                max = min = pmax;
            }

            decimal rmin = 0;
            decimal rmax = 0;

            if (negative)
            {
                // Tight mode rounds up to the next multiple of major. Otherwise a fifth of a major
                // is added first, so an end that is already a multiple gains a margin: 350 with
                // major 50 stays 350 when tight but becomes ceil(360/50)*50 = 400 otherwise.
                if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleTight) == ValueScaleOptions.ScaleBehavior.ScaleTight)
                    rmin = -Math.Ceiling(min / major) * major;
                else
                    rmin = -Math.Ceiling((min + major / 5) / major) * major;
            }

            if (positive)
            {
                if ((Options.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleTight) == ValueScaleOptions.ScaleBehavior.ScaleTight)
                    rmax = Math.Ceiling(max / major) * major;
                else
                    rmax = Math.Ceiling((max + major / 5) / major) * major;
            }

            ScaleValueRange = new Range<decimal>(rmin, rmax);
            ScaleMinorUnit = minor;
            ScaleMajorUnit = major;
        }

        /// <summary>
        /// Builds a decade-aligned range. rmax is the power of ten at or above the largest
        /// magnitude, and rmin the power at or below the start, one decade lower again when the
        /// start is itself a power of ten. Data 3..250 and data 10..250 both give 1..1000.
        /// </summary>
        private void ComputeLogScale()
        {
            // Log scale reads the data range; a range not wholly positive falls back
            // to 0.1..1.
            if (DataValueRange.Start <= 0 || DataValueRange.End <= 0)
            {
                ScaleValueRange = new Range<decimal>(0.1m, 1);
                ScaleMajorUnit = 10m;
                ScaleMinorUnit = 10m;
            }
            else
            {
                // determine "best" max and min values
                double rmax = 1, rmin = 0.1;
                double startValue = (double)(DataValueRange.Start == 0 ? 1 : DataValueRange.Start);
                double endValue = (double)DataValueRange.End;
                // A positive FixedMinimum replaces the data start, and FixedMaximum, whenever set,
                // replaces the end.
                if (Options.FixedMinimum.HasValue && Options.FixedMinimum.Value > 0)
                    startValue = Options.FixedMinimum.Value;
                if (Options.FixedMaximum.HasValue)
                    endValue = Options.FixedMaximum.Value;
                var valueMax = Math.Max(Math.Abs(startValue), Math.Abs(endValue));
                var logValueMax = Math.Ceiling(Math.Log10(valueMax));
                var valueMaxPower = Math.Pow(10, logValueMax);
                rmin = Math.Pow(10, Math.Floor(Math.Log10(startValue)));
                if (rmin == startValue) rmin = rmin / 10;
                rmax = valueMaxPower;

                ScaleValueRange = new Range<decimal>((decimal)rmin, (decimal)rmax);
                ScaleMajorUnit = 10m;
                ScaleMinorUnit = 10m;
            }
        }

        #endregion Private methods
    }

    /// <summary>
    /// Settings that ValueAxis consults when computing its scale: behaviour flags tested by
    /// masking, plus optional fixed bounds that the logarithmic computation reads.
    /// </summary>
    internal sealed class ValueScaleOptions
    {
        public double? FixedMinimum { get; set; }

        public double? FixedMaximum { get; set; }

        public double? FixedMajorUnit { get; set; }

        public double? FixedMinorUnit { get; set; }

        public ScaleBehavior BehaviorOptions { get; set; } = ScaleBehavior.None;

        /// <summary>
        /// Each option occupies its own bit, so options combine with | and each one is tested
        /// independently.
        /// </summary>
        [Flags]
        public enum ScaleBehavior
        {
            None = 0,
            ScaleTight = 1 << 0,
            ScaleLogarithmic = 1 << 1,
            ScaleReversed = 1 << 2,
            ScaleSymmetric = 1 << 3
        }
    }
}
