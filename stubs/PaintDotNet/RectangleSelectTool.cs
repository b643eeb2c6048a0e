// Stand-in for Paint.NET's PaintDotNet.RectangleSelectTool, written from MapView's calls and
// modelled on EllipseSelectTool: the rectangle between where the drag started and where it is
// now; Shift makes it a square.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace PaintDotNet
{
	public class RectangleSelectTool : SelectionTool
	{
		public RectangleSelectTool(GaldaTix.Controls.MapView.MapView mapView) : base(mapView)
		{
		}

		protected override List<Point> TrimShapePath(List<Point> tracePoints)
		{
			List<Point> trimmedPoints = new List<Point>();
			if (tracePoints.Count > 0)
			{
				trimmedPoints.Add(tracePoints[0]);
				if (tracePoints.Count > 1)
					trimmedPoints.Add(tracePoints[tracePoints.Count - 1]);
			}
			return trimmedPoints;
		}

		protected override List<PointF> CreateShape(List<Point> tracePoints)
		{
			Point p0 = tracePoints[0];
			Point p1 = tracePoints[tracePoints.Count - 1];
			if ((ModifierKeys & Keys.Shift) != 0)
			{
				// The square's side is the longer drag extent, taken in the drag's direction.
				int side = Math.Max(Math.Abs(p1.X - p0.X), Math.Abs(p1.Y - p0.Y));
				p1 = new Point(p0.X + (p1.X < p0.X ? -side : side), p0.Y + (p1.Y < p0.Y ? -side : side));
			}
			Rectangle r = Utility.PointsToRectangle(p0, p1);
			return new List<PointF> {
				new PointF(r.Left, r.Top), new PointF(r.Right, r.Top),
				new PointF(r.Right, r.Bottom), new PointF(r.Left, r.Bottom)
			};
		}
	}
}
