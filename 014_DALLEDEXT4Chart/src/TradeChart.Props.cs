/*
 * Bundles the layout, the visible time and value ranges, the time scale, two value scales and
 * their scroller parameters into one holder, all set only in the constructor. It also classifies a
 * screen point into a chart region. The rectangle properties forward to the BarChartLayout on each
 * access instead of keeping their own copies. GetPointRegion tests the plot area first, carving
 * out the bid and offer submit margins. It then tests the two scale buttons, the time scale and
 * the two value scales, in that order, and falls back to None.
 */
using System;
using System.ComponentModel.Composition;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using Newtonsoft.Json;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Performance;
using DALLEDEX.T4Grid.Drawing;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// ChartParameters
    /// 
    /// Simple holder for properties set at the window level.
    /// </summary>
    class ChartParameters
    {
        #region Private Members

        /// <summary>
        /// The source of every rectangle property and of the hit tests; rectangles are read from it
        /// each time they are asked for.
        /// </summary>
        private BarChartLayout mChartLayout;
        private TimeRange mTimeRange;					    // The range of visible data.
        private Range<double> mValueRange;				    // The dollar range of the data.
        private TimeScale mTimeScale;						// Our scale object for mapping values to pixels.
        private IValueScale mValueScale1, mValueScale2;

        private TimeScale.ScrollerParams mTimeScrollerParams;
        private PriceScale.ScrollerParams mValueScrollerParams1;
        private PriceScale.ScrollerParams mValueScrollerParams2;

        #endregion

        #region Constructur & Destructor

        /// <summary>
        /// Stores the arguments as given, with no null checks. The scroller parameters come before
        /// the value scales in the parameter list, though the fields are assigned in a different
        /// order.
        /// </summary>
        public ChartParameters(BarChartLayout chartlayout, TimeRange plotrange, Range<double> valuerange, TimeScale timescale, TimeScale.ScrollerParams timescrollparams, PriceScale.ScrollerParams valuescrollerparams1, PriceScale.ScrollerParams valuescrollerparams2, IValueScale valuescale1, IValueScale valuescale2)
        {
            mChartLayout = chartlayout;
            mTimeRange = plotrange;
            mValueRange = valuerange;
            mTimeScale = timescale;
            mTimeScrollerParams = timescrollparams;

            mValueScrollerParams1 = valuescrollerparams1;
            mValueScrollerParams2 = valuescrollerparams2;

            mValueScale1 = valuescale1;
            mValueScale2 = valuescale2;
        }

        #endregion

        #region Properties

        public BarChartLayout ChartLayout
        {
            get { return mChartLayout; }
        }

        /// <summary>
        /// This and the next three properties pass straight through to the layout. PlotRect maps to
        /// the layout's PlotAreaRect.
        /// </summary>
        public RectangleF TimeScaleRect
        {
            get { return mChartLayout.TimeScaleRect; }
        }

        public RectangleF ValueScale1Rect
        {
            get { return mChartLayout.ValueScale1Rect; }
        }

        public RectangleF ValueScale2Rect
        {
            get { return mChartLayout.ValueScale2Rect; }
        }

        public RectangleF PlotRect
        {
            get { return mChartLayout.PlotAreaRect; }
        }

        /// <summary>
        /// Returns the plotrange argument, which is the visible time range.
        /// </summary>
        public TimeRange PlotRange
        {
            get { return mTimeRange; }
        }

        public TimeScale TimeScale
        {
            get { return mTimeScale; }
        }

        public TimeScale.ScrollerParams TimeScrollerParams
        {
            get { return mTimeScrollerParams; }
        }

        public PriceScale.ScrollerParams ValueScrollerParams1
        {
            get { return mValueScrollerParams1; }
        }

        public PriceScale.ScrollerParams ValueScrollerParams2
        {
            get { return mValueScrollerParams2; }
        }

        public IValueScale ValueScale1
        {
            get { return mValueScale1; }
        }

        public IValueScale ValueScale2
        {
            get { return mValueScale2; }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Order decides overlaps. The plot area beats every scale, and the time scale beats both
        /// value scales. For example, a point outside the bounding rectangle that lies in both
        /// TimeScaleRect and ValueScale1Rect returns TimeScale.
        /// </summary>
        public ChartRegion GetPointRegion(PointF pt)
        {
            // Points inside the bounding rectangle are classed here unless they fall on a scale
            // button, which the later tests report.
            if (mChartLayout.BoundingRect.Contains(pt) && !mChartLayout.ScaleResetButtonRect.Contains(pt)
                && !mChartLayout.PriceScaleAutoToggleRect.Contains(pt))
            {
                // Empty margin rectangles are skipped, so a chart without submit margins classes
                // those points as PlotArea. If both margins contain the point, the bid margin
                // wins.
                if (!mChartLayout.BidMarginRect.IsEmpty && mChartLayout.BidMarginRect.Contains(pt))
                {
                    return ChartRegion.BidSubmitMargin;
                }
                else if (!mChartLayout.OfferMarginRect.IsEmpty && mChartLayout.OfferMarginRect.Contains(pt))
                {
                    return ChartRegion.OfferSubmitMargin;
                }
                else
                {
                    return ChartRegion.PlotArea;
                }
            }
            else if (mChartLayout.ScaleResetButtonRect.Contains(pt))
            {
                // Reached for a point on the reset button whether or not it lies inside the
                // bounding rectangle.
                return ChartRegion.ScaleResetButton;
            }
            else if (mChartLayout.PriceScaleAutoToggleRect.Contains(pt))
            {
                return ChartRegion.PriceScaleAutoToggleButton;
            }
            else if (mChartLayout.TimeScaleRect.Contains(pt))
            {
                // Only points outside the bounding rectangle and off both buttons get this far.
                return ChartRegion.TimeScale;
            }
            else if (mChartLayout.ValueScale1Rect.Contains(pt))
            {
                return ChartRegion.ValueScale1;
            }
            else if(mChartLayout.ValueScale2Rect.Contains(pt))
            {
                return ChartRegion.ValueScale2;
            }
            else return ChartRegion.None;
        }

        #endregion
    }
}
