/*
 * Keeps a bindable list of GPS sources, agents or vehicles, and mirrors it onto a shared MapView
 * in one of two modes: tracks over a date range, or today's latest positions, re-read by a
 * one-second timer. Each mode has its own cache of loaded sources, so switching mode or fill kind
 * mostly re-filters and re-shows cached data instead of querying again. Fill removes the mode's
 * old map objects, queries the database, adds the new ones, rebuilds the list and applies
 * visibility from the checked sources. Checking an item moves it between the checked and unchecked
 * sets and updates the map at once.
 */
namespace GaldaTix.MapMarket.Market {
    using System;
    using System.Data;
    using System.Collections;
    using System.Data.SqlClient;
    using System.Windows.Forms;
    using System.ComponentModel;
    using System.Collections.Generic;
    using GaldaTix.Controls.MapView;
    using GaldaTix.Internal;

	
	#region GpsSourceTable class
	public class GpsSourceTable : Table<GpsSource> {
        /// <summary>
        /// Per-mode cache: AllItems holds every source the mode loaded, while the checked and
        /// unchecked lists hold only those in the binding list for the current fill type, split by
        /// their Checked flag.
        /// </summary>
        private sealed class SourceData {
            private readonly List<GpsSource> checkedSource = new List<GpsSource>();
            private readonly List<GpsSource> uncheckedSource = new List<GpsSource>();

            public List<GpsSource> CheckedSource {
                get { return checkedSource; }
            }

            public List<GpsSource> UncheckedSource {
                get { return uncheckedSource; }
            }

            /// <summary>
            /// Stays null until the mode's first fill, which LoadDataIfNeed uses as the sign that
            /// nothing is cached yet.
            /// </summary>
            public GpsSource[] AllItems {
                get; set;
            }
        }

        /// <summary>
        /// One cache per data type, so a switch back to a loaded mode reuses its sources without a
        /// query.
        /// </summary>
        private readonly SourceData tracksData = new SourceData();
        private readonly SourceData observeData = new SourceData();
        private readonly MapView mapView;
        /// <summary>
        /// Route lists of all vehicles from the last transport track fill; FillTransportTracks
        /// empties it, GetTransportMList appends to it and GetClientMLists reads it.
        /// </summary>
        private readonly List<DocMList> docMLists = new List<DocMList>();

        #region Parameters

        private GpsSourceFillType fillType;

        /// <summary> The last Fill failed (its error was shown). </summary>
        public bool FillFailed { get; private set; }
        private readonly AgentTable baseAgent;
        private readonly TransportTable baseTransport;
        /// <summary>
        /// Client map items by client code, passed in by the caller; GetTransportMList colours
        /// these items in place rather than creating new ones.
        /// </summary>
        private readonly Dictionary<int, MapViewClientItem> clientIdToClientItem;
        private DateTime startDate;
        private DateTime endDate;
        private GpsSourceDataType dataType;
        /// <summary>
        /// Points at tracksData or observeData, whichever matches dataType; every fill and
        /// visibility step works through it.
        /// </summary>
        private SourceData data;
        private readonly Timer refreshGpsItemsTimer;

        #endregion Parameters

        public GpsSourceTable(MarketDB marketDb,
            MapView mapView,
            AgentTable baseAgent,
            TransportTable baseTransport,
            GpsSourceDataType dataType,
            GpsSourceFillType fillType,
            DateTime startDate,
            DateTime endDate,
            Dictionary<int, MapViewClientItem> clientIdToClientItem)
            : base(marketDb, "Gps source", false) {
            this.mapView = mapView;
            this.baseAgent = baseAgent;
            this.baseTransport = baseTransport;
            this.clientIdToClientItem = clientIdToClientItem;
            this.dataType = dataType;
            this.fillType = fillType;
            this.startDate = startDate;
            this.endDate = endDate;

            // An unknown data type throws here, before any map or timer work.
            switch(this.dataType) {
                case GpsSourceDataType.Tracks:
                    data = tracksData;
                    break;
                case GpsSourceDataType.Observe:
                    data = observeData;
                    break;
                default:
                    throw new ArgumentOutOfRangeException("dataType");
            }

            // A Windows Forms timer, so its Tick runs on the UI thread; it starts off with a
            // one-second interval, and a positions fill that gets a result turns it on.
            this.refreshGpsItemsTimer = new Timer() {
                Enabled = false,
                Interval = (int) new TimeSpan(0, 0, 1).TotalMilliseconds
            };

            this.refreshGpsItemsTimer.Tick += RefreshGpsItemsTimer_Tick;

            // Loads the data at once, so the map and database must be usable when the constructor
            // runs; the map shows this data type's filter (a reload of positions leaves it as it is).
            UpdateMapViewItemFilter();
            Refresh();
        }

