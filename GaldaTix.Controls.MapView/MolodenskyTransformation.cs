using System;
using System.IO;

namespace GaldaTix.Controls.MapView
{
	/**
	* This is an implementation of the Molodensky (three parameter) transform.
	* A three parameter Molodensky datum transform is used to transform between
	* ellipsoids with different parameters, therefore moving 'datums', ie. to
	* move between some older datums such as OSGB-36 to more accurate datums
	* such as WGS-84.
	*
	* Effectively it is a simplification of the seven parameter Helmert
	* transform.
	*
	* The formulae are planned for inclusion in EPSG and EuroPetrol datum
	* transformation guidance manuals.
	*
	* A suitable set of transforms for Great Britain are as follows:
	*
	* dx = +446.448 dy = -125.157 dz = +542.060
	* rx = -0.1502 ry = -0.2470 rz = -0.8421
	* s = +20.4894
	*
	* where the transform is expressed in the 7 parameter form:
	*
	* x	   d | x	 |	 | -rz	ry | | x  |
	*	0 = | y  | + s | rz   1  -rx | | y  |
	* z	   d | z  |	 | -ry  rx   1 | | z  |
	*
	* All coordinate values are cartesian coordinates, in meters.
	*
	* Note that others have used x as a northing, y as an easting however to
	* simplify the trigonometric formulations we have chosen to put x east-west,
	* y north-south and z vertical, following the normal trigonometric
	* convention.
	*
	* Molodensky transform transforms a point from one ellipsoid (ie. datum) to
	* another. In addition for coordinates to exactly match those of an alternative
	* datum which is defined in terms of a different ellipsoid model, the
	* caller should supply two ellipsoids. For example in the OSGB-36 to WGS-84
	* transform the points are transformed from the Airy 1830 ellipsoid to the
	* Wgs84 ellipsoid.
	*
	* @see Ellipsoid
	*/
	internal class MolodenskyTransformation : Transformation
	{
		/// <summary>
		/// Arc seconds per radian (180·3600/π ≈ 206264.8); the deltas below come out in seconds.
		/// </summary>
		protected static double _secondsPerRadian = 206264.8125;

		protected Ellipsoid _srcEllipsoid;
		protected Ellipsoid _dstEllipsoid;
		protected double _dx;
		protected double _dy;
		protected double _dz;
		protected double _a;
		protected double _da;
		protected double _e2;
		protected double _de2;
		protected double _elevation;

		public MolodenskyTransformation(Stream fromStream)
		{
			// Field order must match Write: source ellipsoid, destination ellipsoid, dx, dy, dz,
			// elevation.
			BinaryReader reader = new BinaryReader(fromStream);

			String name = reader.ReadString();
			Double a = reader.ReadDouble();
			Double f = reader.ReadDouble();

			_srcEllipsoid = new Ellipsoid(name, a, f);

			name = reader.ReadString();
			a = reader.ReadDouble();
			f = reader.ReadDouble();

			_dstEllipsoid = new Ellipsoid(name, a, f);
			_dx = reader.ReadDouble();
			_dy = reader.ReadDouble();
			_dz = reader.ReadDouble();
			_elevation = reader.ReadDouble();

			// Mean axis and eccentricity of the two ellipsoids, used as the base values. da and
			// de2 run from source to destination.
			_a = (_srcEllipsoid.A + _dstEllipsoid.A)/2.0;
			_e2 = (_srcEllipsoid.E2 + _dstEllipsoid.E2)/2.0;
			_da = _dstEllipsoid.A - _srcEllipsoid.A;
			_de2 = _dstEllipsoid.E2 - _srcEllipsoid.E2;
		}

		/**
	   * Molodensky transform between two points in different datums.
	   *
	   * @param srcEllipsoid Ellipsoid definition of ellipsoid for source datum.
	   * @param dstEllipsoid Ellipsoid definition of ellipsoid for destination datum.
	   * @param dx
	   * @param dy
	   * @param dz
	   */
		public MolodenskyTransformation(Ellipsoid srcEllipsoid, Ellipsoid dstEllipsoid, double dx, double dy, double dz)
			: this(srcEllipsoid, dstEllipsoid, dx, dy, dz, 0.0) {}

