/*
 * Holds a map centre point and a zoom factor, both set once by the constructor and only read
 * afterwards.
 */
namespace GaldaTix.MapMarket {
	using System.Drawing;
	using PaintDotNet;

	internal class MapViewPosZoomInfo {
		readonly Point centerMap;
		readonly ScaleFactor zoomFactor;

		public MapViewPosZoomInfo(Point centerMap, ScaleFactor zoomFactor) {
			this.centerMap = centerMap;
			this.zoomFactor = zoomFactor;
		}

		public Point CenterMap {
			get { return centerMap; }
		}

		public ScaleFactor ZoomFactor {
			get { return zoomFactor; }
		}
	}
}
