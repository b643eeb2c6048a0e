using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Raised when a selection ends; handlers read the selected items from the view.
    /// </summary>
    public class MapViewSelectionItemsChangeEventArgs : EventArgs
    {
        public MapViewSelectionItemsChangeEventArgs()
        {
        }
    }
}
