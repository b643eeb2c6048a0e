/*
 * Represents one GPS source, either an agent or a vehicle, as a table row that carries either a
 * recorded track or a single current position for the map. Each of the two internal constructors
 * builds one kind of map object. Both chain to a private constructor that checks the source
 * matches its declared type and subscribes to the source's property changes. Color and display
 * name are read live from the underlying Agent or Transport. A color change on the source is
 * copied onto the track and raised again as a "Цвет" change on this item.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
    public class GpsSource : TableItem
    {
        private bool @checked;

        [Browsable(false)]
        public DateTime Time { get; private set; }

        [Browsable(false)]
        public MapViewTrack Track { get; private set; }

        [Browsable(false)]
        public IList<MapViewClientItem> LiveClientItems { get; private set; }

        [DisplayName("Длина трека")]
        [ReadOnly(true)]
        public string TrackLength { get; private set; }

        [DisplayName("Средняя скорость")]
        [ReadOnly(true)]
        public string AvgSpeed { get; private set; }

        [DisplayName("Максимальная скорость")]
        [ReadOnly(true)]
        public string MaxSpeed { get; private set; }

        [Browsable(false)]
        public MapViewGpsItem GpsItem { get; private set; }

        [ReadOnly(true)]
        [DisplayName("Время")]
        public string TimeObserve
        {
            get { return Utils.DateTimeToString(Time); }
        }

        [DisplayName("Тип источника")]
        [ReadOnly(true)]
        public GpsSourceType SourceType { get; internal set; }

        [Browsable(false)]
        public TableItem Source { get; internal set; }

        [ReadOnly(true)]
        public int Код
        {
            get { return Id; }
        }

        [DisplayName("Активный")]
        public bool Checked
        {
            get { return @checked; }
            set
            {
                // Setting the same value raises nothing.
                if (@checked == value)
                    return;

                @checked = value;
                NotifyPropertyChanged("Активный");
            }
        }

        [ReadOnly(true)]
        public Color Цвет
        {
            get 
            {
                // Any type other than Агент is read as a Transport.
                if (SourceType == GpsSourceType.Агент)
                    return (Source as Agent).Цвет;
                
                return (Source as Transport).Цветовой_код;
            }
        }


        [ReadOnly(true)]
        public string Источник
        {
            get
            {
                // Shows the agent's full name for an agent source and the vehicle number for any
                // other.
                if (SourceType == GpsSourceType.Агент)
                    return (Source as Agent).Фио_агента;

                return (Source as Transport).Номер_транспорта;
            }
        }

        [ReadOnly(true)]
        [DisplayName("Начальное время")]
        public string StartTime
        {
            get 
            { 
                // Without a track or its points, StartTime shows DateTime.MinValue and EndTime shows
                // DateTime.MaxValue.
                return Utils.DateTimeToString((Track != null && Track.Count != 0) ? Track[0].Time : DateTime.MinValue); 
            }
        }

        [ReadOnly(true)]
        [DisplayName("Конечное время")]
        public string EndTime
        {
            get
            {
                return Utils.DateTimeToString((Track != null && Track.Count != 0) ? Track[Track.Count - 1].Time : DateTime.MaxValue);
            }
        }

        /// <summary>
        /// Track variant: builds the track from the points and keeps the prepared length and speed
        /// texts as given.
        /// </summary>
        internal GpsSource(DateTime time, TableItem source, GpsSourceType sourceType,
            IEnumerable<MapViewTrackPoint> points, string trackLength, string avgSpeed, string maxSpeed, IList<MapViewClientItem> liveClientItem)
            : this(time, source, sourceType)
        {
            // The track starts hidden, without caps or text. Its color can come from Цвет here
            // because the chained constructor has already set Source and SourceType.
            Track = new MapViewTrack(points)
            {
                ShowText = false, 
                ShowStartCap = false, 
                ShowEndCap = false,
                Visible = false,
                Color = Цвет, 
                Font = MapMarketSettings.Instance.TrackTextFont,
                TexColorIndepended = MapMarketSettings.Instance.TrackTextColorIndepended,
                TextColor = MapMarketSettings.Instance.TrackTextColor,
                Width = MapMarketSettings.Instance.TrackWidth,
                DetectInterval = true, 
                SplitInterval = MapMarketSettings.Instance.TrackSplitInterval
            };

            TrackLength = trackLength;
            AvgSpeed = avgSpeed;
            MaxSpeed = maxSpeed;

            LiveClientItems = liveClientItem;
        }

        /// <summary>
        /// Position variant: creates a hidden map marker that refers back to this item.
        /// </summary>
        internal GpsSource(DateTime time, TableItem source, GpsSourceType sourceType, GeoPoint position)
            : this(time, source, sourceType)
        {
            GpsItem = new MapViewGpsItem(position, this, MapViewItemFilter.GpsItem) { Visible = false };
        }

        private GpsSource(DateTime time, TableItem source, GpsSourceType sourceType)
            : base(source.Id)
        {
            if (source == null)
                throw new ArgumentNullException("source");

            Time = time;

            var agent = source as Agent;
            var transport = source as Transport;
            // An Агент type needs an Agent source and a Транспорт type needs a Transport source; a
            // mismatch throws.
            if ((sourceType == GpsSourceType.Агент && agent == null) ||
                (sourceType == GpsSourceType.Транспорт && transport == null))
                throw new ArgumentException("'sourceType' not correspond to 'source'");

            Source = source;
            SourceType = sourceType;

            // подпишемся на изменения, чтобы менять цвет
            if (SourceType == GpsSourceType.Агент)
                (Source as Agent).PropertyChanged += Source_PropertyChanged;
            else
                (Source as Transport).PropertyChanged += Source_PropertyChanged;
        }

        /// <summary>
        /// Only "Цвет" from an Agent or "Цветовой код" from a Transport is acted on; a null or
        /// empty name is ignored.
        /// </summary>
        private void Source_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (string.IsNullOrEmpty(e.PropertyName) ||
                (e.PropertyName != "Цвет" && e.PropertyName != "Цветовой код"))
                return;

            // A position-only item has no track, so in that case only the notification is raised.
            if (Track != null)
                Track.Color = Цвет;

            NotifyPropertyChanged("Цвет");
        }
    }
}
