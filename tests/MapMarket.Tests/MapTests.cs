// MapFile and MapView as MapMarket uses them, under Mono: a map file made from an image, binding by
// control points, and the view in a window (drawing over the win32 stand-in, zoom, scrolling,
// selection tools, tracks).
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.Internal.Drawing;
using NUnit.Framework;
using PaintDotNet;

namespace MapMarket.Tests
{
	[TestFixture]
	public class MapTests
	{
		static readonly Color[] Colors = { Color.Black, Color.Red, Color.Lime, Color.Blue, Color.Yellow, Color.Cyan, Color.Magenta, Color.White };
		string dir, mapPath;
		MapFile map;
		Form form;
		MapView view;

		// The image: blocks of 75 x 130 pixels in eight colours.
		static Color Source(int x, int y) { return Colors[(x / 75 + 3 * (y / 130)) % 8]; }

		// Binding used throughout: long = 30 + x / 1000, lat = 60 - y / 1000.
		static GeoPoint Geo(int x, int y) { return new GeoPoint(30 + x / 1000m, 60 - y / 1000m); }

		static ControlPointCollection Points(params Point[] xy)
		{
			var cps = new ControlPointCollection();
			for (int i = 0; i < xy.Length; i++)
				cps[i] = new ControlPoint(xy[i], Geo(xy[i].X, xy[i].Y), true);
			return cps;
		}

		// GIF tiles keep 5 bits a channel, and a neighbour 2 pixels away may show at a block edge.
		static bool Shows(Bitmap shot, Point p, Point mapPoint)
		{
			Color c = shot.GetPixel(p.X, p.Y);
			for (int dx = -2; dx <= 2; dx += 2)
				for (int dy = -2; dy <= 2; dy += 2)
				{
					Color s = Source(mapPoint.X + dx, mapPoint.Y + dy);
					if (Math.Abs(c.R - s.R) <= 8 && Math.Abs(c.G - s.G) <= 8 && Math.Abs(c.B - s.B) <= 8)
						return true;
				}
			return false;
		}

		// The mouse as the user drags it (MapView is sealed, so its handlers are called directly).
		static void Drag(MapView view, params Point[] path)
		{
			Mouse(view, "OnMouseDown", MouseButtons.Left, path[0]);
			foreach (Point p in path)
				Mouse(view, "OnMouseMove", MouseButtons.Left, p);
			Mouse(view, "OnMouseUp", MouseButtons.Left, path[path.Length - 1]);
		}

		static void Mouse(MapView view, string handler, MouseButtons button, Point p)
		{
			typeof(Control).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance)
				.Invoke(view, new object[] { new MouseEventArgs(button, 1, p.X, p.Y, 0) });
		}

		// What the window shows, read back from the screen (after a full repaint unless told otherwise).
		static Bitmap Shot(MapView view, bool refresh = true)
		{
			if (refresh) view.Refresh();
			Application.DoEvents();
			var shot = new Bitmap(view.ClientSize.Width, view.ClientSize.Height);
			using (var g = Graphics.FromImage(shot))
				g.CopyFromScreen(view.PointToScreen(Point.Empty), Point.Empty, shot.Size);
			return shot;
		}

		class Item : MapViewItem
		{
			public Item(int x, int y) : base(Geo(x, y), 0) { }
			protected override void Draw(Graphics g, Point point) { }
			protected override void Measure(Graphics g) { }
			protected override int GetHashCodeImpl() { return LongLat.GetHashCode(); }
			public override Point OffsetBounds { get { return new Point(-2, -2); } }
			public override Size DrawSize { get { return new Size(4, 4); } }
			public override Size SelectSize { get { return new Size(4, 4); } }
		}

