// Stand-in for Paint.NET's PaintDotNet.Selection, written from MapView's and the selection
// tools' calls: one replaceable outline (a polygon in map pixels) with Changing/Changed events.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace PaintDotNet
{
	public class Selection : IDisposable
	{
		private PointF[] outline = new PointF[0];

		public event EventHandler Changing;
		public event EventHandler Changed;

		/// <summary>
		/// A new path holding the outline, empty (never null) when nothing is selected.
		/// </summary>
		public PdnGraphicsPath CreatePath()
		{
			PdnGraphicsPath path = new PdnGraphicsPath();
			path.AddPolygon(outline);
			return path;
		}

		/// <summary>
		/// Replaces the outline; the events come before and after the change.
		/// </summary>
		public void SetOutline(IList<PointF> points)
		{
			OnChanging();
			outline = new List<PointF>(points).ToArray();
			OnChanged();
		}

		public void Reset()
		{
			SetOutline(new PointF[0]);
		}

		private void OnChanging()
		{
			EventHandler handler = Changing;
			if (handler != null)
				handler(this, EventArgs.Empty);
		}

		private void OnChanged()
		{
			EventHandler handler = Changed;
			if (handler != null)
				handler(this, EventArgs.Empty);
		}

		public void Dispose()
		{
			Changing = null;
			Changed = null;
			outline = new PointF[0];
		}
	}
}
