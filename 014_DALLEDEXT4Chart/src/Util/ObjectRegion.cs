/*
 * Defines hit-test regions for drawn chart elements: points, line segments and rectangles, in int
 * and float coordinates, each tied to an object or typed value. HitTest takes int coordinates and
 * answers whether they fall within a tolerance; Item or Value then gives the associated object.
 * Points and lines measure distance through Geometry, while rectangles are inflated by a margin
 * and tested with Contains. The non-generic classes use a fixed tolerance of 4, and the generic
 * line and rectangle classes take a margin that defaults to 4.
 */
using System.Drawing;
using System.Runtime.CompilerServices;

namespace DALLEDEX.T4Chart.Util
{

    internal class PointRegion : IObjectRegion
    {
        public readonly Point Point;
        /// <summary>
        /// Stays null unless the two-argument constructor supplies it.
        /// </summary>
        private readonly object mItem = null;

        public PointRegion(Point p)
        {
            Point = p;
        }
        public PointRegion(Point p, object item)
        {
            Point = p;
            mItem = item;
        }

        /// <summary>
        /// Hits only when the distance is strictly below 4: an offset of (3, 2) is about 3.61 and
        /// hits, while (3, 3) is about 4.24 and misses.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            float dist = Geometry.Distance(Point, new Point(x, y));
            return (dist < 4f);
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }

    internal class PointFRegion : IObjectRegion
    {
        public readonly PointF Point;
        private readonly object mItem = null;

        /// <summary>
        /// Both constructors take an int Point and widen it to PointF, so the stored position is
        /// always whole-numbered.
        /// </summary>
        public PointFRegion(Point p)
        {
            Point = p;
        }
        public PointFRegion(Point p, object item)
        {
            Point = p;
            mItem = item;
        }

        /// <summary>
        /// The click is widened to float and compared against the same strict radius of 4 as
        /// PointRegion.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            float dist = Geometry.Distance(Point, new PointF((float)x, (float)y));
            return (dist < 4f);
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }

    internal class LineRegion : IObjectRegion
    {
        public readonly Point Point1;
        public readonly Point Point2;
        private readonly object mItem = null;

        public LineRegion(Point p1, Point p2)
        {
            Point1 = p1;
            Point2 = p2;
        }
        public LineRegion(Point p1, Point p2, object item)
        {
            Point1 = p1;
            Point2 = p2;
            mItem = item;
        }
        /// <summary>
        /// Item stays null with this overload, as with the two-point constructor without an item.
        /// </summary>
        public LineRegion(int x1, int y1, int x2, int y2)
        {
            Point1 = new Point(x1, y1);
            Point2 = new Point(x2, y2);
        }
        public LineRegion(int x1, int y1, int x2, int y2, object item)
        {
            Point1 = new Point(x1, y1);
            Point2 = new Point(x2, y2);
            mItem = item;
        }

        /// <summary>
        /// Measures distance to the segment, not to the infinite line, so clicks beyond an end are
        /// judged by their distance to that end. For (0,0)-(10,0), a click at (5,3) hits and one at
        /// (15,0) misses.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            float dist = Geometry.LinePointDist(Point1, Point2, new Point(x, y), true);
            return (dist < 4f);
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }

    internal class LineFRegion : IObjectRegion
    {
        public readonly PointF Point1;
        public readonly PointF Point2;
        private readonly object mItem = null;

        public LineFRegion(PointF p1, PointF p2)
        {
            Point1 = p1;
            Point2 = p2;
        }
        public LineFRegion(PointF p1, PointF p2, object item)
        {
            Point1 = p1;
            Point2 = p2;
            mItem = item;
        }
        public LineFRegion(float x1, float y1, float x2, float y2)
        {
            Point1 = new PointF(x1, y1);
            Point2 = new PointF(x2, y2);
        }
        public LineFRegion(float x1, float y1, float x2, float y2, object item)
        {
            Point1 = new PointF(x1, y1);
            Point2 = new PointF(x2, y2);
            mItem = item;
        }

