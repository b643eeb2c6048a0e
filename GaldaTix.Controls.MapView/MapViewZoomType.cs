namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// What changed the zoom: zooming in, zooming out, or scrolling the map.
    /// </summary>
    public enum MapViewZoomType
    {
        In,
        Out,
        MapScroll
    }
}
