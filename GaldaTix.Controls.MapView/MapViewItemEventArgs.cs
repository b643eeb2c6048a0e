/*
 * Event data that only carries the MapViewItem fixed at construction.
 */
using System;

namespace GaldaTix.Controls.MapView
{
	public class MapViewItemEventArgs : EventArgs
	{
		private readonly MapViewItem _item;

		public MapViewItemEventArgs(MapViewItem item)
		{
			_item = item;
		}

		public MapViewItem Item
		{
			get { return _item; }
		}
	}
}