        /// <summary>
        /// The int click is widened to PointF and tested against the float segment with the same
        /// limit of 4.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            
            float dist = Geometry.LinePointDist(Point1, Point2, new PointF(x, y), true);
            return (dist < 4f);
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }

    internal class RectRegion : IObjectRegion
    {
        public readonly Rectangle Rect;
        private readonly object mItem = null;

        public RectRegion(Rectangle rect)
        {
            Rect = rect;
        }
        public RectRegion(Rectangle rect, object item)
        {
            Rect = rect;
            mItem = item;
        }
        /// <summary>
        /// x2 and y2 go to the Rectangle constructor as width and height, so the region spans from
        /// (x1, y1) to (x1 + x2, y1 + y2).
        /// </summary>
        public RectRegion(int x1, int y1, int x2, int y2)
        {
            Rect = new Rectangle(x1, y1, x2, y2);
        }
        public RectRegion(int x1, int y1, int x2, int y2, object item)
        {
            Rect = new Rectangle(x1, y1, x2, y2);
            mItem = item;
        }

        /// <summary>
        /// Grows Rect by 4 on every side before Contains, so a 10x10 rect at (0,0) accepts x from
        /// -4 to 13, since the right and bottom edges of the grown rectangle are excluded.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            int m = 4;
            var rect = new Rectangle(Rect.X - m, Rect.Y - m, Rect.Width + (2 * m), Rect.Height + (2 * m));
            return rect.Contains(new Point(x, y));
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }

    internal class RectFRegion : IObjectRegion
    {
        public readonly RectangleF Rect;
        private readonly object mItem = null;

        public RectFRegion(RectangleF rect)
        {
            Rect = rect;
        }
        public RectFRegion(RectangleF rect, object item)
        {
            Rect = rect;
            mItem = item;
        }
        /// <summary>
        /// As in RectRegion, x2 and y2 become the width and height.
        /// </summary>
        public RectFRegion(float x1, float y1, float x2, float y2)
        {
            Rect = new RectangleF(x1, y1, x2, y2);
        }
        public RectFRegion(float x1, float y1, float x2, float y2, object item)
        {
            Rect = new RectangleF(x1, y1, x2, y2);
            mItem = item;
        }

        /// <summary>
        /// Same inflation by 4 in float; Contains accepts points up to, but not on, the grown right
        /// and bottom edges.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            int m = 4;
            var rect = new RectangleF(Rect.X - m, Rect.Y - m, Rect.Width + (2 * m), Rect.Height + (2 * m));
            return rect.Contains(new PointF(x, y));
        }

