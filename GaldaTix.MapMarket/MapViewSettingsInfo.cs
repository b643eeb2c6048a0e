using System.Drawing;

using GaldaTix.Controls.MapView;

using PaintDotNet;

namespace GaldaTix.MapMarket
{
    /// <summary>
    /// Сервисный класс для сохранения настроек вида карты.
    /// </summary>
    public sealed class MapViewSettingsInfo
    {
        #region Поля
        /// <summary>
        /// Map type that is saved with the view settings.
        /// </summary>
        private readonly MapSource mapSource;
        /// <summary>
        /// Zoom factor that is restored together with the centre point.
        /// </summary>
        private readonly ScaleFactor zoomFactor;
        /// <summary>
        /// Centre of the map in pixel coordinates, not a geographic point.
        /// </summary>
        private readonly Point centerMap;
        #endregion

        #region Конструктор

        /// <summary>
        /// Конструктор класса <see cref="GaldaTix.MapMarket.MapViewSettingsInfo"/>.
        /// </summary>
        /// <param name="mapSource">Тип карты.</param>
        /// <param name="zoomFactor">Фактор приближения.</param>
        /// <param name="centerMap">Центральная точка карты.</param>
        public MapViewSettingsInfo(MapSource mapSource, ScaleFactor zoomFactor, Point centerMap)
        {
            this.mapSource = mapSource;
            this.zoomFactor = zoomFactor;
            this.centerMap = centerMap;
        }
        #endregion

        #region Свойства

        /// <summary>
        /// Тип карты.
        /// </summary>
        public MapSource MapSource { get { return mapSource; } }

        /// <summary>
        /// Фактор приближения.
        /// </summary>
        public ScaleFactor ZoomFactor { get { return zoomFactor; } }

        /// <summary>
        /// Центральная точка карты.
        /// </summary>
        public Point CenterMap { get { return centerMap; } }
        #endregion
    }
}
