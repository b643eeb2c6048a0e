/*
 * Drives the map-market form's map view. It sets the visibility and draw mode of client and
 * warehouse items from lookup dictionaries, filters the partner binding source, and builds
 * HTML-like tooltip text from grid rows or GPS data, which it shows through sttMapItem at the
 * item's centre. It also picks another loaded map when the user scrolls or zooms out. The
 * _nowSwitchMap flag, set by SwitchMapTo, makes TrySwitchMap refuse while a switch is under way.
 * Many helpers walk grdWorkTransport, whose tree nodes are transports, route sheets and documents
 * by WTLevel, to find nodes and collect ids.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using C1.Win.C1Command;

using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Properties;

namespace GaldaTix.MapMarket {
    public partial class MainForm : Form {
        /// <summary>
        /// Shows an item only when one of the two work dictionaries holds an entry under its Id
        /// that is == to the item itself, so a matching Id alone is not enough. Every item is also
        /// set to pie drawing with transport data.
        /// </summary>
        private void SetWorkMapViewClientsVisibility() {
            SetMapViewClientsProps(delegate(MapViewClientItem item) {
                MapViewClientItem value;
                // && binds tighter than ||, so each lookup is paired with its own comparison. The
                // second TryGetValue runs only when the first test fails, which is why the out
                // variable can be reused.
                item.Visible = _workDocClientsVisibility.TryGetValue(item.Id, out value) && value == item ||
                               _workTransClientsVisibility.TryGetValue(item.Id, out value) && value == item;
                item.DrawMode = MapViewClientItemDrawMode.Pie;
                item.DataType = MapViewClientDataType.Transport;
            });
        }

        /// <summary>
        /// Same rule as for clients, applied to warehouse items using the two warehouse
        /// dictionaries. The data type is left unchanged here.
        /// </summary>
        private void SetWorkMapViewWarehouseVisibility() {
            SetMapViewWarehousesProps(delegate(MapViewWarehouseItem item) {
                MapViewWarehouseItem value;
                item.Visible = _workDocWarehousesVisibility.TryGetValue(item.Id, out value) && value == item ||
                               _workTransWarehousesVisibility.TryGetValue(item.Id, out value) && value == item;
                item.DrawMode = MapViewClientItemDrawMode.Pie;
            });
        }

        /// <summary>
        /// Applies one visibility to every client item, switches them to schedule-agent data and
        /// clears any selection.
        /// </summary>
        private void SetScheduleAgentsMapViewClientVisibility(bool visible) {
            SetMapViewClientsProps(delegate (MapViewClientItem item) {
                item.Visible = visible;
                item.DrawMode = MapViewClientItemDrawMode.Pie;
                item.DataType = MapViewClientDataType.ScheduleAgent;
                item.Selected = false;
            });
        }

        /// <summary>
        /// Converts the geo rectangle first to map image coordinates and then to control client
        /// coordinates, so the 3-pixel red outline lines up with what is on screen. The pen is
        /// disposed after drawing.
        /// </summary>
        private void DrawGeoRect(GeoRectangle geoRectangle, Graphics graphics) {
            var rect = mapView.Map.GeoRectangleToImageRectangle(geoRectangle);
            var clientRect = mapView.MapToClient(rect);
            using (var pen = new Pen(Color.Red, 3)) {
                graphics.DrawRectangle(pen, clientRect);
            }
        }

        /// <summary>
        /// Rebuilds the work-list part of the partner filter from the documents grid, reading rows
        /// from index 2 onward. Unchecking the range box, or finding no row with a client
        /// operation, leaves this part empty, so only the search filter applies. Duplicate codes
        /// are kept as they are.
        /// </summary>
        private void UpdateWorkListFilterClients() {
            _clientWorkListFilter = string.Empty;

            if (cbxWorkListRange.Checked) {
                var codes = new List<int>();
                for (int row = 2; row < grdWorkDocuments.Rows.Count; row++) {
                    if (ValidClientOperations.Contains((string)grdWorkDocuments.Rows[row]["Операция"])) {
                        codes.Add((int)grdWorkDocuments.Rows[row]["Код партнера"]);
                    }
                }
                if (codes.Count != 0) {
                    var sb = new StringBuilder("[Код партнера] IN (");
                    for (int i = 0; i < codes.Count; i++) {
                        // Every code but the last gets a trailing comma and the last closes the
                        // bracket. For example, codes 5, 7 and 9 give "[Код партнера] IN (5,7,9)".
                        sb.Append(i != codes.Count - 1 ? string.Format("{0},", codes[i]) : string.Format("{0})", codes[i]));
                    }
                    _clientWorkListFilter = sb.ToString();
                }
            }
            SetGrdClientFilters();
        }

        /// <summary>
        /// " AND " is inserted only when both parts are non-empty. Search "A" with work list ""
        /// gives "A", and "" with "B" gives "B", so no dangling operator can appear.
        /// </summary>
        private void SetGrdClientFilters() {
            string filter = _clientSearchFilter;
            if (!string.IsNullOrEmpty(_clientSearchFilter) && !string.IsNullOrEmpty(_clientWorkListFilter)) {
                filter += " AND ";
            }
            filter += _clientWorkListFilter;
            rSСписокпартнеровдлякартыBindingSource.Filter = filter;
        }

        /// <summary>
        /// Falls back to the settings page when the saved page name is unknown, or when HaveBinding
        /// is false and the page is not the settings page. On that fallback, the map sub-tab is
        /// also stored as the last sub-page.
        /// </summary>
        private void SwitchToLastTabPage() {
            var page = _dockingTabSwitcher.GetDockingTabPageByName(Settings.Default.LastTabPage);
            if (page == null || (!HaveBinding && page != tabPageSettings)) {
                page = tabPageSettings;
                Settings.Default.LastSubTabPage = tabPageSettingsMap.Name;
            }
            _dockingTabSwitcher.SetSelectedTabPage(page);
        }

        /// <summary>
        /// Leaving the degree editor replays the grid's AfterEdit handler for the editor's row and
        /// column, so its value goes through the same handling as a normal grid edit.
        /// </summary>
        private void DegreeEditorLeave(object sender, EventArgs e) {
            grdControlPoints_AfterEdit(this, new RowColEventArgs(_degreeEditor.Row, _degreeEditor.Col));
        }

        /// <summary>
        /// Shows nothing when the GPS table failed to fill or the client has no route sheets.
        /// Otherwise each route sheet gets its number, date (dd.MM.yy), weight and volume with two
        /// decimals and group separators, then its document count and numbers.
        /// </summary>
        private void ShowTabPageGpsObserveTrackToolTop(MapViewClientItem item) {
            if (_gpsSourceTable.FillFailed) {
                return;
            }
            List<GpsSourceTable.DocMList> mlists = _gpsSourceTable.GetClientMLists(item.Id);
            if (mlists.Count == 0) {
                return;
            }
            var sb = new StringBuilder();
            Point p = Utils.CenterRectangle(item.DrawBounds);
            sb.Append("<center>").Append("Партнер").Append("</center>")
                .Append("<b>")
                .Append(item.Text)
                .Append("</b>")
                .Append("<hr color=black size=1 noshade>");
            foreach (var mlist in mlists) {
                sb.Append("<table>");
                sb.Append("<tr><td><b>Маршрутный лист </b></td><td align='right'>").Append(mlist.Number).Append("</td></tr>");
                sb.Append("<tr><td><b>Дата </b></td><td align='right'>").AppendFormat("{0:dd.MM.yy}", mlist.Date).Append("</td></tr>");
                sb.Append("<tr><td><b>Вес </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", mlist.Weight).Append("</td></tr>");
                sb.Append("<tr><td><b>Объем </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", mlist.Capacity).Append("</td></tr>");
                sb.Append("</table>");
                sb.Append("<hr color=black size=1 noshade>")
                    .Append("<b>Документов: </b>").Append(mlist.NaklCount)
                    .Append("<br>")
                    .Append("<b>Номер(а):</b>")
                    .Append("<br>");
                // Collects the route sheet's document numbers so AddNumbersToStringBuilder can
                // wrap them.
                List<string> numbers = new List<string>();
                foreach (GpsSourceTable.DocNakl nakl in mlist.Nakls) {
                    numbers.Add(nakl.Number);
                }
                AddNumbersToStringBuilder(sb, numbers);
            }
            sttMapItem.Show(sb.ToString(), mapView, p);
        }

        /// <summary>
        /// Title and name both depend on the source type. Any type other than Агент takes the
        /// transport branch, where Source is cast to Transport.
        /// </summary>
        private void ShowTabPageGpsObserveLiveToolTop(MapViewGpsItem gpsItem) {
            GpsSource gpsSource = gpsItem.GpsSource;
            var sourceTitle = gpsSource.SourceType == GpsSourceType.Агент ? "Торговый агент" : "Транспорт";
            var sourceName = gpsSource.SourceType == GpsSourceType.Агент ? ((Agent)gpsSource.Source).Фио_агента : ((Transport)gpsSource.Source).Номер_транспорта;
            var sb = new StringBuilder();
            sb.Append("<b>").Append(sourceTitle).Append("</b>")
                .Append("<hr color=black size=1 noshade>");
            sb.Append(sourceName).Append("<br>")
                .Append(Utils.DateTimeToString(gpsSource.Time));
            var location = Utils.CenterRectangle(gpsItem.DrawBounds);
            sttMapItem.Show(sb.ToString(), mapView, location);
        }

        /// <summary>
        /// Uses the Text of the client item found by the order's ClientId as the heading.
        /// </summary>
        private void ShowTabPageAgentsCommitedOrdersToolTip(MapViewCommitedOrderItem item) {
            MapViewClientItem clientItem = GetClientItemById(item.ClientId);
            var sb = new StringBuilder();
            sb.Append("<b>").Append("Подтвержденный заказ от").Append("<br>").AppendFormat("{0}", clientItem.Text)
                .Append("</b>")
                .Append("<hr color=black size=1 noshade>");
            Point location = Utils.CenterRectangle(item.DrawBounds);
            sttMapItem.Show(sb.ToString(), mapView, location);
        }

        private void ShowTabPageAgentsOrdersToolTip(MapViewWorkItem item) {
            var sb = new StringBuilder();
            sb.Append("<b>").Append(item.Text).Append("</b>").Append("<hr color=black size=1 noshade>");
            Point location = Utils.CenterRectangle(item.DrawBounds);
            sttMapItem.Show(sb.ToString(), mapView, location);
        }

        /// <summary>
        /// Lists, for each agent id in the item's schedule map, that agent's name and visit days.
        /// An agent missing from _agentByUserTable is skipped together with its days.
        /// </summary>
        private void ShowTabPageAgentsScheduleOfVisitsToolTip(MapViewClientItem item) {
            Point location = Utils.CenterRectangle(item.DrawBounds);
            var sb = new StringBuilder();
            sb.Append("<b>").Append(item.Text).Append("</b>").Append("<hr color=black size=1 noshade>");
            foreach (var pair in item.ScheduleAgentData.AgentToDaysMap) {
                int idAgent = pair.Key;
                AgentByUser agentByUser = _agentByUserTable.Find(a => a.Код_торгового_агента == idAgent);
                if (agentByUser != null) {
                    sb.Append("<b>").AppendFormat("Торговый агент: {0}", agentByUser.Фио_агента).Append("</b>")
                        .Append("<br>");
                    List<string> days = pair.Value;
                    foreach (string day in days) {
                        sb.Append(day).Append("<br>");
                    }
                }
            }
            sttMapItem.Show(sb.ToString(), mapView, location);
        }

        /// <summary>
        /// Has two modes. With no transport, it totals every matching document row in
        /// grdWorkDocuments. Otherwise each route-sheet node gets its own totals from its document
        /// rows. For example, a route sheet whose two matching documents weigh 10.5 and 4.5 shows
        /// weight 15.00 and a count of 2.
        /// </summary>
        private void ShowTabPageWorkToolTip(MapViewWorkItem item) {
            float weight = .0f;
            float capacity = .0f;
            var sb = new StringBuilder();
            bool warehouse = item is MapViewWarehouseItem;
            sb.Append("<center>").Append(warehouse ? "Склад" : "Партнер").Append("</center>")
                .Append("<b>")
                .Append(item.Text)
                .Append("</b>")
                .Append("<hr color=black size=1 noshade>");
            Point location = Utils.CenterRectangle(item.DrawBounds);
            // The documents section is added only if at least one row matched, so an item without
            // documents shows just its header.
            if (item.TransportData.TransportCount == 0) {
                var numbers = new List<string>();
                for (int row = 2; row < grdWorkDocuments.Rows.Count; row++) {
                    if (IsDocumentOf(item, (int)grdWorkDocuments[row, "Код партнера"], (string)grdWorkDocuments[row, "Операция"])) {
                        // These cells are unboxed as double and then narrowed to float. A cell
                        // holding another boxed type throws InvalidCastException.
                        weight += (float)(double)grdWorkDocuments[row, "Вес"];
                        capacity += (float)(double)grdWorkDocuments[row, "Объем"];
                        numbers.Add((string)grdWorkDocuments[row, "№ док"]);
                    }
                }
                if (numbers.Count != 0) {
                    sb.Append("<table>");
                    sb.Append("<tr><td><b>Вес </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", weight).Append("</td></tr>");
                    sb.Append("<tr><td><b>Объем </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", capacity).Append("</td></tr>");
                    sb.Append("</table>");
                    sb.Append("<hr color=black size=1 noshade>")
                        .Append("<b>Документов: </b>").Append(numbers.Count).Append("<br>");
                    sb.Append("<b>Номер(а):</b>")
                        .Append("<br>");
                    AddNumbersToStringBuilder(sb, numbers);
                }
            }
            else {
                for (int row = grdWorkTransport.Rows.Fixed;
                     row < grdWorkTransport.Rows.Count;
                     row++) {
                    Node node = grdWorkTransport.Rows[row].Node;
                    if (node != null && node.Level == WTLevel.MList) {
                        // Totals are reset for each route sheet, so figures are never carried from
                        // one sheet to the next.
                        weight = 0;
                        capacity = 0;
                        var numbers = new List<string>();
                        if (node.Children != 0) {
                            foreach (
                                Row subRow in WTEnumRowInNode(node)) {
                                if (IsDocumentOf(item, (int)subRow[WTCol.IdClient], (string)subRow[WTCol.TypeOperation])) {
                                    // Unlike the documents grid, transport grid cells are unboxed
                                    // straight to float.
                                    weight += (float)subRow[WTCol.Weight];
                                    capacity += (float)subRow[WTCol.Capacity];
                                    numbers.Add((string)subRow[WTCol.Number]);
                                }
                            }
                        }
                        // A route sheet with no documents for this item is left out of the
                        // tooltip.
                        if (numbers.Count != 0) {
                            sb.Append("<table>");
                            sb.Append("<tr><td><b>Маршрутный лист </b></td><td align='right'>").Append(node.Row[WTCol.Number]).Append("</td></tr>");
                            sb.Append("<tr><td><b>Вес </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", weight).Append("</td></tr>");
                            sb.Append("<tr><td><b>Объем </b></td><td align='right'>").AppendFormat("{0:#,##0.00}", capacity).Append("</td></tr>");
                            sb.Append("</table>");
                            sb.Append("<hr color=black size=1 noshade>")
                                .Append("<b>Документов: </b>").Append(numbers.Count);
                            sb.Append("<br>")
                                .Append("<b>Номер(а):</b>")
                                .Append("<br>");
                            AddNumbersToStringBuilder(sb, numbers);
                        }
                    }
                }
            }
            sttMapItem.Show(sb.ToString(), mapView, location);
        }

        /// <summary>
        /// Wraps numbers using a rough width estimate: 5 per character plus 10 per separator, with
        /// a break once the estimate passes 150. With 8-character numbers, each adds 50, giving 50,
        /// 100, 150 and then 200. The fifth number therefore starts a new line, so four fit per
        /// line.
        /// </summary>
        private static void AddNumbersToStringBuilder(StringBuilder sb, IList<string> numbers) {
            int n = 0;
            for (int i = 0; i < numbers.Count; i++) {
                if (n > 150) {
                    sb.Append("<br>");
                    n = 0;
                }
                sb.Append(numbers[i]);
                n += numbers[i].Length * 5;
                if (i != numbers.Count - 1) {
                    sb.Append(", ");
                    n += 10;
                }
            }
        }

        /// <summary>
        /// Returns the centre of the node row's first-column cell, in grid client coordinates.
        /// </summary>
        private Point GetWorkTransportNodeCenter(Node node) {
            Rectangle rect = grdWorkTransport.GetCellRect(node.Row.Index, 0);
            return Utils.CenterRectangle(rect);
        }

        /// <summary>
        /// Redraw is off while scanning. Only the first route sheet with the given id is selected,
        /// and it is left collapsed. Redraw is turned back on whether or not a match was found.
        /// </summary>
        private void SelectMListById(int mlistId) {
            grdWorkTransport.Redraw = false;
            for (int row = grdWorkTransport.Rows.Fixed;
                 row < grdWorkTransport.Rows.Count;
                 row++) {
                Node node = grdWorkTransport.Rows[row].Node;
                if (node != null &&
                    node.Level == WTLevel.MList && (int)node.Row[WTCol.Id] == mlistId) {
                    node.Expanded = true;
                    node.Expanded = false;
                    node.Select();
                    break;
                }
            }
            grdWorkTransport.Redraw = true;
        }

        /// <summary>
        /// Returns the elements of b that have no Equals match in a, keeping b's order and
        /// duplicates. For example, a = {1, 2} and b = {2, 3, 3} give {3, 3}. Each element of b
        /// scans all of a.
        /// </summary>
        private static T[] SubstactArray<T>(T[] a, T[] b) {
            var result = new List<T>();
            Array.ForEach(b, delegate(T itemB) {
                    if (!Array.Exists(a, delegate(T itemA) {
                                    return itemA.Equals(itemB);
                                })) {
                        result.Add(itemB);
                    }
                });
            return result.ToArray();
        }

        /// <summary>
        /// The argument fills the placeholder with the singular or the plural ending, depending on
        /// whether one document is being moved.
        /// </summary>
        private DialogResult AskChangeTransport(bool oneNakl) {
            return AskBox.ShowYesNo("Переместить накладн{0} в другую машину?", new object[] { oneNakl ? "ую" : "ые" });
        }

        /// <summary>
        /// Linear scan over the non-fixed rows for a transport-level node with the given id.
        /// Returns null when none matches.
        /// </summary>
        private Node GetTransportNodeById(int idTransport) {
            for (int row = grdWorkTransport.Rows.Fixed;
                     row < grdWorkTransport.Rows.Count;
                     row++) {
                Node node = grdWorkTransport.Rows[row].Node;
                if (node != null && node.Level == WTLevel.Auto && (int)node.Row[WTCol.Id] == idTransport) {
                    return node;
                }
            }
            return null;
        }

        /// <summary>
        /// Same scan as for transports, but at route-sheet level.
        /// </summary>
        private Node GetMlistNodeById(int idMlist) {
            for (int row = grdWorkTransport.Rows.Fixed;
                     row < grdWorkTransport.Rows.Count;
                     row++) {
                Node node = grdWorkTransport.Rows[row].Node;
                if (node != null && node.Level == WTLevel.MList && (int)node.Row[WTCol.Id] == idMlist) {
                    return node;
                }
            }
            return null;
        }

        /// <summary>
        /// Outlines only on the settings page's map sub-tab, and only when the current map can
        /// transform and is itself listed in _mapInfo. Each other active map is outlined only when
        /// the current map's rectangle contains it entirely.
        /// </summary>
        private void DrawMapRects(PaintEventArgs e) {
            if (dockingTab.SelectedTab != tabPageSettings || dockingTabSettings.SelectedTab != tabPageSettingsMap
               || _currentMap == null || !_currentMap.CanTransform || _mapInfo == null ||
               Array.Find(_mapInfo, delegate(MapInfo m) {
                                        return m.Map == _currentMap;
                                    }) == null) {
                return;
            }
            foreach (MapInfo info in _mapInfo) {
                if (info.Active && info.Map != _currentMap) {
                    if (mapView.Map.MapRectangle.Contains(info.Map.MapRectangle)) {
                        DrawGeoRect(info.Map.MapRectangle, e.Graphics);
                    }
                }
            }
        }

        /// <summary>
        /// Scrolling looks for a sharper map under the view centre, and zooming out looks for a
        /// wider map that contains the current one. It returns true after a switch, and also after
        /// a zoom out that found no containing map. It returns false when no switch occurs in the
        /// other cases or when a switch is already in progress.
        /// </summary>
        private bool TrySwitchMap(MapViewZoomType zoomType, PaintDotNet.ScaleFactor oldZoom, PaintDotNet.ScaleFactor newZoom) {
            if (_nowSwitchMap) {
                return false;
            }

            GeoRectangle visibleGeoRect = mapView.VisibleGeoMapRectangle;
            GeoPoint center = visibleGeoRect.Center;
            MapInfo best = null;

            if (zoomType == MapViewZoomType.MapScroll) {
                // A scroll that also changed the zoom is not a candidate for switching.
                if (newZoom != oldZoom) {
                    return false;
                }
                // Both maxima start at MinValue so the first qualifying map is always taken.
                double maxLength = double.MinValue;
                double maxQuality = double.MinValue;

                foreach (MapInfo info in _mapInfo) {
                    if (info.Active && info.Map != _currentMap) {
                        GeoRectangle geoRect = info.Map.MapRectangle;
                        if (geoRect.Contains(center) &&
                            info.Map.QualityRatio > mapView.Map.QualityRatio) {
                            GeoRectangle inter = GeoRectangle.Intersect(mapView.VisibleGeoMapRectangle, info.Map.MapRectangle);
                            double len = GetLength(inter);
                            // A later map replaces the current best only if it beats it on both
                            // overlap diagonal and quality ratio. A map with longer overlap but
                            // lower quality than the current best is passed over.
                            if (!inter.IsEmpty && len > maxLength &&
                                info.Map.QualityRatio > maxQuality) {
                                best = info;
                                maxLength = len;
                                maxQuality = info.Map.QualityRatio;
                            }
                        }
                    }
                }
            }
            // A zoom in, even one at the largest factor that keeps the zoom, never switches.
            else if (zoomType == MapViewZoomType.Out) {
                // If the zoomed image still fills the view in either dimension, the switch is
                // refused whenever the zoom actually changed. Switching therefore happens once the
                // image is smaller than the view in both dimensions, or when the zoom did not
                // change.
                Size imageSize = newZoom.ScaleSize(_currentMap.ImageSize);
                if (imageSize.Width >= mapView.ClientSize.Width || imageSize.Height >= mapView.ClientSize.Height) {
                    if (oldZoom != newZoom) {
                        return false;
                    }
                }
                double maxLength = Double.MinValue;
                foreach (MapInfo info in _mapInfo) {
                    if (info.Active && info.Map != _currentMap) {
                        double len = GetLength(info.Map.MapRectangle);
                        GeoRectangle geoRect = info.Map.MapRectangle;
                        // A candidate must contain the view centre and the whole current map.
                        // Among those, the one with the longest diagonal wins.
                        if (geoRect.Contains(center)) {
                            if (info.Map.MapRectangle.Contains(mapView.Map.MapRectangle)) {
                                if (len > maxLength) {
                                    best = info;
                                    maxLength = len;
                                }
                            }
                        }
                    }
                }
                // No containing map was found: reports true without switching.
                if (best == null) {
                    return true;
                }
            }
            if (best != null) {
                // The wait cursor is disposed once the switch ends. zoomIn is true only for the
                // scroll case.
                using (var cursor = new AppWaitCursor()) {
                    SwitchMapTo(best.Map, zoomType == MapViewZoomType.MapScroll);
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sets the flag first so the switch message is drawn and TrySwitchMap refuses re-entry.
        /// The visible geo rectangle is captured before loading and reapplied after, keeping the
        /// same area in view. In sequence mode, the main-warehouse point is recomputed in the new
        /// map's pixel coordinates.
        /// </summary>
        private void SwitchMapTo(MapFile map, bool zoomIn) {
            _nowSwitchMap = true;
            mapView.BeginUpdate();
            GeoRectangle oldVisibleRect = mapView.VisibleGeoMapRectangle;
            DrawSwitchMapMessage();
            LoadMapFromMapFile(map, false);
            mapView.SetVisibleGeoMapRectangle(oldVisibleRect, zoomIn);
            GeoPoint geoPoint;
            if (_sequenceMode &&
                _mainWarehousePosMap.TryGetValue(sequenceIdMainWarehouse, out geoPoint)) {
                развозSequenceOperations.ТочкаГлавногоСклада = mapView.Map.GeoPointToPoint(geoPoint);
            }
            mapView.EndUpdate();
            _nowSwitchMap = false;
        }

        /// <summary>
        /// Snapshots the current map, zoom factor and centre for RestoreCurrentMapViewSettingsInfo.
        /// </summary>
        private MapViewSettingsInfo SaveCurrentMapViewSettingsInfo() {
            return new MapViewSettingsInfo(mapView.Map, mapView.ZoomFactor, mapView.CenterMap);
        }

        /// <summary>
        /// Ignores null. If the saved map differs from the current one, it must be an active entry
        /// in _mapInfo, or nothing is restored, zoom and centre included. Zoom is applied before
        /// centre, inside one update.
        /// </summary>
        private void RestoreCurrentMapViewSettingsInfo(MapViewSettingsInfo settingsInfo) {
            if (settingsInfo == null) {
                return;
            }
            MapInfo mapInfo = null;
            if (mapView.Map != settingsInfo.MapSource) {
                MapSource map = settingsInfo.MapSource;
                mapInfo = Array.Find(_mapInfo, m => m.Active && m.Map == map);
                if (mapInfo == null) {
                    return;
                }
            }
            mapView.BeginUpdate();
            if (mapInfo != null) {
                SwitchMapTo(mapInfo.Map, false);
            }
            mapView.ZoomFactor = settingsInfo.ZoomFactor;
            mapView.CenterMap = settingsInfo.CenterMap;
            mapView.EndUpdate();
        }

        /// <summary>
        /// Diagonal of the rectangle, treating the longitude and latitude spans as plain numbers.
        /// Spans of 3 and 4 give 5.
        /// </summary>
        private static double GetLength(GeoRectangle rect) {
            return Math.Sqrt((double)(
                rect.SizeLong * rect.SizeLong +
                rect.SizeLat * rect.SizeLat));
        }

        /// <summary>
        /// Writes the agent's colour to the database with a single UPDATE, formatting both integers
        /// into the command text.
        /// </summary>
        private void UpdateAgentColor(int agentId, int color, bool updateDataSetTable) {
            string query = string.Format(
                "UPDATE [Торговые агенты] " +
                "SET [Цвет] = {0} " +
                "WHERE [Торговые агенты].[Код торгового агента] = {1}",
                color, agentId);
            using (SqlCommand cmd = MarketDB.CreateSqlCommand(query)) {
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Runs only in the by-orders mode. Every order track and committed-order track is set to
        /// show the span from the slider's minimum to its current value. EndUpdate sits in finally,
        /// so the update is closed even if a track throws.
        /// </summary>
        private void UpdateAgentsTracksWorkInterval() {
            if (!IsShowAgentsGridTypeByOrders) {
                return;
            }
            mapView.BeginUpdate();
            try {
                foreach (MapViewTrack track in _agentsOrderTrackVisibility.Values) {
                    track.ViewableInterval = new DateTimeInterval(
                        agentsTrackPanel1.Minimum,
                        agentsTrackPanel1.Value);
                }
                foreach (MapViewTrack track in _agentsCommitedOrderTrackVisibility.Values) {
                    track.ViewableInterval = new DateTimeInterval(
                        agentsTrackPanel1.Minimum,
                        agentsTrackPanel1.Value);
                }
            }
            finally {
                mapView.EndUpdate();
            }
        }

        /// <summary>
        /// The date range, the committed-orders box and the track bar panel follow the by-orders
        /// mode. Map items are shown in both modes.
        /// </summary>
        private void EnableDisableAgentsTabControls() {
            rangeDatesAgentsOrders.Enabled = IsShowAgentsGridTypeByOrders;
            cbxShowCommitedOrders.Enabled = IsShowAgentsGridTypeByOrders;
            splitMapViewAndAgentTrackBar.Panel2Collapsed = !IsShowAgentsGridTypeByOrders;
            mapView.ShowItems = true;
            mapView.ShowTrack = IsShowAgentsGridTypeByOrders;
        }

        /// <summary>
        /// Draws only while a switch is in progress, onto a temporary Graphics from the control
        /// that is disposed straight after.
        /// </summary>
        private void DrawSwitchMapMessage() {
            if (!_nowSwitchMap) {
                return;
            }
            using (Graphics graphics = mapView.CreateGraphics()) {
                DrawSwitchMap(graphics);
            }
        }

        /// <summary>
        /// Both arguments are checked before any track is touched.
        /// </summary>
        private static void ForTrack(Dictionary<int, MapViewTrack> tracks, Action<MapViewTrack> action) {
            if (tracks == null) {
                throw new ArgumentNullException("tracks");
            }
            if (action == null) {
                throw new ArgumentNullException("action");
            }
            foreach (MapViewTrack track in tracks.Values) {
                action(track);
            }
        }

        /// <summary>
        /// Yields rows from the first to the last direct child's index, inclusive. For a route
        /// sheet, whose children are documents, this is exactly its documents. Descendants of the
        /// last child are not included.
        /// </summary>
        private IEnumerable<Row> WTEnumRowInNode(Node node) {
            if (node.Children != 0) {
                int first = ((RowCol)node.GetNode(NodeTypeEnum.FirstChild).Row).Index;
                int last = ((RowCol)node.GetNode(NodeTypeEnum.LastChild).Row).Index;
                for (int rowIndex = first; rowIndex <= last; rowIndex++) {
                    yield return grdWorkTransport.Rows[rowIndex];
                }
            }
        }

        /// <summary>
        /// Unlike the single-argument overload, this one extends the range past the last child so
        /// its descendants are included.
        /// </summary>
        private IEnumerable<Row> WTEnumRowInNode(Node node, int level) {
            if (node.Children != 0) {
                int first = ((RowCol)node.GetNode(NodeTypeEnum.FirstChild).Row).Index;
                int last = ((RowCol)node.GetNode(NodeTypeEnum.LastChild).Row).Index;
                // For example, a transport at row 5 with route sheets at 6 and 9 and documents at
                // 7, 8, 10 and 11. The last child is 9, and last moves on to 10 and 11 because
                // they are deeper. It stops at the first row no deeper than the transport.
                while (last + 1 < grdWorkTransport.Rows.Count &&
                       grdWorkTransport.Rows[last + 1].Node.Level > node.Level) {
                    last++;
                }
                for (int rowIndex = first; rowIndex <= last; rowIndex++) {
                    // Filters the node's whole subtree range by node level: 1 for route sheets,
                    // 2 for documents.
                    if (grdWorkTransport.Rows[rowIndex].Node.Level == level) {
                        yield return grdWorkTransport.Rows[rowIndex];
                    }
                }
            }
        }

        /// <summary>
        /// Counts by enumerating the level-filtered subtree.
        /// </summary>
        private int WTCountRowInNode(Node node, int level) {
            int count = 0;
            foreach (var row in WTEnumRowInNode(node, level)) {
                count++;
            }
            return count;
        }

        private int GetMListCount(Node transport) {
            return WTCountRowInNode(transport, WTLevel.MList);
        }

        private int GetNaklCount(Node mlist) {
            return WTCountRowInNode(mlist, WTLevel.Nakl);
        }

        /// <summary>
        /// Collects every document id under the transport, across all of its route sheets.
        /// </summary>
        private int[] GetNaklsFromTransportNode(Node transport) {
            var naklIds = new List<int>();
            foreach (var row in WTEnumRowInNode(transport, WTLevel.Nakl)) {
                naklIds.Add((int)row[WTCol.Id]);
            }
            return naklIds.ToArray();
        }

        /// <summary>
        /// The list is pre-sized to the node's child count. The ids come from the direct-child row
        /// range.
        /// </summary>
        private int[] GetNaklsFromMlistNode(Node mlist) {
            var naklIds = new List<int>(mlist.Children);
            foreach (var row in WTEnumRowInNode(mlist)) {
                naklIds.Add((int)row[WTCol.Id]);
            }
            return naklIds.ToArray();
        }

        // Partner and warehouse codes overlap, so a document belongs to an item only when its
        // operation is of the item's kind too.
        private static bool IsDocumentOf(MapViewWorkItem item, int partnerId, string operation) {
            // The is test binds tighter than ==, which binds tighter than &&. For example, a
            // warehouse item with a warehouse operation gives true == true, while a client item
            // with the same partner id gives true == false and is rejected.
            return partnerId == item.Id && ValidWarehouseOperations.Contains(operation) == item is MapViewWarehouseItem;
        }

        private int[] GetNaklsFromMlistNode(Node mlist, MapViewWorkItem client) {
            var naklIds = new List<int>(mlist.Children);
            foreach (var row in WTEnumRowInNode(mlist)) {
                // Only documents of the given partner, by columns 11 and 14, are returned.
                if (IsDocumentOf(client, (int)row[WTCol.IdClient], (string)row[WTCol.TypeOperation])) {
                    naklIds.Add((int)row[WTCol.Id]);
                }
            }
            return naklIds.ToArray();
        }

        /// <summary>
        /// Collects route-sheet ids under a transport, pre-sizing the list to its child count.
        /// </summary>
        private int[] GetMListFromTransportNode(Node transport) {
            var mlistIds = new List<int>(transport.Children);
            foreach (var row in WTEnumRowInNode(transport, WTLevel.MList)) {
                mlistIds.Add((int)row[WTCol.Id]);
            }
            return mlistIds.ToArray();
        }

        /// <summary>
        /// Dispatches on the level of the first dragged row's node, passing the node at the drop
        /// row as the target. Any other level does nothing.
        /// </summary>
        private void DragInternalTransport(Point dropPoint, int dstRow, DragDropInfo dragInfo) {
            var dragData = (DragDropRows)dragInfo.Data;
            Node src = grdWorkTransport.Rows[dragData.FirstRow].Node;
            Node dst = grdWorkTransport.Rows[dstRow].Node;
            switch (src.Level) {
                case WTLevel.Auto:
                    DragInternalTransportSrcAuto(dropPoint, src, dst);
                    break;
                case WTLevel.MList:
                    DragInternalTransportSrcMList(dropPoint, src, dst);
                    break;
                case WTLevel.Nakl:
                    DragInternalTransportSrcNakl(dropPoint, src, dst);
                    break;
            }
        }
    }
}
