/*
 * Handles the work tab's transport tree grid, whose rows are Auto, MList and Nakl nodes, and its
 * documents grid. The Delete key and drops onto the documents grid become MListDelete and
 * MListFromDelete calls, after which UpdateWorkTabGrids rebuilds the grids. A drag begins in
 * either grid's BeforeMouseDown, which wraps the source grid and a DragDropRows range in a
 * DragDropInfo. _dragType chooses the cursor in GiveFeedback, and _dragging is true only while
 * DoDragDrop runs. Drops onto the transport grid are passed to DragFromDocumentsToTransport or
 * DragInternalTransport, depending on the source grid, after sequence mode is stopped.
 */
using System;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using C1.Win.C1FlexGrid.Util;
using C1.Win.C1Command;
using C1.Win.C1SuperTooltip;
using GaldaTix.Internal;
using GaldaTix.Controls;
using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket.Market;


namespace GaldaTix.MapMarket
{
	public partial class MainForm : Form
	{
		#region Event Handlers

		#region Work Transport Routes grid

		/// <summary>
		/// Only works with no modifier keys pressed. Delete removes what the selected row stands
		/// for, Add expands its node and Subtract collapses it. A selection starting above row 1
		/// (the header) is ignored.
		/// </summary>
		private void grdWorkTransport_KeyDown(object sender, KeyEventArgs e)
		{
			if(e.Alt || e.Control || e.Shift)
				return;
			switch(e.KeyCode)
			{
				case Keys.Delete:
				{
					e.Handled = true;
					CellRange sel = grdWorkTransport.Selection;
					if(sel.r1 < 1)
						return;
					Node nd = grdWorkTransport.Rows[sel.r1].Node;
					switch(nd.Level)
					{
						// An Auto row deletes every MList under it after a single confirmation,
						// and does nothing when it has none.
						case WTLevel.Auto:
							if(GetMListCount(nd) == 0 || AskDeleteMlist(false) != DialogResult.Yes)
								return;
							int[] idMLists = GetMListFromTransportNode(nd);
							for(int i = 0; i < idMLists.Length; i ++)
								MListDelete(idMLists[i]);
							break;
						case WTLevel.MList:
							if(AskDeleteMlist(true) != DialogResult.Yes)
								return;
							MListDelete((int)nd.Row[WTCol.Id]);
							break;
						// If the Nakl is its MList's only child, the whole MList is deleted.
						// Otherwise only this Nakl is removed, using the ids of the MList and of
						// its parent store row. For example, an MList with three Nakl rows keeps
						// the other two.
						case WTLevel.Nakl:
							if(AskUnloadNakl(true) != DialogResult.Yes)
								return;
							Node nodeMList = nd.GetNode(NodeTypeEnum.Parent);
							if(nodeMList.Children == 1)
								MListDelete((int)nodeMList.Row[WTCol.Id]);
							else
							{
								Node nodeStore = nodeMList.GetNode(NodeTypeEnum.Parent);
								MListFromDelete((int)nodeMList.Row[WTCol.Id], (int)nodeStore.Row[WTCol.Id], (int)nd.Row[WTCol.Id]);
							}
							break;
					}
					// Deleting changes both the documents and the transport trees, so all work-tab
					// grids are rebuilt; sequence mode holds rows of the old tree and ends first.
					StopSequenceMode();
					UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
					break;
				}
				case Keys.Add:
				{
					CellRange sel = grdWorkTransport.Selection;
					if(sel.r1 < 1)
						return;
					grdWorkTransport.Rows[sel.r1].Node.Expanded = true;
					break;
				}
				case Keys.Subtract:
				{
					CellRange sel = grdWorkTransport.Selection;
					if(sel.r1 < 1)
						return;
					grdWorkTransport.Rows[sel.r1].Node.Collapsed = true;
					break;
				}
			}
		}

		/// <summary>
		/// Ends sequence mode, then rebuilds all grids and both map layers between
		/// mapView.BeginUpdate and EndUpdate.
		/// </summary>
		private void btnWorkDocRefresh_Click(object sender, System.EventArgs e)
		{
			StopSequenceMode();
			mapView.BeginUpdate();
			UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
			SetWorkMapViewClientsVisibility();
			SetWorkMapViewWarehouseVisibility();
			mapView.EndUpdate();
		}

