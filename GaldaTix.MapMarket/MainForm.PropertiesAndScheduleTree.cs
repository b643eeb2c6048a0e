/*
 * Covers several parts of the main form: applying visibility and draw mode to the map's client and
 * warehouse items, saving and restoring window and map settings, picking drag cursors and showing
 * cursor coordinates in the status bar. It refreshes the work-tab grids while keeping the
 * transport tree's scroll position, collapse state and selection. It also builds the agents' visit
 * schedule. Agents come from a table, each agent's clients from a stored procedure, and the jobs
 * are loaded per agent. These fill the maps from agent code to clients, to jobs and to per-weekday
 * jobs. The weekday tree and client grid are filled from those maps, so the clients map must be
 * loaded before jobs, and jobs before the tree.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Drawing.Text;
using System.Windows.Forms;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Properties;
using Encoding = System.Text.Encoding;

namespace GaldaTix.MapMarket {
    public partial class MainForm : Form {

        #region SetMapViewWarehousesProps

        /// <summary>
        /// Calls action on each warehouse item inside one BeginUpdate/EndUpdate pair, so the map
        /// redraws once and not per item. Items with any other filter are skipped. A null action
        /// throws before the map is touched.
        /// </summary>
        private void SetMapViewWarehousesProps(Action<MapViewWarehouseItem> action) {
            if (action == null) throw new ArgumentNullException("action");

            mapView.BeginUpdate();
            mapView.Items.ForEach(item => {
                if (item.Filter == MapViewItemFilter.WarehouseItem) {
                    action((MapViewWarehouseItem)item);
                }
            });
            mapView.EndUpdate();
        }

        #endregion

        #region SetMapViewClientsProps

        /// <summary>
        /// flags choose which of the two values are written. With only Visibility set, every client
        /// item gets visibility and its DrawMode stays as it was; with both flags set, both are
        /// written. Non-client items are never changed.
        /// </summary>
        private void SetMapViewClientsProps(bool visibility, MapViewClientItemDrawMode viewMode,
                                            ChangeItemsPropsFlags flags) {
            mapView.BeginUpdate();
            mapView.Items.ForEach(item => {
                if (item.Filter == MapViewItemFilter.ClientItem) {
                    var clItem = (MapViewClientItem)item;
                    if ((flags & ChangeItemsPropsFlags.Visibility) == ChangeItemsPropsFlags.Visibility) {
                        clItem.Visible = visibility;
                    }
                    if ((flags & ChangeItemsPropsFlags.ViewMode) == ChangeItemsPropsFlags.ViewMode) {
                        clItem.DrawMode = viewMode;
                    }
                }
            });
            mapView.EndUpdate();
        }

        #endregion

        #region SetMapViewWarehousesProps

        /// <summary>
        /// Same rule as the client overload, for warehouse items only. The draw mode is passed as a
        /// MapViewClientItemDrawMode value and assigned to each warehouse item's DrawMode.
        /// </summary>
        private void SetMapViewWarehousesProps(bool visibility, MapViewClientItemDrawMode viewMode,
                                               ChangeItemsPropsFlags flags) {
            mapView.BeginUpdate();
            mapView.Items.ForEach(item => {
                if (item.Filter == MapViewItemFilter.WarehouseItem) {
                    var whItem = (MapViewWarehouseItem)item;
                    if ((flags & ChangeItemsPropsFlags.Visibility) == ChangeItemsPropsFlags.Visibility) {
                        whItem.Visible = visibility;
                    }
                    if ((flags & ChangeItemsPropsFlags.ViewMode) == ChangeItemsPropsFlags.ViewMode) {
                        whItem.DrawMode = viewMode;
                    }
                }
            });
            mapView.EndUpdate();
        }

        #endregion

        #region SaveMainFormProps

        /// <summary>
        /// When the form is maximized or minimized, Size and Location describe that state.
        /// RestoreBounds is stored instead, so the saved size and location are always the
        /// normal-window bounds, while MainFormWindowState records the state itself.
        /// </summary>
        private void SaveMainFormProps() {
            Settings.Default.MainFormWindowState = WindowState;
            if (WindowState == FormWindowState.Normal) {
                Settings.Default.MainFormSize = Size;
                Settings.Default.MainFormLocation = Location;
            } else {
                Settings.Default.MainFormSize = RestoreBounds.Size;
                Settings.Default.MainFormLocation = RestoreBounds.Location;
            }
        }

        #endregion

        #region RestoreMainFormProps

        /// <summary>
        /// Size and Location are assigned before WindowState, so a form restored as maximized first
        /// receives its saved normal bounds. The work-list range check box is restored here as
        /// well.
        /// </summary>
        private void RestoreMainFormProps() {
            Size = Settings.Default.MainFormSize;
            Location = Settings.Default.MainFormLocation;
            WindowState = Settings.Default.MainFormWindowState;
            cbxWorkListRange.Checked = Settings.Default.WorkListRange;
        }

        #endregion

        #region SaveMapViewProps

        /// <summary>
        /// With no map view, the setting falls back to rectangle selection instead of reading from
        /// a null control.
        /// </summary>
        private void SaveMapViewProps() {
            Settings.Default.MapViewSelectionMode = mapView != null ? mapView.SelectionMode : MapViewSelectionMode.Rectangle;
        }

        #endregion

        #region RestoreMapViewProps

        private void RestoreMapViewProps() {
            mapView.SelectionMode = Settings.Default.MapViewSelectionMode;
        }

        #endregion

        #region SetDragCursor

        /// <summary>
        /// Sets the cursor only for the current operation (Cursor.Current). A drag type with no
        /// case here leaves the cursor as it is.
        /// </summary>
        private void SetDragCursor(DragTypeEnum dragType) {
            switch (dragType) {
                case DragTypeEnum.Auto:
                    Cursor.Current = _autoDragCursor;
                    break;
                case DragTypeEnum.MList:
                    Cursor.Current = _mlistDragCursor;
                    break;
                case DragTypeEnum.Nakl:
                    Cursor.Current = _naklDragCursor;
                    break;
                case DragTypeEnum.NaklNewOne:
                    Cursor.Current = _newNaklOneDragCursor;
                    break;
                case DragTypeEnum.NaklNewMany:
                    Cursor.Current = _newNaklManyDragCursor;
                    break;
                case DragTypeEnum.ClientItemUnload:
                    Cursor.Current = _clientItemDragCursor;
                    break;
            }
        }

        #endregion

        #region UpdateStatusBarLatLong

        /// <summary>
        /// Works only while a map is loaded and the settings tab's map page is showing. Otherwise
        /// the labels keep their last text.
        /// </summary>
        private void UpdateStatusBarLatLong(Point pt) {

            if (mapView.Map == null || dockingTab.SelectedTab != tabPageSettings || dockingTabSettings.SelectedTab != tabPageSettingsMap)
                return;

            // All four labels are cleared first, so a failed conversion below leaves them empty
            // instead of showing the previous point.
            lblMapX.Text = lblMapY.Text = lblMapLong.Text = lblMapLat.Text = String.Empty;

            var mapPt = Point.Empty;
            var error = false;
            try {
                // Any exception from the client-to-map conversion is swallowed and ends the
                // update.
                mapPt = mapView.ClientToMap(pt);
            }
            catch (Exception) {
                error = true;
            }

            if (error)
                return;

            lblMapX.Text = mapPt.X.ToString();
            lblMapY.Text = mapPt.Y.ToString();

            // Longitude and latitude are shown only when HaveBinding is true; otherwise only the X
            // and Y labels are filled.
            if (HaveBinding) {
                GeoPoint geoPt = mapView.Map.PointToGeoPoint(mapPt);
                lblMapLong.Text = Utils.DegreesToString(DegreesType.Longitude, (float)geoPt.Long);
                lblMapLat.Text = Utils.DegreesToString(DegreesType.Latitude, (float)geoPt.Lat);
            }
        }

        #endregion

        #region UpdateWorkTabGrids

        /// <summary>
        /// flags picks which parts are rebuilt: Transport, Documents or both. save keeps the
        /// transport tree's scroll position, collapse state and selected row across the rebuild.
        /// The mouse-over tooltip of the map is hidden first.
        /// </summary>
        private void UpdateWorkTabGrids(UpdateWorkTabGridsFlags flags, bool save) {

            sttMapItem.Hide();
            // An item keeps one set of data for its documents and its route sheets, and a reset
            // clears both, so once the tab has been filled both parts are rebuilt.
            if (!_tabPageWorkFirstOpen)
                flags = UpdateWorkTabGridsFlags.All;
            using (new AppWaitCursor()) {

                // Both resets run before any grid is filled. The transport reset uses the
                // transport visibility fields and the document reset uses the document ones.
                if ((flags & UpdateWorkTabGridsFlags.Transport) == UpdateWorkTabGridsFlags.Transport) {
                    ResetTransportDataClientsByMap(_workTransClientsVisibility);
                    ResetTransportDataWarehousesByMap(_workTransWarehousesVisibility);
                }

                if ((flags & UpdateWorkTabGridsFlags.Documents) == UpdateWorkTabGridsFlags.Documents) {
                    ResetTransportDataClientsByMap(_workDocClientsVisibility);
                    ResetTransportDataWarehousesByMap(_workDocWarehousesVisibility);
                }

                if ((flags & UpdateWorkTabGridsFlags.Transport) == UpdateWorkTabGridsFlags.Transport) {
                    // Defaults to row 1 when nothing is saved. TopRow is only reassigned below
                    // when save is true.
                    var topRow = 1;
                    if (save) {
                        // Selection, collapse state and top row must be captured before the tree
                        // is cleared, because clearing discards the rows they refer to.
                        SaveGridWorkTransportSelection();
                        SaveWTCollapseState();
                        topRow = grdWorkTransport.TopRow;
                    }

                    // Очистить и заполнить дерево транспортных документов
                    ClearWorkTransportTree();
                    FillWorkTransportTree();
                    if (save) {
                        // TopRow is restored first, then collapse state, then selection. The
                        // selection is restored by row index, so it depends on the collapse state
                        // already being back.
                        grdWorkTransport.TopRow = topRow;
                        RestoreWTCollapseState();
                        RestoreGridWorkTransportSelection();
                    }
                }

                if ((flags & UpdateWorkTabGridsFlags.Documents) == UpdateWorkTabGridsFlags.Documents) {
                    // Заполнить грид документов
                    FillWorkDocumentGrid();
                }

                // Обновить главные склады которые не вошли в выборку по карте
                InitMainWarehouses();
            }
        }

        #endregion

        #region SaveGridWorkTransportSelection

        /// <summary>
        /// Stores the id, row index and level of the first row of the selection. A row without a
        /// node is stored with id 0 and the Nakl level. When the grid has only fixed rows, the
        /// saved item is cleared, so the later restore does nothing.
        /// </summary>
        private void SaveGridWorkTransportSelection() {
            if (grdWorkTransport.Rows.Count > grdWorkTransport.Rows.Fixed) {
                int row = grdWorkTransport.Selection.r1;
                Node node = grdWorkTransport.Rows[row].Node;
                _workTransSelItem = new SelectedItem(node != null ? (int)node.Row[WTCol.Id] : 0, row, node != null ? node.Level : WTLevel.Nakl);
            }
            else {
                _workTransSelItem = null;
            }
        }

        #endregion

        #region RestoreGridWorkTransportSelection

        /// <summary>
        /// Chooses the row to select after the tree is rebuilt. If the saved index is now past the
        /// end, the last row is used. If the row at that index has no node, row 2 is selected and
        /// the method returns without focusing the grid.
        /// </summary>
        private void RestoreGridWorkTransportSelection() {
            if (_workTransSelItem == null) return;

            int row;

            if (_workTransSelItem.Row >= grdWorkTransport.Rows.Count) {
                row = grdWorkTransport.Rows.Count - 1;
            }
            else {
                Node node = grdWorkTransport.Rows[_workTransSelItem.Row].Node;

                if (node == null) {
                    grdWorkTransport.Select(2, 1, true);
                    return;
                }

                // The saved node counts as in place only when both its level and its id match the
                // node now at that row.
                if (node.Level == _workTransSelItem.Level && (int)node.Row[WTCol.Id] == _workTransSelItem.Id) {
                    row = _workTransSelItem.Row;                            // узел пришел на те же позиции в гриде
                }
                else {
                    // узлы не на тех же позициях в гриде
                    row = _workTransSelItem.Level > WTLevel.Auto && _workTransSelItem.Row > 1 ? _workTransSelItem.Row - 1 : _workTransSelItem.Row;
                }
            }
            grdWorkTransport.Focus();
            grdWorkTransport.Select(row, 1, true);
        }

        #endregion

        #region InitializeMapViewClientItems

        /// <summary>
        /// Loads client items at most once, and only when HaveBinding is true. The flag is set
        /// after loading, so if the load throws, the next call tries again.
        /// </summary>
        private void InitializeMapViewClientItems() {
            if (_clientsItemsLoaded || !HaveBinding)
                return;

            LoadMapViewClientItems();
            _clientsItemsLoaded = true;
        }

        #endregion

        #region InitializeMapViewWarehouseItems

        private void InitializeMapViewWarehouseItems() {
            // Client items are always loaded, or confirmed loaded, before warehouse items. Each
            // kind has its own loaded flag.
            InitializeMapViewClientItems();
            if (_warehouseItemsLoaded || !HaveBinding)
                return;

            LoadMapViewWarehouseItems();
            _warehouseItemsLoaded = true;
        }

        #endregion

        #region InitializeAgentsScheduleOfVisits

        /// <summary>
        /// The agent table, the clients and the jobs are built once (again after the map items are reloaded). Later calls only reapply the
        /// map view settings kept for this page.
        /// </summary>
        private void InitializeAgentsScheduleOfVisits() {
            if (!_agentsScheduleInitialized) {
                // The clients must be loaded before the jobs, because LoadAllAgentsScheduleJobs
                // matches each job against the client lists built by LoadAgensClients.
                _agentByUserTable = new AgenByUserTable(MarketDB, "Торговые агенты");
                cbxScheduleAgents.DisplayMember = "Фио_агента";
                cbxScheduleAgents.DataSource = _agentByUserTable;
                LoadAgensClients();
                LoadAllAgentsScheduleJobs();
                _agentsScheduleInitialized = true;
            }
            else {
                RestoreCurrentMapViewSettingsInfo(_mapViewSettinfsInfoScheduleAgents);
            }
        }

        /// <summary>
        /// Rebuilds the map from agent code to that agent's client items, running the stored
        /// procedure once per agent row. Each returned partner code is turned into a map item
        /// through GetClientItemById. If the same agent code appears twice, the later list replaces
        /// the earlier one.
        /// </summary>
        private void LoadAgensClients() {
            _agentsScheduleClientsMap.Clear();

            mapView.BeginUpdate();
            try {
                try {
                    foreach (AgentByUser row in _agentByUserTable) {
                        var clients = new List<MapViewClientItem>();

                        using (var cmd = MarketDB.CreateSqlCommand("map_ПартнерТорговогоАгента", CommandType.StoredProcedure)) {
                            cmd.Parameters.AddWithValue("@Kod_agenta", row.Код_торгового_агента);
                            using (SqlDataReader dataReader = cmd.ExecuteReader()) {
                                while (dataReader.Read()) {
                                    int id = (int)dataReader["Код партнера"];
                                    MapViewClientItem item = GetClientItemById(id);
                                    clients.Add(item);
                                }
                                dataReader.Close();
                            }
                        }

                        _agentsScheduleClientsMap[row.Код_торгового_агента] = clients;
                    }
                }
                catch (Exception e) {
                    ErrorBox.Show(e, "Ошибка загрузки клиентов торгового агента.");
                }
            }
            finally {
                mapView.EndUpdate();
            }
        }

        /// <summary>
        /// Jobs are loaded by the agent's user code but stored under the agent code. Each job whose
        /// partner is in that agent's client list marks the client item with the agent and weekday,
        /// and is added to that weekday's list. Jobs for partners not in the list stay in the job
        /// map only.
        /// </summary>
        private void LoadAllAgentsScheduleJobs() {
            _scheduleAgentToJobMap.Clear();
            _scheduleAgentToWeekDayJobs.Clear();
            // Clears the weekday marks left on the client items, so the marks added below are the
            // only ones.
            ResetScheduleAgentData();

            foreach (AgentByUser row in _agentByUserTable) {
                List<AgentScheduleJob> jobs = ScheduleJobLoad(row.КодПользователя);
                _scheduleAgentToJobMap[row.Код_торгового_агента] = jobs;
                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента] = new WeekDayToAgentScheduleJobMap();

                List<MapViewClientItem> clients;
                // An agent with no client list, for example after a load error, still gets a job
                // list and an empty weekday map.
                if (_agentsScheduleClientsMap.TryGetValue(row.Код_торгового_агента, out clients)) {
                    foreach (AgentScheduleJob job in jobs) {
                        int idClient = job.КодПартнера;
                        MapViewClientItem clientItem = clients.Find(i => i.Id == idClient);
                        if (clientItem != null) {
                            if (job.Понедельник) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Понедельник");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Понедельник.Add(job);
                            }
                            if (job.Вторник) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Вторник");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Вторник.Add(job);
                            }
                            if (job.Среда) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Среда");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Среда.Add(job);
                            }
                            if (job.Четверг) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Четверг");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Четверг.Add(job);
                            }
                            if (job.Пятница) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Пятница");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Пятница.Add(job);
                            }
                            if (job.Суббота) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Суббота");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Суббота.Add(job);
                            }
                            if (job.Воскресенье) {
                                clientItem.ScheduleAgentData.AddAgentAndWeekDay(row.Код_торгового_агента, "Воскресенье");
                                _scheduleAgentToWeekDayJobs[row.Код_торгового_агента].Воскресенье.Add(job);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Resets every client in every agent's list. A client shared by two agents is reset once
        /// for each list it appears in.
        /// </summary>
        private void ResetScheduleAgentData() {
            foreach (KeyValuePair<int, List<MapViewClientItem>> pair in _agentsScheduleClientsMap) {
                foreach (MapViewClientItem client in pair.Value) {
                    client.ScheduleAgentData.ResetData();
                }
            }
        }

        /// <summary>
        /// Rebuilds the weekday tree for the agent selected in the combo box. On the map, only that
        /// agent's clients stay visible, each tagged with the agent as its current one.
        /// </summary>
        private void FillWeekdaysTree() {
            ClearScheduleWeekdaysTree();

            mapView.BeginUpdate();

            // Строим дерево по дням недели
            foreach (var pair in _agentsScheduleClientsMap) {
                foreach (MapViewClientItem client in pair.Value) {
                    client.Visible = false;
                }
            }
            var agent = (AgentByUser)cbxScheduleAgents.SelectedItem;
            // With no agent selected, the tree stays cleared and all schedule clients stay hidden.
            // The map update is ended before returning.
            if (agent == null) { mapView.EndUpdate(); return; }
            AddScheduleAgentsJobsToTree(agent.Код_торгового_агента);

            List<MapViewClientItem> clients;
            if (_agentsScheduleClientsMap.TryGetValue(agent.Код_торгового_агента, out clients)) {
                foreach (MapViewClientItem client in clients) {
                    client.Visible = true;
                    client.ScheduleAgentData.CurrentIdAgent = agent.Код_торгового_агента;
                }
            }

            mapView.EndUpdate();
        }

        /// <summary>
        /// Adds one tree row per job for each weekday it is set on, using that day's own time.
        /// Afterwards all seven days are renumbered, because each insert can shift the order.
        /// </summary>
        private void AddScheduleAgentsJobsToTree(int кодТорговогоАгента) {
            List<AgentScheduleJob> jobs;
            if (!_scheduleAgentToJobMap.TryGetValue(кодТорговогоАгента, out jobs))
                return;

            foreach (AgentScheduleJob job in jobs) {
                if (job.Понедельник) {
                    AddWeekdaysTreeNode(swdПонедельник, job, job.ПонедельникВремя);
                }
                if (job.Вторник) {
                    AddWeekdaysTreeNode(swdВторник, job, job.ВторникВремя);
                }
                if (job.Среда) {
                    AddWeekdaysTreeNode(swdСреда, job, job.СредаВремя);
                }
                if (job.Четверг) {
                    AddWeekdaysTreeNode(swdЧетверг, job, job.ЧетвергВремя);
                }
                if (job.Пятница) {
                    AddWeekdaysTreeNode(swdПятница, job, job.ПятницаВремя);
                }
                if (job.Суббота) {
                    AddWeekdaysTreeNode(swdСуббота, job, job.СубботаВремя);
                }
                if (job.Воскресенье) {
                    AddWeekdaysTreeNode(swdВоскресенье, job, job.ВоскресеньеВремя);
                }
            }

            UpdateScheduleSequenceNumberForWeekDay(swdПонедельник);
            UpdateScheduleSequenceNumberForWeekDay(swdВторник);
            UpdateScheduleSequenceNumberForWeekDay(swdСреда);
            UpdateScheduleSequenceNumberForWeekDay(swdЧетверг);
            UpdateScheduleSequenceNumberForWeekDay(swdПятница);
            UpdateScheduleSequenceNumberForWeekDay(swdСуббота);
            UpdateScheduleSequenceNumberForWeekDay(swdВоскресенье);
        }

        /// <summary>
        /// Numbers the rows that have a visit time in row order and sets both order columns of
        /// untimed rows to 0. Example: rows at 09:00, 00:00 and 11:00 get 1, 0 and 2.
        /// </summary>
        private void UpdateScheduleSequenceNumberForWeekDay(Node weekDayNode) {
            int seq = 1;
            foreach (Row row in GetSWNodeRows(weekDayNode)) {
                row["Очередность"] = 0;
                row["Новая очередность"] = 0;
                if (((DateTime)row["Время"]).TimeOfDay != TimeSpan.Zero) {
                    row["Очередность"] = seq;
                    row["Новая очередность"] = seq;
                    seq++;
                }
            }
        }

        /// <summary>
        /// pos is the row after which the new node goes (InsertNode at pos + 1). With no children,
        /// pos stays at the day row, so the node becomes the first child.
        /// </summary>
        private void AddWeekdaysTreeNode(Node weekdayNode, AgentScheduleJob job, DateTime time) {
            int pos = weekdayNode.Row.Index;
            if (time.TimeOfDay == TimeSpan.Zero) {
                // Если время запланированного посещения Не задано (TimeSpan.Zero) - вставить 
                // новый элемент на последнюю позицию в гриде.
                Node child = weekdayNode.GetNode(NodeTypeEnum.LastChild);
                if (child != null)
                    pos = child.Row.Index;
            }
            else {
                // Если время запланированного посещения Задано - вставить новый ЭЛЕМЕНТ
                // в позицию - согласно установленного времени.
                bool first = true;
                // Stops at the first child that is untimed or later than the new time. The node
                // then goes right before that child: after the day row if it is the first child,
                // otherwise after the previous row. If no child stops the loop, pos ends at the
                // last child and the node is appended. Example: children at rows 3 (08:00), 4
                // (10:00) and 5 (untimed) with a new time of 09:00 give pos 3 and an insert at row
                // 4. Equal times go after the existing row, because the test is strict.
                foreach (Row row in GetSWNodeRows(weekdayNode)) {
                    TimeSpan rowTime = ((DateTime)row["Время"]).TimeOfDay;
                    pos = row.Index;
                    if (rowTime == TimeSpan.Zero) {
                        if (first == false) {
                            pos--;
                            break;
                        }
                        pos = weekdayNode.Row.Index;
                        break;
                    }
                    if (time.TimeOfDay < rowTime) {
                        if (first == false) {
                            pos--;
                            break;
                        }
                        pos = weekdayNode.Row.Index;
                        break;
                    }
                    first = false;
                }
            }

            Node node = grdScheduleWeekdays.Rows.InsertNode(pos + 1, SWLevel.Client);
            MapViewClientItem client = GetClientItemById(job.КодПартнера);
            node.Row["Наименование партнера"] = client.Text;
            node.Image = Resources.meet_with_partner;
            node.Row["Время"] = time;
            // The job is kept on the row so later code can get from a tree row back to its job.
            node.Row.UserData = job;
        }

        private void FillScheduleAgentsClients() {
            // Trims the grid to its first row before refilling it.
            grdScheduleAgentClients.Rows.Count = 1;
            var agent = (AgentByUser)cbxScheduleAgents.SelectedItem;

            if (agent == null) return;

            foreach (MapViewClientItem item in _agentsScheduleClientsMap[agent.Код_торгового_агента]) {
                Row row = grdScheduleAgentClients.Rows.Add();
                row["Наименование партнера"] = item.Text;
                row["Код партнера"] = item.Id;
            }

            // When at least one client was added, the first client row is selected.
            if (grdScheduleAgentClients.Rows.Count > 1) {
                grdScheduleAgentClients.RowSel = 1;
            }
        }

        /// <summary>
        /// Reloads clients and jobs, then refills the tree and client grid. Each step reads what
        /// the step before it built. When saveSelection is true, the selection is captured before
        /// the reload and applied after the refill, since the refill replaces the rows it refers
        /// to.
        /// </summary>
        private void RefreshAgentsScheduleJobs(bool saveSelection) {
            sttMapItem.Hide();

            mapView.BeginUpdate();

            AgentsScheduleJobsSelectionInfo sinfo = null;
            if (saveSelection) {
                sinfo = SaveSelectionAgentsScheduleJobs();
            }

            LoadAgensClients();
            LoadAllAgentsScheduleJobs();
            FillWeekdaysTree();
            FillScheduleAgentsClients();

            if (sinfo != null) {
                RestoreSelectionAgentsScheduleJobs(sinfo);
            }

            mapView.EndUpdate();
        }

        /// <summary>
        /// Captures the selected tree row as a weekday name plus a partner name, not as an index,
        /// because inserts move rows. It also records the tree's top row and the indices of the
        /// selected rows in the client grid.
        /// </summary>
        private AgentsScheduleJobsSelectionInfo SaveSelectionAgentsScheduleJobs() {
            Node node = grdScheduleWeekdays.Rows[grdScheduleWeekdays.RowSel].Node;

            string nodeWeekDay;
            if (node.Level == SWLevel.Client) {
                Node parentNodeWeekDay = node.GetNode(NodeTypeEnum.Parent);
                nodeWeekDay = (string)parentNodeWeekDay.Row["День недели"];
            }
            else {
                nodeWeekDay = (string)node.Row["День недели"];
            }

            var selectedClientsRows = new List<int>();
            foreach (Row row in grdScheduleAgentClients.Rows) {
                if (row.Selected) {
                    selectedClientsRows.Add(row.Index);
                }
            }

            return new AgentsScheduleJobsSelectionInfo(grdScheduleWeekdays.TopRow, node.Level, (string)node.Row["Наименование партнера"], nodeWeekDay, selectedClientsRows.ToArray());
        }

        /// <summary>
        /// Maps a weekday name to its fixed day node in the tree. Any other text throws
        /// ArgumentException.
        /// </summary>
        private Node GetWeekDayNode(string weekDayName) {
            switch (weekDayName) {
                case "Понедельник":
                    return swdПонедельник;
                case "Вторник":
                    return swdВторник;
                case "Среда":
                    return swdСреда;
                case "Четверг":
                    return swdЧетверг;
                case "Пятница":
                    return swdПятница;
                case "Суббота":
                    return swdСуббота;
                case "Воскресенье":
                    return swdВоскресенье;
                default:
                    throw new ArgumentException(String.Format("Неизвестный день недели '{0}'", weekDayName), "weekDayName");
            }
        }

        /// <summary>
        /// A day node's children are taken as the rows from its first child to its last child, one
        /// index after another. A node with no children yields nothing. The rows are read lazily
        /// during enumeration.
        /// </summary>
        private IEnumerable<Row> GetSWNodeRows(Node node) {
            if (node.Children != 0) {
                int first = node.GetNode(NodeTypeEnum.FirstChild).Row.Index;
                int last = node.GetNode(NodeTypeEnum.LastChild).Row.Index;
                for (int rowIndex = first; rowIndex <= last; rowIndex++) {
                    yield return grdScheduleWeekdays.Rows[rowIndex];
                }
            }
        }

        private int GetSWNodeRowCount(Node node) {
            int count = 0;
            foreach (Row row in GetSWNodeRows(node))
                count++;
            return count;
        }

        /// <summary>
        /// A saved level other than 0 means a client row. The first child of the saved day with the
        /// same partner name is selected. If no row matches, for example because the client was
        /// removed from that day, the day row itself is selected.
        /// </summary>
        private void RestoreSelectionAgentsScheduleJobs(AgentsScheduleJobsSelectionInfo selectionInfo) {
            grdScheduleWeekdays.Redraw = false;
            int newRowSel = -1;

            // Clears the current selection before the new one is set.
            grdScheduleWeekdays.Select(new CellRange());

            Node nodeWeekDay = GetWeekDayNode(selectionInfo.ParentNodeWeekDay);

            if (selectionInfo.NodeType != 0) {
                // Определить позицию для узла-подчиненного
                foreach (Row row in GetSWNodeRows(nodeWeekDay)) {
                    if ((string)row["Наименование партнера"] == selectionInfo.NodeText) {
                        nodeWeekDay = null;
                        newRowSel = row.Index;
                        break;
                    }
                }
            }
            // Если позиция для узла-подчиненного не задана, то это узел главного уровня.
            if (nodeWeekDay != null) {
                newRowSel = nodeWeekDay.Row.Index;
            }

            grdScheduleWeekdays.Select(newRowSel, 0);
            grdScheduleWeekdays.TopRow = selectionInfo.NodeTopRow;
            grdScheduleWeekdays.Redraw = true;

            // Client grid rows are reselected by their saved indices, so the selection follows row
            // positions, not partners.
            grdScheduleAgentClients.Redraw = false;

            foreach (Row row in grdScheduleAgentClients.Rows) {
                row.Selected = Array.IndexOf(selectionInfo.ClientRows, row.Index) == -1 ? false : true;
            }

            grdScheduleAgentClients.Redraw = true;
        }

        /// <summary>
        /// Returns the day node of the selected tree row: the row itself, or its parent when a
        /// client row is selected.
        /// </summary>
        private Node SWGetCurrentWeekDayNode() {
            Node node = grdScheduleWeekdays.Rows[grdScheduleWeekdays.RowSel].Node;
            if (node.Level == SWLevel.Client) {
                node = node.GetNode(NodeTypeEnum.Parent);
            }
            return node;
        }

        /// <summary>
        /// Adds the clients selected on the map to the weekday that is current in the tree, for the
        /// agent chosen in the combo box. Every selected map item must be a client item, or the
        /// cast below throws. An empty selection just clears the map selection.
        /// </summary>
        private void TabPageAgentsScheduleOfVisitsMapViewSelectionItemsChange() {
            if (mapView.SelectedItems.Count == 0) {
                mapView.ClearSelection();
                return;
            }

            mapView.BeginUpdate();

            var agent = (AgentByUser)cbxScheduleAgents.SelectedItem;

            List<AgentScheduleJob> jobs;
            if (!_scheduleAgentToJobMap.TryGetValue(agent.Код_торгового_агента, out jobs)) {
                jobs = new List<AgentScheduleJob>();
                _scheduleAgentToJobMap[agent.Код_торгового_агента] = jobs;
            }

            Node weekDayNode = SWGetCurrentWeekDayNode();
            string weekDay = (string)weekDayNode.Row["День недели"];

            var selItems = new List<MapViewClientItem>();

            foreach (MapViewItem item in mapView.SelectedItems) {
                MapViewClientItem clientItem = (MapViewClientItem)item;

                // Clients that already have this weekday under the current agent are skipped, so
                // no day is added twice.
                if (!clientItem.ScheduleAgentData.CurrentAgentWeekDays.Contains(weekDay)) {
                    selItems.Add(clientItem);
                }
            }

            foreach (MapViewClientItem client in selItems) {
                AgentScheduleJob job = null;
                foreach (AgentScheduleJob item in jobs) {
                    if (item.КодПартнера == client.Id) {
                        job = item;
                        break;
                    }
                }

                // If the client already has a job with this agent, the weekday is added to the
                // first such job. Otherwise a new job is created under the agent's user code.
                if (job != null) {
                    ScheduleJobAddWeekDay(job.КодЗадания, job.КодРасписание, weekDay);
                }
                else {
                    ScheduleJobCreate(agent.КодПользователя, weekDay, client.Id);
                }
            }

            // Reloads everything from the database while keeping the tree and client-grid
            // selection, then clears the map selection.
            RefreshAgentsScheduleJobs(true);

            mapView.ClearSelection();
            mapView.EndUpdate();
        }

        /// <summary>
        /// Задания расписания для текущего КодТорговогоАгента и КодПартнера
        /// </summary>
        private IList<AgentScheduleJob> GetAgentClientJobs(int кодТорговогоАгента, int кодКлиента) {
            // Returns a new list, so callers can change it without affecting the job map. The list
            // is empty when the agent has no job list.
            List<AgentScheduleJob> jobs = new List<AgentScheduleJob>();

            List<AgentScheduleJob> jobstmp;
            if (_scheduleAgentToJobMap.TryGetValue(кодТорговогоАгента, out jobstmp)) {
                foreach (AgentScheduleJob job in jobstmp) {
                    if (job.КодПартнера == кодКлиента) {
                        jobs.Add(job);
                    }
                }
            }

            return jobs;
        }

        #endregion

        #region TabPageAgentsScheduleOfVisitsChange

        /// <summary>
        /// Add dragClient to schedule day of hitTest.item (hitTest.HitType == Item) 
        /// or remove dragClient from schedule (hittest.HitType == Void)
        /// </summary>
        private void TabPageAgentsScheduleOfVisitsChange(Point dropPoint, MapViewHitTest hitTest, MapViewClientItem dragClient) {
            // Добавить(перетащить) dragClient в день графика hitTest.Item
            if (hitTest.HitType == MapViewHitTestType.Item) {
                // The hit item is cast to a client item, so only client items are expected under
                // the drop point.
                var hitClient = (MapViewClientItem)hitTest.Item;

                // Dropping a client onto itself changes nothing.
                if (hitClient == dragClient)
                    return;

                // A target with no weekdays under the current agent is ignored.
                if (hitClient.ScheduleAgentData.CurrentAgentWeekDaysCount == 0)
                    return;

                AddWeekDaysToScheduleJob(hitClient, dragClient);
            }
            // Убрать dragClient с графика
            else {
                // Every hit type other than Item, not just Void, removes the dragged client's
                // weekdays.
                RemoveWeekDaysFromScheduleJob(dragClient);
            }
        }
        #endregion

    }
}
