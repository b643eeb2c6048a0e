/*
 * Enumerates two collapsible item kinds, Transport and Mlist, valued 0 and 1.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket
{
    internal enum CollapseItemType
    {
        Transport,
        Mlist
    }
}
