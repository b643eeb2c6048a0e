// Stand-in for Paint.NET's PaintDotNet.SelectionTool, written from MapView's and
// EllipseSelectTool's calls: follows a left-button drag (positions in map pixels, as MapView
// passes them), keeps the trace and replaces MapView.Selection's outline with the shape made
// from it on every step. Subclasses pick the trace points and the shape.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace PaintDotNet
{
	public class SelectionTool
	{
		private readonly GaldaTix.Controls.MapView.MapView mapView;
		private readonly List<Point> tracePoints = new List<Point>();
		private bool tracking;

		public SelectionTool(GaldaTix.Controls.MapView.MapView mapView)
		{
			this.mapView = mapView;
		}

		public bool Tracking
		{
			get { return tracking; }
		}

		protected Keys ModifierKeys
		{
			get { return Control.ModifierKeys; }
		}

		public void PerformMouseDown(MouseEventArgs e)
		{
			OnMouseDown(e);
		}

		public void PerformMouseMove(MouseEventArgs e)
		{
			OnMouseMove(e);
		}

		public void PerformMouseUp(MouseEventArgs e)
		{
			OnMouseUp(e);
		}

		/// <summary>
		/// Drops the trace and stops tracking; the selection itself is left as it is.
		/// </summary>
		public void Reset()
		{
			tracking = false;
			tracePoints.Clear();
		}

		/// <summary>
		/// Only the left button selects, so other buttons leave the selection empty.
		/// </summary>
		protected virtual void OnMouseDown(MouseEventArgs e)
		{
			if (e.Button != MouseButtons.Left)
				return;
			tracking = true;
			tracePoints.Clear();
			AddTracePoint(e.Location);
		}

		protected virtual void OnMouseMove(MouseEventArgs e)
		{
			if (tracking)
				AddTracePoint(e.Location);
		}

		protected virtual void OnMouseUp(MouseEventArgs e)
		{
			if (!tracking)
				return;
			AddTracePoint(e.Location);
			tracking = false;
		}

		/// <summary>
		/// The points the shape is made from; all of them by default (a free-hand outline).
		/// </summary>
		protected virtual List<Point> TrimShapePath(List<Point> tracePoints)
		{
			return new List<Point>(tracePoints);
		}

		/// <summary>
		/// The outline polygon; by default the trace points themselves.
		/// </summary>
		protected virtual List<PointF> CreateShape(List<Point> tracePoints)
		{
			return tracePoints.ConvertAll(p => new PointF(p.X, p.Y));
		}

		private void AddTracePoint(Point p)
		{
			if (tracePoints.Count > 0 && tracePoints[tracePoints.Count - 1] == p)
				return;
			tracePoints.Add(p);
			List<Point> shapePoints = TrimShapePath(tracePoints);
			if (shapePoints.Count > 0)
				mapView.Selection.SetOutline(CreateShape(shapePoints));
		}
	}
}
