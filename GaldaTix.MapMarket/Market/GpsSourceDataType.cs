/*
 * Enumerates two GPS source data kinds, Tracks and Observe, valued 0 and 1.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket.Market
{
    public enum GpsSourceDataType
    {
        Tracks,
        Observe,
    }
}