        /// <summary>
        /// Replaces every map filter: client items in tracks mode, GPS items otherwise.
        /// </summary>
        private void UpdateMapViewItemFilter() {
            mapView.ClearFilter();
            mapView.AddFilter(dataType == GpsSourceDataType.Tracks ? MapViewItemFilter.ClientItem : MapViewItemFilter.GpsItem);
        }

        private void ReloadMapViewTransportData() {
            // Only transport tracks colour client items, so any other mode or fill type does
            // nothing.
            if(dataType != GpsSourceDataType.Tracks || fillType != GpsSourceFillType.Транспорт) return;

            mapView.BeginUpdate();
            
            // Hides every item and clears its transport colours, so the colours below are rebuilt
            // from the cached vehicles alone.
            ResetAllMapViewItems();

            foreach(GpsSource source in data.AllItems) {
                // The cached sources may be the agents' (the kind switched without a reload).
                if(source.LiveClientItems == null || source.SourceType != GpsSourceType.Транспорт) continue;

                Transport transport = (Transport) source.Source;

                foreach(MapViewClientItem item in source.LiveClientItems) {
                    // A client visited by several vehicles gets one AddTransport call per vehicle,
                    // in the pie draw mode.
                    item.DrawMode = MapViewClientItemDrawMode.Pie;
                    item.DataType = MapViewClientDataType.Transport;
                    item.TransportData.AddTransport(transport.Код_транспорта, transport.Цветовой_код);
                }
            }

            mapView.EndUpdate();
        }

        protected override void Fill() {
            mapView.BeginUpdate();

            // Reset on each run, so FillFailed reports only the latest load.
            FillFailed = false;
            try {
                // Each mode removes its old map objects, then queries, then adds the new ones; the
                // removal needs the previous AllItems, so it must come before the query step
                // overwrites it.
                switch(dataType) {
                    case GpsSourceDataType.Tracks:
                        ClearTracks();
                        FillTracks();
                        LoadTracks();
                        break;
                    case GpsSourceDataType.Observe:
                        ClearObserveItems();
                        FillObserveItems();
                        LoadObserveItems();
                        break;
                    default:
                        throw new ArgumentOutOfRangeException("dataType");
                }
            }
            catch(Exception exception) {
                FillFailed = true;
                ErrorBox.Show(exception, "Не могу загрузить треки");
            }

            // If the load failed before AllItems was first set, it starts as an empty array here.
            if(data.AllItems == null) data.AllItems = new GpsSource[0];
            FillBindingList();

            UpdateGpsSourceDataVisibility();

            mapView.EndUpdate();
        }

        private void LoadTracks() {
            foreach(GpsSource source in data.AllItems) {
                mapView.Tracks.Add(source.Track);
            }
        }

        private void LoadObserveItems() {
            foreach(GpsSource source in data.AllItems) {
                mapView.Items.Add(source.GpsItem);
            }
        }

        private void UpdateGpsSourceDataVisibility() {
            mapView.BeginUpdate();

            IEnumerable<GpsSource> showItems, hideItes;

            // In positions mode with nothing checked every listed source is shown; tracks mode
            // with nothing checked shows none.
            if(data.CheckedSource.Count == 0 && DataType == GpsSourceDataType.Observe) {
                showItems = data.UncheckedSource;
                hideItes = data.CheckedSource;
            } else {
                showItems = data.CheckedSource;
                hideItes = data.UncheckedSource;
            }

            if(DataType == GpsSourceDataType.Tracks) {
                // Hiding comes before showing because one client item can sit in the lists of both
                // a checked and an unchecked vehicle; the later show leaves it visible.
                SetTracksVisibility(hideItes, false);
                SetTracksVisibility(showItems, true);
            } else {
                SetObserveItemsVisibility(hideItes, false);
                SetObserveItemsVisibility(showItems, true);
            }

            mapView.EndUpdate();
        }

