using System;
using System.Windows.Forms;
using System.Drawing;

namespace GaldaTix.Controls
{
	/// <summary>
	/// 'Select all / Deselect all' button holder.
	/// </summary>
	public partial class SelectDeselect : UserControl
	{
		private const int SelectDeselectHeight = 10;

		/// <summary>
		/// Creates the control; its height is kept at 10 and both buttons share the width in the resize event.
		/// </summary>
		public SelectDeselect()
		{
			InitializeComponent();
		}

		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			// Height is forced to 10 on every resize. If that changes the height, Resize fires
			// again and the second pass settles.
			this.Height = SelectDeselectHeight;
			// The halves are integers: width 151 gives two 75-pixel buttons, with white at x 75
			// and one column left over.
			int w = this.Width / 2;
			btnBlack.Width = w;
			btnWhite.Width = w;
			btnWhite.Location = new Point(btnBlack.Location.X + w, btnWhite.Location.Y);
		}

		/// <summary>
		/// Under Mono the form scales only the location of a control that scaled itself when created
		/// (before the form set its designed size), so the anchored strip stopped short of the right
		/// edge. The size is scaled with the location.
		/// </summary>
		protected override void ScaleControl(SizeF factor, BoundsSpecified specified)
		{
			if(Type.GetType("Mono.Runtime") != null && specified == BoundsSpecified.Location)
				specified = BoundsSpecified.All;
			base.ScaleControl(factor, specified);
		}

		public event EventHandler<SelectDeselectButtonClickEventAgrs> ButtonClick;

		private void btnBlack_Click(object sender, EventArgs e)
		{
			// Black selects all and white deselects all.
			RaiseButtonClickEvent(SelectDeselectButtonClickType.SelectAll);
		}

		private void btnWhite_Click(object sender, EventArgs e)
		{
			RaiseButtonClickEvent(SelectDeselectButtonClickType.DeselectAll);
		}

		private void RaiseButtonClickEvent(SelectDeselectButtonClickType clickType)
		{
			// With no subscribers, a click does nothing.
			if(ButtonClick != null)
				ButtonClick(this, new SelectDeselectButtonClickEventAgrs(clickType));
		}		
	}

	public class SelectDeselectButtonClickEventAgrs : EventArgs
	{
		public SelectDeselectButtonClickType ClickType { get; private set; }

		public SelectDeselectButtonClickEventAgrs(SelectDeselectButtonClickType clickType)
		{
			ClickType = clickType;
		}
	}
}
