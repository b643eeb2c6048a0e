using System.Drawing;

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// Holds the draw bounds from before a LongLat change so the old area can be repainted.
	/// </summary>
	public class MapViewItemLongLatChangeEventArgs : MapViewItemCancelEventArgs
	{
		/// <summary>
		/// Kept as RectangleF though it is built from an integer Rectangle.
		/// </summary>
		private readonly RectangleF _oldDrawBounds;

		/// <summary>
		/// Initializes a new instance of the <see cref="MapViewItemLongLatChangeEventArgs"/> class.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <param name="oldDrawBounds">The old draw bounds.</param>
		public MapViewItemLongLatChangeEventArgs(MapViewItem item, RectangleF oldDrawBounds) : base(item)
		{
			_oldDrawBounds = oldDrawBounds;
		}

		/// <summary>
		/// Gets the OldDrawBounds.
		/// </summary>
		public RectangleF OldDrawBounds
		{
			get { return _oldDrawBounds; }
		}
	}
}
