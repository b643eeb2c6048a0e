// MapView.dll and GaldaTix.Internal.dll parts as MapMarket joins them: the view's zoom table and
// rectangle fitting, datum and projection maths, and the control-point fit of a map file.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GaldaTix.Controls.MapView;
using NUnit.Framework;
using PaintDotNet;

namespace MapMarket.Tests
{
	[TestFixture]
	public class LibrariesTests
	{
		string dir;
		MapFile map;
		Form form;
		MapView view;

		// A 1024 x 768 map bound as long = 30 + x / 1000, lat = 60 - y / 2000.
		static GeoPoint Geo(int x, int y) { return new GeoPoint(30 + x / 1000m, 60 - y / 2000m); }

		static ControlPointCollection Points(params Point[] xy)
		{
			var cps = new ControlPointCollection();
			for (int i = 0; i < xy.Length; i++)
				cps[i] = new ControlPoint(xy[i], Geo(xy[i].X, xy[i].Y), true);
			return cps;
		}

		[OneTimeSetUp]
		public void CreateView()
		{
			dir = Path.Combine(Path.GetTempPath(), "LibrariesTests" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			string image = Path.Combine(dir, "map.png");
			using (var bmp = new Bitmap(1024, 768))
				bmp.Save(image, ImageFormat.Png);
			map = MapFile.FromFile(image, Path.Combine(dir, "map.mmf"), null, null);
			form = new Form { ClientSize = new Size(200, 150), StartPosition = FormStartPosition.Manual };
			view = new MapView { Dock = DockStyle.Fill, WorkMode = MapViewWorkMode.Normal };
			form.Controls.Add(view);
			form.Show();
			view.Map = map;
		}

		[OneTimeTearDown]
		public void Cleanup()
		{
			if (form != null) form.Dispose();
			if (map != null) map.Dispose();
			Directory.Delete(dir, true);
		}

		[Test]
		public void ZoomStepsThroughTheFactorsTheMapAllows()
		{
			// 3:20 and 1:4 would make the map smaller than a 256-pixel tile, so 1:2 is the end.
			view.ZoomFactor = ScaleFactor.OneToOne;
			var expected = new[] { new ScaleFactor(3, 4), new ScaleFactor(1, 2), new ScaleFactor(1, 2) };
			foreach (var sf in expected)
			{
				view.ZoomOut();
				Assert.That(view.ZoomFactor, Is.EqualTo(sf));
			}
			view.ZoomFactor = new ScaleFactor(4, 2);
			view.ZoomIn();
			Assert.That(view.ZoomFactor, Is.EqualTo(new ScaleFactor(5, 1)));
			view.ZoomFactor = new ScaleFactor(1, 100);
			Assert.That(view.ZoomFactor, Is.EqualTo(view.MinZoomFactor));
			Assert.That(view.MinZoomFactor, Is.EqualTo(new ScaleFactor(1, 2)));
			// Without a map the wheel's zoom does nothing.
			using (var empty = new MapView())
			{
				empty.ZoomIn();
				empty.ZoomOut();
			}
		}

		[Test]
		public void MemoryMappedFileReadsAndWritesOnFromItsPosition()
		{
			string path = Path.Combine(dir, "mapped.bin");
			File.WriteAllBytes(path, Enumerable.Range(0, 200000).Select(i => (byte)i).ToArray());
			using (var file = new GaldaTix.Internal.MemoryMappedFile(path))
			{
				var buffer = new byte[3];
				file.Position = 70000;
				Assert.That(file.Read(buffer, 0, 3), Is.EqualTo(3));
				Assert.That(buffer, Is.EqualTo(new byte[] { 112, 113, 114 }));
				file.Write(new byte[] { 1, 2 }, 0, 2);
				file.Write(new byte[] { 3, 4 }, 0, 2);
				Assert.That(file.Position, Is.EqualTo(70007));
			}
			Assert.That(File.ReadAllBytes(path).Skip(70000).Take(8), Is.EqualTo(new byte[] { 112, 113, 114, 1, 2, 3, 4, 119 }));
		}

		[Test]
		public void VisibleRectangleFitsTheWindow()
		{
			// Client diagonal 250 over rectangle diagonal 375: zoom 2:3, off the table.
			view.VisibleMapRectangle = new Rectangle(0, 0, 300, 225);
			Assert.That(view.ZoomFactor.Ratio, Is.EqualTo(2 / 3d).Within(1e-4));
			// The visible part keeps the centre; the scroll bars then shown cover the rest of the client.
			Rectangle visible = view.VisibleMapRectangle;
			Assert.That(visible.X + visible.Width / 2, Is.InRange(149, 151));
			Assert.That(visible.Y + visible.Height / 2, Is.InRange(111, 113));
			Point corner = view.MapToClient(new Point(visible.Right, visible.Bottom));
			Assert.That(corner.X, Is.InRange(199 - SystemInformation.VerticalScrollBarWidth, 201 - SystemInformation.VerticalScrollBarWidth));
			Assert.That(corner.Y, Is.InRange(149 - SystemInformation.HorizontalScrollBarHeight, 151 - SystemInformation.HorizontalScrollBarHeight));
			view.ZoomFactor = ScaleFactor.OneToOne;
		}

		[Test]
		public void Pulkovo1942ToWgs84()
		{
			// Moscow; reference: exact 7-parameter Helmert over ECEF with the datum's GOST R 51794
			// parameters as coordinate-frame rotations.
			ITransformation toWgs84 = Datum.Pulkovo1942.ToWgs84;
			GeoPoint wgs = toWgs84.Transform(new GeoPoint(37.62m, 55.75m));
			Assert.That((double)wgs.Long, Is.EqualTo(37.6181267).Within(2e-5));
			Assert.That((double)wgs.Lat, Is.EqualTo(55.7500364).Within(2e-5));
		}

		[Test]
		public void TransverseMercatorBothWays()
		{
			// Snyder, Map Projections - A Working Manual, p. 61: Clarke 1866, 75 W, k0 0.9996.
			var clarke = Ellipsoid.Ellipsoids.Single(e => e.Name == "Clarke 1866");
			ITransformation tm = new TransverseMercatorFromLL(clarke, 0.9996, 0, 0, -75, 0);
			GeoPoint xy = tm.Transform(new GeoPoint(-73.5m, 40.5m));
			Assert.That((double)xy.Long, Is.EqualTo(127106.5).Within(0.1));
			Assert.That((double)xy.Lat, Is.EqualTo(4484124.4).Within(0.1));
			GeoPoint ll = tm.Invert.Transform(xy);
			Assert.That((double)ll.Long, Is.EqualTo(-73.5).Within(1e-7));
			Assert.That((double)ll.Lat, Is.EqualTo(40.5).Within(1e-7));
		}

		[Test]
		public void ControlPointsFitOnePointTwoPointsAndMany()
		{
			try
			{
				// One point: a shift by the point's offset.
				view.ControlPoints = Points(new Point(100, 100));
				Assert.That(map.CanTransform);
				Assert.That(map.GeoPointToPoint(new GeoPoint(30.1m + 5, 59.95m - 3)), Is.EqualTo(new Point(105, 97)));

				// Two points: a mirrored similarity through both (here with equal axis scales), also on a map not bound before.
				var cps = Points(new Point(100, 100), new Point(900, 700));
				for (int i = 0; i < 2; i++)
					cps[i] = new ControlPoint(cps[i].XY, new GeoPoint(30 + cps[i].XY.X / 1000m, 60 - cps[i].XY.Y / 1000m), true);
				view.ControlPoints = new ControlPointCollection();
				view.ControlPoints = cps;
				Assert.That(map.CanTransform);
				Assert.That(map.GeoPointToPoint(new GeoPoint(30.5m, 59.8m)), Is.EqualTo(new Point(500, 200)));

				// Many points: the spline passes through them and keeps an affine binding exact.
				view.ControlPoints = Points(new Point(0, 0), new Point(1000, 30), new Point(20, 760), new Point(1010, 740), new Point(400, 300));
				Assert.That(map.GeoPointToPoint(Geo(1000, 30)), Is.EqualTo(new Point(1000, 30)));
				Assert.That(map.GeoPointToPoint(Geo(700, 500)), Is.EqualTo(new Point(700, 500)));
				Assert.That((double)map.PointToGeoPoint(new Point(250, 650)).Lat, Is.EqualTo(59.675).Within(1e-9));
				Assert.That((double)map.MapRectangle.Right, Is.EqualTo(31.023).Within(1e-9));

				// Points on one line give no fit: the map no longer transforms.
				view.ControlPoints = Points(new Point(0, 0), new Point(100, 100), new Point(300, 300));
				Assert.That(map.CanTransform, Is.False);
				Assert.That(map.MapRectangle, Is.EqualTo(GeoRectangle.Empty));
				Assert.Throws<MapSourceDontCanTransformException>(() => map.PointToGeoPoint(Point.Empty));
			}
			finally
			{
				view.ControlPoints = new ControlPointCollection();
			}
		}
	}
}
