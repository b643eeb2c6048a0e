// Test helper: the MapMarket main window behind the licence check, as Program.Main creates it after
// MarketCheck: the server stand-in with the common data set (Data) plus the test's own SQL, a small
// bound map in a temporary folder that the settings name as the last map, MarketDB opened on the
// stand-in, and MainForm shown under Xvfb. Settings live in a temporary folder for the whole run.
using System;
using System.Collections.Generic;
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

namespace MapMarket.Tests
{
	public sealed class AppFixture : IDisposable
	{
		/// <summary>Today, the date the program's tabs open with; the data's documents, orders and GPS points are on it.</summary>
		public static readonly DateTime Today = DateTime.Today;

		static string D(int hour) { return "'" + Today.AddHours(hour).ToString("yyyy-MM-dd HH:mm:ss") + "'"; }

		/// <summary>
		/// The common data set. Partners 1-4 and warehouses 1-2 lie inside the map; agents 1 (red, the
		/// test user's) and 2 (blue) have contracts with partners 1, 2 and 3; vehicle 1 is available (AT),
		/// vehicle 2 not. Today: orders 1 Расход, 2 Приход, 3 Возврат от клиента (agents' orders),
		/// 4 Перемещение from warehouse 1 to 2, route sheet 5 of vehicle 1 with document 6; CRM visits
		/// of user 1 to partner 1 on Monday and partner 2 on Wednesday; GPS points of agent 1 and vehicle 1.
		/// </summary>
		public static string Data
		{
			get
			{
				return
					"INSERT INTO Пользователи VALUES (1, N'" + Environment.UserName.Replace("'", "''") + "', 0), (2, N'petrov', 0);\n" +
					"INSERT INTO [Типы операций] VALUES (1, N'Расход'), (2, N'Приход'), (3, N'Возврат от клиента'), (4, N'Перемещение'), (5, N'Маршрутный лист');\n" +
					"INSERT INTO Склады ([Код склада], [Наименование склада], Адрес, longitude, latitude) VALUES " +
					"(1, N'Склад Северный', N'Северная 1', 30.1, 59.9), (2, N'Склад Южный', N'Южная 2', 30.5, 59.6);\n" +
					"INSERT INTO Партнеры ([Код партнера], [Наименование партнера], Адрес, longitude, latitude) VALUES " +
					"(1, N'Альфа', N'Первая 1', 30.2, 59.85), (2, N'Бета', N'Вторая 2', 30.3, 59.75), (3, N'Гамма', N'Третья 3', 30.4, 59.65), (4, N'Дельта', N'Четвертая 4', 30.25, 59.55);\n" +
					"INSERT INTO [Торговые агенты] VALUES (1, N'Иванов И.И.', N'Иванов', N'Иван', N'Иванович', -65536, 1), " +
					"(2, N'Петров П.П.', N'Петров', N'Петр', N'Петрович', -16776961, 2);\n" +
					"INSERT INTO Договоры ([Код партнера], [Код торгового агента]) VALUES (1, 1), (2, 1), (3, 2);\n" +
					"INSERT INTO Транспорт ([Код транспорта], [Наименование марки автомобиля], [Номер транспорта], Вес, Объем, [Цветовой код], AT) VALUES " +
					"(1, N'ГАЗель', N'А123ВС', 1500, 10, -16744448, 1), (2, N'КамАЗ', N'В456ЕК', 10000, 40, -8355712, 0);\n" +
					"INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Дата создания], [Код типа операции], [Код партнера], [Код склада получателя], " +
					"[Главный склад], [Код торгового агента], Вес, Объем, [Кол-во упаковок], Очередность, [Код транспорта], [Код связи с маршрутным листом]) VALUES " +
					"(1, N'Р-1', " + D(0) + ", " + D(10) + ", 1, 1, NULL, 1, 1, 100, 1.5, 3, 0, NULL, NULL), " +
					"(2, N'П-2', " + D(0) + ", " + D(11) + ", 2, 2, NULL, 2, 1, 200, 2.5, 4, 0, NULL, NULL), " +
					"(3, N'В-3', " + D(0) + ", " + D(12) + ", 3, 3, NULL, 1, 2, 50, 0.5, 1, 0, NULL, NULL), " +
					"(4, N'М-4', " + D(0) + ", " + D(9) + ", 4, NULL, 2, 1, NULL, 300, 3, 6, 0, NULL, NULL), " +
					"(5, N'МЛ-5', " + D(0) + ", " + D(8) + ", 5, NULL, NULL, 1, NULL, 120, 1.2, 2, 0, 1, 5), " +
					"(6, N'Р-6', " + D(0) + ", " + D(8) + ", 1, 4, NULL, 1, NULL, 120, 1.2, 2, 1, 1, 5);\n" +
					"INSERT INTO CRM_Расписания ([Код расписания], Пн, Ср) VALUES (1, 1, 0), (2, 0, 1);\n" +
					"INSERT INTO CRM_Задания VALUES (1, 1, 1, N'Посещение: Альфа', " + D(0) + ", 1), (2, 1, 2, N'Посещение: Бета', " + D(0) + ", 2);\n" +
					"INSERT INTO [Координаты коммуникаторов] ([Время записи], Latitude, Longitude, Смещение, [Код торгового агента], [Код транспорта]) VALUES " +
					"(" + D(9) + ", 59.84, 30.21, 0, 1, 0), (" + D(10) + ", 59.85, 30.2, 1500, 1, 0), (" + D(8) + ", 59.9, 30.1, 0, 0, 1), (" + D(9) + ", 59.56, 30.26, 40000, 0, 1);\n";
			}
		}

