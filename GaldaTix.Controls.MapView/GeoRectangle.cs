/*
 * A decimal rectangle in geographic coordinates, stored as a corner (Long, Lat) plus signed
 * extents SizeLong and SizeLat. Right and Bottom are the corner plus the extents, so they can lie
 * below the corner. The point, containment and intersection tests treat the region as running east
 * from Long and downward from Lat, so they expect SizeLat to be zero or negative. For example,
 * FromLTRB(10, 50, 20, 40) gives SizeLong 10 and SizeLat -10, and Contains(15, 45) holds because
 * 15 is in [10, 20) and 45 is in (40, 50]. Equality compares the four fields exactly.
 */
using System;
using System.Globalization;

namespace GaldaTix.Controls.MapView
{
	public struct GeoRectangle
	{
		private decimal @long;
		private decimal lat;
		private decimal sizeLong;
		private decimal sizeLat;

		/// <summary>
		/// The default value, with all four fields zero; IsEmpty compares against it.
		/// </summary>
		public static readonly GeoRectangle Empty;

		public GeoRectangle(decimal @long, decimal lat, decimal sizeLong, decimal sizeLat)
		{
			this.@long = @long;
			this.lat = lat;
			this.sizeLong = sizeLong;
			this.sizeLat = sizeLat;
		}

		public GeoRectangle(GeoPoint point, GeoSize size)
		{
			this.@long = point.Long;
			this.lat = point.Lat;
			this.sizeLong = size.SizeLong;
			this.sizeLat = size.SizeLat;
		}

		/// <summary>
		/// Extents are plain differences, so they are negative wherever rightBottom lies west of or
		/// below leftTop.
		/// </summary>
		public GeoRectangle(GeoPoint leftTop, GeoPoint rightBottom)
		{
			this.@long = leftTop.Long;
			this.lat = leftTop.Lat;
			this.sizeLong = rightBottom.Long - leftTop.Long;
			this.sizeLat = rightBottom.Lat - leftTop.Lat;
		}

		public static GeoRectangle FromLTRB(decimal left, decimal top, decimal right, decimal bottom)
		{
			return new GeoRectangle(left, top, right - left, bottom - top);
		}

		public GeoPoint Location
		{
			get
			{
				return new GeoPoint(this.Long, this.Lat);
			}
			set 
			{ 
				this.Long = value.Long; 
				this.Lat = value.Lat; 
			}
		}

		public GeoSize Size
		{
			get 
			{ 
				return new GeoSize(this.SizeLong, this.SizeLat); 
			}
		}

		public decimal Long
		{
			get 
			{ 
				return this.@long;
			}
			set
			{ 
				this.@long = value;
			}
		}

		public decimal Lat
		{
			get 
			{ 
				return this.lat;
			}
			set
			{
				this.lat = value;
			}
		}

		public decimal SizeLong 
		{
			get 
			{
				return this.sizeLong;
			}
			set
			{
				this.sizeLong = value;
			}
		}

		public decimal SizeLat
		{
			get 
			{
				return this.sizeLat;
			}
			set
			{
				this.sizeLat = value;
			}
		}

		public decimal Left
		{
			get 
			{ 
				return this.Long; 
			}
		}

		public decimal Top
		{
			get 
			{ 
				return this.Lat; 
			}
		}

		public decimal Right
		{
			get 
			{ 
				return this.Long + this.SizeLong; 
			}
		}

		public decimal Bottom
		{
			get 
			{ 
				return this.Lat + this.SizeLat; 
			}
		}

		public GeoPoint LeftTop 
		{
			get 
			{
				return new GeoPoint(this.Left, this.Top);
			}
		}

		public GeoPoint RightBottom
		{
			get 
			{ 
				return new GeoPoint(this.Right, this.Bottom);
			}
		}

		public bool IsEmpty
		{
			get 
			{
				return this == GeoRectangle.Empty;
			}
		}

