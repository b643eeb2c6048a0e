namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Normal: items, tracks and the selection are shown, and items can be selected and dragged.
    /// Binding: control points are edited. EditMap: only the map is shown.
    /// </summary>
    public enum MapViewWorkMode
    {
        Normal,
        Binding,
        EditMap,
        /// <summary>The pointer (selection) tool is the normal mode.</summary>
        PointerTool = Normal
    }
}
