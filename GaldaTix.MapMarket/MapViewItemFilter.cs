/*
 * Integer filter codes for four map view item kinds, numbered 0 to 3.
 */
namespace GaldaTix.MapMarket
{
    public static class MapViewItemFilter
    {
        public const int ClientItem = 0;
        public const int GpsItem = 1;
        public const int CommitedItem = 2;
        public const int WarehouseItem = 3;
    }
}
