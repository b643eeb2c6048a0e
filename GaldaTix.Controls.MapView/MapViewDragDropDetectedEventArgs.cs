/*
 * Event data holding the map item found by a drag-and-drop; Item is read-only outside.
 */
using System;

namespace GaldaTix.Controls.MapView
{
    public class MapViewDragDropDetectedEventArgs : EventArgs
    {
        public MapViewItem Item { get; private set; }

        public MapViewDragDropDetectedEventArgs(MapViewItem item)
        {
            Item = item;
        }
    }
}