        private static void SetObserveItemsVisibility(IEnumerable<GpsSource> source, bool visible) {
            foreach(GpsSource temp in source) {
                temp.GpsItem.Visible = visible;
            }
        }

        /// <summary>
        /// Besides the track, toggles the source's client items, which may be null for a source
        /// without any.
        /// </summary>
        private static void SetTracksVisibility(IEnumerable<GpsSource> source, bool visible) {
            foreach(GpsSource temp in source) {
                temp.Track.Visible = visible;
                
                if(temp.LiveClientItems == null) continue;

                foreach(MapViewClientItem item in temp.LiveClientItems) {
                    item.Visible = visible;
                }
            }
        }

        private void FillObserveItems() {
            DataTable dataTable;

            // Reads positions for today's date, whatever StartDate and EndDate hold.
            using(SqlCommand command = MarketDB.CreateSqlCommand("GPS_Последняя_точка", CommandType.StoredProcedure)) {
                command.Parameters.AddWithValue("@Дата", Utils.DateTimeToString(DateTime.Now.Date, true));
                dataTable = MarketDB.Fill(command);
            }

            // A null table leaves AllItems as it was, so LoadObserveItems then adds the previous
            // sources' items back.
            if(dataTable == null) return;

            List<GpsSource> list = new List<GpsSource>();

            for(int i = 0; i < dataTable.Rows.Count; i++) {
                int idSource = (int) dataTable.Rows[i]["Источник"];
                GpsSourceType sourceType = (GpsSourceType) dataTable.Rows[i]["Тип источника"];

                // Any source type other than Агент is looked up in the transport table.
                list.Add(new GpsSource((DateTime) dataTable.Rows[i]["Время записи"],
                    sourceType != GpsSourceType.Агент ? (TableItem) baseTransport.GetById(idSource) : baseAgent.GetById(idSource),
                    sourceType,
                    new GeoPoint((decimal) dataTable.Rows[i]["Долгота"], (decimal) dataTable.Rows[i]["Широта"])));
            }

            data.AllItems = list.ToArray();

            // Reached only after a non-null result, so the one-second re-reading starts only once
            // positions have loaded.
            refreshGpsItemsTimer.Enabled = true;
        }

        private void ClearObserveItems() {
            if(data.AllItems == null) return;

            foreach(GpsSource gpsSource in data.AllItems) {
                mapView.Items.Remove(gpsSource.GpsItem);
            }
        }

        private void FillBindingList() {
            BeginGroupOperation();

            // Rebuilds the list from scratch: the list and both split lists are emptied, then
            // sources are added back.
            Clear();
            data.CheckedSource.Clear();
            data.UncheckedSource.Clear();

            foreach(GpsSource source in data.AllItems) {
                // Sources whose type does not match the fill type stay in AllItems but are left
                // out of the list and both split lists, so visibility changes do not touch them.
                if((source.SourceType == GpsSourceType.Агент && fillType == GpsSourceFillType.Агенты) ||
                    (source.SourceType == GpsSourceType.Транспорт && fillType == GpsSourceFillType.Транспорт)) {
                    Add(source);

                    if(source.Checked)
                        data.CheckedSource.Add(source);
                    else
                        data.UncheckedSource.Add(source);
                }
            }

            EndGroupOperation();
        }

        #region Tracks

        private void FillTracks() {
            switch(fillType) {
                case GpsSourceFillType.Агенты:
                    FillAgentsTracks();
                    break;
                case GpsSourceFillType.Транспорт:
                    FillTransportTracks();
                    break;
            }
        }

        private void FillAgentsTracks() {
            List<GpsSource> list = new List<GpsSource>();

            foreach(Agent agent in baseAgent) {
                double lenght, averageSpeed, maxSpeed;
                var trackPoints = GetTrackPointsFor(GpsSourceFillType.Агенты, agent.Код_торгового_агента, out lenght, out averageSpeed, out maxSpeed);
                var items = GetAgentOrderClientItems(agent.Код_торгового_агента);

                // GetAgentOrderClientItems returns an empty list, so an agent is kept only if it
                // has track points.
                if(trackPoints.Count == 0 && items.Count == 0) continue;

                // The start time is the first point's time, or DateTime.MinValue for a source kept
                // only for its client items.
                list.Add(new GpsSource(trackPoints.Count != 0 ? trackPoints[0].Time : DateTime.MinValue,
                    agent,
                    GpsSourceType.Агент,
                    trackPoints,
                    lenght.TrackLengthToString(),
                    averageSpeed.SpeedToString(),
                    maxSpeed.SpeedToString(),
                    items));
            }

            data.AllItems = list.ToArray();
        }

