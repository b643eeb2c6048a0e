using System;
using System.Drawing;
using System.Runtime.CompilerServices;

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// Base for items drawn on a MapView. Positions come from MapLocation and the owning MapView;
	/// without a MapView, Measure does nothing and the bounds properties cannot be computed.
	/// </summary>
	public abstract class MapViewItem : IDisposable
	{
		#region Fields (6)

		private EventHandler<MapViewItemEventArgs> _itemPropertyChanging;
		private EventHandler<MapViewItemEventArgs> _itemPropertyChange;
		private EventHandler<MapViewItemLongLatChangeEventArgs> _longLatChange;
		private EventHandler<MapViewItemEventArgs> _selectChange;
		private MapView _mapView;
		private bool _selected;
		private GeoPoint _longLat;
		private Point _mapLocation;
		private readonly Int32 _filter;

		#endregion Fields 

		#region Constructors (2)

		protected MapViewItem(GeoPoint longLat, Int32 filter)
		{
			_longLat = longLat;
			_filter = filter;
		}

		/// <summary>
		/// The finalizer passes false so overrides know they run without managed state.
		/// </summary>
		~MapViewItem()
		{
			Dispose(false);
		}

		#endregion Constructors 

		#region Events (2)

		/// <summary>
		/// Occurs when the MapViewItem changing.
		/// </summary>
		public event EventHandler<MapViewItemEventArgs> ItemPropertyChanging
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _itemPropertyChanging += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _itemPropertyChanging -= value; }
		}

		/// <summary>
		/// Occurs when the MapViewItem chenged.
		/// </summary>
		public event EventHandler<MapViewItemEventArgs> ItemPropertyChange
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _itemPropertyChange += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _itemPropertyChange -= value; }
		}

		internal event EventHandler<MapViewItemLongLatChangeEventArgs> LongLatChange
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _longLatChange += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _longLatChange -= value; }
		}

		internal event EventHandler<MapViewItemEventArgs> SelectChange
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add { _selectChange += value; }
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove { _selectChange -= value; }
		}

		#endregion Events 

		#region Methods (8)

		// Public Methods (5) 

		public void Dispose()
		{
			// GC.SuppressFinalize is not called, so the finalizer still runs and Dispose(false)
			// follows Dispose(true).
			Dispose(true);
		}

		public override int GetHashCode()
		{
			// Hashing is left to the derived class through GetHashCodeImpl.
			return GetHashCodeImpl();
		}

		public void Measure()
		{
			// Items not yet attached to a MapView are skipped; Measure runs again when MapView or
			// MapLocation is set.
			if (MapView == null)
				return;

			using (Graphics g = MapView.CreateGraphics())
				Measure(g);
		}

		// Protected Methods (4) 

		/// <summary>
		/// When overridden in a derived class, performs the actual drawing on the control.
		/// </summary>
		protected abstract void Draw(Graphics g, Point point);

		protected virtual void Dispose(Boolean disposing)
		{
		}

		/// <summary>
		/// When overridden in a derived class, performs the actual measuring.
		/// </summary>
		protected abstract void Measure(Graphics g);

		protected abstract int GetHashCodeImpl();

		protected void RaiseItemPropertyChangeEvent()
		{
			if (_itemPropertyChange != null)
				_itemPropertyChange(this, new MapViewItemEventArgs(this));
		}

		protected void RaiseItemPropertyChangingEvent()
		{
			if (_itemPropertyChanging != null)
				_itemPropertyChanging(this, new MapViewItemEventArgs(this));
		}

		#endregion Methods 

		#region Properties (15)

		// Public Properties (13) 

		public abstract Point OffsetBounds
		{
			get;
		}

		public abstract Size DrawSize
		{
			get;
		}

		public abstract Size SelectSize
		{
			get;
		}

		/// <summary>
		/// Gets the filter.
		/// </summary>
		public Int32 Filter
		{
			get { return _filter; }
		}

		/// <summary>
		/// Gets a value indicating whether this instance can select.
		/// </summary>
		public Boolean CanSelect
		{
			// An item with an empty LongLat or a hidden item is never selectable, whatever
			// _canSelect holds.
			get { return _longLat != GeoPoint.Empty && _canSelect && Visible; }
			set
			{
				if (value == _canSelect)
					return;

				_canSelect = value;
			}
		}

		/// <summary>
		/// Gets the drawing rectangle of this instance.
		/// </summary>
		/// <value>The drawing rectangle.</value>
		public Rectangle DrawBounds
		{
			get
			{
				// Draw and select bounds share the same origin, MapLocation in client pixels moved
				// by OffsetBounds; only their sizes differ.
				Point p = MapView.MapToClient(MapLocation);
				p.Offset(OffsetBounds);
				return new Rectangle(p, DrawSize);
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is selected.
		/// </summary>
		public Boolean Selected
		{
			get { return _selected; }
			set
			{
				if (value == _selected)
					return;

				_selected = value;

				// Only raised on a real change, because equal values return early.
				RaiseOnSelectedChange();
			}
		}

		/// <summary>
		/// Gets or sets the geographically position.
		/// </summary>
		public GeoPoint LongLat
		{
			get { return _longLat; }
			set
			{
				if (value == _longLat)
					return;

				_longLat = value;

				// DrawBounds is read after _longLat changes but still comes from the unchanged
				// MapLocation, so it gives the old drawn area for the handler to invalidate.
				RaiseOnLongLatChange(MapView == null ? Rectangle.Empty : DrawBounds);
			}
		}

		/// <summary>
		/// Gets the geographically size of this instance.
		/// </summary>
		public Size MapDrawSize
		{
			get
			{
				Size size = DrawSize;
				// The pixel size is passed through ClientToMap as if it were a point, so the
				// result is a map-space extent only when that conversion has no offset.
				Point p = MapView.ClientToMap(new Point(size.Width, size.Height));
				return new Size(p.X, p.Y);
			}
		}

		/// <summary>
		/// Gets or sets the MapView property
		/// </summary>
		internal MapView MapView
		{
			get { return _mapView; }
			set
			{
				_mapView = value;
				// Setting MapView re-measures at once, so the new view's graphics decide DrawSize.
				UpdateLocations();
			}
		}

		/// <summary>
		/// Gets or sets the MapLocation
		/// </summary>
		/// <value>The MapLocation.</value>
		public Point MapLocation
		{
			get { return _mapLocation; }
			internal set
			{
				_mapLocation = value;
				UpdateLocations();
			}
		}

		/// <summary>
		/// Gets the selection rectangle of this instance in Map.
		/// </summary>
		/// <value>The selection rectangle.</value>
		public Rectangle SelectBounds
		{
			get
			{
				Point p = MapView.MapToClient(MapLocation);
				p.Offset(OffsetBounds);
				return new Rectangle(p, SelectSize);
			}
		}

		/// <summary>
		/// Gets the geographically size of this instance.
		/// </summary>
		public Size MapSelectSize
		{
			get
			{
				Size size = SelectSize;
				Point p = MapView.ClientToMap(new Point(size.Width, size.Height));
				return new Size(p.X, p.Y);
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether this instance is visible.
		/// </summary>
		public Boolean Visible
		{
			get { return _visible; }
			set
			{
				// Changing and change events fire on every set, even when the value is unchanged.
				RaiseItemPropertyChangingEvent();
				_visible = value;
				RaiseItemPropertyChangeEvent();
			}
		}

		#endregion Properties 

		#region Member Variables (2)

		private bool _visible = true;
		private bool _canSelect = true;

		#endregion Member Variables

		internal void Draw(Graphics g)
		{
			// Nothing is drawn without a map, with an empty size, or while hidden.
			if (MapView == null || MapView.Map == null || DrawSize.IsEmpty || !Visible)
				return;

			Draw(g, DrawBounds.Location);
		}

		/// <summary>
		/// Raises the OnSelectChange event.
		/// </summary>
		private void RaiseOnSelectedChange()
		{
			if (_selectChange != null)
				_selectChange(this, new MapViewItemEventArgs(this));
		}

		/// <summary>
		/// Raises the OnLongLatChange event.
		/// </summary>
		/// <param name="oldDrawBounds">The old draw bounds.</param>
		private void RaiseOnLongLatChange(RectangleF oldDrawBounds)
		{
			if (_longLatChange != null)
				_longLatChange(this, new MapViewItemLongLatChangeEventArgs(this, oldDrawBounds));
		}

		private void UpdateLocations()
		{
			Measure();
		}
	}
}
