using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.T4Controls.Chart;

namespace DALLEDEX.T4Controls.ForwardCurves.Chart
{
    /// <summary>
    /// Utility class to display the x-axis a category plot (e.g. price vs contracts).
    /// </summary>
    class CategoryAxis
    {
        private List<string> mCategoryLabels = new List<string>();        // The category labels
        private float mBarWidthPct = 0.5f;                                // What % of the category interval should be occupied by bars

        /// <summary>
        /// This field is public, so writing it directly skips the setter that resets mLabelScaling.
        /// </summary>
        public Range<int> mPlotRange = Range<int>.Empty;                  // The pixel range to plot on
        private float mTickHeight = 4.0f;                                 // How tall to make the tick marks on the axis

        /// <summary>
        /// Added to the measured label height in GetOptimalHeight.
        /// </summary>
        private float mMargin = 8;                                        // Margin on the left and right of the range
        /// <summary>
        /// The smallest label shrink factor seen so far, from 0 to 1. It is reset to 1 whenever the
        /// labels or the plot range change.
        /// </summary>
        private float mLabelScaling = 1.0f;

        /// <summary>
        /// Constructor
        /// </summary>
        public CategoryAxis()
        {
            // Some test labels
            mCategoryLabels.Add("Mar");
            // Placeholder months used until SetCategories replaces them.
            mCategoryLabels.Add("Apr");
            mCategoryLabels.Add("May");
            mCategoryLabels.Add("Jun");
            mCategoryLabels.Add("Jul");
            mCategoryLabels.Add("Aug");
            mCategoryLabels.Add("Sep");
            mCategoryLabels.Add("Oct");
            mCategoryLabels.Add("Nov");
            mCategoryLabels.Add("Dec");
            mCategoryLabels.Add("Jan");
            mCategoryLabels.Add("Feb");
        }

        /// <summary>
        /// Gets and sets the pixel range to plot on
        /// </summary>
        public Range<int> PlotRange { 
            get { return mPlotRange; }
            set {
                // Only a real change resets the scaling, so repeated assignments of the same range
                // keep the shrink factor already learned.
                if (mPlotRange != value)
                {
                    mPlotRange = value;
                    mLabelScaling = 1.0f;
                }
            }
        }

        /// <summary>
        /// Gets the number of categories being displayed
        /// </summary>
        public int Count { 
            get { return mCategoryLabels.Count; }
        }

        /// <summary>
        /// Sets the category labels.
        /// </summary>
        /// <param name="categories"></param>
        public void SetCategories(List<string> categories)
        {
            mCategoryLabels.Clear();
            mCategoryLabels.AddRange(categories);
            // New labels may fit differently, so scaling starts again at full size.
            mLabelScaling = 1.0f;
        }

