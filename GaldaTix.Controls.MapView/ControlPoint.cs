using System;
using System.Drawing;

namespace GaldaTix.Controls.MapView
{
	/// <summary>
	/// A structure stored the geographically position and pixel position in the map. 
	/// </summary>
	public class ControlPoint
	{
		#region Fields (3)

		/// <summary>
		/// Pixel position on the map image, tied to LongLat.
		/// </summary>
		private Point xy;
		private GeoPoint longLat;
		private bool active;

		#endregion Fields

		#region Constructors (4)

		public ControlPoint()
		{
		}

		public ControlPoint(ControlPoint cp)
		{
			if (cp == null)
				throw new ArgumentNullException("cp");

			xy = cp.XY;
			longLat = cp.LongLat;
			active = cp.Active;
		}

		public ControlPoint(Point xy, GeoPoint longLat, Boolean active)
		{
			this.xy = xy;
			this.longLat = longLat;
			this.active = active;
		}

		public ControlPoint(Int32 x, Int32 y, Double @long, Double lat, Boolean active)
		{
			xy = new Point(x, y);
			longLat = new GeoPoint(@long, lat);
			this.active = active;
		}

		#endregion

		#region Properties (3)

		/// <summary>
		/// Gets or sets the XY.
		/// </summary>
		/// <value>The XY.</value>
		public Point XY
		{
			get { return xy; }
			set { xy = value; }
		}

		/// <summary>
		/// Gets or sets the longitude latitude.
		/// </summary>
		/// <value>The longitude latitude.</value>
		public GeoPoint LongLat
		{
			get { return longLat; }
			set { longLat = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether the ControlPoints is active or not.
		/// </summary>
		/// <value><c>true</c> if active; otherwise, <c>false</c>.</value>
		public Boolean Active
		{
			get { return active; }
			set { active = value; }
		}

		#endregion

		public override Boolean Equals(object obj)
		{
			// Exact type match, so a subclass is never equal to a base ControlPoint.
			if (obj == null || GetType() != obj.GetType())
				return false;

			ControlPoint cp = (ControlPoint) obj;
			// Active is ignored by equality and hashing, so two points that differ only in Active
			// compare equal.
			return cp.XY == XY && cp.LongLat == LongLat;
		}

		public override Int32 GetHashCode()
		{
			return xy.GetHashCode() ^ longLat.GetHashCode();
		}

		public override String ToString()
		{
			return String.Concat("{XY=", xy, ",LongLat=", LongLat, "}");
		}
	}
}
