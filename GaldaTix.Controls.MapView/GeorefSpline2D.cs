using System;
using System.Collections.Generic;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Interpolates nofVars values over the plane from control points: (x, y) -> values.
    /// With three or more points it is the thin-plate spline
    ///     f(x, y) = a0 + a1*x + a2*y + sum_i w_i * U(|(x, y) - p_i|),  U(r) = r^2 * ln(r),
    /// which passes exactly through every point and bends least; the weights satisfy
    /// sum w_i = sum w_i*x_i = sum w_i*y_i = 0. One point gives a shift, two points a similarity
    /// that mirrors one axis (as between long/lat, latitude growing up, and image pixels, y growing
    /// down).
    /// </summary>
    public class GeorefSpline2D
    {
        private readonly int nofVars;
        private readonly List<double> xs = new List<double>();
        private readonly List<double> ys = new List<double>();
        private readonly List<double[]> values = new List<double[]>();

        private bool solved;
        // Points are centred and scaled to about a unit square before solving, for a well
        // conditioned system; the spline itself does not depend on that scaling.
        private double centerX, centerY, scale;
        // coef[k][0..n-1] = w_i, coef[k][n..n+2] = a0, a1, a2 for variable k.
        private double[][] coef;

        public GeorefSpline2D(int nofVars)
        {
            this.nofVars = nofVars;
        }

        public int Points
        {
            get { return xs.Count; }
        }

        public void AddPoint(double x, double y, double[] values)
        {
            xs.Add(x);
            ys.Add(y);
            this.values.Add((double[])values.Clone());
            solved = false;
        }

        /// <exception cref="GeorefSpline2DException">No points, repeated points, or (for three or
        /// more) all points on one line.</exception>
        public void Solve()
        {
            int n = Points;
            if (n == 0)
                throw new GeorefSpline2DException("No control points.");

            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            for (int i = 0; i < n; i++)
            {
                minX = Math.Min(minX, xs[i]); maxX = Math.Max(maxX, xs[i]);
                minY = Math.Min(minY, ys[i]); maxY = Math.Max(maxY, ys[i]);
            }
            centerX = (minX + maxX) / 2;
            centerY = (minY + maxY) / 2;
            scale = Math.Max(maxX - minX, maxY - minY) / 2;
            if (scale == 0)
                scale = 1;

            if (n == 2 && xs[0] == xs[1] && ys[0] == ys[1])
                throw new GeorefSpline2DException("The two control points coincide.");

            if (n >= 3)
                SolveSpline(n);

            solved = true;
        }

        private void SolveSpline(int n)
        {
            int size = n + 3;
            double[,] a = new double[size, size];
            double[][] rhs = new double[nofVars][];
            for (int k = 0; k < nofVars; k++)
                rhs[k] = new double[size];

            for (int i = 0; i < n; i++)
            {
                double xi = (xs[i] - centerX) / scale, yi = (ys[i] - centerY) / scale;
                for (int j = 0; j < n; j++)
                {
                    double dx = xi - (xs[j] - centerX) / scale, dy = yi - (ys[j] - centerY) / scale;
                    a[i, j] = U(dx * dx + dy * dy);
                }
                a[i, n] = a[n, i] = 1;
                a[i, n + 1] = a[n + 1, i] = xi;
                a[i, n + 2] = a[n + 2, i] = yi;
                for (int k = 0; k < nofVars; k++)
                    rhs[k][i] = values[i][k];
            }

            coef = SolveLinear(a, rhs);
        }

        /// <summary>
        /// U as a function of r^2: r^2 * ln(r) = r^2 * ln(r^2) / 2, and 0 at r = 0.
        /// </summary>
        private static double U(double r2)
        {
            return r2 == 0 ? 0 : r2 * Math.Log(r2) / 2;
        }

        /// <summary>
        /// Gaussian elimination with partial pivoting, all right-hand sides at once.
        /// </summary>
        private static double[][] SolveLinear(double[,] a, double[][] rhs)
        {
            int size = a.GetLength(0);
            double norm = 0;
            for (int i = 0; i < size; i++)
                for (int j = 0; j < size; j++)
                    norm = Math.Max(norm, Math.Abs(a[i, j]));

            for (int col = 0; col < size; col++)
            {
                int pivot = col;
                for (int row = col + 1; row < size; row++)
                    if (Math.Abs(a[row, col]) > Math.Abs(a[pivot, col]))
                        pivot = row;
                if (Math.Abs(a[pivot, col]) <= norm * 1e-10)
                    throw new GeorefSpline2DException("The control points give a singular system (repeated points or all on one line).");
                if (pivot != col)
                {
                    for (int j = 0; j < size; j++)
                    {
                        double t = a[col, j]; a[col, j] = a[pivot, j]; a[pivot, j] = t;
                    }
                    foreach (double[] b in rhs)
                    {
                        double t = b[col]; b[col] = b[pivot]; b[pivot] = t;
                    }
                }
                for (int row = col + 1; row < size; row++)
                {
                    double f = a[row, col] / a[col, col];
                    if (f == 0)
                        continue;
                    for (int j = col; j < size; j++)
                        a[row, j] -= f * a[col, j];
                    foreach (double[] b in rhs)
                        b[row] -= f * b[col];
                }
            }

            double[][] result = new double[rhs.Length][];
            for (int k = 0; k < rhs.Length; k++)
            {
                double[] b = rhs[k];
                double[] x = new double[size];
                for (int row = size - 1; row >= 0; row--)
                {
                    double s = b[row];
                    for (int j = row + 1; j < size; j++)
                        s -= a[row, j] * x[j];
                    x[row] = s / a[row, row];
                }
                result[k] = x;
            }
            return result;
        }

        /// <summary>
        /// Fills result[0..nofVars-1] with the values at (x, y); solves first when points were
        /// added since the last Solve.
        /// </summary>
        public void GetPoint(double x, double y, double[] result)
        {
            if (!solved)
                Solve();

            int n = Points;
            if (n == 1)
            {
                // A shift: the point moves by the same offset as the control point.
                for (int k = 0; k < nofVars; k++)
                    result[k] = values[0][k] + (k == 0 ? x - xs[0] : y - ys[0]);
            }
            else if (n == 2)
            {
                // With z = x + iy and w = v0 + i*v1: w = c * conj(z - z0) + w0, c fixed by the
                // second point (rotation, uniform scale and a mirror).
                double zx = xs[1] - xs[0], zy = ys[1] - ys[0];
                double d2 = zx * zx + zy * zy;
                double px = x - xs[0], py = y - ys[0];
                double wx = values[1][0] - values[0][0], wy = values[1][1] - values[0][1];
                // c = w / conj(z) = w * z / |z|^2
                double cx = (wx * zx - wy * zy) / d2, cy = (wx * zy + wy * zx) / d2;
                // c * conj(p) with conj(p) = px - i*py
                result[0] = values[0][0] + cx * px + cy * py;
                result[1] = values[0][1] + cy * px - cx * py;
            }
            else
            {
                double nx = (x - centerX) / scale, ny = (y - centerY) / scale;
                double[] u = new double[n];
                for (int i = 0; i < n; i++)
                {
                    double dx = nx - (xs[i] - centerX) / scale, dy = ny - (ys[i] - centerY) / scale;
                    u[i] = U(dx * dx + dy * dy);
                }
                for (int k = 0; k < nofVars; k++)
                {
                    double[] c = coef[k];
                    double s = c[n] + c[n + 1] * nx + c[n + 2] * ny;
                    for (int i = 0; i < n; i++)
                        s += c[i] * u[i];
                    result[k] = s;
                }
            }
        }
    }
}
