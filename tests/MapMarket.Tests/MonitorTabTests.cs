// Jobs of the «Мониторинг», «Клиенты» and «Склады» tabs run from MainForm as the program wires them
// (AppFixture): GPS tracks and live positions, Ozi track export/import/delete, partners' and
// warehouses' list, search, Market filter and map positions.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket;
using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Track;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture]
	public class MonitorTabTests
	{
		AppFixture app;

		[OneTimeSetUp]
		public void Open() { app = AppFixture.Open(); }

		[OneTimeTearDown]
		public void Close() { if (app != null) app.Dispose(); }

		[SetUp]
		public void Clear() { app.Messages.Clear(); app.Reply = DialogResult.Yes; }

		T Get<T>(string field) { return app.Get<T>(field); }
		C1FlexGrid Gps { get { return Get<C1FlexGrid>("gridGpsDataSources"); } }
		GpsSourceTable Sources { get { return Get<GpsSourceTable>("_gpsSourceTable"); } }

		/// <summary>Calls a MainForm handler as its control's event would.</summary>
		void Handler(string name, params object[] args)
		{
			typeof(MainForm).GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(app.Form, args);
			AppFixture.Pump();
		}

		/// <summary>A mouse gesture on a control through its own On... method.</summary>
		static void Mouse(Control c, string on, MouseButtons button, Point p, int clicks = 1)
		{
			c.GetType().GetMethod(on, BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(MouseEventArgs) }, null)
				.Invoke(c, new object[] { new MouseEventArgs(button, clicks, p.X, p.Y, 0) });
			AppFixture.Pump();
		}

		int Exec(string sql, params object[] args)
		{
			using (var cmd = app.Db.Connection.CreateCommand())
			{
				cmd.CommandText = sql;
				for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
				return Convert.ToInt32(cmd.ExecuteScalar());
			}
		}

		/// <summary>Runs action (which opens modal windows) while a timer does the steps in turn; each is retried until it returns true.</summary>
		static int Modal(Action action, params Func<bool>[] steps)
		{
			int i = 0;
			using (var t = new Timer { Interval = 150 })
			{
				t.Tick += delegate { if (i < steps.Length && steps[i]()) i++; };
				t.Start();
				action();
			}
			AppFixture.Pump();
			return i;
		}

		/// <summary>A step answering a shown file dialog with path: the user goes to its folder, types its name and presses «Save/Open».</summary>
		static Func<bool> FileDialog(FileDialog dialog, string path)
		{
			const BindingFlags any = BindingFlags.NonPublic | BindingFlags.Instance;
			return () =>
			{
				var form = (Form)typeof(CommonDialog).GetField("form", any).GetValue(dialog);
				if (form == null || !form.Visible) return false;
				object view = typeof(FileDialog).GetField("mwfFileView", any).GetValue(dialog);
				view.GetType().GetMethod("ChangeDirectory", any | BindingFlags.Public, null, new[] { typeof(object), typeof(string) }, null)
					.Invoke(view, new object[] { null, Path.GetDirectoryName(path) });
				((ComboBox)typeof(FileDialog).GetField("fileNameComboBox", any).GetValue(dialog)).Text = Path.GetFileName(path);
				form.BeginInvoke((Action)(() => typeof(FileDialog).GetMethod("OnClickOpenSaveButton", any).Invoke(dialog, new object[] { null, EventArgs.Empty })));
				return true;
			};
		}

		/// <summary>Opens «Мониторинг» and picks the view (0 tracks, 1 last positions) and the sources (0 agents, 1 vehicles).</summary>
		void OpenGps(int observeType, int source)
		{
			Assert.That(app.Select("tabPageGpsObserve"));
			Get<ComboBox>("cbxObserveType").SelectedIndex = observeType;
			Get<ComboBox>("cbxGpsDataSource").SelectedIndex = source;
			AppFixture.Pump();
		}

		/// <summary>Binds the map again as the user does: a control point ticked off and on, «Привязать изображение?» answered Yes.</summary>
		internal static void Rebind(AppFixture app)
		{
			Assert.That(app.Select("tabPageSettingsMap"));
			app.Get<Button>("allowBindingButton").PerformClick();
			var points = app.Get<C1FlexGrid>("grdControlPoints");
			points.Select(5, 1);
			for (int i = 0; i < 2; i++)
				points.GetType().GetMethod("OnKeyPress", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(points, new object[] { new KeyPressEventArgs(' ') });
		}

		void SelectGpsRow(int row)
		{
			Gps.Select(row, 2, true);
			AppFixture.Pump();
		}

		Point ItemPoint(MapViewItem item) { return app.MapView.MapToClient(app.MapView.Map.GeoPointToPoint(item.LongLat)); }

		/// <summary>The text of the map's item tooltip, its runs joined by "|"; null when hidden.</summary>
		internal static string Tip(AppFixture app)
		{
			const BindingFlags any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;
			object window = typeof(C1.Win.C1SuperTooltip.C1SuperTooltip).GetField("window", any).GetValue(app.Get<object>("sttMapItem"));
			if (window == null || !((Form)window).Visible) return null;
			object layout = window.GetType().GetField("layout", any).GetValue(window);
			var runs = new System.Collections.Generic.List<string>();
			foreach (object block in (System.Collections.IEnumerable)layout.GetType().GetField("blocks", any).GetValue(layout))
			{
				var table = (System.Collections.IEnumerable)block.GetType().GetField("Table").GetValue(block);
				foreach (object holder in table == null ? new[] { block } : table.Cast<System.Collections.IEnumerable>().SelectMany(row => row.Cast<object>()))
					foreach (object run in (System.Collections.IEnumerable)holder.GetType().GetField("Runs").GetValue(holder))
						runs.Add((string)run.GetType().GetField("Text").GetValue(run));
			}
			return string.Join("|", runs);
		}

		[Test]
		public void TodaysAgentTrackIsListedShownWhenTickedAndDoubleClickShowsIt()
		{
			OpenGps(0, 0);
			Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "Иванов И.И." }));
			// Switched to the vehicles without a reload (the agents' sources kept), left and opened again.
			OpenGps(0, 1);
			Assert.That(app.Select("tabPageClients"));
			OpenGps(0, 0);
			// Today's track of the agent: 1.5 km (the points' offsets) in an hour.
			Assert.That(app.Column("gridGpsDataSources", "Длина трека"), Is.EqualTo(new[] { string.Format("{0:0.00} км", 1.5) }));
			Assert.That(app.Column("gridGpsDataSources", "Средняя скорость"), Is.EqualTo(new[] { string.Format("{0:0.00}", 1.5) }));
			MapViewTrack track = Sources[0].Track;
			Assert.That(app.MapView.Tracks.Contains(track) && !track.Visible && track.Count == 2);

			Gps[1, "Активный"] = true; // the row's check box
			AppFixture.Pump();
			Assert.That(track.Visible);
			// The strip under the list lies inside the window (the tabs follow its size).
			var strip = Get<Control>("selectDeselectAllObserveItems");
			Assert.That(app.Form.ClientRectangle.Contains(app.Form.RectangleToClient(strip.RectangleToScreen(strip.ClientRectangle))));
			Handler("selectDeselectGpsSources_ButtonClick", null, new GaldaTix.Controls.SelectDeselectButtonClickEventAgrs(GaldaTix.Controls.SelectDeselectButtonClickType.DeselectAll));
			Assert.That(track.Visible, Is.False);

			app.MapView.SetCenterMap(590, 510);
			SelectGpsRow(1);
			Cursor.Position = Gps.PointToScreen(new Point(Gps.Cols["Источник"].Left + 5, Gps.Rows[1].Top + 5));
			Handler("gridGpsDataSources_DoubleClick", Gps, EventArgs.Empty);
			Assert.That(app.MapView.VisibleGeoMapRectangle.Contains(track.GeoRectangle));
		}

		[Test]
		public void LastPositionsFollowNewPointsEverySecondWithTooltip()
		{
			// Started again (on the map) in «Последнее положение», the tab's first opening draws the positions (their filter).
			var settings = GaldaTix.MapMarket.Properties.Settings.Default;
			settings.ObserveType = 1;
			settings.LastMap = app.MapPath;
			settings.LoadLastMap = true;
			settings.Save();
			app.Reopen();
			Assert.That(app.Select("tabPageGpsObserve"));
			Assert.That(app.MapView.Filter, Is.EqualTo(new[] { 1 }));
			OpenGps(1, 0);
			Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "Иванов И.И." }));
			Assert.That(Gps.Cols["Время"].Visible && !Gps.Cols["Длина трека"].Visible && !Get<Control>("rangeDatesGpsSources").Enabled);
			var items = app.MapView.Items.OfType<MapViewGpsItem>().ToList();
			Assert.That(items.Select(i => i.GpsSource.Источник), Is.EqualTo(new[] { "Иванов И.И.", "А123ВС" }));
			Assert.That(items[0].LongLat == AppFixture.Geo(200, 150));
			Assert.That(items[0].Visible);
			Assert.That(items[1].Visible, Is.False);
			Sources[0].Checked = true; // kept while the vehicles' positions are re-read
			// Vehicles' positions show after switching the sources, without a reload.
			Get<ComboBox>("cbxGpsDataSource").SelectedIndex = 1;
			Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "А123ВС" }));

			Exec("INSERT INTO [Координаты коммуникаторов] ([Время записи], Latitude, Longitude, Смещение, [Код торгового агента], [Код транспорта]) " +
				"VALUES (@p0, 59.7, 30.3, 10, 0, 1)", AppFixture.Today.AddHours(23));
			try
			{
				var until = DateTime.Now.AddSeconds(3);
				while (DateTime.Now < until && !app.MapView.Items.OfType<MapViewGpsItem>().Any(i => i.LongLat == AppFixture.Geo(300, 300)))
					AppFixture.Pump();
				MapViewGpsItem car = app.MapView.Items.OfType<MapViewGpsItem>().Single(i => i.GpsSource.SourceType == GpsSourceType.Транспорт);
				Assert.That(car.LongLat, Is.EqualTo(AppFixture.Geo(300, 300)));
				Assert.That(car.Visible);
				Mouse(app.MapView, "OnMouseMove", MouseButtons.None, ItemPoint(car) + new Size(5, 5));
				Assert.That(Tip(app), Is.EqualTo("Транспорт|А123ВС|" + GaldaTix.Internal.Utils.DateTimeToString(AppFixture.Today.AddHours(23))));
				Get<ComboBox>("cbxGpsDataSource").SelectedIndex = 0;
				Assert.That(Sources[0].Checked);
				Sources[0].Checked = false;
			}
			finally
			{
				Exec("DELETE FROM [Координаты коммуникаторов] WHERE [Время записи] = @p0", AppFixture.Today.AddHours(23));
				OpenGps(0, 0);
			}
			// Switched to «Маршрут», the positions are read no more each second (which read the tracks and hid the other tabs' items).
			Assert.That(app.Select("tabPageWarehouse"));
			for (var until = DateTime.Now.AddSeconds(1.5); DateTime.Now < until; )
				AppFixture.Pump();
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 1, 2 }));
		}

		[Test]
		public void VehicleTracksAfterRefreshWithTheirRouteSheetClients()
		{
			// As at a start, the work tab has filled no partners (entering it clears only those).
			foreach (string map in new[] { "_workDocClientsVisibility", "_workTransClientsVisibility" })
				typeof(MainForm).GetMethod("ResetTransportDataClientsByMap", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new[] { Get<object>(map) });
			// Vehicle 2 (not in the work tab) has no points but a route sheet to Гамма.
			Exec("INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Код типа операции], [Код партнера], [Главный склад], Вес, Объем, Очередность, " +
				"[Код транспорта], [Код связи с маршрутным листом]) VALUES (7, N'МЛ-7', @p0, 5, NULL, 1, 50, 1, 0, 2, 7), (8, N'Р-8', @p0, 1, 3, 1, 50, 1, 1, 2, 7)", AppFixture.Today);
			Assert.That(app.Select("tabPageAgentsClientsBase"));
			OpenGps(0, 1);
			Get<Button>("btnObserveRefresh").PerformClick();
			AppFixture.Pump();
			Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "А123ВС", "В456ЕК" }));
			Assert.That(app.Column("gridGpsDataSources", "Длина трека"), Is.EqualTo(new[] { string.Format("{0:0.00} км", 40), string.Format("{0:0.00} м", 0) }));
			Assert.That(app.Column("gridGpsDataSources", "Начальное время")[1], Is.EqualTo(GaldaTix.Internal.Utils.DateTimeToString(DateTime.MinValue)));
			Gps[1, "Активный"] = true;
			AppFixture.Pump();
			MapViewClientItem client = Sources[0].LiveClientItems.Single();
			Assert.That(client.Id == 4 && client.Visible && client.DrawMode == MapViewClientItemDrawMode.Pie);
			Mouse(app.MapView, "OnMouseMove", MouseButtons.None, ItemPoint(client));
			Assert.That(Tip(app), Is.EqualTo("Партнер|Дельта|Маршрутный лист |МЛ-5|Дата |" + AppFixture.Today.ToString("dd.MM.yy") + "|Вес |120,00|Объем |1,20|Документов: |1|Номер(а):|Р-6"));
			// The icon column draws the vehicle picture in its colour.
			using (var bmp = new Bitmap(Gps.Width, Gps.Height))
			{
				Gps.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
				Rectangle cell = Gps.GetCellRect(1, 0);
				Assert.That(Enumerable.Range(cell.Left, cell.Width).Any(x => bmp.GetPixel(x, cell.Top + cell.Height / 2).ToArgb() == Color.FromArgb(-16744448).ToArgb()));
			}
			// Left while showing the agents, the tab shows the vehicles' clients in their colours again.
			OpenGps(0, 0);
			Assert.That(app.Select("tabPageClients"));
			OpenGps(0, 1);
			Assert.That(client.Visible && client.DrawMode == MapViewClientItemDrawMode.Pie && client.TransportData.TransportCount == 1);
			// Coming back after the map is bound again (new client items), the client is shown still.
			Rebind(app);
			Assert.That(app.Select("tabPageGpsObserve"));
			client = app.MapView.Items.OfType<MapViewClientItem>().Single(i => i.Id == 4);
			Assert.That(client.Visible && client.TransportData.TransportCount == 1);
			Sources[0].Checked = false;
			// The other tabs keep their own pies: no vehicle colour on Гамма, the agents' colours.
			Exec("DELETE FROM Документы WHERE [Код документа] IN (7, 8)");
			Assert.That(app.Select("tabPageWork"));
			Func<int, MapViewClientItem> item = id => app.MapView.Items.OfType<MapViewClientItem>().Single(i => i.Id == id);
			Assert.That(item(3).TransportData.TransportCount, Is.EqualTo(0));
			Assert.That(app.Select("tabPageAgentsClientsBase"));
			Assert.That(item(1).AgentData.ContainsAgent(1));
			OpenGps(0, 0);
			Get<Button>("btnObserveRefresh").PerformClick();
		}

		[Test, Timeout(60000)]
		public void TrackExportedImportedForAnotherAgentRefusedOverItselfAndDeleted()
		{
			OpenGps(0, 0);
			// Files straight in the temporary folder: Mono's file dialogs remember the last folder for later runs.
			string file = Path.Combine(Path.GetTempPath(), "mapmarket-" + Guid.NewGuid().ToString("N") + ".plt");
			try
			{
				// Export: right-click the row, «Выгрузить...», save.
				Rectangle cell = Gps.GetCellRect(1, 2);
				Cursor.Position = Gps.PointToScreen(cell.Location + new Size(3, 3));
				Mouse(Gps, "OnMouseDown", MouseButtons.Right, cell.Location + new Size(3, 3));
				var menu = Get<ContextMenuStrip>("ctxGridGpsSource");
				Assert.That(menu.Visible);
				Assert.That(Get<ToolStripMenuItem>("GpsTrackUnloadToolStripMenuItem").Enabled);
				menu.Close();
				var sfd = Get<SaveFileDialog>("sfdExportOziTrack");
				Assert.That(Modal(Get<ToolStripMenuItem>("GpsTrackUnloadToolStripMenuItem").PerformClick, FileDialog(sfd, file)), Is.EqualTo(1));
				Assert.That(sfd.FileName, Is.EqualTo(file));
				Assert.That(File.Exists(file));
				string[] lines = File.ReadAllLines(file);
				Assert.That(lines.Length, Is.EqualTo(8));
				Assert.That(lines[5], Is.EqualTo("2"));
				Assert.That(lines[6], Does.StartWith("59.8400000,30.2100000,1,0,"));

				Assert.That(ImportTrack(file, 0), Is.EqualTo(5));
				Assert.That(app.Messages.Single(), Does.StartWith("Обнаружено пересечение треков"));
				app.Messages.Clear();
				Assert.That(ImportTrack(file, 1), Is.EqualTo(3)); // the form closes itself
				Assert.That(app.Messages, Is.EqualTo(new[] { "Трек загружен." }));
				Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "Иванов И.И.", "Петров П.П." }));
				Assert.That(Exec("SELECT SUM(Смещение) FROM [Координаты коммуникаторов] WHERE [Код торгового агента] = 2"), Is.InRange(1200, 1300));

				// Delete the imported track: right-click, «Удалить...», Yes.
				cell = Gps.GetCellRect(2, 2);
				Cursor.Position = Gps.PointToScreen(cell.Location + new Size(3, 3));
				Mouse(Gps, "OnMouseDown", MouseButtons.Right, cell.Location + new Size(3, 3));
				menu.Close();
				app.Messages.Clear();
				Get<ToolStripMenuItem>("GpsTrackDeleteToolStripMenuItem").PerformClick();
				AppFixture.Pump();
				Assert.That(app.Messages, Is.EqualTo(new[] { "Удалить трек торгового агента 'Петров П.П.'?" }));
				Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "Иванов И.И." }));
				Assert.That(Exec("SELECT COUNT(*) FROM [Координаты коммуникаторов] WHERE [Код торгового агента] = 2"), Is.EqualTo(0));
			}
			finally
			{
				File.Delete(file);
			}
		}

		/// <summary>«Загрузить...»: picks the file and agent index in OziLoadTrackForm and presses «Загрузить»; the steps done.</summary>
		int ImportTrack(string file, int agent)
		{
			OziLoadTrackForm form = null;
			Func<string, object> field = name => typeof(OziLoadTrackForm).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
			int steps = Modal(Get<ToolStripMenuItem>("GpsTrackLoadToolStripMenuItem").PerformClick,
				() =>
				{
					form = Application.OpenForms.OfType<OziLoadTrackForm>().FirstOrDefault(f => f.Visible);
					if (form == null) return false;
					((ComboBox)field("cbxSourceType")).SelectedIndex = 0;
					((ComboBox)field("cbxSource")).SelectedIndex = agent;
					var browse = (Button)field("btnTrackFileNameBrowse");
					form.BeginInvoke((Action)browse.PerformClick);
					return true;
				},
				() => FileDialog((FileDialog)field("ofdOziTrackChoose"), file)(),
				() =>
				{
					if (!form.TrackLoaded) return false;
					var load = (Button)field("btnLoad");
					form.BeginInvoke((Action)load.PerformClick);
					return true;
				},
				() => app.Messages.Count > 0,
				() =>
				{
					if (form.Visible) ((Button)field("btnCancel")).PerformClick();
					return true;
				});
			// Left to the finalizer, the form's Dispose aborts the process (GDI+).
			Assert.That(form.IsDisposed, "the import form is disposed");
			return steps;
		}

		// ---- «Клиенты», «Склады» ----

		int Spid(string property) { return (int)typeof(MainForm).GetProperty(property, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(app.Form); }

		/// <summary>Presses a filter button; the Market filter dialog gets the condition (analytic, code) under the list's spid and is closed.</summary>
		void Filter(string button, string spid, int analytic, int code)
		{
			Assert.That(Modal(Get<Button>(button).PerformClick, () =>
			{
				Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == "Работа_с_фильтром" && f.Visible);
				if (dialog == null) return false;
				Exec("DELETE FROM Фильтр WHERE spid = @p0", Spid(spid));
				if (analytic != 0)
					Exec("INSERT INTO Фильтр (spid, [Код аналитики], Код) VALUES (@p0, @p1, @p2)", Spid(spid), analytic, code);
				dialog.Close();
				return true;
			}), Is.EqualTo(1));
		}

		/// <summary>Chooses the row of the grid whose code column holds id.</summary>
		void Choose(string grid, string code, int id)
		{
			var g = Get<C1FlexGrid>(grid);
			g.Select(Enumerable.Range(1, g.Rows.Count - 1).Single(r => (int)g[r, code] == id), 1);
			AppFixture.Pump();
		}

		object Cell(string grid, string code, int id, string col)
		{
			var g = Get<C1FlexGrid>(grid);
			return g[Enumerable.Range(1, g.Rows.Count - 1).Single(r => (int)g[r, code] == id), col];
		}

		void SortBy(string grid, string col)
		{
			var g = Get<C1FlexGrid>(grid);
			Point p = g.GetCellRect(0, g.Cols[col].Index).Location + new Size(5, 5);
			Mouse(g, "OnMouseDown", MouseButtons.Left, p);
			Mouse(g, "OnMouseUp", MouseButtons.Left, p);
		}

		/// <summary>Places the row's partner or warehouse at a map point, checks the row's coordinates, and puts it back.</summary>
		void Place(string grid, string code, int id, string lon, string lat, Point at, Point back)
		{
			Choose(grid, code, id);
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, app.MapView.MapToClient(at));
			Assert.That(new[] { Cell(grid, code, id, lon), Cell(grid, code, id, lat) }, Is.EqualTo(new object[] { AppFixture.Geo(at.X, at.Y).Long, AppFixture.Geo(at.X, at.Y).Lat }).Within(0.002m));
			// The cursor follows the moved row: the next click moves the same one.
			Assert.That(Get<C1FlexGrid>(grid)[Get<C1FlexGrid>(grid).Row, code], Is.EqualTo(id));
			Choose(grid, code, id);
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, app.MapView.MapToClient(back));
		}

		/// <summary>Centre of the map view in geo terms.</summary>
		GeoPoint Centre { get { var r = app.MapView.VisibleGeoMapRectangle; return new GeoPoint((r.Left + r.Right) / 2, (r.Top + r.Bottom) / 2); } }

		static void Near(GeoPoint a, GeoPoint b) { Assert.That(Math.Abs(a.Long - b.Long) + Math.Abs(a.Lat - b.Lat), Is.LessThan(0.005m), a + " vs " + b); }

		/// <summary>The item is in view and, as far as the map can scroll (it is wider than the view), in its middle.</summary>
		void Centred(MapViewItem item)
		{
			Assert.That(app.MapView.VisibleGeoMapRectangle.Contains(item.LongLat));
			Assert.That(Math.Abs(Centre.Long - item.LongLat.Long), Is.LessThan(0.005m));
		}

		[Test]
		public void PartnerSearchedAndChosenInTheListIsCentredOnTheMap()
		{
			// Coming from the agents' pies, the partners are drawn as crosses again.
			Assert.That(app.Select("tabPageAgentsClientsBase"));
			Assert.That(app.Select("tabPageClients"));
			// The partner at the list's cursor (its first row) is chosen on the map.
			Assert.That(app.MapView.Items.OfType<MapViewClientItem>().Single(i => i.Id == 1).Selected);
			Get<TextBox>("txtClientsFilter").Text = "ЛЬ";
			Assert.That(app.Column("grdClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Дельта" }));
			Get<TextBox>("txtClientsFilter").Text = "*";
			Assert.That(app.Column("grdClients", "Наименование партнера"), Is.Empty);
			Get<TextBox>("txtClientsFilter").Text = "";
			Choose("grdClients", "Код партнера", 4);
			var item = app.MapView.Items.OfType<MapViewClientItem>().Single(i => i.Id == 4);
			Assert.That(item.Selected && item.Visible);
			Centred(item);

			// From a first start (nothing saved, nothing read) the map reads its colours and the schedule tab's
			// swatches the weekday colours; the program saves its settings on every change and reads them at its next start.
			foreach (string file in Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "user.config", SearchOption.AllDirectories))
				File.Delete(file);
			GaldaTix.MapMarket.Properties.Settings.Default.Reload();
			Handler("UpdateClientsProperties");
			WeekDay.GetWeekDayColor("Понедельник");
			GaldaTix.MapMarket.Properties.Settings.Default.Save();
			GaldaTix.MapMarket.Properties.Settings.Default.Reload();
			Handler("UpdateClientsProperties");
			app.MapView.Refresh();
			using (var shot = new Bitmap(1, 1))
			{
				using (var g = Graphics.FromImage(shot))
					g.CopyFromScreen(app.MapView.PointToScreen(ItemPoint(item)), Point.Empty, shot.Size);
				Assert.That(shot.GetPixel(0, 0).ToArgb(), Is.EqualTo(Color.Red.ToArgb()), "the chosen partner's cross");
			}
			Assert.That(WeekDay.GetWeekDayColor("Понедельник"), Is.Not.EqualTo(Color.Empty));

			// A partner without coordinates sorts first; the next partner's Long/Lat come through exact.
			Exec("INSERT INTO Партнеры ([Код партнера], [Наименование партнера]) VALUES (5, N'Аист')");
			try
			{
				Filter("btnClientFilter", "ClientSpid", 0, 0);
				var grid = Get<C1FlexGrid>("grdClients");
				Assert.That(new[] { grid[1, "Наименование партнера"], grid[1, "Long"], grid[2, "Long"], grid[2, "Lat"] }, Is.EqualTo(new object[] { "Аист", 0m, 30.2m, 59.85m }));
			}
			finally
			{
				Exec("DELETE FROM Партнеры WHERE [Код партнера] = 5");
				Filter("btnClientFilter", "ClientSpid", 0, 0);
			}
		}

		[Test]
		public void MarketFilterAndWorkListRestrictThePartnerListAndTheMap()
		{
			Assert.That(app.Select("tabPageWork"));
			Assert.That(app.Select("tabPageClients"));
			Filter("btnClientFilter", "ClientSpid", 1, 2);
			Assert.That(app.Column("grdClients", "Наименование партнера"), Is.EqualTo(new[] { "Бета" }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 2 }));
			Filter("btnClientFilter", "ClientSpid", 0, 0);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3, 4 }));

			// Partners of today's client documents (Р-1, П-2, В-3).
			Get<CheckBox>("cbxWorkListRange").Checked = true;
			AppFixture.Pump();
			Assert.That(app.Column("grdClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Бета", "Гамма" }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			// The map bound again meanwhile, the partners outside the work list keep their map items.
			Rebind(app);
			Assert.That(app.Select("tabPageClients"));
			Get<CheckBox>("cbxWorkListRange").Checked = false;
			AppFixture.Pump();
			Assert.That(app.Column("grdClients", "Код партнера").Length, Is.EqualTo(4));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3, 4 }));
		}

		[Test]
		public void ClickOnTheMapPlacesTheChosenPartnerAndWarehouseAfterAsking()
		{
			Assert.That(app.Select("tabPageClients"));
			Choose("grdClients", "Код партнера", 2);
			Point p = app.MapView.MapToClient(new Point(320, 230));
			app.Reply = DialogResult.No;
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, p);
			Assert.That(Exec("SELECT COUNT(*) FROM Партнеры WHERE [Код партнера] = 2 AND longitude = 30.3"), Is.EqualTo(1));
			app.Reply = DialogResult.Yes;
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, p);
			Assert.That(app.Messages, Is.EqualTo(new[] { "Переместить клиента?", "Переместить клиента?" }));
			var item = app.MapView.Items.OfType<MapViewClientItem>().Single(i => i.Id == 2);
			Near(item.LongLat, AppFixture.Geo(320, 230));
			Assert.That(Get<C1FlexGrid>("grdClients")[Get<C1FlexGrid>("grdClients").RowSel, "Long"], Is.EqualTo(item.LongLat.Long));
			Assert.That(Exec("SELECT COUNT(*) FROM Партнеры WHERE [Код партнера] = 2 AND abs(longitude - 30.32) < 0.002 AND abs(latitude - 59.77) < 0.002"), Is.EqualTo(1));
			// Its label repainted apart from its point looks as after a full repaint (it was erased there).
			Rectangle label = item.DrawBounds, part = Rectangle.FromLTRB(ItemPoint(item).X + 12, label.Top, label.Right, label.Bottom);
			Func<Bitmap> shot = () =>
			{
				var bmp = new Bitmap(part.Width, part.Height);
				using (var g = Graphics.FromImage(bmp))
					g.CopyFromScreen(app.MapView.PointToScreen(part.Location), Point.Empty, part.Size);
				return bmp;
			};
			app.MapView.Refresh();
			using (Bitmap whole = shot())
			{
				app.MapView.Invalidate(part);
				app.MapView.Update();
				using (Bitmap repainted = shot())
					Assert.That(Enumerable.Range(0, part.Width).All(x => Enumerable.Range(0, part.Height).All(y => whole.GetPixel(x, y) == repainted.GetPixel(x, y))), "label");
			}
			// A search that finds nobody leaves nobody to place.
			Get<TextBox>("txtClientsFilter").Text = "нет такого";
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, p);
			Get<TextBox>("txtClientsFilter").Text = "";
			// Sorted by longitude, the row moves as the longitude is written: the latitude follows it.
			SortBy("grdClients", "Long");
			Place("grdClients", "Код партнера", 1, "Long", "Lat", new Point(450, 300), new Point(200, 150));
			Assert.That(Cell("grdClients", "Код партнера", 4, "Lat"), Is.EqualTo(59.55m));

			Assert.That(app.Select("tabPageWarehouse"));
			Choose("grdWarehouses", "Код склада", 2);
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, app.MapView.MapToClient(new Point(320, 230)));
			Assert.That(app.MapView.Items.OfType<MapViewWarehouseItem>().Single(i => i.Id == 2).LongLat, Is.EqualTo(item.LongLat));
			Assert.That(Exec("SELECT COUNT(*) FROM Склады WHERE [Код склада] = 2 AND abs(longitude - 30.32) < 0.002"), Is.EqualTo(1));
			SortBy("grdWarehouses", "Longitude");
			Place("grdWarehouses", "Код склада", 1, "Longitude", "Latitude", new Point(450, 300), new Point(100, 100));
			Assert.That(Cell("grdWarehouses", "Код склада", 2, "Latitude"), Is.EqualTo(item.LongLat.Lat));
			Choose("grdWarehouses", "Код склада", 2);
			// Nor an empty warehouse list.
			Filter("btnWarehouseFilter", "WarehouseSpid", 7, 99);
			Mouse(app.MapView, "OnMouseClick", MouseButtons.Left, p);
			Filter("btnWarehouseFilter", "WarehouseSpid", 0, 0);
		}

		[Test]
		public void WarehouseChosenIsCentredAndTheFilterButtonFiltersListAndMap()
		{
			Assert.That(app.Select("tabPageWarehouse"));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 1, 2 }));
			app.MapView.ZoomIn();
			Choose("grdWarehouses", "Код склада", 2); // from another row, whatever the tests before left
			Choose("grdWarehouses", "Код склада", 1);
			var item = app.MapView.Items.OfType<MapViewWarehouseItem>().Single(i => i.Id == 1);
			Assert.That(item.Selected);
			Centred(item);

			Filter("btnWarehouseFilter", "WarehouseSpid", 7, 2);
			Assert.That(app.Column("grdWarehouses", "Наименование склада"), Is.EqualTo(new[] { "Склад Южный" }));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 2 }));
			Assert.That(app.Select("tabPageClients") && app.Select("tabPageWarehouse"));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 2 }));
			Filter("btnWarehouseFilter", "WarehouseSpid", 0, 0);
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 1, 2 }));

			// Binding the map again (a control point ticked off and on) reloads the map's items: the
			// warehouses come back with the partners.
			Rebind(app);
			Assert.That(app.Select("tabPageWarehouse"));
			Assert.That(app.Messages.Last(), Is.EqualTo("Точки привязки изменены. Привязать изображение?"));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 1, 2 }));
		}

		[Test]
		public void HeaderClickSortsPartnersAndWarehousesKeepingTheChosenRow()
		{
			foreach (var tab in new[] { "Clients", "Warehouses" })
			{
				Assert.That(app.Select(tab == "Clients" ? "tabPageClients" : "tabPageWarehouse"));
				var grid = Get<C1FlexGrid>("grd" + tab);
				string name = tab == "Clients" ? "Наименование партнера" : "Наименование склада";
				grid.Select(1, 1);
				object chosen = grid[1, name];
				Rectangle header = grid.GetCellRect(0, grid.Cols[name].Index);
				Point p = header.Location + new Size(5, 5);
				Mouse(grid, "OnMouseDown", MouseButtons.Left, p);
				Mouse(grid, "OnMouseUp", MouseButtons.Left, p);
				Mouse(grid, "OnMouseDown", MouseButtons.Left, p);
				Mouse(grid, "OnMouseUp", MouseButtons.Left, p);
				Assert.That(grid[1, name], Is.Not.EqualTo(chosen));
				Assert.That(grid[grid.Rows.Selected[0].Index, name], Is.EqualTo(chosen));
			}
		}

		[Test, Timeout(120000)]
		public void ProgressFormCancelStopsCreatingAMap()
		{
			string name = Path.Combine(Path.GetTempPath(), "mapmarket-" + Guid.NewGuid().ToString("N")), image = name + ".bmp", map = name + ".map";
			try
			{
				using (var bmp = new Bitmap(3000, 3000))
					bmp.Save(image, System.Drawing.Imaging.ImageFormat.Bmp);
				Assert.That(app.Select("tabPageSettingsMap"));
				MapSource before = app.MapView.Map;
				bool shown = false;
				Func<FileDialog> dialog = () => Application.OpenForms.Cast<Form>().Where(f => f.Visible && f.GetType().Name == "DialogForm")
					.Select(f => (FileDialog)f.GetType().GetField("owner", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).FirstOrDefault();
				// The progress window is looked for often: it is shown only while the map is being created.
				using (var often = new Timer { Interval = 5 })
				{
					often.Tick += delegate
					{
						ProgressForm progress = Application.OpenForms.OfType<ProgressForm>().FirstOrDefault(f => f.Visible);
						if (progress == null || shown) return;
						shown = true;
						((Button)typeof(ProgressForm).GetField("btnCancel", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(progress)).PerformClick();
					};
					often.Start();
					Assert.That(Modal(Get<Button>("btnCreateMap").PerformClick,
						() => dialog() != null && FileDialog(dialog(), image)(),
						() => dialog() is SaveFileDialog && FileDialog(dialog(), map)()), Is.EqualTo(2));
				}
				Assert.That(shown && !File.Exists(map));
				Assert.That(app.MapView.Map, Is.SameAs(before));
				Assert.That(Application.OpenForms.OfType<ProgressForm>(), Is.Empty);
			}
			finally
			{
				File.Delete(image);
			}
		}
	}
}
