/*
 * Names two degree editor kinds, Longitude (0) and Latitude (1), as public values.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket
{
    public enum DegreeEditorType
    {
        Longitude,
        Latitude
    }
}
