/*
 * Event data that carries the MapViewItem the mouse entered. The constructor stores it as given,
 * null included, and Item exposes it read-only.
 */
using System;

namespace GaldaTix.Controls.MapView
{
    public class MapViewItemMouseEnterEventArgs :
        EventArgs
    {
        #region Fields (1)

        private MapViewItem _item;

        #endregion Fields

        #region Constructors (1)

        public MapViewItemMouseEnterEventArgs(MapViewItem item)
        {
            _item = item;
        }

        #endregion Constructors

        #region Properties (1)

        public MapViewItem Item
        {
            get { return _item; }
        }

        #endregion Properties
    }
}
