/*
 * Sets up the main form's grids, drag cursors and docking tab switchers, and loads, lists and
 * opens map files. The grid methods fix row and column layout, captions and data types, and the
 * other map code relies on these named columns and the seven weekday nodes. LoadMapFromFile looks
 * up the requested file in the _mapInfo list, which it builds from the stored MapFileList setting
 * or, if there is none, from the .map files in the same folder. Either way it finishes in
 * LoadMapFromMapFile, which swaps the current map. _mapInfo, _currentMap and _disableMapSwitch are
 * shared by these methods, and each rebuild of the list writes it back to the settings.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using C1.Win.C1FlexGrid.Util;
using C1.Win.C1Command;

using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket.Properties;

namespace GaldaTix.MapMarket
{
	public partial class MainForm : System.Windows.Forms.Form
	{
        /// <summary>
        /// Lays out the control point grid with one column per point, after a caption column 0. The
        /// rows are X, Y, latitude, longitude and an active flag, with captions in column 0.
        /// </summary>
        private void InitializeControlPointGrid()
        {
            // Redraw stays off while rows, columns, values and styles are set. It is turned back
            // on at the end, so the grid repaints once.
            grdControlPoints.Redraw = false;

            // grid setup
            grdControlPoints.Rows.Count = 6;
            // Column 0 holds the row captions, so MaxCount points need MaxCount + 1 columns. For
            // example, a MaxCount of 4 gives 5 columns, captioned "Точка 1" to "Точка 4".
            grdControlPoints.Cols.Count = ControlPointCollection.MaxCount + 1;

            grdControlPoints[CPRow.X, 0] = "X";
            grdControlPoints[CPRow.Y, 0] = "Y";
            grdControlPoints[CPRow.Lat, 0] = "Широта";
            grdControlPoints[CPRow.Long, 0] = "Долгота";
            grdControlPoints[CPRow.Active, 0] = "Активна";

            int j;

            for( j = 1; j < grdControlPoints.Cols.Count; j++ ) 
            {
                grdControlPoints[0, j] = String.Format("Точка {0}", j);
            }

            int i;

            for (i = 1; i < grdControlPoints.Rows.Count; i++) 
            {
                // Every data row is first typed as string and cleared to an empty string. The
                // coordinate rows and the active row get their own types below, so this string
                // type stays only on rows that are not overridden.
                grdControlPoints.Rows[i].DataType = typeof(string);


                for (j = 1; j < grdControlPoints.Cols.Count; j++) 
                {
                    grdControlPoints[i, j] = string.Empty;
                }
            }
            // Стили ячеек таблицы
            CellStyle cx = grdControlPoints.Styles.Add("Координаты");
            cx.DataType = typeof(int);
            
            CellStyle cg = grdControlPoints.Styles.Add("Градусы");
            cg.DataType = typeof(float);
            // Апдейт типов столбцов таблицы
            grdControlPoints.Rows[CPRow.X].Style = cx;
            grdControlPoints.Rows[CPRow.Y].Style = cx;
            grdControlPoints.Rows[CPRow.Long].Style = cg;
            grdControlPoints.Rows[CPRow.Lat].Style = cg;

            // The active row is typed as bool after the loop, so it overrides the string type set
            // earlier.
            grdControlPoints.Rows[CPRow.Active].DataType = typeof(bool);


            grdControlPoints.Redraw = true;
        }

        private void InitializeTransportGrid()
        {
            // Adds a named style and attaches it to the column found by the caption name "Цветовой
            // код". That column must already exist in grdTransport, because the lookup is by name.
            CellStyle cs = grdTransport.Styles.Add("Цвет");
            grdTransport.Cols["Цветовой код"].Style = cs;
        }

        private void InitializeWorkTransportGrid()
        {
            // Two rows and 17 columns are fixed here. Every WTCol index used below must be lower
            // than 17.
            grdWorkTransport.Rows.Count = 2;
            grdWorkTransport.Cols.Count = 17;
            /// Выключить боссов
            grdWorkTransport.Cols.Fixed = 0;

            // Merging by nodes, together with the tree in column 0 and TreeStyleFlags.Complete,
            // shows the rows as a collapsible tree.
            grdWorkTransport.AllowMerging = AllowMergingEnum.Nodes;

            grdWorkTransport.AllowResizing = AllowResizingEnum.Columns;
            grdWorkTransport.SelectionMode = SelectionModeEnum.Row;

            // Выключить выделение полностью
            grdWorkTransport.Rows[1].Style = grdWorkTransport.Styles[CellStyleEnum.Disabled];

            grdWorkTransport.Tree.Column = 0;
            grdWorkTransport.Tree.Style = TreeStyleFlags.Complete;

            // Each column gets its caption in row 0 and a data type. The Latitude, Longitude, Id,
            // IdClient, PackCount, TypeOperation, MainWarehouseId and colour columns are hidden,
            // so they hold values for the code while the user does not see them.
            grdWorkTransport[0, WTCol.Number] = "№";
            grdWorkTransport.Cols[WTCol.Number].DataType = typeof(string);
            grdWorkTransport[0, WTCol.Marka] = "Марка";
            grdWorkTransport.Cols[WTCol.Marka].DataType = typeof(string);
            grdWorkTransport[0, WTCol.Weight] = "Вес";
            grdWorkTransport.Cols[WTCol.Weight].DataType = typeof(float);
            grdWorkTransport[0, WTCol.Capacity] = "Объем";
            grdWorkTransport.Cols[WTCol.Capacity].DataType = typeof(float);
            grdWorkTransport[0, WTCol.PointUnloading] = "Пункт разгрузки";
            grdWorkTransport.Cols[WTCol.PointUnloading].DataType = typeof(string);
            grdWorkTransport[0, WTCol.ColorTrans] = "Цвет";
            grdWorkTransport.Cols[WTCol.ColorTrans].DataType = typeof(int);
            grdWorkTransport.Cols[WTCol.ColorTrans].Visible = false;
            grdWorkTransport[0, WTCol.Client] = "Партнер";
            grdWorkTransport.Cols[WTCol.Client].DataType = typeof(string);
            grdWorkTransport[0, WTCol.Latitude] = "Latitude";
            grdWorkTransport.Cols[WTCol.Latitude].DataType = typeof(decimal);
            grdWorkTransport.Cols[WTCol.Latitude].Visible = false;
            grdWorkTransport[0, WTCol.Longitude] = "Longitude";
            grdWorkTransport.Cols[WTCol.Longitude].DataType = typeof(decimal);
            grdWorkTransport.Cols[WTCol.Longitude].Visible = false;
            grdWorkTransport[0, WTCol.Id] = "Код";
            grdWorkTransport.Cols[WTCol.Id].DataType = typeof(int);
            grdWorkTransport.Cols[WTCol.Id].Visible = false;
            grdWorkTransport[0, WTCol.IdClient] = "Код партнера";
            grdWorkTransport.Cols[WTCol.IdClient].DataType = typeof(int);
            grdWorkTransport.Cols[WTCol.IdClient].Visible = false;
            grdWorkTransport[0, WTCol.Date] = "Дата";
            grdWorkTransport.Cols[WTCol.Date].DataType = typeof(DateTime);
            grdWorkTransport[0, WTCol.PackCount] = "Кол-во упаковок";
            grdWorkTransport.Cols[WTCol.PackCount].DataType = typeof(int);
            grdWorkTransport.Cols[WTCol.PackCount].Visible = false;
            grdWorkTransport[0, WTCol.TypeOperation] = "Название типа операции";
            grdWorkTransport.Cols[WTCol.TypeOperation].DataType = typeof(string);
            grdWorkTransport.Cols[WTCol.TypeOperation].Visible = false;
            grdWorkTransport[0, WTCol.MainWarehouseId] = "Главный склад";
            grdWorkTransport.Cols[WTCol.MainWarehouseId].DataType = typeof(int);
            grdWorkTransport.Cols[WTCol.MainWarehouseId].Visible = false;
            grdWorkTransport[0, WTCol.Sequence] = "Очередность";
            grdWorkTransport.Cols[WTCol.Sequence].DataType = typeof(int);
            grdWorkTransport.Cols[16].Visible = true;
        }

        private void InitializeScheduleWeekdaysGrid()
        {
            // After an edit that is not cancelled, the edited row's UserData is read as an
            // AgentScheduleJob. The new time for the edited weekday is saved and the schedule jobs
            // are reloaded. Rows edited here must therefore carry an AgentScheduleJob in UserData.
            visitTimeEditor = new VisitTimeEditor(grdScheduleWeekdays);
            visitTimeEditor.EndEdit += new EventHandler<CancelEventArgs>((s, e) =>
            {
                if (e.Cancel == true)
                {
                    return;
                }

                AgentScheduleJob job = (AgentScheduleJob)grdScheduleWeekdays.Rows[visitTimeEditor.Row].UserData;
                ScheduleJobSetWeekDayTime(job.КодЗадания, job.КодРасписание, visitTimeEditor.WeekDayName, visitTimeEditor.Value);
                RefreshAgentsScheduleJobs(true);
            });
            // Only the header row is kept and all columns are removed, so the columns below are
            // added in a known order. Their Name values are what WeekdaysGridAddWeekDay and later
            // code use to find cells.
            grdScheduleWeekdays.Rows.Count = 1;
            grdScheduleWeekdays.Cols.Count = 0;
            /// Выключить боссов
            grdScheduleWeekdays.Cols.Fixed = 0;

            grdScheduleWeekdays.AllowMerging = AllowMergingEnum.Nodes;

            grdScheduleWeekdays.AllowResizing = AllowResizingEnum.Columns;
            grdScheduleWeekdays.SelectionMode = SelectionModeEnum.Row;
            grdScheduleWeekdays.Tree.Column = 0;
            grdScheduleWeekdays.Tree.Style = TreeStyleFlags.Complete;
            Column col;
            col = grdScheduleWeekdays.Cols.Add();
            col.Name = "День недели";
            col.Caption = "День недели";
            col.DataType = typeof(string);
            col.Width = 150;
            col.Visible = true;

            col = grdScheduleWeekdays.Cols.Add();
            col.Name = "Наименование партнера";
            col.Caption = "Наименование партнера";
            col.DataType = typeof(string);
            col.Width = 150;
            col.Visible = true;

            col = grdScheduleWeekdays.Cols.Add();
            col.Name = "Время";
            col.Caption = "Время";
            col.DataType = typeof(DateTime);
            col.Width = 50;
            col.Visible = true;
            // The time column shows only hours and minutes, but its values are stored as DateTime.
            col.Format = "HH:mm";

            // The two sequence columns are hidden. They hold numbers for the code, not for
            // display.
            col = grdScheduleWeekdays.Cols.Add();
            col.Name = "Очередность";
            col.Caption = "Очередность";
            col.DataType = typeof(int);
            col.Visible = false;

            col = grdScheduleWeekdays.Cols.Add();
            col.Name = "Новая очередность";
            col.Caption = "Новая очередность";
            col.DataType = typeof(int);
            col.Visible = false;

            // The seven weekday nodes are appended in order from Monday to Sunday. Each one is
            // kept in its own field, so later code can reach it directly instead of searching the
            // grid.
            swdПонедельник = WeekdaysGridAddWeekDay("Понедельник");
            swdВторник = WeekdaysGridAddWeekDay("Вторник");
            swdСреда = WeekdaysGridAddWeekDay("Среда");
            swdЧетверг = WeekdaysGridAddWeekDay("Четверг");
            swdПятница = WeekdaysGridAddWeekDay("Пятница");
            swdСуббота = WeekdaysGridAddWeekDay("Суббота");
            swdВоскресенье = WeekdaysGridAddWeekDay("Воскресенье");
        }

        private Node WeekdaysGridAddWeekDay(string weekDayName)
        {
            // Inserting at Rows.Count appends the node after the last row, at the SWLevel.Weekday
            // tree level. Its caption goes into the column named "День недели", so that column
            // must have been added first.
            Node node = grdScheduleWeekdays.Rows.InsertNode(grdScheduleWeekdays.Rows.Count, SWLevel.Weekday);
            node.Row["День недели"] = weekDayName;
            return node;
        }

        private void InitializeScheduleAgentClientsGrid()
        {
			// Only the header row is kept and the columns are rebuilt from scratch. A visible
			// partner name column and a hidden partner code column are added, so rows can carry
			// the partner code without showing it.
			grdScheduleAgentClients.Rows.Count = 1;
            grdScheduleAgentClients.Cols.Count = 0;
            grdScheduleAgentClients.Cols.Fixed = 0;

            Column col;
            col = grdScheduleAgentClients.Cols.Add();
            col.Name = "Наименование партнера";
            col.Caption = "Наименование партнера";
            col.DataType = typeof(string);
            col.Visible = true;
            col.Width = 200;

            col = grdScheduleAgentClients.Cols.Add();
            col.Name = "Код партнера";
            col.DataType = typeof(int);
            col.Visible = false;
        }

        /// <summary>
        /// Fills indexes 0 to 16 of _transportColor with fixed colours. Code that reads the table
        /// must stay within those 17 entries.
        /// </summary>
        private void InitializeColorTable()
        {
            _transportColor[0] = Color.AliceBlue;
            _transportColor[1] = Color.Aqua;
            _transportColor[2] = Color.Beige;
            _transportColor[3] = Color.Blue;
            _transportColor[4] = Color.Red;
            _transportColor[5] = Color.Silver;
            _transportColor[6] = Color.Violet;
            _transportColor[7] = Color.GreenYellow;
            _transportColor[8] = Color.Honeydew;
            _transportColor[9] = Color.Gold;
            _transportColor[10] = Color.Indigo;
            _transportColor[11] = Color.Khaki;
            _transportColor[12] = Color.LemonChiffon;
            _transportColor[13] = Color.Maroon;
            _transportColor[14] = Color.HotPink;
            _transportColor[15] = Color.Teal;
            _transportColor[16] = Color.Yellow;
            for (int i = 0; i < 17; i++)
            {
                Image image = _autoImages[_transportColor[i].ToArgb()] as Image;
            }
        }

        private void LoadCursors()
        {
            // Each drag and tool cursor is read from an embedded resource of this assembly. The
            // resource name is the namespace prefix followed by the cursors folder and the file
            // name.
            System.Reflection.Assembly Asm = System.Reflection.Assembly.GetExecutingAssembly();
            _autoDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.auto.cur"));
            _mlistDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.mlist.cur"));
            _naklDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.nakl.cur"));
            _newNaklOneDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.nakl_new_one.cur"));
            _newNaklManyDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.nakl_new_many.cur"));
            _clientItemDragCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.client_item.cur"));
            _crossCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.cross.cur"));
            _sequenceCursor = new Cursor(Asm.GetManifestResourceStream("GaldaTix.MapMarket.cursors.Sequence.cur"));
        }
        private void InitializeDockingTabPagesEventHandlers()
        {
            // Each page is paired with its Enter and Leave handlers. DockingTabSwitchMan receives
            // the tab control and the pages and calls those handlers. The same array variable is
            // then reused for the settings sub-tabs and the agents sub-tabs, so there are three
            // switchers in all.
            DockingTabPageInfo[] pages = new DockingTabPageInfo[]
            {
                new DockingTabPageInfo(tabPageSettings, TabPageSettings_Enter, TabPageSettings_Leave),
                new DockingTabPageInfo(tabPageClients, TabPageClients_Enter, TabPageClients_Leave),
                new DockingTabPageInfo(tabPageWarehouse, TabPageWarehouse_Enter, TabPageWarehouse_Leave),
                new DockingTabPageInfo(tabPageWork, TabPageWork_Enter, TabPageWork_Leave),
                new DockingTabPageInfo(tabPageAgentsOrders, tabPageAgentsOrders_Enter, tabPageAgentsOrders_Leave),
                new DockingTabPageInfo(tabPageGpsObserve, tabPageGpsObserve_Enter, tabPageGpsObserve_Leave),
            };
            _dockingTabSwitcher = new DockingTabSwitchMan(dockingTab, pages);

            //
            // Страницы вкладки "Настройки"
            //
            pages = new DockingTabPageInfo[]{
                new DockingTabPageInfo( tabPageSettingsApplication, TabPageSettingsApplication_Enter, TabPageSettingsApplication_Leave ),
                new DockingTabPageInfo( tabPageSettingsMap, TabPageSettingsMap_Enter, TabPageSettingsMap_Leave ),
                new DockingTabPageInfo( tabPageSettingsTransport, TabPageSettingsTransport_Enter, TabPageSettingsTransport_Leave ),
                new DockingTabPageInfo( tabPageSettingsAgents, TabPageSettingsAgents_Enter, TabPageSettingsAgents_Leave ),
            };
            _dockingSubTabSettingsSwitcher = new DockingTabSwitchMan(dockingTabSettings, pages);

            //
            // Подстраницы вкладки "Агенты"
            //
            pages = new DockingTabPageInfo[]{
                new DockingTabPageInfo( tabPageAgentsClientsBase, TabPageAgentsClientsBase_Enter, TabPageAgentsClientsBase_Leave ),
				new DockingTabPageInfo( tabPageAgentsScheduleOfVisits, TabPageAgentsScheduleOfVisits_Enter, TabPageAgentsScheduleOfVisits_Leave ),
		};
            _dockingSubTabAgentsSwitcher = new DockingTabSwitchMan(dockingTabAgents, pages);
        }

        /// <summary>
        /// The new map is set on the view before the previous map's tile cache is reset, so the
        /// view is never left pointing at the old map. The file name is stored as LastMap, which
        /// OpenMap later uses to skip reopening the same file.
        /// </summary>
        private void LoadMapFromMapFile(MapFile mapFile, bool switchTab)
        {
            mapView.Map = mapFile;

            if (_currentMap != null)
            {
                _currentMap.ResetTileCache();
                _currentMap = null;
            }
            _currentMap = mapFile;
            MapMarketSettings.LastMap = mapFile.FileName;

            // The label shows the image size as width X height. For example, a 4000 by 3000 image
            // gives "4000 X 3000".
            lblMapSize.Text = String.Format("{0} X {1}", mapFile.ImageSize.Width, mapFile.ImageSize.Height);

            if (switchTab)
            {
                SwitchToLastTabPage();
            }
        }
        private void LoadMapFromFile(string fileName)
        {
            MapFile mapFile = null;
            MapInfo map = null;

            // The map list is built from the settings only on first use, while _mapInfo is still
            // null.
            if (_mapInfo == null)
            {
                CreateMapFileList();
            }

            if (_mapInfo != null)
            {
                // Looks for the file in the list by a case-insensitive name comparison. A listed
                // map reuses its already opened MapFile and turns map switching back on.
                map = Array.Find(
                    _mapInfo,
                    delegate(MapInfo info)
                    {
                       return string.Compare(info.Map.FileName, fileName, true) == 0;
                    });
            }

            if (map != null)
            {
                mapFile = map.Map;
                _disableMapSwitch = false;
            }
            else
            {
                try
                {
                    // An unlisted file is opened as a new MapFile. If opening throws, an error box
                    // names the file and the method returns without changing the current map.
                    mapFile = new MapFile(fileName);
                }
                catch (Exception err)
                {
                    ErrorBox.Show(err, "Не могу открыть карту {0}", fileName);
                    if (mapFile != null)
                    {
                        try
                        {
                            mapFile.Dispose();
                        }
                        catch
                        {
                        }
                    }
                    return;
                }

                // Map switching stays off unless BuildMapInfoList finds a usable list. That method
                // sets it back to false only when it builds a new list.
                _disableMapSwitch = true;
                // Необходимо построить список карт
                BuildMapInfoList(mapFile);
            }

            LoadMapFromMapFile(mapFile, true);
        }
        private void CreateMapFileList()
        {
            // Each stored entry is opened in turn. Files that throw on open are skipped. Files
            // that open but whose control points are not valid are disposed. Only maps with valid
            // control points are kept.
            MapFileInfo[] mapsList = MapMarket.Properties.Settings.Default.MapFileList;
            if (mapsList == null)
            {
                return;
            }

            List<MapInfo> maps = new List<MapInfo>();

            int idx = 0;
            for (int i = 0; i < mapsList.Length; i++)
            {
                MapFile map = null;
                try
                {
                    map = new MapFile(mapsList[i].FileName);
                }
                catch
                {
                }
                if ((map != null) && map.IsValideControlPoints)
                {
                    // Orders are given in sequence only to kept maps. For example, three stored
                    // files with the second one failing give orders 0 and 1.
                    maps.Add(new MapInfo(idx++, map, mapsList[i].Active));
                }
                else if (map != null)
                {
                    map.Dispose();
                }
            }

            // If no map is kept, _mapInfo stays unchanged and the settings are not rewritten.
            if (maps.Count == 0)
            {
                return;
            }

            _mapInfo = maps.ToArray();
            // Writing the list back drops the entries that failed from the stored setting.
            UpdateMapFileList();
        }
        private void BuildMapInfoList(MapFile loadingMap)
        {
            // Scanning the folder happens only when no map list is stored and the loading map has
            // valid control points.
            if (MapMarket.Properties.Settings.Default.MapFileList != null || !loadingMap.IsValideControlPoints)
            {
                return;
            }

            string[] allFiles = Directory.GetFiles(Path.GetDirectoryName(loadingMap.FileName), "*.map");

            List<MapInfo> maps = new List<MapInfo>();

            // idx starts at -1 and grows only after an entry is added, because skipped files
            // continue past the increment. For example, the current a.map, a failing b.map and a
            // valid c.map give orders -1 and 0.
            int idx = -1;
            for (int i = 0; i < allFiles.Length; i++)
            {
                if (string.Compare(loadingMap.FileName, allFiles[i], true) == 0) // Current map
                {
                    maps.Add(new MapInfo(idx, loadingMap, true));
                }
                else // Not current map
                {
                    MapFile map = null;
                    try
                    {
                        map = new MapFile(allFiles[i]);
                    }
                    catch
                    {
                    }
                    MapFile mapForSearch = map;
                    // Files that fail to open, have invalid control points, or cover the same
                    // MapRectangle as a map already in the list are disposed and skipped. Only one
                    // map per rectangle is kept, the first found in file order.
                    if ((map == null) ||
                        !map.IsValideControlPoints ||
                        (maps.Find(
                        delegate(MapInfo m)
                        {
                            return m.Map.MapRectangle == mapForSearch.MapRectangle;
                        }) != null)
                    )
                    {
                        if (map != null)
                            map.Dispose();
                        continue;
                    }
                    // Every map found by the folder scan is marked active.
                    maps.Add(new MapInfo(idx, map, true));
                }
                idx++;
            }

            _mapInfo = maps.ToArray();
            _disableMapSwitch = false;

            UpdateMapFileList();
        }
        /// <summary>
        /// Copies each entry's order, file name and active flag into the MapFileList setting.
        /// _mapInfo must not be null here, and both callers set it before the call.
        /// </summary>
        private void UpdateMapFileList()
        {
            List<MapFileInfo> infos = new List<MapFileInfo>();
            for (int i = 0; i < _mapInfo.Length; i++)
            {
                infos.Add(new MapFileInfo(_mapInfo[i].Order, _mapInfo[i].Map.FileName, _mapInfo[i].Active));
            }

            MapMarket.Properties.Settings.Default.MapFileList = infos.ToArray();
        }


        private void OpenMap()
        {
            using (OpenFileDialog dlgOpen = new OpenFileDialog())
            {
                dlgOpen.CheckFileExists = true;
                dlgOpen.Filter = "Файлы " + this.ProductName + " (*.map)|*.map";
                if (dlgOpen.ShowDialog(this) != DialogResult.OK)
                {
                    return;
                }
                // Choosing the file that is already shown as LastMap, compared without case,
                // leaves the map as it is. Otherwise the current map is closed before the new file
                // is loaded.
                if ((mapView.Map != null) && !string.IsNullOrEmpty(MapMarketSettings.LastMap) &&
                    (string.Compare(MapMarketSettings.LastMap, dlgOpen.FileName, true) == 0))
                {
                    return;
                }
                CloseMap();
                LoadMapFromFile(dlgOpen.FileName);
            }
        }
        private void EnableDisableGlobal()
        {
            // The selection menu is enabled only in pointer tool mode when items can be selected.
            // The selection mode check marks are updated only while it is enabled.
            mniSelection.Enabled = (mapView != null) && (mapView.WorkMode == MapViewWorkMode.PointerTool) && mapView.CanSelectItem;
            if (mniSelection.Enabled)
            {
                mniSelectionModeRectangle.Checked = mapView.SelectionMode == MapViewSelectionMode.Rectangle;
                mniSelectionModeEllipse.Checked = mapView.SelectionMode == MapViewSelectionMode.Ellipse;
                mniSelectionModeLasso.Checked = mapView.SelectionMode == MapViewSelectionMode.Lasso;
            }

            // "Пометить размещённый транспорт"
            mniSelectAllocated.Enabled = (mapView != null) && (mapView.WorkMode == MapViewWorkMode.PointerTool) && mapView.CanSelectItem;
            if (mniSelectAllocated.Enabled)
            {
                mniSelectAllocated.Checked = MapMarketSettings.SelectAllocated;
            }
        }

        private void EnableDisableTabPageMapControls()
        {
            EnableDisableGlobal();

            // Bind is enabled only while the control points have unsaved changes. The grid, the
            // close button and the OZI load button need a loaded map, and creating a map is always
            // allowed.
            btnBind.Enabled = IsControlPointChanged;
            grdControlPoints.Enabled = mapView.Map != null;

            btnCreateMap.Enabled = true;
            btnCloseMap.Enabled = mapView.Map != null;
            btnLoadOziMap.Enabled = mapView.Map != null;
        }
    }
}