		/**
	   * Molodensky transform between two points in different datums with elevation.
	   * @param srcEllipsoid Ellipsoid definition of ellipsoid for source datum.
	   * @param dstEllipsoid Ellipsoid definition of ellipsoid for destination datum.
	   * @param dx
	   * @param dy
	   * @param dz
	   * @param elevation
	   */
		public MolodenskyTransformation(Ellipsoid srcEllipsoid, Ellipsoid dstEllipsoid, double dx, double dy, double dz, double elevation)
		{
			_srcEllipsoid = srcEllipsoid;
			_dstEllipsoid = dstEllipsoid;
			_dx = dx;
			_dy = dy;
			_dz = dz;
			_elevation = elevation;

			// srcEllipsoid and dstEllipsoid are dereferenced here, so a null argument throws
			// NullReferenceException.
			_a = (srcEllipsoid.A + dstEllipsoid.A)/2.0;
			_e2 = (srcEllipsoid.E2 + dstEllipsoid.E2)/2.0;
			_da = dstEllipsoid.A - srcEllipsoid.A;
			_de2 = dstEllipsoid.E2 - srcEllipsoid.E2;
		}

		public override void Write(Stream toStream)
		{
			BinaryWriter writer = new BinaryWriter(toStream);
			writer.Write(_srcEllipsoid.Name);
			writer.Write (_srcEllipsoid.A);
			writer.Write (_srcEllipsoid.F);
			writer.Write(_dstEllipsoid.Name);
			writer.Write (_dstEllipsoid.A);
			writer.Write (_dstEllipsoid.F);
			writer.Write (_dx);
			writer.Write (_dy);
			writer.Write (_dz);
			writer.Write (_elevation);
		}

		/**
		* Molodensky transform of a point given in decimal degrees.
		*/
		public override GeoPoint Transform(GeoPoint point)
		{
			// Input is decimal degrees; the cast turns the decimal coordinates into double
			// precision.
			double lon = (double)point.Long;
			double lat = (double)point.Lat;
			double latInRadians = lat * Math.PI / 180.0;
			double lonInRadians = lon * Math.PI / 180.0;

			double sinLat = Math.Sin(latInRadians);
			double cosLat = Math.Cos(latInRadians);
			double sinLon = Math.Sin(lonInRadians);
			double cosLon = Math.Cos(lonInRadians);
			double calcT = 1.0 - _e2 * sinLat * sinLat;
			double rthvReal = Math.Sqrt(calcT);
			// Meridian radius of curvature M = a(1 - e²)/(1 - e² sin²φ)^1.5.
			double rmReal = (_a * (1.0 - _e2)) / (calcT * rthvReal);
			// Prime vertical radius N = a/sqrt(1 - e² sin²φ).
			double rn = _a / rthvReal;

			// Latitude shift in arc seconds from the translation (dx, dy, dz) and the changes in
			// axis and eccentricity, at the stored height above the ellipsoid.
			double deltaLat = _secondsPerRadian / (rmReal + _elevation) *
				((rn / _a * _e2 * sinLat * cosLat * _da)	+ (((rn * rn / (_a * _a)) + 1) * rn * sinLat * cosLat * _de2 / 2.0) -
				((_dx * cosLon) + (_dy * sinLon)) * sinLat + _dz * cosLat);

			// At ±90° latitude cosLat is zero and deltaLon divides by zero.
			double deltaLon = _secondsPerRadian / ((rn + _elevation) * cosLat) *
							  (-_dx * sinLon + _dy * cosLon);

			// Seconds / 3600 gives degrees. For example, 36 seconds adds 0.01°.
			return new GeoPoint(lon + ((deltaLon) / 3600.0), lat + ((deltaLat) / 3600.0));
		}

		public override ITransformation Invert
		{
			get { throw new System.Exception("The method or operation is not implemented."); }
		}
	}
}
