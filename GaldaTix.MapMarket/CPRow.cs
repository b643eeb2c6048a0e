/*
 * Column index constants for CPRow, numbered 1 to 5, with no constant for index 0.
 */
namespace GaldaTix.MapMarket
{
    internal struct CPRow
    {
        public const int X = 1;
        public const int Y = 2;
        public const int Long = 3;
        public const int Lat = 4;
        public const int Active = 5;
    }
}
