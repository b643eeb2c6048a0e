/*
 * A transformation that does no arithmetic of its own: Transform returns new GeoPoint(point), and
 * Invert returns another instance of this class. Neither the stream constructor nor Write touches
 * its stream.
 */
using System.IO;

namespace GaldaTix.Controls.MapView
{
public class LongLatTransformation : Transformation
    {
        #region Constructors (2)

        public LongLatTransformation(Stream fromStream)
        {
        }

        public LongLatTransformation()
        {
        }

        #endregion Constructors

        public override ITransformation Invert
        {
            get { return new LongLatTransformation(); }
        }

        public override void Write(Stream toStream)
        {
        }

        #region Methods (1)

        // Public Methods (1) 

        public override GeoPoint Transform(GeoPoint point)
        {
            return new GeoPoint(point);
        }

        #endregion Methods
    }
}
