/*
 * Enumerates two GPS map item kinds, Agent and Transport, valued 0 and 1.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket.Market
{
    public enum MapViewGpsItemType
    {
        Agent,
        Transport,
    }
}
