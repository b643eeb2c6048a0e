/*
 * Represents a closed time span between a minimum and a maximum DateTime. The constructor rejects
 * a minimum later than the maximum. Equality, hashing and intersection compare only the two
 * endpoints. Intersect falls back to the default-valued Empty instance when its inputs do not
 * overlap.
 */
using System;
using System.Linq;

namespace GaldaTix.Internal
{
    /// <summary>
    /// структура, описывающая временной интервал.
    /// </summary>
    [Serializable]
    public struct DateTimeInterval
    {
        private readonly DateTime maximum;
        private readonly DateTime minimum;

        public DateTimeInterval(DateTime minimum, DateTime maximum)
        {
            if (minimum > maximum)
            {
                throw new ArgumentException("minimum не может быть больше чем maximum");
            }
            this.minimum = minimum;
            this.maximum = maximum;
        }
        /// <summary>
        /// The values are not checked again because the source already passed that check, or is a
        /// default value whose two endpoints are equal.
        /// </summary>
        public DateTimeInterval(DateTimeInterval range)
        {
            minimum = range.minimum;
            maximum = range.maximum;
        }
        public DateTime Minimum
        {
            get { return minimum; }
        }
        public DateTime Maximum
        {
            get { return maximum; }
        }
        public TimeSpan Duration
        {
            get { return Maximum - Minimum; }
        }
        public bool IsEmpty
        {
            // Empty has both endpoints at default(DateTime), so the second test already covers it;
            // any zero-length interval counts as empty.
            get { return this == DateTimeInterval.Empty || Minimum == Maximum; }
        }
        public static bool operator ==(DateTimeInterval a, DateTimeInterval b)
        {
            return a.Minimum == b.Minimum && a.Maximum == b.Maximum;
        }
        public static bool operator !=(DateTimeInterval a, DateTimeInterval b)
        {
            return !(a == b);
        }
        public bool Contains(DateTime dateTime)
        {
            // Both ends are inclusive, so 10:00–12:00 contains 12:00 itself.
            return dateTime >= Minimum && dateTime <= Maximum;
        }
        public DateTimeInterval Intersect(DateTimeInterval range)
        {
            return DateTimeInterval.Intersect(this, range);
        }
        public static DateTimeInterval Intersect(DateTimeInterval a, DateTimeInterval b)
        {
            // Takes the later start and the earlier end: 10:00–12:00 and 11:00–13:00 give
            // 11:00–12:00. Intervals that only touch, such as 10:00–11:00 and 11:00–12:00, give
            // the zero-length 11:00–11:00. Disjoint ones such as 10:00–11:00 and 12:00–13:00 give
            // start 12:00 and end 11:00, which becomes Empty.
            DateTime start = a.Minimum > b.Minimum ? a.Minimum : b.Minimum;
            DateTime end = a.Maximum < b.Maximum ? a.Maximum : b.Maximum;
            if (end < start)
                return DateTimeInterval.Empty;
            return new DateTimeInterval(start, end);
        }
        public override bool Equals(object obj)
        {
            if (obj == null || obj.GetType() != this.GetType())
                return false;
            DateTimeInterval range = (DateTimeInterval)obj;
            return (range.Minimum == Minimum && range.maximum == Maximum);
        }
        public override int GetHashCode()
        {
            return Minimum.GetHashCode() ^ Maximum.GetHashCode();
        }
        public override string ToString()
        {
            return "Minimum=" + Minimum + ",Maximum=" + Maximum;
        }
        public string ToString(string format)
        {
            if (format == null)
            {
                throw new ArgumentNullException("format");
            }
            return "Minumum=" + Minimum.ToString(format)
                + ",Maximum=" + Maximum.ToString(format);
        }
        public string ToStringTime()
        {
            return ToString("HH:mm:ss");
        }
        /// <summary>
        /// Never assigned, so both of its endpoints are DateTime.MinValue.
        /// </summary>
        public readonly static DateTimeInterval Empty;
    }
}
