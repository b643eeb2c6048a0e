/*
 * Event handlers that link the form's grids, buttons and filter dialogs to the map view and to the
 * transport, agent, client and warehouse tables. Most handlers read the hit or edited cell and
 * write the change back to a map item or a table row. Transport handlers then refresh dependent
 * views through FillWorkTransportGrid and UpdateWorkTabGrids. The handlers share form state: the
 * cached map list _mapInfo with _currentMap and _disableMapSwitch, rows saved in BeforeSort and
 * restored in AfterSort, and a pending key that KeyPress hands to _degreeEditor for the next
 * StartEdit.
 */
using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Properties;
using System.Windows.Forms;
using GaldaTix.MapMarket.Market;
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;

namespace GaldaTix.MapMarket
{
	public partial class MainForm : Form
	{
		/// <summary>
		/// Confirmation is asked only when a map is open and at least one of its control points is
		/// active. After that the chosen file replaces every control point, the grid is rebuilt and
		/// the points are fitted.
		/// </summary>
		private void btnLoadOziMap_Click(object sender, EventArgs e)
		{
			if ((mapView.Map != null))
			{
				// The control points are copied into a List so that Exists can test whether any
				// one of them is active.
				var points = new List<ControlPoint>(mapView.ControlPoints);
				if (points.Exists(c => c.Active))
				{
					if (AskBox.ShowYesNo("Текущие точки привязки будут потеряны.\nЗагрузить точки привязки?") == DialogResult.No)
					{
						return;
					}
				}
			}

			if (ofdOziMap.ShowDialog(this) != DialogResult.OK)
			{
				return;
			}

			try
			{
				var mapFile = new OziMapLoader(ofdOziMap.FileName);
				if (!mapFile.IsLoaded)
				{
					// A loader failure is turned into an exception so that the same catch and
					// error box handle it and any exception from the steps below.
					throw new Exception(mapFile.Error);
				}
				// The new points are set on the map view and the grid is refilled from them before
				// the fit is tried. Control enabling runs whether or not the fit succeeds.
				mapView.ControlPoints = mapFile.ControlPoints;
				FillControlPointGrid();
				bool bound = BindControlPointsFromGrid();
				EnableDisableTabPageMapControls();

				// A failed fit has shown its error; success is not reported after it.
				if (bound)
					InfoBox.Show("Карта успешно привязана по точкам привязки из файла.");
			}
			catch (Exception err)
			{
				ErrorBox.Show(err, "Не могу загрузить карту Ozi.");
			}
		}

		private void btnOpenMap_Click(object sender, EventArgs e)
		{
			OpenMap();
		}

		/// <summary>
		/// Every cached map except the one on screen is disposed. The cache and the saved file list
		/// are then cleared and rebuilt around the current map. With no current map nothing
		/// happens.
		/// </summary>
		private void btnRefreshMapList_Click(object sender, EventArgs e)
		{
			if (_currentMap == null)
			{
				return;
			}

			if (_mapInfo != null)
			{
				for (var i = 0; i < _mapInfo.Length; i++)
				{
					if (_mapInfo[i].Map != _currentMap)
					{
						// The current map is skipped because the map view still displays it.
						_mapInfo[i].Map.Dispose();
						_mapInfo[i].Map = null;
					}
				}
			}
			_mapInfo = null;
			Settings.Default.MapFileList = null;

			BuildMapInfoList(_currentMap);
			FillMapGrid();
		}

		/// <summary>
		/// Columns of the control-point grid are points, and column 0 is the fixed header. So the
		/// left column of the new selection, minus one, is the point index: column 3 selects point
		/// 2.
		/// </summary>
		private void grdControlPoints_AfterSelChange(object sender, RangeEventArgs e)
		{
			if (mapView.Map == null)
			{
				return;
			}
			var newCurrentItem = e.NewRange.c1;
			mapView.SelectedIndexControlPoint = newCurrentItem - 1;
		}

