namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// What lies under a point of the view; None (zero) is the default of MapViewHitTest.
    /// </summary>
    public enum MapViewHitTestType
    {
        None = 0,
        Item
    }
}
