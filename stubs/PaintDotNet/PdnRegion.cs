// Stand-in for Paint.NET's PaintDotNet.PdnRegion, written from MapView's calls: the area inside
// a selection path, asked whether a rectangle reaches into it.
using System;
using System.Drawing;

namespace PaintDotNet
{
	public class PdnRegion : IDisposable
	{
		private readonly Region region;

		public PdnRegion(PdnGraphicsPath path)
		{
			region = new Region(path);
		}

		/// <summary>
		/// True when any part of rect lies inside the region.
		/// </summary>
		public bool IsVisible(Rectangle rect)
		{
			return region.IsVisible(rect);
		}

		public void Dispose()
		{
			region.Dispose();
		}
	}
}
