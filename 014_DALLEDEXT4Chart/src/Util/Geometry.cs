/*
 * Provides static 2-D helpers for chart drawing and hit testing: scaling and centring rectangles,
 * distances from a point to a segment or rectangle, segment intersection, ellipse outlines, and
 * Cohen-Sutherland clipping of a segment to a rectangle. The distance helpers are built on the
 * private Dot and Cross overloads. LineSegmentsIntersect and RectPointDist in turn call
 * LinePointDist. Most methods have Point, PointF or tuple overloads that repeat the same
 * arithmetic at a different precision. No state is kept: every method works only on its arguments.
 */
using System;
using System.Collections;
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal sealed class Geometry
    {
        // Usually used on System.Drawing.Rectangle structures.
        [Flags]
        public enum ScaleFlags
        {
            ShrinkToFit = 1,
            ExpandToFit = 2,
            /// <summary>
            /// ShrinkOrExpand equals ShrinkToFit | ExpandToFit, so the bit tests in ScaleRect
            /// accept it for both directions.
            /// </summary>
            ShrinkOrExpand = 3
        }
        
        /// <summary>
        /// The private constructor keeps the class static-only, since no member needs an instance.
        /// </summary>
        private Geometry() {  }
        
        /// <summary>
        /// Scales rect uniformly to fit inside bounds, keeping its X, Y and aspect ratio; bounds
        /// supplies only a size. A rect larger than bounds in either dimension can only shrink, and
        /// one that fits can only grow, each only when the matching flag bit is set; otherwise rect
        /// comes back unchanged. Example: 400x200 into 100x100 gives ratios 0.25 and 0.5, so the
        /// scale is 0.25 and the result is 100x50.
        /// </summary>
        public static Rectangle ScaleRect(Rectangle rect, Rectangle bounds, ScaleFlags flags)
        {
            if ((rect.Width > bounds.Width) || (rect.Height > bounds.Height))
            {
                if ((flags & ScaleFlags.ShrinkToFit) == ScaleFlags.ShrinkToFit)
                {
                    float ratio_width = (float)bounds.Width / (float)rect.Width;
                    float ratio_height = (float)bounds.Height / (float)rect.Height;
                    float scale = Math.Min(ratio_width, ratio_height);
                    return new Rectangle(rect.X, rect.Y,
                        (int)(scale * rect.Width), (int)(scale * rect.Height));
                }
                else
                {
                    return rect;
                }
            }
            else
            {
                // Reached when rect fits in both dimensions; a rect equal to bounds gives a scale
                // of 1 and keeps its size.
                if ((flags & ScaleFlags.ExpandToFit) == ScaleFlags.ExpandToFit)
                {
                    float ratio_width = (float)bounds.Width / (float)rect.Width;
                    float ratio_height = (float)bounds.Height / (float)rect.Height;
                    // The smaller ratio makes the result fit inside bounds. For example, 50x25
                    // into 100x100 gives ratios 2 and 4, so the scale is 2 and the result is
                    // 100x50.
                    float scale = Math.Min(ratio_width, ratio_height);
                    return new Rectangle(rect.X, rect.Y, 
                        (int)(scale * rect.Width), (int)(scale * rect.Height));
                }
                else
                {
                    return rect;
                }
            }
        }

        public static Rectangle CenterRectangle(Rectangle rect, Rectangle bounds)
        {
            return Rectangle.Empty;
        }

        public static Rectangle CenterRectangle(Rectangle rect, Point center)
        {
            return Rectangle.Empty;
        }

        /// <summary>
        /// Array form of the dot product of vectors AB and BC, where each argument is an {x, y}
        /// pair; a positive result means BC keeps roughly the direction of AB.
        /// </summary>
        private static int Dot(int[] A, int[] B, int[] C)
        {
            int[] AB = new int[2];
            int[] BC = new int[2];
            AB[0] = B[0]-A[0];
            AB[1] = B[1]-A[1];
            BC[0] = C[0]-B[0];
            BC[1] = C[1]-B[1];
            int dot = AB[0] * BC[0] + AB[1] * BC[1];

            return dot;
        }
        
        /// <summary>
        /// LinePointDist uses the sign of this AB · BC product: a positive value means C lies past
        /// B when going from A, so B is the nearest point of the segment.
        /// </summary>
        private static int Dot(Point A, Point B, Point C)
        {
            int[] AB = new int[2];
            int[] BC = new int[2];
            AB[0] = B.X-A.X;
            AB[1] = B.Y-A.Y;
            BC[0] = C.X-B.X;
            BC[1] = C.Y-B.Y;
            int dot = AB[0] * BC[0] + AB[1] * BC[1];

            return dot;
        }
        
        /// <summary>
        /// Float form of the same AB · BC product, used by the PointF overload of LinePointDist.
        /// </summary>
        private static float Dot(PointF A, PointF B, PointF C)
        {
            float[] AB = new float[2];
            float[] BC = new float[2];
            AB[0] = B.X-A.X;
            AB[1] = B.Y-A.Y;
            BC[0] = C.X-B.X;
            BC[1] = C.Y-B.Y;
            float dot = AB[0] * BC[0] + AB[1] * BC[1];

            return dot;
        }


        /// <summary>
        /// Returns the z component of AB × AC, which is twice the signed area of triangle ABC; zero
        /// means the three points are collinear, and the sign tells which side of line AB holds C.
        /// </summary>
        private static int Cross(int[] A, int[] B, int[] C)
        {
            int[] AB = new int[2];
            int[] AC = new int[2];
            AB[0] = B[0]-A[0];
            AB[1] = B[1]-A[1];
            AC[0] = C[0]-A[0];
            AC[1] = C[1]-A[1];
            int cross = AB[0] * AC[1] - AB[1] * AC[0];

            return cross;
        }

        /// <summary>
        /// LinePointDist divides this value by |AB| to get the perpendicular distance. Example:
        /// A=(0,0), B=(4,0), C=(1,3) gives 4*3 - 0*1 = 12, and 12 / 4 = 3.
        /// </summary>
        private static int Cross(Point A, Point B, Point C)
        {
            int[] AB = new int[2];
            int[] AC = new int[2];
            AB[0] = B.X-A.X;
            AB[1] = B.Y-A.Y;
            AC[0] = C.X-A.X;
            AC[1] = C.Y-A.Y;
            int cross = AB[0] * AC[1] - AB[1] * AC[0];

            return cross;
        }

        private static float Cross(PointF A, PointF B, PointF C)
        {
            float[] AB = new float[2];
            float[] AC = new float[2];
            AB[0] = B.X-A.X;
            AB[1] = B.Y-A.Y;
            AC[0] = C.X-A.X;
            AC[1] = C.Y-A.Y;
            float cross = AB[0] * AC[1] - AB[1] * AC[0];

            return cross;
        }

        /// <summary>
        /// Euclidean distance, computed in float and widened to double only for the square root.
        /// </summary>
        public static float Distance(Point A, Point B)
        {
            float dx = A.X - B.X;
            float dy = A.Y - B.Y;
            return (float)Math.Sqrt((double)(dx*dx+dy*dy));
        }

        public static float Distance(PointF A, PointF B)
        {
            float dx = A.X - B.X;
            float dy = A.Y - B.Y;
            return (float)Math.Sqrt((double)(dx*dx+dy*dy));
        }

        /// <summary>
        /// Returns the distance from C to the line through A and B, or to the segment AB when
        /// isSegment is true. For a segment, the sign of Dot picks the case: past B gives |BC|,
        /// before A gives |AC|, otherwise the perpendicular |Cross| / |AB|. Example: A=(0,0),
        /// B=(4,0), C=(6,3) gives Dot = 4*2 = 8 &gt; 0, so the result is |BC| = sqrt(13), about
        /// 3.61.
        /// </summary>
        public static float LinePointDist(Point A, Point B, Point C, bool isSegment)
        {
            float dist = Geometry.Distance(A, B);
            // For a zero-length segment the answer is simply |AC|, returned before the division by
            // |AB| below.
            if ((dist == 0) & isSegment)
                    return Geometry.Distance(A, C);
            double d = (Cross(A, B, C) / Geometry.Distance(A, B));
            if (isSegment)
            {
                int dot1 = Dot(A, B, C);
                if (dot1 > 0)
                    return Geometry.Distance(B, C);
                // Dot(B, A, C) is BA · AC; a positive value means C lies before A on the line from
                // B, so A is the nearest point.
                int dot2 = Dot(B, A, C);
                if (dot2 > 0)
                    return Geometry.Distance(A, C);
            }

            // Reached for an infinite line, or when C projects inside the segment; the sign of the
            // cross product is dropped.
            return (float)Math.Abs(d);
        }

        /// <summary>
        /// Float version with the same cases and the same zero-length fallback as the Point
        /// overload.
        /// </summary>
        public static float LinePointDist(PointF A, PointF B, PointF C, bool isSegment)
        {
            float dist = Geometry.Distance(A, B);
            if ((dist == 0) & isSegment)
                    return Geometry.Distance(A, C);
            double d = (Cross(A, B, C) / Geometry.Distance(A, B));
            if (isSegment)
            {
                float dot1 = Dot(A, B, C);
                if (dot1 > 0)
                    return Geometry.Distance(B, C);
                float dot2 = Dot(B, A, C);
                if (dot2 > 0)
                    return Geometry.Distance(A, C);
            }

            return (float)Math.Abs(d);
        }
        
        /// <summary>
        /// Returns the smallest distance from pt to any of the four edges, negated when rect
        /// contains pt, so a negative value means inside. Example: rect (0,0,10,10) with pt (3,5)
        /// gives edge distances 5, 3, 5 and 7, so the result is -3; pt (13,5) gives 3.
        /// </summary>
        public static float RectPointDist(RectangleF rect, PointF pt)
        {
            float dist = LinePointDist(new PointF(rect.Left, rect.Top), new PointF(rect.Right, rect.Top), pt, true);
            dist = (float)Math.Min(dist, LinePointDist(new PointF(rect.Left, rect.Top), new PointF(rect.Left, rect.Bottom), pt, true));
            dist = (float)Math.Min(dist, LinePointDist(new PointF(rect.Left, rect.Bottom), new PointF(rect.Right, rect.Bottom), pt, true));
            dist = (float)Math.Min(dist, LinePointDist(new PointF(rect.Right, rect.Top), new PointF(rect.Right, rect.Bottom), pt, true));

            // RectangleF.Contains counts the left and top edges as inside but not the right and
            // bottom ones; a point on any edge has a distance of zero either way.
            if (rect.Contains(pt))
            {
                return -1f * dist;
            }

            return dist;
        }
        
        /// <summary>
        /// Integer wrapper: it converts to float, reuses the float overload and truncates toward
        /// zero, so -3.6 becomes -3 and 2.9 becomes 2.
        /// </summary>
        public static int RectPointDist(Rectangle rect, Point pt)
        {
            RectangleF rectFl = Rectangle.Round(rect);
            PointF ptFl = new PointF(pt.X, pt.Y);
            float dist = RectPointDist(rectFl, ptFl);
            return (int)dist;
        }

        /// <summary>
        /// Returns polygon vertices around an ellipse centred at (x, y), with semi-axis a along x
        /// and b along y, rotated by angle degrees. The vertex angle steps by 360 / steps whole
        /// degrees. Example: steps=4 gives vertices at 0, 90, 180 and 270, while steps=7 steps by
        /// 51 and yields eight vertices, the last at 357. Coordinates are truncated to int.
        /// </summary>
        public static Point[] ApproximateEllipse(
            float x,
            float y,
            float a,
            float b,
            float angle,
            int steps)
        {
            // Clamping steps to 4..180 keeps the integer degree step between 90 and 2, so it never
            // becomes zero and stalls the loop.
            steps = Math.Max(4, steps);
            steps = Math.Min(180, steps);
            ArrayList approxPoints = new ArrayList();
            // The angle is negated before conversion, so with y growing downward a positive angle
            // turns the ellipse counterclockwise on screen.
            double t = -angle / 180 * Math.PI;
            double sinT = Math.Sin(t);
            double cosT = Math.Cos(t);
            for (int i = 0; i < 360; i+=(360/steps))
            {
                double aa = (double)i / 180 * Math.PI;
                double sa = Math.Sin(aa);
                double ca = Math.Cos(aa);
                var xx = x + (a * ca * cosT - b * sa * sinT);
                var yy = y + (a * ca * sinT + b * sa * cosT);
                approxPoints.Add(new Point((int)xx, (int)yy));
            }
            return (Point[])approxPoints.ToArray(typeof(Point));
        }
        
        /// <summary>
        /// Returns the direction from A to B in degrees, within -180 to 180, negating Atan2 so that
        /// with y growing downward angles count counterclockwise, matching ApproximateEllipse.
        /// Example: B=(0,-10) from the origin points up and gives -(-90) = 90; B=(10,0) gives 0.
        /// </summary>
        public static float Angle(Point A, Point B)
        {
            float dx = B.X - A.X;
            float dy = B.Y - A.Y;
            
            double rad = Math.Atan2(dy, dx);
            double deg = -rad * 180 / Math.PI;

            return (float)deg;
        }
        
        /// <summary>
        /// Segments that share an endpoint count as intersecting at once. Parallel segments count
        /// only when they are collinear and an endpoint of B lies on A. Otherwise the crossing
        /// parameters along each segment decide.
        /// </summary>
        public static bool LineSegmentsIntersect(Point A1, Point A2, Point B1, Point B2)
        {
            if (A1 == B1 || A1 == B2 || A2 == B1 || A2 == B2)
            {
                return true;
            }
            
            float x1 = (float)A1.X;
            float x2 = (float)A2.X;
            float x3 = (float)B1.X;
            float x4 = (float)B2.X;
            
            float y1 = (float)A1.Y;
            float y2 = (float)A2.Y;
            float y3 = (float)B1.Y;
            float y4 = (float)B2.Y;
            
            // Example: A1=(0,0), A2=(4,4), B1=(0,4), B2=(4,0) gives a denominator of (-4*4) -
            // (4*4) = -32 and both numerators -16, so each parameter is 0.5 and the segments cross
            // at their midpoints.
            float denominator = ((y4 - y3) * (x2 - x1)) - ((x4 - x3) * (y2 - y1));
            
            float numerator_a = ((x4 - x3) * (y1 - y3)) - ((y4 - y3) * (x1 - x3));
            float numerator_b = ((x2 - x1) * (y1 - y3)) - ((y2 - y1) * (x1 - x3));

            // A zero denominator means the directions are parallel; both numerators are then zero
            // only if the two lines coincide, and only that case goes on to the overlap check.
            if (denominator == 0)
            {
                if ((numerator_a == 0) && (numerator_b == 0))
                {
                    //lines are the same
                    if (Geometry.LinePointDist(A1, A2, B1, true) == 0 ||
                        Geometry.LinePointDist(A1, A2, B2, true) == 0)
                    {
                        return true;
                    } else {
                        return false;
                    }
                }
                //lines are parallel and maybe colinear
                return false;
            }
            
            // These become the parameters of the crossing point along A and along B. The test
            // below accepts when both lie strictly between 0 and 1.
            numerator_a /= denominator;
            numerator_b /= denominator;
        
            // if we cast these lines infinitely in both directions, they may intersect here:
            if ((numerator_a > 0 && numerator_a < 1) && (numerator_b > 0 && numerator_b < 1))
                return true;
                        
            // Because the bounds are strict, an end of one segment lying inside the other, but not
            // on one of its ends, comes here and gives false.
            return false;
        }

        /// <summary>
        /// Returns the crossing point from LineIntersect when the segments intersect, and
        /// Point.Empty otherwise; collinear overlaps make that method's denominator zero, so they
        /// also give Point.Empty.
        /// </summary>
        public static Point CalculateLineSegmentIntersection(Point A1, Point A2, Point B1, Point B2)
        {
            if (Geometry.LineSegmentsIntersect(A1, A2, B1, B2))
            {
                return Geometry.LineIntersect(A1, A2, B1, B2);
            }
            return Point.Empty;
        }

        /// <summary>
        /// Writes each line as A*x + B*y + C = 0 from its two points and solves the pair by
        /// Cramer's rule. Example: A1=(0,0), A2=(4,4), B1=(0,4), B2=(4,0) give A=4, B=-4, C=0,
        /// D=-4, E=-4, F=16 and denom=-32, so x = -64/-32 = 2 and y = -64/-32 = 2. Integer division
        /// truncates toward zero.
        /// </summary>
        public static Point LineIntersect(Point A1, Point A2, Point B1, Point B2)
        {
            int A = (A2.Y - A1.Y);
            int B = (A1.X - A2.X);
            int C = (A2.X * A1.Y) - (A1.X * A2.Y);

            int D = (B2.Y - B1.Y);
            int E = (B1.X - B2.X);
            int F = (B2.X * B1.Y) - (B1.X * B2.Y);

            int denom = (A * E) - (D * B);
            // A zero determinant means the lines are parallel or coincident, and Point.Empty
            // stands for no single answer.
            if (denom == 0)
            {
                return Point.Empty;
            }

            return new Point(
            (B * F - E * C) / denom, 
            (D * C - A * F) / denom);
        }

        /// <summary>
        /// Double-precision tuple form of the same solve; returning null for parallel lines lets
        /// callers tell that case apart from a crossing at (0, 0).
        /// </summary>
        public static (double X, double Y)? LineIntersect((double X, double Y) A1, (double X, double Y) A2, (double X, double Y) B1, (double X, double Y) B2)
        {
            double A = (A2.Y - A1.Y);
            double B = (A1.X - A2.X);
            double C = (A2.X * A1.Y) - (A1.X * A2.Y);

            double D = (B2.Y - B1.Y);
            double E = (B1.X - B2.X);
            double F = (B2.X * B1.Y) - (B1.X * B2.Y);

            double denom = (A * E) - (D * B);
            if (denom == 0)
            {
                return null;
            }

            (double, double) p2 = (
            (B * F - E * C) / denom, 
            (D * C - A * F) / denom);
            return p2;
        }
        
        /// <summary>
        /// Float form; parallel lines give PointF.Empty, and the coordinates are not rounded.
        /// </summary>
        public static PointF LineIntersect(PointF A1, PointF A2, PointF B1, PointF B2)
        {
            float A = (A2.Y - A1.Y);
            float B = (A1.X - A2.X);
            float C = (A2.X * A1.Y) - (A1.X * A2.Y);

            float D = (B2.Y - B1.Y);
            float E = (B1.X - B2.X);
            float F = (B2.X * B1.Y) - (B1.X * B2.Y);

            float denom = (A * E) - (D * B);
            if (denom == 0)
            {
                return PointF.Empty;
            }

            return new PointF((B * F - E * C) / denom, (D * C - A * F) / denom);
        }

        /// <summary>
        /// Evaluates the line through A1 and A2 at X as slope times the offset from A1.X, then
        /// rounds with ties to even. Example: A1=(0,0), A2=(10,5), X=5 gives 2.5, which rounds to
        /// 2.
        /// </summary>
        public static int LineYInterceptAt(Point A1, Point A2, int X)
        {
            float m = A2.Y - A1.Y;
            float l = A2.X - A1.X;
            float y = ((m / l) * ((float)X - A1.X)) + A1.Y;
            int yy = (int)Math.Round(y, 0);
            return yy;
        }

        /// <summary>
        /// Same formula in float, but the result is still rounded to a whole number before it is
        /// returned as a float.
        /// </summary>
        public static float LineYInterceptAt(PointF A1, PointF A2, float X)
        {
            float m = A2.Y - A1.Y;
            float l = A2.X - A1.X;
            float y = ((m / l) * (X - A1.X)) + A1.Y;
            int yy = (int)Math.Round(y, 0);
            return yy;
        }
        
        /// <summary>
        /// Returns a rectangle of rect's size whose centre is pt; the position of rect is ignored.
        /// </summary>
        public static RectangleF CenterRect(RectangleF rect, PointF pt)
        {
            var nRect = new RectangleF(
                pt.X - (rect.Width / 2f), 
                pt.Y - (rect.Height / 2f), 
                rect.Width,
                rect.Height);
            return nRect;
        }
        
        /// <summary>
        /// Half sizes are truncated, so a 5x5 rect centred on (10,10) starts at (8,8).
        /// </summary>
        public static Rectangle CenterRect(Rectangle rect, Point pt)
        {
            var nRect = new Rectangle(
                pt.X - (int)(rect.Width / 2f), 
                pt.Y - (int)(rect.Height / 2f), 
                rect.Width,
                rect.Height);
            return nRect;
        }

        /// <summary>
        /// Centres rect on the midpoint of crect, keeping the size of rect.
        /// </summary>
        public static RectangleF CenterRect(RectangleF rect, RectangleF crect)
        {
            var pt = new PointF(
                crect.X + (crect.Width / 2f), 
                crect.Y + (crect.Height / 2f));
            return CenterRect(rect, pt);
        }

        /// <summary>
        /// The centre of crect is truncated, so a crect 5 wide at X=0 gives a centre X of 2.
        /// </summary>
        public static Rectangle CenterRect(Rectangle rect, Rectangle crect)
        {
            var pt = new Point(
                crect.X + (int)(crect.Width / 2f), 
                crect.Y + (int)(crect.Height / 2f));
            return CenterRect(rect, pt);
        }

        // START Cohen-Sutherland line clipping algorithm.

        // Compute the bit code for a point (x, y) using the clip rectangle
        // bounded by top, bot, lft and rgt.

        //Cohen-Sutherland clipping algorithm clips a line from
        //P0 = (x0, y0) to  P1 = (x1, y1) against a rectangle with 
        //diagonal from (xmin, ymin) to (xmax, ymax).
        //
        //See: http://en.wikipedia.org/wiki/Cohen-Sutherland
        
        private static byte ComputeOutCode(
                double x, 
                double y, 
                double top, 
                double bot, 
                double lft, 
                double rgt)
        {
            // Zero means inside. The tests are strict, so a point exactly on rect.Right or
            // rect.Bottom counts as inside even though Rectangle.Contains leaves those edges out.
            byte code = 0x00;

            if (y < top)        // Need to clip against the top edge.
                code |= 1;
            if (y > bot)    // Need to clip against the bot edge.
                code |= 2;
            if (x > rgt)    // Need to clip against the right edge.
                code |= 4;
            if (x < lft)        // Need to clip against the left edge.
                code |= 8;

            return code;
        }

        // Clips the segment AB against the rectangle one edge at a time.
        // Returns true with the clipped end points when part of the segment
        // is visible, otherwise false with both points set to empty.
        
        public static bool ClipLineSegmentToRect(
            ref Point A, 
            ref Point B, 
            Rectangle rect)
        {
            // Works in double so that moved endpoints keep their fractions between passes; they
            // are rounded only once the segment is accepted.
            double x0 = A.X;
            double y0 = A.Y;
            double x1 = B.X;
            double y1 = B.Y;
            
            var top = rect.Top;
            var bot = rect.Bottom;
            var lft = rect.Left;
            var rgt = rect.Right;

            byte outcode0 = ComputeOutCode(x0, y0, top, bot, lft, rgt);
            byte outcode1 = ComputeOutCode(x1, y1, rect.Top, bot, lft, rgt);

            bool accept = false;
            // Each pass moves one outside endpoint onto the line of an edge it lies beyond and
            // recomputes that endpoint's code. Example: rect (0,0,10,10), A=(-5,5), B=(5,5) give
            // codes 8 and 0; the left branch moves A to (0,5), its code becomes 0, and (0,5)-(5,5)
            // is accepted.
            while (true) 
            {
                if ((outcode0 | outcode1) == 0x00) {
                    // Bitwise OR is 0. Trivially accept and get out of loop
                    accept = true;
                    break;
                } else if ((outcode0 & outcode1) != 0x00) {
                    // Bitwise AND is not 0. Trivially reject and get out of loop
                    break;
                }

                // Failed both tests, so calculate the line segment to clip
                // from an outside point to an intersection with clip edge
                double x = 0;
                double y = 0;

                // At least one endpoint is outside the clip rectangle; pick it.
                byte outcodeOut = (outcode0 != 0x00) ? outcode0 : outcode1;

                // Now we move outside point to intersection point to clip
                // and get ready for next pass.
                if ((outcodeOut & 1) != 0) // point is above the clip rectangle
                {
                    // The divisor is nonzero in every branch: the chosen endpoint lies beyond the
                    // edge and the other endpoint does not, because a shared bit would already
                    // have rejected the segment.
                    x = x0 + (x1 - x0) * (top - y0) / (y1 - y0);
                    y = top;
                }
                else if ((outcodeOut & 2) != 0) // point is below the clip rectangle
                {
                    // V=Yc=ya+(xa-xc)(Ya-Yb)/(Xa-Xb)
                    x = x0 + (x1 - x0) * (bot - y0) / (y1 - y0);
                    y = bot;
                }
                else if ((outcodeOut & 4) != 0) // point is to the right of clip rectangle
                {
                    // U=Xc=xa+(ya-yc)(xa-xb)/(ya-yb)
                    y = y0 + (y1 - y0) * (rgt - x0) / (x1 - x0);
                    x = rect.Right;
                }
                else if ((outcodeOut & 8) != 0) // point is to the left of clip rectangle
                {
                    y = y0 + (y1 - y0) * (lft - x0) / (x1 - x0);
                    x = lft;
                }                    
                
                // Now we move outside point to intersection point to clip
                // and get ready for next pass.
                if (outcodeOut == outcode0) 
                {
                    x0 = x;
                    y0 = y;
                    outcode0 = ComputeOutCode(x0, y0, rect.Top,
                                    rect.Bottom, lft, rect.Right);
                } 
                else 
                {
                    x1 = x;
                    y1 = y;
                    outcode1 = ComputeOutCode(x1, y1, rect.Top,
                                    rect.Bottom, lft, rect.Right);
                }
            } // end while loop
            
            // Rounding away from zero puts a clipped end at 2.5 on 3, not on the even 2 that plain
            // Math.Round would give.
            if (accept) {
                A = new Point(
                    Convert.ToInt32(Math.Round(x0, MidpointRounding.AwayFromZero)),
                    Convert.ToInt32(Math.Round(y0, MidpointRounding.AwayFromZero)));
                B = new Point(
                    Convert.ToInt32(Math.Round(x1, MidpointRounding.AwayFromZero)),
                    Convert.ToInt32(Math.Round(y1, MidpointRounding.AwayFromZero)));
                return true;
            }

            A = Point.Empty;
            B = Point.Empty;
            return false;
        }
        // END Cohen-Sutherland line clipping algorithm.
    }
}