        public object Item
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mItem; }
        }
    }
    
    /// <summary>
    /// Typed form of PointRegion: Value replaces the untyped Item, and the hit radius stays fixed
    /// at 4.
    /// </summary>
    internal class PointRegion<T> : IObjectRegion<T>
    {
        public readonly Point Point;
        private readonly T mValue;

        public PointRegion(Point p, T value)
        {
            Point = p;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            float dist = Geometry.Distance(Point, new Point(x, y));
            return (dist < 4f);
        }

        public T Value
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mValue; }
        }
    }

    internal class PointFRegion<T> : IObjectRegion<T>
    {
        public readonly PointF Point;
        private readonly T mValue;

        /// <summary>
        /// As in PointFRegion, the constructor takes an int Point and widens it to PointF.
        /// </summary>
        public PointFRegion(Point p, T value)
        {
            Point = p;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            float dist = Geometry.Distance(Point, new PointF((float)x, (float)y));
            return (dist < 4f);
        }

        public T Value
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mValue; }
        }
    }

    internal class LineRegion<T> : IObjectRegion<T>
    {
        public readonly Point Point1;
        public readonly Point Point2;
        /// <summary>
        /// Hit tolerance for the segment: 4 unless a constructor is given marg.
        /// </summary>
        private readonly int mMargin;
        private readonly T mValue;

        public LineRegion(Point p1, Point p2, T value)
        {
            Point1 = p1;
            Point2 = p2;
            mMargin = 4;
            mValue = value;
        }
        public LineRegion(Point p1, Point p2, int marg, T value)
        {
            Point1 = p1;
            Point2 = p2;
            mMargin = marg;
            mValue = value;
        }
        public LineRegion(int x1, int y1, int x2, int y2, T value)
        {
            Point1 = new Point(x1, y1);
            Point2 = new Point(x2, y2);
            mMargin = 4;
            mValue = value;
        }
        public LineRegion(int x1, int y1, int x2, int y2, int marg, T value)
        {
            Point1 = new Point(x1, y1);
            Point2 = new Point(x2, y2);
            mMargin = marg;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            float dist = Geometry.LinePointDist(Point1, Point2, new Point(x, y), true);
            // The float distance is compared with the int margin; a margin of zero or less never
            // hits, because the distance is not negative.
            return (dist < mMargin);
        }

        public T Value
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mValue; }
        }
    }

    internal class LineFRegion<T> : IObjectRegion<T>
    {
        public readonly PointF Point1;
        public readonly PointF Point2;
        private readonly float mMargin;
        private readonly T mValue;

        public LineFRegion(PointF p1, PointF p2, T value)
        {
            Point1 = p1;
            Point2 = p2;
            mMargin = 4f;
            mValue = value;
        }
        public LineFRegion(PointF p1, PointF p2, float marg, T value)
        {
            Point1 = p1;
            Point2 = p2;
            mMargin = marg;
            mValue = value;
        }
        public LineFRegion(float x1, float y1, float x2, float y2, T value)
        {
            Point1 = new PointF(x1, y1);
            Point2 = new PointF(x2, y2);
            mMargin = 4f;
            mValue = value;
        }
        public LineFRegion(float x1, float y1, float x2, float y2, float marg, T value)
        {
            Point1 = new PointF(x1, y1);
            Point2 = new PointF(x2, y2);
            mMargin = marg;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            // Same segment test in float, using the stored float margin.
            float dist = Geometry.LinePointDist(Point1, Point2, new PointF(x, y), true);
            return (dist < mMargin);
        }

        public T Value
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mValue; }
        }
    }

    internal class RectRegion<T> : IObjectRegion<T>
    {
        public readonly Rectangle Rect;
        /// <summary>
        /// Amount added on every side of Rect before Contains: 4 unless a margin is passed in.
        /// </summary>
        public readonly int mMargin;
        private readonly T mValue;

        public RectRegion(Rectangle rect, T value)
        {
            Rect = rect;
            mMargin = 4;
            mValue = value;
        }
        public RectRegion(Rectangle rect, int margin, T value)
        {
            Rect = rect;
            mMargin = margin;
            mValue = value;
        }
        /// <summary>
        /// Builds an sz-by-sz square centred on (x, y); halving truncates, so sz=5 gives a rect
        /// starting at (x-2, y-2) with width 5.
        /// </summary>
        public RectRegion(int x, int y, int sz, T value)
        {
            int ci = sz / 2;
            Rect = new Rectangle(x - ci, y - ci, sz, sz);
            mMargin = 4;
            mValue = value;
        }
        /// <summary>
        /// Here too, x2 and y2 are the width and height, not a second corner.
        /// </summary>
        public RectRegion(int x1, int y1, int x2, int y2, T value)
        {
            Rect = new Rectangle(x1, y1, x2, y2);
            mMargin = 4;
            mValue = value;
        }

        public bool HitTest(int x, int y)
        {
            // A negative margin shrinks the tested area instead; for example, margin -2 on a 10x10
            // rect leaves a 6x6 core.
            var rect = new Rectangle(Rect.X - mMargin, Rect.Y - mMargin, Rect.Width + (2 * mMargin), Rect.Height + (2 * mMargin));
            return rect.Contains(new Point(x, y));
        }

        public T Value
        {
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            get { return mValue; }
        }
    }
}
