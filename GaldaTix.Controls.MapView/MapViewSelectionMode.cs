namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// The shape the mouse draws to select items. The settings keep the member name.
    /// </summary>
    public enum MapViewSelectionMode
    {
        Rectangle,
        Ellipse,
        Lasso
    }
}
