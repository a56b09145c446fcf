// Stand-in for the ALGLIB numerical library (not served): the one-dimensional spline and
// polynomial routines that DALLEDEX.APIPlus's volatility calculators call, computed for real,
// with ALGLIB's names and call forms.
using System;

namespace T4.AlgorithmLib
{
    public static class alglib
    {
        /// <summary>A piecewise cubic Hermite curve through the knots (linear when built linear).</summary>
        public class spline1dinterpolant
        {
            internal double[] x;
            internal double[] y;
            internal double[] d;
            internal bool linear;
        }

        /// <summary>A polynomial, kept as power-basis coefficients of (t - center) / scale.</summary>
        public class barycentricinterpolant
        {
            internal double[] c;
            internal double center;
            internal double scale;
        }

        public class polynomialfitreport
        {
            public double rmserror;
            public double avgerror;
            public double maxerror;
        }

        /// <summary>
        /// Too few points or arrays of different lengths throw ArgumentException here, whereas
        /// ALGLIB reports such argument errors with its own alglibexception, so a caller catching
        /// that type would miss these.
        /// </summary>
        static void Check(double[] x, double[] y, int min)
        {
            if (x == null || y == null) throw new ArgumentNullException();
            if (x.Length != y.Length) throw new ArgumentException("x and y differ in length");
            if (x.Length < min) throw new ArgumentException("too few points");
        }

        // Sorted copies, ALGLIB sorts the points too; equal abscissas are not allowed.
        static void Sorted(double[] x, double[] y, out double[] xs, out double[] ys)
        {
            xs = (double[])x.Clone();
            ys = (double[])y.Clone();
            Array.Sort(xs, ys);
            for (int i = 1; i < xs.Length; i++)
                if (xs[i] == xs[i - 1]) throw new ArgumentException("equal x values");
        }

        public static void spline1dbuildlinear(double[] x, double[] y, out spline1dinterpolant c)
        {
            Check(x, y, 2);
            double[] xs, ys;
            Sorted(x, y, out xs, out ys);
            c = new spline1dinterpolant { x = xs, y = ys, d = new double[xs.Length], linear = true };
        }

        /// <summary>Natural cubic spline (second derivative zero at both ends).</summary>
        public static void spline1dbuildcubic(double[] x, double[] y, out spline1dinterpolant c)
        {
            Check(x, y, 2);
            double[] xs, ys;
            Sorted(x, y, out xs, out ys);
            int n = xs.Length;
            double[] d = new double[n];
            if (n == 2)
            {
                d[0] = d[1] = (ys[1] - ys[0]) / (xs[1] - xs[0]);
            }
            else
            {
                // Tridiagonal system for the first derivatives.
                double[] a = new double[n], b = new double[n], cc = new double[n], r = new double[n];
                double h0 = xs[1] - xs[0];
                // The first row, 2·d0 + d1 = 3·slope, makes the second derivative zero at the left
                // end (and the last row does the same at the right). ALGLIB's call without
                // boundary arguments builds a parabolically terminated spline instead (d0 + d1 =
                // 2·slope), so values near the ends differ from the library's.
                b[0] = 2; cc[0] = 1; r[0] = 3 * (ys[1] - ys[0]) / h0;
                for (int i = 1; i < n - 1; i++)
                {
                    double hl = xs[i] - xs[i - 1], hr = xs[i + 1] - xs[i];
                    a[i] = hr; b[i] = 2 * (hl + hr); cc[i] = hl;
                    r[i] = 3 * (hr * (ys[i] - ys[i - 1]) / hl + hl * (ys[i + 1] - ys[i]) / hr);
                }
                double hn = xs[n - 1] - xs[n - 2];
                a[n - 1] = 1; b[n - 1] = 2; r[n - 1] = 3 * (ys[n - 1] - ys[n - 2]) / hn;
                for (int i = 1; i < n; i++)
                {
                    double m = a[i] / b[i - 1];
                    b[i] -= m * cc[i - 1];
                    r[i] -= m * r[i - 1];
                }
                d[n - 1] = r[n - 1] / b[n - 1];
                for (int i = n - 2; i >= 0; i--) d[i] = (r[i] - cc[i] * d[i + 1]) / b[i];
            }
            c = new spline1dinterpolant { x = xs, y = ys, d = d };
        }

        public static void spline1dbuildcatmullrom(double[] x, double[] y, out spline1dinterpolant c)
        {
            Check(x, y, 2);
            double[] xs, ys;
            Sorted(x, y, out xs, out ys);
            int n = xs.Length;
            double[] d = new double[n];
            d[0] = (ys[1] - ys[0]) / (xs[1] - xs[0]);
            d[n - 1] = (ys[n - 1] - ys[n - 2]) / (xs[n - 1] - xs[n - 2]);
            for (int i = 1; i < n - 1; i++) d[i] = (ys[i + 1] - ys[i - 1]) / (xs[i + 1] - xs[i - 1]);
            c = new spline1dinterpolant { x = xs, y = ys, d = d };
        }

        public static void spline1dbuildakima(double[] x, double[] y, out spline1dinterpolant c)
        {
            Check(x, y, 2);
            if (x.Length < 5) { spline1dbuildcubic(x, y, out c); return; }
            double[] xs, ys;
            Sorted(x, y, out xs, out ys);
            int n = xs.Length;
            double[] m = new double[n + 3];
            for (int i = 0; i < n - 1; i++) m[i + 2] = (ys[i + 1] - ys[i]) / (xs[i + 1] - xs[i]);
            m[1] = 2 * m[2] - m[3]; m[0] = 2 * m[1] - m[2];
            m[n + 1] = 2 * m[n] - m[n - 1]; m[n + 2] = 2 * m[n + 1] - m[n];
            double[] d = new double[n];
            for (int i = 0; i < n; i++)
            {
                double w1 = Math.Abs(m[i + 3] - m[i + 2]), w2 = Math.Abs(m[i + 1] - m[i]);
                d[i] = (w1 + w2 == 0) ? (m[i + 1] + m[i + 2]) / 2 : (w1 * m[i + 1] + w2 * m[i + 2]) / (w1 + w2);
            }
            c = new spline1dinterpolant { x = xs, y = ys, d = d };
        }

