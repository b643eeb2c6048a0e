/*
 * Projects a latitude/longitude point in degrees to transverse Mercator easting and northing,
 * reusing the parameters, constructors and meridian-arc helper of TransverseMercatorToLL. Invert
 * builds a TransverseMercatorToLL from the same parameters, so the pair converts both ways.
 * Transform evaluates series in the offset from central meridian X0, then applies scale K0, false
 * easting FE and false northing FN.
 */
using System;
using System.IO;
using PaintDotNet;

namespace GaldaTix.Controls.MapView
{
    public class TransverseMercatorFromLL : TransverseMercatorToLL
    {
        /// <summary>
        /// The base constructor reads the projection parameters from the stream.
        /// </summary>
        public TransverseMercatorFromLL(Stream fromStream)
            : base(fromStream)
        {
        }

        /// <summary>
        /// Defaults to a north-oriented grid.
        /// </summary>
        public TransverseMercatorFromLL(Ellipsoid ellipsoid, double k0, double fe, double fn,
            double x0, double y0)
            : this(ellipsoid, k0, fe, fn, x0, y0, false)
        {
        }

        public TransverseMercatorFromLL(Ellipsoid ellipsoid, double k0, double fe, double fn,
            double x0, double y0, bool isSouthOriented)
            : base(ellipsoid, k0, fe, fn, x0, y0, isSouthOriented)
        {
        }

        public override ITransformation Invert
        {
            get
            {
                return new TransverseMercatorToLL(Ellipsoid, K0, FE, FN, X0, Y0, IsSouthOriented);
            }
        }

        public override GeoPoint Transform(GeoPoint point)
        {
            double radiansLat;
            double radiansLng;

            double degreesLng = (double)point.Long;
            double degreesLat = (double)point.Lat;

            radiansLat = degreesLat * Math.PI / 180.0;
            radiansLng = degreesLng * Math.PI / 180.0;

            double lng0 = X0 * Math.PI / 180.0;

            double cos_lat = Math.Cos(radiansLat);
            double sin_lat = Math.Sin(radiansLat);
            double tan_lat = sin_lat / cos_lat;

            double tan_lat2 = tan_lat * tan_lat;

            double ep2 = Ellipsoid.E2 / (1.0 - Ellipsoid.E2) * cos_lat * cos_lat;

            // Longitude offset from X0 in radians scaled by cos lat, e.g. 1° east at 60° lat gives
            // about 0.01745 × 0.5 ≈ 0.0087.
            double a = (radiansLng - lng0) * cos_lat;
            double a2 = a * a;
            double a4 = a2 * a2;

            double M0 = TransverseMercatorToLL.CalcM0(Ellipsoid, degreesLat);
            double N = Ellipsoid.A / Math.Sqrt(1.0 - Ellipsoid.E2 * sin_lat * sin_lat);

            double x = FE + K0 * N * (a + (1.0 - tan_lat2 + ep2) * a2 * a / 6.0
                    + (5.0 - 18.0 * tan_lat2 + tan_lat2 * tan_lat2 + 72.0 * ep2 - 58.0 * Ellipsoid.EE2)
                        * a4 * a / 120.0);

            // Meridian arc at this latitude minus the base's stored M0, plus the series in a.
            double y = FN + K0 * (M0 - this.M0 + N * tan_lat * (a2 / 2.0 +
                (5.0 - tan_lat2 + 9.0 * ep2 + 4.0 * ep2 * ep2) * a4 / 24.0
                    + (61.0 - 58.0 * tan_lat2 + tan_lat2 * tan_lat2 + 600.0 * ep2 - 330.0 * Ellipsoid.EE2)
                        * a4 * a2 / 720.0));

            // Mirrors both axes about (FE, FN), e.g. with FE = 500000 an x of 510000 becomes
            // 490000.
            if (IsSouthOriented)
            {
                x = FE - (x - FE);
                y = FN - (y - FN);
            }

            // Easting goes in Long and northing in Lat, through the double constructor that clamps
            // to the decimal range.
            return new GeoPoint(x, y);
        }
    }
}