		/// <summary>
		/// Rows of this grid are fields and columns are points. The edit is written to the map
		/// view's selected point, which the selection handler has set from the edited column. For
		/// each coordinate a new Point or GeoPoint is built that keeps the other coordinate.
		/// </summary>
		private void grdControlPoints_AfterEdit(object sender, RowColEventArgs e)
		{
			switch (e.Row)
			{
				case CPRow.X:
					mapView.SelectedControlPoint.XY = new Point(
						(int)grdControlPoints[e.Row, e.Col],
						mapView.SelectedControlPoint.XY.Y);
					IsControlPointChanged = true;
					break;
				case CPRow.Y:
					mapView.SelectedControlPoint.XY = new Point(
						mapView.SelectedControlPoint.XY.X,
						(int)grdControlPoints[e.Row, e.Col]);
					IsControlPointChanged = true;
					break;
				case CPRow.Lat:
					// The cell holds a boxed float. Unboxing must name the exact type, so it is
					// cast to float before converting to decimal. A direct (decimal) cast would
					// throw InvalidCastException.
					mapView.SelectedControlPoint.LongLat = new GeoPoint(
						mapView.SelectedControlPoint.LongLat.Long,
				   		(decimal)(float)grdControlPoints[e.Row, e.Col]);
					IsControlPointChanged = true;
					break;
				case CPRow.Long:
					mapView.SelectedControlPoint.LongLat = new GeoPoint(
						(decimal)(float)grdControlPoints[e.Row, e.Col],
						mapView.SelectedControlPoint.LongLat.Lat);
					IsControlPointChanged = true;
					break;
				case CPRow.Active:
					mapView.SelectedControlPoint.Active = (bool)grdControlPoints[e.Row, e.Col];
					IsControlPointChanged = true;
					break;
				// Any row outside the five handled field rows throws.
				default:
					throw new Exception("Не правильная строка в гриде привязки");
			}
		}

		private void grdControlPoints_StartEdit(object sender, RowColEventArgs e)
		{
			// Only the longitude and latitude rows get the degree editor; the built-in editor is
			// cancelled so the two never open together. A key that started another cell's edit
			// is not kept for the degree editor's next edit.
			if (e.Row != CPRow.Long && e.Row != CPRow.Lat)
			{
				// On other rows the stored key is reset to (char)0, so a keystroke there is not
				// replayed in a later degree edit.
				_degreeEditor.SetPendingKey((char)0);
				return;
			}
			// Cancelling stops the grid's own editor so that only the degree editor opens for the
			// cell.
			e.Cancel = true;
			_degreeEditor.StartEdit(e.Row, e.Col, e.Row == CPRow.Long ? DegreeEditorType.Longitude : DegreeEditorType.Latitude);
		}

		/// <summary>
		/// While the degree editor is shown it is moved with the grid on each scroll, so it stays
		/// over its cell.
		/// </summary>
		private void grdControlPoints_AfterScroll(object sender, RangeEventArgs e)
		{
			if (_degreeEditor.Visible)
			{
				_degreeEditor.UpdatePosition();
			}
		}

		/// <summary>
		/// Each key typed on the grid is stored in the degree editor. StartEdit clears it again
		/// when the edit is on a non-degree row.
		/// </summary>
		private void grdControlPoints_KeyPress(object sender, KeyPressEventArgs e)
		{
			_degreeEditor.SetPendingKey(e.KeyChar);
		}

		/// <summary>
		/// Latitude and longitude cells holding a float are drawn as degree text. Header column 0,
		/// other rows and other value types get the grid's default drawing.
		/// </summary>
		private void grdControlPoints_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if ((e.Row != CPRow.Lat && e.Row != CPRow.Long) || e.Col < 1) return;

			float value;
			if (grdControlPoints[e.Row, e.Col] != null && grdControlPoints[e.Row, e.Col].GetType() == typeof(float))
			{
				value = (float)grdControlPoints[e.Row, e.Col];
			}
			else
			{
				e.DrawCell();
				return;
			}

			// Drawing goes background, then text, then border, so the border is painted over the
			// text.
			e.DrawCell(DrawCellFlags.Background);
			var s = Utils.DegreesToString(e.Row == CPRow.Long ? DegreesType.Longitude : DegreesType.Latitude, value);
			using (var brush = new SolidBrush(e.Style.ForeColor))
			{
				e.Graphics.DrawString(s, e.Style.Font, brush, e.Bounds);
			}
			e.DrawCell(DrawCellFlags.Border);
		}

