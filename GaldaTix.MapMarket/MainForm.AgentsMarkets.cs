/*
 * Runs the agents-orders tab and the GPS-sources tab of the main form. The agents grid shows rows
 * of ActiveAgentCOTable: clicks toggle an agent's Checked flag and colour edits are written back
 * to the table. RefreshAgentOrders refills the grid and then re-applies map visibility, grid
 * selection and control states. The GPS grid is fed from _gpsSourceTable, which takes its dates,
 * fill type and data type from the tab's controls before Refresh. Several handlers save the user's
 * choice in Properties.Settings, and some of them do nothing while Initialization or
 * _tabPageObserveFirstOpen is set.
 */
using System;
using System.Drawing;
using System.Data.OleDb;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using GaldaTix.Internal;
using GaldaTix.Controls;
using GaldaTix.Controls.MapView;
using Market = GaldaTix.MapMarket.Market;


namespace GaldaTix.MapMarket
{
	public partial class MainForm : Form
	{
		#region Event Handlers
		/// <summary>
		/// Paints each "Цвет" data cell as a solid swatch of the Color it holds, then adds the
		/// border. Row 0 is the header and measuring passes are left to the grid. Handled = true
		/// stops the grid from also drawing the value as text.
		/// </summary>
		private void gridAgentsOrders_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if(e.Measuring || e.Row == 0 || gridAgentsOrders.Cols[e.Col].Name != "Цвет")
				return;
			Color color = (Color)gridAgentsOrders[e.Row, e.Col];
			using(SolidBrush brush = new SolidBrush(color))
				e.Graphics.FillRectangle(brush, e.Bounds);
			e.DrawCell(DrawCellFlags.Border);
			e.Handled = true;
		}
		/// <summary>
		/// A click in column 0 of a data row flips the agent's Checked flag. The agent is found in
		/// the table by the row's "Код торгового агента" value, not by the row index.
		/// </summary>
		private void gridAgentsOrders_Click(object sender, EventArgs e)
		{
			HitTestInfo hi = gridAgentsOrders.HitTest();
			if(hi.Column < 0 || hi.Row <= 0 || hi.Column != 0)
				return;
			int idAgent = (int)gridAgentsOrders[hi.Row, "Код торгового агента"];
			Market.AgentCO agentCO = ActiveAgentCOTable.GetById(idAgent);
			agentCO.Checked = !agentCO.Checked;
		}
		/// <summary>
		/// Puts the picker's dates on the table before Refresh, then rebuilds the grid and map from
		/// the reloaded table. All of this runs under a wait cursor.
		/// </summary>
		private void btnAgentsOrdersRefresh_Click(object sender, EventArgs e)
		{
			using(new AppWaitCursor())
			{
				ActiveAgentCOTable.StartDate = rangeDatesAgentsOrders.StartDate;
				ActiveAgentCOTable.EndDate = rangeDatesAgentsOrders.EndDate;
				ActiveAgentCOTable.Refresh();
				RefreshAgentOrders();
			}
		}
		/// <summary>
		/// While Initialization is set, the grid is not redrawn and the setting is not written.
		/// </summary>
		private void cbxAgentOrdersGridType_SelectedIndexChanged(object sender, EventArgs e)
		{
			if(this.Initialization)
				return;
			RefreshAgentOrders();
			Properties.Settings.Default.AgentByOrders = this.IsShowAgentsGridTypeByOrders;
		}
		private void cbxShowCommitedOrders_CheckedChanged(object sender, EventArgs e)
		{
			if(this.Initialization)
				return;
			RefreshAgentOrders();
			Properties.Settings.Default.ShowCommitedOrders = this.cbxShowCommitedOrders.Checked;
		}
		/// <summary>
		/// This overload always refills the grid. RefreshAgentOrders(false) only re-applies map
		/// visibility, selection and control states to the rows already shown.
		/// </summary>
		private void RefreshAgentOrders()
		{
			RefreshAgentOrders(true);
		}
		private void RefreshAgentOrders(bool isFillGrid)
		{
			if(isFillGrid)
				FillGridAgentOrders();
			SetAgentsOrdersMapViewClientsVisibility();
			SetAgentsOrdersMapViewTrackVisibility();
			UpdateGridAgentsOrdersSelection();
			EnableDisableAgentsTabControls();
		}
		/// <summary>
		/// Sets Checked on every agent between BeginGroupOperation and EndGroupOperation, then
		/// syncs the grid selection once at the end.
		/// </summary>
		private void selectDeselectAllAgentsOrders_ButtonClick(object sender, SelectDeselectButtonClickEventAgrs e)
		{
			Market.AgentCOTable agentsTable = ActiveAgentCOTable;
			agentsTable.BeginGroupOperation();
			for(int i=0; i < agentsTable.Count; i++)
				agentsTable[i].Checked = e.ClickType == SelectDeselectButtonClickType.SelectAll ? true : false;
			agentsTable.EndGroupOperation();
			UpdateGridAgentsOrdersSelection();
		}