		/// <summary>
		/// A plain left press on a cell selects that row unless it is already inside the selection,
		/// so a multi-row selection survives the press. A Nakl row also centres the map on its
		/// client or warehouse and shows the tooltip. The grid's own mouse handling is then
		/// cancelled and a drag of the single pressed row is armed.
		/// </summary>
		private void grdWorkTransport_BeforeMouseDown(object sender, BeforeMouseDownEventArgs e)
		{
			if(e.Button != MouseButtons.Left || Control.ModifierKeys != 0)
				return;

			// Reset first, so a press outside a cell leaves no armed drag for MouseMove.
			_wtDragRectangle = Rectangle.Empty;
			HitTestInfo ht = grdWorkTransport.HitTest(e.X, e.Y);
			if(ht.Type != HitTestTypeEnum.Cell)
				return;
			CellRange sel = grdWorkTransport.Selection;
			int r = ht.Row;
			if(r < sel.TopRow || r > sel.BottomRow)
				grdWorkTransport.Select(r, 0, r, grdWorkTransport.Cols.Count - 1, false);
			if(grdWorkTransport.Rows[r].Node.Level == WTLevel.Nakl)
			{
				Node nd = grdWorkTransport.Rows[r].Node;
				int idLink = (int)nd.Row[WTCol.IdClient];
				MapViewWorkItem item = null;
				// The row's TypeOperation decides whether IdClient is looked up among clients or
				// warehouses. An id that is not in that map leaves the map unmoved.
				if(ValidClientOperations.Contains((string)nd.Row[WTCol.TypeOperation]))
				{
					MapViewClientItem _item;
					if(_workTransClientsVisibility.TryGetValue(idLink, out _item))
						item = _item;
				}
				else
				{
					MapViewWarehouseItem _item;
					if(_workTransWarehousesVisibility.TryGetValue(idLink, out _item))
						item = _item;
				}
				if(item != null)
				{
					mapView.SetCenterMap(item);
					ShowTabPageWorkToolTip(item);
				}
			}
			e.Cancel = true;
			switch(this.grdWorkTransport.Rows[r].Node.Level)
			{
				case WTLevel.Auto: _dragType = DragTypeEnum.Auto; break;
				case WTLevel.MList: _dragType = DragTypeEnum.MList; break;
				case WTLevel.Nakl: _dragType = DragTypeEnum.Nakl; break;
				// Only the three tree levels are expected; any other level is treated as a program
				// error.
				default: throw new InvalidProgramException("grdWorkTransport.Rows[row].Node.Level, valid range is [0,2]");
			}
			Size dragSize = SystemInformation.DragSize;
			_wtDragInfo = new DragDropInfo(grdWorkTransport, new DragDropRows(r, 1));
			// The armed rectangle is the system drag size centred on the press point. For example,
			// a 4x4 size pressed at (100,50) gives (98,48,4,4).
			_wtDragRectangle = new Rectangle(e.X - dragSize.Width / 2, e.Y - dragSize.Height / 2, dragSize.Width, dragSize.Height);
		}

		/// <summary>
		/// Only a right-click on an MList row outside sequence mode opens the menu. The menu
		/// handlers just set the two flags, which are read after ShowContextMenu returns, so the
		/// actions run here.
		/// </summary>
		private void grdWorkTransport_MouseClick(object sender, MouseEventArgs e)
		{
			if(e.Button != MouseButtons.Right)
				return;
			if(_sequenceMode)
				return;
			HitTestInfo ht = grdWorkTransport.HitTest(e.X, e.Y);
			if(ht.Type != HitTestTypeEnum.Cell)
				return;
			Node nd = grdWorkTransport.Rows[ht.Row].Node;
			if(ht.Type != HitTestTypeEnum.Cell || nd.Level != WTLevel.MList)
				return;

			CellRange sel = grdWorkTransport.Selection;
			int r = ht.Row;
			if(r < sel.TopRow || r > sel.BottomRow)
				grdWorkTransport.Select(r, 0, r, grdWorkTransport.Cols.Count - 1, false);
			bool isStartSequenceMode = false;
			bool isExportToOziRt2 = false;
			ShowContextMenu(
				grdWorkTransport, 
				Utils.CenterRectangle(grdWorkTransport.GetCellRect(nd.Row.Index, 0)),
				new ToolStripItem[] 
			{
				new ToolStripMenuItem("Задать очередность развоза", null, delegate(object ss, EventArgs ee){ isStartSequenceMode = true; }),
				new ToolStripSeparator(),
				new ToolStripMenuItem("Экспорт точек развоза в Ozi .rt2...", null, delegate(object ss, EventArgs ee){ isExportToOziRt2 = true; }),
				new ToolStripSeparator(),
				new ToolStripMenuItem("Отмена")
			});
			if(isStartSequenceMode)
				StartSequenceMode(nd);
			if(isExportToOziRt2)
				ExportToOziRt2(nd);
		}
		private void grdWorkTransport_MouseMove(object sender, MouseEventArgs e)
		{
			this.MouseMoveControlHandler(sender, e);

			if(e.Button != MouseButtons.Left || Control.ModifierKeys != 0)
				return;
			// The drag starts only after the pointer leaves the rectangle set on mouse-down; with
			// no press it is Empty and no drag starts.
			if(_wtDragRectangle.IsEmpty || _wtDragRectangle.Contains(e.X, e.Y))
				return;
			_dragging = true;
			this.grdWorkTransport.DoDragDrop(_wtDragInfo, DragDropEffects.Move);
			_dragging = false;
		}
		
