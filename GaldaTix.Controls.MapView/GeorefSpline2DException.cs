using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// The control points give no interpolation (repeated points, or three or more on a line).
    /// </summary>
    public class GeorefSpline2DException : Exception
    {
        public GeorefSpline2DException(string message)
            : base(message)
        {
        }
    }
}
