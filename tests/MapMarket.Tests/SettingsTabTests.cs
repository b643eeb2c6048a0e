// Jobs of the «Настройка» tab run through MainForm's own handlers against the server stand-in:
// «Общие» (the settings grid), «Карта» (map files, binding, map list and switching),
// «Транспорт» and «Агенты»; file and colour dialogs are answered from a timer.
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket;
using GaldaTix.MapMarket.Properties;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture, Timeout(30000)]
	public class SettingsTabTests
	{
		const BindingFlags Any = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		AppFixture app;

		[TearDown]
		public void Close() { if (app != null) app.Dispose(); app = null; }

		void Open(string page)
		{
			app = AppFixture.Open();
			Assert.IsTrue(app.Select(page));
		}

		object Call(string method, params object[] args)
		{
			try { return typeof(MainForm).GetMethod(method, Any).Invoke(app.Form, args); }
			catch (TargetInvocationException e) { throw e.InnerException; }
		}

		T Field<T>(string name) { return (T)typeof(MainForm).GetField(name, Any).GetValue(app.Form); }

		object Scalar(string sql)
		{
			using (var cmd = app.Db.CreateSqlCommand(sql))
				return cmd.ExecuteScalar();
		}

		MapView Map { get { return app.MapView; } }
		string MapName { get { return Path.GetFileName(((MapFile)Map.Map).FileName); } }
		C1FlexGrid Points { get { return app.Get<C1FlexGrid>("grdControlPoints"); } }

		static void On(Control c, string what, object args)
		{
			c.GetType().GetMethod("On" + what, Any, null, new[] { args.GetType() }, null).Invoke(c, new[] { args });
		}

		static void Mouse(Control c, string what, MouseButtons button, int x, int y)
		{
			On(c, "Mouse" + what, new MouseEventArgs(button, 1, x, y, 0));
		}

		/// <summary>Clicks (or double-clicks) a grid cell where the user would: the pointer over it, then the grid's handler.</summary>
		void ClickCell(string grid, int row, string col, bool twice = false)
		{
			var g = app.Get<C1FlexGrid>(grid);
			var r = g.GetCellRect(row, g.Cols[col].Index, true);
			Cursor.Position = g.PointToScreen(new Point(r.X + r.Width / 2, r.Y + r.Height / 2));
			Call(grid + (twice ? "_DoubleClick" : "_Click"), g, EventArgs.Empty);
		}

		/// <summary>Answers the next common dialogs (file, colour) in turn from a timer while act runs.</summary>
		static void WithDialogs(Action act, params Action<CommonDialog>[] answers)
		{
			int next = 0;
			CommonDialog last = null;
			var t = new Timer { Interval = 100 };
			t.Tick += delegate
			{
				Form f = Application.OpenForms.Cast<Form>().FirstOrDefault(x => x.Visible && x.GetType().Name == "DialogForm");
				var d = f == null ? null : (CommonDialog)f.GetType().GetField("owner", Any).GetValue(f);
				if (d != null && d != last && next < answers.Length && StopThumbnails(d))
					answers[next++](last = d);
			};
			t.Start();
			try { act(); }
			finally { t.Dispose(); }
			Assert.That(next, Is.EqualTo(answers.Length), "dialogs answered");
		}

		/// <summary>
		/// Mono's file dialog makes the folder's image thumbnails on a thread that keeps its lock while it
		/// waits for the window's thread, and changing the folder stops that thread under the same lock: a
		/// deadlock. Stops it while it waits for nothing; false (try at the next tick) while it waits.
		/// </summary>
		static bool StopThumbnails(CommonDialog d)
		{
			object view = d is FileDialog ? typeof(FileDialog).GetField("mwfFileView", Any).GetValue(d) : null;
			object creator = view == null ? null : view.GetType().GetField("thumbCreator", Any).GetValue(view);
			if (creator == null)
				return true;
			object lockObject = creator.GetType().GetField("lockobject", Any).GetValue(creator);
			if (!System.Threading.Monitor.TryEnter(lockObject))
				return false;
			try { creator.GetType().GetField("stopped", Any).SetValue(creator, true); }
			finally { System.Threading.Monitor.Exit(lockObject); }
			return true;
		}

		static Action<CommonDialog> FileName(string path)
		{
			return d =>
			{
				// The dialog starts in the folder last used, which an earlier test may have deleted.
				object view = typeof(FileDialog).GetField("mwfFileView", Any).GetValue(d);
				view.GetType().GetMethod("ChangeDirectory", new[] { typeof(object), typeof(string) }).Invoke(view, new object[] { null, Path.GetDirectoryName(path) });
				((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", Any).GetValue(d)).Text = path;
				typeof(FileDialog).GetMethod("OnClickOpenSaveButton", Any).Invoke(d, new object[] { null, EventArgs.Empty });
			};
		}

		static readonly Action<CommonDialog> Cancel = d => typeof(FileDialog).GetMethod("OnClickCancelButton", Any).Invoke(d, new object[] { null, EventArgs.Empty });

		static Action<CommonDialog> PickColor(Color c)
		{
			return d =>
			{
				((ColorDialog)d).Color = c;
				((Button)typeof(ColorDialog).GetField("okButton", Any).GetValue(d)).PerformClick();
			};
		}

		/// <summary>An image of w x h in one colour saved as a file.</summary>
		static string Image(string path, int w, int h)
		{
			using (var bmp = new Bitmap(w, h))
			{
				using (var g = Graphics.FromImage(bmp))
					g.Clear(Color.FromArgb(120, 200, 90));
				bmp.Save(path, path.EndsWith(".bmp") ? ImageFormat.Bmp : ImageFormat.Png);
			}
			return path;
		}

		/// <summary>
		/// A second bound map beside the fixture's one: 600 x 520 over long 30.1-30.4, lat 59.9-59.64,
		/// twice as sharp (long = 30.1 + x / 2000, lat = 59.9 - y / 2000).
		/// </summary>
		string SharperMap()
		{
			string dir = Path.GetDirectoryName(app.MapPath), path = Path.Combine(dir, "sharp.map");
			MapFile.FromFile(Image(Path.Combine(dir, "sharp.png"), 600, 520), path, null, null).Dispose();
			var cps = new ControlPointCollection();
			Point[] xy = { new Point(0, 0), new Point(600, 0), new Point(0, 520), new Point(600, 520) };
			for (int i = 0; i < xy.Length; i++)
				cps[i] = new ControlPoint(xy[i], new GeoPoint(30.1m + xy[i].X / 2000m, 59.9m - xy[i].Y / 2000m), true);
			using (var map = new MapFile(path))
			using (var view = new MapView { Map = map })
			{
				view.ControlPoints = cps;
				view.Map = null;
			}
			return path;
		}

		[Test]
		public void General_GridEditIsSavedAndTakesEffect()
		{
			// The agents' order tracks are on the map.
			Open("tabPageAgentsClientsBase");
			var tracks = Field<System.Collections.Generic.Dictionary<int, MapViewTrack>>("_agentsOrderTrackVisibility").Values;
			Assert.That(app.Select("tabPageSettingsApplication"));
			var grid = app.Get<PropertyGrid>("propertyGridSettings");
			GridItem item = grid.SelectedGridItem;
			while (item.Parent != null) item = item.Parent;
			Func<string, GridItem> find = label => item.GridItems.Cast<GridItem>().SelectMany(c => c.GridItems.Cast<GridItem>()).First(g => g.Label == label);
			GridItem quality = find("Качественное отображение карты"), select = find("Цвет текста выделеного"), font = find("Шрифт"), width = find("Толщина линии");
			Assert.That(Map.BestQualityDraw);

			// The grid writes through the property's descriptor, as on an edit.
			quality.PropertyDescriptor.SetValue(grid.SelectedObject, false);
			select.PropertyDescriptor.SetValue(grid.SelectedObject, Color.Green);
			font.PropertyDescriptor.SetValue(grid.SelectedObject, new Font(FontFamily.GenericSansSerif, 8.25f));
			width.PropertyDescriptor.SetValue(grid.SelectedObject, 5);
			Assert.That(Map.BestQualityDraw, Is.False);
			Assert.That(tracks.Select(t => t.Width), Is.EqualTo(new[] { 5, 5 }));
			Assert.That(Field<MapViewClientItemCommonPropertiesProxy>("_clientsPropertiesProxy").Properties.SelectedBrush.Color, Is.EqualTo(Color.Green));
			Settings.Default.Reload();
			Assert.That(Settings.Default.MapViewBesqQualityDraw, Is.False);
			Assert.That(Settings.Default.ClientItemSelectColor, Is.EqualTo(Color.Green));
			Assert.That(Settings.Default.ClientItemFont.SizeInPoints, Is.EqualTo(8.25f));
			Assert.That(Settings.Default.TrackWidth, Is.EqualTo(5));
		}

		[Test]
		public void CreateMapFromImage_LoadsItUnbound()
		{
			Open("tabPageSettingsMap");
			string dir = Path.GetDirectoryName(app.MapPath), image = Image(Path.Combine(dir, "city.bmp"), 300, 200);
			var create = app.Get<Button>("btnCreateMap");
			// A cancel at the save dialog does nothing.
			WithDialogs(create.PerformClick, FileName(image), Cancel);
			Assert.That(MapName, Is.EqualTo("test.map"));

			WithDialogs(create.PerformClick, FileName(image), FileName(Path.Combine(dir, "city2.map")));
			Assert.That(MapName, Is.EqualTo("city2.map"));
			Assert.That(Map.Map.CanTransform, Is.False);
			Assert.That(app.Get<Label>("lblMapSize").Text, Is.EqualTo("300 X 200"));
			Assert.That(MapMarketSettings.Instance.LastMap, Is.EqualTo(Path.Combine(dir, "city2.map")));
			Assert.That(Points[5, 1], Is.EqualTo(false));
			// Beside the smaller image the view shows its background, not the map shown before.
			Map.Refresh();
			using (var shot = new Bitmap(1, 1))
			{
				using (var g = Graphics.FromImage(shot))
					g.CopyFromScreen(Map.PointToScreen(new Point(100, 300)), Point.Empty, shot.Size);
				Assert.That(shot.GetPixel(0, 0).ToArgb(), Is.EqualTo(Map.BackColor.ToArgb()));
			}
			Assert.That(Field<bool>("_disableMapSwitch"));
			Assert.That(app.Messages, Is.Empty);

			// Not an image: the error is shown and the map stays.
			File.WriteAllText(image = Path.Combine(dir, "junk.bmp"), "no image");
			WithDialogs(create.PerformClick, FileName(image), FileName(Path.Combine(dir, "junk.map")));
			Assert.That(app.Messages.Single(), Does.StartWith("Не могу создать карту."));
			Assert.That(MapName, Is.EqualTo("city2.map"));

			// A second created map closes the first, which then opens.
			WithDialogs(create.PerformClick, FileName(Path.Combine(dir, "city.bmp")), FileName(Path.Combine(dir, "city3.map")));
			Assert.That(MapName, Is.EqualTo("city3.map"));
			app.Messages.Clear();
			WithDialogs(app.Get<Button>("btnOpenMap").PerformClick, FileName(Path.Combine(dir, "city2.map")));
			Assert.That(app.Messages, Is.Empty);
			Assert.That(MapName, Is.EqualTo("city2.map"));

			// Leaving the tab brings back the listed map; the unlisted one is closed (not left to the
			// collector, kept here) and opens again.
			MapSource unlisted = Map.Map;
			Assert.That(app.Select("tabPageClients") && app.Select("tabPageSettingsMap"));
			Assert.That(MapName, Is.EqualTo("test.map"));
			WithDialogs(app.Get<Button>("btnOpenMap").PerformClick, FileName(Path.Combine(dir, "city2.map")));
			Assert.That(app.Messages, Is.Empty);
			Assert.That(MapName, Is.EqualTo("city2.map"));
			GC.KeepAlive(unlisted);
		}

		[Test]
		public void CloseAndOpenMapFile()
		{
			Open("tabPageSettingsMap");
			app.Get<Button>("btnCloseMap").PerformClick();
			Assert.That(Map.Map, Is.Null);
			Assert.That(MapMarketSettings.Instance.LastMap, Is.Empty);
			Assert.That(app.Get<Button>("btnBind").Visible && !app.Get<Button>("allowBindingButton").Visible);
			Assert.That(app.Column("grdMaps", "Имя файла карты"), Is.EqualTo(new[] { "test.map" }), "the closed map stays listed");
			Assert.That(app.Select("tabPageClients"), Is.False, "no binding, no leaving");

			// Not a map file: the error names it and nothing is loaded.
			string bad = Path.Combine(Path.GetDirectoryName(app.MapPath), "bad.map");
			File.WriteAllText(bad, "no map");
			WithDialogs(app.Get<Button>("btnOpenMap").PerformClick, FileName(bad));
			Assert.That(Map.Map, Is.Null);
			Assert.That(app.Messages.Single(), Does.StartWith("Не могу открыть карту " + bad));

			WithDialogs(app.Get<Button>("btnOpenMap").PerformClick, FileName(app.MapPath));
			Assert.That(MapName, Is.EqualTo("test.map"));
			Assert.That(Map.Map.CanTransform);
			Assert.That(app.Get<Label>("lblMapSize").Text, Is.EqualTo("600 X 520"));
			Assert.That(MapMarketSettings.Instance.LastMap, Is.EqualTo(app.MapPath));
		}

		[Test]
		public void BindByControlPoints_DegreeEditor_AsksOnLeave()
		{
			Open("tabPageSettingsMap");
			app.Get<Button>("allowBindingButton").PerformClick();
			Assert.That(app.Messages.Single(), Does.StartWith("Подтвердите включение режима привязки карты."));
			Assert.That(Map.WorkMode, Is.EqualTo(MapViewWorkMode.Binding));
			// A digit typed on X starts that cell's own edit (Escape drops it); the degree editor then opens on its cell's value.
			Points.Select(1, 2);
			On(Points, "KeyPress", new KeyPressEventArgs('5'));
			On(Points.Controls.OfType<TextBox>().Single(), "KeyDown", new KeyEventArgs(Keys.Escape));
			// Escape in the degree editor writes nothing and changes no point.
			var editor = Field<DegreeEditor>("_degreeEditor");
			Points.Select(3, 2);
			Call("grdControlPoints_StartEdit", Points, new RowColEventArgs(3, 2));
			Assert.That(((TextBox)typeof(DegreeEditor).GetField("txtDegrees", Any).GetValue(editor)).Text, Is.EqualTo("30"));
			typeof(DegreeEditor).GetMethod("DegreeEditor_KeyDown", Any).Invoke(editor, new object[] { editor, new KeyEventArgs(Keys.Escape) });
			Assert.That(!editor.Visible && !app.Get<Button>("btnBind").Enabled);
			// A digit typed on a longitude opens the degree editor with it, and the next digit typed follows it (it replaced it).
			var degrees = (TextBox)typeof(DegreeEditor).GetField("txtDegrees", Any).GetValue(editor);
			On(Points, "KeyPress", new KeyPressEventArgs('3'));
			typeof(TextBox).GetMethod("WndProc", Any).Invoke(degrees, new object[] { Message.Create(degrees.Handle, 0x102 /* WM_CHAR */, (IntPtr)'1', IntPtr.Zero) });
			Assert.That(editor.Visible && degrees.Text == "31", degrees.Text);
			typeof(DegreeEditor).GetMethod("DegreeEditor_KeyDown", Any).Invoke(editor, new object[] { editor, new KeyEventArgs(Keys.Escape) });

			// Point 5: its column, a click on the map, degrees typed in the editor, ticked active.
			Points.Select(1, 5);
			Assert.That(Map.SelectedIndexControlPoint, Is.EqualTo(4));
			Assert.Throws<IndexOutOfRangeException>(() => Map.SelectedIndexControlPoint = 30);
			Assert.That(Map.SelectedIndexControlPoint, Is.EqualTo(4));
			Map.TopLeftOffset = Point.Empty;
			Mouse(Map, "Click", MouseButtons.Left, 300, 250);
			Assert.That(Points[1, 5], Is.EqualTo(300));
			Assert.That(Points[2, 5], Is.EqualTo(250));
			// Blank minutes are zero: 30 typed on the cell, Tab to the minutes left blank and Enter write the degrees alone.
			var minutes = (TextBox)typeof(DegreeEditor).GetField("txtMinutes", Any).GetValue(editor);
			Points.Select(3, 5);
			On(Points, "KeyPress", new KeyPressEventArgs('3'));
			typeof(TextBox).GetMethod("WndProc", Any).Invoke(degrees, new object[] { Message.Create(degrees.Handle, 0x102 /* WM_CHAR */, (IntPtr)'0', IntPtr.Zero) });
			typeof(DegreeEditor).GetMethod("DegreeEditor_KeyDown", Any).Invoke(editor, new object[] { degrees, new KeyEventArgs(Keys.Tab) });
			typeof(DegreeEditor).GetMethod("DegreeEditor_KeyDown", Any).Invoke(editor, new object[] { minutes, new KeyEventArgs(Keys.Return) });
			AppFixture.Pump();
			Assert.That(!editor.Visible && Convert.ToDouble(Points[3, 5]) == 30, "blank minutes");
			// 75 minutes are refused: the editor stays and nothing is written.
			foreach (var cell in new[] { new { Row = 3, Deg = "30", Min = "18" }, new { Row = 4, Deg = "56", Min = "75" }, new { Row = 4, Deg = "59", Min = "45" } })
			{
				Points.Select(cell.Row, 5);
				Call("grdControlPoints_StartEdit", Points, new RowColEventArgs(cell.Row, 5));
				Assert.That(editor.Visible);
				((TextBox)typeof(DegreeEditor).GetField("txtDegrees", Any).GetValue(editor)).Text = cell.Deg;
				((TextBox)typeof(DegreeEditor).GetField("txtMinutes", Any).GetValue(editor)).Text = cell.Min;
				Points.Focus();
				AppFixture.Pump();
				Assert.That(editor.Visible, Is.EqualTo(cell.Min == "75"));
				Assert.That(Points[4, 5], Is.Not.EqualTo(56.25));
			}
			// On the direction list (E) Down moves in the list while it is open, and ends the edit keeping E when it is closed.
			Call("grdControlPoints_StartEdit", Points, new RowColEventArgs(3, 5));
			var direction = (ComboBox)typeof(DegreeEditor).GetField("cbxDirection", Any).GetValue(editor);
			direction.Focus();
			foreach (bool open in new[] { true, false })
			{
				direction.DroppedDown = open;
				direction.SelectedIndex = 0;
				typeof(ComboBox).GetMethod("WndProc", Any).Invoke(direction, new object[] { Message.Create(direction.Handle, 0x100 /* WM_KEYDOWN */, (IntPtr)Keys.Down, IntPtr.Zero) });
				Assert.That(editor.Visible == open && direction.SelectedIndex == (open ? 1 : 0), "list open: " + open);
			}
			Assert.That(Points[3, 5], Is.EqualTo(30.3f));
			Points.Select(5, 5);
			On(Points, "KeyPress", new KeyPressEventArgs(' '));
			Assert.That(Map.ControlPoints[4], Is.EqualTo(new ControlPoint(new Point(300, 250), new GeoPoint(30.3m, 59.75m), true)));
			Assert.That(app.Get<Button>("btnBind").Enabled);
			// Just above the scroll bar, the point's number (red) shows at its upper left, not under the bar.
			Map.ZoomFactor = new PaintDotNet.ScaleFactor(5, 1);
			Map.TopLeftOffset = new Point(1350, 1265 - Map.ClientSize.Height + SystemInformation.HorizontalScrollBarHeight);
			Point cp = Map.MapToClient(new Point(300, 250));
			Map.Refresh();
			using (var shot = new Bitmap(12, 18))
			{
				using (var g = Graphics.FromImage(shot))
					g.CopyFromScreen(Map.PointToScreen(cp - new Size(24, 30)), Point.Empty, shot.Size);
				// Off the outer ring (radius 18).
				Assert.That(Enumerable.Range(0, 12 * 18).Where(i => Math.Pow(i % 12 - 24, 2) + Math.Pow(i / 12 - 30, 2) > 400)
					.Select(i => shot.GetPixel(i % 12, i / 12)).Any(c => c.R > 200 && c.G < 80 && c.B < 80), "number at " + cp);
			}
			Map.ZoomFactor = PaintDotNet.ScaleFactor.OneToOne;

			// Leaving asks; No ignores the changes and leaves, Yes binds and leaves.
			app.Messages.Clear();
			app.Reply = DialogResult.No;
			Assert.That(app.Select("tabPageClients"));
			Assert.That(app.Messages.Single(), Is.EqualTo("Точки привязки изменены. Привязать изображение?"));
			app.Reply = DialogResult.Yes;
			Assert.That(app.Select("tabPageSettingsMap"));
			app.Get<Button>("allowBindingButton").PerformClick();
			Points.Select(1, 5);
			Points.Select(5, 5);
			On(Points, "KeyPress", new KeyPressEventArgs(' '));
			On(Points, "KeyPress", new KeyPressEventArgs(' '));
			Assert.That(app.Select("tabPageClients"));
			Assert.That(Map.ControlPoints[4], Is.EqualTo(new ControlPoint(new Point(300, 250), new GeoPoint(30.3m, 59.75m), true)));
			Assert.That(Map.Map.CanTransform);
		}

		[Test]
		public void BindFromOziExplorerFile()
		{
			Open("tabPageSettingsMap");
			string dir = Path.GetDirectoryName(app.MapPath), ozi = Path.Combine(dir, "ozi.map");
			// Points on the fixture's binding: (100, 100) at 30.1 E 59.9 N, and so on; minutes with a dot, as OziExplorer writes them.
			var lines = new[] { "OziExplorer Map Data File Version 2.2", "test", "test.png", "1 ,Map Code," }.Concat(
				Enumerable.Range(1, 30).Select(i =>
				{
					int[] p = i == 1 ? new[] { 100, 100, 30, 6, 59, 54 } : i == 2 ? new[] { 500, 100, 30, 30, 59, 54 } :
						i == 3 ? new[] { 100, 400, 30, 6, 59, 36 } : i == 4 ? new[] { 500, 400, 30, 30, 59, 36 } : i == 5 ? new[] { 100, 600, 30, 6, 59, 24 } : new int[6];
					return string.Format(System.Globalization.CultureInfo.InvariantCulture, "Point{0:00},xy,{1,5},{2,5},{7}, deg,{5,4},{6,8:0.0000},N,{3,4},{4,8:0.0000},E, grid,   ,           ,           ,N", i, p[0], p[1], p[2], p[3], p[4], p[5], i == 5 ? "ex" : "in");
				})).ToArray();
			File.WriteAllLines(ozi, lines.Select(l => l.Replace("  500,", "  100,")));
			app.Get<Button>("allowBindingButton").PerformClick();
			// Points on one line give no fit: the error alone is shown.
			app.Messages.Clear();
			WithDialogs(app.Get<Button>("btnLoadOziMap").PerformClick, FileName(ozi));
			Assert.That(app.Messages, Is.EqualTo(new[] { "Текущие точки привязки будут потеряны.\nЗагрузить точки привязки?", "Ошибка привязки!" }));
			// Southern latitudes and western longitudes (S, W) are negative.
			File.WriteAllLines(ozi, lines.Select(l => l.Replace(",N,", ",S,").Replace(",E,", ",W,")));
			WithDialogs(app.Get<Button>("btnLoadOziMap").PerformClick, FileName(ozi));
			Assert.That(Map.ControlPoints[3].LongLat, Is.EqualTo(new GeoPoint(-30.5m, -59.6m)));
			File.WriteAllLines(ozi, lines);
			app.Messages.Clear();
			WithDialogs(app.Get<Button>("btnLoadOziMap").PerformClick, FileName(ozi));
			Assert.That(app.Messages, Is.EqualTo(new[] { "Текущие точки привязки будут потеряны.\nЗагрузить точки привязки?", "Карта успешно привязана по точкам привязки из файла." }));
			Assert.That(Map.ControlPoints[3], Is.EqualTo(new ControlPoint(new Point(500, 400), new GeoPoint(30.5m, 59.6m), true)));
			Assert.That(Points[3, 4], Is.EqualTo(30.5f));
			Assert.That(Map.Map.PointToGeoPoint(new Point(300, 250)), Is.EqualTo(new GeoPoint(30.3m, 59.75m)));
			// A point off the image (OziExplorer's «ex») is taken, and choosing its column throws nothing.
			Points.Select(1, 5);
			Assert.That(Map.ControlPoints[Map.SelectedIndexControlPoint], Is.EqualTo(new ControlPoint(new Point(100, 600), new GeoPoint(30.1m, 59.4m), true)));

			// Not an OziExplorer file.
			File.WriteAllText(ozi, "hello");
			app.Messages.Clear();
			WithDialogs(app.Get<Button>("btnLoadOziMap").PerformClick, FileName(ozi));
			Assert.That(app.Messages.Last(), Does.Contain("Не правильный формат файла."));
		}

		[Test]
		public void MouseShowsPixelAndGeoCoordinates()
		{
			Open("tabPageSettingsMap");
			Map.TopLeftOffset = Point.Empty;
			Mouse(Map, "Move", MouseButtons.None, 250, 150);
			Assert.That(new[] { "lblMapX", "lblMapY", "lblMapLong", "lblMapLat" }.Select(l => app.Get<Label>(l).Text),
				Is.EqualTo(new[] { "250", "150", Utils.DegreesToString(DegreesType.Longitude, 30.25f), Utils.DegreesToString(DegreesType.Latitude, 59.85f) }));
		}

		[Test]
		public void MapListTogglesSwitchingAndLoadsAMap()
		{
			Open("tabPageSettingsMap");
			SharperMap();
			// An unbound map beside is left out of the list and free to be opened.
			string plain = Path.Combine(Path.GetDirectoryName(app.MapPath), "plain.map");
			MapFile.FromFile(Image(Path.ChangeExtension(plain, ".png"), 300, 200), plain, null, null).Dispose();
			app.Get<Button>("btnRefreshMapList").PerformClick();
			new MapFile(plain).Dispose();
			Assert.That(app.Column("grdMaps", "Имя файла карты"), Is.EquivalentTo(new[] { "test.map", "sharp.map" }));
			int sharp = Array.IndexOf(app.Column("grdMaps", "Имя файла карты"), "sharp.map") + 1;

			ClickCell("grdMaps", sharp, "Загружать");
			Assert.That(app.Get<C1FlexGrid>("grdMaps")[sharp, "Загружать"], Is.EqualTo(false));
			Assert.That(Settings.Default.MapFileList.Single(m => m.FileName.EndsWith("sharp.map")).Active, Is.False);

			ClickCell("grdMaps", sharp, "Имя файла карты");
			Assert.That(MapName, Is.EqualTo("sharp.map"));
			Assert.That(Points[1, 2], Is.EqualTo(600), "the grid shows the loaded map's points");
			Assert.That(Field<bool>("_disableMapSwitch"), "an inactive map does not switch");

			// A listed map whose binding then failed (no active point) opens again, unbound, at the next start.
			app.Get<Button>("allowBindingButton").PerformClick();
			for (int c = 1; c <= 4; c++)
			{
				Points.Select(1, c);
				Map.SelectedControlPoint.Active = false;
			}
			Call("BindControlPointsFromGrid");
			app.Messages.Clear();
			app.Reopen();
			Assert.That(app.Messages, Is.Empty);
			Assert.That(MapName == "sharp.map" && !Map.Map.CanTransform);
		}

		[Test]
		public void ScrollingSwitchesToTheSharperMap_ZoomingOutBack()
		{
			Open("tabPageClients");
			SharperMap();
			Assert.IsTrue(app.Select("tabPageSettingsMap"));
			app.Get<Button>("btnRefreshMapList").PerformClick();
			Assert.IsTrue(app.Select("tabPageClients"));
			Map.ZoomFactor = PaintDotNet.ScaleFactor.OneToOne;
			Map.TopLeftOffset = Point.Empty;
			Assert.That(MapName, Is.EqualTo("test.map"));

			// A right-button drag moves pixel (250, 260) towards the middle of the view, over the sharper map.
			Point to = new Point(Map.ClientSize.Width / 2, Map.ClientSize.Height / 2), from = new Point(250, 260);
			Mouse(Map, "Down", MouseButtons.Right, from.X, from.Y);
			Mouse(Map, "Move", MouseButtons.Right, to.X, to.Y);
			Mouse(Map, "Up", MouseButtons.Right, to.X, to.Y);
			Assert.That(MapName, Is.EqualTo("sharp.map"));
			// Zooming in at the largest factor keeps the sharper map.
			PaintDotNet.ScaleFactor zoom = Map.ZoomFactor;
			Map.ZoomFactor = Map.MaxZoomFactor;
			Map.ZoomIn();
			Assert.That(MapName, Is.EqualTo("sharp.map"));
			Map.ZoomFactor = zoom;

			// Zooming out until the sharper map is smaller than the view brings back the map around it.
			for (int i = 0; i < 4; i++)
				Map.ZoomOut();
			Assert.That(MapName, Is.EqualTo("test.map"));
			// A finished scroll-bar move is a scroll too: back on the sharper map.
			On(Map, "Scroll", new ScrollEventArgs(ScrollEventType.EndScroll, 0));
			Assert.That(MapName, Is.EqualTo("sharp.map"));
		}

		[Test]
		public void ATFlagMakesAVehicleAvailable()
		{
			// The work tab was opened first: its tree takes the vehicle and keeps its route sheets.
			Open("tabPageWork");
			Assert.That(app.Select("tabPageSettingsTransport"));
			ClickCell("grdTransport", 2, "AT");
			Assert.That(Scalar("SELECT AT FROM Транспорт WHERE [Код транспорта] = 2"), Is.EqualTo(true));
			var work = app.Get<C1FlexGrid>("grdWorkTransport");
			Assert.That(Enumerable.Range(work.Rows.Fixed, work.Rows.Count - work.Rows.Fixed).Select(r => work[r, 1]), Has.Member("В456ЕК").And.Member("МЛ-5"));

			// Vehicle 1 has a route sheet: hiding it asks, No keeps it.
			app.Reply = DialogResult.No;
			ClickCell("grdTransport", 1, "AT");
			Assert.That(app.Messages.Single(), Is.EqualTo("Машина содержит маршрутные листы.\n Скрыть машину?"));
			Assert.That(Scalar("SELECT AT FROM Транспорт WHERE [Код транспорта] = 1"), Is.EqualTo(true));
		}

		[Test]
		public void VehicleColourChangedAndReset()
		{
			Open("tabPageWork");
			Assert.That(app.Select("tabPageSettingsTransport"));
			WithDialogs(() => ClickCell("grdTransport", 1, "Цветовой код", true), PickColor(Color.FromArgb(10, 20, 30)));
			Assert.That(Scalar("SELECT [Цветовой код] FROM Транспорт WHERE [Код транспорта] = 1"), Is.EqualTo(Color.FromArgb(10, 20, 30).ToArgb()));

			app.Get<Button>("btnColoring").PerformClick();
			var palette = Field<Color[]>("_transportColor");
			Assert.That(Scalar("SELECT [Цветовой код] FROM Транспорт WHERE [Код транспорта] = 1"), Is.EqualTo(palette[0].ToArgb()));
			Assert.That(Scalar("SELECT [Цветовой код] FROM Транспорт WHERE [Код транспорта] = 2"), Is.EqualTo(palette[1].ToArgb()));
		}

		[Test]
		public void AgentColourChangedAndReset()
		{
			Open("tabPageSettingsAgents");
			WithDialogs(() => ClickCell("gridAgents", 2, "Цвет", true), PickColor(Color.FromArgb(1, 2, 3)));
			Assert.That(Scalar("SELECT Цвет FROM [Торговые агенты] WHERE [Код торгового агента] = 2"), Is.EqualTo(Color.FromArgb(1, 2, 3).ToArgb()));

			app.Get<Button>("btnAgentsColoring").PerformClick();
			var palette = Field<Color[]>("_transportColor");
			Assert.That(Scalar("SELECT Цвет FROM [Торговые агенты] WHERE [Код торгового агента] = 1"), Is.EqualTo(palette[0].ToArgb()));
			Assert.That(Scalar("SELECT Цвет FROM [Торговые агенты] WHERE [Код торгового агента] = 2"), Is.EqualTo(palette[1].ToArgb()));
		}

		[Test]
		public void MapView_HitTestFindsTheVisibleFilteredItem()
		{
			Open("tabPageClients");
			var alpha = Map.Items.OfType<MapViewWorkItem>().First(i => i.Filter == 0 && i.Id == 1);
			Point p = Map.MapToClient(Map.Map.GeoPointToPoint(alpha.LongLat));
			MapViewHitTest hit = Map.HitTest(p);
			Assert.That(hit.HitType == MapViewHitTestType.Item && hit.Item == alpha);
			Map.RemoveFilter(0);
			Assert.That(Map.HitTest(p).HitType, Is.EqualTo(MapViewHitTestType.None));
		}
	}
}
