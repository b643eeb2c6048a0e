using System;

using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket
{
    #region Класс MapViewWarehouseItem

    /// <summary>
    /// Класс для отображения склада на карте.
    /// </summary>
    public sealed class MapViewWarehouseItem : MapViewWorkItem
    {
        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="MapViewWarehouseItem"/>.
        /// </summary>
        /// <param name="longLat">Координаты точки склада на карте.</param>
        /// <param name="id">Id склада.</param>
        /// <param name="text">Текст.</param>
        /// <param name="propProxy">Прокси общих параметров отображения.</param>
        public MapViewWarehouseItem(GeoPoint longLat, Int32 id, String text, MapViewClientItemCommonPropertiesProxy propProxy)
            : base(longLat, id, text, propProxy, MapViewItemFilter.WarehouseItem)
        {
        }
        #endregion
    }
    #endregion
}
