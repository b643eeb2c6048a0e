/*
 * The two bulk actions a select/deselect button click can ask for.
 */
namespace GaldaTix.Controls
{
	public enum SelectDeselectButtonClickType
	{
		SelectAll,
		DeselectAll
	}
}