        /// <summary>Monotone cubic (Fritsch-Carlson): no overshoot between knots.</summary>
        public static void spline1dbuildmonotone(double[] x, double[] y, out spline1dinterpolant c)
        {
            spline1dbuildcatmullrom(x, y, out c);
            double[] xs = c.x, ys = c.y, d = c.d;
            int n = xs.Length;
            for (int i = 0; i < n - 1; i++)
            {
                double delta = (ys[i + 1] - ys[i]) / (xs[i + 1] - xs[i]);
                if (delta == 0) { d[i] = 0; d[i + 1] = 0; continue; }
                if (Math.Sign(d[i]) != Math.Sign(delta)) d[i] = 0;
                if (Math.Sign(d[i + 1]) != Math.Sign(delta)) d[i + 1] = 0;
                double a = d[i] / delta, b = d[i + 1] / delta, s = a * a + b * b;
                if (s > 9) { double t = 3 / Math.Sqrt(s); d[i] = t * a * delta; d[i + 1] = t * b * delta; }
            }
        }

        /// <summary>Value at t; outside the knots the end segment is extended.</summary>
        public static double spline1dcalc(spline1dinterpolant c, double t)
        {
            double[] xs = c.x, ys = c.y;
            int n = xs.Length;
            int i = Array.BinarySearch(xs, t);
            if (i < 0) i = ~i - 1;
            if (i < 0) i = 0;
            if (i > n - 2) i = n - 2;
            double h = xs[i + 1] - xs[i];
            if (c.linear) return ys[i] + (ys[i + 1] - ys[i]) * (t - xs[i]) / h;
            double s = (t - xs[i]) / h, s2 = s * s, s3 = s2 * s;
            return (2 * s3 - 3 * s2 + 1) * ys[i] + (s3 - 2 * s2 + s) * h * c.d[i]
                 + (-2 * s3 + 3 * s2) * ys[i + 1] + (s3 - s2) * h * c.d[i + 1];
        }

        /// <summary>Least-squares polynomial with m basis functions (degree m - 1); info 1 = done.</summary>
        public static void polynomialfit(double[] x, double[] y, int m, out int info, out barycentricinterpolant p, out polynomialfitreport rep)
        {
            p = null; rep = new polynomialfitreport(); info = -1;
            Check(x, y, 1);
            if (m < 1) { info = -1; return; }
            int n = x.Length;
            double min = x[0], max = x[0];
            foreach (double v in x) { min = Math.Min(min, v); max = Math.Max(max, v); }
            double center = (min + max) / 2, scale = (max - min) / 2;
            if (scale == 0) scale = 1;
            // Normal equations on the scaled abscissas, solved with partial pivoting.
            double[,] a = new double[m, m + 1];
            for (int k = 0; k < n; k++)
            {
                double u = (x[k] - center) / scale;
                double[] pw = new double[m];
                pw[0] = 1;
                for (int j = 1; j < m; j++) pw[j] = pw[j - 1] * u;
                for (int r = 0; r < m; r++)
                {
                    for (int j = 0; j < m; j++) a[r, j] += pw[r] * pw[j];
                    a[r, m] += pw[r] * y[k];
                }
            }
            for (int col = 0; col < m; col++)
            {
                int piv = col;
                for (int r = col + 1; r < m; r++) if (Math.Abs(a[r, col]) > Math.Abs(a[piv, col])) piv = r;
                if (Math.Abs(a[piv, col]) < 1e-300) { info = -4; return; }
                if (piv != col) for (int j = 0; j <= m; j++) { double t = a[col, j]; a[col, j] = a[piv, j]; a[piv, j] = t; }
                for (int r = 0; r < m; r++)
                {
                    if (r == col) continue;
                    double f = a[r, col] / a[col, col];
                    if (f != 0) for (int j = col; j <= m; j++) a[r, j] -= f * a[col, j];
                }
            }
            double[] coef = new double[m];
            for (int r = 0; r < m; r++) coef[r] = a[r, m] / a[r, r];
            p = new barycentricinterpolant { c = coef, center = center, scale = scale };
            double sum2 = 0, sum = 0, mx = 0;
            for (int k = 0; k < n; k++)
            {
                double e = Math.Abs(barycentriccalc(p, x[k]) - y[k]);
                sum2 += e * e; sum += e; mx = Math.Max(mx, e);
            }
            rep.rmserror = Math.Sqrt(sum2 / n); rep.avgerror = sum / n; rep.maxerror = mx;
            info = 1;
        }

        /// <summary>The polynomial through all the points.</summary>
        public static void polynomialbuild(double[] x, double[] y, out barycentricinterpolant p)
        {
            int info;
            polynomialfitreport rep;
            polynomialfit(x, y, x.Length, out info, out p, out rep);
            if (info <= 0) throw new ArgumentException("points do not define a polynomial");
        }

        public static double barycentriccalc(barycentricinterpolant p, double t)
        {
            double u = (t - p.center) / p.scale, v = 0;
            for (int j = p.c.Length - 1; j >= 0; j--) v = v * u + p.c[j];
            return v;
        }
    }
}
