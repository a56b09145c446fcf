/*
 * Rectangular hit-test region in float coordinates holding one value. Its test area is the stored
 * rectangle grown outward by a margin on every side.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal class RectFRegion<T> : IObjectRegion<T>
    {
        public readonly RectangleF Rect;
        public readonly float mMargin;
        private readonly T mValue;

        public RectFRegion(RectangleF rect, T value)
        {
            Rect = rect;
            // Constructors without a margin argument default it to 4.
            mMargin = 4;
            mValue = value;
        }
        public RectFRegion(RectangleF rect, float margin, T value)
        {
            Rect = rect;
            mMargin = margin;
            mValue = value;
        }
        public RectFRegion(float x, float y, float sz, T value)
        {
            // Centres a square of side sz on (x, y): sz 6 at (10, 10) spans (7, 7) to (13, 13).
            var a = sz / 2;
            Rect = new RectangleF(x - a, y - a, sz, sz);
            mMargin = 4;
            mValue = value;
        }

        public RectFRegion(float x1, float y1, float x2, float y2, T value)
        {
            Rect = new RectangleF(x1, y1, x2, y2);
            mMargin = 4;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            // Grows the rectangle by the margin on each side, so width and height each gain twice
            // the margin.
            RectangleF rect = new RectangleF()
            {
                X = (Rect.X - mMargin),
                Y = (Rect.Y - mMargin),
                Width = (Rect.Width + 2 * mMargin),
                Height = (Rect.Height + 2 * mMargin)

            };
            return rect.Contains(new PointF(x, y));
        }

        public T Value { get { return mValue; } }
    }
}