        private void FillTransportTracks() {
            // Emptied first because GetTransportMList appends each vehicle's route lists to it.
            docMLists.Clear();
            List<GpsSource> list = new List<GpsSource>();

            foreach(Transport transport in baseTransport) {
                double lenght, averageSpeed, maxSpeed;
                var trackPoints = GetTrackPointsFor(GpsSourceFillType.Транспорт, transport.Код_транспорта, out lenght, out averageSpeed, out maxSpeed);
                var items = GetTransportMList(transport);

                if(trackPoints.Count == 0 && items.Count == 0) continue;

                list.Add(new GpsSource(trackPoints.Count != 0 ? trackPoints[0].Time : DateTime.MinValue,
                    transport,
                    GpsSourceType.Транспорт,
                    trackPoints,
                    lenght.TrackLengthToString(),
                    averageSpeed.SpeedToString(),
                    maxSpeed.SpeedToString(),
                    items));
            }

            data.AllItems = list.ToArray();
        }

        /// <summary>
        /// Reads one source's points for the whole days from startDate to endDate and derives the
        /// totals as it goes: length is the sum of segment lengths, the average is the mean of
        /// per-segment speeds, and the maximum is the largest of them.
        /// </summary>
        private List<MapViewTrackPoint> GetTrackPointsFor(GpsSourceFillType sourceFillType, int id, out double trackLength, out double avgSpeed, out double maxSpeed) {
            DataTable dataTable;

            using(SqlCommand command = MarketDB.CreateSqlCommand("GPS_Трек", CommandType.StoredProcedure)) {
                command.Parameters.AddWithValue("@Начальная_дата", Utils.DateTimeToString(startDate.StartOfDay()));
                command.Parameters.AddWithValue("@Конечная_дата", Utils.DateTimeToString(endDate.EndOfDay()));
                command.Parameters.AddWithValue("@Код", id);
                // The source code is 1 for agents and 2 for any other fill type.
                command.Parameters.AddWithValue("@Источник", sourceFillType == GpsSourceFillType.Агенты ? 1 : 2);

                dataTable = MarketDB.Fill(command);
            }

            List<MapViewTrackPoint> trackPoints = new List<MapViewTrackPoint>();
            trackLength = 0;
            avgSpeed = 0;
            // Starts at Double.MinValue so any speed, zero included, replaces it; an empty track
            // sets it to 0 at the end.
            maxSpeed = Double.MinValue;

            for(int i = 0; i < dataTable.Rows.Count; i++) {
                trackPoints.Add(new MapViewTrackPoint((DateTime) dataTable.Rows[i]["Время"], new GeoPoint((decimal) dataTable.Rows[i]["Долгота"], (decimal) dataTable.Rows[i]["Широта"])));
                
                double newTrackLength = 0;

                // With the setting on, each segment is the Utils.Distance between this point and
                // the previous one and the first point adds 0; otherwise each row's own Смещение
                // column is added, the first row's included.
                if(MapMarketSettings.Instance.TrackDontUseOffset) {
                    if(trackPoints.Count > 1) {
                        GeoPoint loc1 = trackPoints[trackPoints.Count - 1].GeoPoint;
                        GeoPoint loc2 = trackPoints[trackPoints.Count - 2].GeoPoint;
                        newTrackLength = Utils.Distance(loc1.Lat, loc1.Long, loc2.Lat, loc2.Long);
                    }
                } else {
                    newTrackLength = (double) dataTable.Rows[i]["Смещение"];
                }

                trackLength += newTrackLength;

                double newAvgSpeed = 0;
                int trackPointsLength = trackPoints.Count;

                if(trackPointsLength > 1) {
                    double secondsPassed = (trackPoints[trackPointsLength - 1].Time - trackPoints[trackPointsLength - 2].Time).TotalSeconds;

                    if(secondsPassed != 0) {
                        // Speed is 3.6 times the segment over its seconds: a segment of 100 over
                        // 20 seconds gives 18. Two points with the same time give 0 rather than a
                        // division by zero.
                        newAvgSpeed = 3.6 * newTrackLength / secondsPassed;
                    }
                }

                // The first point adds 0, so the sum holds one speed per segment.
                avgSpeed += newAvgSpeed;

                maxSpeed = Math.Max(maxSpeed, newAvgSpeed);
            }

            if(trackPoints.Count != 0) {
                // Divides by the segment count, or by 1 for a single point. Example: segments 50
                // over 10 s and 100 over 40 s give speeds 18 and 9, an average of 13.5 and a
                // maximum of 18.
                avgSpeed /= (trackPoints.Count - 1 == 0 ? 1 : trackPoints.Count - 1);
            } else {
                maxSpeed = 0;
            }

            return trackPoints;
        }