		/// <summary>The map's binding: long = 30 + x / 1000, lat = 60 - y / 1000 on a 600 x 520 image.</summary>
		public static GeoPoint Geo(int x, int y) { return new GeoPoint(30 + x / 1000m, 60 - y / 1000m); }

		static readonly string settingsDir = Path.Combine(Path.GetTempPath(), "mapmarket-settings-" + Guid.NewGuid().ToString("N"));

		static AppFixture()
		{
			// User-scope settings go under the XDG folders (Mono), read when Settings is first used.
			Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", settingsDir);
			Environment.SetEnvironmentVariable("XDG_DATA_HOME", settingsDir);
			AppDomain.CurrentDomain.DomainUnload += delegate { try { Directory.Delete(settingsDir, true); } catch (IOException) { } };
		}

		readonly string dir = Path.Combine(Path.GetTempPath(), "mapmarket-app-" + Guid.NewGuid().ToString("N"));
		readonly Timer boxWatch = new Timer { Interval = 100 };

		public ServerFixture Server { get; private set; }
		public MarketDB Db { get; private set; }
		public MainForm Form { get; private set; }
		public string MapPath { get; private set; }

		/// <summary>
		/// Texts of the message boxes the program showed (each answered with Reply, OK boxes with OK)
		/// and of exceptions thrown in message handlers.
		/// </summary>
		public readonly List<string> Messages = new List<string>();
		public DialogResult Reply = DialogResult.Yes;

		/// <summary>Starts everything and shows the main window; extraSql runs after Data.</summary>
		public static AppFixture Open(params string[] extraSql)
		{
			var f = new AppFixture();
			try
			{
				var sql = new List<string> { Data };
				sql.AddRange(extraSql);
				f.Server = ServerFixture.Start(sql.ToArray());
				Directory.CreateDirectory(f.dir);
				f.MapPath = CreateMap(f.dir);
				Settings.Default.Reset();
				Settings.Default.MapFileList = null;
				Settings.Default.LastMap = f.MapPath;
				Settings.Default.LoadLastMap = true;
				Settings.Default.Save();
				f.Db = f.Server.OpenMarketDB();
				f.boxWatch.Tick += f.AnswerBoxes;
				f.boxWatch.Start();
				Application.ThreadException += f.OnThreadException;
				f.Form = new MainForm(new SingleInstance(), f.Db);
				f.Form.Show();
				Pump();
				return f;
			}
			catch
			{
				f.Dispose();
				throw;
			}
		}

		/// <summary>
		/// Closes the main window and opens a new one on the same session and saved settings, as the
		/// next start does; the closed window's map files are released, as the ending process releases them.
		/// </summary>
		public void Reopen()
		{
			var maps = (MapInfo[])typeof(MainForm).GetField("_mapInfo", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Form);
			Form.Close();
			Pump();
			foreach (MapInfo map in maps ?? new MapInfo[0])
				map.Map.Dispose();
			Settings.Default.Reload();
			Form = new MainForm(new SingleInstance(), Db);
			Form.Show();
			Pump();
		}

