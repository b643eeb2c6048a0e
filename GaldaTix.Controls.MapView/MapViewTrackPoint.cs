/*
 * Immutable pair of a timestamp and a geographic point. Equality, hashing and IsEmpty compare both
 * fields, but ordering looks only at Time. Two unequal points with the same time therefore compare
 * as 0 when sorted.
 */
using System;
using System.Collections.Generic;

namespace GaldaTix.Controls.MapView
{
	[Serializable]
	public struct MapViewTrackPoint : IComparable<MapViewTrackPoint>, IComparer<MapViewTrackPoint>
	{
		public System.DateTime Time { get; private set; }
		public GeoPoint GeoPoint { get; private set; }
		/// <summary>
		/// Holds the default time and the default GeoPoint; IsEmpty is true only for that exact
		/// pair.
		/// </summary>
		public static readonly MapViewTrackPoint Empty;

		/// <summary>
		/// Chaining to this() assigns the auto-property backing fields before the setters run in
		/// this struct constructor.
		/// </summary>
		public MapViewTrackPoint(DateTime time, GeoPoint geoPoint) : this()
		{
			Time = time;
			GeoPoint = geoPoint;
		}

		public Boolean IsEmpty
		{
			get { return this == Empty; }
		}

		public static Boolean operator ==(MapViewTrackPoint a, MapViewTrackPoint b)
		{
			return a.Time == b.Time && a.GeoPoint == b.GeoPoint;
		}

		public static Boolean operator !=(MapViewTrackPoint a, MapViewTrackPoint b)
		{
			return !(a == b);
		}

		public override Boolean Equals(object obj)
		{
			if (obj == null || obj.GetType() != GetType())
				return false;

			MapViewTrackPoint p = (MapViewTrackPoint) obj;
			return p == this;
		}

		public override Int32 GetHashCode()
		{
			return Time.GetHashCode() ^ GeoPoint.GetHashCode();
		}

		public override string ToString()
		{
			return "Time=" + Time + ",GeoPoint=" + GeoPoint;
		}

		public Int32 CompareTo(MapViewTrackPoint other)
		{
			return Time.CompareTo(other.Time);
		}

		/// <summary>
		/// Explicit implementation, so an instance can be handed to sort methods as an IComparer;
		/// it ignores the instance it is called on.
		/// </summary>
		Int32 IComparer<MapViewTrackPoint>.Compare(MapViewTrackPoint x, MapViewTrackPoint y)
		{
			return x.CompareTo(y);
		}
	}
}
