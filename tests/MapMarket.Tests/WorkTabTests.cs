// Jobs of the «Транспорт» tab and the main-menu selection items, run through MainForm's own
// handlers against the server stand-in: documents grid, route-sheet tree, drags, pop-ups, sequence mode.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture, Timeout(30000)]
	public class WorkTabTests
	{
		const BindingFlags Any = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		AppFixture app;

		[TearDown]
		public void Close() { if (app != null) app.Dispose(); app = null; }

		/// <summary>Opens the program on the «Транспорт» tab; extraSql runs after the common data.</summary>
		C1FlexGrid Open(params string[] extraSql)
		{
			app = AppFixture.Open(extraSql);
			Assert.IsTrue(app.Select("tabPageWork"));
			return Tree;
		}

		C1FlexGrid Tree { get { return app.Get<C1FlexGrid>("grdWorkTransport"); } }
		C1FlexGrid Docs { get { return app.Get<C1FlexGrid>("grdWorkDocuments"); } }

		/// <summary>Expands every vehicle and sheet of the tree, as numpad + on each would.</summary>
		void ExpandAll()
		{
			var g = Tree;
			for (int r = g.Rows.Fixed; r < g.Rows.Count; r++)
				if (g.Rows[r].Node.Level < 2)
					g.Rows[r].Node.Expanded = true;
		}

		object Call(string method, params object[] args)
		{
			try { return typeof(MainForm).GetMethod(method, Any).Invoke(app.Form, args); }
			catch (TargetInvocationException e) { throw e.InnerException; }
		}

		object Scalar(string sql)
		{
			using (var cmd = app.Db.CreateSqlCommand(sql))
				return cmd.ExecuteScalar();
		}

		/// <summary>Tree rows as "level:text" (column 1), from the first data row.</summary>
		string TreeText()
		{
			var g = Tree;
			return string.Join(" ", Enumerable.Range(g.Rows.Fixed, g.Rows.Count - g.Rows.Fixed).Select(r => g.Rows[r].Node.Level + ":" + g[r, 1]));
		}

		string DocNumbers()
		{
			var g = Docs;
			return string.Join(" ", Enumerable.Range(2, Math.Max(0, g.Rows.Count - 2)).Select(r => g[r, "№ док"]));
		}

		int TreeRow(string text) { var g = Tree; return Enumerable.Range(g.Rows.Fixed, g.Rows.Count - g.Rows.Fixed).First(r => Convert.ToString(g[r, 1]) == text); }
		int DocRow(string number) { var g = Docs; return Enumerable.Range(2, g.Rows.Count - 2).First(r => Convert.ToString(g[r, "№ док"]) == number); }

		/// <summary>Drops rows of a grid (source) on a cell of the target grid through the target's DragDrop handler.</summary>
		void Drop(C1FlexGrid source, int firstRow, int count, C1FlexGrid target, int targetRow)
		{
			Type info = typeof(MainForm).GetNestedType("DragDropInfo", BindingFlags.NonPublic);
			Drop(Activator.CreateInstance(info, source, new DragDropRows(firstRow, count)), target, targetRow);
		}

		/// <summary>Drops the data of a drag on a cell of the target grid through the target's DragDrop handler.</summary>
		void Drop(object ddi, C1FlexGrid target, int targetRow)
		{
			Rectangle cell = target.GetCellRect(targetRow, 1);
			Point screen = target.PointToScreen(new Point(cell.X + cell.Width / 2, cell.Y + cell.Height / 2));
			var e = new DragEventArgs(new DataObject(ddi), 0, screen.X, screen.Y, DragDropEffects.Move, DragDropEffects.Move);
			Call(target.Name + "_DragDrop", target, e);
			AppFixture.Pump();
			ExpandAll();
		}

		/// <summary>
		/// Presses the left button on a row of the documents grid, which starts Mono's drag at once;
		/// returns the drag's data, ending the drag from another thread as a release would.
		/// </summary>
		object Press(int row)
		{
			object data = null;
			IntPtr handle = Docs.Handle;
			var release = new System.Threading.Thread(() =>
			{
				Type x11 = Type.GetType("System.Windows.Forms.XplatUIX11, System.Windows.Forms");
				object dnd = x11.GetField("Dnd", Any).GetValue(x11.GetField("Instance", Any).GetValue(null));
				FieldInfo tracking = dnd.GetType().GetField("tracking", Any);
				for (int i = 0; i < 400 && !(bool)tracking.GetValue(dnd); i++)
					System.Threading.Thread.Sleep(50);
				object drag = dnd.GetType().GetField("drag_data", Any).GetValue(dnd);
				data = drag.GetType().GetField("Data", Any).GetValue(drag);
				tracking.SetValue(dnd, false);
				// A message wakes the drag loop up to see that it has ended.
				Type.GetType("System.Windows.Forms.XplatUI, System.Windows.Forms").GetMethods(Any)
					.First(m => m.Name == "PostMessage" && m.GetParameters().Length == 4 && m.GetParameters()[0].ParameterType == typeof(IntPtr))
					.Invoke(null, new object[] { handle, Enum.ToObject(Type.GetType("System.Windows.Forms.Msg, System.Windows.Forms"), 0), IntPtr.Zero, IntPtr.Zero });
			});
			release.Start();
			Rectangle cell = Docs.GetCellRect(row, 2);
			Call("grdWorkDocuments_BeforeMouseDown", Docs, new BeforeMouseDownEventArgs(MouseButtons.Left, 1, cell.X + 3, cell.Y + 3, 0));
			release.Join();
			return data;
		}

		[DllImport("libX11.so.6")] static extern IntPtr XOpenDisplay(IntPtr name);
		[DllImport("libX11.so.6")] static extern int XCloseDisplay(IntPtr display);
		[DllImport("libXtst.so.6")] static extern int XTestFakeMotionEvent(IntPtr display, int screen, int x, int y, ulong delay);
		[DllImport("libXtst.so.6")] static extern int XTestFakeButtonEvent(IntPtr display, uint button, bool press, ulong delay);

		/// <summary>A real click of a mouse button (1 left, 3 right) at a point of the screen.</summary>
		static void XClick(Point screen, uint button)
		{
			IntPtr display = XOpenDisplay(IntPtr.Zero);
			XTestFakeMotionEvent(display, -1, screen.X, screen.Y, 0);
			XTestFakeButtonEvent(display, button, true, 0);
			XTestFakeButtonEvent(display, button, false, 0);
			XCloseDisplay(display);
		}

		/// <summary>Clicks the item with this text in the next pop-up menu shown (and closes it), or with the real mouse.</summary>
		static void Choose(string text, bool realMouse = false)
		{
			var t = new Timer { Interval = 50 };
			t.Tick += delegate
			{
				var list = (List<WeakReference>)typeof(ToolStripManager).GetField("toolstrips", Any).GetValue(null);
				foreach (var cms in list.ToArray().Select(w => w.Target).OfType<ContextMenuStrip>().Where(m => m.Visible))
				{
					t.Dispose();
					ToolStripItem item = cms.Items.Cast<ToolStripItem>().FirstOrDefault(i => i.Text == text);
					Assert.IsNotNull(item, "pop-up item " + text);
					if (realMouse)
					{
						XClick(cms.PointToScreen(new Point(item.Bounds.X + item.Bounds.Width / 2, item.Bounds.Y + item.Bounds.Height / 2)), 1);
						return;
					}
					item.PerformClick();
					cms.Close();
					return;
				}
			};
			t.Start();
		}

		void Key(Keys key)
		{
			Call("grdWorkTransport_KeyDown", Tree, new KeyEventArgs(key));
			AppFixture.Pump();
		}

		const string Vehicle2 = "UPDATE Транспорт SET AT = 1 WHERE [Код транспорта] = 2";
		/// <summary>A free document Р-7 of Дельта, whose Р-6 is on МЛ-5.</summary>
		static readonly string FreeDelta = "INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Код типа операции], [Код партнера], [Главный склад], Вес, Объем) " +
			"VALUES (7, N'Р-7', '" + AppFixture.Today.ToString("yyyy-MM-dd") + "', 1, 4, 1, 80, 0.5)";

		MapView Map { get { return app.Get<MapView>("mapView"); } }

		Point ItemPoint(MapViewItem item) { return Map.MapToClient(Map.Map.GeoPointToPoint(item.LongLat)); }

		MapViewWorkItem Item(string text) { return Map.Items.Cast<MapViewItem>().OfType<MapViewWorkItem>().First(i => i.Text == text); }

		void Mouse(string what, MouseButtons button, Point p)
		{
			typeof(MapView).GetMethod("OnMouse" + what, Any).Invoke(Map, new object[] { new MouseEventArgs(button, 1, p.X, p.Y, 0) });
			AppFixture.Pump();
		}

		/// <summary>Saves the next file dialog shown under its proposed file name in this folder.</summary>
		static void SaveIn(string folder)
		{
			var t = new Timer { Interval = 100 };
			t.Tick += delegate
			{
				Form f = Application.OpenForms.Cast<Form>().FirstOrDefault(d => d.Visible && d.GetType().Name == "DialogForm");
				if (f == null)
					return;
				t.Dispose();
				var dlg = (FileDialog)f.GetType().GetField("owner", Any).GetValue(f);
				typeof(FileDialog).GetMethod("SetFileAndDirectory", Any).Invoke(dlg, new object[] { Path.Combine(folder, dlg.FileName) });
				f.Controls.OfType<Button>().First(b => b.Text == "Save").PerformClick();
			};
			t.Start();
		}

		void RightClick(int row)
		{
			Rectangle cell = Tree.GetCellRect(row, 1);
			Call("grdWorkTransport_MouseClick", Tree, new MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0));
			AppFixture.Pump();
		}

		TransportInfoForm Info { get { return (TransportInfoForm)typeof(MainForm).GetProperty("TransportInfo", Any).GetValue(app.Form); } }

		[Test]
		public void OpenShowsDocumentsTreeAndColouredMap()
		{
			Open();
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6", TreeText());
			Assert.AreEqual("Свободно", Tree[1, 0]);
			Assert.AreEqual(1500f - 120f, Convert.ToSingle(Tree[1, 3]));
			Assert.AreEqual("Всего", Docs[1, 1]);
			// The designed columns: the number first (it shows «Всего»), 60 wide, the codes hidden.
			Assert.AreEqual("№ док", Docs.Cols[1].Name);
			Assert.AreEqual(60, Docs.Cols[1].Width);
			Assert.IsFalse(Docs.Cols["Код документа"].Visible || Docs.Cols["Код партнера"].Visible);
			Assert.AreEqual("М-4 Р-1 П-2 В-3", DocNumbers());
			Assert.AreEqual(650.0, Convert.ToDouble(Docs[1, "Вес"]));
			Assert.AreEqual(1, Item("Дельта").TransportData.TransportCount, "the sheet's client is coloured by its vehicle");
			Assert.AreEqual(1, Item("Альфа").TransportData.NaklCount);
			Assert.IsFalse(Item("Склад Северный").Visible, "a warehouse without documents is hidden");
			// Opened again, the tab counts each document once.
			Assert.IsTrue(app.Select("tabPageClients"));
			Assert.IsTrue(app.Select("tabPageWork"));
			Assert.AreEqual(1, Item("Альфа").TransportData.NaklCount);
			Assert.AreEqual(120f, Item("Дельта").TransportData.AllocatedWeight);
			// Free documents show in «Цвет не распределенной накладной» (they were left unfilled): all of Альфа's
			// circle, the top half of Дельта's with a free Р-7 too (the bottom half its vehicle's); a changed setting changes it.
			Scalar(FreeDelta);
			Call("btnWorkDocRefresh_Click", null, EventArgs.Empty);
			Func<string, int, int> pixel = (text, dy) =>
			{
				Map.Refresh();
				using (var shot = new Bitmap(1, 1))
				{
					using (var g = Graphics.FromImage(shot))
						g.CopyFromScreen(Map.PointToScreen(ItemPoint(Item(text)) + new Size(0, dy)), Point.Empty, shot.Size);
					return shot.GetPixel(0, 0).ToArgb();
				}
			};
			Assert.AreEqual(Color.Gray.ToArgb(), pixel("Альфа", -5));
			Assert.AreEqual(Color.Gray.ToArgb(), pixel("Альфа", 5));
			Assert.AreEqual(Color.Gray.ToArgb(), pixel("Дельта", -5));
			Assert.AreEqual(-16744448, pixel("Дельта", 5));
			MapMarketSettings.Instance.ClientItemWithoutTransportColor = Color.Blue;
			Assert.AreEqual(Color.Blue.ToArgb(), pixel("Альфа", 5));
			Assert.AreEqual(Color.Blue.ToArgb(), pixel("Дельта", -5));
		}

		[Test]
		public void RefreshReadsTheDateRange()
		{
			Open();
			// A partner and a warehouse entered after the map was loaded have no map item yet: their documents are listed.
			string day = "'" + AppFixture.Today.ToString("yyyy-MM-dd") + "'";
			Scalar("INSERT INTO Партнеры ([Код партнера], [Наименование партнера]) VALUES (5, N'Эпсилон'); INSERT INTO Склады ([Код склада], [Наименование склада]) VALUES (3, N'Склад Западный'); " +
				"INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Код типа операции], [Код партнера], [Код склада получателя], [Главный склад]) VALUES " +
				"(11, N'Р-11', " + day + ", 1, 5, NULL, 1), (12, N'М-12', " + day + ", 4, NULL, 3, 1)");
			Call("btnWorkDocRefresh_Click", null, EventArgs.Empty);
			Assert.That(DocNumbers().Split(' '), Has.Member("Р-11").And.Member("М-12"));
			Rectangle cell = Docs.GetCellRect(DocRow("Р-11"), Docs.Cols.IndexOf("Пункт разгрузки"));
			Call("grdWorkDocuments_MouseMove", Docs, new MouseEventArgs(MouseButtons.None, 0, cell.X + 3, cell.Y + 3, 0));
			var range = app.Get<GaldaTix.Controls.RangeDatesInput>("rangeDatesDocuments");
			range.StartDate = range.EndDate = AppFixture.Today.AddDays(-1);
			Call("btnWorkDocRefresh_Click", null, EventArgs.Empty);
			Assert.AreEqual("0:А123ВС", TreeText());
			Assert.AreEqual(1, Docs.Rows.Count);
		}

		[Test]
		public void FilterDialogRestrictsTheDocuments()
		{
			// Бета's postponed Р-8, deleted Р-9 and draft Р-10: the dialog shows «Нет» for these flags while none is stored.
			string day = "'" + AppFixture.Today.ToString("yyyy-MM-dd HH:mm:ss") + "', 1, 2, ";
			Open(FreeDelta, "INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Код типа операции], [Код партнера], Отложен, Удален, Проект) VALUES " +
				"(8, N'Р-8', " + day + "1, 0, 0), (9, N'Р-9', " + day + "0, 1, 0), (10, N'Р-10', " + day + "0, 0, 1)");
			Assert.AreEqual("М-4 Р-1 П-2 В-3 Р-7", DocNumbers());
			// The user picks the partner analytic, marks Бета, sets «Отложен» to «Не важно» and closes the dialog.
			var t = new Timer { Interval = 100 };
			t.Tick += delegate
			{
				var dlg = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "Работа_с_фильтром");
				if (dlg == null)
					return;
				if (dlg.Tag == null)
				{
					dlg.Tag = 1;
					var analytics = (C1FlexGrid)dlg.Controls.Find("Дерево", true)[0];
					analytics.Row = analytics.FindRow("По партнерам", 0, 0, false, true, false);
					var list = (C1FlexGrid)dlg.Controls.Find("Список", true)[0];
					list.Rows[list.FindRow("Бета", 1, 1, false, true, false)].Selected = true;
					analytics.Row = analytics.FindRow("Отложен", 0, 0, false, true, false);
					((RadioButton)dlg.Controls.Find("Не_важно", true)[0]).Checked = true;
				}
				((Button)dlg.Controls.Find("Выход", true)[0]).PerformClick();
			};
			t.Start();
			Call("btnWorkDocumentFilter_Click", null, EventArgs.Empty);
			t.Dispose();
			Assert.AreEqual("П-2 Р-8", DocNumbers());
			Assert.AreEqual(1, Item("Дельта").TransportData.TransportCount, "the sheet's client keeps its vehicle");
		}

		[Test]
		public void InvoicesDroppedOnVehicleGoToTheChosenSheet()
		{
			var tree = Open();
			ExpandAll();
			Choose("МЛ-5");
			// Added documents take the stops after the sheet's own (Р-6 is its first).
			Drop(Docs, DocRow("Р-1"), 2, tree, TreeRow("А123ВС"));
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1 2:П-2", TreeText());
			Assert.AreEqual("М-4 В-3", DocNumbers());
			Assert.AreEqual(1, Scalar("SELECT [Код транспорта] FROM Документы WHERE [Код документа] = 2"));
			Assert.AreEqual(420.0, Convert.ToDouble(Scalar("SELECT Вес FROM Документы WHERE [Код документа] = 5")));
			// Shift+click on «Всего» extends the selection up to it; a press on М-4 drags М-4 alone.
			Docs.Select(1, 1, DocRow("М-4"), Docs.Cols.Count - 1, false);
			Drop(Press(DocRow("М-4")), tree, TreeRow("МЛ-5"));
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1 2:П-2 2:М-4", TreeText());
			Assert.AreEqual("В-3", DocNumbers());
		}

		[Test]
		public void NewSheetOnEmptyVehicle_InsertBeforeDocument_EmptySheet_Cancel()
		{
			// Sheet 7 (number 2) of vehicle 2 has no linked documents at all (MAX(Очередность) is NULL).
			var tree = Open(Vehicle2, "INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Код типа операции], [Главный склад], [Код транспорта]) " +
				"VALUES (7, N'2', '" + AppFixture.Today.ToString("yyyy-MM-dd") + "', 5, 1, 2)");
			ExpandAll();
			Drop(Docs, DocRow("В-3"), 1, tree, TreeRow("2"));
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 0:В456ЕК 1:2 2:В-3", TreeText());
			// Dropped on document Р-6 (sequence 1), Р-1 takes its place before it.
			Drop(Docs, DocRow("Р-1"), 1, tree, TreeRow("Р-6"));
			Assert.AreEqual(1, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 1"));
			Assert.AreEqual(2, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 6"));
			// A vehicle with sheets asks; cancelling the pop-up leaves everything as it was.
			Choose("Отмена");
			Drop(Docs, DocRow("П-2"), 1, tree, TreeRow("В456ЕК"));
			Assert.AreEqual("М-4 П-2", DocNumbers());
			Scalar("DELETE FROM Документы WHERE [Код документа] = 5");
			Call("btnWorkDocRefresh_Click", null, EventArgs.Empty);
			// Vehicle 1 has no sheet now: the drop makes a new one without asking, numbered after
			// the highest sheet number (not after the count, which the deleted sheet lowered).
			Drop(Docs, DocRow("П-2"), 1, tree, TreeRow("А123ВС"));
			StringAssert.StartsWith("0:А123ВС 1:3 ", TreeText());
			StringAssert.Contains("2:П-2", TreeText());
			CollectionAssert.IsEmpty(app.Messages);
		}

		[Test]
		public void MapSelectionFillsTheCurrentSheetWithPreview()
		{
			var tree = Open();
			ExpandAll();
			GaldaTix.MapMarket.Properties.Settings.Default.SelectAllocated = false;
			app.Get<ToolStripMenuItem>("mniSelectionModeRectangle").PerformClick();
			Assert.AreEqual(MapViewSelectionMode.Rectangle, Map.SelectionMode);
			tree.Select(TreeRow("МЛ-5"), 1);
			Point a = ItemPoint(Item("Альфа")), b = ItemPoint(Item("Бета"));
			Mouse("Down", MouseButtons.Left, a - new Size(20, 20));
			Mouse("Move", MouseButtons.Left, b + new Size(20, 20));
			var wcv = Info.weightCapacityViewer;
			Assert.IsTrue(wcv.Active);
			Assert.AreEqual("Выделено: 2 ", wcv.BeforeText);
			Assert.AreEqual(420f, wcv.Weight, "the sheet's 120, Альфа's 100 and Бета's 200");
			Assert.IsFalse(wcv.OverloadWeight);
			Mouse("Up", MouseButtons.Left, b + new Size(20, 20));
			ExpandAll();
			// Бета is partner 2; М-4 goes to warehouse 2 and stays.
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1 2:П-2", TreeText());
			Assert.AreEqual("М-4 В-3", DocNumbers());
			Assert.AreEqual(0, Map.SelectedItems.Count);
			// Allocated items are not selectable now; freed again, Альфа is.
			Drop(tree, TreeRow("Р-1"), 1, Docs, 2);
			Assert.IsTrue(Item("Альфа").CanSelect);
			// Ctrl+click after working in the tree: the click on the map takes the keys from the tree.
			tree.Select(TreeRow("МЛ-5"), 1);
			tree.Focus();
			Mouse("Down", MouseButtons.Left, new Point(5, 5));
			Mouse("Up", MouseButtons.Left, new Point(5, 5));
			Control focused = Map.Focused ? (Control)Map : tree;
			typeof(Control).GetMethod("OnKeyDown", Any).Invoke(focused, new object[] { new KeyEventArgs(Keys.ControlKey | Keys.Control) });
			Mouse("Down", MouseButtons.Left, a);
			Mouse("Up", MouseButtons.Left, a);
			typeof(Control).GetMethod("OnKeyUp", Any).Invoke(focused, new object[] { new KeyEventArgs(Keys.ControlKey) });
			ExpandAll();
			StringAssert.Contains("2:Р-1", TreeText());
		}

		[Test]
		public void AllocatedClientTakenFromASheetLeavesItReSummed()
		{
			var tree = Open(Vehicle2, FreeDelta);
			ExpandAll();
			Choose("МЛ-5");
			Drop(Docs, DocRow("Р-1"), 1, tree, TreeRow("А123ВС"));
			var menu = app.Get<ToolStripMenuItem>("mniSelectAllocated");
			bool was = menu.Checked;
			if (!was) menu.PerformClick();
			app.Get<ToolStripMenuItem>("mniSelectionModeRectangle").PerformClick();
			tree.Select(TreeRow("В456ЕК"), 1);
			Point a = ItemPoint(Item("Альфа"));
			Mouse("Down", MouseButtons.Left, a - new Size(20, 20));
			Mouse("Move", MouseButtons.Left, a + new Size(20, 20));
			Mouse("Up", MouseButtons.Left, a + new Size(20, 20));
			if (!was) menu.PerformClick();
			ExpandAll();
			StringAssert.StartsWith("0:А123ВС 1:МЛ-5 2:Р-6 0:В456ЕК 1:", TreeText());
			Assert.AreEqual(120.0, Convert.ToDouble(Scalar("SELECT Вес FROM Документы WHERE [Код документа] = 5")));
			// Дельта has a free document and МЛ-5's last one: both go, and the emptied МЛ-5 is deleted.
			Point d = ItemPoint(Item("Дельта"));
			Mouse("Down", MouseButtons.Left, d - new Size(20, 20));
			Mouse("Move", MouseButtons.Left, d + new Size(20, 20));
			Mouse("Up", MouseButtons.Left, d + new Size(20, 20));
			StringAssert.StartsWith("0:А123ВС 0:В456ЕК 1:", TreeText());
			Assert.IsNull(Scalar("SELECT 1 FROM Документы WHERE [Код документа] = 5"));
		}

		[Test]
		public void SheetsMoveToAnotherVehicleAndMerge()
		{
			var tree = Open(Vehicle2, FreeDelta);
			ExpandAll();
			Drop(Docs, DocRow("Р-1"), 1, tree, TreeRow("В456ЕК"));
			string sheet = Convert.ToString(tree[TreeRow("В456ЕК") + 1, 1]);
			Drop(tree, TreeRow("А123ВС"), 1, tree, TreeRow("В456ЕК"));
			Assert.AreEqual("0:А123ВС 0:В456ЕК 1:МЛ-5 2:Р-6 1:" + sheet + " 2:Р-1", TreeText());
			Assert.AreEqual(2, Scalar("SELECT [Код транспорта] FROM Документы WHERE [Код документа] = 6"));
			Assert.AreEqual(80f, Item("Дельта").TransportData.FreeWeight, "Дельта's free Р-7 still counts");
			Drop(tree, TreeRow(sheet), 1, tree, TreeRow("МЛ-5"));
			Assert.AreEqual("0:А123ВС 0:В456ЕК 1:МЛ-5 2:Р-6 2:Р-1", TreeText());
			Assert.AreEqual(2, Scalar("SELECT [Код транспорта] FROM Документы WHERE [Код документа] = 5"));
			Drop(tree, TreeRow("МЛ-5"), 1, tree, TreeRow("А123ВС"));
			Assert.AreEqual(1, Scalar("SELECT [Код транспорта] FROM Документы WHERE [Код документа] = 6"));
		}

		[Test]
		public void DocumentMovesReordersAndStaysOnItsOwnSheet()
		{
			var tree = Open(Vehicle2);
			ExpandAll();
			Choose("МЛ-5");
			Drop(Docs, DocRow("Р-1"), 1, tree, TreeRow("А123ВС"));
			Drop(tree, TreeRow("Р-6"), 1, tree, TreeRow("Р-1"));
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1 0:В456ЕК", TreeText());
			Drop(tree, TreeRow("Р-1"), 1, tree, TreeRow("В456ЕК"));
			string sheet = Convert.ToString(tree[TreeRow("В456ЕК") + 1, 1]);
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 0:В456ЕК 1:" + sheet + " 2:Р-1", TreeText());
			// The only document dropped on its own sheet row leaves the sheet as it is.
			Drop(tree, TreeRow("Р-6"), 1, tree, TreeRow("МЛ-5"));
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 0:В456ЕК 1:" + sheet + " 2:Р-1", TreeText());
		}

		[Test]
		public void DeleteKeyNumpadAndDragBack()
		{
			var tree = Open();
			ExpandAll();
			Choose("МЛ-5");
			Drop(Docs, DocRow("Р-1"), 2, tree, TreeRow("А123ВС"));
			tree.Select(TreeRow("А123ВС"), 1);
			Key(Keys.Subtract);
			Assert.IsTrue(tree.Rows[TreeRow("А123ВС")].Node.Collapsed);
			Key(Keys.Add);
			Assert.IsTrue(tree.Rows[TreeRow("А123ВС")].Node.Expanded);
			// A press on the node's button collapses it, and another expands it.
			Rectangle button = tree.GetCellRect(TreeRow("А123ВС"), 0);
			for (int i = 0; i < 2; i++)
			{
				typeof(Control).GetMethod("OnMouseDown", Any).Invoke(tree, new object[] { new MouseEventArgs(MouseButtons.Left, 1, button.X + 6, button.Y + 8, 0) });
				Assert.AreEqual(i == 0, tree.Rows[TreeRow("А123ВС")].Node.Collapsed);
			}
			tree.Select(TreeRow("П-2"), 1);
			Key(Keys.Delete);
			Assert.AreEqual("Исключить накладную из маршрутного листа", app.Messages.Last());
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1", TreeText());
			Drop(tree, TreeRow("Р-1"), 1, Docs, 2);
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6", TreeText());
			Assert.AreEqual("М-4 Р-1 П-2 В-3", DocNumbers());
			app.Reply = DialogResult.No;
			Drop(tree, TreeRow("МЛ-5"), 1, Docs, 2);
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6", TreeText());
			app.Reply = DialogResult.Yes;
			tree.Select(TreeRow("МЛ-5"), 1);
			Key(Keys.Delete);
			Assert.AreEqual("Расформировать маршрутный лист?", app.Messages.Last());
			Assert.AreEqual("0:А123ВС", TreeText());
			Assert.IsNull(Scalar("SELECT 1 FROM Документы WHERE [Код документа] = 5"));
		}

		[Test]
		public void ClientItemDraggedOntoAllocatedClientJoinsItsSheet()
		{
			Open();
			ExpandAll();
			Point to = Map.PointToScreen(ItemPoint(Item("Дельта")));
			Call("mapView_DragDrop", Map, new DragEventArgs(new DataObject(Item("Альфа")), 0, to.X, to.Y, DragDropEffects.Move, DragDropEffects.Move));
			AppFixture.Pump();
			ExpandAll();
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1", TreeText());
			Assert.AreEqual("М-4 П-2 В-3", DocNumbers());
			// Бета's П-2 follows; М-4 goes to warehouse 2, not to partner 2, and stays.
			Call("mapView_DragDrop", Map, new DragEventArgs(new DataObject(Item("Бета")), 0, to.X, to.Y, DragDropEffects.Move, DragDropEffects.Move));
			AppFixture.Pump();
			Assert.AreEqual("М-4 В-3", DocNumbers());
		}

		[Test]
		public void DeliveryOrderAndOziRoute()
		{
			var tree = Open();
			// Seen after the agents' tab, whose committed-order marks stay among the map's items.
			Assert.IsTrue(app.Select("tabPageAgentsClientsBase") && app.Select("tabPageWork"));
			ExpandAll();
			Choose("МЛ-5");
			Drop(Docs, DocRow("Р-1"), 1, tree, TreeRow("А123ВС"));
			// With the real mouse (under Mono the menu of a right-clicked row got its clicks in the tree's coordinates: «Отмена»).
			Choose("Задать очередность развоза", true);
			Rectangle sheet = Tree.GetCellRect(TreeRow("МЛ-5"), 1);
			XClick(Tree.PointToScreen(new Point(sheet.X + 5, sheet.Y + 5)), 3);
			for (DateTime until = DateTime.Now.AddSeconds(3); DateTime.Now < until && !(bool)typeof(MainForm).GetField("_sequenceMode", Any).GetValue(app.Form); )
				AppFixture.Pump();
			var form = (SequenceModeForm)typeof(MainForm).GetField("sequenceModeForm", Any).GetValue(app.Form);
			Assert.IsNotNull(form, "the order mode started");
			var end = (Button)form.Controls.Find("endButton", true)[0];
			Assert.IsTrue(form.ClientRectangle.Contains(end.Bounds), "the window shows its buttons whole");
			Assert.IsFalse(Item("Бета").Visible, "items off the sheet are hidden");
			Point p = ItemPoint(Item("Альфа"));
			// Р-1 came to the sheet as its second stop: a click takes the last number back, the next gives it again.
			Assert.AreEqual(2, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 1"));
			Call("mapView_MouseClick", Map, new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
			Assert.AreEqual(0, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 1"));
			Call("mapView_MouseClick", Map, new MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0));
			Assert.AreEqual(2, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 1"));
			end.PerformClick();
			AppFixture.Pump();
			Assert.IsFalse((bool)typeof(MainForm).GetField("_sequenceMode", Any).GetValue(app.Form));
			ExpandAll();
			Assert.AreEqual("0:А123ВС 1:МЛ-5 2:Р-6 2:Р-1", TreeText());
			string desktop = Path.Combine(Path.GetTempPath(), "wt-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(desktop);
			SaveIn(desktop);
			Choose("Экспорт точек развоза в Ozi .rt2...");
			RightClick(TreeRow("МЛ-5"));
			string path = Path.Combine(desktop, "Маршрутный лист МЛ-5 " + AppFixture.Today.ToString("ddMMyyy") + ".rt2");
			try
			{
				string[] lines = File.ReadAllLines(path, System.Text.Encoding.GetEncoding(1251));
				Assert.AreEqual("H1,OziExplorer CE Route2 File Version 1.0", lines[0]);
				Assert.AreEqual("H3,Маршрут МЛ-5,,0", lines[2]);
				StringAssert.StartsWith("W,Склад Северный,59.9", lines[3]);
				StringAssert.StartsWith("W,1. Дельта,59.55", lines[4]);
				StringAssert.StartsWith("W,2. Альфа,", lines[5]);
				StringAssert.StartsWith("W,Склад Северный,", lines[6]);
			}
			finally { Directory.Delete(desktop, true); }
			// Disbanding the sheet with Delete ends the mode, which held its rows.
			Choose("Задать очередность развоза");
			RightClick(TreeRow("МЛ-5"));
			// Дельта dropped off the route, 100 px past the warehouse on the line of Альфа and the warehouse, leaves the order.
			Point off = Map.PointToScreen(Map.MapToClient(new Point(10, 55)));
			Call("mapView_DragDrop", Map, new DragEventArgs(new DataObject(Item("Дельта")), 0, off.X, off.Y, DragDropEffects.Move, DragDropEffects.Move));
			Assert.AreEqual(0, Scalar("SELECT Очередность FROM Документы WHERE [Код документа] = 6"));
			Key(Keys.Delete);
			Assert.IsFalse((bool)typeof(MainForm).GetField("_sequenceMode", Any).GetValue(app.Form));
		}

		[Test]
		public void Menu_InspectTooltipsInfoWindowSelectAllocated()
		{
			var tree = Open();
			ExpandAll();
			tree.Select(TreeRow("МЛ-5"), 1);
			AppFixture.Pump();
			Assert.AreEqual("<b>Пунктов разгрузки: </b>1   <b>Упаковок: </b>2", Info.lblPackAndUnloadCount.Text);
			// Its spaces take room: it is wider than without them (it showed «Пунктов разгрузки:1Упаковок:2»).
			int width = Info.lblPackAndUnloadCount.Width;
			Info.lblPackAndUnloadCount.Text = Info.lblPackAndUnloadCount.Text.Replace(": ", ":").Replace("   ", "");
			Assert.GreaterOrEqual(width - Info.lblPackAndUnloadCount.Width, 15);
			// Closed by the user, the window comes back on the next choice, still without the counts
			// (the setting is off), and with no position kept over the map's top-right corner.
			app.Form.Location = new Point(100, 80);
			Info.Close();
			GaldaTix.MapMarket.Properties.Settings.Default.TransportInfoFormLocation = new Point(-1, -1);
			tree.Select(TreeRow("Р-6"), 1);
			AppFixture.Pump();
			Assert.IsTrue(Info.Visible);
			Assert.IsFalse(Info.lblPackAndUnloadCount.Visible);
			Rectangle map = Map.RectangleToScreen(Map.ClientRectangle);
			Assert.AreEqual(new Point(map.Right - Info.Width, map.Top), Info.Location);
			Call("mapView_ItemMouseEnter", Map, new MapViewItemMouseEnterEventArgs(Item("Дельта")));
			var stt = app.Get<C1.Win.C1SuperTooltip.C1SuperTooltip>("sttMapItem");
			var tip = (Form)typeof(C1.Win.C1SuperTooltip.C1SuperTooltip).GetField("window", Any).GetValue(stt);
			Assert.IsTrue(tip.Visible);
			Call("mapView_ItemMouseLeave", Map, new MapViewItemMouseLeaveEventArgs(Item("Дельта")));
			Assert.IsFalse(tip.Visible);
			// Partner 2's documents only, not М-4 to warehouse 2.
			Call("mapView_ItemMouseEnter", Map, new MapViewItemMouseEnterEventArgs(Item("Бета")));
			StringAssert.EndsWith("Документов: |1|Номер(а):|П-2", MonitorTabTests.Tip(app));
			app.Get<ToolStripMenuItem>("mniInfoAboutSelected").PerformClick();
			Assert.IsTrue(Info.Visible);
			bool allocated = Item("Дельта").CanSelect;
			app.Get<ToolStripMenuItem>("mniSelectAllocated").PerformClick();
			Assert.AreEqual(!allocated, Item("Дельта").CanSelect);
			Assert.AreEqual(!allocated, app.Get<ToolStripMenuItem>("mniSelectAllocated").Checked);
			// After each toggle items are as the fill leaves them: Дельта, with a free document too, stays
			// selectable; warehouse 2, only on a sheet, follows the setting.
			Scalar(FreeDelta);
			Scalar("UPDATE Документы SET [Код транспорта] = 1, [Код связи с маршрутным листом] = 5 WHERE [Код документа] = 4");
			Call("btnWorkDocRefresh_Click", null, EventArgs.Empty);
			for (int i = 0; i < 2; i++) {
				app.Get<ToolStripMenuItem>("mniSelectAllocated").PerformClick();
				Assert.IsTrue(Item("Дельта").CanSelect);
				Assert.AreEqual(app.Get<ToolStripMenuItem>("mniSelectAllocated").Checked, Item("Склад Южный").CanSelect);
			}
			// Moved and resized, the window comes back so after a restart.
			Info.Bounds = new Rectangle(300, 200, 500, 80);
			app.Reopen();
			Assert.AreEqual(new Rectangle(300, 200, 500, 80), Info.Bounds);
		}
	}
}
