using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Аргумент события изменения настроек отображения элемента на карте.
    /// </summary>
    public sealed class ClientItemSettingsChangeEventArgs : EventArgs
    {
        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="ClientItemSettingsChangeEventArgs"/>.
        /// </summary>
        public ClientItemSettingsChangeEventArgs()
        {
        }
        #endregion
    }
}