		/// <summary>
		/// Grid row r corresponds to _mapInfo[r - 1], and row 0 is the header. Clicking the load
		/// column toggles that map's Active flag and saves the list. Clicking the file-name column
		/// of a map that is not current switches the view to it.
		/// </summary>
		private void grdMaps_Click(object sender, EventArgs e)
		{
			var hitTestInfo = grdMaps.HitTest();
			// With fewer than two rows the grid has only its header, so there is no map to act on.
			if (hitTestInfo.Column < 0 || hitTestInfo.Row <= 0 ||
				_mapInfo == null || grdMaps.Rows.Count < 2)
			{
				return;
			}

			if (grdMaps.Cols[hitTestInfo.Column].Name == "Загружать")
			{
				var value = (bool)grdMaps[hitTestInfo.Row, "Загружать"];
				value = !value;
				_mapInfo[hitTestInfo.Row - 1].Active = value;
				UpdateMapFileList();
				// _disableMapSwitch changes only when the toggled map is the current one.
				// Unchecking the current map sets it to true, and checking it sets it to false.
				_disableMapSwitch = _mapInfo[hitTestInfo.Row - 1].Map == _currentMap ? !value : _disableMapSwitch;
				grdMaps[hitTestInfo.Row, "Загружать"] = value;
				mapView.Refresh();
			}
			else
			{
				if (grdMaps.Cols[hitTestInfo.Column].Name == "Имя файла карты" && _mapInfo[hitTestInfo.Row - 1].Map != _currentMap)
				{
					LoadMapFromMapFile(_mapInfo[hitTestInfo.Row - 1].Map, false);
					// After a switch, _disableMapSwitch takes the inverse of the newly shown map's
					// Active flag.
					_disableMapSwitch = !_mapInfo[hitTestInfo.Row - 1].Active;
					FillControlPointGrid();
				}
			}
		}

