/*
 * Shifts a latitude/longitude point in degrees to another datum by combining the inherited offset
 * and ellipsoid-difference fields (_dx, _dy, _dz, _da, _de2) with three rotations and a scale
 * term. Transform works in radians, derives the point's curvature radii from _a and _e2, builds
 * latitude and longitude shifts in arc-seconds and adds them back to the input degrees.
 */
using System;

namespace GaldaTix.Controls.MapView
{
    /// <summary>
    /// Implements a 7-parameter Helmert transformation.
    /// </summary>
    class HelmertTransformation : MolodenskyTransformation
    {
        double _wx;
        double _wy;
        double _wz;
        double _ms;

        /// <summary>
        /// Defaults elevation to zero.
        /// </summary>
        public HelmertTransformation(Ellipsoid srcEllipsoid, Ellipsoid dstEllipsoid,
             double dx, double dy, double dz, double wx, double wy, double wz, double ms)
            : this(srcEllipsoid, dstEllipsoid, dx, dy, dz, wx, wy, wz, ms, 0.0)
        {

        }

        /// <summary>
        /// Translations and elevation go to the base; only rotations and scale are kept here.
        /// </summary>
        public HelmertTransformation(Ellipsoid srcEllipsoid, Ellipsoid dstEllipsoid,
             double dx, double dy, double dz, double wx, double wy, double wz, double ms,
            double elevation)
            : base(srcEllipsoid, dstEllipsoid, dx, dy, dz, elevation)
        {
            _wx = wx;
            _wy = wy;
            _wz = wz;
            _ms = ms;
        }

        public override GeoPoint Transform(GeoPoint point)
        {
            double degreesLng = (double)point.Long;
            double degreesLat = (double)point.Lat;

            double radiansLat = degreesLat * Math.PI / 180.0;
            double radiansLng = degreesLng * Math.PI / 180.0;

            double sinLat = Math.Sin(radiansLat);
            double cosLat = Math.Cos(radiansLat);
            double tanLat = sinLat / cosLat;

            // Equals cos(2·lat), e.g. 1 at the equator and 0 at 45°.
            double v2 = 2 * cosLat * cosLat - 1;

            double sinLng = Math.Sin(radiansLng);
            double cosLng = Math.Cos(radiansLng);

            double denom = (1.0 - (_e2 * sinLat * sinLat));
            double sqrtDenom = Math.Sqrt(denom);

            // Rn = a(1−e²)/(1−e²sin²lat)^1.5 and Rm = a/√(1−e²sin²lat), both in the units of _a.
            double Rn = (_a * (1.0 - _e2)) / (denom * sqrtDenom);
            double Rm = _a / sqrtDenom;

            // Result is in arc-seconds: _wx and _wy are added directly, so they act in
            // arc-seconds, while _ms is multiplied by _secondsPerRadian as a unitless scale
            // difference.
            double dLat = (_secondsPerRadian / (Rn + _elevation))
                             * ((((Rm / _a) * _e2 * sinLat * cosLat * _da))
                                 + ((_de2 / 2.0f)
                                 * ((Rm * Rm / (_a * _a)) + 1.0f) * Rm * sinLat * cosLat)
                                 - (((_dx * cosLng) + (_dy * sinLng)) * sinLat)
                                 + (_dz * cosLat))
                                 - (_wx * sinLng * (1.0f + (_e2 * v2)))
                                 + (_wy * cosLng * (1.0f + (_e2 * v2)))
                                 - (_secondsPerRadian * _ms * _e2 * sinLat * cosLat);

            // Divides by cosLat, so the shift grows without bound toward the poles.
            double dLng = (_secondsPerRadian / ((Rm + _elevation) * cosLat))
                             * ((-_dx * sinLng) + (_dy * cosLng))
                             + ((tanLat) * (1.0f - _e2) * ((_wx * cosLng) + (_wy * sinLng)))
                             - _wz;

            // Arc-seconds to degrees, e.g. a 36″ shift adds 0.01°.
            return new GeoPoint(degreesLng + (dLng / 3600.0f), degreesLat + (dLat / 3600.0f));
        }
    }
}