		/// <summary>
		/// Adds half of each signed extent, so with a negative SizeLat the centre lies below Lat.
		/// </summary>
		public GeoPoint Center
		{
			get
			{
				return new GeoPoint(Long + SizeLong / 2, Lat + SizeLat / 2);
			}
		}

		public bool Contains(decimal ptLong, decimal ptLat)
		{
			return (ptLong >= Long) && (ptLong < Long + SizeLong) && (ptLat <= Lat) && (ptLat > Lat + SizeLat);
		}

		public bool Contains(GeoPoint point)
		{
			return Contains(point.Long, point.Lat);
		}

		/// <summary>
		/// True when rect lies fully inside this one, edges included, under the same
		/// downward-latitude layout.
		/// </summary>
		public bool Contains(GeoRectangle rect)
		{
			return (Long <= rect.Long) && (rect.Long + rect.SizeLong <= Long + SizeLong) && (Lat + SizeLat <= rect.Lat + rect.SizeLat) && (Lat >= rect.Lat);
		}

		public static bool operator ==(GeoRectangle rect1, GeoRectangle rect2)
		{
			return rect1.Long == rect2.Long && rect1.Lat == rect2.Lat && rect1.SizeLong == rect2.SizeLong && rect1.SizeLat == rect2.SizeLat;
		}

		public static bool operator !=(GeoRectangle rect1, GeoRectangle rect2)
		{
			return !(rect1 == rect2);
		}

		/// <summary>
		/// Strict overlap test: rectangles that only share an edge do not count.
		/// </summary>
		public bool IntersectWith(GeoRectangle rect)
		{
			return (rect.Long < Long + SizeLong) && (Long < rect.Long + rect.SizeLong) && (Lat + SizeLat < rect.Lat) && (rect.Lat + rect.SizeLat < Lat);
		}

		/// <summary>
		/// Worked case: a = (0, 50, 10, -10) and b = (5, 45, 10, -10) give l 5, r 10, top 45 and
		/// bottom 40, so the result is (5, 45, 5, -5). Because r &gt;= l allows equality,
		/// rectangles that only touch give a zero-width result rather than Empty.
		/// </summary>
		public static GeoRectangle Intersect(GeoRectangle a, GeoRectangle b)
		{
			decimal l = Math.Max(a.Long, b.Long);
			decimal r = Math.Min(a.Long + a.SizeLong, b.Long + b.SizeLong);
			decimal top = Math.Min(a.Lat, b.Lat);
			decimal bottom = Math.Max(a.Lat + a.SizeLat, b.Lat + b.SizeLat);

			if (r >= l && bottom <= top)
				return new GeoRectangle(l, top, r - l, bottom - top);
			else
				return GeoRectangle.Empty;
		}

		/// <summary>
		/// Replaces this value's fields in place; since this is a struct, only this copy changes.
		/// </summary>
		public void Intersect(GeoRectangle rect)
		{
			GeoRectangle result = GeoRectangle.Intersect(this, rect);
			this.Long = result.Long;
			this.Lat = result.Lat;
			this.SizeLong = result.SizeLong;
			this.SizeLat = result.SizeLat;
		}
		
		public override bool Equals(object obj) 
		{
			// Rejects null and boxed values of any other type before the field comparison.
			if (obj == null || GetType() != obj.GetType())
				return false;

			GeoRectangle rect = (GeoRectangle)obj;
			return this == rect;
		}

		public override int GetHashCode()
		{
			return base.GetHashCode ();
		}

		/// <summary>
		/// Uses the current culture, so the decimal separator follows the user's settings.
		/// </summary>
		public override string ToString()
		{
			return "{Long=" + Long.ToString(CultureInfo.CurrentCulture) + 
				", Lat=" + Lat.ToString(CultureInfo.CurrentCulture) + 
				", SizeLong=" + SizeLong.ToString(CultureInfo.CurrentCulture) + 
				", SizeLat=" + SizeLat.ToString(CultureInfo.CurrentCulture) + "}";
		}
    }
}