		/// <summary>
		/// Travels as drag data and records which grid the drag came from along with the dragged
		/// rows, so drop targets can tell drags within a grid from drags between grids.
		/// </summary>
		private class DragDropInfo
		{
			public readonly object Source;
			public readonly object Data;

			public DragDropInfo(object source, object data)
			{
				Source = source;
				Data = data;
			}
		}

		/// <summary>
		/// Accepts only DragDropInfo data dropped on a cell. The tooltip is hidden, sequence mode
		/// ends, and the work is routed by which grid started the drag.
		/// </summary>
		private void grdWorkTransport_DragDrop(object sender, DragEventArgs e)
		{
			Cursor.Current = Cursors.Default;
			if(!e.Data.GetDataPresent(typeof(DragDropInfo)))
				return;
			Point p = this.grdWorkTransport.PointToClient(new Point(e.X, e.Y));
			HitTestInfo ht = this.grdWorkTransport.HitTest(p);
			if(ht.Type != HitTestTypeEnum.Cell)
				return;
			DragDropInfo ddi = (DragDropInfo)e.Data.GetData(typeof(DragDropInfo));
			C1.Win.C1FlexGrid.C1FlexGrid source = ddi.Source as C1.Win.C1FlexGrid.C1FlexGrid;
			if(source == null)
				return;
			sttMapItem.Hide();
			if(source == this.grdWorkDocuments)
			{
				this.StopSequenceMode();
				DragFromDocumentsToTransport(p, ht.Row, ddi);
				return;
			}
			if(source == this.grdWorkTransport)
			{
				this.StopSequenceMode();
				DragInternalTransport(p, ht.Row, ddi);
				return;
			}
		}
		/// <summary>
		/// Selects the node under the pointer. Holding over the same row for a second or more
		/// toggles its expansion; clearing _lastDragOverNode restarts the wait, so it does not flip
		/// again on the next event.
		/// </summary>
		private void grdWorkTransport_DragOver(object sender, DragEventArgs e)
		{
			if(e.Data.GetDataPresent(typeof(DragDropInfo)))
				e.Effect = DragDropEffects.Move;
			Point p = this.grdWorkTransport.PointToClient(new Point(e.X, e.Y));
			HitTestInfo ht = this.grdWorkTransport.HitTest(p);
			if(ht.Type == HitTestTypeEnum.Cell && ht.Row >= this.grdWorkTransport.Rows.Fixed)
			{
				Node nd = this.grdWorkTransport.Rows[ht.Row].Node;
				nd.Select();
				if(_lastDragOverNode != null && nd.Row == _lastDragOverNode.Row)
				{
					if(DateTime.Now - _lastDragOverTime >= new TimeSpan(0, 0, 1))
					{
						nd.Expanded = !nd.Expanded;
						_lastDragOverNode = null;
					}
				}
				else
				{
					_lastDragOverNode = nd;
					_lastDragOverTime = DateTime.Now;
				}
			}
			else
				e.Effect = DragDropEffects.None;
			// Auto-scrolls during a drag. Below the scrollable area, or within one row height of
			// the grid's top, ScrollPosition moves by one default row height on each DragOver
			// event. e.Y is in screen coordinates, hence PointToScreen.
			Rectangle size = this.grdWorkTransport.ScrollableRectangle;
			int rowsUpper = this.grdWorkTransport.PointToScreen(new Point(0, 0)).Y;
			int rowsLower = rowsUpper + size.Height;
			int rowH = this.grdWorkTransport.Rows.DefaultSize;
			if(e.Y > rowsLower)
			{
				Point scrPos = this.grdWorkTransport.ScrollPosition;
				this.grdWorkTransport.ScrollPosition = new Point(scrPos.X, scrPos.Y - rowH);
			}
			else if(e.Y < rowsUpper + rowH)
			{
				Point scrPos = this.grdWorkTransport.ScrollPosition;
				this.grdWorkTransport.ScrollPosition = new Point(scrPos.X, scrPos.Y + rowH);
			}
		}
		/// <summary>
		/// A Move effect shows the custom cursor for the current _dragType; any other effect falls
		/// back to the default cursors.
		/// </summary>
		private void grdWorkTransport_GiveFeedback(object sender, GiveFeedbackEventArgs e)
		{
			e.UseDefaultCursors = (e.Effect & DragDropEffects.Move) != DragDropEffects.Move;
			if(!e.UseDefaultCursors)
				SetDragCursor(_dragType);
		}
		#endregion
		#region Work Documents grid
		/// <summary>
		/// Unlike the transport grid, the drag starts at once on the press, with no movement
		/// threshold. The press is cancelled for every data cell, but row 1 never starts a drag. A
		/// new single-row selection starts at column 1.
		/// </summary>
		private void grdWorkDocuments_BeforeMouseDown(object sender, BeforeMouseDownEventArgs e)
		{
			if(e.Button != MouseButtons.Left || Control.ModifierKeys != 0)
				return;
			HitTestInfo ht = grdWorkDocuments.HitTest(e.X, e.Y);
			if(ht.Type != HitTestTypeEnum.Cell)
				return;
			e.Cancel = true;
			if(ht.Row == 1)
				return;
			CellRange sel = grdWorkDocuments.Selection;
			int r = ht.Row;
			if(r < sel.TopRow || r > sel.BottomRow)
			{
				grdWorkDocuments.Select(r, 1, r, grdWorkDocuments.Cols.Count - 1, false);
				sel = grdWorkDocuments.Selection;
			}
			// The whole contiguous selection is dragged, so three selected rows give TopRow with
			// length 3 and the NaklNewMany cursor; a selection reaching up to row 1 drags from row 2.
			int top = Math.Max(sel.TopRow, 2);
			int length = sel.BottomRow - top + 1;
			_dragType = length > 1 ? DragTypeEnum.NaklNewMany : DragTypeEnum.NaklNewOne;
			DragDropInfo ddi = new DragDropInfo(grdWorkDocuments, new DragDropRows(top, length));
			_dragging = true;
			this.grdWorkDocuments.DoDragDrop(ddi, DragDropEffects.Move);
			_dragging = false;
		}
		/// <summary>
		/// Dropping transport rows here removes them; only the first dragged row counts. An Auto
		/// row asks once, with the singular prompt when it holds one list. An MList row asks before
		/// deleting. A Nakl row is removed without asking, and its MList goes too when it was the
		/// last child. The grids are rebuilt only if something was deleted.
		/// </summary>
		private void grdWorkDocuments_DragDrop(object sender, DragEventArgs e)
		{
			Cursor.Current = Cursors.Default;
			if(!e.Data.GetDataPresent(typeof(DragDropInfo)))
				return;
			this.StopSequenceMode();
			sttMapItem.Hide();
			DragDropInfo ddi = (DragDropInfo)e.Data.GetData(typeof(DragDropInfo));
			C1.Win.C1FlexGrid.C1FlexGrid source = ddi.Source as C1.Win.C1FlexGrid.C1FlexGrid;
			if(source != null && source == this.grdWorkTransport)
			{
				DragDropRows r = (DragDropRows)ddi.Data;
				Node refNode = grdWorkTransport.Rows[r.FirstRow].Node;
				bool toUpdate = false;
				switch(refNode.Level)
				{
					case WTLevel.Auto:
						if(GetMListCount(refNode) != 0 &&
							AskDeleteMlist(GetMListCount(refNode) == 1 ? true : false) == DialogResult.Yes)
						{
							foreach(Row row in WTEnumRowInNode(refNode, WTLevel.MList))
								MListDelete((int)row[WTCol.Id]);
							toUpdate = true;
						}
						break;
					case WTLevel.MList:
						if(AskDeleteMlist(true) == DialogResult.Yes)
						{
							int idMList = (int)refNode.Row[WTCol.Id];
							MListDelete(idMList);
							toUpdate = true;
						}
						break;
					default:
					{
						Node nodeMList = refNode.GetNode(NodeTypeEnum.Parent);
						int idMList = (int)nodeMList.Row[WTCol.Id];
						int idStore = (int)nodeMList.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id];
						MListFromDelete(idMList, idStore, (int)refNode.Row[WTCol.Id]);
						if(nodeMList.Children == 1)
							MListDelete(idMList);
						toUpdate = true;
						break;
					}
				}
				if(toUpdate)
					UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
				return;
			}
		}
		/// <summary>
		/// Offers Move only for DragDropInfo data; anything else keeps the incoming effect.
		/// </summary>
		private void grdWorkDocuments_DragOver(object sender, DragEventArgs e)
		{
			if(!e.Data.GetDataPresent(typeof(DragDropInfo)))
				return;
			e.Effect = DragDropEffects.Move;
		}
		private void grdWorkDocuments_GiveFeedback(object sender, GiveFeedbackEventArgs e)
		{
			e.UseDefaultCursors = (e.Effect & DragDropEffects.Move) != DragDropEffects.Move;
			if(!e.UseDefaultCursors)
				SetDragCursor(_dragType);
		}
		#endregion
		#endregion
	}
}
