/*
 * Immutable value for a horizontal run of pixels: start column X, row Y and Length.
 */
namespace PaintDotNet
{
    public struct Scanline
    {
        private int x;
        private int y;
        private int length;

        public int X { get { return this.x; } }
        public int Y { get { return this.y; } }
        public int Length { get { return this.length; } }

        /// <summary>
        /// Sums the three hashes, so (1,2,5) and (2,1,5) share a hash; Equals still tells them
        /// apart.
        /// </summary>
        public override int GetHashCode()
        {
            return this.length.GetHashCode() + this.x.GetHashCode() + this.y.GetHashCode();
        }

        /// <summary>
        /// Null and boxed values of any other type compare unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is Scanline)
            {
                Scanline other = (Scanline)obj;
                return (this.x == other.x && this.y == other.y && this.length == other.length);
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Compares fields directly, with no boxing.
        /// </summary>
        public static bool operator==(Scanline lhs, Scanline rhs)
        {
            return (lhs.x == rhs.x && lhs.y == rhs.y && lhs.length == rhs.length);
        }

        public static bool operator!=(Scanline lhs, Scanline rhs)
        {
            return !(lhs == rhs);
        }

        /// <summary>
        /// Formats as (x,y):[length], e.g. (3,7):[10].
        /// </summary>
        public override string ToString()
        {
            return "(" + this.x + "," + this.y + "):[" + this.length.ToString() + "]";
        }

        public Scanline(int x, int y, int length)
        {
            this.x = x;
            this.y = y;
            this.length = length;
        }
    }
}
