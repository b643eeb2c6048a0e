namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Contains information about the point that the mouse is hovering over.
    /// </summary>
    public struct MapViewHitTest
    {
        /// <summary>
        /// Both fields are fixed at construction; a default value has the zero MapViewHitTestType
        /// and a null Item, so callers must allow for no item.
        /// </summary>
        private readonly MapViewHitTestType hitType;
        private readonly MapViewItem item;

        /// <summary>
        /// Create a new MapViewHitTest object with the specified type and item.
        /// </summary>
        /// <param name="type"></param>
        /// <param name="item"></param>
        public MapViewHitTest(MapViewHitTestType type, MapViewItem item)
        {
            this.hitType = type;
            this.item = item;
        }

        public MapViewHitTestType HitType { get { return hitType; } }
        public MapViewItem Item { get { return item; } }
    }
}
