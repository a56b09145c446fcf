/*
 * Layout comes first: ComputeLayout places the plot inside the panel's rectangle, and SetLayout
 * may then move it onto the columns the panels share. Both end in BuildScale, which makes a new
 * value scale and a new left axis from the current plot rectangle and value range. Paint returns
 * early until a scale exists. When it draws, it fills the background, draws the axis, the
 * gridlines and the zero line, and then draws lines or columns clipped to the plot. While drawing,
 * it fills the hit-region list that GetHitData searches, so hit tests only reflect the last Paint.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
    /// <summary>
    /// The plot of one comparative-chart panel: the data model's series over the shared category
    /// axis (one category a market), as columns side by side or as lines, with a value axis on
    /// the left. ValueScaleRangeLocked keeps the value range found at the last layout while a
    /// comparison is being refilled. The Custom* events let the panel restyle or draw bars,
    /// series and texts itself; GetHitData finds the bar or point under the mouse.
    /// </summary>
    internal class ChartPlot
    {
        /// <summary>
        /// Room kept left of the plot for the value axis; the axis's bounding box is this wide.
        /// </summary>
        private const float ValueAxisWidth = 50f;

        private readonly CategoryAxis mCategoryAxis;
        /// <summary>
        /// Each entry maps a drawn rectangle to its series and category, packed as Point(X =
        /// series, Y = category); the list is rebuilt on every Paint.
        /// </summary>
        private readonly List<KeyValuePair<RectangleF, Point>> mHitRegions = new List<KeyValuePair<RectangleF, Point>>();

        private ValueScale mScale;
        private ValueAxis3D mValueAxis;
        private RectangleF mPlotRect = RectangleF.Empty;
        private Offsets3D mOffsets = new Offsets3D();
        /// <summary>
        /// The range from the last unlocked computation, returned again while ValueScaleRangeLocked
        /// is set.
        /// </summary>
        private Range<double> mLockedRange = Range<double>.Empty;

        public ChartPlot(CategoryAxis categoryAxis)
        {
            mCategoryAxis = categoryAxis;
        }

        public ChartOptions ChartOptions { get; } = new ChartOptions();

        public DataModel DataModel { get; } = new DataModel();

        public bool ValueScaleRangeLocked { get; set; }

        public event EventHandler<CustomRenderBarEventArgs> CustomRenderBar;
        public event EventHandler<CustomStyleBarEventArgs> CustomStyleBar;
        public event EventHandler<CustomSeriesStyleEventArgs> CustomSeriesStyle;
        public event EventHandler<CustomTextStyleEventArgs> CustomTextStyle;

        private Range<double> ValueRange()
        {
            // A locked but still empty range is computed normally, so the first layout after
            // locking still gets a range.
            if (ValueScaleRangeLocked && !mLockedRange.IsEmpty)
                return mLockedRange;
            var range = DataModel.GetValueRange(ChartOptions.SeriesPlotType);
            // columns stand on zero
            if (!range.IsEmpty && ChartOptions.ChartType != ComparisonPlotType.LineChart)
                range = range.Expanded(0.0);
            // Stored on every unlocked computation, so locking freezes whatever range the latest
            // layout used.
            mLockedRange = range;
            return range;
        }

        /// <summary>
        /// Places the value axis and the plot in rect, leaving topMargin and bottomMargin free;
        /// returns the plot's columns, for the panels to share (SetLayout).
        /// </summary>
        public Range<float> ComputeLayout(RectangleF rect, Graphics g, float topMargin, float bottomMargin, Offsets3D offsets)
        {
            mOffsets = offsets ?? new Offsets3D();
            // Example: rect X=0, Width=300, topMargin=10 gives a plot from x=50 that is 246 wide
            // (300 - 50 - 4, the 4 being a right margin); sizes are clamped at 0 for tiny panels.
            mPlotRect = new RectangleF(rect.X + ValueAxisWidth, rect.Y + topMargin,
                                       Math.Max(0, rect.Width - ValueAxisWidth - 4), Math.Max(0, rect.Height - topMargin - bottomMargin));
            // The scale and axis depend on mPlotRect, so they are rebuilt after every change to
            // it.
            BuildScale();
            return new Range<float>(mPlotRect.Left, mPlotRect.Right);
        }

        /// <summary>
        /// Uses the columns the panels agreed on.
        /// </summary>
        public void SetLayout(Range<float> sync)
        {
            if (sync.IsEmpty) return;
            // Only the horizontal extent is replaced; the top and height still come from
            // ComputeLayout, which must have run first.
            mPlotRect = new RectangleF(sync.Start, mPlotRect.Y, Math.Max(0, sync.End - sync.Start), mPlotRect.Height);
            BuildScale();
        }

        private void BuildScale()
        {
            // The pixel range is given bottom first, then top, so the scale maps values onto the
            // plot's height from its bottom edge upward.
            mScale = new ValueScale(new Range<float>(mPlotRect.Bottom, mPlotRect.Top), ValueRange(), ChartOptions.ValueAxis.ScaleOptions);
            mValueAxis = new ValueAxis3D(ValueAxis.AxisPosition.Left, mScale, ChartOptions.ValueAxis);
            mValueAxis.Offsets = mOffsets;
            // The axis box sits directly left of the plot and is as tall as it.
            mValueAxis.BoundingRect = new RectangleF(mPlotRect.Left - ValueAxisWidth, mPlotRect.Top, ValueAxisWidth, mPlotRect.Height);
        }

        /// <summary>
        /// Returns the first region containing pt, so with overlapping line markers the earlier
        /// series wins; before any Paint, or on a miss, both indexes are -1.
        /// </summary>
        public bool GetHitData(Point pt, out int seridx, out int catidx)
        {
            foreach (var region in mHitRegions)
            {
                if (region.Key.Contains(pt))
                {
                    seridx = region.Value.X;
                    catidx = region.Value.Y;
                    return true;
                }
            }
            seridx = -1;
            catidx = -1;
            return false;
        }

        public void Paint(Graphics g, Rectangle rect, ChartProperties props)
        {
            // Cleared before the early return, so regions from an earlier paint cannot be hit when
            // nothing is drawn.
            mHitRegions.Clear();
            if (mPlotRect.Width <= 0 || mPlotRect.Height <= 0 || mScale == null) return;

            var state = g.Save();
            try
            {
                using (var back = new SolidBrush(ChartOptions.ChartViewtype == ComparisonChartViewType.View2D ? props.PlotBackgroundColor : props.PlotBackgroundColor3D))
                    g.FillRectangle(back, mPlotRect);

                mValueAxis.Paint(g, props);

                using (var grid = new Pen(props.GridlineColor))
                {
                    // Ticks outside the plot are skipped, and a null tick list is treated as
                    // empty.
                    foreach (float y in mScale.MajorTickPositions ?? new float[0])
                        if (y >= mPlotRect.Top && y <= mPlotRect.Bottom)
                            g.DrawLine(grid, mPlotRect.Left, y, mPlotRect.Right, y);
                    if (mScale.CrossesZero)
                        using (var zero = new Pen(props.ControlForegroundColor))
                            g.DrawLine(zero, mPlotRect.Left, mScale.ZeroLinePosition, mPlotRect.Right, mScale.ZeroLinePosition);
                }

                // Clipping keeps bars and lines that reach beyond the scale from drawing over the
                // axis; it is reset before the border so the border is not cut.
                g.SetClip(mPlotRect);
                if (ChartOptions.ChartType == ComparisonPlotType.LineChart)
                    PaintLines(g);
                else
                    PaintColumns(g);
                g.ResetClip();

                using (var border = new Pen(props.ControlForegroundColor))
                    g.DrawRectangle(border, mPlotRect.X, mPlotRect.Y, mPlotRect.Width, mPlotRect.Height);
            }
            catch (Exception ex)
            {
                // Drawing errors are traced, not thrown; the finally block still restores the
                // graphics state.
                Tracing.ErrorTrace("ChartPlot.Paint(), Error: {0}", ex);
            }
            finally
            {
                g.Restore(state);
            }
        }

        /// <summary>
        /// One column per series in each category, side by side in the category's bar width.
        /// </summary>
        private void PaintColumns(Graphics g)
        {
            int seriesCount = DataModel.SeriesCount;
            if (seriesCount == 0) return;
            // Example: a category bar width of 30 and 3 series give 10 px per column, so series 1
            // in category 2 starts at GetCategoryBarPosition(2) + 10; the width never drops below
            // 1 px.
            float barWidth = Math.Max(1f, mCategoryAxis.BarWidth / seriesCount);
            float zero = mScale.GetPixelForValue(0);

            for (int iser = 0; iser < seriesCount; iser++)
            {
                var series = DataModel[iser];
                for (int icat = 0; icat < series.Count; icat++)
                {
                    var pt = series[icat];
                    if (pt.IsEmpty) continue;
                    float x = mCategoryAxis.GetCategoryBarPosition(icat) + iser * barWidth;
                    float y = mScale.GetPixelForValue(pt.Value);
                    // The top is the smaller of the value's pixel and the zero pixel, so negative
                    // values hang below zero; the height is at least 1 px, so a zero value still
                    // shows.
                    var bar = new RectangleF(x, Math.Min(y, zero), barWidth, Math.Max(1f, Math.Abs(zero - y)));

                    // Handlers start from the series colour and a border of 1 and may change both;
                    // the border pen is built from the result and darkened by 60.
                    var style = new CustomStyleBarEventArgs(pt.Value, iser, icat, series.Style.Color, 1);
                    CustomStyleBar?.Invoke(this, style);
                    using (var pen = new Pen(DrawingUtil.Darken(style.BarColor, 60), style.BorderSize))
                    {
                        var render = new CustomRenderBarEventArgs(g, bar, pt.Value, iser, icat, pen);
                        // A handler that draws the bar itself sets Handled; the bar still gets a
                        // hit region either way.
                        CustomRenderBar?.Invoke(this, render);
                        if (!render.Handled)
                        {
                            using (var brush = new SolidBrush(style.BarColor))
                                g.FillRectangle(brush, bar);
                            g.DrawRectangle(pen, bar.X, bar.Y, bar.Width, bar.Height);
                        }
                    }
                    mHitRegions.Add(new KeyValuePair<RectangleF, Point>(bar, new Point(iser, icat)));
                }
            }
        }

        /// <summary>
        /// One line per series through its categories; a missing value is zero or bridged, as
        /// the line options say.
        /// </summary>
        private void PaintLines(Graphics g)
        {
            var smoothing = g.SmoothingMode;
            g.SmoothingMode = SmoothingMode.AntiAlias;
            for (int iser = 0; iser < DataModel.SeriesCount; iser++)
            {
                var series = DataModel[iser];
                // A copy, so a handler's changes affect only this paint and not the series' own
                // style.
                var args = new CustomSeriesStyleEventArgs(iser, series.Style.Copy());
                CustomSeriesStyle?.Invoke(this, args);

                var points = new List<PointF>();
                for (int icat = 0; icat < series.Count; icat++)
                {
                    var pt = series[icat];
                    // With Interpolate, an empty point is skipped and the line joins its
                    // neighbours; otherwise it is drawn at zero. Every drawn point gets an 8×8 hit
                    // box centred on it.
                    if (pt.IsEmpty && ChartOptions.LineChartOptions.GapHandling == GapHandling.Interpolate) continue;
                    float x = mCategoryAxis.GetCategoryPosition(icat);
                    float y = mScale.GetPixelForValue(pt.IsEmpty ? 0 : pt.Value);
                    points.Add(new PointF(x, y));
                    mHitRegions.Add(new KeyValuePair<RectangleF, Point>(new RectangleF(x - 4, y - 4, 8, 8), new Point(iser, icat)));
                }
                // DrawLines needs at least two points; a series with one point draws no line but
                // keeps its hit box.
                if (points.Count > 1)
                    using (var pen = new Pen(args.Style.Color, args.Style.PenWidth))
                        g.DrawLines(pen, points.ToArray());
            }
            g.SmoothingMode = smoothing;
        }
    }
}
