/*
 * Converts between longitude/latitude in degrees and Mercator plane coordinates. MercatorFromLL
 * projects to the plane and MercatorToLL projects back. Both share six parameters: A times K0
 * scales radians to plane units, E enters as an eccentricity term, FE and FN offset x and y, and
 * X0 is a longitude in degrees. MercatorFromLL inherits the parameters and the serialization and
 * overrides only Invert and Transform, each Invert building the opposite class from the same
 * values.
 */
using System;
using System.IO;

namespace GaldaTix.Controls.MapView
{
	public class MercatorToLL : Transformation
	{
		public double A { get; private set; }
		public double E { get; private set; }
		public double K0 { get; private set; }
		public double FE { get; private set; }
		public double FN { get; private set; }
		public double X0 { get; private set; }

        /// <summary>
        /// Reads six doubles in the same order that Write emits them; the reader is not disposed,
        /// so the stream stays open.
        /// </summary>
        public MercatorToLL(Stream fromStream)
        {
            BinaryReader reader = new BinaryReader(fromStream);
            A = reader.ReadDouble();
            E = reader.ReadDouble();
            K0 = reader.ReadDouble();
            FE = reader.ReadDouble();
            FN = reader.ReadDouble();
            X0 = reader.ReadDouble();
        }

		public MercatorToLL(double a, double e, double k0, double fe, double fn, double x0)
		{
			A = a;
			E = e;
			K0 = k0;
			FE = fe;
			FN = fn;
			X0 = x0;
		}
    
        public override ITransformation Invert
        {
            get
            {
                return new MercatorFromLL(A, E, K0, FE, FN, X0);
            }
        }

        public override void Write(Stream toStream)
        {
            BinaryWriter writer = new BinaryWriter(toStream);
            writer.Write(A);
            writer.Write(E);
            writer.Write(K0);
            writer.Write(FE);
            writer.Write(FN);
            writer.Write(X0);
        }


        public override GeoPoint Transform(GeoPoint point)
        {
            double x = (double)point.Long; // Easting [m]
            double y = (double)point.Lat; //Northing [m]

            // t and phi form an intermediate latitude from the northing; the series in even powers
            // of E then corrects it to latitude. For example, y equal to FN gives t 1, phi 0 and
            // lat 0.
            double t = Math.Exp((FN - y) / (A * K0));
            double phi = Math.PI / 2 - 2 * Math.Atan(t);
            double e2 = E * E;
            double e4 = e2 * e2;
            double e6 = e2 * e4;
            double e8 = e4 * e4;
            double lat = phi + (+e2 / 2 + 5 * e4 / 24 + e6 / 12 + 13 * e8 / 360) * Math.Sin(2 * phi) +
                (7 * e4 / 48 + 29 * e6 / 240 + 811 * e8 / 11520) * Math.Sin(4 * phi) +
                (7 * e6 / 120 + 81 * e8 / 1120) * Math.Sin(6 * phi) + (4279 * e8 / 161280) * Math.Sin(8 * phi);

            // Longitude is the easting offset divided by A times K0, converted from radians to
            // degrees, plus X0.
            return new GeoPoint((x - FE) / (A * K0) * 180 / Math.PI + X0, lat * (180 / Math.PI));
        }
    }

	public class MercatorFromLL : MercatorToLL
	{
        public MercatorFromLL(Stream fromStream) : base(fromStream)
        {
        }

		public MercatorFromLL(double a, double e, double k0, double fe, double fn, double x0) :
			base(a, e, k0, fe, fn, x0)
		{
		}

        public override ITransformation Invert
        {
            get
            {
                return new MercatorToLL(A, E, K0, FE, FN, X0);
            }
        }


        public override GeoPoint Transform(GeoPoint point)
        {
            double x = (double)point.Long;
            double y = (double)point.Lat;
            double lam = x * Math.PI / 180; // this is lamda
            double phi = y * Math.PI / 180;  //this is phi
            double sinPhi = Math.Sin(phi);
            // Latitude 0 gives tan(pi/4) = 1 and a log of 0, so y equals FN; the log grows without
            // bound as latitude nears plus or minus 90.
            return new GeoPoint(FE + A * K0 * (lam - X0 * Math.PI / 180),
                FN + A * K0 * Math.Log(Math.Tan(Math.PI / 4 + phi / 2) * Math.Pow((1 - E * sinPhi) / (1 + E * sinPhi), E / 2)));
        }
    }
}
