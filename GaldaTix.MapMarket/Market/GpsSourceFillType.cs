/*
 * Enumerates two GPS fill kinds, Агенты and Транспорт, valued 0 and 1.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket.Market
{
    public enum GpsSourceFillType
    {
        Агенты,
        Транспорт,
    }
}
