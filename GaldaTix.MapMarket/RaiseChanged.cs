/*
 * Delegate type for a callback that takes no arguments and returns nothing.
 */
namespace GaldaTix.MapMarket
{
    public delegate void RaiseChanged();
}