		/// <summary>A 600 x 520 map of coloured blocks, bound by four control points (Geo).</summary>
		static string CreateMap(string dir)
		{
			string image = Path.Combine(dir, "test.png"), path = Path.Combine(dir, "test.map");
			using (var bmp = new Bitmap(600, 520))
			{
				using (var g = Graphics.FromImage(bmp))
					for (int x = 0; x < 600; x += 100)
						for (int y = 0; y < 520; y += 130)
							using (var brush = new SolidBrush(Color.FromArgb(100 + x / 4, 150 + y / 4, 200)))
								g.FillRectangle(brush, x, y, 100, 130);
				bmp.Save(image, ImageFormat.Png);
			}
			MapFile.FromFile(image, path, null, null).Dispose();
			var cps = new ControlPointCollection();
			Point[] xy = { new Point(0, 0), new Point(590, 10), new Point(10, 510), new Point(580, 500) };
			for (int i = 0; i < xy.Length; i++)
				cps[i] = new ControlPoint(xy[i], Geo(xy[i].X, xy[i].Y), true);
			using (var map = new MapFile(path))
			using (var view = new MapView())
			{
				view.Map = map;
				view.ControlPoints = cps;
				view.Map = null;
			}
			return path;
		}

		void AnswerBoxes(object sender, EventArgs e)
		{
			var t = typeof(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic);
			foreach (Form box in Application.OpenForms.Cast<Form>().ToList())
				if (box.GetType() == t && box.Visible)
				{
					Messages.Add((string)t.GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
					var buttons = (MessageBoxButtons)t.GetField("msgbox_buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box);
					box.DialogResult = buttons == MessageBoxButtons.OK ? DialogResult.OK : Reply;
				}
		}

		// An exception in a message handler would otherwise open Mono's exception dialog and wait.
		void OnThreadException(object sender, System.Threading.ThreadExceptionEventArgs e)
		{
			Messages.Add(e.Exception.ToString());
		}

		/// <summary>Runs the window's pending messages.</summary>
		public static void Pump()
		{
			for (int i = 0; i < 5; i++)
				Application.DoEvents();
		}

		public MapView MapView { get { return Get<MapView>("mapView"); } }

		/// <summary>The values of a grid's column in its rows below the fixed ones, as text.</summary>
		public string[] Column(string grid, string column)
		{
			var g = Get<C1FlexGrid>(grid);
			return Enumerable.Range(g.Rows.Fixed, g.Rows.Count - g.Rows.Fixed).Select(r => Convert.ToString(g[r, column])).ToArray();
		}

		/// <summary>Ids of the map's visible client (filter 0) or warehouse (filter 3) items.</summary>
		public int[] VisibleItems(int filter)
		{
			return MapView.Items.OfType<MapViewWorkItem>().Where(i => i.Filter == filter && i.Visible).Select(i => i.Id).OrderBy(i => i).ToArray();
		}

		/// <summary>A designer field of MainForm (a control, grid, tab page, table or binding source) by its name.</summary>
		public T Get<T>(string field)
		{
			FieldInfo f = typeof(MainForm).GetField(field, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
			if (f == null)
				throw new ArgumentException("MainForm has no field " + field);
			return (T)f.GetValue(Form);
		}

		/// <summary>
		/// Selects the tab page (field name, e.g. "tabPageClients" or the sub-page "tabPageSettingsMap")
		/// through its docking tab's own selection, the parent page first; returns whether it is shown.
		/// </summary>
		public bool Select(string page)
		{
			return Select(Get<C1DockingTabPage>(page));
		}

		static bool Select(C1DockingTabPage page)
		{
			var tab = (C1DockingTab)page.Parent;
			if (tab.Parent is C1DockingTabPage outer && ((C1DockingTab)outer.Parent).SelectedTab != outer && !Select(outer))
				return false;
			tab.SelectedTab = page;
			Pump();
			return tab.SelectedTab == page;
		}

		public void Dispose()
		{
			if (Form != null)
			{
				Form.Close();
				Form.Dispose();
				Pump();
			}
			boxWatch.Dispose();
			Application.ThreadException -= OnThreadException;
			if (Db != null) Db.Dispose();
			if (Server != null) Server.Dispose();
			try { Directory.Delete(dir, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
		}
	}

}
