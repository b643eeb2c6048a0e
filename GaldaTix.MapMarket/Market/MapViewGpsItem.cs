/*
 * Draws a GPS source on the map as an image coloured by the source's Цвет. The constructor takes
 * the image from a lazily built cache for the source type and subscribes to the source's
 * PropertyChanged. When Цвет changes, the item swaps its image and raises its own change event.
 * The image is drawn unscaled at the given point, both the draw size and the select size equal the
 * image size, and the hash is the source's Id.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket.Market
{
	public class MapViewGpsItem : MapViewItem
	{
		/// <summary>
		/// Создать объект представления оборудования GPS
		/// </summary>
		/// <param name="longLat">Позиция оборудования GPS на карте</param>
		internal MapViewGpsItem(GeoPoint longLat, GpsSource gpsSource, int filter)
			: base(longLat, filter)
		{
			this.gpsSource = gpsSource;
			image = MapImageCache.GetImage(gpsSource.SourceType, gpsSource.Цвет);

			gpsSource.PropertyChanged += new PropertyChangedEventHandler(GpsSource_PropertyChanged);
		}

		private void GpsSource_PropertyChanged(Object sender, PropertyChangedEventArgs e)
		{
			// Only a change of Цвет affects the image; every other property change is ignored.
			if (e.PropertyName != "Цвет")
			{
				return;
			}

			image = MapImageCache.GetImage(gpsSource.SourceType, gpsSource.Цвет);

			RaiseItemPropertyChangeEvent();
		}

		public GpsSource GpsSource
		{
			get { return gpsSource; }
		}

		public MapViewGpsItemType Type { get; private set; }

		#region Закрытые методы

		public override Point OffsetBounds
		{
			get
			{
				/*Размер привязки объекта на карте, 
				Полагаем, что привязка нам нужна только к центру данного представления (независимо от того - какой масштаб - слои должны быть доступны), 
				первый член длинноты/широты не имеет значения, т.к. точка привязки рассчитывается независимо*/
				return Point.Empty;
			}
		}

		protected override void Draw(Graphics g, Point point)
		{
			g.DrawImageUnscaled(image, point);
		}

		protected override void Measure(Graphics g)
		{
		}

		public override Size DrawSize
		{
			get { return image.Size; }
		}

		public override Size SelectSize
		{
			get { return image.Size; }
		}

		protected override int GetHashCodeImpl()
		{
			return gpsSource.Id;
		}

		#endregion

		/// <summary>
		/// Кеш изображений для GPS
		/// </summary>
		static class MapImageCache
		{
			#region Закрытые методы

			/// <summary>
			/// The per-type cache is indexed by the colour's ARGB integer. Any source type other
			/// than Агент or Транспорт throws.
			/// </summary>
			public static Image GetImage(GpsSourceType sourceType, Color color)
			{
				switch (sourceType)
				{
					case GpsSourceType.Агент:
						return AgentInstance[color.ToArgb()];
					case GpsSourceType.Транспорт:
						return AutoInstance[color.ToArgb()];
					default:
						throw new Exception("Invalid gps source type");
				}
			}

			static ColorImageCache AgentInstance
			{
				get
				{
					// Double-checked locking builds each cache from its resource image once, on
					// first use. The inner null check stops a thread that waited on the lock from
					// building a second cache.
					if (agentImage == null)
					{
						lock (SyncAgentImage)
						{
							if (agentImage == null)
							{
								agentImage = new ColorImageCache(GaldaTix.MapMarket.Properties.Resources.map_agent3);
							}
						}
					}
					return agentImage;
				}
			}

			static ColorImageCache AutoInstance
			{
				get
				{
					if (autoImage == null)
					{
						lock (SyncAutoImage)
						{
							if (autoImage == null)
							{
								autoImage = new ColorImageCache(GaldaTix.MapMarket.Properties.Resources.map_auto2);
							}
						}
					}
					return autoImage;
				}
			}

			#endregion

			#region Поля

			static ColorImageCache agentImage;
			static readonly object SyncAgentImage = new object();

			static ColorImageCache autoImage;
			static readonly object SyncAutoImage = new object();

			#endregion
		}

		#region Поля

		readonly GpsSource gpsSource;

		Image image;

		#endregion
	}
}
