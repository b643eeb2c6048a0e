/*
 * Edits a start and end time of day in two up-down time pickers and exposes them as a
 * SimpleTimeRange. The Validating handlers refuse a start later than the end by keeping focus and
 * showing an error balloon, which the next mouse move over the control hides.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents a control for editing an interval of hours, minutes and seconds (used via <see cref="System.Drawing.Design.UITypeEditor">UITypeEditor</see>).
	/// </summary>
	public class TimeRangeControl : UserControl
	{
		/// <summary>
		/// Picker that the error balloon was last shown on; null once the balloon has been hidden.
		/// </summary>
		private Control	toolTipControl;
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.DateTimePicker timePickerStart;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.DateTimePicker timePickerEnd;
		private System.Windows.Forms.ToolTip errorToolTip;

		public TimeRangeControl()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Gets or sets the current value.
		/// </summary>
		public SimpleTimeRange Value
		{
			// The range constructor throws ArgumentException when the start is later than the end.
			get { return new SimpleTimeRange(timePickerStart.Value, timePickerEnd.Value); }
			set
			{
				// Both times land on their picker's MinDate day, so the pickers differ only in
				// time of day and the Validating handlers compare times alone.
				timePickerStart.Value	= Normalize(timePickerStart.MinDate, value.First);
				timePickerEnd.Value		= Normalize(timePickerEnd.MinDate, value.Last);
			}
		}

		private static DateTime Normalize(DateTime min, SimpleTime dt)
		{
			return new DateTime(min.Year, min.Month, min.Day, dt.Hour, dt.Minute, dt.Second);
		}

		private void timePickerStart_Validating(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Setting Cancel keeps focus in the picker until the start is no later than the end;
			// equal times pass.
			e.Cancel = timePickerStart.Value > timePickerEnd.Value;
			if(!e.Cancel)
				return;

			ShowToolTip(timePickerStart, "Начальное время больше конечного.");
			timePickerStart.Focus();
		}

		private void timePickerEnd_Validating(object sender, System.ComponentModel.CancelEventArgs e)
		{
			e.Cancel = timePickerStart.Value > timePickerEnd.Value;
			if(!e.Cancel)
				return;

			ShowToolTip(timePickerEnd, "Конечное время меньше начального.");
			timePickerEnd.Focus();
		}

		private void ShowToolTip(Control parent, string message)
		{
			toolTipControl	= parent;
			System.Drawing.Size size		= parent.Size;
			// The balloon points at the picker's centre: for a 72 by 20 picker, at (36, 10).
			System.Drawing.Point position	= new System.Drawing.Point(size.Width / 2, size.Height / 2);
			errorToolTip.Show(message, parent, position);
		}

		private void TimeRangeControl_MouseMove(object sender, MouseEventArgs e)
		{
			if(toolTipControl == null)
				return;

			errorToolTip.Hide(toolTipControl);
			toolTipControl = null;
		}


		/// <summary>
		/// Under Mono the size limits are not scaled with the bounds, so the scaled pickers were cut
		/// at the right, without their up-down buttons.
		/// </summary>
		protected override void ScaleControl(System.Drawing.SizeF factor, BoundsSpecified specified)
		{
			if(Type.GetType("Mono.Runtime") != null && (specified & BoundsSpecified.Size) != 0)
			{
				// With a factor of 1.5, both limits go from 130 by 52 to 195 by 78 before the base
				// call scales the bounds.
				MaximumSize = new System.Drawing.Size((int)Math.Round(MaximumSize.Width * factor.Width), (int)Math.Round(MaximumSize.Height * factor.Height));
				MinimumSize = new System.Drawing.Size((int)Math.Round(MinimumSize.Width * factor.Width), (int)Math.Round(MinimumSize.Height * factor.Height));
			}
			base.ScaleControl(factor, specified);
		}

		#region Component Designer generated code

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
				components.Dispose();

			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.timePickerStart = new System.Windows.Forms.DateTimePicker();
			this.label1 = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.timePickerEnd = new System.Windows.Forms.DateTimePicker();
			this.errorToolTip = new System.Windows.Forms.ToolTip(this.components);
			this.SuspendLayout();
			//
			// timePickerStart
			//
			this.timePickerStart.CustomFormat = "";
			this.timePickerStart.Format = System.Windows.Forms.DateTimePickerFormat.Time;
			this.timePickerStart.Location = new System.Drawing.Point(56, 3);
			this.timePickerStart.Name = "timePickerStart";
			this.timePickerStart.ShowUpDown = true;
			this.timePickerStart.Size = new System.Drawing.Size(72, 20);
			this.timePickerStart.TabIndex = 0;
			this.timePickerStart.Validating += new System.ComponentModel.CancelEventHandler(this.timePickerStart_Validating);
			//
			// label1
			//
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(3, 7);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(47, 13);
			this.label1.TabIndex = 1;
			this.label1.Text = "Начало:";
			//
			// label2
			//
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(3, 36);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(41, 13);
			this.label2.TabIndex = 1;
			this.label2.Text = "Конец:";
			//
			// timePickerEnd
			//
			this.timePickerEnd.CustomFormat = "";
			this.timePickerEnd.Format = System.Windows.Forms.DateTimePickerFormat.Time;
			this.timePickerEnd.Location = new System.Drawing.Point(56, 29);
			this.timePickerEnd.Name = "timePickerEnd";
			this.timePickerEnd.ShowUpDown = true;
			this.timePickerEnd.Size = new System.Drawing.Size(72, 20);
			this.timePickerEnd.TabIndex = 0;
			this.timePickerEnd.Validating += new System.ComponentModel.CancelEventHandler(this.timePickerEnd_Validating);
			//
			// errorToolTip
			//
			this.errorToolTip.AutoPopDelay = 5000;
			this.errorToolTip.InitialDelay = 500;
			this.errorToolTip.IsBalloon = true;
			this.errorToolTip.ReshowDelay = 0;
			this.errorToolTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Error;
			this.errorToolTip.ToolTipTitle = "Ошибка";
			//
			// TimeRangeControl
			//
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(220)))), ((int)(((byte)(192)))));
			this.Controls.Add(this.label2);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.timePickerEnd);
			this.Controls.Add(this.timePickerStart);
			this.MaximumSize = new System.Drawing.Size(130, 52);
			this.MinimumSize = new System.Drawing.Size(130, 52);
			this.Name = "TimeRangeControl";
			this.Size = new System.Drawing.Size(130, 52);
			this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.TimeRangeControl_MouseMove);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
