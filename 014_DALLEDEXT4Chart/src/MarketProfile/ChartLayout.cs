/*
 * Keeps the screen rectangles for a chart's two price scales, time scale, timeline, plot area and
 * scale-reset button, each stored relative to a shared origin. Getters return a copy shifted by
 * the origin, but setters store the value as given. Moving the origin therefore moves every region
 * at once. Clone copies all six rectangles and the origin.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Chart.MarketProfile
{
    internal sealed class ChartLayout : ICloneable
    {
        public ChartLayout(RectangleF pricescale1rect, RectangleF pricescale2rect, RectangleF timescalerect,
            RectangleF timelinerect, RectangleF plotarerect)
        {
            mPriceScale1Rect = pricescale1rect;
            mPriceScale2Rect = pricescale2rect;
            mTimeScaleRect = timescalerect;
            mTimelineRect = timelinerect;
            mPlotAreaRect = plotarerect;
        }

        public PointF Origin
        {
            get { return mOrigin; }
            set { mOrigin = value; }
        }

        public RectangleF PriceScale1Rect
        {
            get
            {
                // RectangleF is a struct, so Offset shifts only this local copy and leaves the
                // field unchanged. With origin (10,20) and a stored rect at (0,0), the caller gets
                // (10,20).
                RectangleF scrected = mPriceScale1Rect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            // Takes origin-relative coordinates. Assigning a value read from the getter adds the
            // origin again, so (10,20) would read back as (20,40).
            set { mPriceScale1Rect = value; }
        }

        public RectangleF PriceScale2Rect
        {
            get
            {
                RectangleF scrected = mPriceScale2Rect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            set { mPriceScale2Rect = value; }
        }

        public RectangleF TimeScaleRect
        {
            get
            {
                RectangleF scrected = mTimeScaleRect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            set { mTimeScaleRect = value; }
        }

        public RectangleF TimelineRect
        {
            get
            {
                RectangleF scrected = mTimelineRect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            set { mTimelineRect = value; }
        }

        public RectangleF PlotAreaRect
        {
            get
            {
                RectangleF scrected = mPlotAreaRect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            set { mPlotAreaRect = value; }
        }

        public RectangleF ScaleResetButtonRect
        {
            get
            {
                // The constructor never sets this, so it stays RectangleF.Empty until assigned and
                // returns a zero-size rectangle at the origin.
                RectangleF scrected = mScaleResetButtonRect;
                scrected.Offset(mOrigin);
                return scrected;
            }
            set { mScaleResetButtonRect = value; }
        }

        #region IClonable implemenation
        public object Clone()
        {
            ChartLayout new_layout = new ChartLayout(mPriceScale1Rect, mPriceScale2Rect, mTimeScaleRect,
                mTimelineRect, mPlotAreaRect);
            // The constructor takes neither the origin nor the button rectangle. Without these two
            // lines the clone would sit at (0,0) with an empty button.
            new_layout.mOrigin = this.mOrigin;
            new_layout.mScaleResetButtonRect = this.mScaleResetButtonRect;

            return new_layout;
        }
        #endregion

        public RectangleF mPriceScale1Rect;
        public RectangleF mPriceScale2Rect;
        public RectangleF mTimeScaleRect;
        public RectangleF mTimelineRect;
        public RectangleF mPlotAreaRect;
        public RectangleF mScaleResetButtonRect = RectangleF.Empty;
        public PointF mOrigin = new PointF(0.0f, 0.0f);
    }
}
