/*
 * Converts Transverse Mercator easting and northing back to longitude and latitude in degrees,
 * using a series around the footpoint latitude. The ellipsoid, scale K0, false easting FE, false
 * northing FN, origin longitude X0 and origin latitude Y0 are fixed at construction or read from a
 * stream. The stream is read in the order Write emits them. M0, the meridian arc to Y0, is
 * computed once from them, and Invert builds the forward projection from the same values.
 */
using System;
using System.IO;

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// Transform TransverseMercatorTransformation to Lat/Long
	/// </summary>
	public class TransverseMercatorToLL : Transformation
	{
		public Ellipsoid Ellipsoid { get; protected set; }

		public Double K0 { get; protected set; }

		public Double FE { get; protected set; }

		public Double FN { get; protected set; }

		public Double X0 { get; protected set; }

		public Double Y0 { get; protected set; }

		/// <summary>
		/// Meridian arc in meters from the equator to Y0; only the constructors compute it, so it
		/// must follow Ellipsoid and Y0.
		/// </summary>
		public Double M0 { get; protected set; }

		public Boolean IsSouthOriented { get; protected set; }

		/// <summary>
		/// Transverse Mercator Map
		/// </summary>
		public TransverseMercatorToLL(Ellipsoid ellipsoid, Double k0, Double fe, Double fn, Double x0, Double y0)
			: this(ellipsoid, k0, fe, fn, x0, y0, false)
		{
		}

		/// <summary>
		/// Read header from stream
		/// </summary>
		public TransverseMercatorToLL(Stream fromStream)
		{
			// Field order must match Write exactly: ellipsoid name, A and F, then K0, FE, FN, X0,
			// Y0 and the orientation flag. The Ellipsoid constructor recomputes E2, E1 and EE2
			// from A and F.
			BinaryReader reader = new BinaryReader(fromStream);

			String name = reader.ReadString();
			Double a = reader.ReadDouble();
			Double f = reader.ReadDouble();

			Ellipsoid = new Ellipsoid(name, a, f);
			this.K0 = reader.ReadDouble();
			this.FE = reader.ReadDouble();
			this.FN = reader.ReadDouble();
			this.X0 = reader.ReadDouble();
			this.Y0 = reader.ReadDouble();

			this.IsSouthOriented = reader.ReadBoolean();

			M0 = CalcM0(Ellipsoid, Y0);
		}

		public TransverseMercatorToLL(Ellipsoid ellipsoid, Double k0, Double fe, Double fn, Double x0, Double y0, Boolean isSouthOriented)
		{
			Ellipsoid = ellipsoid;
			K0 = k0;
			FE = fe;
			FN = fn;
			X0 = x0;
			Y0 = y0;
			IsSouthOriented = isSouthOriented;
			M0 = CalcM0(Ellipsoid, Y0);
		}

		#region ITransformation Members

		public override ITransformation Invert
		{
			// Returns a new forward transform on each call.
			get { return new TransverseMercatorFromLL(Ellipsoid, K0, FE, FN, X0, Y0, IsSouthOriented); }
		}

		/// <summary>
		/// Berechnet M0 für die gegebene Ordinate
		/// </summary>
		protected static Double CalcM0(Ellipsoid e, Double y0)
		{
			if (e == null) throw new ArgumentNullException("e");

			// y0 is taken as a latitude in degrees. For y0 = 0, dLat and every sine term vanish,
			// so M0 is 0.
			Double dLat = y0 * Math.PI / 180.0;
			return e.A * ((1 - e.E2 / 4.0 - 3 * e.E2 * e.E2 / 64.0 - 5 * e.E2 * e.E2 * e.E2 / 256.0) * dLat -
									(3 * e.E2 / 8.0 + 3 * e.E2 * e.E2 / 32.0 + 45 * e.E2 * e.E2 * e.E2 / 1024.0) * Math.Sin(2.0 * dLat) +
									(15 * e.E2 * e.E2 / 256.0 + 45 * e.E2 * e.E2 * e.E2 / 1024.0) * Math.Sin(4.0 * dLat) -
									35 * e.E2 * e.E2 * e.E2 / 3072.0 * Math.Sin(6.0 * dLat));
		}

		/// <summary>
		/// Write header into stream
		/// </summary>
		public override void Write(Stream toStream)
		{
			BinaryWriter writer = new BinaryWriter(toStream);
			writer.Write(Ellipsoid.Name);
			writer.Write(Ellipsoid.A);
			writer.Write(Ellipsoid.F);
			writer.Write(K0);
			writer.Write(FE);
			writer.Write(FN);
			writer.Write(X0);
			writer.Write(Y0);
			writer.Write(IsSouthOriented);
		}

		/// <summary>
		/// Perform proper transformation
		/// </summary>
		public override GeoPoint Transform(GeoPoint point)
		{
			Double E = Decimal.ToDouble(point.Long);
			Double N = Decimal.ToDouble(point.Lat);

			// Both offsets are negated when south-oriented. With FE = 500000, an easting of 400000
			// gives x = 100000 instead of -100000.
			Double y     = (IsSouthOriented ? -(N - FN) : (N - FN));
			Double x     = (IsSouthOriented ? -(E - FE) : (E - FE));

			{
				// Arc length of the footpoint. At y = 0, M1 equals M0, and the footpoint lies near
				// Y0.
				Double M1 = M0 + (y / K0);
				// 0.046875 is 3/64 and 0.01953125 is 5/256, so the divisor is the same leading
				// factor CalcM0 applies to dLat; sigma is the arc turned into an angle.
				Double sigma = M1 / (Ellipsoid.A * (1 - Ellipsoid.E2 * (0.25 + Ellipsoid.E2 * (0.046875 + 0.01953125 * Ellipsoid.E2))));
				Double sin2Sigma = Math.Sin(2 * sigma);
				Double cos2Sigma = Math.Cos(2 * sigma);
				Double e1xx = Ellipsoid.E1 * Ellipsoid.E1;
				Double e1xxx = e1xx * Ellipsoid.E1;
				// Series in E1 that refines sigma into the footpoint latitude phi1 in radians.
				Double phi1 = sigma + Ellipsoid.E1 * sin2Sigma * ((3.0 / 2.0) - ((27.0 / 32.0) * e1xx)
								+ ((21.0 / 16.0) * Ellipsoid.E1 - ((55.0 / 32.0) * e1xxx)) * 2 * cos2Sigma
								+ ((151.0 / 96.0) * e1xx) * (3 - 4 * sin2Sigma * sin2Sigma)
								+ ((1097.0 / 512.0) * e1xxx) * 4 * cos2Sigma * (1 - 2 * sin2Sigma * sin2Sigma));
				Double sinPhi1 = Math.Sin(phi1);
				Double cosPhi1 = Math.Cos(phi1);
				Double tgPhi1 = sinPhi1 / cosPhi1;

				Double calc = 1 - Ellipsoid.E2 * sinPhi1 * sinPhi1;
				Double v1 = Math.Sqrt(calc);

				// Since v1 = sqrt(calc), this equals x / (K0 * A / v1), the easting offset scaled
				// by the prime vertical radius at phi1.
				Double xx_Ea = x * v1 / (Ellipsoid.A * K0);
				Double xx_Ea_2 = xx_Ea * xx_Ea;


				Double tgPhi1_2 = tgPhi1 * tgPhi1;
				Double n1_2 = Ellipsoid.EE2 * cosPhi1 * cosPhi1;

				// The correction is a multiple of xx_Ea squared, so at x = 0 lat equals phi1 and
				// lon is 0.
				Double lat = phi1 - ((calc * tgPhi1) / (1 - Ellipsoid.E2)) * xx_Ea_2 *
							 (0.5 +
								xx_Ea_2 * (-(5 + 3 * tgPhi1_2 + n1_2 * (10 - (4 * n1_2)) - 9 * Ellipsoid.EE2) / (24.0) +
										   (((61 + (tgPhi1_2 * (90 + (45 * tgPhi1_2)))) +
											 (n1_2 * (298 - 3 * n1_2)) -
											 (252 * Ellipsoid.EE2)) / 720) * xx_Ea_2
								));
				Double lon = xx_Ea * (1 + xx_Ea_2 * (-(1 + 2 * tgPhi1_2 + n1_2) / 6 +
												 (5 - (n1_2 * (2 + 3 * n1_2)) + (tgPhi1_2 * (28 + 24 * tgPhi1_2)) + 8 * Ellipsoid.EE2)
													 * xx_Ea_2 / 120)) / cosPhi1;

				// Converts radians to degrees and adds X0 to longitude only; latitude already
				// starts from Y0 through M0.
				return new GeoPoint((lon * (180.0 / Math.PI)) + X0, lat * (180.0 / Math.PI));
			}
		}

		#endregion
	}
}
