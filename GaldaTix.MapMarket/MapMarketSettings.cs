namespace GaldaTix.MapMarket {
    using System;
    using System.ComponentModel;
    using System.Drawing;

    using GaldaTix.Internal;

    /// <summary>
    /// Набор настроек MapMarket
    /// </summary>
    public class MapMarketSettings {
        /// <summary>
        /// Объект синхронизации SyncInstance.
        /// </summary>
        private static readonly object SyncInstance = new object();

        /// <summary>
        /// Единственный экземпляр настроек.
        /// </summary>
        private static MapMarketSettings instance;

        /// <summary>
        /// Initializes a new instance of the <see cref="MapMarketSettings"/> class.
        /// </summary>
        private MapMarketSettings() {
            // Subscribing here makes every assignment to any Properties.Settings.Default value
            // trigger a save to disk, so setters below never call Save themselves.
            Properties.Settings.Default.PropertyChanged += Settings_PropertyChanged;
        }

        /// <summary>
        /// Instance object
        /// </summary>
        /// <value>The instance.</value>
        public static MapMarketSettings Instance {
            // Double-checked locking: the outer check avoids taking the lock once the instance
            // exists, the inner check stops two threads that both saw null from creating two
            // instances.
            get {
                if (instance == null) {
                    lock (SyncInstance) {
                        if (instance == null) {
                            instance = new MapMarketSettings();
                        }
                    }
                }

                // Always the same single instance after the first call; its constructor is
                // private, so this is the only way to obtain one.
                return instance;
            }
        }

        #region Запуск MapMarket

        /// <summary>
        /// Gets or sets a value indicating whether to [load last map].
        /// </summary>
        /// <value><c>true</c> if [load last map]; otherwise, <c>false</c>.</value>
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("Загружать последнюю карту")]
        [Description("Загружать последнюю открытую карту")]
        [Category("Запуск MapMarket")]
        public bool LoadLastMap {
            get {
                return Properties.Settings.Default.LoadLastMap;
            }

            set {
                Properties.Settings.Default.LoadLastMap = value;
            }
        }

        /// <summary>
        /// Gets or sets the last map.
        /// </summary>
        /// <value>The last map.</value>
        [DisplayName("Последняя карта")]
        [Description("Последняя открытая карта в MapMarket")]
        [Category("Запуск MapMarket")]
        [ReadOnly(true)]
        public string LastMap {
            get {
                return Properties.Settings.Default.LastMap;
            }

            set {
                Properties.Settings.Default.LastMap = value;
            }
        }

        #endregion

        #region Карта

        /// <summary>
        /// Gets or sets a value indicating whether to [map view best quality draw].
        /// </summary>
        /// <value>
        /// <c>true</c> if [map view best quality draw]; otherwise, <c>false</c>.
        /// </value>
        [DisplayName("Качественное отображение карты")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Description("Изменяет качество отображения карты")]
        [Category("Карта")]
        public bool MapViewBestQualityDraw {
            get {
                // The stored setting name is spelled MapViewBesqQualityDraw; it must match the
                // settings file key, so keep that spelling when renaming this property.
                return Properties.Settings.Default.MapViewBesqQualityDraw;
            }

            set {
                Properties.Settings.Default.MapViewBesqQualityDraw = value;
                // Subscribers to MapViewChange receive the change kind and the new value boxed as
                // object, so they can react without rereading the settings.
                this.RaiseMapViewSettingsChangeEvent(MapViewSettingsChangeType.BestQualityDraw, value);
            }
        }

        #endregion

        #region Партнер

        /// <summary>
        /// Gets or sets the color of the client item foreground.
        /// </summary>
        /// <value>The color of the client item foreground.</value>
        [DisplayName("Цвет текста")]
        [Description("Цвет текста")]
        [Category("Партнер")]
        public Color ClientItemForegroundColor {
            get {
                return Properties.Settings.Default.ClientItemForegroundColor;
            }

            set {
                Properties.Settings.Default.ClientItemForegroundColor = value;
                // All client item appearance setters raise the same argument-less event; listeners
                // must reread every client item setting they use.
                this.RaiseClientItemChange();
            }
        }

        /// <summary>
        /// Цвет фона
        /// </summary>
        [Category("Партнер")]
        [DisplayName("Цвет фона")]
        [Description("Цвет фона")]
        public Color ClientItemBackgroundColor {
            get { return Properties.Settings.Default.ClientItemBackgroundColor; }
            set {
                Properties.Settings.Default.ClientItemBackgroundColor = value;
                RaiseClientItemChange();
            }
        }

        /// <summary>
        /// Gets or sets the color of the client item select.
        /// </summary>
        /// <value>The color of the client item select.</value>
        [DisplayName("Цвет текста выделеного")]
        [Category("Партнер")]
        [Description("Цвет текста выделеного")]
        public Color ClientItemSelectColor {
            get {
                return Properties.Settings.Default.ClientItemSelectColor;
            }

            set {
                Properties.Settings.Default.ClientItemSelectColor = value;
                this.RaiseClientItemChange();
            }
        }

        /// <summary>
        /// Цвет для нераспределенных накладных
        /// </summary>
        [Category("Партнер")]
        [DisplayName("Цвет не распределенной накладной")]
        [Description("Цвет не распределенной накладной")]
        public Color ClientItemWithoutTransportColor {
            get { return Properties.Settings.Default.ClientItemWithoutTransportColor; }

            set {
                Properties.Settings.Default.ClientItemWithoutTransportColor = value;
                RaiseClientItemChange();
            }
        }

        /// <summary>
        /// Gets or sets the client item font.
        /// </summary>
        [Description("")]
        [Category("Партнер")]
        [DisplayName("Шрифт")]
        public Font ClientItemFont {
            get {
                return Properties.Settings.Default.ClientItemFont;
            }

            set {
                Properties.Settings.Default.ClientItemFont = value;
                this.RaiseClientItemChange();
            }
        }

        #endregion

        #region Торговый агент

        /// <summary>
        /// Время работы
        /// </summary>
        [Description("Рабочий день торгового агента")]
        [Editor(typeof(TimeRangeEditor), typeof(System.Drawing.Design.UITypeEditor))]
        [TimeRangeEditorProperties("Рабочий день")]
        [Category("Торговый агент")]
        [DisplayName("Рабочий день")]
        public SimpleTimeRange AgentWorkTime {
            get {
                // When the stored text is missing or unparsable, the working day falls back to
                // 8:00 to 21:00.
                if (!SimpleTimeRange.TryParse(Properties.Settings.Default.AgentWorkTime, out var value)) {
                    value = new SimpleTimeRange(new SimpleTime(8, 0, 0), new SimpleTime(21, 0, 0));
                }

                // The range is rebuilt with seconds forced to zero, for example a stored 08:30:45
                // becomes 08:30:00.
                var first = value.First;
                value = new SimpleTimeRange(
                    new SimpleTime(first.Hour, value.First.Minute, 0), new SimpleTime(value.Last.Hour, value.Last.Minute, 0));
                // The getter writes the normalized text back, which through the PropertyChanged
                // subscription can also save the settings on a read.
                Properties.Settings.Default.AgentWorkTime = value.ToString();
                return value;
            }
            set {
                Properties.Settings.Default.AgentWorkTime = value.ToString();
            }
        }

        #endregion

        #region Закладка Транспорт

        /// <summary>
        /// Gets or sets a value indicating whether [force show transport information about selection].
        /// </summary>
        /// <value>
        /// <c>true</c> if [force show transport information about selection]; otherwise, <c>false</c>.
        /// </value>
        [DisplayName("Всегда показывать информацию о выделенных")]
        [Category("Закладка Транспорт")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Description("Всегда показывать окно в котором отображается информация об выделенных, даже если оно было закрыто")]
        public bool ForceShowTransportInfoOnSelection {
            get {
                return Properties.Settings.Default.ForceShowTransportInfoFormOnSelection;
            }

            set {
                // The value is written only when it differs, so an unchanged assignment does not
                // raise PropertyChanged and does not cause a save.
                if (value != Properties.Settings.Default.ForceShowTransportInfoFormOnSelection) {
                    Properties.Settings.Default.ForceShowTransportInfoFormOnSelection = value;
                }
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether [show transport information].
        /// </summary>
        /// <value><c>true</c> if [show transport information]; otherwise, <c>false</c>.</value>
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Description("Показывать окно в котором отображается информация (вес, объём, и т.п.) об выделенных")]
        [Category("Закладка Транспорт")]
        [DisplayName("Показывать информацию о выделенных")]
        public bool ShowTransportInfo {
            get {
                return Properties.Settings.Default.ShowTransportInfo;
            }

            set {
                if (value != Properties.Settings.Default.ShowTransportInfo) {
                    Properties.Settings.Default.ShowTransportInfo = value;
                }
            }
        }

        /// <summary>
        /// Разрешает выделять распределенные накладные
        /// </summary>
        [Description("Разрешает выделять распределенные накладные на карте")]
        [Category("Закладка Транспорт")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("Выделять распределенные")]
        public bool SelectAllocated {
            get {
                return Properties.Settings.Default.SelectAllocated;
            }

            set {
                Properties.Settings.Default.SelectAllocated = value;
            }
        }

        /// <summary>
        /// Показывает в информации (при отображении обобщенной информации об объектах) количество упаковок и пунктов разгрузки при выделении на карте
        /// </summary>
        [Category("Закладка Транспорт")]
        [DisplayName("Показывать кол-во пунктов разгрузки и упаковок")]
        [Description("Включает отображение количества 'Пунктов разгрузки' и 'Упаковок' при выделении маршрутного листа или накладной в дереве")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        public bool ShowPackAndUnloadCount {
            get {
                return Properties.Settings.Default.ShowPackAndUnloadCount;
            }

            set {
                Properties.Settings.Default.ShowPackAndUnloadCount = value;
            }
        }

        /// <summary>
        /// Цвет для отображения склада источника
        /// </summary>
        [Category("Закладка Транспорт")]
        [DisplayName("Цвет склада источника")]
        [Description("Цвет для отображения склада источника при задании очередности развоза накладных")]
        public Color MainWarehouseColor {
            get {
                return Properties.Settings.Default.MainWarehouseColor;
            }
            set {
                Properties.Settings.Default.MainWarehouseColor = value;
            }
        }

        #endregion

        #region Трек

        /// <summary>
        /// Set, get true if track text color independed of track color
        /// </summary>
        [Category("Трек")]
        [TypeConverter(typeof(BooleanTypeConverter))]
        [DisplayName("Независимый цвет текста")]
        [Description("Цвет текста трека не зависит от цвета самого трека")]
        public bool TrackTextColorIndepended {
            get {
                return Properties.Settings.Default.TrackColorIndepend;
            }

            set {
                Properties.Settings.Default.TrackColorIndepend = value;
            }
        }

        /// <summary>
        /// Gets or sets the color of the track text.
        /// </summary>
        /// <value>The color of the track text.</value>
        [Description("Цвет текста")]
        [Category("Трек")]
        [DisplayName("Цвет текста")]
        public Color TrackTextColor {
            get {
                return Properties.Settings.Default.TrackColor;
            }

            set {
                Properties.Settings.Default.TrackColor = value;
            }
        }

        /// <summary>
        /// Gets or sets the track text font.
        /// </summary>
        /// <value>The track text font.</value>
        [Description("Шрифт текста")]
        [DisplayName("Шрифт текста")]
        [Category("Трек")]
        public Font TrackTextFont {
            get {
                return Properties.Settings.Default.TrackFont;
            }

            set {
                Properties.Settings.Default.TrackFont = value;
            }
        }

        /// <summary>
        /// Толщина линии трека
        /// </summary>
        [DisplayName("Толщина линии")]
        [Description("Толщина линии")]
        [Category("Трек")]
        public int TrackWidth
        {
            get
            {
                return Properties.Settings.Default.TrackWidth;
            }
            set
            {
                Properties.Settings.Default.TrackWidth = value;
            }
        }

        /// <summary>
        /// Интервал времени влияющий на отображении линии между точками в треке
        /// </summary>
        [Description("Интервал времени влияющий на отображении линии между соседними точками трека")]
        [Category("Трек")]
        [DisplayName("Интервал разрыва трека")]
        public TimeSpan TrackSplitInterval {
            get {
                return Properties.Settings.Default.TrackSplitInterval;
            }
            set {
                Properties.Settings.Default.TrackSplitInterval = value;
            }
        }

        /// <summary>
        /// Включает/отключает использование смещения времени, если оно не синхронизированно
        /// </summary>
        [TypeConverter(typeof(BooleanTypeConverter))]
        [Description("Использовать для расчета длины и скорости только координаты")]
        [DisplayName("Аварийный расчёт параметров трека")]
        [Category("Трек")]
        public bool TrackDontUseOffset {
            get {
                return Properties.Settings.Default.TrackDontUseOffset;
            }
            set {
                Properties.Settings.Default.TrackDontUseOffset = value;
            }
        }

        #endregion


        /// <summary>
        /// Обработчики события MapViewChange.
        /// </summary>
        private EventHandler<MapViewSettingsChangeEventArgs> mapViewChange;

        /// <summary>
        /// Gets or sets the <see cref="EventHandler"/> for event MapViewChange.
        /// </summary>
        /// <value>The MapViewChange.</value>
        public event EventHandler<MapViewSettingsChangeEventArgs> MapViewChange {
            add { this.mapViewChange += value; }
            remove { this.mapViewChange -= value; }
        }

        /// <summary>
        /// Обработчики события ClientItemChange.
        /// </summary>
        private EventHandler<ClientItemSettingsChangeEventArgs> clientItemChange;

        /// <summary>
        /// Gets or sets the <see cref="EventHandler"/> for event ClientItemChange.
        /// </summary>
        /// <value>The ClientItemChange.</value>
        public event EventHandler<ClientItemSettingsChangeEventArgs> ClientItemChange {
            add { this.clientItemChange += value; }
            remove { this.clientItemChange -= value; }
        }

        /// <summary>
        /// The finalizer unsubscribes from the static settings event, but as long as that
        /// subscription exists the static event keeps the object reachable, and the singleton is
        /// also held by a static field.
        /// </summary>
        ~MapMarketSettings() {
            Properties.Settings.Default.PropertyChanged -= Settings_PropertyChanged;
        }

        #region Methods methods

        /// <summary>
        /// Сохраняет настройки при их изменении
        /// </summary>
        /// <param name="sender">The <see cref="GaldaTix.MapMarket.Properties.Settings"/> instance containing the event data.</param>
        /// <param name="e">The <see cref="System.ComponentModel.PropertyChangedEventArgs"/> instance containing the event data.</param>
        private static void Settings_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            // Saves all settings on every single property change, so a batch of assignments leads
            // to one save per assignment.
            Properties.Settings.Default.Save();
        }

        /// <summary>
        /// Raises the map view settings change event.
        /// </summary>
        /// <param name="changeType">The type of the change.</param>
        /// <param name="value">The new value.</param>
        private void RaiseMapViewSettingsChangeEvent(MapViewSettingsChangeType changeType, object value) {
            // Handlers are invoked only when at least one is attached.
            if (this.mapViewChange != null) {
                this.mapViewChange(this, new MapViewSettingsChangeEventArgs(changeType, value));
            }
        }

        /// <summary>
        /// Raises the client item change event.
        /// </summary>
        private void RaiseClientItemChange() {
            // The null-conditional call skips raising when no handler is attached.
            this.clientItemChange?.Invoke(this, new ClientItemSettingsChangeEventArgs());
        }

        #endregion
    }
}