		[OneTimeSetUp]
		public void CreateMap()
		{
			dir = Path.Combine(Path.GetTempPath(), "MapTests" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			string image = Path.Combine(dir, "map.png");
			using (var bmp = new Bitmap(600, 520))
			{
				using (var g = Graphics.FromImage(bmp))
					for (int x = 0; x < 600; x += 75)
						for (int y = 0; y < 520; y += 130)
							using (var brush = new SolidBrush(Source(x, y)))
								g.FillRectangle(brush, x, y, 75, 130);
				bmp.Save(image, ImageFormat.Png);
			}
			mapPath = Path.Combine(dir, "map.mmf");
			using (MapFile created = MapFile.FromFile(image, mapPath, null, null))
				Assert.That(created.ImageSize, Is.EqualTo(new Size(600, 520)));
			map = new MapFile(mapPath);

			form = new Form { ClientSize = new Size(320, 240), StartPosition = FormStartPosition.Manual, Location = new Point(0, 0) };
			view = new MapView { Dock = DockStyle.Fill, WorkMode = MapViewWorkMode.Normal };
			form.Controls.Add(view);
			form.Show();
			view.Map = map;
			view.ControlPoints = Binding();
			view.AddFilter(0);
			view.CanSelectItem = true;
		}

		static ControlPointCollection Binding()
		{
			return Points(new Point(0, 0), new Point(500, 20), new Point(40, 480), new Point(590, 510));
		}

		void Reopen()
		{
			view.Map = null;
			map.Dispose();
			map = new MapFile(mapPath);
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
		public void MapFileReadsItsTilesBack()
		{
			using (var dc = DcHandle.CreateCompatibleDC())
			using (var target = BitmapHandle.CreateCompatibleBitmap(dc, 600, 520))
			{
				BitmapHandle old = dc.SelectObject(target);
				map.Draw(dc, new Rectangle(0, 0, 600, 520), Size.Empty, 1f);
				dc.SelectObject(old);
				using (Bitmap drawn = Image.FromHbitmap(target.DangerousGetHandle()))
					foreach (var p in new[] { new Point(10, 10), new Point(300, 200), new Point(590, 510), new Point(270, 400), new Point(599, 300), new Point(300, 519) })
						Assert.That(Shows(drawn, p, p), p.ToString());
			}
			// The image is left free when its map is made: a second map is made from it at once.
			string image = Path.Combine(dir, "map.png"), again = Path.Combine(dir, "again.mmf");
			MapFile.FromFile(image, again, null, null).Dispose();
			MapFile.FromFile(image, again, null, null).Dispose();
			// A file refused as no map file is left free too: a map is made over it.
			File.WriteAllText(again, "no map");
			Assert.Throws<MapFileException>(() => new MapFile(again));
			MapFile.FromFile(image, again, null, null).Dispose();
		}

		[Test]
		public void BindingConvertsBothWaysAlsoAfterReload()
		{
			var pixel = new Point(333, 222);
			for (int pass = 0; pass < 3; pass++)
			{
				Assert.That(map.GeoPointToPoint(Geo(333, 222)), Is.EqualTo(pixel));
				Assert.That((double)map.PointToGeoPoint(pixel).Long, Is.EqualTo(30.333).Within(1e-6));
				Assert.That((double)map.PointToGeoPoint(pixel).Lat, Is.EqualTo(59.778).Within(1e-6));
				Assert.That(view.ControlPoints[3].LongLat, Is.EqualTo(Geo(590, 510)), "pass " + pass);
				// MapMarket saves the points when they are set, then opens the map again.
				view.ControlPoints = new ControlPointCollection(view.ControlPoints);
				Reopen();
			}
		}

		[Test]
		public void ViewShowsTheMapZoomsAndScrolls()
		{
			var probes = new[] { new Point(20, 20), new Point(160, 100), new Point(230, 170) };
			view.TopLeftOffset = Point.Empty;
			Bitmap shot = Shot(view);
			foreach (var p in probes)
				Assert.That(Shows(shot, p, p), p.ToString());

			view.ZoomIn();
			Assert.That(view.ZoomFactor.Ratio, Is.GreaterThan(1));
			shot = Shot(view);
			foreach (var p in probes)
				Assert.That(Shows(shot, p, view.ClientToMap(p)), "zoomed in " + p);

			view.ZoomOut();
			view.ZoomOut();
			Assert.That(view.ZoomFactor.Ratio, Is.LessThan(1));
			shot = Shot(view);
			foreach (var p in probes)
				Assert.That(Shows(shot, p, view.ClientToMap(p)), "zoomed out " + p);
			// Zoomed out until a scroll bar goes away, the view shows the map, not only the strip the bar uncovered.
			view.ZoomOut();
			Assert.That(view.HorizontalScroll.Visible, Is.False);
			shot = Shot(view);
			foreach (var p in probes)
				Assert.That(Shows(shot, p, view.ClientToMap(p)), "scroll bar gone " + p);
			view.ZoomIn();

			view.ZoomIn();
			view.TopLeftOffset = new Point(140, 190);
			Assert.That(view.ClientToMap(new Point(20, 20)), Is.EqualTo(new Point(160, 210)));
			shot = Shot(view);
			foreach (var p in probes)
				Assert.That(Shows(shot, p, view.ClientToMap(p)), "scrolled " + p);
			// Scrolled both ways from a drawn view, the strips along both edges show the map (Mono repainted their shared corner only).
			view.TopLeftOffset = new Point(100, 150);
			view.Update();
			shot = Shot(view);
			for (int i = 10; i < 300; i += 10)
				foreach (var p in new[] { new Point(i, 20), new Point(20, i * 2 / 3) })
					Assert.That(Shows(shot, p, view.ClientToMap(p)), "scrolled both ways " + p);
			// Scrolled to the end, the map's last column and row are in view, not under the scroll bars.
			view.TopLeftOffset = new Point(10000, 10000);
			Point last = view.MapToClient(new Point(599, 519));
			Assert.That(Shows(Shot(view), last, new Point(599, 519)), last.ToString());
			// Enlarged smoothly (3:2), the seams of the map's 256-pixel tiles show the map, not lines of the background.
			view.BestQualityDraw = true;
			view.ZoomIn();
			view.TopLeftOffset = new Point(140, 190);
			shot = Shot(view);
			view.BestQualityDraw = false;
			foreach (var p in new[] { new Point(243, 110), new Point(244, 110), new Point(100, 193), new Point(100, 194) })
				Assert.That(Shows(shot, p, view.ClientToMap(p)), "seam " + p);
			// Scrolled to the bottom-right at 3:2 (where the map's first row in view, 371, starts half a client pixel up),
			// the view's last row and column show the map, not back colour.
			form.ClientSize = new Size(318, 239);
			view.TopLeftOffset = new Point(10000, 10000);
			shot = Shot(view);
			var viewSize = (Size)typeof(MapView).GetProperty("ViewSize", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(view);
			Assert.That(Enumerable.Range(0, viewSize.Width).Select(x => new Point(x, viewSize.Height - 1))
				.Concat(Enumerable.Range(0, viewSize.Height).Select(y => new Point(viewSize.Width - 1, y)))
				.All(p => shot.GetPixel(p.X, p.Y).ToArgb() != view.BackColor.ToArgb()), "map to the view's last row and column");
			form.ClientSize = new Size(320, 240);
			view.ZoomOut();
			// A strip painted on its own while the cache is out of date (as after a scroll) matches the whole view repainted,
			// also where the strip's source starts off a whole client pixel (3:4, 3:2).
			foreach (var zoom in new[] { new ScaleFactor(1, 1), new ScaleFactor(3, 4), new ScaleFactor(3, 2) })
			{
				view.ZoomFactor = zoom;
				view.TopLeftOffset = new Point(102, 104);
				shot = Shot(view);
				typeof(MapView).GetField("_validCacheBitmap", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(view, false);
				var strip = new Rectangle(60, 100, 30, 60);
				view.Invalidate(strip);
				view.Update();
				Bitmap part = Shot(view, false);
				for (int x = strip.Left; x < strip.Right; x++)
					for (int y = strip.Top; y < strip.Bottom; y++)
						Assert.That(part.GetPixel(x, y), Is.EqualTo(shot.GetPixel(x, y)), zoom.Ratio + " strip " + new Point(x, y));
			}
			// At 1:2 the map (300 x 260) is smaller than the view: shrunk and enlarged again, the view shows back colour outside it.
			view.ZoomFactor = new ScaleFactor(1, 2);
			foreach (var size in new[] { new Size(320, 280), new Size(250, 200), new Size(320, 280) })
			{
				form.ClientSize = size;
				Application.DoEvents();
			}
			shot = Shot(view);
			Assert.That(Enumerable.Range(0, 320 * 280).Select(i => new Point(i % 320, i / 320)).Where(p => p.X >= 300 || p.Y >= 260)
				.All(p => shot.GetPixel(p.X, p.Y).ToArgb() == view.BackColor.ToArgb()), "back colour outside the map");
			form.ClientSize = new Size(320, 240);
			view.ZoomFactor = new ScaleFactor(1, 1);
		}

		[Test]
		public void SelectionToolsSelectTheItemsInside()
		{
			var a = new Item(50, 50);
			var b = new Item(150, 60);
			var c = new Item(60, 150);
			var d = new Item(250, 170);
			view.TopLeftOffset = Point.Empty;
			view.Items.AddRange(new MapViewItem[] { a, b, c, d });
			try
			{
				view.SelectionMode = MapViewSelectionMode.Rectangle;
				Drag(view, new Point(20, 20), new Point(100, 80), new Point(170, 100));
				Assert.That(view.SelectedItems, Is.EquivalentTo(new[] { a, b }));

				view.SelectionMode = MapViewSelectionMode.Ellipse;
				Drag(view, new Point(20, 20), new Point(100, 180));
				Assert.That(view.SelectedItems, Is.EquivalentTo(new[] { a, c }));

				view.SelectionMode = MapViewSelectionMode.Lasso;
				Drag(view, new Point(140, 40), new Point(270, 40), new Point(270, 190), new Point(140, 190));
				Assert.That(view.SelectedItems, Is.EquivalentTo(new[] { b, d }));
			}
			finally
			{
				view.Items.Clear();
			}
		}

		[Test]
		public void TrackIsDrawnFromTheStartOfItsViewableInterval()
		{
			var t0 = new DateTime(2024, 5, 1, 10, 0, 0);
			var track = new MapViewTrack();
			track.Add(t0, Geo(20, 60));
			track.Add(t0.AddMinutes(10), Geo(120, 100));
			track.Add(t0.AddMinutes(20), Geo(220, 60));
			track.Color = Color.FromArgb(255, 128, 0);
			track.Width = 3;
			track.ShowText = false;
			view.TopLeftOffset = Point.Empty;
			view.ShowTrack = true;
			view.Tracks.Add(track);
			track.ViewableInterval = new DateTimeInterval(t0.AddMinutes(5), t0.AddMinutes(20));
			try
			{
				Bitmap shot = Shot(view);
				// The drawn line starts halfway between the first two points, at (70, 80).
				Assert.That(shot.GetPixel(95, 90), Is.EqualTo(track.Color));
				Assert.That(shot.GetPixel(170, 80), Is.EqualTo(track.Color));
				Assert.That(shot.GetPixel(45, 70), Is.Not.EqualTo(track.Color));
				Assert.That(shot.GetPixel(95, 110), Is.Not.EqualTo(track.Color));
				// Each point is marked, the last too.
				Assert.That(new[] { shot.GetPixel(120, 100), shot.GetPixel(220, 60) }, Is.All.EqualTo(Color.FromArgb(255, 255, 255)));
				// With time labels: after the clipped start they are the points' own.
				track.ShowText = true;
				track.Font = SystemFonts.DefaultFont;
				using (Graphics g = Graphics.FromImage(shot))
					typeof(MapViewTrack).GetMethod("DrawImplementation", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(track, new object[] { g, null });
				// The labels are outlined in the inverted colour, readable over any map.
				Color outline = Color.FromArgb(0, 127, 255);
				Assert.That(Enumerable.Range(220, 60).Any(x => Enumerable.Range(60, 30).Any(y => shot.GetPixel(x, y) == outline)));
				// The length counts the segments drawn: all of them, unless gaps longer than SplitInterval split the track.
				double length = track.TrackLength;
				Assert.That(length, Is.GreaterThan(0));
				track.DetectInterval = true;
				track.SplitInterval = TimeSpan.FromMinutes(5);
				Assert.That(track.TrackLength, Is.EqualTo(0));
				track.SplitInterval = TimeSpan.FromMinutes(15);
				Assert.That(track.TrackLength, Is.EqualTo(length));
				// Emptied on the map, the track draws nothing more.
				track.Clear();
				using (Graphics g = Graphics.FromImage(shot))
					typeof(MapViewTrack).GetMethod("DrawImplementation", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(track, new object[] { g, null });
				Assert.That(Shot(view).GetPixel(170, 80), Is.Not.EqualTo(track.Color));
			}
			finally
			{
				view.Tracks.Clear();
			}
		}
	}
}
