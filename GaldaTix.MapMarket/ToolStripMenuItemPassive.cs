/*
 * A menu item that can never be selected and ignores double clicks, so it acts as passive text.
 */
using System.Windows.Forms;

namespace GaldaTix.MapMarket
{
	internal sealed class ToolStripMenuItemPassive : ToolStripMenuItem
	{
		public override bool CanSelect { get { return false; } }

		public ToolStripMenuItemPassive(string text)
			: base(text)
		{
			DoubleClickEnabled = false;
		}
	}
}
