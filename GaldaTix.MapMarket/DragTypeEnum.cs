/*
 * Enumerates six drag kinds, valued 0 to 5 in declaration order.
 */
namespace GaldaTix.MapMarket
{
    internal enum DragTypeEnum
    {
        Auto,

        MList,

        Nakl,

        NaklNewOne,

        NaklNewMany,

        ClientItemUnload
    }
}
