// Stand-in for Paint.NET's PaintDotNet.PdnGraphicsPath, written from MapView's and
// EllipseSelectTool's calls: a thin wrapper over the sealed GraphicsPath that can tell if it is
// empty and passes for a GraphicsPath where one is wanted.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace PaintDotNet
{
	public class PdnGraphicsPath : IDisposable
	{
		private readonly GraphicsPath path;

		public PdnGraphicsPath()
		{
			path = new GraphicsPath();
		}

		public bool IsEmpty
		{
			get { return path.PointCount == 0; }
		}

		public PointF[] PathPoints
		{
			get { return IsEmpty ? new PointF[0] : path.PathPoints; }
		}

		public void AddEllipse(Rectangle rect)
		{
			path.AddEllipse(rect);
		}

		/// <summary>
		/// A closed figure through the points; one point gives a figure of no area.
		/// </summary>
		public void AddPolygon(PointF[] points)
		{
			if (points.Length == 0)
				return;
			if (points.Length == 1)
				path.AddLine(points[0], points[0]);
			else
				path.AddLines(points);
			path.CloseFigure();
		}

		public void CloseAllFigures()
		{
			path.CloseAllFigures();
		}

		public void Transform(Matrix matrix)
		{
			if (!IsEmpty)
				path.Transform(matrix);
		}

		public void Flatten()
		{
			if (!IsEmpty)
				path.Flatten();
		}

		public void Flatten(Matrix matrix, float flatness)
		{
			if (!IsEmpty)
				path.Flatten(matrix, flatness);
		}

		public RectangleF GetBounds()
		{
			return IsEmpty ? RectangleF.Empty : path.GetBounds();
		}

		public static implicit operator GraphicsPath(PdnGraphicsPath pdnPath)
		{
			return pdnPath.path;
		}

		public void Dispose()
		{
			path.Dispose();
		}
	}
}