        /// <summary>
        /// Gets the width in pixels of each category interval.
        /// </summary>
        public float IntervalSize
        {
            get {
                if (Count > 0)
                {
                    // Example: a range from 100 to 700 with 12 categories gives 50 pixels per
                    // interval.
                    return (float)(PlotRange.End - PlotRange.Start) / (float)Count;
                }
                else
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// Gets the optimum height for this axis, given the characteristics of the plot range and labels.
        /// </summary>
        /// <param name="p"></param>
        /// <returns></returns>
        public int GetOptimalHeight(PaintArgs p)
        {
            if (mCategoryLabels.Count > 0)
            {
                StringFormat format = new StringFormat(StringFormat.GenericTypographic);

                // Set format of string.
                format.Alignment = StringAlignment.Center;
                format.LineAlignment = StringAlignment.Center;
                format.FormatFlags |= StringFormatFlags.NoWrap;
                // The format is added to p.GC, presumably so it is released together with the
                // paint pass.
                p.GC.Add(format);

                // Get some sample labels to determine the maximum required height
                string text = mCategoryLabels[0];

                // Replace the spaces with line breaks
                text = text.Trim().Replace(" ", "\r\n");

                // Only the first label is measured, so the other labels are assumed to need no
                // more lines than it does. Each space becomes one line, so "Mar 25" takes two
                // lines of height.
                return (int)Math.Ceiling(p.Graphics.MeasureString(text, p.AxisFont, int.MaxValue, format).Height + this.mMargin);
            }
            else
            {
                // With no labels the height is one font line plus the margin.
                return (int)(mMargin + p.AxisFont.Height);
            }
        }

        /// <summary>
        /// Gets the pixel positioning x-coordinate for a particular category index. [x-coordinate]
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public float GetIndexPosition(int index)
        {
            if (index < 0)
            {
                Tracing.ErrorTrace("CategoryAxis.GetIndexPosition(), Invalid index '{0}'. Must be >= 0.", index);
                // A bad index returns 0 and does not throw, so callers receive a plottable but
                // wrong coordinate.
                return 0;
            }
            else if (index >= Count)
            {
                Tracing.ErrorTrace("CategoryAxis.GetIndexPosition(), Invalid index '{0}'. Out of bounds. There are {1} categories.", index, Count);
                return 0;
            }
            else
            {
                float interval = IntervalSize;
                // Gives the centre of the column. Example: with start 100 and interval 50, index 2
                // maps to 225.
                return PlotRange.Start + (interval * index) + interval / 2;
            }
        }

        /// <summary>
        /// Gets the category index that a pixel position lies within. [x-coordinate]
        /// </summary>
        /// <param name="pos"></param>
        /// <returns></returns>
        public int GetPositionIndex(int pos)
        {
            if (!mPlotRange.Contains(pos))
            {
                Tracing.Trace("CategoryAxis.GetPositionIndex(), Invalid position '{0}' is outside the plot range: {1}", pos, mPlotRange);
                return -1;
            }
            else
            {
                float interval = IntervalSize;
                // The end of the range may map to index Count if Contains includes the end point.
                return (int)Math.Floor((double)((pos - PlotRange.Start) / interval));
            }
        }

        /// <summary>
        /// Gets the x-coordinate pixel extents to paint the category bar with for the given index. [x-coordinate]
        /// 
        /// Paint the bars in the middle of the column with a width in pixels given by mBarWidthPct.
        /// So for a given 'column' in the chart area we are drawing we simply need to calculate the middle of
        /// the column x-position and then paint a bar that is a fraction of the total width with that
        /// x coordinate as the middle.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public Range<float> BarPlotRange(int index)
        {
            if (index < 0)
            {
                // The trace text names GetIndexPosition even though this is BarPlotRange.
                Tracing.ErrorTrace("CategoryAxis.GetIndexPosition(), Invalid index '{0}'. Must be >= 0.", index);
                return Range<float>.Empty;
            }
            else if (index >= Count)
            {
                Tracing.ErrorTrace("CategoryAxis.GetIndexPosition(), Invalid index '{0}'. Out of bounds. There are {1} categories.", index, Count);
                return Range<float>.Empty;
            }
            else
            {
                float interval = IntervalSize;
                float middle = PlotRange.Start + (interval * index) + interval / 2;
                // Example: with an interval of 50 and 0.5 as the percentage, the half width is
                // 12.5, so the bar is 25 pixels wide around the centre.
                float barwidth = mBarWidthPct * interval/2;     // (this is really bar 'half' width)
                return Range.Of<float>(middle - barwidth, middle + barwidth);
            }
        }

        /// <summary>
        /// Paints the category axis on the graphics surface
        /// </summary>
        /// <param name="p"></param>
        /// <param name="bounds"></param>
        /// <param name="highlightIndex"></param>
        public void Paint(PaintArgs p, Rectangle bounds, int highlightIndex)
        {
            float intervalSpacing = this.IntervalSize;
            float pos = PlotRange.Start;

            StringFormat format = new StringFormat(StringFormat.GenericTypographic);

            // Set format of string.
            format.Alignment = StringAlignment.Center;
            format.LineAlignment = StringAlignment.Near;
            format.FormatFlags |= StringFormatFlags.NoWrap;
            p.GC.Add(format);

            Pen pen = p.GC.CreatePen(DALLEDEX.APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor);
            Brush txtbrush = p.GC.CreateBrush(Theme.Instance.Styles.FlatStyleDisplay.FontColor);

            // Tracks the smallest scale any label needs during this paint pass.
            float minlabelScale = this.mLabelScaling;

            for (int i = 0; i < this.Count; ++i)
            {
                if (i < this.mCategoryLabels.Count)  // Fail safe..
                {
                    var labelrect = new RectangleF()
                    {
                        X = pos,
                        Y = bounds.Top + this.mTickHeight,
                        Width = intervalSpacing,
                        Height = bounds.Height - this.mTickHeight
                    };

                    Font font = p.AxisFont;
                    if (i == highlightIndex)
                    {
                        font = p.AxisFontHighlight;
                    }

                    // Spaces become line breaks; plus signs and dashes are removed.
                    string label = mCategoryLabels[i];
                    // This must match the line-break rule in GetOptimalHeight, or the height
                    // estimate will be wrong.
                    label = label.Trim().Replace(" ", "\r\n").Replace("+", "").Replace("-", "");

                    // Item2 is the scale at which the label was drawn. Passing in the current
                    // scale lets labels keep shrinking from one pass to the next.
                    Tuple<SizeF, float> draw = p.Graphics.DrawStringInBounds(label, font, txtbrush, labelrect, format, mLabelScaling);
                    if (draw.Item2 < minlabelScale)
                    {
                        minlabelScale = draw.Item2;
                    }
                }

                // Once shrinking has happened, a second pass is requested so that every label is
                // drawn at the common smaller scale and not just the later ones.
                if (minlabelScale < this.mLabelScaling)
                {
                    this.mLabelScaling = minlabelScale;
                    p.Repaint = true; // Force repaint to get best scaling.
                }

                // Draw the tick and go next
                p.Graphics.DrawLine(pen, pos, bounds.Top, pos, bounds.Top + this.mTickHeight);
                // Ticks sit on the boundaries between intervals, and the last one is drawn after
                // the loop, giving Count+1 ticks in all.
                pos += intervalSpacing;
            }

            // Draw a tick at the end, too
            p.Graphics.DrawLine(pen, pos, bounds.Top, pos, bounds.Top + this.mTickHeight);
        }

        /// <summary>
        /// Gets an array of x-coordinate pixel positions that the chart should use to draw vertical
        /// gridlines. [x-coordinates]
        /// </summary>
        /// <returns></returns>
        public float[] GetGridLinePositions()
        {
            // Don't draw gridlines at the beginning or end of the range.
            if (Count == 0)
            {
                // No categories means no gridlines. With one category the array below is also
                // empty.
                return new float[0];
            }
            else
            {
                float[] positions = new float[Count - 1];
                float intervalSpacing = this.IntervalSize;

                for (int i = 1; i < Count; ++i)
                {
                    // Example: with start 100, an interval of 50 and 3 categories, gridlines fall
                    // at 150 and 200.
                    positions[i - 1] = PlotRange.Start + (float)(i * intervalSpacing);
                }
                return positions;
            }
        }
    }
}
