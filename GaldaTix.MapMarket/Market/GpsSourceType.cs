/*
 * Enumerates two GPS source kinds, Агент and Транспорт, valued 0 and 1.
 */
using System.Windows.Forms;


namespace GaldaTix.MapMarket.Market
{
    public enum GpsSourceType
    {
        Агент,
        Транспорт,
    }
}
