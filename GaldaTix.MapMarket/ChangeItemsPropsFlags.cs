using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Здесь хранятся параметры для `Изменить MapView свойства`  метода
    /// </summary>
    [Flags]
    internal enum ChangeItemsPropsFlags : uint
    {
        /// <summary>
        /// Separate bits so both flags can be combined; All sets every bit.
        /// </summary>
        Visibility = 0x00000001,
        ViewMode = 0x00000002,
        All = uint.MaxValue,
    }
}
