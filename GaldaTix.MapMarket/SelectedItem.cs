/*
 * Immutable record of a selected item's id, row and level, all fixed by the constructor and
 * exposed through read-only properties.
 */
using System;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Выделенный элемент.
    /// </summary>
    sealed class SelectedItem
    {
        #region Поля
        private readonly Int32 id;
        private readonly Int32 row;
        private readonly Int32 level;
        #endregion

        #region Конструктор
        /// <summary>
        /// Stores the values as given, without checking them.
        /// </summary>
        public SelectedItem(Int32 id, Int32 row, Int32 level)
        {
            this.id = id;
            this.row = row;
            this.level = level;
        }
        #endregion

        #region Свойства
        public Int32 Id { get { return id; } }

        public Int32 Row { get { return row; } }

        public Int32 Level { get { return level; } }
        #endregion
    }
}
