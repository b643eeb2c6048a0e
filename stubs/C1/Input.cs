// Stand-in for ComponentOne C1.Win.C1Input (C1Input.2): C1DateEdit, the date/time editor of the
// Market_lib filter dialog. Written from the callers: a text box (its own KeyPress, Validating and
// TextChanged) whose Text may be empty or a date or time; text set by code that reads as a date
// (current culture, or dd.MM.yyyy / dd.MM.yy / ISO as the server stores them) is shown in the culture's
// short date form (LongTime: long time form); Value = 0, DBNull or Nothing empties it. With
// VisibleButtons = DropDown a button at the right opens a month calendar, and the picked day is
// written as Text. The calendar, error and pre-validation settings only keep their values.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;

namespace C1.Win.C1Input
{
	public enum VisualStyle { Custom, System, Office2007Blue, Office2007Black, Office2007Silver }

	public enum FormatTypeEnum { ShortDate, LongDate, ShortTime, LongTime }

	[Flags]
	public enum DropDownControlButtonFlags { None = 0, DropDown = 1 }

	[Flags]
	public enum PreValidationInheritFlags
	{
		MismatchBehavior = 4, PartialMatchAllowed = 32, DisplayFormatInverseTest = 64, TriggerBeginGroup = 128, TriggerEndGroup = 256,
		TriggerLiteral = 512
	}

	public class DateEditMonthCalendar
	{
		public DateTime[] AnnuallyBoldedDates { get; set; }
		public DateTime[] BoldedDates { get; set; }
		public string ClearText { get; set; }
		public Font Font { get; set; }
		public Padding Margin { get; set; }
		public DateTime[] MonthlyBoldedDates { get; set; }
		public DateTime SelectedDate { get; set; }
		public string TodayText { get; set; }
		public VisualStyle VisualStyle { get; set; }
		public VisualStyle VisualStyleBaseStyle { get; set; }
	}

	public class ErrorInfo
	{
		public bool ShowErrorMessage { get; set; }
	}

	public class PreValidation
	{
		public PreValidationInheritFlags Inherit { get; set; }
	}

	public class C1DateEdit : TextBox, ISupportInitialize
	{
		static readonly string[] StoredForms = { "dd.MM.yyyy", "dd.MM.yy", "dd.MM.yyyy HH:mm:ss", "dd.MM.yy HH:mm:ss", "yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss", "HH:mm:ss", "HH:mm" };
		readonly DropButton button;
		DropDownControlButtonFlags visibleButtons;

		public C1DateEdit()
		{
			Calendar = new DateEditMonthCalendar();
			ErrorInfo = new ErrorInfo();
			PreValidation = new PreValidation();
			FormatType = FormatTypeEnum.ShortDate;
			button = new DropButton { Dock = DockStyle.Right, Width = 16, Visible = false };
			button.Click += (s, e) => DropCalendar();
			Controls.Add(button);
		}

		public DateEditMonthCalendar Calendar { get; private set; }

		public ErrorInfo ErrorInfo { get; private set; }

		public PreValidation PreValidation { get; private set; }

		public FormatTypeEnum FormatType { get; set; }

		public Label Label { get; set; }

		public bool TrimStart { get; set; }

		public DropDownControlButtonFlags VisibleButtons
		{
			get { return visibleButtons; }
			set { visibleButtons = value; button.Visible = (value & DropDownControlButtonFlags.DropDown) != 0; }
		}

		bool IsTime { get { return FormatType == FormatTypeEnum.LongTime || FormatType == FormatTypeEnum.ShortTime; } }

		static bool TryRead(string s, out DateTime d)
		{
			s = (s ?? "").Trim();
			return DateTime.TryParseExact(s, StoredForms, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)
				|| DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, out d);
		}

		string Show(DateTime d) { return d.ToString(IsTime ? "T" : "d", CultureInfo.CurrentCulture); }

		public override string Text
		{
			get { return base.Text; }
			set
			{
				DateTime d;
				base.Text = value != null && TryRead(value, out d) ? Show(d) : value;
			}
		}

		/// <summary>The date shown, DBNull when the field is empty or holds no date; 0, DBNull or Nothing empty it.</summary>
		public object Value
		{
			get { DateTime d; return TryRead(base.Text, out d) ? (object)d : DBNull.Value; }
			set
			{
				if (value == null || value is DBNull || (value is IConvertible && !(value is string) && !(value is DateTime) && Convert.ToDouble(value) == 0))
					base.Text = "";
				else if (value is DateTime) base.Text = Show((DateTime)value);
				else Text = Convert.ToString(value);
			}
		}

		void DropCalendar()
		{
			DateTime d;
			var cal = new MonthCalendar { MaxSelectionCount = 1 };
			if (TryRead(base.Text, out d)) cal.SetDate(d);
			var host = new ToolStripControlHost(cal) { Margin = Padding.Empty, Padding = Padding.Empty };
			var drop = new ToolStripDropDown { Padding = Padding.Empty };
			drop.Items.Add(host);
			cal.DateSelected += (s, e) => { Text = Show(e.Start); drop.Close(); Focus(); };
			drop.Closed += (s, e) => drop.Dispose();
			drop.Show(this, new Point(0, Height));
		}

		/// <summary>The drop-down arrow; it takes no focus, so the text keeps it.</summary>
		sealed class DropButton : Control
		{
			public DropButton()
			{
				SetStyle(ControlStyles.Selectable, false);
				Cursor = Cursors.Default;
			}

			protected override void OnPaint(PaintEventArgs e)
			{
				ControlPaint.DrawComboButton(e.Graphics, ClientRectangle, ButtonState.Normal);
			}
		}

		public void BeginInit() { }

		public void EndInit() { }
	}
}
