/*
 * A selection tool that turns a mouse drag into an elliptical outline. TrimShapePath reduces the
 * trace to its first and last points. CreateShape builds a bounding rectangle from those points
 * and fills it with an ellipse. The ellipse is flattened into the polygon points handed back to
 * the base tool.
 */
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Drawing;
using System;
using System.Collections.Generic;

namespace PaintDotNet
{
	public class EllipseSelectTool : SelectionTool
	{
		public EllipseSelectTool(GaldaTix.Controls.MapView.MapView mapView) : base(mapView)
		{
		}

		protected override void OnMouseDown(MouseEventArgs e) 
		{
			base.OnMouseDown(e);
		}

		protected override void OnMouseUp(MouseEventArgs e) 
		{
			base.OnMouseUp(e);
		}

		/// <summary>
		/// An empty trace gives an empty list and a single point gives a one-point list; otherwise
		/// only the two ends are kept.
		/// </summary>
		protected override List<Point> TrimShapePath(List<Point> tracePoints)
		{
			List<Point> trimmedPoints = new List<Point>();

			if (tracePoints.Count > 0)
			{
				trimmedPoints.Add(tracePoints[0]);

				if (tracePoints.Count > 1)
				{
					trimmedPoints.Add(tracePoints[tracePoints.Count - 1]);
				}
			}

			return trimmedPoints;
		}

		/// <summary>
		/// Needs at least one point; with exactly one, p0 and p1 coincide. A drag from (0,0) to
		/// (30,40) gives radius 50, and with Shift held radius2 is 25 around the midpoint (15,20).
		/// </summary>
		protected override List<PointF> CreateShape(List<Point> tracePoints)
		{
			Point p0 = tracePoints[0];
			Point p1 = tracePoints[tracePoints.Count - 1];
			Point deltaPt = new Point(p1.X - p0.X, p1.Y - p0.Y);
			float radius = (float)Math.Sqrt(deltaPt.X * deltaPt.X + deltaPt.Y * deltaPt.Y);
			RectangleF selectionRectF;

			if ((ModifierKeys & Keys.Shift) != 0)
			{
				PointF midPt = new PointF((p0.X + p1.X) / 2f, (p0.Y + p1.Y) / 2f);
				float radius2 = radius / 2f;
				// Truncate drops the fractional part of the rectangle built around the midpoint.
				selectionRectF = Rectangle.Truncate(Utility.RectangleFromCenter(midPt, radius2));
			}
			else
			{
				selectionRectF = Utility.PointsToRectangle(p0, p1);
			}

			Rectangle selectionRect = Utility.RoundRectangle(selectionRectF);

			PdnGraphicsPath lineRenderingPath = new PdnGraphicsPath();
			lineRenderingPath.AddEllipse(selectionRect);

			using (Matrix translationMatrix = new Matrix())
			{
				translationMatrix.Reset();
				// Moves every point of the path half a unit up and to the left.
				translationMatrix.Translate(-0.5f, -0.5f, MatrixOrder.Append);
				lineRenderingPath.Transform(translationMatrix);
			}

			// Flattening with tolerance 0.1 replaces the curves with short line segments, so
			// PathPoints is a polygon; the path is disposed only after its points are copied.
			lineRenderingPath.Flatten(Utility.IdentityMatrix, 0.1f);
			PointF[] points = lineRenderingPath.PathPoints;
			lineRenderingPath.Dispose();
			return new List<PointF>(points);
		}
	}
}
