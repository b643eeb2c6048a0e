/*
 * Cancelable event data naming one MapViewItem; the one-argument constructor starts with Cancel
 * false, and handlers may set it true.
 */
using System;

namespace GaldaTix.Controls.MapView
{
	public class MapViewItemCancelEventArgs : System.ComponentModel.CancelEventArgs
	{
		private readonly MapViewItem _item;

		public MapViewItemCancelEventArgs(MapViewItem item) : this(item, false)
		{
		}

		public MapViewItemCancelEventArgs(MapViewItem item, Boolean cancel) : base(cancel)
		{
			_item = item;
		}

		public MapViewItem Item
		{
			get { return _item; }
		}
	}
}
