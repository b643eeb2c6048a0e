/*
 * Adds WTCol indexes 10 to 16 for hidden data columns, after the display columns 0 to 9 declared
 * in WTCol.cs.
 */
using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    internal partial struct WTCol
    {
        public const int Id = 10;
        public const int IdClient = 11;
        public const int Date = 12;
        public const int PackCount = 13;
        public const int TypeOperation = 14;
        public const int MainWarehouseId = 15;
        public const int Sequence = 16;
    }
}
