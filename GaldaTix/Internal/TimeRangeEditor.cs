/*
 * Lets a property grid edit a SimpleTimeRange in a drop-down that holds a TimeRangeControl.
 * EditValue reads an optional title from the property's attributes, shows the drop-down through
 * the editor service, and returns the range read back when it closes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace GaldaTix.Internal
{
	/// <summary>
	/// <see cref="T:System.Drawing.Design.UITypeEditor"/>, позволяющий редактировать <see cref="T:GaldaTix.Internal.SimpleTimeRange"/> в окне дизайнера.
	/// </summary>
	public class TimeRangeEditor : UITypeEditor
	{
		/// <summary>
		/// Открывает редактор  <see cref="T:GaldaTix.Internal.TimeRangeControl"/> в окне Properties.
		/// </summary>
		public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
		{
			IWindowsFormsEditorService editorService = (IWindowsFormsEditorService) provider.GetService(typeof(IWindowsFormsEditorService));
			if(editorService == null)
				return value;

			string title = string.Empty;
			System.ComponentModel.AttributeCollection attributes = context.PropertyDescriptor.Attributes;
			foreach(Attribute attr in attributes)
			{
				// Only an attribute of exactly this type counts, not a subclass, and the first one
				// found wins; without one, the title stays empty.
				if(attr.GetType() != typeof(TimeRangeEditorPropertiesAttribute))
					continue;

				TimeRangeEditorPropertiesAttribute attribute = (TimeRangeEditorPropertiesAttribute)attr;
				title = attribute.Title;
				break;
			}

			using(TimeRangeUI uc = new TimeRangeUI(title, editorService))
			{
				uc.Value = (SimpleTimeRange)value;
				// DropDownControl returns only when the drop-down closes, so the value read next
				// is the edited one.
				editorService.DropDownControl(uc);
				value = uc.Value;
			}

			return value;
		}

		/// <summary>
		/// Указывает выпадающий стиль редактора.
		/// </summary>
		public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
		{
			return UITypeEditorEditStyle.DropDown;
		}

		private sealed class TimeRangeUI : Control
		{	
			private IWindowsFormsEditorService editorService;
			private readonly TimeRangeControl timeRange = new TimeRangeControl();
			private string title;


			public TimeRangeUI(string title, IWindowsFormsEditorService editorService)
			{
				this.title			= title;
				this.editorService	= editorService;
			
				InitializeComponent();
			}

			public SimpleTimeRange Value
			{
				get { return timeRange.Value; }
				set { timeRange.Value = value; }
			}

			/// <summary>
			/// Adds a 5-pixel margin on each side, so a 130 by 52 control gives a 140 by 62
			/// drop-down.
			/// </summary>
			private void InitializeComponent()
			{
				timeRange.Location	= new Point(5, 5);
				this.Size			= new Size(timeRange.Size.Width + 10, timeRange.Size.Height + 10);
				this.BackColor		= timeRange.BackColor;
				this.Controls.Add(timeRange);
			}

			protected override void OnGotFocus(EventArgs e)
			{
				base.OnGotFocus(e);
				// Focus given to the drop-down is passed on to the inner control.
				timeRange.Focus();
			}

			protected override void Dispose(bool disposing)
			{
				this.editorService = null;
				base.Dispose(disposing);
			}
		}
	}
}
