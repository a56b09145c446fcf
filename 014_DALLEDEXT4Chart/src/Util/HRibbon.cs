using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace DALLEDEX.T4Chart.Util
{
    /// <summary>
    /// One filled piece of a ribbon: the area between the two lines where neither crosses the
    /// other. IsAlt: the second line is above the first here.
    /// </summary>
    internal class HPolygon
    {
        private readonly Point[] mPoints;

        public HPolygon(Point[] points, bool isAlt)
        {
            mPoints = points;
            IsAlt = isAlt;
            if (points.Length > 0)
            {
                int minx = points.Min(p => p.X), maxx = points.Max(p => p.X);
                int miny = points.Min(p => p.Y), maxy = points.Max(p => p.Y);
                Bounds = new Rectangle(minx, miny, Math.Max(1, maxx - minx), Math.Max(1, maxy - miny));
            }
        }

        public bool IsAlt { get; }

        public Rectangle Bounds { get; }

        public Point[] GetPolygonPoints()
        {
            return mPoints;
        }
    }

    /// <summary>
    /// The area between two lines drawn point by point (the points at one index share their x),
    /// cut into polygons where the lines cross.
    /// </summary>
    internal class HRibbon
    {
        public HRibbon(Point[] first, Point[] second)
        {
            Polygons = new List<HPolygon>();
            int n = Math.Min(first.Length, second.Length);
            if (n < 2) return;

            var upper = new List<Point> { first[0] };
            var lower = new List<Point> { second[0] };
            // screen y grows downwards: the second line is above when its y is smaller
            bool alt = second[0].Y < first[0].Y;
            for (int i = 1; i < n; i++)
            {
                bool nowAlt = second[i].Y < first[i].Y;
                if (nowAlt != alt && second[i].Y != first[i].Y)
                {
                    Point cross = Crossing(first[i - 1], first[i], second[i - 1], second[i]);
                    upper.Add(cross);
                    lower.Add(cross);
                    Close(upper, lower, alt);
                    upper = new List<Point> { cross };
                    lower = new List<Point> { cross };
                    alt = nowAlt;
                }
                upper.Add(first[i]);
                lower.Add(second[i]);
            }
            Close(upper, lower, alt);
        }

        public List<HPolygon> Polygons { get; }

        private void Close(List<Point> upper, List<Point> lower, bool alt)
        {
            if (upper.Count < 2) return;
            var pts = new List<Point>(upper);
            for (int i = lower.Count - 1; i >= 0; i--)
                pts.Add(lower[i]);
            Polygons.Add(new HPolygon(pts.ToArray(), alt));
        }

        /// <summary>
        /// Where segment a1-a2 meets segment b1-b2 (they share their x range).
        /// </summary>
        private static Point Crossing(Point a1, Point a2, Point b1, Point b2)
        {
            double da = a2.Y - a1.Y, db = b2.Y - b1.Y;
            double denom = da - db;
            double t = denom == 0 ? 0.5 : (b1.Y - a1.Y) / denom;
            t = Math.Max(0, Math.Min(1, t));
            return new Point((int)Math.Round(a1.X + t * (a2.X - a1.X)), (int)Math.Round(a1.Y + t * da));
        }
    }
}
