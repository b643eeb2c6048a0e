using System;

using GaldaTix.Controls.MapView;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Track
{
    /// <summary>
    /// Описывает точку маршрута OziExplorer.
    /// </summary>
    public sealed class OziRoutePoint
    {
        #region Поля
        /// <summary>
        /// Written out by OziRoute with commas stripped, because commas separate the fields of a
        /// route line.
        /// </summary>
        private readonly String name;
        /// <summary>
        /// Latitude and longitude are written with seven decimals when the route file is saved.
        /// </summary>
        private readonly GeoPoint point;
        #endregion

        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="GaldaTix.MapMarket.Track.OziRoutePoint"/>.
        /// </summary>
        /// <param name="name">Имя точки.</param>
        /// <param name="point">Точка.</param>
        public OziRoutePoint(String name, GeoPoint point)
        {
            // Name is stored as given; null is not rejected here.
            this.name = name;
            this.point = point;
        }
        #endregion

        #region Свойства
        /// <summary>
        /// Геопозиция.
        /// </summary>
        public GeoPoint Point
        {
            get
            {
                return point;
            }
        }

        /// <summary>
        /// Имя точки.
        /// </summary>
        public String Name
        {
            get
            {
                return name;
            }
        }
        #endregion
    }
}
