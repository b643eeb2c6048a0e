/*
 * A property-grid drop-down editor for DateTime values that shows only the time. EditValue gets
 * the editor service and seeds a TimeUI, which wraps an up-down time picker, with the current
 * value. It then blocks in DropDownControl until the drop-down closes and returns the picker's
 * value. Enter in the picker closes the drop-down through the stored service, and PaintValue draws
 * the value in the grid as HH:mm:ss.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace GaldaTix.Internal
{
	public class TimeEditor : UITypeEditor
  {
		private class TimeUI : Control
		{
			readonly DateTimePicker timePicker = new DateTimePicker();
			IWindowsFormsEditorService currentEditorService;
			DateTime value;

			public TimeUI()
			{
				InitializeComponent();
			}
			
			public void Start(IWindowsFormsEditorService editorService, DateTime value)
			{
				currentEditorService = editorService;
				this.value = value;
				timePicker.Value = value;
			}
			
			public void End()
			{
				currentEditorService = null;
			}

			public DateTime Value
			{
				get
				{
					return timePicker.Value;
				}
			}

			void InitializeComponent()
			{
				timePicker.Format = DateTimePickerFormat.Time;
				timePicker.ShowUpDown = true;
				timePicker.KeyDown += TimePickerKeyDown;
				timePicker.Resize += TimePickerResize;
				timePicker.Size = new Size(70, 20);
				Controls.Add(timePicker);
			}

			/// <summary>
			/// Keeps the host control the same size as the picker, so the drop-down fits it
			/// exactly.
			/// </summary>
			void TimePickerResize(object sender, EventArgs e)
			{
				Size = timePicker.Size;
			}

			/// <summary>
			/// Passes focus to the picker, so typing goes to it as soon as the drop-down opens.
			/// </summary>
			protected override void OnGotFocus(EventArgs e)
			{
				base.OnGotFocus(e);
				timePicker.Focus();
			}

			void TimePickerKeyDown(object sender, KeyEventArgs e)
			{
				// KeyData includes modifiers, so only an unmodified Enter closes the drop-down.
				if (e.KeyData == Keys.Return) {
					currentEditorService.CloseDropDown();
				}
			}
		}

		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			// Without a provider or an editor service, the value comes back unchanged.
			if (provider == null) {
				return value;
			}

			IWindowsFormsEditorService edSvc = (IWindowsFormsEditorService) provider.GetService(typeof(IWindowsFormsEditorService));
			if (edSvc == null) {
				return value;
			}

			using (TimeUI timeUI = new TimeUI()) {
				// The incoming value must be a DateTime; otherwise the cast throws.
				timeUI.Start(edSvc, (DateTime)value);
				edSvc.DropDownControl(timeUI);
				value = timeUI.Value;
				timeUI.End();
			}

			return value;
		}

		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		public override bool GetPaintValueSupported(ITypeDescriptorContext context)
		{
			return true;
		}

		public override bool IsDropDownResizable
		{
			get
			{
				return false;
			}
		}

		public override void PaintValue(PaintValueEventArgs e)
		{
			string str = ((DateTime) e.Value).ToString("HH:mm:ss");
			ITypeDescriptorContext context = e.Context;
			Control control = (context.Instance as Control);
			// Uses the edited control's font when the instance is a Control; otherwise it uses
			// 9-point Arial.
			Font font = (control == null) ? new Font("Arial", 9f) : control.Font;
			SolidBrush brush = new SolidBrush(SystemColors.WindowText);
			try
			{
				e.Graphics.DrawString(str, font, brush, 0f, 0f);
			}
			finally
			{
				if (brush != null)
				{
					brush.Dispose();
				}
			}
		}
  }
}