        private List<MapViewClientItem> GetAgentOrderClientItems(int id) {
            return new List<MapViewClientItem>();
        }

        /// <summary>
        /// Получить точки клиентов из маршрутных листов транспорта
        /// </summary>
        /// <param name="transport">Транспорт</param>
        /// <returns>Список точек клиентов, отмеченных цветом транспорта</returns>
        private List<MapViewClientItem> GetTransportMList(Transport transport) {
            // Route lists are read for startDate and endDate as they are, not widened to whole
            // days as the track query is.
            var set = new MarketDataSet();
            var mListAdapter = new MarketDataSetTableAdapters.Список_маршрутных_листовTableAdapter() { Connection = MarketDB.Connection};
            var naklAdapter = new MarketDataSetTableAdapters.Список_накладныхTableAdapter(){ Connection = MarketDB.Connection};
            mListAdapter.Fill(set.Список_маршрутных_листов, transport.Код_транспорта, startDate, endDate);
            var mLists = set.Список_маршрутных_листов;
            var nakls = set.Список_накладных;
            // Used as a set of partner codes, so each client is coloured once per vehicle even if
            // it appears on several invoices.
            var distinct = new Dictionary<int, int>();
            
            for(int i = 0; i < mLists.Rows.Count; i++) {
                // Each route list's invoices are read into the same table in turn, and its
                // DocMList gets DocNakl objects built from those rows.
                naklAdapter.Fill(nakls, mLists[i].Код_документа);
                var naklList = new List<DocNakl>();
                
                for(int j = 0; j < nakls.Rows.Count; j++) {
                    var id = nakls[j].Код_партнера;
                    if(!distinct.ContainsKey(id))
                        distinct.Add(id, id);
                    naklList.Add(new DocNakl(nakls[j].Код_документа, nakls[j].Номер_документа, nakls[j].Код_партнера, nakls[j].Вес, nakls[j].Объем));
                }

                // Appended to the table-wide docMLists, which collects the route lists of every
                // vehicle in this fill.
                docMLists.Add(new DocMList(mLists[i].Код_документа, mLists[i].Номер_документа, mLists[i].Дата, naklList));
            }

            var items = new List<MapViewClientItem>(distinct.Count);

			foreach(var pair in distinct) {
				MapViewClientItem mapViewClientItem;

                // Partners with no map item are skipped, so the result can be shorter than the set
                // of partners.
                if(clientIdToClientItem.TryGetValue(pair.Key, out mapViewClientItem)) {
					items.Add(mapViewClientItem);
					mapViewClientItem.DrawMode = MapViewClientItemDrawMode.Pie;
					mapViewClientItem.DataType = MapViewClientDataType.Transport;
					mapViewClientItem.TransportData.AddTransport(transport.Код_транспорта, transport.Цветовой_код);
				}
			}

			return items;
        }

        private void ClearTracks() {
            // Resets the filter and clears all items' visibility and transport colours before the
            // old tracks are removed.
            UpdateMapViewItemFilter();
            ResetAllMapViewItems();

            if(data.AllItems == null) return;

            foreach(GpsSource gpsSource in data.AllItems) {
                mapView.Tracks.Remove(gpsSource.Track);
            }
        }
        #endregion Tracks

