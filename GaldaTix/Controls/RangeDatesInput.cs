/*
 * A compact Windows Forms control for choosing a start and an end date, with two short-format
 * pickers and a «...» button that opens a larger RangeDatesInputForm beside the control. The
 * button handler shows that form without blocking, pumps messages until the form closes, and then
 * copies the form's dates back into the pickers. Closing a picker's drop-down, pressing a bare
 * Enter in a picker and finishing the pop-up form all go through RaiseDatesChangeEvent, which
 * fires DatesChange only while DynamicRaiseDateTimeChangeEvent is set.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace GaldaTix.Controls
{
	public class RangeDatesInput : UserControl
	{
		/// <summary>
		/// Replaced by a new form on each button click, so it holds only the most recent pop-up.
		/// </summary>
		RangeDatesInputForm rangeDatesInputForm = new RangeDatesInputForm();
		public event EventHandler<RangeDatesInputChangeEventArgs> DatesChange;
		private Button btnFullShow;
		private DateTimePicker dtpStart;
		private DateTimePicker dtpEnd;

		/// <summary>
		/// False by default, so DatesChange stays silent until a caller turns this on.
		/// </summary>
		bool dynamicRaiseDateTimeChangeEvent;

		private System.ComponentModel.IContainer components;

		public RangeDatesInput()
		{
			InitializeComponent();
		}

		[Description("Начальна дата")]
		[DisplayName("Начальна дата")]
		public DateTime StartDate
		{
			get
			{
				return dtpStart.Value;
			}
			set
			{
				dtpStart.Value = value;
			}
		}

		[Description("Конечная дата")]
		[DisplayName("Конечная дата")]
		public DateTime EndDate
		{
			get
			{
				return dtpEnd.Value;
			}
			set
			{
				dtpEnd.Value = value;
			}
		}

		[Description("Генерировать событие при изменении начальной и/или конечной даты")]
		[DisplayName("Генерировать событие изменения дат")]
		public bool DynamicRaiseDateTimeChangeEvent
		{
			get
			{
				return dynamicRaiseDateTimeChangeEvent;
			}
			set
			{
				dynamicRaiseDateTimeChangeEvent = value;
			}
		}

		void btnFullShow_Click(object sender, EventArgs e)
		{
			// The disabled button stops a second pop-up from opening and also acts as the flag
			// that the wait loop below polls; the FormClosed handler enables it again.
			btnFullShow.Enabled = false;

			rangeDatesInputForm = new RangeDatesInputForm();
			rangeDatesInputForm.StartDate = StartDate;
			rangeDatesInputForm.EndDate = EndDate;
			rangeDatesInputForm.FormClosed += delegate(object a, FormClosedEventArgs b) {
				btnFullShow.Enabled = true;
			};

			// Places the pop-up below the control's top-left corner. If it would pass the primary
			// screen's right edge, it is right-aligned with the control; if it would pass the
			// bottom, it moves above the control; finally it is clamped to non-negative
			// coordinates. Example: control at screen (900, 700) sized 213x26, form 300x200,
			// screen 1024x768: Y = 726, and 926 > 768 gives Y = 726 - 226 = 500; 1200 > 1024 gives
			// X = 900 + 213 - 300 = 813.
			Point p = PointToScreen(ClientRectangle.Location);
			p.Y += ClientSize.Height;
			if (p.X + rangeDatesInputForm.Size.Width > Screen.PrimaryScreen.Bounds.Width) {
				p.X += ClientSize.Width - rangeDatesInputForm.Size.Width;
			}
			if (p.Y + rangeDatesInputForm.Size.Height > Screen.PrimaryScreen.Bounds.Height) {
				p.Y -= ClientSize.Height + rangeDatesInputForm.Size.Height;
			}
			if (p.X < 0) {
				p.X = 0;
			}
			if (p.Y < 0) {
				p.Y = 0;
			}

			rangeDatesInputForm.Location = p;
			rangeDatesInputForm.Show(this);

			// Keeps this handler from returning until the form closes, while the UI stays
			// responsive; the dates are then read back no matter how the form was closed.
			while (!btnFullShow.Enabled) {
				Application.DoEvents();
			}

			StartDate = rangeDatesInputForm.StartDate;
			EndDate = rangeDatesInputForm.EndDate;

			RaiseDatesChangeEvent();
		}

		void RaiseDatesChangeEvent()
		{
			if (dynamicRaiseDateTimeChangeEvent) {
				if (DatesChange != null) {
					DatesChange(this, new RangeDatesInputChangeEventArgs());
				}
			}
		}

		void RangeDatesInput_Load(object sender, EventArgs e)
		{
		}

		void dtpStart_CloseUp(object sender, EventArgs e)
		{
			RaiseDatesChangeEvent();
		}

		void dtpEnd_CloseUp(object sender, EventArgs e)
		{
			RaiseDatesChangeEvent();
		}

		void dtpStart_KeyDown(object sender, KeyEventArgs e)
		{
			// Only a plain Enter counts as confirming; Enter with a modifier, and every other key,
			// reach the picker unchanged.
			if (e.Alt || e.Control || e.Shift) {
				return;
			}
			
			if (e.KeyCode != Keys.Return) {
				return;
			}

			RaiseDatesChangeEvent();
			// Marks the Enter as handled so the picker does not process it further.
			e.Handled = true;
		}

		void dtpEnd_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.Alt || e.Control || e.Shift) {
				return;
			}
			
			if (e.KeyCode != Keys.Return) {
				return;
			}
			
			RaiseDatesChangeEvent();
			e.Handled = true;
		}

		/// <summary>
		/// Under Mono the control scales its children when created, and the form, which sets its
		/// designed size afterwards, scales only its location: the scaled «...» button lay beyond
		/// the right edge. The size is scaled with the location.
		/// </summary>
		protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
		{
			// Type.GetType("Mono.Runtime") returns non-null only under Mono, so on .NET the
			// scaling request passes through unchanged.
			if (Type.GetType("Mono.Runtime") != null && specified == BoundsSpecified.Location) {
				specified = BoundsSpecified.All;
			}
			base.ScaleControl(factor, specified);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			btnFullShow = new System.Windows.Forms.Button();
			dtpStart = new System.Windows.Forms.DateTimePicker();
			dtpEnd = new System.Windows.Forms.DateTimePicker();
			SuspendLayout();
			// 
			// btnFullShow
			// 
			btnFullShow.Location = new System.Drawing.Point(175, 3);
			btnFullShow.Name = "btnFullShow";
			btnFullShow.Size = new System.Drawing.Size(35, 20);
			btnFullShow.TabIndex = 2;
			btnFullShow.Text = "...";
			btnFullShow.UseVisualStyleBackColor = true;
			btnFullShow.Click += new System.EventHandler(btnFullShow_Click);
			// 
			// dtpStart
			// 
			dtpStart.CustomFormat = "dd.MM.yy";
			dtpStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
			dtpStart.Location = new System.Drawing.Point(3, 3);
			dtpStart.Name = "dtpStart";
			dtpStart.Size = new System.Drawing.Size(81, 20);
			dtpStart.TabIndex = 0;
			dtpStart.CloseUp += new System.EventHandler(dtpStart_CloseUp);
			dtpStart.KeyDown += new System.Windows.Forms.KeyEventHandler(dtpStart_KeyDown);
			// 
			// dtpEnd
			// 
			dtpEnd.CustomFormat = "dd.MM.yy";
			dtpEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom;
			dtpEnd.Location = new System.Drawing.Point(89, 3);
			dtpEnd.Name = "dtpEnd";
			dtpEnd.Size = new System.Drawing.Size(80, 20);
			dtpEnd.TabIndex = 1;
			dtpEnd.CloseUp += new System.EventHandler(dtpEnd_CloseUp);
			dtpEnd.KeyDown += new System.Windows.Forms.KeyEventHandler(dtpEnd_KeyDown);
			// 
			// RangeDatesInput
			// 
			AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
			Controls.Add(dtpEnd);
			Controls.Add(dtpStart);
			Controls.Add(btnFullShow);
			Name = "RangeDatesInput";
			Size = new System.Drawing.Size(213, 26);
			Load += new System.EventHandler(RangeDatesInput_Load);
			ResumeLayout(false);
		}
	}

	public class RangeDatesInputChangeEventArgs : EventArgs
	{
		public RangeDatesInputChangeEventArgs()
		{
		}
	}
}
