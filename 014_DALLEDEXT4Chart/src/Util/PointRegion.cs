/*
 * Hit-test regions for single chart points, integer and float. Each reports a hit when the mouse
 * lies less than 4 pixels from the stored point by Geometry.Distance, and exposes a value and tag
 * for the caller.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal class PointRegion<T, R> : IObjectRegion<T, R>
    {
        /// <summary>
        /// Radius of the round hit area. For example, point (10, 10) and mouse (13, 12) are about
        /// 3.6 apart, which is a hit, while (14, 10), exactly 4 away, is not.
        /// </summary>
        const float size = 4;
        public readonly Point Point;
        private readonly T mValue;
        private readonly R mTag;


        public PointRegion(Point p, T value, R tag)
        {
            Point = p;
            mValue = value;
            mTag = tag;
        }

        public bool HitTest(int x, int y)
        {
            var d = Geometry.Distance(Point, new Point(x, y));
            return (d < size);
        }

        public T Value { get { return mValue; } }
        public R Tag { get { return mTag; } }
    }

    internal class PointFRegion<T, R>: IObjectRegion<T, R>
    {
        const float size = 4;
        public readonly PointF Point;
        private readonly T mValue;
        private readonly R mTag;


        public PointFRegion(Point p, T value, R tag)
        {
            Point = p;
            mValue = value;
            mTag = tag;
        }
        public bool HitTest(int x, int y)
        {
            var d = Geometry.Distance(Point, new PointF(x, y));
            return (d < size);
        }

        public T Value { get { return mValue; } }
        public R Tag { get { return mTag; } }
    }
}
