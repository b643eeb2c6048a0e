/*
 * Handles the map tab of the main form. It turns a raster image into a map file while a progress
 * window that can be cancelled is shown, fills the control point and map grids, and closes the
 * current map. It loads partner and warehouse items into the map view, keeps them in two
 * dictionaries keyed by id, and styles them through one shared properties proxy. It builds the
 * work transport tree in three levels (vehicle, route list, invoice) from the transport grid and
 * from database queries run for each vehicle. While building the tree it marks the map items each
 * invoice serves and totals the free weight and volume. The collapse state of that tree can be
 * saved to a list and restored after a rebuild, matched by id and level.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Properties;

namespace GaldaTix.MapMarket
{
    public partial class MainForm : Form
    {
        #region Создание карты из растровой картинки
        //Создание карты из растровой картинки
        private void CreateMapFileFromImage(string imageFileName, string mapFileName)
        {
            // Stays null if creation throws, and the check after the progress window then skips
            // loading.
            MapFile mapFile = null;
            // Captured by both lambdas: the cancel event of the window sets it, and the progress
            // callback reads it.
            bool cancel = false;

            //Показываем окно прогресса
            using (ProgressForm frm = new ProgressForm
                {
                    Caption = @"Создание файла карты",
                    CanCanceled = true 
                })
            {
                // Only raises the flag. Creation stops later, when the progress callback next runs
                // and sets e.Cancel.
                frm.ProgressCanceled += (sender, e) => 
                {
                    cancel = true;
                };
                // Shown modeless, so FromFile runs on the UI thread while the window stays on
                // screen.
                frm.Show(this);
                //Eventhandler для создание карты, отображение прогресса
                try
                {
                    // The callback runs during creation. Once the flag is set, it asks to cancel
                    // instead of updating the window.
                    mapFile = MapFile.FromFile(imageFileName, mapFileName,
                                                 (sender, e) =>
                                                     {
                                                         //Отмена создания карты
                                                         if (cancel)
                                                             e.Cancel = true;
                                                         else
                                                         {
                                                             // The cast truncates the percentage, for example
                                                             // 42.9 becomes 42.
                                                             frm.Value = (int)e.ProgressPercentage; //процент выполнения
                                                             frm.Message = e.Text; //наименование операции
                                                             // Pumps messages so the window repaints and a click
                                                             // on cancel can reach the handler; without it the
                                                             // flag could not be set while creation runs.
                                                             Application.DoEvents();
                                                         }
                                                     }, null);

                }
                catch (Exception ex)
                {
                    // The error is shown, not rethrown; mapFile stays null, so the method returns
                    // once the window is closed.
                    ErrorBox.Show(ex, @"Не могу создать карту.");
                }
                // Reached on both the success and the error path, before the using block disposes
                // the window.
                frm.Close(); //закрыть окно прогресса
            }
            //Если карта создана, проверяем готовность картографа и грида контрольных точек
            if ((cancel) || (mapFile == null))
                return;

            //Готовим картограф и грид к отображению карты 
            CloseMap();
            // CloseMap has already raised this flag; it is set again right before the new map is
            // loaded.
            _disableMapSwitch = true;
            LoadMapFromMapFile(mapFile, false);
            // Called after loading because FillControlPointGrid returns at once while mapView.Map
            // is null.
            FillControlPointGrid();
        }
        #endregion

        #region Привязка контрольных точек
        //Привязка контрольных точек
        private bool BindControlPointsFromGrid()
        {
            // On failure IsControlPointChanged keeps its value, so the grid still counts as
            // edited, and callers get false.
            if (!mapView.TryBindControlPoints())
            {
                ErrorBox.Show("Ошибка привязки!");
                return false;
            }
            // Cleared only after a successful bind.
            IsControlPointChanged = false;
            return true;
        }
        #endregion

        #region Заполнение грида контрольных точек
        //Заполнение грида контрольных точек
        private void FillControlPointGrid()
        {
            //Если карта не установлена - выходим
            if (mapView.Map == null)
                return;

            // Drawing is held off while the columns are written, and turned back on at the end.
            grdControlPoints.Redraw = false;
        
            //Заполняем грид координат контрольных точек
            for (int i = 0; i < ControlPointCollection.MaxCount; i++)
            {
                // The grid is transposed: its rows are fields (CPRow) and its columns are points.
                // Point i goes in column i + 1 because column 0 is fixed, so point 0 lands in
                // column 1.
                grdControlPoints[CPRow.X, i + 1] = mapView.ControlPoints[i].XY.X;
                grdControlPoints[CPRow.Y, i + 1] = mapView.ControlPoints[i].XY.Y;
                grdControlPoints[CPRow.Long, i + 1] = mapView.ControlPoints[i].LongLat.Long;
                grdControlPoints[CPRow.Lat, i + 1] = mapView.ControlPoints[i].LongLat.Lat;
                grdControlPoints[CPRow.Active, i + 1] = mapView.ControlPoints[i].Active; //Состояние контрольной точки
            }
            // The grid now matches the map view, so it counts as unchanged.
            IsControlPointChanged = false;
            grdControlPoints.Redraw = true;
        }
        #endregion

        #region Заполнение грида карт
        //Заполнение грида карт
        private void FillMapGrid()
        {
            // Cut to the header row first, so every early return leaves the grid empty.
            grdMaps.Rows.Count = 1;
            if (_mapInfo == null)
                return;
            // If the open map is not in _mapInfo, the list stays empty instead of showing maps
            // with nothing selected.
            if (_currentMap != null && Array.Find(_mapInfo, m => m.Map == _currentMap) == null)
                return;

            grdMaps.Redraw = false;

            // One row per map plus the header row.
            grdMaps.Rows.Count = _mapInfo.Length + 1;

            for (int i = 0; i < _mapInfo.Length; i++)
            {
                // Column 0 holds the Active flag; column 1 holds the file name without its folder.
                grdMaps[i + 1, 0] = _mapInfo[i].Active;
                grdMaps[i + 1, 1] = Path.GetFileName(_mapInfo[i].Map.FileName);
            }

            if (_currentMap != null)
            {
                // Row index is the array index plus one for the header, so the third map (index 2)
                // selects row 3.
                MapInfo v = Array.Find(_mapInfo, m => _currentMap == m.Map);
                // The earlier check has already returned if the current map was not in the list.
                if (v != null)
                    grdMaps.Select(Array.IndexOf(_mapInfo, v) + 1, 0, true);
            }

            grdMaps.Redraw = true;
        }
        #endregion

        #region Закрытие карты
        //Закрытие карты
        private void CloseMap()
        {
            //задаем в картографе "нулевую" карту
            mapView.Map = null;
            //чистим кэш карты
            if (_currentMap != null)
            {
                // The tile cache is reset whether or not the map is disposed.
                _currentMap.ResetTileCache();
                // A map still listed in _mapInfo only loses its cache. A map not in that list is
                // disposed here.
                if ((_mapInfo == null) || (Array.Find(_mapInfo, m => m.Map == _currentMap) == null))
                    _currentMap.Dispose();
            }
            // Cleared after disposal, so the field never points at a disposed map.
            _currentMap = null;
            //сбрасываем размер текущей карты
            lblMapSize.Text = " ";

            // Empty, so no map is remembered as the last one opened.
            MapMarketSettings.LastMap = string.Empty;
            //Готовим грид контрольных точек и вкладку "Карты" для работы
            InitializeControlPointGrid();
            EnableDisableTabPageMapControls();

            IsControlPointChanged = false;
            _disableMapSwitch = true;
            // Runs with _currentMap null, so the grid lists all maps with no row selected, or
            // shows only the header when _mapInfo is null.
            FillMapGrid();
        }
        #endregion

        #region Обновление координат партнера/склада в БД
        // Обновление координат партнера в БД
        private void UpdateClientLongLat(int idClient, decimal @long, decimal lat)
        {
            // The values go in as parameters, not into the SQL text. Every row with that partner
            // code is updated; an unknown code updates nothing.
            string sql = "UPDATE Партнеры SET longitude = @long, latitude = @lat WHERE Партнеры.[Код партнера] = @id";

            using (SqlCommand cmd = MarketDB.CreateSqlCommand(sql))
            {
                cmd.Parameters.AddWithValue("@long", @long);
                cmd.Parameters.AddWithValue("@lat", lat);
                cmd.Parameters.AddWithValue("@id", idClient);
                // The returned row count is not used, so a code that matches no row is not
                // reported; exceptions from the command reach the caller.
                cmd.ExecuteNonQuery();
            }
        }

        //Обновление координат склада в БД
        private void UpdateWarehouseLongLat(int idWarehouse, decimal @long, decimal lat)
        {
            // Same pattern as the partner update, applied to the warehouse table and its code
            // column.
            string sql = "UPDATE Склады SET longitude = @long, latitude = @lat WHERE Склады.[Код склада] = @id";

            using (SqlCommand cmd = MarketDB.CreateSqlCommand(sql))
            {
                cmd.Parameters.AddWithValue("@long", @long);
                cmd.Parameters.AddWithValue("@lat", lat);
                cmd.Parameters.AddWithValue("@id", idWarehouse);
                cmd.ExecuteNonQuery();
            }
        }
        #endregion

        #region Контроль маршрутных листов автомобиля
        //Проверяем, можно ли скрыть машину: если у неё есть маршрутные листы,
        //запрашиваем подтверждение пользователя
        private bool CanChangeTransportAT(int codeTransport)
        {
            // Walks the data rows, below the fixed ones, looking for the vehicle node with this
            // code.
            for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
            {
                Node node = grdWorkTransport.Rows[i].Node;
                // Node is null on rows that are not tree nodes. The level is checked before the Id
                // cast because deeper levels store document codes in the same column.
                if (node == null || node.Level != WTLevel.Auto || (int)node.Row[WTCol.Id] != codeTransport)
                    continue;
                int n = GetMListCount(node);
                // Asks only when the vehicle has route lists; answering No blocks the change.
                if (n != 0 && AskBox.ShowYesNo("Машина содержит маршрутные листы.\n Скрыть машину?") == DialogResult.No)
                    return false;
                // Stops at the first matching vehicle. If no vehicle matches, the loop ends and
                // the change is allowed.
                break;
            }
            return true;
        }
        #endregion

        #region Вспомогательные
        /// <summary>
        /// Null when the id has no entry in the dictionary filled by LoadMapViewClientItems.
        /// </summary>
        private MapViewClientItem GetClientItemById(int id)
        {
            MapViewClientItem result;
            if (_clientIdToClientItem.TryGetValue(id, out result))
                return result;
             return null;
        }

        /// <summary>
        /// Null when the id has no entry in the dictionary filled by LoadMapViewWarehouseItems.
        /// </summary>
        private MapViewWarehouseItem GetWarehouseItemById(int id)
        {
            MapViewWarehouseItem result;
            if (_warehouseIdToWarehouseItem.TryGetValue(id, out result))
                return result;
            return null;
        }

        //Загружаем в картограф информацию о клиентах
        private void LoadMapViewClientItems()
        {
            rS_Список_партнеров_для_картыTableAdapter.Fill(marketDataSet.RS_Список_партнеров_для_карты, MarketDB.Spid);
            _clientIdToClientItem.Clear();
            // Removes every item, warehouses included, which is why _warehouseItemsLoaded is reset
            // next.
            mapView.Items.Clear();
            _warehouseItemsLoaded = false;
            _agentsScheduleInitialized = false;
            _tabPageAgentsOrdersFirstOpen = true;
            _tabPageObserveItemsReloaded = true;
            List<MapViewItem> items = new List<MapViewItem>();

            // Runs before the loop, so the shared proxy exists and holds current settings when
            // each item receives it.
            UpdateClientsProperties();

            // Every partner of the list, also those the grid's filter (work list) hides. The decimal casts throw if Long or Lat is null.
            foreach (DataRow row in marketDataSet.RS_Список_партнеров_для_карты.Rows)
            {
                int id = (int)row["Код партнера"];
                // Items start hidden; FillWorkTransportTree shows those that invoices refer to.
                MapViewClientItem item = new MapViewClientItem(new GeoPoint((decimal)row["Long"], (decimal)row["Lat"]), id, 
                    (string)row["Наименование партнера"], _clientsPropertiesProxy, MapViewItemFilter.ClientItem) {Visible = false};

                // Dictionary.Add throws on a repeated partner code, so each partner must appear
                // once in the table.
                _clientIdToClientItem.Add(id, item);
                items.Add(item);
            }

            // Items are added in one batch between BeginUpdate and EndUpdate.
            mapView.BeginUpdate();
            mapView.Items.AddRange(items);
            mapView.EndUpdate();
        }

        //Загружаем в картограф информацию о складах
        private void LoadMapViewWarehouseItems()
        {
            // The table is refilled, but items are read from grdWarehouses; the table's row count
            // only sets the list's starting capacity.
            rS_Список_складов_для_картыTableAdapter.Fill(marketDataSet.RS_Список_складов_для_карты, MarketDB.Spid);
            _warehouseIdToWarehouseItem.Clear();
            List<MapViewItem> items = new List<MapViewItem>(marketDataSet.RS_Список_складов_для_карты.Rows.Count);
            // Starts at row 1, skipping one header row.
            for (int i = 1; i < grdWarehouses.Rows.Count; i++)
            {
                int id = (int)grdWarehouses[i, "Код склада"];
                // Unboxing to decimal throws if a coordinate cell is empty or holds another type.
                MapViewWarehouseItem item = new MapViewWarehouseItem(new GeoPoint((decimal)grdWarehouses[i, "Longitude"], (decimal)grdWarehouses[i, "Latitude"]), id,
                    (string)grdWarehouses[i, "Наименование склада"], _clientsPropertiesProxy) {Visible = false};
                    
                items.Add(item);
                // Add throws on a repeated warehouse code.
                _warehouseIdToWarehouseItem.Add(id, item);
            }

            mapView.BeginUpdate();
            mapView.Items.AddRange(items);
            mapView.EndUpdate();
        }

        // Обновление элементов картографа после "смены" настроек
        private void UpdateClientsProperties()
        {
            mapView.BeginUpdate();
            // Created once and kept. Items hold the proxy, so pointing it at a new properties set
            // restyles every item without touching them.
            if (_clientsPropertiesProxy == null)
                _clientsPropertiesProxy = new MapViewClientItemCommonPropertiesProxy();
            if (_clientsProperties != null)
            {
                // The old set is disposed before the new one is built from the current settings.
                _clientsProperties.Dispose();
                _clientsProperties = null;
            }
            _clientsProperties = new MapViewClientItemCommonProperties(MapMarketSettings.ClientItemFont,
                MapMarketSettings.ClientItemForegroundColor,
                MapMarketSettings.ClientItemBackgroundColor,
                MapMarketSettings.ClientItemSelectColor,
                MapMarketSettings.ClientItemWithoutTransportColor);
            // Items read their look through the proxy, so this single assignment switches all of
            // them.
            _clientsPropertiesProxy.Properties = _clientsProperties;

            //Track должны теперь использовать те же настройки:
            for (int i = 0; i < mapView.Tracks.Count; i++)
            {
                mapView.Tracks[i].Font = MapMarketSettings.ClientItemFont;
                // Track text takes the client item background colour, not the foreground colour.
                mapView.Tracks[i].TextColor = MapMarketSettings.ClientItemBackgroundColor;
            }

            mapView.EndUpdate();
        }

        //Заполнение дерева "Рабочий транспорт"
        private void FillWorkTransportGrid()
        {
            // Skipped while the form is still initializing.
            if (Initialization)
                return;

            grdWorkTransport.Redraw = false;

            // Cut to the first two rows; FillWorkTransportTree writes the free totals into row 1.
            grdWorkTransport.Rows.Count = 2;

            for (int i = 1; i < grdTransport.Rows.Count; i++)
            {
                // Only transports flagged AT become vehicle nodes. They are appended in the order
                // of the transport grid.
                if ((bool)grdTransport[i, "AT"])
                {
                    Node node = grdWorkTransport.Rows.InsertNode(grdWorkTransport.Rows.Count, WTLevel.Auto);
                    int colorArgb = ((Color)grdTransport[i, "Цветовой код"]).ToArgb();
                    // The vehicle icon is picked from _autoImages by the ARGB value of the
                    // transport colour.
                    node.Image = _autoImages[colorArgb];
                    node.Collapsed = false;
                    node.Row[WTCol.Id] = grdTransport[i, "Код транспорта"];
                    node.Row[WTCol.Number] = grdTransport[i, "Номер транспорта"];
                    node.Row[WTCol.Marka] = grdTransport[i, "Наименование марки автомобиля"];
                    node.Row[WTCol.Weight] = grdTransport[i, "Вес"];
                    node.Row[WTCol.Capacity] = grdTransport[i, "Объем"];
                    // Route list and invoice columns get neutral defaults on the vehicle row.
                    node.Row[WTCol.PointUnloading] = string.Empty;
                    node.Row[WTCol.Latitude] = 0.0;
                    node.Row[WTCol.Longitude] = 0.0;
                    // Kept as an ARGB int; FillWorkTransportTree turns it back into a Color with
                    // Color.FromArgb for the map items.
                    node.Row[WTCol.ColorTrans] = colorArgb;
                }
            }
            grdWorkTransport.Redraw = true;
        }

        //Очистка дерева "Рабочий транспорт" от маршрутных листов и накладных
        private void ClearWorkTransportTree()
        {
            grdWorkTransport.Redraw = false;
            int row = grdWorkTransport.Rows.Fixed;
            while (row < grdWorkTransport.Rows.Count)
            {
                // Removes every node deeper than vehicle level. The index moves on only when a row
                // is kept, because Remove shifts the next row into the same index.
                if (grdWorkTransport.Rows[row].IsNode && grdWorkTransport.Rows[row].Node.Level > WTLevel.Auto)
                    grdWorkTransport.Rows.Remove(row);
                else
                    row++;
            }
            grdWorkTransport.Redraw = true;
        }

        // Очистка дерева "Графики работы по дням недели" от маршрутных листов и накладных
        private void ClearScheduleWeekdaysTree()
        {
            grdScheduleWeekdays.Redraw = false;

            var row = grdScheduleWeekdays.Rows.Fixed;

            // Same removal loop, keeping only weekday-level nodes.
            while (row < grdScheduleWeekdays.Rows.Count)
                if (grdScheduleWeekdays.Rows[row].IsNode && grdScheduleWeekdays.Rows[row].Node.Level > SWLevel.Weekday)
                    grdScheduleWeekdays.Rows.Remove(row);
                else
                    row++;

            grdScheduleWeekdays.Redraw = true;
        }

        // Очистка сбор данных о транспорте клиентов
        private static void ResetTransportDataClientsByMap(Dictionary<int, MapViewClientItem> map) {
            // Each item's transport data is reset before the map is emptied; the items themselves
            // stay in the map view.
            foreach (var item in map.Values)
                item.TransportData.ResetData();
            map.Clear();
        }

        // Очистка сбор данных о транспорте складов
        private static void ResetTransportDataWarehousesByMap(Dictionary<int, MapViewWarehouseItem> map) {
            // Same as the partner version, for warehouse items.
            foreach (var item in map.Values)
                item.TransportData.ResetData();
            map.Clear();
        }

        // Очистка сбор данных об агентах клиентов
        private static void ResetAgentDataClientsByMap(Dictionary<int, MapViewClientItem> map) {
            // Resets agent data instead of transport data, then empties the map.
            foreach (var item in map.Values)
                item.AgentData.ResetData();
            map.Clear();
        }

        //Заполнение дерева "Рабочий транспорт" маршрутными листами и накладными
        private void FillWorkTransportTree()
        {
            if (Initialization)
                return;

            // Both updates are held off because the loop changes item visibility and inserts many
            // grid rows.
            mapView.BeginUpdate();
            grdWorkTransport.Redraw = false;

            // The same two tables are refilled for each vehicle and each route list, so their rows
            // only hold data for the pass that filled them.
            var mlTbl = marketDataSet.Список_маршрутных_листов;
            var invTbl = marketDataSet.Список_накладных;

            // Free totals are the sum of the nominal values of all vehicles minus all route list
            // loads, and can go negative. For example, vehicles of 1000 and 1500 kg with route
            // lists of 800 and 900 give 2500 - 1700 = 800.
            float freeWeight = 0f;
            float freeCapacity = 0f;

            // Rows.Count is read again on each pass. Inserted child rows are visited too, but the
            // level check skips them.
            for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
            {
                Node node = grdWorkTransport.Rows[i].Node;
                if (node == null || node.Level != WTLevel.Auto)
                    continue;

                node.Row[WTCol.PointUnloading] = " ";

                // Unboxing needs the cell to hold a float; any other boxed type throws
                // InvalidCastException.
                float nominalWeight = (float)node.Row[WTCol.Weight];
                float nominalCapacity = (float)node.Row[WTCol.Capacity];

                // Set when any route list of this vehicle exceeds its weight or volume.
                bool overload = false;

                freeWeight += nominalWeight;
                freeCapacity += nominalCapacity;

                // Loads this vehicle's route lists within the date range of rangeDatesDocuments.
                список_маршрутных_листовTableAdapter1.Fill(mlTbl, (int)grdWorkTransport[i, WTCol.Id], rangeDatesDocuments.StartDate, rangeDatesDocuments.EndDate);
                // Counts rows inserted under the vehicle so far. For example, a first route list
                // with 3 invoices sits at i + 1, its invoices at i + 2 to i + 4, newRows becomes
                // 4, and the next route list goes in at i + 5.
                int newRows = 0;
                for (int mlIndex = 0; mlIndex < mlTbl.Rows.Count; mlIndex++)
                {
                    Node node2 = grdWorkTransport.Rows.InsertNode(i + newRows + 1, WTLevel.MList);
                    node2.Image = Resources.mlist;
                    int row = node2.Row.Index;
                    grdWorkTransport[row, WTCol.Id] = mlTbl[mlIndex].Код_документа;
                    grdWorkTransport[row, WTCol.Number] = mlTbl[mlIndex].Номер_документа;
                    grdWorkTransport[row, WTCol.Weight] = mlTbl[mlIndex].Вес;
                    grdWorkTransport[row, WTCol.Capacity] = mlTbl[mlIndex].Объем;
                    grdWorkTransport[row, WTCol.Date] = mlTbl[mlIndex].Дата;
                    grdWorkTransport[row, WTCol.PointUnloading] = " ";
                    grdWorkTransport[row, WTCol.PackCount] = mlTbl[mlIndex]._Кол_во_упаковок;
                    grdWorkTransport[row, WTCol.MainWarehouseId] = mlTbl[mlIndex].Главный_склад;

                    список_накладныхTableAdapter1.Fill(invTbl, mlTbl[mlIndex].Код_документа);

                    // Adds the route list row and all its invoice rows before they are inserted.
                    newRows += invTbl.Rows.Count + 1;

                    for (int invIndex = 0; invIndex < invTbl.Rows.Count; invIndex++)
                    {
                        // Invoices go directly under their route list, in query order.
                        Node node3 = grdWorkTransport.Rows.InsertNode(row + 1 + invIndex, WTLevel.Nakl);
                        node3.Image = Resources.nakl;
                        int row2 = node3.Row.Index;
                        grdWorkTransport[row2, WTCol.Id] = invTbl[invIndex].Код_документа;
                        grdWorkTransport[row2, WTCol.Number] = invTbl[invIndex].Номер_документа;
                        grdWorkTransport[row2, WTCol.Weight] = invTbl[invIndex].Вес;
                        grdWorkTransport[row2, WTCol.Capacity] = invTbl[invIndex].Объем;
                        grdWorkTransport[row2, WTCol.PointUnloading] = invTbl[invIndex].IsПункт_разгрузкиNull() ? " " : invTbl[invIndex].Пункт_разгрузки;
                        grdWorkTransport[row2, WTCol.Latitude] = invTbl[invIndex].Latitude;
                        grdWorkTransport[row2, WTCol.Longitude] = invTbl[invIndex].Longitude;
                        grdWorkTransport[row2, WTCol.Client] = invTbl[invIndex].Наименование_партнера;
                        // An empty partner code is stored as 0 in the grid.
                        grdWorkTransport[row2, WTCol.IdClient] = invTbl[invIndex].IsКод_партнераNull() ? 0 : invTbl[invIndex].Код_партнера;
                        grdWorkTransport[row2, WTCol.Date] = invTbl[invIndex].Дата;
                        grdWorkTransport[row2, WTCol.PackCount] = invTbl[invIndex]._Кол_во_упаковок;
                        grdWorkTransport[row2, WTCol.TypeOperation] = invTbl[invIndex].Название_типа_операции;
                        grdWorkTransport[row2, WTCol.MainWarehouseId] = invTbl[invIndex].Главный_склад;
                        grdWorkTransport[row2, WTCol.Sequence] = invTbl[invIndex].Очередность;
                        MapViewWorkItem workItem = null;
                        // The operation type name decides whether the invoice points at a partner
                        // or a warehouse; other types get no map item.
                        if (ValidClientOperations.Contains(invTbl[invIndex].Название_типа_операции))
                        {
                            var client = GetClientItemById(invTbl[invIndex].Код_партнера);
                            // Whatever the lookup found, null included, is stored under the code.
                            // Repeated codes overwrite one another, so each code has a single
                            // entry.
                            _workTransClientsVisibility[invTbl[invIndex].Код_партнера] = client;
                            workItem = client;
                        } else if (ValidWarehouseOperations.Contains(invTbl[invIndex].Название_типа_операции))
                        {
                            var warehouse = GetWarehouseItemById(invTbl[invIndex].Код_партнера);
                            _workTransWarehousesVisibility[invTbl[invIndex].Код_партнера] = warehouse;
                            workItem = warehouse;
                        }
                        // Null when the type matched neither list or the code has no map item.
                        if (workItem != null)
                        {
                            // Each invoice adds the vehicle with its colour, raises the allocated
                            // count, and adds the invoice's weight and volume.
                            workItem.TransportData.AddTransport((int)node.Row[WTCol.Id], Color.FromArgb((int)node.Row[WTCol.ColorTrans]));
                            workItem.TransportData.IncreaseAllocated();
                            workItem.TransportData.AddAllocatedWeight((float)invTbl[invIndex].Вес);
                            workItem.TransportData.AddAllocatedCapacity((float)invTbl[invIndex].Объем);
                            // Whether served items can be selected comes from the settings.
                            workItem.CanSelect = MapMarketSettings.SelectAllocated;
                            workItem.Visible = true;
                        }
                    }

                    // A route list that has invoices ends up collapsed.
                    if (node2.Children > 0)
                    {
                        node2.Collapsed = false;
                        node2.Collapsed = true;
                    }

                    // Compared with the vehicle's nominal value. For a 1000 kg vehicle, a 1200 kg
                    // route list gets the weight icon in column 3; volume uses column 4.
                    if (nominalWeight < (float)mlTbl[mlIndex].Вес)
                    {
                        grdWorkTransport.SetCellImage(node2.Row.Index, 3, Resources.overload_weight);
                        overload = true;
                    }

                    if (nominalCapacity < (float)mlTbl[mlIndex].Объем)
                    {
                        grdWorkTransport.SetCellImage(node2.Row.Index, 4, Resources.overload_capacity);
                        overload = true;
                    }

                    // Every route list is subtracted from the shared totals, whichever vehicle it
                    // belongs to.
                    freeWeight -= (float)mlTbl[mlIndex].Вес;
                    freeCapacity -= (float)mlTbl[mlIndex].Объем;
                }

                // A vehicle stays collapsed only if it has children and no overloaded route list;
                // otherwise it is expanded so the overload icons show.
                if (node.Children > 0 && !overload)
                {
                    node.Collapsed = false;
                    node.Collapsed = true;
                }
                else
                    node.Expanded = true;
            }

            mapView.EndUpdate();

            // Row 1 is the summary row; column 0 holds its label.
            grdWorkTransport[1, 0] = @"Свободно";
            // Formatted with a group separator and two decimals in the current culture, for
            // example 1234.5 becomes "1,234.50" in an English culture.
            grdWorkTransport[1, WTCol.Weight] = string.Format(@"{0:#,##0.00}", freeWeight);
            grdWorkTransport[1, WTCol.Capacity] = string.Format(@"{0:#,##0.00}", freeCapacity);

            // Selects column 1 of the first data row when the tree has any rows.
            if (grdWorkTransport.Rows.Count > grdWorkTransport.Rows.Fixed)
                grdWorkTransport.Select(grdWorkTransport.Rows.Fixed, 1);

            grdWorkTransport.Redraw = true;
        }

        //Сохранение состояния свертки узлов дерева "Рабочий транспорт"
        private void SaveWTCollapseState()
        {
            // The old list is emptied and replaced by a new one each time.
            if (_workTransCollapse != null)
            {
                _workTransCollapse.Clear();
                _workTransCollapse = null;
            }

            _workTransCollapse = new List<CollapseInfoItem>();

            for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
            {
                Node node = grdWorkTransport.Rows[i].Node;
                // Invoices are skipped. Vehicles and route lists are stored with their type, so
                // equal ids on the two levels stay apart.
                if (node == null || node.Level == WTLevel.Nakl)
                    continue;
                _workTransCollapse.Add(new CollapseInfoItem((int)node.Row[WTCol.Id],
                    (node.Level == WTLevel.Auto) ? CollapseItemType.Transport : CollapseItemType.Mlist, node.Collapsed));
            }
        }

        //Восстановление состояния свертки узлов дерева "Рабочий транспорт"
        private void RestoreWTCollapseState()
        {
            bool collapsed;

            // Needs SaveWTCollapseState to have run first. Nodes with no saved entry keep their
            // current state.
            for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
            {
                Node node = grdWorkTransport.Rows[i].Node;
                if (node == null || node.Level == WTLevel.Nakl)
                    continue;

                if (FindCollapseState(node, out collapsed))
                    node.Collapsed = collapsed;
            }
        }

        //Ищем и возвращаем состояние узла дерева "Рабочий транспорт" раскрыт/свернут
        private bool FindCollapseState(Node node, out bool collapsed)
        {
            // Stays false when no entry is found.
            collapsed = false;
            CollapseItemType type = (node.Level == WTLevel.Auto) ? CollapseItemType.Transport : CollapseItemType.Mlist;
            int id = (int)node.Row[WTCol.Id];

            // Linear search; the first entry with the same id and type wins.
            foreach (CollapseInfoItem item in _workTransCollapse)
                if (item.Id == id && item.ItemType == type)
                {
                    collapsed = item.Collapsed;
                    return true;
                }
            return false;
        }
        #endregion
    }
}
