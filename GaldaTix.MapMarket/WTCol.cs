using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    /// <summary>
    ///     Разворот данных позиции гридов (работа с заявками)
    /// </summary>
    internal partial struct WTCol
    {
        /// <summary>
        /// Column indexes 0–9 of the work grids; the other part of WTCol continues from 10.
        /// </summary>
        public const int AutoImage = 0;
        public const int Number = 1;
        public const int Marka = 2;
        public const int Weight = 3;
        public const int Capacity = 4;
        public const int PointUnloading = 5;
        public const int ColorTrans = 6;
        public const int Client = 7;
        public const int Latitude = 8;
        public const int Longitude = 9;
    }

    /// <summary>
    /// Hierarchy levels of the work grid rows: vehicle, manifest, then invoice.
    /// </summary>
    internal struct WTLevel
    {
        public const int Auto = 0; /*autotransport-grid level*/
        public const int MList = 1; /*manifest-grid level*/
        public const int Nakl = 2; /*invoice-clients level, потом для секвенции*/
    }
}
