using System;
using System.Drawing;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The rectangles of one bar-chart panel: two value scales, the time scale, the bounding and
    /// plot areas, the bid and offer order margins and the two scale buttons. The panel computes
    /// them from (0,0); setting Origin moves every rectangle to the panel's place on the chart.
    /// </summary>
    public class BarChartLayout : ICloneable
    {
        private PointF mOrigin = PointF.Empty;

        public BarChartLayout(RectangleF valueScale1Rect, RectangleF valueScale2Rect, RectangleF timeScaleRect,
                              RectangleF boundingRect, RectangleF plotAreaRect, RectangleF offerMarginRect, RectangleF bidMarginRect)
        {
            ValueScale1Rect = valueScale1Rect;
            ValueScale2Rect = valueScale2Rect;
            TimeScaleRect = timeScaleRect;
            BoundingRect = boundingRect;
            PlotAreaRect = plotAreaRect;
            OfferMarginRect = offerMarginRect;
            BidMarginRect = bidMarginRect;
        }

        public RectangleF ValueScale1Rect { get; set; }
        public RectangleF ValueScale2Rect { get; set; }
        public RectangleF TimeScaleRect { get; set; }
        public RectangleF BoundingRect { get; set; }
        public RectangleF PlotAreaRect { get; set; }
        public RectangleF OfferMarginRect { get; set; }
        public RectangleF BidMarginRect { get; set; }
        public RectangleF ScaleResetButtonRect { get; set; }
        public RectangleF PriceScaleAutoToggleRect { get; set; }

        public PointF Origin
        {
            get { return mOrigin; }
            set
            {
                float dx = value.X - mOrigin.X, dy = value.Y - mOrigin.Y;
                mOrigin = value;
                if (dx == 0 && dy == 0) return;
                ValueScale1Rect = Move(ValueScale1Rect, dx, dy);
                ValueScale2Rect = Move(ValueScale2Rect, dx, dy);
                TimeScaleRect = Move(TimeScaleRect, dx, dy);
                BoundingRect = Move(BoundingRect, dx, dy);
                PlotAreaRect = Move(PlotAreaRect, dx, dy);
                OfferMarginRect = Move(OfferMarginRect, dx, dy);
                BidMarginRect = Move(BidMarginRect, dx, dy);
                ScaleResetButtonRect = Move(ScaleResetButtonRect, dx, dy);
                PriceScaleAutoToggleRect = Move(PriceScaleAutoToggleRect, dx, dy);
            }
        }

        private static RectangleF Move(RectangleF r, float dx, float dy)
        {
            // an empty rectangle (a hidden time scale or margin) stays empty; a hidden value scale
            // (no width) keeps its height and moves, as its scale's pixel range follows it
            if (r == RectangleF.Empty) return r;
            r.Offset(dx, dy);
            return r;
        }

        public object Clone()
        {
            return MemberwiseClone();
        }
    }
}
