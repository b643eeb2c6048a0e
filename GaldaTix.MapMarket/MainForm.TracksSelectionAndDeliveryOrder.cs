/*
 * Handles MainForm's menu, map and grid events for GPS tracks, the work tab's map selection,
 * delivery-order (sequence) mode and the agents' schedule grid. The GPS track handlers read the
 * chosen source from the selected row of gridGpsDataSources. They then export it to an Ozi .plt
 * file, delete it through a stored procedure or load one, and refresh _gpsSourceTable afterwards.
 * On the work tab, a finished map selection moves the matching documents into the sheet or
 * transport selected in grdWorkTransport, while the selection-changing event shows running weight
 * and capacity against that transport. Sequence mode hides unrelated map items and stores
 * click-assigned delivery numbers in Документы; it ends on a click at the source warehouse or when
 * its form reports completion.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;
using System.Text;
using System.Linq;

using GaldaTix.Internal;

using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid.Util;

using GaldaTix.Controls.MapView;

using Market_lib;

using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Track;

namespace GaldaTix.MapMarket {
	public partial class MainForm : Form {

		#region mniGpsTrack
		private void GpsTrackUnloadToolStripMenuItem_Click(object sender, EventArgs e) {
			// The GPS source is found by the "Код" cell of the first selected grid row, so the
			// menu acts on that row only.
			int код = (int)gridGpsDataSources[gridGpsDataSources.Selection.r1, "Код"];
			GaldaTix.MapMarket.Market.GpsSource src = _gpsSourceTable.GetById(код);
			// The dialog is pre-filled with a generated name; nothing is written if the user
			// cancels.
			sfdExportOziTrack.FileName = BuildTrackFileNameForExport(src);
			if (sfdExportOziTrack.ShowDialog(this) != DialogResult.OK) {
				return;
			}
			// The points are copied into a new list for OziTrack, and the track's own colour
			// becomes the line colour in the file.
			OziTrack track = new OziTrack(new List<MapViewTrackPoint>(src.Track)) {
				LineColor = src.Track.Color,
			};
			track.Write(sfdExportOziTrack.FileName);
		}

		/// <summary>
		/// Builds a name of the form "Агент_&lt;Источник&gt;_&lt;dates&gt;.plt" or
		/// "Транспорт_&lt;Источник&gt;_&lt;dates&gt;.plt". Any source type other than Агент gets
		/// the "Транспорт" prefix.
		/// </summary>
		private string BuildTrackFileNameForExport(GaldaTix.MapMarket.Market.GpsSource src) {
			StringBuilder stb = new StringBuilder();
			stb
				.Append((src.SourceType == GpsSourceType.Агент) ? "Агент" : "Транспорт")
				.Append('_');
			stb
				.Append(src.Источник)
				.Append('_');
			stb.Append(TrackRangeDateToExportString());
			stb.Append(".plt");
			return stb.ToString();
		}
		/// <summary>
		/// A one-day range gives a single yyMMdd stamp. A longer range gives the start and end
		/// stamps joined by an underscore, taken from rangeDatesGpsSources.
		/// </summary>
		private string TrackRangeDateToExportString() {
			if (rangeDatesGpsSources.StartDate == rangeDatesGpsSources.EndDate) {
				return TrackDateToExportString(rangeDatesGpsSources.StartDate);
			}
			return TrackDateToExportString(rangeDatesGpsSources.StartDate) + "_" + TrackDateToExportString(rangeDatesGpsSources.EndDate);
		}
		private static string TrackDateToExportString(DateTime dateTime) {
			return dateTime.ToString("yyMMdd");
		}

		/// <summary>
		/// Deletes the selected source's track for the whole date range of _gpsSourceTable after a
		/// Yes/No question; answering No changes nothing.
		/// </summary>
		private void GpsTrackDeleteToolStripMenuItem_Click(object sender, EventArgs e) {
			int код = (int)gridGpsDataSources[gridGpsDataSources.Selection.r1, "Код"];
			GaldaTix.MapMarket.Market.GpsSource src = _gpsSourceTable.GetById(код);
			if (AskBox.ShowYesNo("Удалить трек {0} '{1}'?", src.SourceType == GpsSourceType.Агент ? "торгового агента" : "транспорта", src.Источник) == DialogResult.No) {
				return;
			}
			try {
				using (SqlCommand sqlCommand = MarketDB.CreateSqlCommand("GPS_Удалить_трек", CommandType.StoredProcedure)) {
					// The range is widened to full days: the start date's start of day to the end
					// date's end of day, both passed as strings built by Utils.DateTimeToString.
					sqlCommand.Parameters.AddWithValue("@Начальная_дата", Utils.DateTimeToString(Utils.StartOfDay(_gpsSourceTable.StartDate)));
					sqlCommand.Parameters.AddWithValue("@Конечная_дата", Utils.DateTimeToString(Utils.EndOfDay(_gpsSourceTable.EndDate)));
					// The procedure takes the source kind as a number: 0 for an agent, 1 for any
					// other source type.
					sqlCommand.Parameters.AddWithValue("@Источник", src.SourceType == GpsSourceType.Агент ? 0 : 1);
					sqlCommand.Parameters.AddWithValue("@Код", src.Код);
					sqlCommand.ExecuteNonQuery();
				}
			}
			catch (Exception ex) {
				// A failed delete is reported but not rethrown, so the refresh below still runs.
				ErrorBox.Show(ex, "Не могу удалить трек.");
			}
			_gpsSourceTable.Refresh();
		}

		/// <summary>
		/// The table is refreshed whatever the load dialog returned, so any tracks it stored show
		/// up at once.
		/// </summary>
		private void GpsTrackLoadToolStripMenuItem_Click(object sender, EventArgs e) {
			using (OziLoadTrackForm form = new OziLoadTrackForm(this)) {
				form.ShowDialog(this);
			}
			_gpsSourceTable.Refresh();
		}
		#endregion

		#region tabPageWork

		private void mniSelectionModeRectangle_Click(object sender, EventArgs e) {
			SetMapViewSelectionMode(MapViewSelectionMode.Rectangle);
		}

		private void mniSelectionModeEllipse_Click(object sender, EventArgs e) {
			SetMapViewSelectionMode(MapViewSelectionMode.Ellipse);
		}

		private void mniSelectionModeLasso_Click(object sender, EventArgs e) {
			SetMapViewSelectionMode(MapViewSelectionMode.Lasso);
		}

		/// <summary>
		/// Toggles whether already allocated clients and warehouses may be selected on the map, and
		/// keeps this toolbar command's check mark in step with the setting.
		/// </summary>
		private void cmdSelectAllocated_Click(object sender, ClickEventArgs e) {
			MapMarketSettings.SelectAllocated = !MapMarketSettings.SelectAllocated;
			cmdSelectAllocated.Checked = MapMarketSettings.SelectAllocated;
			// The setting is saved on every tab, but item selectability is only recomputed while
			// the work tab is shown.
			if (dockingTab.SelectedTab != tabPageWork) {
				return;
			}
			bool select = cmdSelectAllocated.Checked;
			foreach (MapViewClientItem item in _workTransClientsVisibility.Values) {
				// With the option off, only items whose TransportData.NaklCount is above zero stay
				// selectable; with it on, every item in the dictionary is.
				item.CanSelect = select || item.TransportData.NaklCount > 0;
			}
			foreach (MapViewWarehouseItem item in _workTransWarehousesVisibility.Values) {
				item.CanSelect = select || item.TransportData.NaklCount > 0;
			}
		}

		/// <summary>
		/// Menu twin of cmdSelectAllocated_Click with the same effect; it only updates the menu
		/// item's own check mark.
		/// </summary>
		private void mniSelectAllocated_Click(object sender, EventArgs e) {
			MapMarketSettings.SelectAllocated = !MapMarketSettings.SelectAllocated;
			mniSelectAllocated.Checked = MapMarketSettings.SelectAllocated;
			if (dockingTab.SelectedTab != tabPageWork) {
				return;
			}
			bool select = mniSelectAllocated.Checked;
			foreach (MapViewClientItem item in _workTransClientsVisibility.Values) {
				item.CanSelect = select || item.TransportData.NaklCount > 0;
			}
			foreach (MapViewWarehouseItem item in _workTransWarehousesVisibility.Values) {
				item.CanSelect = select || item.TransportData.NaklCount > 0;
			}
		}

		/// <summary>
		/// Runs when a map selection is finished. It turns the selected clients and warehouses into
		/// document ids and adds them to the sheet or transport selected in grdWorkTransport. If an
		/// allocated item is involved, it then deletes or re-sums the other sheets those documents
		/// came from.
		/// </summary>
		void TabPageWorkMapViewSelectionItemsChange() {
			// Re-entry guard, since the ClearSelection calls below raise selection changes again.
			// Every return after the flag is set clears it again.
			if (_isInMapViewSelectionHandler) {
				return;
			}
			TransportInfo.weightCapacityViewer.Active = false;
			if (mapView.SelectedItems.Count == 0) {
				mapView.ClearSelection();
				return;
			}
			_isInMapViewSelectionHandler = true;
			bool anyAllocatedItemSelected = false;
			List<MapViewWorkItem> selectedWorkItems = new List<MapViewWorkItem>();
			MapViewClientItem cli;
			MapViewWarehouseItem wai;
			MapViewClientItem hcli;
			MapViewWarehouseItem hwai;

			foreach (MapViewItem item in mapView.SelectedItems) {
				cli = item as MapViewClientItem;
				wai = item as MapViewWarehouseItem;
				if (cli != null) {
					// An item counts only if it is the very instance registered for its id. Items
					// from the unallocated dictionaries always count; allocated ones count only
					// when SelectAllocated is on, and they mark the selection as touching
					// allocated documents.
					if (_workDocClientsVisibility.TryGetValue(cli.Id, out hcli) && cli == hcli) {
						selectedWorkItems.Add(cli);
					} else if (MapMarketSettings.SelectAllocated && _workTransClientsVisibility.TryGetValue(cli.Id, out hcli) && cli == hcli) {
						selectedWorkItems.Add(cli);
						anyAllocatedItemSelected = true;
					}
				} else if (wai != null) {
					if (_workDocWarehousesVisibility.TryGetValue(wai.Id, out hwai) && wai == hwai) {
						selectedWorkItems.Add(wai);
					} else if (MapMarketSettings.SelectAllocated && _workTransWarehousesVisibility.TryGetValue(wai.Id, out hwai) && wai == hwai) {
						selectedWorkItems.Add(wai);
						anyAllocatedItemSelected = true;
					}
				}
			}
			if (selectedWorkItems.Count == 0) {
				mapView.ClearSelection();
				_isInMapViewSelectionHandler = false;
				return;
			}
			CellRange selection = grdWorkTransport.Selection;
			// A row index below 1 means no data row is selected (row 0 is the header), so there is
			// no target and the selection is dropped.
			if (selection.r1 < 1) {
				mapView.ClearSelection();
				_isInMapViewSelectionHandler = false;
				return;
			}
			bool isTransportSelected = false;
			int mlistId = -1;
			bool addedNewMList = false;
			Node nod = grdWorkTransport.Rows[selection.r1].Node;
			// A document row stands for its sheet, so the node is moved up to its parent before
			// the level is tested.
			if (nod.Level == WTLevel.Nakl) {
				nod = nod.GetNode(NodeTypeEnum.Parent);
			}
			if (nod.Level == WTLevel.Auto) {
				isTransportSelected = true;
				// -2 marks a transport with no sheets yet, so a new sheet is created below.
				// Otherwise the user picks a sheet, and a result of -1 cancels the whole
				// operation.
				if (nod.Children == 0) {
					mlistId = -2;
				} else {
					mlistId = AskWhichMList(grdWorkTransport, GetWorkTransportNodeCenter(nod), nod, false);
					if (mlistId == -1) {
						mapView.ClearSelection();
						_isInMapViewSelectionHandler = false;
						return;
					}
				}
			}

			List<int> ourFilteredNaklIds = new List<int>();
			foreach (MapViewWorkItem viewSelected in selectedWorkItems) {
				// Unallocated documents come from the RS_Список_документов_для_карты table,
				// matched to the item by partner code and operation through IsDocumentOf.
				foreach (MarketDataSet.RS_Список_документов_для_картыRow r in marketDataSet.RS_Список_документов_для_карты.Rows) {
					if (IsDocumentOf(viewSelected, r.Код_партнера, r.Операция)) {
						ourFilteredNaklIds.Add(r.Код_документа);
					}
				}
				// Documents already in grid sheets are also collected. This scan runs whatever
				// SelectAllocated is, and any match marks the selection as allocated.
				for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++) {
					if (grdWorkTransport.Rows[i].Node.Level != WTLevel.Nakl
						|| !IsDocumentOf(viewSelected, (int)grdWorkTransport[i, WTCol.IdClient], (string)grdWorkTransport[i, WTCol.TypeOperation])) {
						continue;
					}
					ourFilteredNaklIds.Add((int)grdWorkTransport[i, WTCol.Id]);
					anyAllocatedItemSelected = true;
				}
			}

			if (ourFilteredNaklIds.Count == 0) {
				mapView.ClearSelection();
				_isInMapViewSelectionHandler = false;
				return;
			}

			Node mlistNode;
			// With a transport selected, the documents go into a new or chosen sheet of that
			// transport. With a sheet selected, its parent node supplies the transport id passed
			// to MListAdd.
			if (isTransportSelected) {
				if (mlistId == -2) {
					mlistId = MListCreate((int)nod.Row[WTCol.Id], ourFilteredNaklIds.ToArray());
					addedNewMList = true;
				}
				else {
					MListAdd(mlistId, (int)nod.Row[WTCol.Id], ourFilteredNaklIds.ToArray());
				}
			}
			else {
				mlistNode = nod.GetNode(NodeTypeEnum.Parent);
				mlistId = (int)nod.Row[WTCol.Id];
				MListAdd(mlistId, (int)mlistNode.Row[WTCol.Id], ourFilteredNaklIds.ToArray());
			}
			// For every other sheet, SubstactArray is applied to the moved ids and the sheet's own
			// document ids. An empty result deletes the sheet; a non-empty result keeps it.
			if (anyAllocatedItemSelected) {
				for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++) {
					Node sheetNode = grdWorkTransport.Rows[i].Node;
					if (sheetNode.Level != WTLevel.MList || (int)sheetNode.Row[WTCol.Id] == mlistId) {
						continue;
					}
					int[] ourNaklIds = GetNaklsFromMlistNode(sheetNode);
					int[] restNaklIds = SubstactArray(ourFilteredNaklIds.ToArray(), ourNaklIds);
					if (restNaklIds.Length != 0) {
						// A sheet that lost only some of its documents is re-summed.
						if (restNaklIds.Length != ourNaklIds.Length)
							MListSumm((int)sheetNode.Row[WTCol.Id], (int)sheetNode.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id]);
						continue;
					}
					MListDelete((int)sheetNode.Row[WTCol.Id]);
				}
			}
			// The selection is cleared and the grids are rebuilt before a new sheet is selected,
			// so SelectMListById can find the new row.
			mapView.ClearSelection();
			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
			if (addedNewMList) {
				SelectMListById(mlistId);
			}
			_isInMapViewSelectionHandler = false;
		}

		/// <summary>
		/// Runs while a selection is being drawn. It shows the selected items' weight and capacity,
		/// and flags overload when a total exceeds the transport selected in grdWorkTransport.
		/// </summary>
		void TabPageWorkMapViewSelectionItemsChanging(MapViewSelectionItemsChangingEventArgs e) {
			if (e.SelectedItems.Count == 0) {
				TransportInfo.weightCapacityViewer.Active = false;
				return;
			}
			float sum = 0f;
			float sumc = 0f;
			float mlmax = 0f;
			float mlmaxc = 0f;

			CellRange selection = grdWorkTransport.Selection;
			// When a sheet or one of its documents is selected, the sheet's current totals are the
			// starting sums. The limits are then read from the transport node, which is the
			// sheet's parent or the selected row itself.
			if (selection.r1 > 0) {
				Node hitNode = grdWorkTransport.Rows[selection.r1].Node;
				if (hitNode != null) {
					if (hitNode.Level == WTLevel.Nakl) {
						hitNode = hitNode.GetNode(NodeTypeEnum.Parent);
					}
					if (hitNode.Level == WTLevel.MList) {
						sum += (float)hitNode.Row[WTCol.Weight];
						sumc += (float)hitNode.Row[WTCol.Capacity];
					}
					if (hitNode.Level != WTLevel.Auto) {
						hitNode = hitNode.GetNode(NodeTypeEnum.Parent);
					}
					// If no grid row is selected, both limits stay 0, so any positive total is
					// shown as an overload.
					mlmax = (float)hitNode.Row[WTCol.Weight];
					mlmaxc = (float)hitNode.Row[WTCol.Capacity];
				}
			}

			foreach (MapViewWorkItem item in e.SelectedItems) {
				// Allocated amounts are included only when allocated items can be selected.
				// Example: sheet weight 300 plus items with free weight 400 and allocated 200
				// gives 900 with the option on and 700 with it off; against a transport weight of
				// 800, only the first is an overload.
				sum += item.TransportData.FreeWeight + (MapMarketSettings.SelectAllocated ? item.TransportData.AllocatedWeight : 0f);
				sumc += item.TransportData.FreeCapacity + (MapMarketSettings.SelectAllocated ? item.TransportData.AllocatedCapacity : 0f);
			}

			if (MapMarketSettings.ForceShowTransportInfoOnSelection) {
				TransportInfo.Show();
			}

			TransportInfo.weightCapacityViewer.Active = true;
			TransportInfo.weightCapacityViewer.ShowWeight = true;
			TransportInfo.weightCapacityViewer.ShowCapacity = true;
			TransportInfo.weightCapacityViewer.Weight = sum;
			TransportInfo.weightCapacityViewer.Capacity = sumc;
			TransportInfo.weightCapacityViewer.BeforeText = String.Format("Выделено: {0} ", e.SelectedItems.Count);
			TransportInfo.weightCapacityViewer.AfterText = String.Empty;
			TransportInfo.weightCapacityViewer.OverloadWeight = sum > mlmax;
			TransportInfo.weightCapacityViewer.OverloadCapacity = sumc > mlmaxc;
		}
		#endregion

		private void mniInfoAboutSelected_Click(object sender, EventArgs e) {
			UpdateTransportInfoForm(true);
		}


		/// <summary>
		/// The visibility choice is stored in MapMarketSettings before the form is shown or hidden.
		/// The pack-and-unload label follows its own setting each time.
		/// </summary>
		private void UpdateTransportInfoForm(bool show) {
			MapMarketSettings.ShowTransportInfo = show;
			if (show) {
				TransportInfo.Show();
			}
			else {
				TransportInfo.Hide();
			}
			TransportInfo.lblPackAndUnloadCount.Visible = MapMarketSettings.ShowPackAndUnloadCount;
		}


		/* Сохранить маршрут в Ozi Route */
		private void ExportToOziRt2(Node mlistNode) {
			// A null route means an error was already shown or the source warehouse is unusable,
			// so no dialog opens.
			OziRoute route = CreateOziRoute(mlistNode);
			if (route == null) {
				return;
			}

			using (SaveFileDialog dlg = new SaveFileDialog()) {
				// The file name is built from the sheet's number and date cells.
				dlg.FileName = String.Format("Маршрутный лист {0} {1}.rt2", mlistNode.Row[WTCol.Number], ((DateTime)mlistNode.Row[WTCol.Date]).ToString("ddMMyyy"));
				dlg.Title = "Введи имя файла для сохранения маршрута";
				dlg.Filter = "Ozi route|*.rt2";
				dlg.AddExtension = true;
				dlg.CheckPathExists = true;
				dlg.DefaultExt = "rt2";
				if (dlg.ShowDialog() != DialogResult.OK) {
					return;
				}
				route.Write(dlg.FileName);
			}
		}

		/// <summary>
		/// Builds an Ozi route that starts and ends at the sheet's source warehouse and visits each
		/// client or warehouse once, numbered from 1. It returns null after showing a message when
		/// any document has no delivery order or any visited item has no coordinates.
		/// </summary>
		private OziRoute CreateOziRoute(Node mlistNode) {
			// InitMainWarehouse also fills sequenceNameMainWareHouse and
			// sequenceMainwarehouseGeoPoint, which the first point below uses.
			if (InitMainWarehouse(mlistNode).IsEmpty) {
				return null;
			}

			string routeName = (string)mlistNode.Row[WTCol.Number];

			List<MapViewWorkItem> unique = new List<MapViewWorkItem>();

			List<OziRoutePoint> points = new List<OziRoutePoint>();
			bool errorUndefinedSeq = false;
			bool errorUndefinedLL = false;
			int sequenceNumber = 1;

			OziRoutePoint os = new OziRoutePoint(String.Format("{0}", sequenceNameMainWareHouse), sequenceMainwarehouseGeoPoint);

			points.Add(os);

			MapViewWorkItem item;

			foreach (Row nakl in WTEnumRowInNode(mlistNode, WTLevel.Nakl)) {
				// Column 16 holds the delivery order that UpdateSequenceNumber writes; 0 means
				// unset and aborts the export.
				if ((int)nakl[16] == 0) {
					errorUndefinedSeq = true;
					break;
				}
				item = null;
				// Column 14 (operation) decides whether column 11 is looked up as a client or a
				// warehouse; rows with other operations are skipped.
				if (ValidClientOperations.Contains((string)nakl[14])) {
					item = GetClientItemById((int)nakl[11]);
				}
				else if (ValidWarehouseOperations.Contains((string)nakl[14])) {
					item = GetWarehouseItemById((int)nakl[11]);
				}
				// An item with several documents is added once, at its first document's place in
				// the enumeration. Example: documents for A, B, A give the points warehouse, "1.
				// A", "2. B", warehouse.
				if (item == null || unique.Contains(item)) {
					continue;
				}
				if (item.LongLat.IsEmpty) {
					errorUndefinedLL = true;
					break;
				}
				unique.Add(item);
				points.Add(new OziRoutePoint(String.Format("{0}. {1}", sequenceNumber++, item.Text), item.LongLat));
			}
			if (errorUndefinedSeq) {
				ErrorBox.Show("Не у всех накладных определена очередность.");
				return null;
			}
			if (errorUndefinedLL) {
				ErrorBox.Show("Не у всех партенров и/или складов определены координаты.");
				return null;
			}

			points.Add(os);

			return new OziRoute(String.Format("Маршрут {0}", routeName), points);
		}
		#region РазвозSequence

		/// <summary>
		/// Enters delivery-order mode for one sheet; it does nothing if the mode is already on or
		/// the source warehouse has no usable position.
		/// </summary>
		private void StartSequenceMode(Node mlistNode) {
			if (_sequenceMode) {
				return;
			}
			Point ptMainWarehouse = InitMainWarehouse(mlistNode);
			if (ptMainWarehouse.IsEmpty) {
				return;
			}

			_sequenceMode = true;
			РазвозSequenceData[] sequencesInfo = BuildSequenceInfo(mlistNode);
			sequenceModeForm = new SequenceModeForm(SequenceModeFormType.Развоз) { Owner = this };
			sequenceModeForm.Completed += (s, e) => { StopSequenceMode(); };
			sequenceModeForm.Clean += (s, e) => { РазвозCleanSequence(); };
			sequenceModeForm.Show();
			// The operations object must exist before SequenceModeHideMapViewItems runs, because
			// that method asks it which items belong to the sheet.
			развозSequenceOperations = new РазвозSequenceOperations(ptMainWarehouse, sequenceModeForm, sequencesInfo);

			SequenceModeHideMapViewItems();

			// Each numbering change reported by the operations object is written straight to the
			// database and the grid rows.
			развозSequenceOperations.Update += (s, e) => {
				foreach (РазвозSequenceData seqData in e.Items) {
					UpdateSequenceNumber(seqData);
				}
			};

			развозSequenceOperations.Redraw += (s, e) => { mapView.Invalidate(); };
			развозSequenceOperations.HighlightLineChanged += (s, e) => { mapView.Invalidate(); };

			// Normal item selection is turned off so map clicks go to sequence handling.
			mapView.CanSelectItem = false;
			mapView.Cursor = _sequenceCursor;
			mapView.Focus();
			mapView.Invalidate();
		}

		/// <summary>
		/// Resolves the sheet's source warehouse and stores its id, name and geographic point in
		/// shared fields. It returns the point mapped through the map, or Point.Empty after showing
		/// an error when the warehouse has no entry in _mainWarehousePosMap or an empty position.
		/// </summary>
		private Point InitMainWarehouse(Node mlistNode) {
			sequenceIdMainWarehouse = (int)mlistNode.Row[WTCol.MainWarehouseId];
			sequenceNameMainWareHouse = GetWarehouseItemById(sequenceIdMainWarehouse).Text;
			GeoPoint warehousePt;
			if (!_mainWarehousePosMap.TryGetValue(sequenceIdMainWarehouse, out warehousePt)) {
				ErrorBox.Show("Не определен \"Склад источник\":\n{0}.", sequenceNameMainWareHouse);
				return Point.Empty;
			}

			if (warehousePt.IsEmpty) {
				ErrorBox.Show("Необходимо задать позицию \"Склад источник\":\n{0}.", sequenceNameMainWareHouse);
				return Point.Empty;
			}

			sequenceMainwarehouseGeoPoint = warehousePt;

			return mapView.Map.GeoPointToPoint(warehousePt);
		}

		/// <summary>
		/// Groups the sheet's document rows by the client or warehouse item they belong to, giving
		/// one sequence entry per item. Rows whose operation is in neither list are left out.
		/// </summary>
		private РазвозSequenceData[] BuildSequenceInfo(Node mlistNode) {
			Dictionary<MapViewWorkItem /*Клиент или склад*/, List<Row> /*Нагрузочные*/> nakls = new Dictionary<MapViewWorkItem, List<Row>>();
			MapViewWorkItem item;
			List<Row> nakl;
			foreach (Row r in WTEnumRowInNode(mlistNode, WTLevel.Nakl)) {
				item = null;
				if (ValidClientOperations.Contains((string)r[14])) {
					item = GetClientItemById((int)r[11]);
				}
				else if (ValidWarehouseOperations.Contains((string)r[14])) {
					item = GetWarehouseItemById((int)r[11]);
				}
				if (item == null) {
					continue;
				}

				if (!nakls.TryGetValue(item, out nakl)) {
					nakls[item] = nakl = new List<Row>();
				}
				nakl.Add(r);
			}

			List<РазвозSequenceData> lst = new List<РазвозSequenceData>(nakls.Count);
			foreach (var pair in nakls) {
				lst.Add(new РазвозSequenceData(pair.Key, pair.Value));
			}
			return lst.ToArray();
		}

		private void SequenceModeHideMapViewItems() {
			foreach (MapViewItem item in mapView.Items) {
				// Items of other tabs (the agents' committed orders, GPS positions) are hidden too.
				if (!(item is MapViewWorkItem) || !развозSequenceOperations.ContainItem((MapViewWorkItem)item)) {
					item.Visible = false;
				}
			}
		}

		/// <summary>
		/// Leaves delivery-order mode: it closes the form, drops the operations object, restores
		/// cursor and selection, then rebuilds the work grids.
		/// </summary>
		private void StopSequenceMode() {
			if (!_sequenceMode) {
				return;
			}
			sequenceModeForm.Close();
			развозSequenceOperations = null;
			sequenceModeForm = null;
			mapView.Cursor = Cursors.Default;
			mapView.CanSelectItem = true;
			_sequenceMode = false;
			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
		}

		/// <summary>
		/// Asks first; on Yes it clears the numbering in the operations object and resets the
		/// form's counter.
		/// </summary>
		private void РазвозCleanSequence() {
			if (AskBox.ShowYesNo("Очистить очередность развоза?") == DialogResult.No) {
				return;
			}
			развозSequenceOperations.Clear();
			sequenceModeForm.ResetSequenceNumber();
		}

		private void ПосещенияSequenceModeMouseClick(MouseEventArgs e) {
			MapViewHitTest hitTest = mapView.HitTest(e.Location);
			MapViewWorkItem item = (MapViewWorkItem)hitTest.Item;
			посещенияSequenceOperations.ClickOnItem(item);
		}

		/// <summary>
		/// A click on the source warehouse finishes the route and leaves the mode; any other click,
		/// including one on empty map, is passed on as the hit item.
		/// </summary>
		private void РазвозSequenceModeMouseClick(MouseEventArgs e) {
			if (IsSequenceMainWarehouseClick(e)) {
				StopSequenceMode();
				return;
			}
			MapViewHitTest hitTest = mapView.HitTest(e.Location);
			MapViewWorkItem item = (MapViewWorkItem)hitTest.Item;
			развозSequenceOperations.ClickOnItem(item);
		}

		/// <summary>
		/// The hit area is a square whose top-left corner lies 16 pixels left of and above the
		/// warehouse's client point, with WarehouseDelta as its side.
		/// </summary>
		private bool IsSequenceMainWarehouseClick(MouseEventArgs e) {
			/// Если попадаем на размер склада,
			Point pt = mapView.MapToClient(развозSequenceOperations.ТочкаГлавногоСклада);
			Rectangle rectangle = new Rectangle(
				new Point(pt.X - 16, pt.Y - 16),
				new Size(WarehouseDelta, WarehouseDelta)
			);
			return rectangle.Contains(e.Location);
		}

		/// <summary>
		/// Writes one number to all documents of one item, both in the grid rows (column 16) and in
		/// the database. Example: number 3 with document codes 101 and 102 gives "UPDATE Документы
		/// SET Очередность=3 WHERE [Код документа] IN (101,102)".
		/// </summary>
		private void UpdateSequenceNumber(РазвозSequenceData развозSequenceInfo) {
			StringBuilder stb = new StringBuilder();
			stb.AppendFormat("UPDATE Документы SET Очередность={0} WHERE [Код документа] IN (", развозSequenceInfo.Number);
			foreach (Row r in развозSequenceInfo.Nakls) {
				r[16] = развозSequenceInfo.Number;
				stb.Append((int)r[10]);
				stb.Append(",");
			}
			// Drops the trailing comma left after the last id.
			stb.Remove(stb.Length - 1, 1);
			stb.Append(")");
			using (SqlCommand command = MarketDB.CreateSqlCommand(stb.ToString())) {
				command.ExecuteNonQuery();
			}
		}
		#endregion

		private void SetMapViewSelectionMode(MapViewSelectionMode mapViewSelectionMode) {
			mapView.SelectionMode = mapViewSelectionMode;
			EnableDisableGlobal();
		}


		#region Общие методы

		/// <summary>
		/// Shows a menu and does not return until it closes, pumping messages meanwhile. Callers
		/// can therefore read flags set by the item handlers right after the call, as
		/// ScheduleAgentsShowContextMenuForClient does.
		/// </summary>
		private static void ShowContextMenu(Control owner, Point point, params ToolStripItem[] items) {
			using (var mm = new ContextMenuStrip()) {
				mm.ShowCheckMargin = false;
				mm.ShowImageMargin = false;
				mm.ShowItemToolTips = false;
				mm.Items.AddRange(items);
				// Under Mono a control keeps the mouse until its MouseClick handler returns, and
				// the menu got its clicks in that control's coordinates, so it picked another item.
				owner.Capture = false;
				mm.Capture = true;
				mm.Show(owner, point);
				while (mm.Visible) {
					Application.DoEvents();
				}
			}
		}
		#endregion

		#region Окно - списов заказов торговых агентов


		/// <summary>
		/// The agents' orders are reloaded for the dates in rangeDatesAgentsOrders after the filter
		/// dialog closes, however it was closed.
		/// </summary>
		private void btnAgentsOrdersFilter_Click(object sender, EventArgs e) {
			using (Работа_с_фильтром filter = new Работа_с_фильтром(this, MarketDB.Connection, AgentSpid)) {
				filter.myfilter.Наименование_формы = FormName_AgentList;
				filter.myfilter.spid = AgentSpid;
				filter.myfilter.Сохраненный_фильтр = String.Empty;
				filter.ShowDialog();
			}
			using (new AppWaitCursor()) {
				ActiveAgentCOTable.StartDate = rangeDatesAgentsOrders.StartDate;
				ActiveAgentCOTable.EndDate = rangeDatesAgentsOrders.EndDate;

				ActiveAgentCOTable.Refresh();
				RefreshAgentOrders();
			}
		}
		#endregion

		#region Окно - списов заказов торговых агентов
		private void allowBindingButton_Click(object sender, EventArgs e) {
			// Binding controls are enabled only after an explicit Yes.
			if (WarningBox.ShowYesNo("Подтвердите включение режима привязки карты.\nВнимание! Случайное изменения точек привязки может привести\nк не правильному отображению, точек клиентов, треков, и т.п.\n\nВключить режим привязки карты?") == DialogResult.Yes) {
				EnableDisableBindingControls(true);
			}
		}

		private void cbxScheduleAgents_SelectionChangeCommitted(object sender, EventArgs e) {
			sttMapItem.Hide();
			FillWeekdaysTree();
			FillScheduleAgentsClients();
		}

		/// <summary>
		/// A left click shows the client tooltip for the hit cell. A right click opens a context
		/// menu, unless schedule sequence mode is on.
		/// </summary>
		private void grdScheduleWeekdays_MouseClick(object sender, MouseEventArgs e) {
			sttMapItem.Hide();
			// если клик на каком-то из элементов клиент а
			HitTestInfo hitTest = grdScheduleWeekdays.HitTest(e.X, e.Y);
			if (e.Button == MouseButtons.Left) {
				ScheduleAgentsShowToolTipClient(hitTest);
				return;
			}
			if (e.Button == MouseButtons.Right) {
				if (!_scheduleSequenceMode) {
					ScheduleAgentsShowContextMenu(e, hitTest);
				}
			}
		}

		/// <summary>
		/// Acts only on cells. A right click outside the current selection first selects the whole
		/// clicked row, then the menu matching the row's level (weekday or client) is shown.
		/// </summary>
		private void ScheduleAgentsShowContextMenu(MouseEventArgs e, HitTestInfo hitTest) {
			if (hitTest.Type != HitTestTypeEnum.Cell) {
				return;
			}
			Row hitRow = grdScheduleWeekdays.Rows[hitTest.Row];
			Node hitNode = hitRow.Node;
			CellRange selection = grdScheduleWeekdays.Selection;
			if (hitTest.Row < selection.TopRow || hitTest.Row > selection.BottomRow) {
				grdScheduleWeekdays.Select(hitTest.Row, 0, hitTest.Row, grdScheduleWeekdays.Cols.Count - 1, false);
			}
			if (hitNode.Level == SWLevel.Weekday) {
				ScheduleAgentsShowContextMenuForWeekday(hitRow, hitNode, e);
				return;
			}
			if (hitNode.Level == SWLevel.Client) {
				ScheduleAgentsShowContextMenuForClient(hitRow, hitNode, e);
			}
		}

		/// <summary>
		/// Offers one action: removing this client's visit on the weekday of the parent row, after
		/// a Yes/No question. The schedule job comes from the row's UserData, and the schedule list
		/// is reloaded afterwards.
		/// </summary>
		private void ScheduleAgentsShowContextMenuForClient(Row hitRow, Node hitNode, MouseEventArgs e) {
			bool isDelete = false;
			ShowContextMenu(grdScheduleWeekdays, e.Location, new ToolStripMenuItem("Удалить посещение", null, (ss, ee) => { isDelete = true; }));
			if (!isDelete) {
				return;
			}
			string weekday = (string)hitNode.GetNode(NodeTypeEnum.Parent).Row["День недели"];
			string клиент = (string)hitRow["Наименование партнера"];

			DialogResult dr = AskBox.ShowYesNo(false, "Удалить посещение '{0}' из '{1}'?", клиент, weekday);
			if (dr == System.Windows.Forms.DialogResult.No) {
				return;
			}
			RemoveWeekDaysFromScheduleJob((AgentScheduleJob)hitRow.UserData, new[] { weekday });
			RefreshAgentsScheduleJobs(true);
		}
		#endregion


	}
}
