using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Stores an ordered pair of long/lat decimal values.
    /// </summary>
    [Serializable()]
    public struct GeoPoint : IEquatable<GeoPoint>
    {
        /// <summary>
        /// This is the default value (0, 0), so a real point at latitude 0, longitude 0 also
        /// reports IsEmpty.
        /// </summary>
        public static readonly GeoPoint Empty;

        private decimal long_;
        private decimal lat_;

        /// <summary>
        /// Creates a new geographical point that represents the specified long and lat values.
        /// </summary>
        /// <param name="long">Longitude value</param>
        /// <param name="lat">Latitude value</param>
        public GeoPoint(decimal @long, decimal lat)
        {
            long_ = @long;
            lat_ = lat;
        }

        /// <summary>
        /// Create a new geographical poit that represents the specified long and lat values.
        /// </summary>
        /// <param name="long"></param>
        /// <param name="lat"></param>
        public GeoPoint(double @long, double lat)
            : this(ClampToDecimalRange(@long), ClampToDecimalRange(lat))
        {
        }

        /// <summary>
        /// Create a new geographical point that is an exact copy (deep clone) of another point.
        /// </summary>
        /// <param name="pt"></param>
        public GeoPoint(GeoPoint pt)
        {
            long_ = pt.long_;
            lat_ = pt.lat_;
        }

        /// <summary>
        /// Returns whether or not this geographical point is empty.
        /// </summary>
        public bool IsEmpty { get { return (this == Empty); } }

        /// <summary>
        /// Gets or sets the longitude value of this geographical point.
        /// </summary>
        public decimal Long { get { return long_; } set { long_ = value; } }

        /// <summary>
        /// Gets or sets the latitude value of this geographical point.
        /// </summary>
        public decimal Lat { get { return lat_; } set { lat_ = value; } }

        /// <summary>
        /// Goes through the typed Equals, so comparing two points does not box.
        /// </summary>
        public static bool operator ==(GeoPoint point1, GeoPoint point2)
        {
            return point1.Equals(point2);
        }

        public static bool operator !=(GeoPoint point1, GeoPoint point2)
        {
            return !point1.Equals(point2);
        }

        /// <summary>
        /// Saturates instead of letting the cast throw OverflowException; 1e30 becomes
        /// Decimal.MaxValue, about 7.9e28.
        /// </summary>
        private static decimal ClampToDecimalRange(double value)
        {
            decimal retval;

            if (value < (double)Decimal.MinValue)
            {
                retval = Decimal.MinValue;
            }
            else if (value > (double)Decimal.MaxValue)
            {
                retval = Decimal.MaxValue;
            }
            else
            {
                // The double-to-decimal cast keeps at most 15 significant digits, so points built
                // from doubles can differ in the last digits from decimal input.
                retval = (decimal)value;
            }

            return retval;
        }

        /// <summary>
        /// Returns false for null and for boxed values of any other type.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || this.GetType() != obj.GetType())
            {
                return false;
            }

            GeoPoint point2 = (GeoPoint)obj;
            // Decimal comparison is by value, so 1.0 and 1.00 count as equal.
            return ((point2.Long == this.Long) && (point2.Lat == this.Lat));
        }

        public override int GetHashCode()
        {
            // XOR gives points with swapped long and lat the same hash; Equals still tells them
            // apart.
            return long_.GetHashCode() ^ lat_.GetHashCode();
        }

        public override string ToString()
        {
            return "{Long=" + Long + ", Lat=" + Lat + "}";
        }

        #region IEquatable<GeoPoint> Members

        /// <summary>
        /// Returns whether this <typeparamref name="GeoPoint"/> is equivalent to <paramref name="other"/>.
        /// </summary>
        /// <param name="other"></param>
        /// <returns></returns>
        public bool Equals(GeoPoint other)
        {
            return (other.Long == this.Long) && (other.Lat == this.Lat);
        }

        #endregion
    }
}
