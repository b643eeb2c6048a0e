using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Tells handlers how the zoom was changed.
    /// </summary>
    public class MapViewZoomChangedEventArgs : EventArgs
    {
        public MapViewZoomType ZoomType { get; private set; }

        public MapViewZoomChangedEventArgs(MapViewZoomType zoomType)
        {
            ZoomType = zoomType;
        }
    }
}
