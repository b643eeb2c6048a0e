using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Здесь хранятся параметры для `Обновить` метода
    /// </summary>
    [Flags]
    internal enum UpdateWorkTabGridsFlags : uint
    {
        /// <summary>
        /// Each flag must be its own bit; All sets every bit, including ones not yet used.
        /// </summary>
        Transport = 0x00000001,
        Documents = 0x00000002,
        All = uint.MaxValue,
    }
}
