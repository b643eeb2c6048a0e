/*
 * The two kinds of change a list with events can report.
 */
namespace GaldaTix.Internal.Collections
{
	public enum ListWithEventsChangeAction
	{
		Added,
		Remove
	}
}