		/// <summary>
		/// Keeps the lower panel at agentsTrackPanel1's height plus a 10-pixel margin. For example,
		/// a 400-high splitter with a 60-high panel gets a splitter distance of 330. A splitter
		/// with zero width or height is skipped.
		/// </summary>
		private void splitMapViewAndAgentTrackBar_Resize(object sender, EventArgs e)
		{
			if(this.splitMapViewAndAgentTrackBar.Size.Width != 0 && this.splitMapViewAndAgentTrackBar.Size.Height != 0)
			{
				// A window shorter than the panel and its margin gives a negative distance, which
				// SplitterDistance refuses; a smaller one than Panel1MinSize it raises to that size.
				int distance = this.splitMapViewAndAgentTrackBar.Size.Height - agentsTrackPanel1.Height - 10;
				if(distance >= 0)
					this.splitMapViewAndAgentTrackBar.SplitterDistance = distance;
			}
		}

		private void agentsTrackPanel1_ValueChanged(object sender, EventArgs e)
		{
			UpdateAgentsTracksWorkInterval();
		}

		/// <summary>
		/// Only a double-click on a "Цвет" data cell opens the dialog, preset to the cell's colour.
		/// On OK the new colour is set on the agent in the table, found by its id, rather than in
		/// the grid cell.
		/// </summary>
		private void gridAgentsOrders_DoubleClick(object sender, EventArgs e)
		{
			HitTestInfo hi = gridAgentsOrders.HitTest();
			if(hi.Column <= 0 || hi.Row <= 0)
				return;
			if(gridAgentsOrders.Cols[hi.Column].Name != "Цвет")
				return;
			using(ColorDialog colorDialog = new ColorDialog())
			{
				colorDialog.Color = (Color)gridAgentsOrders[hi.Row, hi.Column];
				if(colorDialog.ShowDialog(this) == DialogResult.OK)
					ActiveAgentCOTable.GetById((int)gridAgentsOrders[hi.Row, "Код торгового агента"]).Цвет = colorDialog.Color;
			}
		}
		#endregion

		/// <summary>
		/// Ignored during the observe tab's first opening. Otherwise only FillType and the saved
		/// setting change; the sources are not reloaded until the refresh button is pressed.
		/// </summary>
		private void cbxGpsDataSource_SelectedIndexChanged(object sender, EventArgs e)
		{
			if(_tabPageObserveFirstOpen)
				return;
			_gpsSourceTable.FillType = (Market.GpsSourceFillType)cbxGpsDataSource.SelectedIndex;
			Properties.Settings.Default.GpsDataSource = cbxGpsDataSource.SelectedIndex;
		}

		/// <summary>
		/// Reloads the sources for the chosen dates and fill type, then scrolls the grid back to
		/// its top-left cell.
		/// </summary>
		private void btnObserveRefresh_Click(object sender, EventArgs e)
		{
			_gpsSourceTable.StartDate = rangeDatesGpsSources.StartDate;
			_gpsSourceTable.EndDate = rangeDatesGpsSources.EndDate;
			_gpsSourceTable.FillType = (Market.GpsSourceFillType)cbxGpsDataSource.SelectedIndex;
			_gpsSourceTable.Refresh();
			gridGpsDataSources.ShowCell(0, 0);
		}

