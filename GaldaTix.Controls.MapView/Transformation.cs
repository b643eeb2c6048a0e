using System.IO;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Base of the transformations that a map file stores: each one writes its parameters with
    /// Write and reads them back through its (Stream) constructor.
    /// </summary>
    public abstract class Transformation : ITransformation
    {
        public abstract ITransformation Invert { get; }

        public abstract void Write(Stream toStream);

        public abstract GeoPoint Transform(GeoPoint point);
    }
}