        private void ResetAllMapViewItems() {
            // Touches every item on the map, not just this table's sources; the callers show the
            // needed ones again afterwards.
            foreach(MapViewItem item in mapView.Items) {
                item.Visible = false;
                MapViewClientItem clientItem = item as MapViewClientItem;
                // Only the transport colours are this tab's; the agents' colours stay for the
                // agents tab, which does not rebuild them on its later visits.
                if(clientItem != null) {
                    clientItem.TransportData.ResetData();
                }
            }
        }

        /// <summary>
        /// Hides the current mode's objects; the DataType and FillType setters call it while data
        /// and fillType still hold the old values.
        /// </summary>
        private void ClearMapViewObjectVisibility() {
            if(dataType == GpsSourceDataType.Tracks) {
                SetTracksVisibility(data.AllItems, false);
                return;
            }

            SetObserveItemsVisibility(data.AllItems, false);
        }

        /// <summary>
        /// A mode never loaded goes through a full Fill; a cached one only rebuilds the list and
        /// visibility for the current fill type.
        /// </summary>
        private void LoadDataIfNeed() {
            if(data.AllItems == null) {
                // The positions' re-reading stops (a first fill of them starts it).
                refreshGpsItemsTimer.Enabled = false;
                Fill();
                return;
            }

            FillBindingList();

            UpdateGpsSourceDataVisibility();

            // The timer runs only in positions mode, so leaving it stops the re-reading.
            refreshGpsItemsTimer.Enabled = dataType == GpsSourceDataType.Observe;
        }

        /// <summary>
        /// Each tick reloads through Refresh inside one map update, keeping checked marks across
        /// the reload.
        /// </summary>
        private void RefreshGpsItemsTimer_Tick(object sender, EventArgs e) {
            mapView.BeginUpdate();
            Refresh();
            mapView.EndUpdate();
        }

        #region Override
        /// <summary>
        /// Keeps the checked state across a reload by matching on type and Id, also of the cached
        /// sources of the other fill type; sources that no longer exist are dropped.
        /// </summary>
        public override void Refresh() {
            // Checked sources are collected before the reload replaces AllItems.
            List<GpsSource> prevChecked = new List<GpsSource>();

            if(data.AllItems != null)
                prevChecked.AddRange(Array.FindAll(data.AllItems, s => s.Checked));

            BeginGroupOperation();
            base.Refresh();

            foreach(GpsSource source in data.AllItems ?? new GpsSource[0]) {
                // Matched by type and Id, since a reload builds new source objects; an agent and a
                // vehicle with the same Id stay apart.
                if(prevChecked.Exists(p => p.SourceType == source.SourceType && p.Id == source.Id)) 
                    source.Checked = true;
            }

            EndGroupOperation();
        }

        /// <summary>
        /// Re-applies the map filter, the vehicles' client colours and the checked visibility from
        /// the cached sources, without a database query.
        /// </summary>
        public void RestoreVisibility() {
            UpdateMapViewItemFilter();

            ReloadMapViewTransportData();

            UpdateGpsSourceDataVisibility();
        }

        /// <summary>
        /// Returns the route lists that include invoices of this client, each rebuilt with only
        /// those invoices so its weight, capacity and count cover them alone. Empty until a
        /// transport track fill has run.
        /// </summary>
        public List<GpsSourceTable.DocMList> GetClientMLists(int idClient) {
            var list = new List<DocMList>();
            foreach(var docMList in docMLists) {
                var naklList = new List<DocNakl>();
                foreach(var nakl in docMList.Nakls) {
                    if(nakl.IDClient == idClient) {
                        naklList.Add(nakl);
                    }
                }
                if(naklList.Count != 0) {
                    list.Add(new DocMList(docMList.ID, docMList.Number, docMList.Date, naklList));
                }
            }

            return list;
        }

        #endregion Override

        protected override void OnListChanged(System.ComponentModel.ListChangedEventArgs e) {
            // Only a change of the property named Активный moves the item between the split lists;
            // the new Checked value chooses the direction, and the map is updated at once.
            if(e.ListChangedType == ListChangedType.ItemChanged && e.PropertyDescriptor.Name == "Активный") {
                if(this[e.NewIndex].Checked) {
                    data.UncheckedSource.Remove(this[e.NewIndex]);
                    data.CheckedSource.Add(this[e.NewIndex]);
                } else {
                    data.CheckedSource.Remove(this[e.NewIndex]);
                    data.UncheckedSource.Add(this[e.NewIndex]);
                }

                UpdateGpsSourceDataVisibility();
            }
            
            base.OnListChanged(e);
        }