		/// <summary>
		/// Only clicks on the AT column toggle the transport's AT flag. The grids are then rebuilt
		/// from the table.
		/// </summary>
		private void grdTransport_Click(object sender, EventArgs e)
		{
			var hitTestInfo = grdTransport.HitTest();
            if (hitTestInfo.Column <= 0 || hitTestInfo.Row <= 0)
            {
                return;
            }
            if (grdTransport.Cols[hitTestInfo.Column].Name != "AT")
            {
                return;
            }

            var transport = _transportTable.GetById((int)grdTransport[hitTestInfo.Row, "Код транспорта"]);
            // The check reads the cell's current value. Clearing a set flag needs
            // CanChangeTransportAT's approval, while setting a cleared flag is always allowed.
            if ((bool)grdTransport[hitTestInfo.Row, hitTestInfo.Column] && !CanChangeTransportAT(transport.Код_транспорта))
            {
                return;
            }
            transport.AT = !transport.AT;

			FillWorkTransportGrid();
			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);
		}

		/// <summary>
		/// Double-clicking a colour cell opens a colour dialog preset with the cell's colour. Only
		/// OK writes the new colour to the transport row found by its id and refreshes the grids.
		/// </summary>
		private void grdTransport_DoubleClick(object sender, EventArgs e)
		{
			var hitTestInfo = grdTransport.HitTest();
			if (hitTestInfo.Column <= 0 || hitTestInfo.Row <= 0)
			{
				return;
			}
			if (grdTransport.Cols[hitTestInfo.Column].Name != "Цветовой код")
			{
				return;
			}

			using (var dialog = new ColorDialog())
			{
				dialog.Color = (Color)grdTransport[hitTestInfo.Row, hitTestInfo.Column];
				if (dialog.ShowDialog(this) != DialogResult.OK)
				{
					return;
				}
				_transportTable.GetById(
					(int)grdTransport[hitTestInfo.Row, "Код транспорта"]).Цветовой_код = dialog.Color;
				FillWorkTransportGrid();
				UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);
			}
		}

		/// <summary>
		/// Colour cells are filled with the colour they hold. The cast expects every data row of
		/// this column to hold a Color.
		/// </summary>
		private void grdTransport_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if (e.Measuring || e.Row == 0)
			{
				return;
			}
			if (grdTransport.Cols[e.Col].Name != "Цветовой код")
			{
				return;
			}

			var value = (Color)grdTransport[e.Row, e.Col];

			using (var brush = new SolidBrush(value))
			{
				e.Graphics.FillRectangle(brush, e.Bounds);
			}
			e.DrawCell(DrawCellFlags.Border);
			// Handled stops the grid from drawing the cell's value over the fill.
			e.Handled = true;
		}

		/// <summary>
		/// On confirmation, transport colours are reset by cycling through 17 palette entries. Row
		/// i gets entry i % 17, so rows 0, 17 and 34 share a colour.
		/// </summary>
		private void btnColoring_Click(object sender, EventArgs e)
		{
			if (AskBox.ShowYesNo(
				"Цветовая кодировка будет сброшена в первоначальное состояние, продолжить?") != DialogResult.Yes)
			{
				return;
			}

			// The updates are bracketed by Begin/EndGroupOperation on the transport table.
			_transportTable.BeginGroupOperation();
			for (var i = 0; i < _transportTable.Count; i++)
			{
				_transportTable[i].Цветовой_код = _transportColor[i % 17];
			}
			_transportTable.EndGroupOperation();

			FillWorkTransportGrid();
			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);
		}

		/// <summary>
		/// This works like the transport colour dialog but sets the agent's colour, and no grid
		/// refresh follows.
		/// </summary>
		private void gridAgents_DoubleClick(object sender, EventArgs e)
		{
			var hitTestInfo = gridAgents.HitTest();
			if (hitTestInfo.Column <= 0 || hitTestInfo.Row <= 0)
			{
				return;
			}
			if (gridAgents.Cols[hitTestInfo.Column].Name != "Цвет")
			{
				return;
			}

			using (var dialog = new ColorDialog())
			{
				dialog.Color = (Color)gridAgents[hitTestInfo.Row, hitTestInfo.Column];
				if (dialog.ShowDialog(this) != DialogResult.OK)
				{
					return;
				}
				_agentTable.GetById(
					(int)gridAgents[hitTestInfo.Row, "Код торгового агента"]).Цвет = dialog.Color;
			}
		}

		/// <summary>
		/// An agent colour cell holding DBNull is painted white.
		/// </summary>
		private void gridAgents_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if (e.Measuring || e.Row == 0)
			{
				return;
			}
			if (gridAgents.Cols[e.Col].Name != "Цвет")
			{
				return;
			}

			e.Handled = true;
			var value = Color.White;
			if (gridAgents[e.Row, e.Col] != DBNull.Value)
			{
				value = (Color)gridAgents[e.Row, e.Col];
			}

			using (var brush = new SolidBrush(value))
			{
				e.Graphics.FillRectangle(brush, e.Bounds);
			}
			e.DrawCell(DrawCellFlags.Border);
		}


		/// <summary>
		/// Agents reuse the transport palette with the same i % 17 cycle, bracketed by a group
		/// operation.
		/// </summary>
		private void btnAgentsColoring_Click(object sender, EventArgs e)
		{
			if (AskBox.ShowYesNo(
				"Цветовая кодировка будет сброшена в первоначальное состояние, продолжить?") != DialogResult.Yes)
			{
				return;
			}

			_agentTable.BeginGroupOperation();
			for (var i = 0; i < _agentTable.Count; i++)
			{
				_agentTable[i].Цвет = _transportColor[i % 17];
			}
			_agentTable.EndGroupOperation();
		}

		/// <summary>
		/// Each time, the filter dialog opens for the client list with no saved filter. The partner
		/// table is then refilled for ClientSpid and map visibility is reapplied.
		/// </summary>
		private void btnClientFilter_Click(object sender, EventArgs e)
		{
			using (var filterDialog = new Market_lib.Работа_с_фильтром(this, MarketDB.Connection, ClientSpid))
			{
				filterDialog.myfilter.Наименование_формы = FormName_ClientList;
				filterDialog.myfilter.spid = ClientSpid;
				filterDialog.myfilter.Сохраненный_фильтр = string.Empty;
				filterDialog.ShowDialog();
			}

			rS_Список_партнеров_для_картыTableAdapter.Fill(marketDataSet.RS_Список_партнеров_для_карты, ClientSpid);
			UpdateTabClientVisibility();
		}

		/// <summary>
		/// This follows the client filter flow but targets the warehouse list, WarehouseSpid and
		/// the warehouse table.
		/// </summary>
		private void btnWarehouseFilter_Click(object sender, EventArgs e)
		{
			using (var filterDialog = new Market_lib.Работа_с_фильтром(this, MarketDB.Connection, WarehouseSpid))
			{
				filterDialog.myfilter.Наименование_формы = FormName_WarehouseList;
				filterDialog.myfilter.spid = WarehouseSpid;
				filterDialog.myfilter.Сохраненный_фильтр = string.Empty;
				filterDialog.ShowDialog();
			}

			rS_Список_складов_для_картыTableAdapter.Fill(marketDataSet.RS_Список_складов_для_карты, WarehouseSpid);
			UpdateTabWarehouseVisibility();
		}

		/// <summary>
		/// Every warehouse item is hidden, then each one whose id appears in a data row of the grid
		/// is shown again. Ids with no map item are ignored.
		/// </summary>
		private void UpdateTabWarehouseVisibility()
		{
			mapView.BeginUpdate();
			SetMapViewWarehousesProps(warehouse => warehouse.Visible = false);
			// Counting starts at Rows.Fixed so that header rows are not read as data.
			for (var i = grdWarehouses.Rows.Fixed; i < grdWarehouses.Rows.Count; i++)
			{
				var warehouse = GetWarehouseItemById((int)grdWarehouses[i, "Код склада"]);
				if (warehouse != null)
				{
					warehouse.Visible = true;
				}
			}
			mapView.EndUpdate();
		}

		/// <summary>
		/// This is the client counterpart of the warehouse visibility update. Map redraws are held
		/// between BeginUpdate and EndUpdate.
		/// </summary>
		private void UpdateTabClientVisibility()
		{
			mapView.BeginUpdate();
			SetMapViewClientsProps(client =>
			{
				client.Visible = false;
			});
			for (var i = grdClients.Rows.Fixed; i < grdClients.Rows.Count; i++)
			{
				// Read the partner id by its column name; grid rows with no map item are skipped.
				var client = GetClientItemById((int)grdClients[i, "Код партнера"]);
				if (client != null)
				{
					client.Visible = true;
				}
			}
			mapView.EndUpdate();
		}

		/// <summary>
		/// The checkbox state is saved to settings before the work-list client filter is rebuilt.
		/// </summary>
		private void cbxWorkListRange_CheckedChanged(object sender, EventArgs e)
		{
			Settings.Default.WorkListRange = cbxWorkListRange.Checked;
			UpdateWorkListFilterClients();
			// The map shows the listed partners, as on entering the tab.
			UpdateTabClientVisibility();
		}

		/// <summary>
		/// The cell's TextAlign is mapped to a StringFormat. General alignments are drawn
		/// right-aligned like Right ones, and any other value keeps the format's defaults. The
		/// decimal value is converted to float for formatting.
		/// </summary>
		private static void DrawFlexGridCellLatLong(OwnerDrawCellEventArgs e, DegreesType valueType, decimal value)
		{
			e.DrawCell(DrawCellFlags.Background);
			var s = Utils.DegreesToString(valueType, (float)value);
			var strFormat = new StringFormat();
			switch (e.Style.TextAlign)
			{
				case TextAlignEnum.CenterBottom:
					strFormat.Alignment = StringAlignment.Center;
					strFormat.LineAlignment = StringAlignment.Far;
					break;
				case TextAlignEnum.CenterCenter:
					strFormat.Alignment = StringAlignment.Center;
					strFormat.LineAlignment = StringAlignment.Center;
					break;
				case TextAlignEnum.CenterTop:
					strFormat.Alignment = StringAlignment.Center;
					strFormat.LineAlignment = StringAlignment.Near;
					break;
				case TextAlignEnum.LeftBottom:
					strFormat.Alignment = StringAlignment.Near;
					strFormat.LineAlignment = StringAlignment.Far;
					break;
				case TextAlignEnum.LeftCenter:
					strFormat.Alignment = StringAlignment.Near;
					strFormat.LineAlignment = StringAlignment.Center;
					break;
				case TextAlignEnum.LeftTop:
					strFormat.Alignment = StringAlignment.Near;
					strFormat.LineAlignment = StringAlignment.Near;
					break;
				case TextAlignEnum.RightBottom:
				case TextAlignEnum.GeneralBottom:
					strFormat.Alignment = StringAlignment.Far;
					strFormat.LineAlignment = StringAlignment.Far;
					break;
				case TextAlignEnum.RightCenter:
				case TextAlignEnum.GeneralCenter:
					strFormat.Alignment = StringAlignment.Far;
					strFormat.LineAlignment = StringAlignment.Center;
					break;
				case TextAlignEnum.RightTop:
				case TextAlignEnum.GeneralTop:
					strFormat.Alignment = StringAlignment.Far;
					strFormat.LineAlignment = StringAlignment.Near;
					break;
			}
			using (var brush = new SolidBrush(e.Style.ForeColor))
			{
				e.Graphics.DrawString(s, e.Style.Font, brush, e.Bounds, strFormat);
			}
			e.DrawCell(DrawCellFlags.Border);
		}

		/// <summary>
		/// Only the Long and Lat columns below the header are redrawn as degrees. Null or
		/// non-decimal values get the default drawing.
		/// </summary>
		private void grdClients_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if ((grdClients.Cols[e.Col].Name != "Long" && grdClients.Cols[e.Col].Name != "Lat") || e.Row < 1) return;

			if (grdClients[e.Row, e.Col] == null || grdClients[e.Row, e.Col].GetType() != typeof(decimal))
			{
				e.DrawCell();
				return;
			}
			DrawFlexGridCellLatLong(e,
				grdClients.Cols[e.Col].Name == "Long" ? DegreesType.Longitude : DegreesType.Latitude,
				(decimal)grdClients[e.Row, e.Col]);
		}

		/// <summary>
		/// This is the warehouse version of the client coordinate drawing, keyed on the Longitude
		/// and Latitude column names.
		/// </summary>
		private void grdWarehouses_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if ((grdWarehouses.Cols[e.Col].Name != "Longitude" && grdWarehouses.Cols[e.Col].Name != "Latitude") || e.Row < 1) return;

			if (grdWarehouses[e.Row, e.Col] == null || grdWarehouses[e.Row, e.Col].GetType() != typeof(decimal))
			{
				e.DrawCell();
				return;
			}
			DrawFlexGridCellLatLong(e,
				grdWarehouses.Cols[e.Col].Name == "Longitude" ? DegreesType.Longitude : DegreesType.Latitude,
				(decimal)grdWarehouses[e.Row, e.Col]);
		}

		/// <summary>
		/// Selecting a data cell selects the matching partner item and centres the map on it,
		/// replacing the previous selection. Nothing happens while _notCenterAtClientItem is set or
		/// when the partner has no map item.
		/// </summary>
		private void grdClients_SelChange(object sender, EventArgs e)
		{
			if (grdClients.Selection.r1 <= 0 ||
				grdClients.Selection.c1 <= 0 ||
				_notCenterAtClientItem)
			{
				return;
			}
			MapViewClientItem clientItem;
			if (!_clientIdToClientItem.TryGetValue((int)grdClients[grdClients.Selection.r1, "Код партнера"], out clientItem))
			{
				return;
			}

			mapView.BeginUpdate();
			mapView.ClearSelection();
			clientItem.Selected = true;
			mapView.SetCenterMap(clientItem);
			mapView.EndUpdate();
		}

		/// <summary>
		/// Sorting moves rows, so the row bound to the DataRow saved by BeforeSort is selected
		/// again. The saved row is then cleared.
		/// </summary>
		private void grdClients_AfterSort(object sender, SortColEventArgs e)
		{
			if (_tabPageClientCurrentDataRow == null)
			{
				return;
			}

			foreach (Row row in grdClients.Rows)
			{
				if (row.DataSource != null && ((DataRowView)row.DataSource).Row == _tabPageClientCurrentDataRow)
				{
					row.Selected = true;
				}
			}

			_tabPageClientCurrentDataRow = null;
		}

		/// <summary>
		/// The DataRow behind the first selected grid row is saved so that AfterSort can find it
		/// again after sorting. With no selection, nothing is saved.
		/// </summary>
		private void grdClients_BeforeSort(object sender, SortColEventArgs e)
		{
			if (grdClients.Rows.Selected.Count == 0)
			{
				_tabPageClientCurrentDataRow = null;
				return;
			}
			_tabPageClientCurrentDataRow = ((DataRowView)grdClients.Rows.Selected[0].DataSource).Row;
		}

		/// <summary>
		/// This is the warehouse counterpart of the client selection handler, guarded by
		/// _notCenterAtWarehouseItem.
		/// </summary>
		private void grdWarehouses_SelChange(object sender, EventArgs e)
		{
			if (grdWarehouses.Selection.r1 <= 0 ||
				grdWarehouses.Selection.c1 <= 0 ||
				_notCenterAtWarehouseItem)
			{
				return;
			}
			MapViewWarehouseItem warehouseItem;
			if (!_warehouseIdToWarehouseItem.TryGetValue((int)grdWarehouses[grdWarehouses.Selection.r1, "Код склада"], out warehouseItem))
			{
				return;
			}

			mapView.BeginUpdate();
			mapView.ClearSelection();
			warehouseItem.Selected = true;
			mapView.SetCenterMap(warehouseItem);
			mapView.EndUpdate();
		}

		private void grdWarehouses_AfterSort(object sender, SortColEventArgs e)
		{
			if (_tabPageWarehouseCurrentDataRow == null)
			{
				return;
			}

			foreach (Row row in grdWarehouses.Rows)
			{
				if (row.DataSource != null && ((DataRowView)row.DataSource).Row == _tabPageWarehouseCurrentDataRow)
				{
					row.Selected = true;
				}
			}

			_tabPageWarehouseCurrentDataRow = null;
		}

		private void grdWarehouses_BeforeSort(object sender, SortColEventArgs e)
		{
			if (grdWarehouses.Rows.Selected.Count == 0)
			{
				_tabPageWarehouseCurrentDataRow = null;
				return;
			}
			_tabPageWarehouseCurrentDataRow = ((DataRowView)grdWarehouses.Rows.Selected[0].DataSource).Row;
		}

		/// <summary>
		/// The trimmed text becomes a LIKE filter on the partner name. Empty or whitespace text
		/// gives an empty filter.
		/// </summary>
		private void txtClientsFilter_TextChanged(object sender, EventArgs e)
		{
			var s = string.Empty;
			if (!string.IsNullOrEmpty(txtClientsFilter.Text.Trim()))
			{
				var escaped = new System.Text.StringBuilder();
				foreach (var ch in txtClientsFilter.Text.Trim())
				{
					// Wildcard and bracket characters are wrapped in brackets so they match
					// literally, and single quotes are doubled. For example, a'b* becomes
					// ([Наименование партнера] LIKE '*a''b[*]*').
					if (ch == '*' || ch == '%' || ch == '[' || ch == ']')
						escaped.Append('[').Append(ch).Append(']');
					else if (ch == '\'')
						escaped.Append("''");
					else
						escaped.Append(ch);
				}
				s = String.Format("([Наименование партнера] LIKE '*{0}*')", escaped);
			}
			_clientSearchFilter = s;
			SetGrdClientFilters();
		}


		/// <summary>
		/// Sequence mode is stopped first. The dialog opens on the current document filter code,
		/// and the code it returns is kept for the next call. Documents and map visibility are then
		/// refreshed.
		/// </summary>
		private void btnWorkDocumentFilter_Click(object sender, EventArgs e)
		{
			StopSequenceMode();
			// ReSharper disable once UseObjectOrCollectionInitializer
			var filterDialog = new Market_lib.Работа_с_фильтром(this, MarketDB.Connection, MapDocumentSpid);
			filterDialog.myfilter.Наименование_формы = FormName_MapDocuments;
			filterDialog.myfilter.spid = MapDocumentSpid;
			filterDialog.myfilter.Сохраненный_фильтр = string.Empty;
			filterDialog.CodFilter = idDocumentFilter;
			filterDialog.ShowOptionDefaultFilter = true;

			filterDialog.ShowDialog();
			idDocumentFilter = filterDialog.CodFilter;

			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Documents, true);
			SetWorkMapViewClientsVisibility();
			SetWorkMapViewWarehouseVisibility();
		}

		private void grdWorkDocuments_SelChange(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Subtotals are rebuilt after every sort.
		/// </summary>
		private void grdWorkDocuments_AfterSort(object sender, SortColEventArgs e)
		{
			SubtotalWorkDocumentGrid();
		}

		/// <summary>
		/// Hovering over the unloading-point cell of a row above 1 shows a tooltip when that
		/// partner's map item has no coordinates. In every other case the tooltip is hidden.
		/// </summary>
		private void grdWorkDocuments_MouseMove(object sender, MouseEventArgs e)
		{
			MouseMoveControlHandler(sender, e);

			var message = string.Empty;
			var hitTestInfo = grdWorkDocuments.HitTest(e.Location);
			if (hitTestInfo.Row > 1 &&
				hitTestInfo.Column == grdWorkDocuments.Cols.IndexOf("Пункт разгрузки"))
			{
				MapViewWorkItem itemAccess;
				// The operation decides the lookup. Listed client operations search client items,
				// and all others search warehouse items with the same partner id.
				if (ValidClientOperations.Contains((string)grdWorkDocuments[hitTestInfo.Row, "Операция"]))
				{
					itemAccess = GetClientItemById((int)grdWorkDocuments[hitTestInfo.Row, "Код партнера"]);
				}
				else
				{
					itemAccess = GetWarehouseItemById((int)grdWorkDocuments[hitTestInfo.Row, "Код партнера"]);
				}
				if (itemAccess != null && itemAccess.LongLat.IsEmpty)
				{
					message = "У партнера нет координат!";
				}
			}

			if (!string.IsNullOrEmpty(message))
			{
				sttWorkDocuments.Show(message, grdWorkDocuments, e.Location);
			}
			else
			{
				sttWorkDocuments.Hide();
			}
		}

		/// <summary>
		/// The map-item tooltip is hidden on each selection change. While dragging nothing more
		/// happens. For route-list and waybill nodes the pack and unload counts are shown, and
		/// other levels clear the label.
		/// </summary>
		private void grdWorkTransport_SelChange(object sender, EventArgs e)
		{
			sttMapItem.Hide();
			if (_dragging)
				return;

			var index = grdWorkTransport.Selection.r1;
			if (index < 1)
				return;

			var node = grdWorkTransport.Rows[index].Node;
			if (node == null)
				return;

			if (node.Level == WTLevel.MList || node.Level == WTLevel.Nakl)
			{
				if (MapMarketSettings.ForceShowTransportInfoOnSelection)
				{
					TransportInfo.Show();
				}
				TransportInfo.lblPackAndUnloadCount.Text = GetNodePackAndUnloadCount(node);
			}
			else
			{
				TransportInfo.lblPackAndUnloadCount.Text = string.Empty;
			}
		}

		/// <summary>
		/// The text uses bold tags for the info label. For a route-list node it counts distinct
		/// unloading points among the node's rows: rows with points A, B and A give 2. It always
		/// ends with the pack count from the node's own row.
		/// </summary>
		private string GetNodePackAndUnloadCount(Node node)
		{
			var result = new System.Text.StringBuilder();

			if (node.Level == WTLevel.MList)
			{
				var unload = new Dictionary<string, int>();
				foreach (Row row in WTEnumRowInNode(node))
				{
					// Only the dictionary keys are used for the count. The stored Id is
					// overwritten on each repeat and is never read.
					unload[(string)row[WTCol.PointUnloading]] = (int)row[WTCol.Id];
				}
				result.Append("<b>Пунктов разгрузки: </b>").Append(unload.Count).Append("   ");
			}
			result.Append("<b>Упаковок: </b>").Append(node.Row[WTCol.PackCount].ToString());

			return result.ToString();
		}
	}
}
