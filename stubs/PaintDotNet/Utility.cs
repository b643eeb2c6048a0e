// Stand-in for Paint.NET's PaintDotNet.Utility, written from the calls of EllipseSelectTool and
// MapView: the few rectangle helpers they use.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace PaintDotNet
{
	public static class Utility
	{
		/// <summary>A new identity matrix each time (callers may change or dispose it).</summary>
		public static Matrix IdentityMatrix
		{
			get { return new Matrix(); }
		}

		public static RectangleF RectangleFromCenter(PointF center, float halfSize)
		{
			return new RectangleF(center.X - halfSize, center.Y - halfSize, halfSize * 2, halfSize * 2);
		}

		/// <summary>
		/// The rectangle with the two points as opposite corners, whichever way they lie.
		/// </summary>
		public static Rectangle PointsToRectangle(Point a, Point b)
		{
			return Rectangle.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y));
		}

		/// <summary>
		/// The smallest integer rectangle that covers r.
		/// </summary>
		public static Rectangle RoundRectangle(this RectangleF r)
		{
			return Rectangle.FromLTRB((int)Math.Floor(r.Left), (int)Math.Floor(r.Top), (int)Math.Ceiling(r.Right), (int)Math.Ceiling(r.Bottom));
		}
	}
}