        #region Properties

        public GpsSourceDataType DataType {
            get { return dataType; }
            set {
                if(value == dataType) return;

                // Must run before data switches, since it hides the objects of the cache data
                // still points at.
                ClearMapViewObjectVisibility();

                dataType = value;

                // Any value other than Observe selects the tracks cache here, unlike the
                // constructor, which throws for unknown types.
                data = dataType == GpsSourceDataType.Observe ? observeData : tracksData;

                UpdateMapViewItemFilter();

                LoadDataIfNeed();
            }
        }

        public GpsSourceFillType FillType {
            get { return fillType; }
            set {
                if(value == fillType) return;

                // Hides the old fill type's objects while fillType still has its old value.
                ClearMapViewObjectVisibility();

                fillType = value;

                // A fill-type change only re-filters the cached items. It loads no new tracks for
                // the other fill type; the vehicles' clients get their colours again (the tab's
                // leaving took them off).
                FillBindingList();
                ReloadMapViewTransportData();

                UpdateGpsSourceDataVisibility();
            }
        }

        public DateTime StartDate {
            get { return startDate; }
            // Only stored; the new date takes effect at the next Fill.
            set {
                if(value != startDate) {
                    startDate = value;
                }
            }
        }

        public DateTime EndDate {
            get { return endDate; }
            set {
                if(value != endDate) {
                    endDate = value;
                }
            }
        }

        /// <summary>
        /// Exposes the timer's interval in milliseconds; 2.5 seconds becomes 2500. The Windows
        /// Forms timer rejects a value below 1, so a zero or negative span throws.
        /// </summary>
        public TimeSpan RefreshInterval {
            get { return new TimeSpan(0, 0, 0, 0, refreshGpsItemsTimer.Interval); }
            set {
                int interval = (int) value.TotalMilliseconds;
                if(refreshGpsItemsTimer.Interval != interval) {
                    refreshGpsItemsTimer.Interval = interval;
                }
            }
        }

        #endregion Properties

        /// <summary>
        /// One route list with its invoices; weight, capacity and invoice count are summed once in
        /// the constructor, so later changes to the passed sequence do not update them. Example:
        /// invoices weighing 1.5 and 2 give Weight 3.5 and NaklCount 2.
        /// </summary>
        public sealed class DocMList {
            private readonly int id;
            private readonly string number;
            private readonly DateTime date;
            private readonly IEnumerable<DocNakl> nakls;
            private readonly double weight, capcity;
            private readonly int count;

            public DocMList(int id, string number, DateTime date, IEnumerable<DocNakl> nakls) {
                this.id = id;
                this.number = number;
                this.date = date;
                this.nakls = nakls;
                weight = 0.0d;
                this.capcity = 0.0d;
                this.count = 0;
                foreach(var n in nakls) {
                    weight += n.Weight;
                    capcity += n.Capacity;
                    ++count;
                }
            }

            public DateTime Date {
                get { return date; }
            }

            public string Number {
                get { return number; }
            }

            public IEnumerable<DocNakl> Nakls {
                get { return nakls; }
            }

            public int ID {
                get { return id; }
            }

            public double Weight {
                get { return weight; }
            }

            public double Capacity {
                get { return capcity; }
            }

            public int NaklCount {
                get { return count; }
            }
        }

        /// <summary>
        /// One invoice of a route list, with the partner code that GetClientMLists filters on.
        /// </summary>
        public sealed class DocNakl {
            private readonly int id;
            private readonly string number;
            private readonly int idClient;
            private readonly double weight;
            private readonly double capacity;

            public DocNakl(int id, string number, int idClient, double weight, double capacity) {
                this.id = id;
                this.number = number;
                this.idClient = idClient;
                this.weight = weight;
                this.capacity = capacity;
            }

            public string Number {
                get { return number; }
            }

            public double Capacity {
                get { return capacity; }
            }

            public double Weight {
                get { return weight; }
            }

            public int IDClient {
                get { return idClient; }
            }

            public int ID {
                get { return id; }
            }
        }
    }

    #endregion GpsSourceTable class
}
