/*
 * Describes a geodetic datum as an ellipsoid plus shift, rotation and scale parameters relative to
 * WGS 84, and builds the matching transformation to WGS 84 from them on first use. A static list
 * holds the predefined datums, while the named static properties create a new instance on every
 * access.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;

// datums, ellipsoids (Earth approximations):
// http://www.colorado.edu/geography/gcraft/contents.html
// http://en.wikipedia.org/wiki/Helmert_transformation
// http://pubs.usgs.gov/pp/1395/report.pdf (free)
// http://www.posc.org/livelibrary

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// Instances cannot change after construction because every setter is private, which keeps the
	/// cached transformation consistent with the parameters.
	/// </summary>
	public sealed class Datum
	{
		public string Name
		{
			get; private set;
		}

		public Ellipsoid Ellipsoid
		{
			get; private set;
		}

		public double DX
		{
			get; private set;
		}

		public double DY
		{
			get; private set;
		}

		public double DZ
		{
			get; private set;
		}

		public double WX
		{
			get; private set;
		}

		public double WY
		{
			get; private set;
		}

		public double WZ
		{
			get; private set;
		}

		public double MS
		{
			get; private set;
		}

		public Datum(string name, Ellipsoid ellipsoid, double dx, double dy, double dz, double wx, double wy, double wz, double ms)
		{
			Name = name;
			this.Ellipsoid = ellipsoid;
			DX = dx;
			DY = dy;
			DZ = dz;
			WX = wx;
			WY = wy;
			WZ = wz;
			this.MS = ms;
		}

		/// <summary>
		/// Holds the transformation built on the first access of ToWgs84, so later accesses reuse
		/// it.
		/// </summary>
		private ITransformation toWgs84;
		public ITransformation ToWgs84
		{
			get
			{
				if (toWgs84 != null)
				{
					return toWgs84;
				}

				// Any nonzero rotation or scale term selects the Helmert form, even with zero
				// shift; Pulkovo 1942 has WY = -0.35, so it takes this branch.
				if (this.WX != 0 || this.WY != 0 || this.WZ != 0 || this.MS != 0)
				{
					this.toWgs84 = new HelmertTransformation(this.Ellipsoid, Ellipsoid.Wgs84, this.DX, this.DY, this.DZ, this.WX, this.WY, this.WZ, this.MS);
				}

				// A shift alone gives Molodensky. With all nine parameters zero, as for WGS 84, the
				// result is null and is rebuilt on every access.
				else if (this.DX != 0 || this.DY != 0 || this.DZ != 0)
				{
					this.toWgs84 = new MolodenskyTransformation(this.Ellipsoid, Ellipsoid.Wgs84, this.DX, this.DY, this.DZ);
				}

				return this.toWgs84;
			}
		}

		/// <summary>
		/// Datums exposes these exact instances, so their ToWgs84 caches are shared by all callers.
		/// </summary>
		private static readonly List<Datum> DefaultDatums = new List<Datum>()
		{
			new Datum("Pulkovo 1942", Ellipsoid.Krasovsky1940,
				23.92, -141.27, -80.9,		// dx, dy, dz
				0, -0.35, -0.82, -0.00000012),		// wx,wy,wz, ms
			new Datum("WGS 84", Ellipsoid.Wgs84, 0, 0, 0, 0, 0, 0, 0),
		};

		public static ReadOnlyCollection<Datum> Datums
		{
			get
			{
				return Datum.DefaultDatums.AsReadOnly();
			}
		}

		/// <summary>
		/// A new object is built on each access, so its ToWgs84 cache is separate from the list
		/// entry of the same name.
		/// </summary>
		public static Datum Pulkovo1942
		{
			get
			{
				return new Datum("Pulkovo 1942", Ellipsoid.Krasovsky1940,
					23.92, -141.27, -80.9,		// dx, dy, dz
					0, -0.35, -0.82, -0.00000012);		// wx,wy,wz, ms
			}
		}

		public static Datum Wgs84
		{
			get
			{
				return new Datum("WGS 84", Ellipsoid.Wgs84, 0, 0, 0, 0, 0, 0, 0);
			}
		}
	}
}
