using System;
using System.Drawing;
using System.Windows.Forms;

namespace GaldaTix.Controls
{
	/// <summary>
	/// The larger range form of RangeDatesInput: two month calendars. The start never stays after
	/// the end. OK (or Enter) and leaving the form keep the dates; Escape restores the ones the form
	/// was opened with. The form closes itself in every case.
	/// </summary>
	public class RangeDatesInputForm : Form
	{
		MonthCalendar calStart;
		MonthCalendar calEnd;
		DateTime startDate = DateTime.Today;
		DateTime endDate = DateTime.Today;
		DateTime openedStart;
		DateTime openedEnd;
		bool updating;

		public RangeDatesInputForm()
		{
			InitializeComponent();
		}

		public DateTime StartDate
		{
			get {
				return startDate;
			}
			set {
				startDate = value;
				if (endDate < startDate) {
					endDate = startDate;
				}
				ShowDates();
			}
		}

		public DateTime EndDate
		{
			get {
				return endDate;
			}
			set {
				endDate = value;
				if (startDate > endDate) {
					startDate = endDate;
				}
				ShowDates();
			}
		}

		void ShowDates()
		{
			updating = true;
			try {
				calStart.SetDate(startDate.Date);
				calEnd.SetDate(endDate.Date);
			} finally {
				updating = false;
			}
		}

		void calStart_DateChanged(object sender, DateRangeEventArgs e)
		{
			if (!updating) {
				StartDate = e.Start.Date;
			}
		}

		void calEnd_DateChanged(object sender, DateRangeEventArgs e)
		{
			if (!updating) {
				EndDate = e.Start.Date;
			}
		}

		/// <summary>
		/// Sets both dates.
		/// </summary>
		void SetRange(DateTime start, DateTime end)
		{
			startDate = start;
			endDate = end;
			ShowDates();
		}

		void btnOk_Click(object sender, EventArgs e)
		{
			Close();
		}

		protected override void OnShown(EventArgs e)
		{
			openedStart = startDate;
			openedEnd = endDate;
			base.OnShown(e);
		}

		protected override bool ProcessDialogKey(Keys keyData)
		{
			if (keyData == Keys.Escape) {
				SetRange(openedStart, openedEnd);
				Close();
				return true;
			}
			if (keyData == Keys.Return) {
				Close();
				return true;
			}
			return base.ProcessDialogKey(keyData);
		}

		/// <summary>
		/// Under Mono the DoEvents loop of RangeDatesInput gives keys to the focused control and KeyDown
		/// (KeyPreview), never to ProcessDialogKey: Escape, Enter and Tab are passed on to it from here.
		/// </summary>
		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (!e.Handled && (e.KeyData == Keys.Escape || e.KeyData == Keys.Return || e.KeyCode == Keys.Tab)) {
				e.Handled = ProcessDialogKey(e.KeyData);
			}
		}

		/// <summary>
		/// Clicking elsewhere ends the choice with the dates as they are.
		/// </summary>
		protected override void OnDeactivate(EventArgs e)
		{
			base.OnDeactivate(e);
			if (Visible) {
				BeginInvoke(new MethodInvoker(Close));
			}
		}

		Button AddButton(string text, int x, int y, EventHandler click)
		{
			Button button = new Button();
			button.Text = text;
			button.Location = new Point(x, y);
			button.Size = new Size(80, 23);
			button.UseVisualStyleBackColor = true;
			button.Click += click;
			Controls.Add(button);
			return button;
		}

		void InitializeComponent()
		{
			calStart = new MonthCalendar();
			calEnd = new MonthCalendar();
			SuspendLayout();
			calStart.Location = new Point(6, 6);
			calStart.MaxSelectionCount = 1;
			calStart.ShowToday = false;
			calStart.ShowTodayCircle = false;
			calStart.DateChanged += new DateRangeEventHandler(calStart_DateChanged);
			calEnd.Location = new Point(calStart.Right + 6, 6);
			calEnd.MaxSelectionCount = 1;
			calEnd.DateChanged += new DateRangeEventHandler(calEnd_DateChanged);
			Controls.Add(calStart);
			Controls.Add(calEnd);
			int y = Math.Max(calStart.Bottom, calEnd.Bottom) + 6;
			AcceptButton = AddButton("OK", calEnd.Right - 80, y, btnOk_Click);
			ClientSize = new Size(calEnd.Right + 6, y + 29);
			FormBorderStyle = FormBorderStyle.FixedToolWindow;
			ControlBox = false;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.Manual;
			KeyPreview = true;
			Name = "RangeDatesInputForm";
			Text = "Интервал дат";
			ResumeLayout(false);
			ShowDates();
		}
	}
}
