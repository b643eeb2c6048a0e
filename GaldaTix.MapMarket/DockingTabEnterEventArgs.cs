using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Аргументы события "Вошли на вкладку".
    /// </summary>
    public sealed class DockingTabEnterEventArgs : EventArgs
    {
        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="DockingTabEnterEventArgs"/>.
        /// </summary>
        public DockingTabEnterEventArgs()
        {
        }
        #endregion
    }
}
