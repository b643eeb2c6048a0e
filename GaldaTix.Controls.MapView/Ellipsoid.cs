using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// Provides a description of an ellipsoid.
	/// </summary>
	public sealed class Ellipsoid
	{
		#region Fields (2)

		/// <summary>
		/// Reference ellipsoids as semi-major axis in metres and flattening f; for example WGS 84
		/// has a = 6378137 and f = 1/298.257223563.
		/// </summary>
		private static readonly List<Ellipsoid> DefaultEllipsoids = new List<Ellipsoid>
		{
			new Ellipsoid("Airy 1830", 6377563.396 /* m */, 1 / 299.3249646),
			new Ellipsoid("Modified Airy", 6377340.189 /* m */, 1 / 299.3249646),
			new Ellipsoid("Australian National", 6378160  /* m */, 1 / 298.25),
			new Ellipsoid("Bessel 1841", 6377397.155  /* m */, 1 / 299.15281285),
			new Ellipsoid("Bessel 1841 (Namibia)", 6377483.865 /* m */, 1 / 299.15281285),
			new Ellipsoid("Bessel 1841 (Norway)", 6377492.0176 /* m */, 1 / 299.1528),
			new Ellipsoid("Clarke 1858", 6378350.87      /* m */, 1 / 294.26),
			new Ellipsoid("Clarke 1866", 6378206.4       /* m */, 1 / 294.9786982),
			new Ellipsoid("Clarke 1880", 6378249.145     /* m */, 1 / 293.465),
			new Ellipsoid("Clarke 1880 IGN", 6378249.2      /* m */, 1 / 293.466021),
			new Ellipsoid("Clarke 1880 Palestine", 6378300.789    /* m */, 1 / 293.466),
			new Ellipsoid("Everest (1948)", 6377304.063  /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (India 1830)", 6377276.345  /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (India 1956)", 6377301.243  /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (Malaysia 1969)", 6377295.664  /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (Pakistan)", 6377309.613 /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (Sabah Sarawak)", 6377298.556 /* m */, 1 / 300.8017),
			new Ellipsoid("Everest (Timbalai)", 6377298.561 /* m */, 1 / 300.8017),
			new Ellipsoid("Modified Fischer 1960", 6378155    /* m */, 1 / 298.3),
			new Ellipsoid("GRS 80", 6378137     /* m */, 1 / 298.257222101),
			new Ellipsoid("Hayford 1909", 6378388       /* m */, 1 / 296.959263),
			new Ellipsoid("Helmert 1906", 6378200       /* m */, 1 / 298.3),
			new Ellipsoid("Hough 1960", 6378270       /* m */, 1 / 297.0),
			new Ellipsoid("Indonesian 1974", 6378160       /* m */, 1 / 298.247),
			new Ellipsoid("International 1924", 6378388       /* m */, 1 / 297.0),
			new Ellipsoid("Krasovsky 1940", 6378245       /* m */, 1 / 298.3),
			new Ellipsoid("South American 1969", 6378160       /* m */, 1 / 298.25),
			new Ellipsoid("WGS 72", 6378135     /* m */, 1 / 298.26),
			new Ellipsoid("WGS 84", 6378137     /* m */, 1 / 298.257223563)
		};

		#endregion Fields 

		#region Methods (2)

		private static Ellipsoid GetEllipsoidByName(String name)
		{
			// Null and empty names are both rejected with ArgumentNullException.
			if (String.IsNullOrEmpty(name))
				throw new ArgumentNullException("name");

			return DefaultEllipsoids.Find(
				delegate(Ellipsoid ellipsoid)
				{
					// Matching ignores case; an unknown name yields null from Find rather than an
					// exception.
					return String.Compare(name, ellipsoid.Name, true) == 0;
				}
			);
		}

		#endregion Methods 

		#region Properties (7)

		/// <summary>
		/// Gets or sets the name of the ellipsoid.
		/// </summary>
		public String Name
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets or sets the semi-major axis of this ellipsoid (in meters).
		/// </summary>
		public Double A
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the flattening factor.
		/// </summary>
		public Double F
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the first eccentric square E2 (squared)
		/// </summary>
		public Double E2
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the E1
		/// </summary>
		public Double E1
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets the second eccentric square E2 (squared)
		/// </summary>
		public Double EE2
		{
			get;
			private set;
		}

		/// <summary>
		/// Eccentricities are derived once here, so A and F must never change after construction.
		/// </summary>
		internal Ellipsoid(String name, Double a, Double f)
		{
			Name = name;
			A = a;
			F = f;

			//this is ((a*a)-(b*b)) / (a*a)
			E2 = (2.0 * F) - (F * F);
			// E1 = (1 - sqrt(1 - e²)) / (1 + sqrt(1 - e²)); for WGS 84, e² ≈ 0.00669438 gives E1 ≈
			// 0.00167922, as used by the inverse meridian series.
			E1 = (1.0 - Math.Sqrt(1.0 - E2)) / (1.0 + Math.Sqrt(1.0 - E2));
			// Second eccentricity squared e'² = e²/(1 - e²); for WGS 84 this is ≈ 0.00673950.
			EE2 = E2 / (1 - E2);
		}

		public static ReadOnlyCollection<Ellipsoid> Ellipsoids
		{
			// Read-only wrapper over the shared list, so callers cannot add or remove entries.
			get { return DefaultEllipsoids.AsReadOnly(); }
		}

		public static Ellipsoid Krasovsky1940
		{
			// Each call runs a name search over the list.
			get { return GetEllipsoidByName("Krasovsky 1940"); }
		}

		public static Ellipsoid Wgs84
		{
			get { return GetEllipsoidByName("WGS 84"); }
		}
		#endregion Properties
	}
}
