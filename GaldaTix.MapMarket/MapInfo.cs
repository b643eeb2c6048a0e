using System;

using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Информация о карте.
    /// </summary>
    public class MapInfo
    {
        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="MapInfo"/>.
        /// </summary>
        /// <param name="order">Порядковый номер.</param>
        /// <param name="map">Данные о карте.</param>
        /// <param name="active">Активная карта.</param>
        public MapInfo(Int32 order, MapFile map, Boolean active)
        {
            // Order is the sequence number of the map in the list.
            Order = order;
            Map = map;
            // Marks the active map; nothing here keeps only one map active.
            Active = active;
        }
        #endregion

        #region Свойства
        /// <summary>
        /// Порядковый номер.
        /// </summary>
        public Int32 Order { get; set; }
        
        /// <summary>
        /// Активная карта.
        /// </summary>
        public Boolean Active { get; set; }

        /// <summary>
        /// Данные о карте.
        /// </summary>
        public MapFile Map { get; set; }
        #endregion
    }
}
