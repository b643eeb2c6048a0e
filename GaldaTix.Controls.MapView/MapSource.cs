using System;
using System.Drawing;
using GaldaTix.Internal.Drawing;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// A geo-referenced raster of Width x Height pixels cut into tiles. The conversions work
    /// between WGS 84 long/lat and image pixels, and only while CanTransform is true.
    /// </summary>
    public abstract class MapSource : IDisposable
    {
        protected MapSource()
        {
            MapRectangle = GeoRectangle.Empty;
        }

        public abstract bool CanTransform { get; }

        public abstract Datum Datum { get; set; }

        internal abstract ControlPointCollection ControlPoints { get; set; }

        public abstract ITransformation Projection { get; set; }

        public abstract int Width { get; }

        public abstract int Height { get; }

        public abstract int TileWidth { get; }

        public abstract int TileHeight { get; }

        public abstract Image PreviewImage { get; }

        public Size ImageSize
        {
            get { return new Size(Width, Height); }
        }

        /// <summary>
        /// The geo extent of the whole image; Empty when the source cannot transform.
        /// </summary>
        public GeoRectangle MapRectangle { get; protected set; }

        /// <summary>
        /// Image pixels per geographic unit along the diagonal; 0 when the source cannot
        /// transform. The larger it is, the sharper the map.
        /// </summary>
        public float QualityRatio { get; protected set; }

        public abstract Point GeoPointToPoint(GeoPoint longLat);

        public abstract GeoPoint PointToGeoPoint(Point point);

        public abstract Rectangle GeoRectangleToImageRectangle(GeoRectangle geoRect);

        public abstract GeoRectangle ImageRectangleToGeoRectangle(Rectangle imageRect);

        /// <summary>
        /// Draws the part clip (image pixels) into dstDC, scaled by zoomFactor and shifted by
        /// clipOffset (client pixels).
        /// </summary>
        public abstract void Draw(DcHandle dstDC, Rectangle clip, Size clipOffset, float zoomFactor);

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
        }
    }
}
