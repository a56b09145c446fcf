/*
 * Hit-test regions for straight line segments on a chart, in integer and float coordinates, each
 * carrying a value and a tag of caller-chosen types. A mouse position counts as a hit when
 * Geometry.LinePointDist puts it within the fixed tolerance of the segment between the two stored
 * points.
 */
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal class LineRegion<T, R>: IObjectRegion<T, R>
    {
        /// <summary>
        /// Tolerance in pixels. The comparison is strict, so a point 3.9 away hits and one exactly
        /// 4 away does not.
        /// </summary>
        const float size = 4;
        public readonly Point Point1;
        public readonly Point Point2;
        private readonly T mValue;
        private readonly R mTag;

        public LineRegion(Point p1, Point p2, T value, R tag)
        {
            Point1 = p1;
            Point2 = p2;
            mValue = value;
            mTag = tag;
        }

        public LineRegion(int x1, int y1, int x2, int y2, T value, R tag)
        {
            Point1 = new Point(x1, y1);
            Point2 = new Point(x2, y2);
            mValue = value;
            mTag = tag;
        }

        public bool HitTest(int x, int y)
        {
            float d = Geometry.LinePointDist(Point1, Point2, new Point(x, y), true);
            return (d < size);
        }

        public T Value { get { return mValue; } }
        public R Tag { get { return mTag; } }
    }

    internal class LineFRegion<T, R> : IObjectRegion<T, R>
    {
        const float size = 4;
        public readonly PointF Point1;
        public readonly PointF Point2;
        private readonly T mValue;
        private readonly R mTag;

        public LineFRegion(PointF p1, PointF p2, T value, R tag)
        {
            Point1 = p1;
            Point2 = p2;
            mValue = value;
            mTag = tag;
        }

        public LineFRegion(float x1, float y1, float x2, float y2, T value, R tag)
        {
            Point1 = new PointF(x1, y1);
            Point2 = new PointF(x2, y2);
            mValue = value;
            mTag = tag;
        }

        public bool HitTest(int x, int y)
        {
            // Integer mouse coordinates are widened to a PointF so the distance is measured
            // against the float endpoints.
            float d = Geometry.LinePointDist(Point1, Point2, new PointF(x, y), true);
            return (d < size);
        }

        public T Value { get { return mValue; } }
        public R Tag { get { return mTag; } }
    }
}
