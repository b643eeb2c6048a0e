// Jobs of the «Агенты» tab run through MainForm's own handlers against the server stand-in:
// «Клиентская база» (agents by orders / contracts, filter, colours, GPS confirmations, time
// slider, tooltips) and «Расписание посещений» (weekly visit schedule of an agent).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture, Timeout(60000)]
	public class AgentsTabTests
	{
		const BindingFlags Any = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		AppFixture app;

		[TearDown]
		public void Close() { if (app != null) app.Dispose(); app = null; }

		void Open(string page, params string[] extraSql)
		{
			app = AppFixture.Open(extraSql);
			Assert.IsTrue(app.Select(page));
		}

		static object Invoke(Type type, object target, string method, params object[] args)
		{
			try { return type.GetMethod(method, Any).Invoke(target, args); }
			catch (TargetInvocationException e) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw(); throw; }
		}

		object Call(string method, params object[] args) { return Invoke(typeof(MainForm), app.Form, method, args); }

		T Field<T>(string name) { return (T)typeof(MainForm).GetField(name, Any).GetValue(app.Form); }

		object Scalar(string sql)
		{
			using (var cmd = app.Db.CreateSqlCommand(sql))
				return cmd.ExecuteScalar();
		}

		MapView Map { get { return app.MapView; } }
		C1FlexGrid Agents { get { return app.Get<C1FlexGrid>("gridAgentsOrders"); } }

		MapViewTrack[] Tracks(string field) { return Field<Dictionary<int, MapViewTrack>>(field).Values.ToArray(); }

		/// <summary>Runs act on the next visible form the match accepts (a modal dialog), from a timer.</summary>
		static void OnForm(Func<Form, bool> match, Action<Form> act)
		{
			var t = new Timer { Interval = 50 };
			t.Tick += delegate
			{
				Form f = Application.OpenForms.Cast<Form>().FirstOrDefault(x => x.Visible && match(x));
				if (f == null) return;
				t.Dispose();
				act(f);
			};
			t.Start();
		}

		/// <summary>Answers the next colour dialog with this colour (OK).</summary>
		static void PickColor(Color color)
		{
			OnForm(f => f.GetType().Name == "DialogForm", f =>
			{
				var owner = (ColorDialog)f.GetType().GetField("owner", Any).GetValue(f);
				owner.Color = color;
				f.DialogResult = DialogResult.OK;
			});
		}

		/// <summary>Clicks the item with this text in the next pop-up menu shown.</summary>
		static void Choose(string text)
		{
			var t = new Timer { Interval = 50 };
			t.Tick += delegate
			{
				var list = (List<WeakReference>)typeof(ToolStripManager).GetField("toolstrips", Any).GetValue(null);
				foreach (var cms in list.ToArray().Select(w => w.Target).OfType<ContextMenuStrip>().Where(m => m.Visible))
				{
					t.Dispose();
					cms.Items.Cast<ToolStripItem>().First(i => i.Text == text).PerformClick();
					cms.Close();
					return;
				}
			};
			t.Start();
		}

		/// <summary>Puts the mouse over a grid cell (the handlers hit-test the mouse position).</summary>
		static void Over(C1FlexGrid grid, int row, int col)
		{
			Rectangle r = grid.GetCellRect(row, col);
			Cursor.Position = grid.PointToScreen(new Point(r.X + r.Width / 2, r.Y + r.Height / 2));
		}

		Point ItemPoint(MapViewItem item) { return Map.MapToClient(Map.Map.GeoPointToPoint(item.LongLat)); }

		MapViewClientItem Client(int id) { return Map.Items.OfType<MapViewClientItem>().First(i => i.Id == id); }

		void Mouse(string what, MouseButtons button, Point p)
		{
			Invoke(typeof(MapView), Map, "OnMouse" + what, new MouseEventArgs(button, 1, p.X, p.Y, 0));
			AppFixture.Pump();
		}

		// ---- «Клиентская база» ----

		[Test]
		public void OpenShowsAgentsWithTheirOrderedClientsAndTracks()
		{
			Open("tabPageAgentsClientsBase");
			Assert.That(app.Column("gridAgentsOrders", "ФИО агента"), Is.EqualTo(new[] { "Иванов И.И.", "Петров П.П." }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			// The orders committed at agent 1's GPS position.
			Assert.That(Map.Items.OfType<MapViewCommitedOrderItem>().Select(i => i.LongLat), Is.EqualTo(new[] { AppFixture.Geo(200, 150), AppFixture.Geo(200, 150) }));
			var tracks = Tracks("_agentsOrderTrackVisibility");
			Assert.That(tracks.Length, Is.EqualTo(2));
			Assert.That(tracks.All(t => t.Visible));
			// Coming back after the map is bound again (new client items): the same clients with
			// their pies, and the committed orders.
			MonitorTabTests.Rebind(app);
			Assert.IsTrue(app.Select("tabPageAgentsClientsBase"));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			Assert.That(Client(1).AgentData.ContainsAgent(1));
			Assert.That(Map.Items.OfType<MapViewCommitedOrderItem>().Count(), Is.EqualTo(2));
		}

		[Test]
		public void SwitchToContractsAndBack()
		{
			Open("tabPageAgentsClientsBase");
			var type = app.Get<ComboBox>("cbxAgentOrdersGridType");
			type.SelectedIndex = 1;
			AppFixture.Pump();
			Assert.That(Tracks("_agentsOrderTrackVisibility"), Is.Empty);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			Assert.That(Client(1).AgentData.ContainsAgent(1) && Client(3).AgentData.ContainsAgent(2));
			Assert.That(app.Get<SplitContainer>("splitMapViewAndAgentTrackBar").Panel2Collapsed && !app.Get<Control>("rangeDatesAgentsOrders").Enabled);
			Assert.That(GaldaTix.MapMarket.Properties.Settings.Default.AgentByOrders, Is.False);
			type.SelectedIndex = 0;
			AppFixture.Pump();
			Assert.That(Tracks("_agentsOrderTrackVisibility").Length, Is.EqualTo(2));
			Assert.That(GaldaTix.MapMarket.Properties.Settings.Default.AgentByOrders, Is.True);
		}

		[Test]
		public void ReloadForAnotherDateRange()
		{
			// Yesterday agent 2 took an order from partner 4.
			Open("tabPageAgentsClientsBase", "INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Дата создания], [Код типа операции], [Код партнера], [Главный склад], [Код торгового агента], Вес, Объем) " +
				"VALUES (7, N'Р-7', '" + AppFixture.Today.AddDays(-1).ToString("yyyy-MM-dd") + "', '" + AppFixture.Today.AddDays(-1).ToString("yyyy-MM-dd") + " 15:00:00', 1, 4, 1, 2, 10, 1);");
			var range = app.Get<GaldaTix.Controls.RangeDatesInput>("rangeDatesAgentsOrders");
			range.StartDate = AppFixture.Today.AddDays(-1);
			range.EndDate = AppFixture.Today.AddDays(-1);
			Call("btnAgentsOrdersRefresh_Click", null, EventArgs.Empty);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 4 }));
			var panel = app.Get<GaldaTix.MapMarket.Track.AgentsTrackPanel>("agentsTrackPanel1");
			Assert.That(panel.Minimum, Is.EqualTo(AppFixture.Today.AddDays(-1)));
			// A start after the end throws (the code's own check); good dates then draw the client as before.
			Func<int> pixel = () =>
			{
				Map.Refresh();
				using (var shot = new Bitmap(1, 1))
				{
					using (var g = Graphics.FromImage(shot))
						g.CopyFromScreen(Map.PointToScreen(ItemPoint(Client(4))), Point.Empty, shot.Size);
					return shot.GetPixel(0, 0).ToArgb();
				}
			};
			int drawn = pixel();
			range.StartDate = AppFixture.Today;
			Assert.Throws<ArgumentException>(() => Call("btnAgentsOrdersRefresh_Click", null, EventArgs.Empty));
			range.StartDate = AppFixture.Today.AddDays(-1);
			Call("btnAgentsOrdersRefresh_Click", null, EventArgs.Empty);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 4 }));
			Assert.That(pixel(), Is.EqualTo(drawn));
		}

		[Test]
		public void FilterTheAgentsWithTheMarketFilter()
		{
			Open("tabPageAgentsClientsBase");
			OnForm(f => f.GetType().Name == "Работа_с_фильтром", f =>
			{
				var tree = (C1FlexGrid)f.Controls.Find("Дерево", true)[0];
				tree.Row = tree.FindRow("По торговым агентам", 0, 0, false, true, false);
				var list = (C1FlexGrid)f.Controls.Find("Список", true)[0];
				list.Rows[list.FindRow("Петров П.П.", 1, 1, false, true, false)].Selected = true;
				f.Close();
			});
			Call("btnAgentsOrdersFilter_Click", null, EventArgs.Empty);
			Assert.That(app.Column("gridAgentsOrders", "ФИО агента"), Is.EqualTo(new[] { "Петров П.П." }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 3 }));
			Assert.That(Tracks("_agentsOrderTrackVisibility").Single().Visible);
		}

		[Test]
		public void ShowOnlyChosenAgents_SelectDeselectAll()
		{
			Open("tabPageAgentsClientsBase");
			Over(Agents, 2, 0);
			Call("gridAgentsOrders_Click", Agents, EventArgs.Empty);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 3 }));
			Assert.That(Tracks("_agentsOrderTrackVisibility").Count(t => t.Visible), Is.EqualTo(1));
			var strip = app.Get<Control>("selectDeselectAllAgentsOrders");
			((Button)strip.GetType().GetField("btnBlack", Any).GetValue(strip)).PerformClick();
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			Assert.That(Agents[1, "Активный"], Is.EqualTo(true));
			((Button)strip.GetType().GetField("btnWhite", Any).GetValue(strip)).PerformClick();
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			Assert.That(Agents[1, "Активный"], Is.EqualTo(false));
		}

		[Test]
		public void ChangeAnAgentsColour()
		{
			// Абрамов has a contract but no orders: the two views list Петров at different rows.
			Open("tabPageAgentsClientsBase", "INSERT INTO [Торговые агенты] VALUES (3, N'Абрамов А.А.', N'Абрамов', N'А', N'А', -16711936, NULL); INSERT INTO Договоры ([Код партнера], [Код торгового агента]) VALUES (4, 3);");
			Over(Agents, 2, Agents.Cols["Цвет"].Index);
			PickColor(Color.Lime);
			Call("gridAgentsOrders_DoubleClick", Agents, EventArgs.Empty);
			Assert.That(Scalar("SELECT Цвет FROM [Торговые агенты] WHERE [Код торгового агента] = 2"), Is.EqualTo(Color.Lime.ToArgb()));
			Assert.That(Field<Dictionary<int, MapViewTrack>>("_agentsOrderTrackVisibility")[2].Color.ToArgb(), Is.EqualTo(Color.Lime.ToArgb()));
		}

		[Test]
		public void ShowGpsConfirmationsOfOrders()
		{
			Open("tabPageAgentsClientsBase");
			var box = app.Get<CheckBox>("cbxShowCommitedOrders");
			box.Checked = !box.Checked;
			box.Checked = true;
			// The agent's GPS fixes at its orders' times: a dashed track and a marker per order.
			Func<MapViewTrack> track = () => Field<Dictionary<int, MapViewTrack>>("_agentsCommitedOrderTrackVisibility")[1];
			Assert.That(track().Visible && track().TrackPenDashStyle == System.Drawing.Drawing2D.DashStyle.Dash);
			// Still dashed after «Толщина линии» is changed (the track's pen is made again).
			MapMarketSettings.Instance.TrackWidth++;
			Assert.That(track().Width == MapMarketSettings.Instance.TrackWidth && track().TrackPenDashStyle == System.Drawing.Drawing2D.DashStyle.Dash);
			Assert.That(Map.Items.OfType<MapViewCommitedOrderItem>().Select(i => i.Visible), Is.EqualTo(new[] { true, true }));
			box.Checked = false;
			Assert.That(track().Visible, Is.False);
			Assert.That(Map.Items.OfType<MapViewCommitedOrderItem>().Select(i => i.Visible), Is.All.False);
			Assert.That(GaldaTix.MapMarket.Properties.Settings.Default.ShowCommitedOrders, Is.False);
		}

		[Test]
		public void ReplayTheDayOnTheSlider()
		{
			Open("tabPageAgentsClientsBase");
			var panel = app.Get<GaldaTix.MapMarket.Track.AgentsTrackPanel>("agentsTrackPanel1");
			var slider = (TrackBar)panel.Controls.Find("timeline", true)[0];
			// The label of the value is shown whole (under Mono it was cut at the panel's bottom).
			Assert.That(panel.ClientRectangle.Contains(panel.Controls.Find("lblValue", true)[0].Bounds));
			var track = Field<Dictionary<int, MapViewTrack>>("_agentsOrderTrackVisibility")[1];
			DateTime workStart = AppFixture.Today + MapMarketSettings.Instance.AgentWorkTime.First.ToTimeSpan();
			Assert.That(track.ViewableInterval.Maximum, Is.EqualTo(workStart));
			slider.Value = slider.Maximum * 10 / 24 + slider.Maximum / 48;
			Assert.That(track.ViewableInterval.Maximum, Is.EqualTo(AppFixture.Today.AddHours(10.5)).Within(TimeSpan.FromMinutes(1)));
			// Outside the work day (03:00) nothing is reported; the value reads as the nearer edge.
			slider.Value = slider.Maximum / 8;
			Assert.That(track.ViewableInterval.Maximum, Is.EqualTo(AppFixture.Today.AddHours(10.5)).Within(TimeSpan.FromMinutes(1)));
			Assert.That(panel.Value, Is.EqualTo(workStart));
			int raised = 0;
			panel.ValueChanged += delegate { raised++; };
			panel.Value = AppFixture.Today.AddHours(11);
			Assert.That(raised, Is.EqualTo(1));
			// A press on the slider's channel right of the thumb moves the time a step (a second) on.
			DateTime at = panel.Value;
			foreach (string m in new[] { "OnMouseDown", "OnMouseUp" })
				Invoke(typeof(Control), slider, m, new MouseEventArgs(MouseButtons.Left, 1, slider.Width - 20, slider.Height / 2, 0));
			Assert.That(panel.Value - at, Is.EqualTo(TimeSpan.FromSeconds(1)).Within(TimeSpan.FromMilliseconds(100)));
			Assert.That(raised, Is.EqualTo(2));
			// A step of a minute leaves the slider a position a minute.
			int positions = slider.Maximum;
			panel.Step = TimeSpan.FromMinutes(1);
			Assert.That(slider.Maximum, Is.EqualTo(positions / 60));
			panel.Step = TimeSpan.FromSeconds(1);
			// A window too short for the panel and its margin keeps the splitter (the negative distance threw).
			var split = app.Get<SplitContainer>("splitMapViewAndAgentTrackBar");
			Size size = app.Form.Size;
			app.Messages.Clear();
			app.Form.Height = 120;
			AppFixture.Pump();
			Assert.That(split.Height, Is.LessThan(panel.Height + 10));
			Assert.That(app.Messages, Is.Empty);
			app.Form.Size = size;
		}

		[Test]
		public void TooltipsNameTheClientAndTheConfirmedOrder()
		{
			// Agent 1 confirmed its 11:00 order from Бета at a fix off the client.
			Open("tabPageAgentsClientsBase", "INSERT INTO [Координаты коммуникаторов] ([Время записи], Latitude, Longitude, Смещение, [Код торгового агента], [Код транспорта]) " +
				"VALUES ('" + AppFixture.Today.AddHours(10.5).ToString("yyyy-MM-dd HH:mm:ss") + "', 59.7, 30.35, 0, 1, 0);");
			app.Get<CheckBox>("cbxShowCommitedOrders").Checked = true;
			Mouse("Move", MouseButtons.None, ItemPoint(Client(2)));
			Assert.That(MonitorTabTests.Tip(app), Is.EqualTo("Бета"));
			Mouse("Move", MouseButtons.None, ItemPoint(Map.Items.OfType<MapViewCommitedOrderItem>().Single(i => i.ClientId == 2)));
			Assert.That(MonitorTabTests.Tip(app), Is.EqualTo("Подтвержденный заказ от|Бета"));
		}

		// ---- «Расписание посещений» ----

		C1FlexGrid Days { get { return app.Get<C1FlexGrid>("grdScheduleWeekdays"); } }

		/// <summary>The weekday tree as "day:client client ..." per weekday with visits.</summary>
		string Schedule()
		{
			var g = Days;
			var parts = new List<string>();
			for (int r = 1; r < g.Rows.Count; r++)
				if (g.Rows[r].Node.Level == 0) parts.Add(g[r, 0] + ":");
				else parts[parts.Count - 1] += " " + g[r, 1];
			return string.Join(", ", parts.Where(p => !p.EndsWith(":")));
		}

		int DayRow(string text) { var g = Days; return Enumerable.Range(1, g.Rows.Count - 1).First(r => Convert.ToString(g[r, 0]) == text || Convert.ToString(g[r, 1]) == text); }

		/// <summary>A mouse click (double when clicks is 2) on a cell of the weekday tree, as the grid gets it.</summary>
		void ClickDay(int row, int col, MouseButtons button, int clicks = 1)
		{
			Rectangle r = Days.GetCellRect(row, col);
			var e = new MouseEventArgs(button, clicks, r.X + r.Width / 2, r.Y + r.Height / 2, 0);
			foreach (string m in new[] { "OnMouseDown", "OnMouseUp", clicks == 2 ? "OnMouseDoubleClick" : "OnMouseClick" })
				Invoke(typeof(C1FlexGrid), Days, m, e);
			AppFixture.Pump();
		}

		/// <summary>Days of partner's jobs (agent 1's user) in the database, as "Пн Ср".</summary>
		string DbDays(int partner)
		{
			using (var cmd = app.Db.CreateSqlCommand("SELECT r.Пн, r.Вт, r.Ср, r.Чт, r.Пт, r.Сб, r.Вс FROM CRM_Задания z JOIN CRM_Расписания r ON r.[Код расписания] = z.[Код расписания] WHERE z.[Код партнера] = " + partner))
			using (var rd = cmd.ExecuteReader())
			{
				var days = new List<string>();
				string[] names = { "Пн", "Вт", "Ср", "Чт", "Пт", "Сб", "Вс" };
				while (rd.Read())
					days.Add(string.Join(" ", names.Where((n, i) => Convert.ToBoolean(rd[i]))));
				return string.Join("; ", days);
			}
		}

		const string AlfaAlsoWednesday = "UPDATE CRM_Расписания SET Ср = 1 WHERE [Код расписания] = 1;";

		[Test]
		public void OpenAndChooseTheAgent()
		{
			Open("tabPageAgentsScheduleOfVisits");
			// The test user's agent: visits on Monday and Wednesday, the agent's contract clients.
			Assert.That(app.Get<ComboBox>("cbxScheduleAgents").Text, Is.EqualTo("Иванов И.И."));
			Assert.That(Enumerable.Range(1, Days.Rows.Count - 1).Select(r => Days[r, 0] + "" + Days[r, 1]),
				Is.EqualTo(new[] { "Понедельник", "Альфа", "Вторник", "Среда", "Бета", "Четверг", "Пятница", "Суббота", "Воскресенье" }));
			Assert.That(app.Column("grdScheduleAgentClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Бета" }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2 }));
			app.Get<ComboBox>("cbxScheduleAgents").SelectedIndex = 1;
			Call("cbxScheduleAgents_SelectionChangeCommitted", null, EventArgs.Empty);
			Assert.That(Schedule(), Is.Empty);
			Assert.That(app.Column("grdScheduleAgentClients", "Наименование партнера"), Is.EqualTo(new[] { "Гамма" }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 3 }));
			// The map bound again (a control point ticked off and on) gets new client items: the
			// next opening shows them, as the first did.
			MonitorTabTests.Rebind(app);
			Assert.IsTrue(app.Select("tabPageAgentsScheduleOfVisits"));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2 }));
		}

		[Test]
		public void ReloadAgentsAndSchedules()
		{
			Open("tabPageAgentsScheduleOfVisits");
			Scalar("UPDATE CRM_Расписания SET Пт = 1 WHERE [Код расписания] = 2; INSERT INTO Договоры ([Код партнера], [Код торгового агента]) VALUES (4, 1)");
			Call("btnRefreshScheduleAgents_Click", null, EventArgs.Empty);
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа, Среда: Бета, Пятница: Бета"));
			Assert.That(app.Column("grdScheduleAgentClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Бета", "Дельта" }));
			// No agent left with a user: nothing to show.
			Scalar("UPDATE [Торговые агенты] SET [Код пользователя] = NULL");
			Call("btnRefreshScheduleAgents_Click", null, EventArgs.Empty);
			Assert.That(Schedule(), Is.Empty);
			Assert.That(app.VisibleItems(0), Is.Empty);
		}

		[Test]
		public void AddVisitsOfAWeekdayBySelectingClientsOnTheMap()
		{
			// Альфа (a job on Monday) and Дельта (no job yet) are lassoed on Tuesday.
			Open("tabPageAgentsScheduleOfVisits", "INSERT INTO Договоры ([Код партнера], [Код торгового агента]) VALUES (4, 1);");
			// The map selects here, so the main menu offers its selection shapes (coming from a tab that does not select).
			Assert.That(app.Get<ToolStripMenuItem>("mniSelection").Enabled, "«Выделение»");
			Days.Select(DayRow("Вторник"), 0);
			Point a = ItemPoint(Client(1)), d = ItemPoint(Client(4));
			Mouse("Down", MouseButtons.Left, new Point(a.X - 20, a.Y - 20));
			foreach (Point p in new[] { new Point(d.X + 20, a.Y - 20), new Point(d.X + 20, d.Y + 20), new Point(a.X - 20, d.Y + 20) })
				Mouse("Move", MouseButtons.Left, p);
			Mouse("Up", MouseButtons.Left, new Point(a.X - 20, d.Y + 20));
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа, Вторник: Альфа Дельта, Среда: Бета"));
			Assert.That(DbDays(1) + "; " + DbDays(4), Is.EqualTo("Пн Вт; Вт"));
			Assert.That(Map.SelectedItems, Is.Empty);
			Assert.That(Days[Days.RowSel, 0], Is.EqualTo("Вторник"));
		}

		/// <summary>Drops a client on a point of the map through the map's DragDrop handler.</summary>
		void Drop(int client, Point at)
		{
			Point screen = Map.PointToScreen(at);
			Call("mapView_DragDrop", Map, new DragEventArgs(new DataObject(Client(client)), 0, screen.X, screen.Y, DragDropEffects.Move, DragDropEffects.Move));
			AppFixture.Pump();
		}

		/// <summary>Answers the next weekday chooser: checks its message and offered days, unticks some, OK.</summary>
		void ChooseDays(string message, string offered, params string[] untick)
		{
			OnForm(f => f is AgentScheduleWeekDayChooseForm, f =>
			{
				var boxes = new[] { "понедельник", "вторник", "среда", "четверг", "пятница", "суббота", "воскресенье" }
					.Select(d => (CheckBox)f.GetType().GetField(d + "CheckBox", Any).GetValue(f)).ToArray();
				Assert.That(((AgentScheduleWeekDayChooseForm)f).Message, Is.EqualTo(message));
				Assert.That(string.Join(" ", boxes.Where(b => b.Enabled && b.Checked).Select(b => b.Name.Replace("CheckBox", ""))), Is.EqualTo(offered));
				foreach (string d in untick)
					boxes.First(b => b.Name == d + "CheckBox").Checked = false;
				((Button)f.AcceptButton).PerformClick();
			});
		}

		[Test]
		public void CopyAndRemoveVisitDaysByDraggingAClient()
		{
			Open("tabPageAgentsScheduleOfVisits");
			ClickDay(DayRow("Среда"), 0, MouseButtons.Left);
			// A press on Альфа moved away, up-left or down-right, starts its drag (the map had dragging off on this tab).
			FieldInfo detected = typeof(MapView).GetField("_dragDropDetected", Any);
			object handler = detected.GetValue(Map);
			MapViewItem dragged = null;
			detected.SetValue(Map, new EventHandler<MapViewDragDropDetectedEventArgs>((s, e) => dragged = e.Item));
			Point a = ItemPoint(Client(1));
			foreach (int d in new[] { -20, 20 })
			{
				dragged = null;
				foreach (string m in new[] { "Down", "Move", "Up" })
					Mouse(m, MouseButtons.Left, m == "Down" ? a : new Point(a.X + d, a.Y + d));
				Assert.That(dragged, Is.SameAs(Client(1)), "moved by " + d);
			}
			detected.SetValue(Map, handler);
			// Альфа (Monday) dropped on Бета (Wednesday) gets Wednesday, the one day it lacks, without asking.
			Drop(1, ItemPoint(Client(2)));
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа, Среда: Альфа Бета"));
			// Dropped on empty map: Альфа loses the chosen day, Бета its only day (and its job).
			ChooseDays("Выберете какой день убрать из посещения:", "понедельник среда", "понедельник");
			Drop(1, new Point(5, 5));
			Drop(2, new Point(5, 5));
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа"));
			Assert.That(DbDays(1) + "|" + DbDays(2), Is.EqualTo("Пн|"));
		}

		[Test]
		public void DeleteAVisitOfOneDay()
		{
			Open("tabPageAgentsScheduleOfVisits", AlfaAlsoWednesday);
			Choose("Удалить посещение");
			ClickDay(DayRow("Альфа"), 1, MouseButtons.Right);
			Assert.That(app.Messages, Is.EqualTo(new[] { "Удалить посещение 'Альфа' из 'Понедельник'?" }));
			Assert.That(Schedule(), Is.EqualTo("Среда: Альфа Бета"));
			Assert.That(DbDays(1), Is.EqualTo("Ср"));
		}

		[Test]
		public void DeleteAllVisitsOfAWeekday()
		{
			Open("tabPageAgentsScheduleOfVisits", AlfaAlsoWednesday);
			// A right click below the rows shows nothing.
			Invoke(typeof(C1FlexGrid), Days, "OnMouseClick", new MouseEventArgs(MouseButtons.Right, 1, 30, Days.ClientSize.Height - 3, 0));
			// Escape, which under Mono closes the question with Cancel, deletes nothing.
			app.Reply = DialogResult.Cancel;
			Choose("Удалить все посещения");
			ClickDay(DayRow("Среда"), 0, MouseButtons.Right);
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа, Среда: Альфа Бета"));
			app.Messages.Clear();
			app.Reply = DialogResult.Yes;
			Choose("Удалить все посещения");
			ClickDay(DayRow("Среда"), 0, MouseButtons.Right);
			Assert.That(app.Messages, Is.EqualTo(new[] { "Удалить все посещения из 'Среда'?" }));
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа"));
			Assert.That(DbDays(1) + "|" + DbDays(2), Is.EqualTo("Пн|"));
		}

		[Test]
		public void SetTheVisitOrderOfAWeekday()
		{
			Open("tabPageAgentsClientsBase", AlfaAlsoWednesday);
			Assert.IsTrue(app.Select("tabPageAgentsScheduleOfVisits"));
			Choose("Задать очередность посещений");
			ClickDay(DayRow("Среда"), 0, MouseButtons.Right);
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2 }));
			Mouse("Click", MouseButtons.Left, ItemPoint(Client(2)));
			Mouse("Click", MouseButtons.Left, ItemPoint(Client(1)));
			((Button)Field<Form>("sequenceModeForm").Controls.Find("endButton", true)[0]).PerformClick();
			AppFixture.Pump();
			// Бета first at the start of the work day, Альфа one step (work minutes / 20, whole tens) later.
			var work = MapMarketSettings.Instance.AgentWorkTime;
			DateTime start = AppFixture.Today + work.First.ToTimeSpan();
			Assert.That(Schedule(), Is.EqualTo("Понедельник: Альфа, Среда: Бета Альфа"));
			Assert.That(Days[DayRow("Бета"), "Время"], Is.EqualTo(start));
			Assert.That(Days[DayRow("Среда") + 2, "Время"], Is.EqualTo(start.AddMinutes((int)(work.Duration.TotalMinutes / 20) * 10)));
		}

		[Test]
		public void EditAVisitTime()
		{
			// Бета's Wednesday visit has a time of today (Альфа's has none, on 01.01.1900).
			Open("tabPageAgentsScheduleOfVisits", "UPDATE CRM_Расписания SET Ср_Время = '" + AppFixture.Today.AddHours(12).ToString("yyyy-MM-dd HH:mm:ss") + "' WHERE [Код расписания] = 2;");
			var editor = Field<VisitTimeEditor>("visitTimeEditor");
			ClickDay(DayRow("Альфа"), Days.Cols["Время"].Index, MouseButtons.Left, 2);
			Assert.That(editor.Visible && editor.MinDate == editor.Value.Date + MapMarketSettings.Instance.AgentWorkTime.First.ToTimeSpan());
			// Up raises the hours at once (under Mono the editor had no field chosen, so keys changed nothing);
			// Down before the working day keeps the time (Mono's picker threw).
			DateTime opened = editor.Value;
			typeof(VisitTimeEditor).GetMethod("WndProc", Any).Invoke(editor, new object[] { Message.Create(editor.Handle, 0x100 /* WM_KEYDOWN */, (IntPtr)Keys.Down, IntPtr.Zero) });
			Assert.That(editor.Value, Is.EqualTo(opened));
			Invoke(typeof(VisitTimeEditor), editor, "OnKeyDown", new KeyEventArgs(Keys.Up));
			Assert.That(editor.Value, Is.EqualTo(opened.AddHours(1)));
			editor.Value = editor.Value.Date.AddHours(10.25);
			Invoke(typeof(VisitTimeEditor), editor, "OnKeyDown", new KeyEventArgs(Keys.Return));
			AppFixture.Pump();
			Assert.That(((DateTime)Days[DayRow("Альфа"), "Время"]).TimeOfDay, Is.EqualTo(TimeSpan.FromHours(10.25)));
			// Another date's visit: Esc leaves the time as it was.
			ClickDay(DayRow("Бета"), Days.Cols["Время"].Index, MouseButtons.Left, 2);
			Assert.That(editor.Value, Is.EqualTo(AppFixture.Today.AddHours(12)));
			editor.Value = editor.Value.Date.AddHours(13);
			Invoke(typeof(VisitTimeEditor), editor, "OnKeyDown", new KeyEventArgs(Keys.Escape));
			Assert.That(Convert.ToDateTime(Scalar("SELECT Ср_Время FROM CRM_Расписания WHERE [Код расписания] = 2")), Is.EqualTo(AppFixture.Today.AddHours(12)));
		}

		[Test]
		public void ChooseAWeekdayColour()
		{
			Open("tabPageAgentsScheduleOfVisits");
			PickColor(Color.Navy);
			ClickDay(DayRow("Понедельник"), 0, MouseButtons.Left, 2);
			Assert.That(GaldaTix.MapMarket.Properties.Settings.Default.ЦветПонедельник.ToArgb(), Is.EqualTo(Color.Navy.ToArgb()));
			Assert.That(WeekDay.GetWeekDayColor("Понедельник").ToArgb(), Is.EqualTo(Color.Navy.ToArgb()));
		}

		[Test]
		public void LocateAClientOfTheSchedule()
		{
			Open("tabPageAgentsScheduleOfVisits");
			ClickDay(DayRow("Альфа"), 1, MouseButtons.Left);
			Assert.That(MonitorTabTests.Tip(app), Is.EqualTo("Альфа|Торговый агент: Иванов И.И.|Понедельник"));
			var clients = app.Get<C1FlexGrid>("grdScheduleAgentClients");
			Rectangle r = clients.GetCellRect(2, clients.Cols["Наименование партнера"].Index);
			Call("grdScheduleAgentClients_MouseClick", clients, new MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0));
			Assert.That(MonitorTabTests.Tip(app), Is.EqualTo("Бета|Торговый агент: Иванов И.И.|Среда"));
		}
	}
}