		/// <summary>
		/// Draws a marker bitmap centred in the "Тип источника" cell. It comes from the agent image
		/// set for Агент sources and from the auto set otherwise, keyed by the ARGB of the row's
		/// "Цвет". For example, a 16x16 bitmap in a 40x20 cell is drawn at (Left+12, Top+2). The
		/// background is drawn before the image and the border after it.
		/// </summary>
		private void gridGpsDataSources_OwnerDrawCell(object sender, OwnerDrawCellEventArgs e)
		{
			if(e.Measuring || e.Row == 0 || gridGpsDataSources.Cols[e.Col].Name != "Тип источника")
				return;
			Market.GpsSourceType type = (Market.GpsSourceType)gridGpsDataSources[e.Row, "Тип источника"];
			int colorArgb = ((Color)gridGpsDataSources[e.Row, "Цвет"]).ToArgb();
			Bitmap bitmap = type == Market.GpsSourceType.Агент ? _mapAgentImages[colorArgb] : _mapAutoImages[colorArgb];
			Rectangle rect = e.Bounds;
			Point point = new Point(rect.Left + (rect.Width - bitmap.Width) / 2, rect.Top + (rect.Height - bitmap.Height) / 2);
			e.DrawCell(DrawCellFlags.Background);
			e.Graphics.DrawImage(bitmap, point);
			e.DrawCell(DrawCellFlags.Border);
			e.Handled = true;
		}
		private void selectDeselectGpsSources_ButtonClick(object sender, SelectDeselectButtonClickEventAgrs e)
		{
			_gpsSourceTable.BeginGroupOperation();
			for(int i=0; i < _gpsSourceTable.Count; i++)
				_gpsSourceTable[i].Checked = e.ClickType == SelectDeselectButtonClickType.SelectAll ? true : false;
			_gpsSourceTable.EndGroupOperation();
		}

		/// <summary>
		/// Index 0 means tracks: only then is the date range enabled, and the five track columns
		/// are shown instead of "Время". The setting is saved even during the tab's first opening,
		/// when the table and columns are left alone.
		/// </summary>
		private void cbxObserveType_SelectedIndexChanged(object sender, EventArgs e)
		{
			rangeDatesGpsSources.Enabled = cbxObserveType.SelectedIndex == 0;
			if(!_tabPageObserveFirstOpen)
			{
				_gpsSourceTable.DataType = cbxObserveType.SelectedIndex == 0 ? Market.GpsSourceDataType.Tracks : Market.GpsSourceDataType.Observe;
				gridGpsDataSources.Cols["Длина трека"].Visible = _gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks;
				gridGpsDataSources.Cols["Начальное время"].Visible = _gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks;
				gridGpsDataSources.Cols["Конечное время"].Visible = _gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks;
				gridGpsDataSources.Cols["Средняя скорость"].Visible = _gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks;
				gridGpsDataSources.Cols["Максимальная скорость"].Visible = _gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks;
				gridGpsDataSources.Cols["Время"].Visible = !(_gpsSourceTable.DataType == Market.GpsSourceDataType.Tracks);
			}
			Properties.Settings.Default.ObserveType = cbxObserveType.SelectedIndex;
		}

		/// <summary>
		/// Acts only on a data row outside the "Активный" column, and takes the id from RowSel
		/// rather than from the hit row. In tracks mode the map zooms to the track's rectangle when
		/// it is not empty; in the other mode the map centres on the source's GPS item.
		/// </summary>
		private void gridGpsDataSources_DoubleClick(object sender, EventArgs e)
		{
			if(gridGpsDataSources.Rows.Count <= 1)
				return;
			HitTestInfo hi = gridGpsDataSources.HitTest();
			if(hi.Column == gridGpsDataSources.Cols["Активный"].Index || hi.Row <= 0)
				return;
			int id = (int)gridGpsDataSources.Rows[gridGpsDataSources.RowSel]["Код"];
			Market.GpsSource gs = _gpsSourceTable.GetById(id);
			if(gs == null)
				return;
			if(cbxObserveType.SelectedIndex == 0)
			{
				MapViewTrack track = gs.Track;
				if(track != null && track.GeoRectangle != GeoRectangle.Empty)
					mapView.SetVisibleGeoMapRectangle(track.GeoRectangle, false);
			}
			else
				mapView.SetCenterMap(gs.GpsItem);
		}

		/// <summary>
		/// The context menu opens only for a right-click in tracks mode, over a cell or empty grid
		/// area. Over empty area the unload and delete items are disabled; over a cell, that row is
		/// selected before the menu is shown.
		/// </summary>
		private void gridGpsDataSources_MouseDown(object sender, MouseEventArgs e)
		{
			HitTestInfo hi = gridGpsDataSources.HitTest();
			if(e.Button != MouseButtons.Right || _gpsSourceTable.DataType != Market.GpsSourceDataType.Tracks ||
				(hi.Type != HitTestTypeEnum.Cell && hi.Type != HitTestTypeEnum.None))
				return;
			bool isCell = hi.Type == HitTestTypeEnum.Cell;
			GpsTrackUnloadToolStripMenuItem.Enabled = isCell;
			GpsTrackDeleteToolStripMenuItem.Enabled = isCell;
			if(isCell)
				gridGpsDataSources.Select(hi.Row, 0, true);
			ctxGridGpsSource.Show(gridGpsDataSources, e.Location);
		}
	}
}
