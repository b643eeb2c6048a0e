using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Type of drawing spot on map
    /// </summary>
    public enum MapViewClientItemDrawMode
    {
        /// <summary>
        /// As a cross and a client name label
        /// </summary>
        CrossAndText = 0,
        /// <summary>
        /// As a Pie diagram
        /// </summary>
        Pie = 1,
    }
}
