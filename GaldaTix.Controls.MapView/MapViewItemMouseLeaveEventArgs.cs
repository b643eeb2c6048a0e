using System;

namespace GaldaTix.Controls.MapView
{
    public class MapViewItemMouseLeaveEventArgs :
        EventArgs
    {
        #region Fields (1)

        private MapViewItem _item;

        #endregion Fields

        #region Constructors (1)

        /// <summary>
        /// Carries the item the mouse left to event handlers. It is stored as given and may be
        /// null.
        /// </summary>
        public MapViewItemMouseLeaveEventArgs(MapViewItem item)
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
