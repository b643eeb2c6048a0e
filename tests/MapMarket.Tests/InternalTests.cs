// GaldaTix.Internal's controls, editors and dialogs as a caller uses them (modal parts driven by a
// timer), its time parsing and filter rules, its single instance, and SetupNgen run as a process.
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls;
using GaldaTix.Internal;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture]
	public class InternalTests
	{
		/// <summary>Runs step on the UI thread every 100 ms until it returns true; if it throws, or after 10 s, every open form is closed.</summary>
		static Timer Drive(Func<bool> step)
		{
			// A Windows Forms timer ticks on the UI thread's message loop, so the step also runs
			// while a modal form's own loop is waiting. That is why each test calls Drive first
			// and then the call that shows the form.
			var timer = new Timer { Interval = 100 };
			var until = DateTime.Now.AddSeconds(10);
			timer.Tick += (s, e) =>
			{
				// The deadline is checked before the step runs. A tick that starts after 10 s
				// counts as failed even if the step would have succeeded.
				bool done = false, failed = DateTime.Now > until;
				try { done = step(); }
				catch (Exception ex) { Console.WriteLine(ex); failed = true; }
				// The timer is stopped before any form is closed, so no later tick runs the step
				// against forms that are closing.
				if (done || failed) timer.Stop();
				// Closing every open form ends any modal loop that is still waiting, so the test
				// fails on its asserts instead of hanging. The list is copied first because
				// closing a form removes it from Application.OpenForms during the loop.
				if (failed) foreach (Form f in Application.OpenForms.Cast<Form>().ToArray()) f.Close();
			};
			timer.Start();
			return timer;
		}

		/// <summary>
		/// Returns the first open form of type T, or null when none is open yet. Drive steps treat
		/// null as "not shown yet" and try again on the next tick.
		/// </summary>
		static T Open<T>() where T : Form { return Application.OpenForms.OfType<T>().FirstOrDefault(); }

		/// <summary>
		/// Searches depth-first in the order of Controls and returns the first match. The parent
		/// itself is never tested, and the result is null when nothing matches.
		/// </summary>
		static T Find<T>(Control parent, Func<T, bool> match) where T : Control
		{
			foreach (Control c in parent.Controls)
			{
				if (c is T && match((T)c)) return (T)c;
				T inner = Find(c, match);
				if (inner != null) return inner;
			}
			return null;
		}

		/// <summary>Shows the control in host as a designer lays it out: added at its designed size, then font-scaled.</summary>
		static void ScaleAsDesigned(Form host, Control control)
		{
			// Layout is suspended so the control keeps its designed size until the 6 x 13 font
			// scale is set. The form then scales it from that size, as designed code does.
			host.SuspendLayout();
			host.Controls.Add(control);
			host.AutoScaleDimensions = new SizeF(6F, 13F);
			host.AutoScaleMode = AutoScaleMode.Font;
			host.ResumeLayout(false);
			host.Show();
		}

		/// <summary>A key as Mono gives it in the control's DoEvents loop: to the focused control, not to ProcessDialogKey.</summary>
		static void Press(Form form, Keys key)
		{
			// With no active control, the key goes to the form itself.
			Control focused = form.ActiveControl ?? form;
			// Sends WM_KEYDOWN (0x100) with the key code in wParam straight to the control's
			// WndProc. This skips PreProcessMessage and ProcessDialogKey. Reading Handle creates
			// the control's handle if it has none.
			typeof(Control).GetMethod("WndProc", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(focused, new object[] { Message.Create(focused.Handle, 0x100 /* WM_KEYDOWN */, (IntPtr)key, IntPtr.Zero) });
		}

		/// <summary>
		/// The timeout ends the test if a modal form is left open and Drive's own 10 s limit does
		/// not free the thread.
		/// </summary>
		[Test, Timeout(30000)]
		public void RangeDatesInput_TakesTheRangeChosenInItsForm()
		{
			using (var host = new Form())
			{
				// Laid out as the main window's designer does: its designed size, then the form's font scaling.
				var input = new RangeDatesInput { DynamicRaiseDateTimeChangeEvent = true, StartDate = new DateTime(2024, 3, 5), EndDate = new DateTime(2024, 3, 5), Size = new Size(213, 26) };
				// Counts DatesChange events, so the test can check that a whole pick in the form
				// raises the event once.
				int changes = 0;
				input.DatesChange += (s, e) => changes++;
				ScaleAsDesigned(host, input);
				// The «...» button lies whole inside the control (under Mono it lay beyond its right edge, cut to a strip without text).
				Assert.That(input.ClientRectangle.Contains(Find<Button>(input, b => b.Text == "...").Bounds));
				// The asserts after the click expect the «...» click to return only after the form
				// has closed, so this step picks the range and presses OK while the click is still
				// waiting.
				Drive(() =>
				{
					var form = Open<RangeDatesInputForm>();
					if (form == null || !form.Visible) return false;
					// The first MonthCalendar in the form's Controls is taken as the start date
					// and the second as the end date.
					MonthCalendar[] calendars = form.Controls.OfType<MonthCalendar>().ToArray();
					calendars[0].SetDate(new DateTime(2024, 3, 1));
					calendars[1].SetDate(new DateTime(2024, 3, 12));
					Find<Button>(form, b => b.Text == "OK").PerformClick();
					return true;
				});
				Find<Button>(input, b => b.Text == "...").PerformClick();
				Assert.AreEqual(new DateTime(2024, 3, 1), input.StartDate.Date);
				Assert.AreEqual(new DateTime(2024, 3, 12), input.EndDate.Date);
				// Both dates changed, yet one event is expected for the pick as a whole, even with
				// DynamicRaiseDateTimeChangeEvent on.
				Assert.AreEqual(1, changes);
				// Escape puts back the dates the form opened with, Enter keeps the new ones; both close it.
				foreach (Keys key in new[] { Keys.Escape, Keys.Return })
				{
					// open records whether the form was still visible after the key. If it was,
					// the step closes the form itself so the click can return, and the assert
					// below then fails.
					bool open = false;
					Drive(() =>
					{
						var form = Open<RangeDatesInputForm>();
						if (form == null || !form.Visible) return false;
						form.Controls.OfType<MonthCalendar>().First().SetDate(new DateTime(2024, 3, 7));
						Press(form, key);
						if (open = form.Visible) form.Close();
						return true;
					});
					Find<Button>(input, b => b.Text == "...").PerformClick();
					Assert.IsFalse(open, key + " closes the form");
					// Escape must leave the start at 1 March from the first pick, and Enter must
					// keep the 7 March just set. The Enter pass runs second, so the next block
					// starts from 7 March.
					Assert.AreEqual(new DateTime(2024, 3, key == Keys.Escape ? 1 : 7), input.StartDate.Date, key.ToString());
				}
				// Tab goes from the start calendar to the end one (under Mono it went to the focused calendar).
				Drive(() =>
				{
					var form = Open<RangeDatesInputForm>();
					if (form == null || !form.Visible) return false;
					// Tab moves to the end calendar and Right moves its date one day, from 12 to
					// 13 March. Return then accepts the range and leaves the start at 7 March.
					foreach (Keys key in new[] { Keys.Tab, Keys.Right, Keys.Return })
						Press(form, key);
					return true;
				});
				Find<Button>(input, b => b.Text == "...").PerformClick();
				Assert.AreEqual(new DateTime(2024, 3, 7), input.StartDate.Date);
				Assert.AreEqual(new DateTime(2024, 3, 13), input.EndDate.Date);
			}
		}

		[Test]
		public void SelectDeselect_BlackSelectsAllWhiteDeselectsAll()
		{
			using (var host = new Form())
			{
				// The strip is made 151 wide and 40 high; the asserts below check how it lays out
				// its two buttons.
				var strip = new SelectDeselect { Width = 151, Height = 40 };
				host.Controls.Add(strip);
				host.Show();
				var clicks = new System.Collections.Generic.List<SelectDeselectButtonClickType>();
				strip.ButtonClick += (s, e) => clicks.Add(e.ClickType);
				Button black = Find<Button>(strip, b => b.BackColor == Color.Black), white = Find<Button>(strip, b => b.BackColor == Color.White);
				black.PerformClick();
				white.PerformClick();
				Assert.AreEqual(new[] { SelectDeselectButtonClickType.SelectAll, SelectDeselectButtonClickType.DeselectAll }, clicks);
				// The strip's height ends at 10 even though 40 was asked for.
				Assert.AreEqual(10, strip.Height);
				// 151 split into two halves gives 75 each, so the white button starts at x = 75.
				Assert.AreEqual(new[] { 75, 75, 75 }, new[] { black.Width, white.Width, white.Left });
			}
			// Laid out as the main window's designer does, anchored under a list, then font-scaled: the strip
			// keeps its 2-pixel gap to the right edge (under Mono it stopped some 70 pixels short).
			using (var host = new Form { ClientSize = new Size(443, 100) })
			{
				// Placed at x = 3 with a width of 438 in a 443-wide client area, the right edge is
				// at 441, a gap of 2. The anchor should keep that gap after scaling.
				var strip = new SelectDeselect { Location = new Point(3, 85), Size = new Size(438, 10), Anchor = AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right };
				ScaleAsDesigned(host, strip);
				// The range 1 to 3 allows one pixel of rounding either way around the designed gap
				// of 2.
				Assert.That(host.ClientSize.Width - strip.Right, Is.InRange(1, 3));
			}
		}

		/// <summary>The property grid's side of a drop-down editor: the editor's control is shown in a form, edit changes it, then it closes.</summary>
		sealed class DropDownHost : ITypeDescriptorContext, IWindowsFormsEditorService
		{
			/// <summary>
			/// The descriptor is looked up by name on the nested Settings class, whose attributes
			/// choose the editor.
			/// </summary>
			readonly PropertyDescriptor property;
			readonly Action<Form> edit;
			public DropDownHost(string property, Action<Form> edit) { this.property = TypeDescriptor.GetProperties(typeof(Settings))[property]; this.edit = edit; }
			public PropertyDescriptor PropertyDescriptor { get { return property; } }
			/// <summary>
			/// The editor reaches DropDownControl only through this service. Every other service
			/// request gets null.
			/// </summary>
			public object GetService(Type serviceType) { return serviceType == typeof(IWindowsFormsEditorService) ? this : null; }
			/// <summary>
			/// Runs synchronously: the control is shown in a temporary form, edited, and taken out
			/// before EditValue goes on to read its value.
			/// </summary>
			public void DropDownControl(Control control)
			{
				using (var form = new Form())
				{
					form.Controls.Add(control);
					form.Show();
					control.Focus();
					edit(form);
					// The control is removed before the using block disposes the form, so
					// disposing the form does not dispose the editor's control with it.
					form.Controls.Remove(control);
				}
			}
			/// <summary>
			/// Nothing is needed here, because DropDownControl returns on its own once edit has
			/// finished.
			/// </summary>
			public void CloseDropDown() { }
			public DialogResult ShowDialog(Form dialog) { return dialog.ShowDialog(); }
			public IContainer Container { get { return null; } }
			public object Instance { get { return null; } }
			public void OnComponentChanged() { }
			/// <summary>
			/// Returning true allows the change the editor makes.
			/// </summary>
			public bool OnComponentChanging() { return true; }
		}

		/// <summary>
		/// Exists only to carry the Editor attributes that TypeDescriptor reads to find each
		/// property's editor.
		/// </summary>
		class Settings
		{
			[Editor(typeof(TimeRangeEditor), typeof(UITypeEditor)), TimeRangeEditorProperties("Рабочий день")]
			public SimpleTimeRange WorkDay { get; set; }
			[Editor(typeof(TimeEditor), typeof(UITypeEditor))]
			public DateTime Time { get; set; }
		}

		/// <summary>
		/// Searches all nested controls by name; indexing [0] throws if no control has that name.
		/// </summary>
		static DateTimePicker Picker(Form form, string name) { return (DateTimePicker)form.Controls.Find(name, true)[0]; }

		[Test]
		public void TimeRangeEditor_ReturnsTheRangeSetInItsDropDown()
		{
			// The editor is found through the property's EditorAttribute, as a property grid would
			// find it.
			var editor = (UITypeEditor)TypeDescriptor.GetProperties(typeof(Settings))["WorkDay"].GetEditor(typeof(UITypeEditor));
			var host = new DropDownHost("WorkDay", form =>
			{
				// Both pickers lie whole in the control (under Mono they were cut at the right, without their up-down buttons).
				var control = Find<TimeRangeControl>(form, c => true);
				foreach (string name in new[] { "timePickerStart", "timePickerEnd" })
					Assert.That(control.ClientRectangle.Contains(Picker(form, name).Bounds), name);
				// 18.5 hours from midnight is 18:30. Together with the start at 9, the range
				// [08:00;17:00] becomes [09:00;18:30].
				Picker(form, "timePickerEnd").Value = Picker(form, "timePickerEnd").Value.Date.AddHours(18.5);
				Picker(form, "timePickerStart").Value = Picker(form, "timePickerStart").Value.Date.AddHours(9);
			});
			Assert.AreEqual(UITypeEditorEditStyle.DropDown, editor.GetEditStyle(host));
			object value = editor.EditValue(host, host, SimpleTimeRange.Parse("[08:00:00;17:00:00]"));
			Assert.AreEqual("[09:00:00;18:30:00]", value.ToString());
		}

		[Test]
		public void TimeRangeControl_RefusesAStartAfterTheEnd()
		{
			using (var form = new Form())
			{
				// Starts from a valid range, so the first validation passes.
				var control = new TimeRangeControl { Value = SimpleTimeRange.Parse("[08:00:00;17:00:00]") };
				form.Controls.Add(control);
				form.Show();
				Assert.IsTrue(form.ValidateChildren());
				DateTimePicker start = Picker(form, "timePickerStart");
				// A start of 19:00 is later than the 17:00 end, so validation must fail.
				start.Value = start.Value.Date.AddHours(19);
				Assert.IsFalse(form.ValidateChildren());
			}
		}

		[Test]
		public void TimeEditor_ReturnsTheTimeSetInItsDropDown()
		{
			var editor = (UITypeEditor)TypeDescriptor.GetProperties(typeof(Settings))["Time"].GetEditor(typeof(UITypeEditor));
			var host = new DropDownHost("Time", form =>
			{
				DateTimePicker picker = Find<DateTimePicker>(form, p => true);
				// AddHours(14.25) on the date gives 14:15, and the date part 5 March stays as it
				// was.
				picker.Value = picker.Value.Date.AddHours(14.25);
			});
			var value = (DateTime)editor.EditValue(host, host, new DateTime(2024, 3, 5, 8, 0, 0));
			Assert.AreEqual(new DateTime(2024, 3, 5, 14, 15, 0), value);
		}

		[Test]
		public void SimpleTimeRange_ParsesItsOwnTextAndRefusesOtherForms()
		{
			SimpleTimeRange range;
			Assert.IsTrue(SimpleTimeRange.TryParse("[08:30:00;17:15:30]", out range));
			// 17:15:30 minus 08:30:00 is 8:45:30.
			Assert.AreEqual(new TimeSpan(8, 45, 30), range.Duration);
			Assert.AreEqual("[08:30:00;17:15:30]", new SimpleTimeRangeTypeConverter().ConvertToString(range));
			// Refused in turn: a one-digit hour, the hour 24, text without brackets, and a start
			// later than the end.
			foreach (string wrong in new[] { "[8:30:00;17:15:30]", "[08:30:00;24:00:00]", "08:30:00;17:15:30", "[17:00:00;08:00:00]" })
				Assert.IsFalse(SimpleTimeRange.TryParse(wrong, out range), wrong);
			// 60 is out of range for minutes, so Parse throws instead of carrying over into the
			// hour.
			Assert.Throws<FormatException>(() => SimpleTime.Parse("08:60:00"));
		}

		[Test, Timeout(30000)]
		public void ColorDialogEx_ShowsItsTitleAndReturnsTheColour()
		{
			string caption = null;
			using (var dialog = new ColorDialogEx { Title = "Выберете цвет для 'Понедельник'", Color = Color.Red })
			{
				Drive(() =>
				{
					// The dialog is found as the open form with Modal set. Its caption is read
					// before it is closed with OK.
					Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal);
					if (form == null) return false;
					caption = form.Text;
					form.DialogResult = DialogResult.OK;
					return true;
				});
				Assert.AreEqual(DialogResult.OK, dialog.ShowDialog());
				Assert.AreEqual(dialog.Title, caption);
				// No colour was picked before OK, so the colour must come back as the red that was
				// set.
				Assert.AreEqual(Color.Red.ToArgb(), dialog.Color.ToArgb());
			}
		}

		static string Run(string exe, string args, out int exitCode)
		{
			// The exe path is quoted for mono, and only standard output is redirected.
			var psi = new ProcessStartInfo("mono", "\"" + exe + "\" " + args) { UseShellExecute = false, RedirectStandardOutput = true };
			using (Process p = Process.Start(psi))
			{
				// Output is read to the end before WaitForExit, so a full pipe cannot block the
				// child while the test waits for it.
				string output = p.StandardOutput.ReadToEnd();
				p.WaitForExit();
				exitCode = p.ExitCode;
				return output;
			}
		}

		[Test]
		public void SetupNgen_DoesNothingWithoutArgumentsAndReportsEachFileItCannotHandle()
		{
			string exe = Path.Combine(Path.GetDirectoryName(typeof(InternalTests).Assembly.Location), "SetupNgen.exe");
			int rc;
			// Without arguments the tool must print nothing and exit with 0.
			Assert.AreEqual("", Run(exe, "", out rc));
			Assert.AreEqual(0, rc);
			string[] lines = Run(exe, "/delete", out rc).Split('\n');
			Assert.AreEqual(0, rc);
			// Only lines starting with "run:" are counted as commands. The test expects 15 of
			// them, the last uninstalling MapMarket and the first naming the exe's folder as
			// /AppBase.
			string[] runs = lines.Where(l => l.StartsWith("run:")).ToArray();
			Assert.AreEqual(15, runs.Length);
			StringAssert.Contains("uninstall \"MapMarket\"", runs[14]);
			StringAssert.Contains("/AppBase:\"" + Path.GetDirectoryName(exe) + "\"", runs[0]);
			// One line mentioning an exception is expected per run line, 15 in all.
			Assert.AreEqual(15, lines.Count(l => l.Contains("Exception")));
		}

		[Test]
		public void MapMarket_ASecondStartEndsWhileTheFirstRuns()
		{
			// Started as the README does; the first stops at the licence check's box, which stays open.
			string dir = Path.GetDirectoryName(Path.GetDirectoryName(typeof(InternalTests).Assembly.Location));
			// MapMarket.exe is started from the folder above the test assembly's folder, by the
			// relative path bin/MapMarket.exe.
			Func<Process> start = () => Process.Start(new ProcessStartInfo("mono", "bin/MapMarket.exe") { UseShellExecute = false, WorkingDirectory = dir });
			Process first = start(), second = null;
			try
			{
				// Gives the first process 3 s to reach its licence box before the test checks that
				// it is still running.
				System.Threading.Thread.Sleep(3000);
				Assert.That(first.HasExited, Is.False, "the first shows the licence box");
				second = start();
				// WaitForExit(10000) is true only if the second process ended within 10 s.
				Assert.That(second.WaitForExit(10000), "the second ends without a box");
				Assert.That(first.HasExited, Is.False);
			}
			finally
			{
				// Kills whichever process is still running, above all the first, which waits at
				// its box, so it does not outlive the test.
				foreach (Process p in new[] { first, second })
					if (p != null && !p.HasExited) p.Kill();
			}
		}

		/// <summary>On the server stand-in: the report-fields form as a program opens it with its connection, and the filter rows.</summary>
		[TestFixture]
		public class WithServer
		{
			ServerFixture server;
			MarketDB db;

			[OneTimeSetUp]
			public void Start()
			{
				// Three fields of Документы, the third with no default order. Report 1 is the
				// default report; report 2, «Мой», belongs to the current user. Both reports get
				// their own field rows.
				server = ServerFixture.Start(
					"INSERT INTO [Поля справочников] ([Код поля], Справочник, Наименование, [Очередность по умолчанию]) VALUES (1, N'Документы', N'Номер', 1), (2, N'Документы', N'Дата', 2), (3, N'Документы', N'Партнер', NULL);\n" +
					"INSERT INTO [Настраиваемые отчеты] ([Код отчета], Справочник, [Наименование отчета], [По умолчанию], [Имя пользователя]) VALUES (1, N'Документы', N'Стандартный', 1, NULL), (2, N'Документы', N'Мой', 0, N'" + Environment.UserName.Replace("'", "''") + "');\n" +
					"INSERT INTO [Поля_в_настраиваемых_отчетах] VALUES (1, 1, 1), (1, 2, 2), (2, 2, 1);");
				db = server.OpenMarketDB();
			}

			[OneTimeTearDown]
			public void Stop()
			{
				if (db != null) db.Dispose();
				if (server != null) server.Dispose();
			}

			/// <summary>
			/// Searches nested controls by name; indexing [0] throws if no grid has that name.
			/// </summary>
			static C1FlexGrid Grid(Form form, string name) { return (C1FlexGrid)form.Controls.Find(name, true)[0]; }

			/// <summary>A left click at the centre of a grid cell, as the mouse gives it.</summary>
			static void Click(C1FlexGrid grid, int row, int col)
			{
				// Both mouse events are raised through reflection at the centre of the cell, so
				// the grid handles them as a real click.
				Rectangle r = grid.GetCellRect(row, col);
				var args = new MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width / 2, r.Y + r.Height / 2, 0);
				foreach (string m in new[] { "OnMouseDown", "OnMouseUp" })
					typeof(Control).GetMethod(m, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(grid, new object[] { args });
			}

			static int RowOf(C1FlexGrid grid, string col, object value)
			{
				// Only rows below the fixed ones are searched, and values are compared with object
				// Equals. The result is -1 when no row holds the value.
				for (int i = grid.Rows.Fixed; i < grid.Rows.Count; i++)
					if (Equals(grid[i, col], value)) return i;
				return -1;
			}

			[Test, Timeout(60000)]
			public void Opens_ListingTheReportsAndTheFieldsOfTheFirst()
			{
				string title = null, name = null, fields = null;
				int reports = 0;
				using (var form = new НастройкаПолейСпискаДокументовForm(db.Connection, "Документы"))
				{
					Drive(() =>
					{
						if (!form.Visible) return false;
						title = form.Text;
						// One fixed header row is subtracted, so the two Документы reports give 2.
						reports = Grid(form, "gridReports").Rows.Count - 1;
						name = form.Controls.Find("txtReportName", true)[0].Text;
						C1FlexGrid cols = Grid(form, "gridColumns");
						// A "+" marks a ticked field. The expected "Номер+,Дата+,Партнер" lists
						// every field, with the default report's two fields ticked.
						fields = string.Join(",", Enumerable.Range(1, cols.Rows.Count - 1).Select(i => cols[i, "Наименование"] + ((bool)cols[i, "Выбор"] ? "+" : "")));
						Find<Button>(form, b => b.Name == "btnCloseForm").PerformClick();
						return true;
					});
					// ShowDialog waits until the Drive step presses btnCloseForm.
					form.ShowDialog();
				}
				Assert.AreEqual("Настройка полей списка документов", title);
				Assert.AreEqual(2, reports);
				Assert.AreEqual("Стандартный", name);
				Assert.AreEqual("Номер+,Дата+,Партнер", fields);
			}

			[Test]
			public void Opens_WithNoReportsOfTheCatalogue_LeavingTheirButtonsOff()
			{
				using (var form = new НастройкаПолейСпискаДокументовForm(db.Connection, "Партнеры"))
				{
					form.Show();
					// Only the fixed header row is left, since no report belongs to Партнеры.
					Assert.AreEqual(1, Grid(form, "gridReports").Rows.Count);
					Assert.IsFalse(Find<Button>(form, b => b.Name == "btnCopyReport").Enabled || Find<Button>(form, b => b.Name == "btnDeleteReport").Enabled);
				}
			}

			[Test]
			public void TickingAField_StoresItAtTheEndOfTheReport()
			{
				using (var form = new НастройкаПолейСпискаДокументовForm(db.Connection, "Документы"))
				{
					form.Show();
					C1FlexGrid reports = Grid(form, "gridReports"), cols = Grid(form, "gridColumns");
					// Selects report «Мой» first, so the tick on Партнер (field 3) is stored for
					// report 2.
					Click(reports, RowOf(reports, "Наименование отчета", "Мой"), 0);
					Click(cols, RowOf(cols, "Наименование", "Партнер"), cols.Cols["Выбор"].Index);
					// The newly ticked field is stored with order 999, which places it after the
					// report's other fields.
					Assert.AreEqual(999, (int)db.Fill("SELECT Очередность FROM [Поля_в_настраиваемых_отчетах] WHERE [Код отчета]=2 AND [Код поля]=3").Rows[0][0]);
					Assert.AreEqual(true, cols[RowOf(cols, "Наименование", "Партнер"), "Выбор"]);
				}
			}

			[Test, Timeout(60000)]
			public void RestoringDefaults_AsksAndEscapeKeepsTheFields()
			{
				// Returns report 2's field codes in their stored order, joined with commas.
				Func<string> fields = () => string.Join(",", db.Fill("SELECT [Код поля] FROM [Поля_в_настраиваемых_отчетах] WHERE [Код отчета]=2 ORDER BY Очередность").Rows.Cast<System.Data.DataRow>().Select(r => r[0]));
				using (var form = new НастройкаПолейСпискаДокументовForm(db.Connection, "Документы"))
				{
					form.Show();
					C1FlexGrid reports = Grid(form, "gridReports");
					Click(reports, RowOf(reports, "Наименование отчета", "Мой"), 0);
					string before = fields();
					Action<DialogResult> restore = answer =>
					{
						Drive(() =>
						{
							// The confirmation question is found as the visible modal form.
							Form box = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f.Visible);
							if (box == null) return false;
							box.DialogResult = answer;
							return true;
						});
						Find<Button>(form, b => b.Name == "btnDefaultSettings").PerformClick();
					};
					// Escape, which under Mono closes the question with Cancel, keeps the report's fields.
					restore(DialogResult.Cancel);
					Assert.AreEqual(before, fields());
					restore(DialogResult.Yes);
					// After Yes, the report holds only the fields that have a default order, 1 and
					// 2; field 3, with NULL, is left out.
					Assert.AreEqual("1,2", fields());
				}
			}

			[Test]
			public void FilterClear_RemovesTheNamedAnalyticsOnlyThenEverything()
			{
				// The filter and the count query both use db.Spid + 3000, so only this filter's
				// rows are counted.
				int spid = db.Spid + 3000;
				Func<long> rows = () => Convert.ToInt64(db.Fill("SELECT COUNT(*) FROM Фильтр WHERE spid=" + spid).Rows[0][0]);
				using (var filter = new MarketFilter(db, spid))
				{
					filter.Insert("По коду-счетчику партнера", 0, null, "[]", "2", "3");
					filter.Insert("По партнерам", 5, "Альфа", "=", null, null);
					// Clearing by name removes only the «По коду-счетчику партнера» row and leaves
					// the partner row, so one row remains.
					filter.Clear("По коду-счетчику партнера");
					Assert.AreEqual(1, rows());
					// Clear with no name removes every row of this spid.
					filter.Clear();
					Assert.AreEqual(0, rows());
				}
			}
		}
	}
}
