/*
 * Column caption strings for two schedule grids, SACColName and SWColName, plus SWLevel tree
 * levels; both caption sets share the same partner-name text.
 */
using C1.Win.C1FlexGrid;

namespace GaldaTix.MapMarket
{
    internal struct SACColName
    {
        public const string КодПартнера = "Код партнера";
        public const string НаименованиеПартнера = "Наименование партнера";
    }

    internal struct SWColName
    {
        public const string Очередность = "Очередность";
        public const string НоваяОчередность = "Новая очередность";
        public const string ДеньНедели = "День недели";
        public const string НаименованиеПартнера = "Наименование партнера";
        public const string ВремяПосещения = "Время";
    }

    /// <summary>
    /// Tree levels for the SW grid: weekday rows sit at level 0 and client rows at level 1.
    /// </summary>
    internal struct SWLevel
    {
        public const int Weekday = 0;
        public const int Client = 1;
    }
}
