using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// A point transform between two coordinate systems (a datum shift or a map projection).
    /// </summary>
    public interface ITransformation
    {
        GeoPoint Transform(GeoPoint point);

        /// <summary>
        /// The transform that takes the results back.
        /// </summary>
        ITransformation Invert { get; }
    }
}
