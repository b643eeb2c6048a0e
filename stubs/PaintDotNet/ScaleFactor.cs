// Stand-in for Paint.NET's PaintDotNet.ScaleFactor, written from MapView's calls: a zoom ratio
// kept as a reduced fraction, with the scaling of scalars, sizes, points and rectangles.
using System;
using System.Drawing;

namespace PaintDotNet
{
	public struct ScaleFactor
	{
		/// <summary>Denominator used when an arbitrary ratio is turned into a fraction.</summary>
		private const int FromDoubleDenominator = 10000;

		private readonly int numerator;
		private readonly int denominator;

		public static readonly ScaleFactor OneToOne = new ScaleFactor(1, 1);

		/// <summary>
		/// The fraction is kept reduced, so 2/4 and 1/2 are equal values.
		/// </summary>
		public ScaleFactor(int numerator, int denominator)
		{
			if (numerator <= 0)
				throw new ArgumentOutOfRangeException("numerator", "must be positive");
			if (denominator <= 0)
				throw new ArgumentOutOfRangeException("denominator", "must be positive");
			int gcd = Gcd(numerator, denominator);
			this.numerator = numerator / gcd;
			this.denominator = denominator / gcd;
		}

		public double Ratio
		{
			get { return (double)numerator / denominator; }
		}

		/// <summary>
		/// The nearest fraction with denominator 10000 (reduced); never below 1/10000.
		/// </summary>
		public static ScaleFactor FromDouble(double ratio)
		{
			if (double.IsNaN(ratio) || double.IsInfinity(ratio) || ratio <= 0)
				throw new ArgumentOutOfRangeException("ratio");
			double n = Math.Round(ratio * FromDoubleDenominator);
			n = Math.Min(Math.Max(n, 1), int.MaxValue);
			return new ScaleFactor((int)n, FromDoubleDenominator);
		}

		public int ScaleScalar(int x)
		{
			return (int)Math.Round((double)x * numerator / denominator);
		}

		public Size ScaleSize(Size size)
		{
			return new Size(ScaleScalar(size.Width), ScaleScalar(size.Height));
		}

		/// <summary>
		/// A point is a pixel: the result is the pixel whose area holds the scaled position.
		/// </summary>
		public Point ScalePoint(Point p)
		{
			return new Point(Scale(p.X, numerator, denominator, false), Scale(p.Y, numerator, denominator, false));
		}

		public Point UnscalePoint(Point p)
		{
			return new Point(Scale(p.X, denominator, numerator, false), Scale(p.Y, denominator, numerator, false));
		}

		/// <summary>
		/// The smallest pixel rectangle that covers the scaled one (edges rounded outward).
		/// </summary>
		public Rectangle ScaleRectangle(Rectangle r)
		{
			return Rectangle.FromLTRB(Scale(r.Left, numerator, denominator, false), Scale(r.Top, numerator, denominator, false),
				Scale(r.Right, numerator, denominator, true), Scale(r.Bottom, numerator, denominator, true));
		}

		public Rectangle UnscaleRectangle(Rectangle r)
		{
			return Rectangle.FromLTRB(Scale(r.Left, denominator, numerator, false), Scale(r.Top, denominator, numerator, false),
				Scale(r.Right, denominator, numerator, true), Scale(r.Bottom, denominator, numerator, true));
		}

		private static int Scale(int x, int mul, int div, bool up)
		{
			long v = (long)x * mul;
			long q = v / div;
			long rem = v % div;
			if (rem != 0 && ((v < 0) != up))
				q += up ? 1 : -1;
			return (int)q;
		}

		private static int Gcd(int a, int b)
		{
			while (b != 0)
			{
				int t = a % b;
				a = b;
				b = t;
			}
			return a;
		}

		public override bool Equals(object obj)
		{
			return obj is ScaleFactor && this == (ScaleFactor)obj;
		}

		public override int GetHashCode()
		{
			return numerator * 397 ^ denominator;
		}

		public static bool operator ==(ScaleFactor a, ScaleFactor b)
		{
			return a.numerator == b.numerator && a.denominator == b.denominator;
		}

		public static bool operator !=(ScaleFactor a, ScaleFactor b)
		{
			return !(a == b);
		}

		public override string ToString()
		{
			return string.Format("{0}:{1}", numerator, denominator);
		}
	}
}
