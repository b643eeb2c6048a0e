// The main window behind the licence check (AppFixture): it opens on the last, bound map and each
// tab shows the rows of the common data set (AppFixture.Data) in its grids and on the map.
using System.Linq;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture]
	public class AppTests
	{
		AppFixture app;

		[OneTimeSetUp]
		public void Open() { app = AppFixture.Open(); }

		[OneTimeTearDown]
		public void Close() { if (app != null) app.Dispose(); }

		[TearDown]
		public void NoMessages() { Assert.That(app.Messages, Is.Empty); }

		[Test]
		public void MainWindowOpensOnTheMap_PartnersWarehousesWorkAndSettingsShowTheData()
		{
			Assert.That(app.Form.Visible && app.MapView.Map.CanTransform && ((MapFile)app.MapView.Map).FileName == app.MapPath);

			Assert.That(app.Select("tabPageClients"));
			Assert.That(app.Column("grdClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Бета", "Гамма", "Дельта" }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3, 4 }));

			Assert.That(app.Select("tabPageWarehouse"));
			Assert.That(app.Column("grdWarehouses", "Наименование склада"), Is.EqualTo(new[] { "Склад Северный", "Склад Южный" }));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 1, 2 }));

			// Today's documents off route sheets (by district, then partner; the total first), the
			// available vehicle with its sheet and document, and its free weight; the receiving warehouse.
			Assert.That(app.Select("tabPageWork"));
			Assert.That(app.Column("grdWorkDocuments", "№ док"), Is.EqualTo(new[] { "", "М-4", "Р-1", "П-2", "В-3" }));
			Assert.That(app.Column("grdWorkDocuments", "Вес")[0], Is.EqualTo("650"));
			var work = app.Get<C1FlexGrid>("grdWorkTransport");
			Assert.That(Enumerable.Range(2, work.Rows.Count - 2).Select(r => work[r, 1]), Is.EqualTo(new[] { "А123ВС", "МЛ-5", "Р-6" }));
			Assert.That(work[1, 3], Is.EqualTo(1380));
			Assert.That(app.VisibleItems(3), Is.EqualTo(new[] { 2 }));

			Assert.That(app.Select("tabPageSettingsApplication"));
			Assert.That(app.Get<PropertyGrid>("propertyGridSettings").SelectedObject, Is.SameAs(MapMarketSettings.Instance));
			Assert.That(app.Select("tabPageSettingsTransport"));
			Assert.That(app.Column("grdTransport", "Номер транспорта"), Is.EqualTo(new[] { "А123ВС", "В456ЕК" }));
			Assert.That(app.Column("grdTransport", "AT"), Is.EqualTo(new[] { "True", "False" }));
			Assert.That(app.Select("tabPageSettingsAgents"));
			Assert.That(app.Column("gridAgents", "ФИО агента"), Is.EqualTo(new[] { "Иванов И.И.", "Петров П.П." }));
			Assert.That(app.Select("tabPageSettingsMap"));
			Assert.That(app.Column("grdMaps", "Имя файла карты"), Is.EqualTo(new[] { "test.map" }));
			Assert.That(app.Get<C1FlexGrid>("grdControlPoints")[1, 2], Is.EqualTo(590));
		}

		[Test]
		public void AgentTabs_ShowOrdersVisitScheduleAndGpsTracks()
		{
			// Agents with their colours; their clients by order on the map, the orders committed at
			// agent 1's GPS position.
			Assert.That(app.Select("tabPageAgentsClientsBase"));
			Assert.That(app.Column("gridAgentsOrders", "ФИО агента"), Is.EqualTo(new[] { "Иванов И.И.", "Петров П.П." }));
			Assert.That(app.VisibleItems(0), Is.EqualTo(new[] { 1, 2, 3 }));
			Assert.That(app.MapView.Items.OfType<MapViewCommitedOrderItem>().Select(i => i.LongLat), Is.EqualTo(new[] { AppFixture.Geo(200, 150), AppFixture.Geo(200, 150) }));

			// The test user's agent: visits on Monday and Wednesday, the agent's contract clients.
			Assert.That(app.Select("tabPageAgentsScheduleOfVisits"));
			Assert.That(app.Get<ComboBox>("cbxScheduleAgents").Text, Is.EqualTo("Иванов И.И."));
			var days = app.Get<C1FlexGrid>("grdScheduleWeekdays");
			Assert.That(Enumerable.Range(1, days.Rows.Count - 1).Select(r => days[r, 0] + "" + days[r, 1]),
				Is.EqualTo(new[] { "Понедельник", "Альфа", "Вторник", "Среда", "Бета", "Четверг", "Пятница", "Суббота", "Воскресенье" }));
			Assert.That(app.Column("grdScheduleAgentClients", "Наименование партнера"), Is.EqualTo(new[] { "Альфа", "Бета" }));

			// Today's track of the agent: 1.5 km (the points' offsets) in an hour.
			Assert.That(app.Select("tabPageGpsObserve"));
			Assert.That(app.Column("gridGpsDataSources", "Источник"), Is.EqualTo(new[] { "Иванов И.И." }));
			Assert.That(app.Column("gridGpsDataSources", "Длина трека"), Is.EqualTo(new[] { string.Format("{0:0.00} км", 1.5) }));
			Assert.That(app.Column("gridGpsDataSources", "Средняя скорость"), Is.EqualTo(new[] { string.Format("{0:0.00}", 1.5) }));
		}
	}
}
