// The main window behind the licence check (AppFixture): it opens on the last, bound map and each
// tab shows the rows of the common data set (AppFixture.Data) in its grids and on the map.
using System;
using System.Runtime.InteropServices;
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

		[DllImport("libX11.so.6")] static extern IntPtr XOpenDisplay(IntPtr name);
		[DllImport("libX11.so.6")] static extern int XCloseDisplay(IntPtr display);
		[DllImport("libXtst.so.6")] static extern int XTestFakeButtonEvent(IntPtr display, uint button, bool press, ulong delay);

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

			// The warehouse receiving today's documents.
			Assert.That(app.Select("tabPageWork"));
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

			// A turn of the mouse wheel over the map zooms it in, the grid holding the focus.
			Assert.That(app.Select("tabPageClients"));
			app.Get<C1FlexGrid>("grdClients").Focus();
			Action<Control, uint> turn = (over, button) =>
			{
				Cursor.Position = over.PointToScreen(new System.Drawing.Point(100, 100));
				IntPtr display = XOpenDisplay(IntPtr.Zero);
				XTestFakeButtonEvent(display, button, true, 0);
				XTestFakeButtonEvent(display, button, false, 0);
				XCloseDisplay(display);
				for (int i = 0; i < 20 && !over.Focused; i++)
				{
					System.Threading.Thread.Sleep(20);
					AppFixture.Pump();
				}
			};
			turn(app.MapView, 4);
			Assert.That(app.MapView.ZoomFactor.Ratio, Is.GreaterThan(1));
			// Turned over the grid, the map holding the focus, the wheel goes to the grid, not to the map (under
			// Mono the message holds the point in the grid's client area, which was taken for the screen's).
			double zoom = app.MapView.ZoomFactor.Ratio;
			turn(app.Get<C1FlexGrid>("grdClients"), 5);
			Assert.That(app.Get<C1FlexGrid>("grdClients").Focused && app.MapView.ZoomFactor.Ratio == zoom);

			// Closed and started again, the window comes back as it was left, the work-list restriction too.
			app.Get<CheckBox>("cbxWorkListRange").Checked = true;
			app.Form.Size = new System.Drawing.Size(900, 700);
			var old = app.Form;
			bool closed = false;
			old.FormClosed += delegate { closed = true; };
			app.Reopen();
			Assert.That(closed && old.IsDisposed, "the old window closed");
			Assert.That(app.Get<C1.Win.C1Command.C1DockingTab>("dockingTab").SelectedTab.Name, Is.EqualTo("tabPageClients"));
			Assert.That(((MapFile)app.MapView.Map).FileName == app.MapPath && app.Form.Size == new System.Drawing.Size(900, 700));
			Assert.That(app.Get<CheckBox>("cbxWorkListRange").Checked, "Ограничить рабочим списком");
		}
	}
}
