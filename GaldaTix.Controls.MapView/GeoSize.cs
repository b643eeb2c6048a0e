/*
 * An immutable pair of decimal extents, one for longitude and one for latitude. Add, Subtract and
 * the + and - operators work on each component separately and return new values. Equality compares
 * both components exactly. The explicit cast turns the pair into a GeoPoint with the same two
 * numbers.
 */
using System.Globalization;

namespace GaldaTix.Controls.MapView
{
    public struct GeoSize
    {
        /// <summary>
        /// This is zero in both components. IsEmpty compares against it, so any zero-size value
        /// counts as empty.
        /// </summary>
        public static readonly GeoSize Empty = new GeoSize();
        private readonly decimal sizeLong;
        private readonly decimal sizeLat;
        public GeoSize(decimal sizeLong, decimal sizeLat)
        {
            this.sizeLong = sizeLong;
            this.sizeLat = sizeLat;
        }
        public GeoSize(GeoSize size)
        {
            this.sizeLong = size.SizeLong;
            this.sizeLat = size.SizeLat;
        }

        public decimal SizeLong
        {
            get
            {
                return sizeLong;
            }
        }
        public decimal SizeLat
        {
            get
            {
                return sizeLat;
            }
        }
        public bool IsEmpty
        {
            get
            {
                return this == GeoSize.Empty;
            }
        }
        public GeoPoint ToGeoPoint()
        {
            return (GeoPoint)this;
        }
        /// <summary>
        /// Each component is added separately; e.g. (1.5, 2) + (0.5, -1) gives (2, 1). Decimal
        /// arithmetic throws OverflowException when a sum leaves the decimal range.
        /// </summary>
        public static GeoSize Add(GeoSize size1, GeoSize size2)
        {
            return new GeoSize(size1.SizeLong + size2.SizeLong, size1.SizeLat + size2.SizeLat);
        }
        public static GeoSize Subtract(GeoSize size1, GeoSize size2)
        {
            return new GeoSize(size1.SizeLong - size2.SizeLong, size1.SizeLat - size2.SizeLat);
        }
        public static GeoSize operator +(GeoSize size1, GeoSize size2)
        {
            return Add(size1, size2);
        }
        public static GeoSize operator -(GeoSize size1, GeoSize size2)
        {
            return Subtract(size1, size2);
        }
        /// <summary>
        /// Decimal equality compares values, not scale, so 1.0 and 1.00 compare equal.
        /// </summary>
        public static bool operator ==(GeoSize size1, GeoSize size2)
        {
            return (size1.SizeLong == size2.SizeLong && size1.SizeLat == size2.SizeLat);
        }
        public static bool operator !=(GeoSize size1, GeoSize size2)
        {
            return !(size1 == size2);
        }
        public static explicit operator GeoPoint(GeoSize size)
        {
            return new GeoPoint(size.SizeLong, size.SizeLat);
        }
        /// <summary>
        /// An object of any other type, or null, is unequal. A boxed GeoSize is unboxed and
        /// compared with ==.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || this.GetType() != obj.GetType())
                return false;
            var comp = (GeoSize)obj;
            return this == comp;
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
        public override string ToString()
        {
            // Formats with the current culture, so the decimal separator follows the thread's
            // settings.
            return "{SizeLong=" + SizeLong.ToString(CultureInfo.CurrentCulture) + ", SizeLat=" + SizeLat.ToString(CultureInfo.CurrentCulture) + "}";
        }
    }
}
