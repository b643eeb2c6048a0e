using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Аргумент события изменения настроек вида карты.
    /// </summary>
    public class MapViewSettingsChangeEventArgs:EventArgs
    {
        #region Private Fields
        /// <summary>
        /// Tells the handler how Value should be read.
        /// </summary>
        private readonly MapViewSettingsChangeType changeType;
        /// <summary>
        /// Extra data; its type depends on ChangeType.
        /// </summary>
        private readonly Object value;
        #endregion

        /// <summary>
        /// Конструктор класса <see cref="MapViewSettingsChangeEventArgs"/>.
        /// </summary>
        /// <param name="changeType">Тип изменений.</param>
        /// <param name="value">Дополнительная информация.</param>
        public MapViewSettingsChangeEventArgs(MapViewSettingsChangeType changeType, Object value)
        {
            this.changeType = changeType;
            this.value = value;
        }

        #region Свойства
        /// <summary>
        /// Позволяет получить тип изменений.
        /// </summary>
        public MapViewSettingsChangeType ChangeType { get { return changeType; } }

        /// <summary>
        /// Позволяет получить дополнительную информацию.
        /// </summary>
        public Object Value { get { return value; } }
        #endregion
    }
}
