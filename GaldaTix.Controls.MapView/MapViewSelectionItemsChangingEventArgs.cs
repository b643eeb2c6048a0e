/*
 * Event data that carries a read-only collection of map items for a selection change. The
 * constructor stores the collection as given and SelectedItems returns it.
 */
using System;
using System.Collections.ObjectModel;

namespace GaldaTix.Controls.MapView
{
public class MapViewSelectionItemsChangingEventArgs : EventArgs
{
    #region Fields (1)

    private ReadOnlyCollection<MapViewItem> _items;

    #endregion Fields

    #region Constructors (1)

    public MapViewSelectionItemsChangingEventArgs(ReadOnlyCollection<MapViewItem> items)
    {
        _items = items;
    }

    #endregion Constructors

    #region Properties (1)

    public ReadOnlyCollection<MapViewItem> SelectedItems
    {
        get { return _items; }
    }

    #endregion Properties
}
}
