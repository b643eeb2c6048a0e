using System;
using System.Drawing;
using System.Windows.Forms;

using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket
{
    #region Классы MapViewWorkItem и MapViewTransportItem
    
    /// <summary>
    /// Базовый класс для отображения позиции клиента на карте.
    /// </summary>
    public class MapViewWorkItem : MapViewItem
    {
        #region Private Fields
        private Boolean disposed;
        private readonly Int32 id;
        private readonly MapViewClientItemTransportData transportData;

        private String text;
        private readonly MapViewClientItemCommonPropertiesProxy propProxy;
        private MapViewClientItemDrawMode viewMode;
        private Size drawSize;
        private Size selectSize;
       

        private Boolean isIamDrag;
        private Boolean isIamDrop;
        #endregion

        #region Constructor
        /// <summary>
        /// Конструктор класса <see cref="MapViewWorkItem"/>.
        /// </summary>
        /// <param name="longLat">Координаты точки на карте.</param>
        /// <param name="id">Id элемента.</param>
        /// <param name="text">Текст.</param>
        /// <param name="propProxy">Прокси общих параметров отображения.</param>
        /// <param name="filter">Фильтр.</param>
        public MapViewWorkItem(GeoPoint longLat, Int32 id, String text, MapViewClientItemCommonPropertiesProxy propProxy,
            Int32 filter)
            : base(longLat, filter)
        {
            this.id = id;
            // Surrounding spaces are trimmed and one pass halves runs of spaces, so "a    b"
            // becomes "a  b" and not "a b".
            this.text = text.Trim().Replace("  ", " ");
            this.propProxy = propProxy;
            viewMode = MapViewClientItemDrawMode.CrossAndText;
            // Changes to the assigned transport raise the same changing and changed events as the
            // item's own properties, so the map redraws.
            transportData = new MapViewClientItemTransportData(RaiseItemPropertyChangingEvent,
                RaiseItemPropertyChangeEvent);
        }
        #endregion

        #region Методы

        /// <summary>
        /// Освобождает ресурсы, занятые текущим экземпляром.
        /// </summary>
        /// <param name="disposing">
        /// Определяет, освобождаются ли также управляемые ресурсы.
        /// </param>
        protected override void Dispose(Boolean disposing)
        {
            // Repeated Dispose calls must reach the base only once.
            if (disposed)
            {
                return;
            }

            disposed = true;
            base.Dispose(disposing);
        }
        #endregion

        #region Свойства

        /// <summary>
        /// Возвращает транспорт, назначенный данной точке.
        /// </summary>
        public MapViewClientItemTransportData TransportData { get { return transportData; } }

        /// <summary>
        /// Геттер/сеттер вида отображения.
        /// </summary>
        public MapViewClientItemDrawMode DrawMode
        {
            get
            {
                return viewMode;
            }
            set
            {
                // Changing is raised before the value changes and changed after Measure, so
                // listeners see the old bounds and then the new ones.
                RaiseItemPropertyChangingEvent();
                viewMode = value;
                Measure();
                RaiseItemPropertyChangeEvent();
            }
        }

        /// <summary>
        /// Позволяет получить id элемента.
        /// </summary>
        public Int32 Id { get { return id; } }

        /// <summary>
        /// Геттер/сеттер текста.
        /// </summary>
        public String Text
        {
            get
            {
                return text;
            }
            set
            {
                RaiseItemPropertyChangingEvent();
                // Null becomes an empty string so that measuring and drawing never get null text.
                text = value == null ? "" : value.Trim().Replace("  ", " ");
                Measure();
                RaiseItemPropertyChangeEvent();
            }
        }

        /// <summary>
        /// Флаг "Перетаскивается".
        /// </summary>
        public Boolean IsIamDrag
        {
            get
            {
                return isIamDrag;
            }
            set
            {
                RaiseItemPropertyChangingEvent();
                isIamDrag = value;
                RaiseItemPropertyChangeEvent();
            }
        }

        /// <summary>
        /// Флаг "На него перетаскивается".
        /// </summary>
        public Boolean IsIamDrop
        {
            get
            {
                return isIamDrop;
            }
            set
            {
                RaiseItemPropertyChangingEvent();
                isIamDrop = value;
                RaiseItemPropertyChangeEvent();
            }
        }
        #endregion

        #region Private properties
        /// <summary>
        /// Вернуть общие параметры.
        /// </summary>
        private MapViewClientItemCommonProperties Common
        {
            get
            {
                return propProxy.Properties;
            }
        }
        #endregion



        /// <summary>
        /// Получить хеш код.
        /// </summary>
        /// <returns>Хеш.</returns>
        protected override int GetHashCodeImpl()
        {
            // The hash is the id alone, so two items with the same id hash the same whatever their
            // position.
            return id;
        }

        #region Overrides
        /// <summary>
        /// Получает расстояние от левого верхнего угла до выделения объекта в пикселах.
        /// </summary>
        public override Point OffsetBounds
        {
            get
            {
                // Matches the 20 by 20 selection size, so the marker is centred on the map point.
                return new Point(-(10), -(10));
            }
        }

        /// <summary>
        /// Отрисовка позиции.
        /// </summary>
        /// <param name="g">Поверхность.</param>
        /// <param name="point">Точка в клиентских координатах.</param>
        protected override void Draw(Graphics g, Point point)
        {
            var longLat=LongLat;
            // Zero longitude and latitude are taken as "no coordinates", and such points are not
            // drawn.
            if ((longLat.Long==0 && longLat.Lat==0) || !Visible)
            {
                return;
            }

            var wps = (Selected || IsIamDrop) ? Common.SelectedPen : Common.ForePen;
            var wpb = (Selected || IsIamDrop) ? Common.SelectedBrush : Common.ForeBrush;

            DrawCore(g, point, wps, wpb);
        }

        /// <summary>
        /// Отрисовка позиции.
        /// </summary>
        /// <param name="g">Поверхность.</param>
        /// <param name="point">Точка в клиентских координатах.</param>
        /// <param name="pen">Выделенное перо.</param>
        /// <param name="brush">Выделенная кисть.</param>
        protected virtual void DrawCore(Graphics g, Point point, Pen pen, Brush brush)
        {
            // Every mode except CrossAndText draws the transport circle without text and returns.
            if(viewMode!=MapViewClientItemDrawMode.CrossAndText)
            {
                DrawTransportData(g, point, pen);
                return;
            }

            Int32 x1 = point.X + SelectSize.Width;
            Int32 y1 = point.Y + SelectSize.Height;
            g.DrawLine(pen, point.X, point.Y, x1, y1);
            g.DrawLine(pen, x1, point.Y, point.X, y1);

            //background
            g.DrawString(text, Common.Font, Common.BackgroundBrush, x1 - 1, y1 - 1);
            g.DrawString(text, Common.Font, Common.BackgroundBrush, x1 + 1, y1 + 1);
            g.DrawString(text, Common.Font, brush, x1, y1);
        }

        private void DrawTransportData(Graphics g, Point point, Pen pen)
        {
            var rectangle = new Rectangle(point, SelectSize);
            // While the item is being dragged, only the outline is drawn, without sectors.
            if(!isIamDrag && (TransportData.TransportCount!=0 || TransportData.NaklCount!=0))
            {
                const float FullSize=360F;
                // A point that also has free waybills gets one more equal sector, filled last with
                // the colour of waybills without transport; for example 3 vehicles plus waybills
                // gives 4 parts of 90 degrees each, and waybills alone fill the whole circle.
                Int32 partCount = TransportData.TransportCount + (TransportData.NaklCount==0 ? 0 : 1);
                float curSize = FullSize / partCount;
                float curAngle = 0;
                // Sectors are filled in the order the colours are listed, starting at 0 degrees.
                foreach (Int32 color in TransportData.TransportsColor)
                {
                    using (var b = new SolidBrush(Color.FromArgb(color)))
                    {
                        g.FillPie(b, rectangle, curAngle, curSize);
                    }

                    curAngle += curSize;
                }

                if (TransportData.NaklCount!=0)
                {
                    g.FillPie(Common.WithoutTransportBrush, rectangle, curAngle, curSize);
                }
            }
            g.DrawEllipse(pen, rectangle);
        }

        /// <summary>
        /// Мерка элемента.
        /// </summary>
        /// <param name="g">Рисовальщик.</param>
        protected override void Measure(Graphics g)
        {
            // The marker is always 20 by 20 pixels; the text size gets 2 pixels of padding for the
            // halo.
            selectSize = new Size(20, 20);
            var strSize = g.MeasureString(text, Common.Font).ToSize()+ new Size(2, 2);
            drawSize = strSize + selectSize;
        }

        /// <summary>
        /// Получает размер рисовки объекта в пикселах.
        /// </summary>
        public override Size DrawSize
        {
            get
            {
                // Only CrossAndText mode takes the space of the text too.
                return viewMode != MapViewClientItemDrawMode.CrossAndText ? SelectSize : drawSize;
            }
        }

        /// <summary>
        /// Получает размер выделения объекта в пикселах.
        /// </summary>
        public override Size SelectSize
        {
            get
            {
                return selectSize;
            }
        }

        #endregion
    }
    #endregion
}
