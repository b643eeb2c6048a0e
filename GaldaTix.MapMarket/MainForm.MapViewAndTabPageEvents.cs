/*
 * Handles the map view in the main form: dragging a client or warehouse item onto another item, or
 * onto empty map, moves or unloads its documents between the MLists of transports. The same code
 * draws the sequence-mode overlays and the map-switch notice after each paint, and sets up or
 * tears down the map view whenever a docking tab or sub-tab is entered or left. Drag state is
 * shared through _dragging, _lastDropClientItem and the items' IsIamDrag/IsIamDrop flags.
 * mapView_DragDropDetected starts the drag, and mapView_DragOver tracks the highlighted target
 * while it runs. Each tab's Enter handler configures filters, work mode, selection and dragging,
 * and the Leave handlers mostly clear filters and hide items so the next tab starts from a known
 * state.
 */
#region Using directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Resources;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using C1.Win.C1Command;
using C1.Win.C1FlexGrid;
using C1.Win.C1FlexGrid.Util;
using C1.Win.C1SuperTooltip;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;
using GaldaTix.MapMarket.Market;
using GaldaTix.MapMarket.Properties;
using SizeF = System.Drawing.SizeF;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;
using Rectangle = System.Drawing.Rectangle;
using Marshal = System.Runtime.InteropServices.Marshal;

#endregion

namespace GaldaTix.MapMarket
{
    public partial class MainForm : Form
    {
        #region Работа с транспортом

        /// <summary>
        /// Gets the drop point in map client coordinates, the hit test at that point and the
        /// dragged item. A drop onto another item that has transports moves all of the dragged
        /// item's documents onto a transport and MList the user picks. A drop anywhere that is not
        /// an item unloads the dragged item from every MList it is on. Each path that reaches the
        /// end refreshes all work-tab grids. Any cancel or refusal returns early and skips the
        /// refresh.
        /// </summary>
        private void ReloadDragDrop(Point dropPoint, MapViewHitTest hitTest, MapViewWorkItem dragClient)
        {
            // Stays -1 on the unload path, so no MList is selected afterwards. The two item
            // branches set it from AskWhichMList before checking the result.
            int idMListForUpdate = -1;
            if (hitTest.HitType == MapViewHitTestType.Item)
            {
                MapViewWorkItem dropItem = (MapViewWorkItem)hitTest.Item;
                // Dropping an item back onto itself does nothing.
                if (dropItem == dragClient)
                {
                    return;
                }
                // A target with no transports cannot receive documents. mapView_DragOver never
                // highlights such targets either.
                if (dropItem.TransportData.TransportCount == 0)
                {
                    return;
                }
                // The dragged item is on no transport yet, so its documents are only added and
                // nothing has to be removed first. No confirmation is asked in this case.
                if (dragClient.TransportData.TransportCount == 0)
                {
                    // The user picks one of the target's transports near the drop point; -1 means
                    // the choice was cancelled.
                    int transportId = AskWhichTransport(dropItem, dropPoint);
                    if (transportId == -1)
                    {
                        return;
                    }
                    Node node = GetTransportNodeById(transportId);
                    // The MList prompt is placed at the transport node's centre in
                    // grdWorkTransport. The choice is also kept in idMListForUpdate for the final
                    // selection.
                    int mListId = idMListForUpdate = AskWhichMList(grdWorkTransport, GetWorkTransportNodeCenter(node), node, false);
                    if (mListId < 0)
                    {
                        return;
                    }
                    List<int> naklsId = new List<int>();
                    // Skips the first two grid rows. Every remaining document row that
                    // IsDocumentOf matches to the dragged item by partner code and operation has
                    // its document id collected.
                    for (int i = 0x02; i < grdWorkDocuments.Rows.Count; ++i)
                    {
                        if (IsDocumentOf(dragClient, (int)grdWorkDocuments[i, "Код партнера"], (string)grdWorkDocuments[i, "Операция"]))
                        {
                            naklsId.Add((int)grdWorkDocuments[i, "Код документа"]);
                        }
                    }
                    // If no row matched, MListAdd is still called, with an empty array.
                    MListAdd(mListId, transportId, naklsId.ToArray());
                }
                else
                {
                    // needSwitch is true when the dragged item has exactly one allocation. Any
                    // answer other than Yes cancels the move.
                    var needSwitch = dragClient.TransportData.AllocatedCount == 1;
                    if (AskChangeTransport(needSwitch) != DialogResult.Yes)
                    {
                        return;
                    }
                    using (new AppWaitCursor())
                    {
                        int droppedTransportId = AskWhichTransport(dropItem, dropPoint);
                        // Stops if the choice was cancelled or the chosen transport already
                        // carries the dragged item, because there would be nothing to move.
                        if (droppedTransportId == -1 ||
                            Array.Exists(dragClient.TransportData.GetTransportId(), id => id == droppedTransportId))
                        {
                            return;
                        }
                        Node droppedNode = GetTransportNodeById(droppedTransportId);
                        int mListId = idMListForUpdate = AskWhichMList(grdWorkTransport, GetWorkTransportNodeCenter(droppedNode), droppedNode, false);
                        if (mListId < 0)
                        {
                            return;
                        }

                        // Gathers the dragged item's documents from every MList on every transport
                        // it is on, removing them from those MLists as it goes.
                        var naklsId = new List<int>();
                        foreach (var transportId in dragClient.TransportData.GetTransportId())
                        {
                            var node = GetTransportNodeById(transportId);
                            var mListIds = GetMListFromTransportNode(node);

                            foreach (var id in mListIds)
                            {
                                Node mlist = GetMlistNodeById(id);
                                var naklIds = GetNaklsFromMlistNode(mlist, dragClient);
                                naklsId.AddRange(naklIds);
                                // If the item's documents are the whole MList, the MList is
                                // deleted in one call; otherwise each document is removed on its
                                // own. Example: an MList of 5 documents, 2 of them this item's,
                                // gets 2 MListFromDelete calls; if all 5 were its, one
                                // MListDelete.
                                if (naklIds.Length == GetNaklCount(mlist))
                                {
                                    MListDelete(id);
                                }
                                else
                                {
                                    foreach (var naklId in naklIds)
                                    {
                                        MListFromDelete(id, transportId, naklId);
                                    }
                                }
                            }
                        }
                        // All collected documents are added in a single call to the chosen MList
                        // on the target transport, only after every removal is done.
                        MListAdd(mListId, droppedTransportId, naklsId.ToArray());
                    }
                }
                // Clears the target's drop highlight set during mapView_DragOver now that the drop
                // has landed on it.
                dropItem.IsIamDrop = false;
            }
            else
            {
                // The confirmation is only shown when something is allocated, because the ||
                // short-circuits. Its argument tells whether exactly one allocation exists.
                if (dragClient.TransportData.AllocatedCount == 0 || AskUnloadNakl(dragClient.TransportData.AllocatedCount == 1) != DialogResult.Yes)
                {
                    return;
                }
                using (new AppWaitCursor())
                {
                    // Same removal as the transport-change branch, but the documents are not added
                    // anywhere afterwards.
                    foreach (var transportId in dragClient.TransportData.GetTransportId())
                    {
                        Node node = GetTransportNodeById(transportId);
                        var mListIds = GetMListFromTransportNode(node);
                        foreach (var id in mListIds)
                        {
                            Node mlist = GetMlistNodeById(id);
                            var naklIds = GetNaklsFromMlistNode(mlist, dragClient);
                            if (naklIds.Length == GetNaklCount(mlist))
                            {
                                MListDelete(id);
                            }
                            else
                            {
                                foreach (var naklId in naklIds)
                                {
                                    MListFromDelete(id, transportId, naklId);
                                }
                            }
                        }
                    }
                }
            }

            UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);
            if (idMListForUpdate != -1)
            {
                // Reselects the MList that received the documents, so it is selected again after
                // the grids reload.
                SelectMListById(idMListForUpdate);
            }
        }

        #endregion

        #region Обработчики событий МапВью

        /// <summary>
        /// Only client and warehouse item payloads are accepted; for any other data the handler
        /// returns without setting Effect.
        /// </summary>
        private void mapView_DragOver(object sender, DragEventArgs e)
        {
            if (!e.Data.GetDataPresent(typeof(MapViewClientItem)) && !e.Data.GetDataPresent(typeof(MapViewWarehouseItem)))
            {
                return;
            }
            e.Effect = DragDropEffects.Move;

            // Both item kinds are handled through MapViewWorkItem from here on.
            MapViewWorkItem dragItem = e.Data.GetDataPresent(typeof(MapViewClientItem))
                                     ? (MapViewWorkItem)e.Data.GetData(typeof(MapViewClientItem))
                                     : (MapViewWorkItem)e.Data.GetData(typeof(MapViewWarehouseItem));

            // e.X and e.Y are screen coordinates. They are converted to the map view's client
            // coordinates for hit testing and for the later map conversion.
            Point point = mapView.PointToClient(new Point(e.X, e.Y));
            MapViewHitTest hitTest = mapView.HitTest(point);
            // At most one item is highlighted as the drop target, tracked in _lastDropClientItem.
            // Moving onto another item clears the previous flag. A new item without transports is
            // not highlighted, and the field then still refers to the previous item, whose flag is
            // already cleared.
            if (hitTest.HitType == MapViewHitTestType.Item && hitTest.Item != dragItem)
            {
                MapViewWorkItem dropClient = (MapViewWorkItem)hitTest.Item;
                if (_lastDropClientItem != dropClient && _lastDropClientItem != null)
                {
                    _lastDropClientItem.IsIamDrop = false;
                }
                if (dropClient.TransportData.TransportCount != 0)
                {
                    _lastDropClientItem = dropClient;
                    _lastDropClientItem.IsIamDrop = true;
                }
            }
            else if (_lastDropClientItem != null)
            {
                _lastDropClientItem.IsIamDrop = false;
            }

            // In either sequence mode, hovering over empty map asks that mode's sequence
            // operations to highlight the line under the pointer.
            if (_sequenceMode && hitTest.HitType != MapViewHitTestType.Item)
            {
                РазвозSequenceHighlightLineIfOver(dragItem, new Point(point.X, point.Y));
            }
            if (_scheduleSequenceMode && hitTest.HitType != MapViewHitTestType.Item)
            {
                ПосещенияSequenceHighlightLineIfOver(dragItem, new Point(point.X, point.Y));
            }
        }

        private void ПосещенияSequenceHighlightLineIfOver(MapViewWorkItem dragItem, Point point)
        {
            // Sequence lines are stored in map coordinates (drawing converts them with
            // MapToClient), so the client point is converted to map coordinates first.
            посещенияSequenceOperations.HighlighDragOverLine(dragItem, mapView.ClientToMap(point));
        }

        private void РазвозSequenceHighlightLineIfOver(MapViewWorkItem dragItem, Point point)
        {
            // Same conversion as the visits variant, for the delivery sequence.
            развозSequenceOperations.HighlighDragOverLine(dragItem, mapView.ClientToMap(point));
        }

        private void mapView_GiveFeedback(object sender, GiveFeedbackEventArgs e)
        {
            // Default cursors are kept unless the effect includes Move. mapView_DragOver sets Move
            // for every accepted payload, so the unload cursor shows over the whole map during
            // such drags.
            e.UseDefaultCursors = (e.Effect & DragDropEffects.Move) != DragDropEffects.Move;
            if (!e.UseDefaultCursors)
            {
                SetDragCursor(DragTypeEnum.ClientItemUnload);
            }
        }

        private void mapView_DragDropDetected(object sender, MapViewDragDropDetectedEventArgs e)
        {
            // DoDragDrop blocks until the drop or cancel completes. The flags set before it and
            // cleared after it therefore cover the whole drag, including any ReloadDragDrop run by
            // the drop. After the drag, the last highlighted target is cleared in case the drag
            // was cancelled or the drop returned early; the field itself is not reset.
            MapViewWorkItem dragItem = (MapViewWorkItem)e.Item;
            _dragging = true;
            dragItem.IsIamDrag = true;
            mapView.DoDragDrop(dragItem, DragDropEffects.Move);
            dragItem.IsIamDrag = false;
            if (_lastDropClientItem != null)
            {
                _lastDropClientItem.IsIamDrop = false;
            }
            _dragging = false;
        }

        private void mapView_AfterPaint(object sender, PaintEventArgs e)
        {
            // Later calls paint over earlier ones, so the sequence overlays lie above the
            // map-switch notice.
            DrawMapRects(e);
            DrawSwitchMap(e.Graphics);
            РазвозDrawSequenceMode(e);
            ПосещенияDrawSequenceMode(e);
        }

        private void РазвозDrawSequenceMode(PaintEventArgs e)
        {
            // Drawn only on the work tab while delivery sequence mode is on.
            if (dockingTab.SelectedTab != tabPageWork || !_sequenceMode)
            {
                return;
            }
            // A drawing failure is swallowed, so an exception does not leave the paint handler.
            // With a debugger attached, execution breaks here first.
            try
            {
                РазвозDrawWarehouses(e);
                РазвозDrawSequenceInfo(e);
            }
            catch (Exception)
            {
                if (Debugger.IsAttached)
                {
                    Debugger.Break();
                }
            }
        }

        private void ПосещенияDrawSequenceMode(PaintEventArgs e)
        {
            // Requires the agents tab, its schedule-of-visits sub-tab and schedule sequence mode
            // all at once.
            if (dockingTab.SelectedTab != tabPageAgentsOrders || dockingTabAgents.SelectedTab != tabPageAgentsScheduleOfVisits || !_scheduleSequenceMode)
            {
                return;
            }
            try
            {
                ПосещенияDrawSequenceInfo(e);
            }
            catch (Exception)
            {
                if (Debugger.IsAttached)
                {
                    Debugger.Break();
                }
            }
        }

        /// <summary>
        /// Lines are drawn before the numbered points, so the number labels sit on top of the
        /// lines. Selected lines use the selected pen.
        /// </summary>
        private void ПосещенияDrawSequenceInfo(PaintEventArgs e)
        {
            foreach (SequenceLine<ПосещениеSequenceData> line in посещенияSequenceOperations.Lines)
            {
                e.Graphics.DrawLine(line.Selected ? _clientsProperties.SelectedPen : _clientsProperties.ForePen, mapView.MapToClient(line.Start.Point), mapView.MapToClient(line.End.Point));
            }
            foreach (SequencePoint<ПосещениеSequenceData> point in посещенияSequenceOperations.Points)
            {
                Point drawLocalPoint = mapView.MapToClient(point.Point);
                // The label's top-left corner is the point shifted right and down by half the
                // point's size. Example: a point at (100,50) with size 16x16 gives (108,58).
                drawLocalPoint.Offset(point.Size.Width / 2, point.Size.Height / 2);
                SizeF stringSize = e.Graphics.MeasureString(point.Number.ToString(), _clientsProperties.Font);
                Rectangle rect = new Rectangle(drawLocalPoint, stringSize.ToSize());
                // The outline is the text size grown by 2 pixels on each side. It is then shrunk
                // by 1 pixel and filled, so the fill does not cover the outline. Example: text of
                // 14x13 at (108,58) gives an outline at (106,56) of 18x17 and a fill at (107,57)
                // of 16x15.
                rect.Inflate(0x02, 0x02);
                e.Graphics.DrawRectangle(_clientsProperties.ForePen, rect);
                rect.Inflate(-1, -1);
                e.Graphics.FillRectangle(_clientsProperties.BackgroundBrush, rect);
                e.Graphics.DrawString(point.Number.ToString(), _clientsProperties.Font, _clientsProperties.ForeBrush, drawLocalPoint);
            }
        }

        /// <summary>
        /// Draws the same lines and numbered labels as ПосещенияDrawSequenceInfo, but for the
        /// delivery sequence.
        /// </summary>
        private void РазвозDrawSequenceInfo(PaintEventArgs e)
        {
            foreach (SequenceLine<РазвозSequenceData> line in развозSequenceOperations.Lines)
            {
                e.Graphics.DrawLine(line.Selected ? _clientsProperties.SelectedPen : _clientsProperties.ForePen, mapView.MapToClient(line.Start.Point), mapView.MapToClient(line.End.Point));
            }
            foreach (SequencePoint<РазвозSequenceData> point in развозSequenceOperations.Points)
            {
                Point drawLocalPoint = mapView.MapToClient(point.Point);
                drawLocalPoint.Offset(point.Size.Width / 2, point.Size.Height / 2);
                SizeF stringSize = e.Graphics.MeasureString(point.Number.ToString(), _clientsProperties.Font);
                Rectangle rect = new Rectangle(drawLocalPoint, stringSize.ToSize());
                rect.Inflate(0x02, 0x02);
                e.Graphics.DrawRectangle(_clientsProperties.ForePen, rect);
                rect.Inflate(-1, -1);
                e.Graphics.FillRectangle(_clientsProperties.BackgroundBrush, rect);
                e.Graphics.DrawString(point.Number.ToString(), _clientsProperties.Font, _clientsProperties.ForeBrush, drawLocalPoint);
            }
        }

        private void РазвозDrawWarehouses(PaintEventArgs e)
        {
            // The image is chosen by the ARGB value of the main warehouse colour. It is drawn
            // shifted 16 pixels up and left of the warehouse point, WarehouseDelta pixels square.
            Point drawPoint = mapView.MapToClient(развозSequenceOperations.ТочкаГлавногоСклада);
            e.Graphics.DrawImage(_warehouseImages[MapMarketSettings.MainWarehouseColor.ToArgb()], drawPoint.X - 0x10, drawPoint.Y - 0x10, WarehouseDelta, WarehouseDelta);
        }

        /// <summary>
        /// The hover area uses the same 16-pixel offset and WarehouseDelta size as
        /// РазвозDrawWarehouses, so it matches the drawn image. sequenceMouseOverWarehouse makes
        /// the tooltip show once on entering and hide once on leaving, not on every mouse move.
        /// Outside sequence mode the flag is left as it is.
        /// </summary>
        private void ShowMainWarehouseInfo(MouseEventArgs e)
        {
            if (!_sequenceMode)
            {
                return;
            }
            Point drawPoint = mapView.MapToClient(развозSequenceOperations.ТочкаГлавногоСклада);
            drawPoint.Offset(-16, -16);
            Rectangle rect = new Rectangle(drawPoint, new Size(WarehouseDelta, WarehouseDelta));
            if (rect.Contains(e.Location))
            {
                if (!sequenceMouseOverWarehouse)
                {
                    sttMapItem.Show(string.Format("Склад источник, {0}", sequenceNameMainWareHouse), mapView, rect.CenterRectangle());
                    sequenceMouseOverWarehouse = true;
                }
            }
            else
            {
                if (sequenceMouseOverWarehouse)
                {
                    sttMapItem.Hide();
                }
                sequenceMouseOverWarehouse = false;
            }
        }

        private void DrawSwitchMap(Graphics g)
        {
            // Drawn only while _nowSwitchMap is set.
            if (!_nowSwitchMap)
            {
                return;
            }
            Size stringSize = g.MeasureString("Переключение карты...", Font).ToSize();
            // The box is the text size plus 15 pixels each way. It is centred in the map view's
            // client area, filled with the form's back colour and given a 3D border, and the text
            // is centred inside it.
            Rectangle rect = new Rectangle(Point.Empty, new Size(15 + stringSize.Width, 15 + stringSize.Height));
            Rectangle clientRect = mapView.ClientRectangle;
            rect = CenteredRectangle(clientRect, rect);
            using (var brush = new SolidBrush(BackColor))
            {
                g.FillRectangle(brush, rect);
            }
            ControlPaint.DrawBorder3D(g, rect);
            TextRenderer.DrawText(g, "Переключение карты...", Font, rect, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
        }

        private static Rectangle CenteredRectangle(Rectangle client, Rectangle box)
        {
            // Uses integer division. Example: a client area of (0,0,400,300) and a 100x40 box give
            // a top-left corner of (150,130).
            Point first = new Point(client.Left + client.Width / 2 - box.Width / 2, client.Top + client.Height / 2 - box.Height / 2);
            return new Rectangle(first, box.Size);
        }

        private void mapView_ZoomChanging(object sender, MapViewZoomChangingEventArgs e)
        {
            // Any zoom attempt hides the item tooltip, even when map switching is disabled.
            sttMapItem.Hide();
            if (_disableMapSwitch)
            {
                return;
            }
            // When switching is allowed, a true result from TrySwitchMap cancels this zoom change.
            e.Cancel = TrySwitchMap(e.ZoomType, e.OldValue, e.NewValue);
        }

        private void mapView_ZoomChanged(object sender, MapViewZoomChangedEventArgs e)
        {
        }

        #endregion

        #region Обработчики событий tabPage'ей

        private void dockingTab_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Only the tab's name is stored; the Settings object is not saved here.
            Settings.Default.LastTabPage = dockingTab.SelectedTab.Name;
        }

        private void dockingTabSettings_SelectedIndexChanged(object sender, EventArgs e)
        {
            // TabPageSettings_Enter reads this name back to restore the sub-page.
            Settings.Default.LastSubTabPage = dockingTabSettings.SelectedTab.Name;
        }

        private void dockingTabAgents_SelectedIndexChanged(object sender, EventArgs e)
        {
            // tabPageAgentsOrders_Enter reads this name back to restore the agents sub-page.
            Settings.Default.LastSubTabAgentsPage = dockingTabAgents.SelectedTab.Name;
        }

        #region tabPageGpsObserve

        private void tabPageGpsObserve_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // BeginUpdate and EndUpdate batch all of the map changes below into one refresh. All
            // client items are hidden, leaving what _gpsSourceTable shows.
            mapView.BeginUpdate();
            InitializeMapViewClientItems();
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.Cursor = Cursors.Default;
            mapView.ShowItems = true;
            mapView.ShowTrack = true;
            SetMapViewClientsProps(delegate(MapViewClientItem client)
                                     {
                                         client.Visible = false;
                                     });
            if (_tabPageObserveFirstOpen)
            {
                // Start and end are both today, so the first view covers one day.
                DateTime today = DateTime.Now.Date;
                rangeDatesGpsSources.StartDate = today;
                rangeDatesGpsSources.EndDate = today;
                cbxObserveType.SelectedIndex = Settings.Default.ObserveType;
                cbxGpsDataSource.SelectedIndex = Settings.Default.GpsDataSource;
                // The combo indexes are cast straight to enums, so the order of the combo items
                // must match the enum values.
                _gpsSourceTable = new GpsSourceTable(MarketDB, mapView, _agentTable, _transportTable, (GpsSourceDataType)cbxObserveType.SelectedIndex,
                    (GpsSourceFillType)cbxGpsDataSource.SelectedIndex, rangeDatesGpsSources.StartDate, rangeDatesGpsSources.EndDate, _clientIdToClientItem);
                SetupGridGpsDataSource();
                _tabPageObserveFirstOpen = false;
            }
            else
            {
                // The sources read again take the partners' items loaded again (their route-sheet
                // clients).
                if (_tabPageObserveItemsReloaded)
                    _gpsSourceTable.Refresh();
                // Brings back the visibility the GPS sources had before the tab was left.
                _gpsSourceTable.RestoreVisibility();
            }
            // Cleared on both branches; on first open the table was just built, so any pending
            // reload is already covered.
            _tabPageObserveItemsReloaded = false;
            mapView.EndUpdate();
        }

        private void tabPageGpsObserve_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // The route sheets' vehicle colours are this tab's (RestoreVisibility adds them
            // again); left on the clients, they would show in the work tab's pies.
            SetMapViewClientsProps(delegate(MapViewClientItem client)
                                     {
                                         client.TransportData.ResetData();
                                     });
            mapView.ClearFilter();
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
        }

        #endregion

        #region tabPageClients

        private void TabPageClients_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // grdClients_SelChange is called directly so the map reflects the grid's current
            // selection as soon as the tab opens.
            InitializeMapViewClientItems();
            mapView.ShowItems = true;
            mapView.ShowTrack = false;
            mapView.SetFilter(0);
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = false;
            mapView.CanDragItem = false;
            mapView.Cursor = _crossCursor;
            SetMapViewClientsProps(true, MapViewClientItemDrawMode.CrossAndText, ChangeItemsPropsFlags.All);
            EnableDisableGlobal();
            SetGrdClientFilters();
            grdClients_SelChange(grdClients, new EventArgs());
            UpdateTabClientVisibility();
        }

        private void TabPageClients_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Makes every client item visible again and empties the text filter, so the filter
            // does not carry over to other tabs.
            SetMapViewClientsProps(delegate(MapViewClientItem client)
                                     {
                                         client.Visible = true;
                                     });
            txtClientsFilter.Text = string.Empty;
            mapView.ClearFilter();
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
        }

        #endregion

        #region tabPageWarehouse

        private void TabPageWarehouse_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // grdWarehouses_SelChange is called directly so the map matches the grid's current
            // selection on entry.
            InitializeMapViewWarehouseItems();
            mapView.SetFilter(3);
            mapView.ShowItems = true;
            mapView.ShowTrack = false;
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = false;
            mapView.CanDragItem = false;
            mapView.Cursor = _crossCursor;
            SetMapViewWarehousesProps(true, MapViewClientItemDrawMode.CrossAndText, ChangeItemsPropsFlags.All);
            EnableDisableGlobal();
            grdWarehouses_SelChange(grdWarehouses, new EventArgs());
            UpdateTabWarehouseVisibility();
        }

        private void TabPageWarehouse_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            mapView.ClearFilter();
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
        }

        #endregion

        #region tabPageWork

        private void TabPageWork_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // Selection and dragging are enabled here; the drag handlers and ReloadDragDrop depend
            // on this. The filter is cleared first, then client and warehouse items are added to
            // it.
            mapView.BeginUpdate();
            InitializeMapViewWarehouseItems();
            mapView.ShowItems = true;
            mapView.ShowTrack = false;
            mapView.ClearFilter();
            mapView.AddFilter(MapViewItemFilter.ClientItem);
            mapView.AddFilter(MapViewItemFilter.WarehouseItem);
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = true;
            mapView.CanDragItem = true;
            mapView.Cursor = Cursors.Default;
            mapView.ClearSelection();
            InitializeWorkTabPage();
            SetWorkMapViewClientsVisibility();
            SetWorkMapViewWarehouseVisibility();
            EnableDisableGlobal();
            UpdateTransportInfoForm(MapMarketSettings.ShowTransportInfo);
            mapView.EndUpdate();
        }

        private void TabPageWork_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Sequence mode is stopped so its overlay and state do not carry over into other tabs.
            StopSequenceMode();
            TransportInfo = null;
            mapView.ClearFilter();
            mapView.ShowItems = false;
            mapView.ShowTrack = false;

        }

        #endregion

        #region tabPageAgentsOrders

        private void tabPageAgentsOrders_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // Restores the last agents sub-page by name, falling back to the clients-base page
            // when the name matches no page.
            var dockingTabPage = _dockingSubTabAgentsSwitcher.GetDockingTabPageByName(Settings.Default.LastSubTabAgentsPage);
            _dockingSubTabAgentsSwitcher.SetSelectedTabPage(dockingTabPage ?? tabPageAgentsClientsBase);
        }

        private void tabPageAgentsOrders_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Passes the leave on to whichever agents sub-page is current.
            _dockingSubTabAgentsSwitcher.DoLeaveOnCurrent();
        }

        #endregion

        #region tabPageAgentsClientsBase

        private void TabPageAgentsClientsBase_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // Filters are added, not set, so the result depends on the filter already in place;
            // the Leave handlers shown here clear it.
            mapView.BeginUpdate();
            InitializeMapViewClientItems();
            mapView.ShowItems = true;
            mapView.ShowTrack = true;
            mapView.AddFilter(MapViewItemFilter.ClientItem);
            mapView.AddFilter(MapViewItemFilter.CommitedItem);
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = false;
            mapView.CanDragItem = false;
            mapView.Cursor = Cursors.Default;
            mapView.ClearSelection();
            InitializeAgentsOrdersTabPage();
            mapView.EndUpdate();
        }

        private void TabPageAgentsClientsBase_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Hides both the order tracks and the committed-order tracks, then collapses the track
            // bar panel that belongs to this sub-page.
            ForTrack(_agentsOrderTrackVisibility, delegate(MapViewTrack track) { track.Visible = false; });
            ForTrack(_agentsCommitedOrderTrackVisibility, delegate(MapViewTrack track) { track.Visible = false; });
            mapView.ClearFilter();
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
            splitMapViewAndAgentTrackBar.Panel2Collapsed = true;
        }

        #endregion

        #region tabPageAgentsScheduleOfVisits

        private void TabPageAgentsScheduleOfVisits_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // Dragging and selection are enabled for the schedule sequence drags. Client
            // visibility is set before the weekdays tree and clients are filled.
            mapView.BeginUpdate();
            InitializeMapViewClientItems();
            mapView.ShowItems = true;
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = true;
            mapView.CanDragItem = true;
            mapView.Cursor = Cursors.Default;
            mapView.AddFilter(MapViewItemFilter.ClientItem);
            SetScheduleAgentsMapViewClientVisibility(false);
            InitializeAgentsScheduleOfVisits();
            FillWeekdaysTree();
            FillScheduleAgentsClients();
            EnableDisableGlobal();
            mapView.EndUpdate();
        }

        private void TabPageAgentsScheduleOfVisits_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Schedule sequence mode is stopped, and the current map view settings are kept in
            // _mapViewSettinfsInfoScheduleAgents before the filter is cleared.
            StopScheduleSequenceMode();
            _mapViewSettinfsInfoScheduleAgents = SaveCurrentMapViewSettingsInfo();
            sttMapItem.Hide();
            mapView.ClearFilter();
            mapView.ShowItems = false;
        }

        #endregion

        #region tabPageSettings

        private void TabPageSettings_Enter(object sender, DockingTabEnterEventArgs e)
        {
            InitializeMapViewClientItems();
            mapView.ShowItems = true;
            mapView.ShowTrack = false;
            mapView.SetFilter(0);
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.CanSelectItem = false;
            mapView.CanDragItem = false;
            mapView.Cursor = Cursors.Default;
            // Only with a binding are client items drawn as crosses with text, and the view
            // centred on the first client item that has coordinates.
            if (HaveBinding)
            {
                mapView.BeginUpdate();
                SetMapViewClientsProps(true, MapViewClientItemDrawMode.CrossAndText, ChangeItemsPropsFlags.All);
                mapView.ClearSelection();
                foreach (MapViewItem item in mapView.Items)
                {
                    if (item.Filter == MapViewItemFilter.ClientItem  &&  item.LongLat != GeoPoint.Empty)
                    {
                        mapView.SetCenterMap(item);
                        break;
                    }
                }
                mapView.EndUpdate();
            }
            EnableDisableGlobal();
            var dockingTabPage = _dockingSubTabSettingsSwitcher.GetDockingTabPageByName(Settings.Default.LastSubTabPage);
            // Falls back to the application page when a binding exists and to the map page when
            // none does.
            _dockingSubTabSettingsSwitcher.SetSelectedTabPage(dockingTabPage ?? (HaveBinding ? tabPageSettingsApplication : tabPageSettingsMap));

        }

        private void TabPageSettings_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Changed binding points are asked about first, as when leaving the map sub-page.
            if (IsControlPointChanged && _dockingSubTabSettingsSwitcher.DoLeaveOnCurrent())
            {
                e.CanLeave = false;
                return;
            }
            if (mapView.Map != null && _mapInfo != null)
            {
                // Looks up the current map among the listed maps by comparing map references.
                MapInfo mi = Array.Find(_mapInfo, m => m.Map == _currentMap);
                if (mi == null || !mi.Active)
                {
                    // A map not in the list is disposed as CloseMap does, so its file can be opened again.
                    MapFile unlisted = mi == null ? _currentMap : null;
                    mi = Array.Find(_mapInfo, m => m.Active);
                    if (mi == null)
                    {
                        ErrorBox.Show("Нет ни одной активной карты!");
                        e.CanLeave = false;
                        return;
                    }
                    // The first active map is loaded in place of an unlisted or inactive one
                    // before the tab can be left.
                    LoadMapFromMapFile(mi.Map, false);
                    if (unlisted != null)
                        unlisted.Dispose();
                }
            }
            // The tab can only be left when a binding exists; otherwise the map view is left
            // unchanged.
            e.CanLeave = HaveBinding;
            if (!e.CanLeave)
            {
                return;
            }
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
        }

        #endregion

        #region Обработчики подсекций Settings

        private static void TabPageSettingsApplication_Enter(object sender, DockingTabEnterEventArgs e)
        {
        }

        private static void TabPageSettingsApplication_Leave(object sender, DockingTabLeaveEventArgs e)
        {
        }

        private static void TabPageSettingsTransport_Enter(object sender, DockingTabEnterEventArgs e)
        {
        }

        private static void TabPageSettingsTransport_Leave(object sender, DockingTabLeaveEventArgs e)
        {
        }

        private static void TabPageSettingsAgents_Enter(object sender, DockingTabEnterEventArgs e)
        {
        }

        private static void TabPageSettingsAgents_Leave(object sender, DockingTabLeaveEventArgs e)
        {
        }

        #endregion

        #region tabPageSettingsMap

        private void TabPageSettingsMap_Enter(object sender, DockingTabEnterEventArgs e)
        {
            // The binding work mode set here is switched back to Normal by
            // EnableDisableBindingControls when the map is already bound.
            mapView.BeginUpdate();
            // MapView переводим в режим привязки, отрисовываем контрольные точки
            mapView.WorkMode = MapViewWorkMode.Binding;
            mapView.ShowItems = false;
            mapView.ShowTrack = false;
            mapView.CanSelectItem = false;
            mapView.CanDragItem = false;
            FillControlPointGrid();
            FillMapGrid();
            EnableDisableTabPageMapControls();
            EnableDisableBindingControls(!HaveBinding);
            mapView.EndUpdate();
        }

        private void EnableDisableBindingControls(bool enable)
        {
            // True enters binding mode and shows every control in the binding group, hiding
            // allowBindingButton. False does the opposite and resets the cursor.
            mapView.WorkMode = enable
                                ? MapViewWorkMode.Binding
                                : MapViewWorkMode.Normal;
            if (!enable)
            {
                mapView.Cursor = Cursors.Default;
            }
            foreach (Control c in bindingGroupBox.Controls)
            {
                c.Visible = enable;
            }
            allowBindingButton.Visible = !enable;
        }

        private void TabPageSettingsMap_Leave(object sender, DockingTabLeaveEventArgs e)
        {
            // Если что-то поменял, выбираем привязать его или игнорировать
            if (IsControlPointChanged)
            {
                // If the points were changed, any answer other than No binds them, and the tab is
                // left only if binding succeeds. Answering No ignores the changes and leaves.
                e.CanLeave = AskBox.ShowYesNo("Точки привязки изменены. Привязать изображение?") == DialogResult.No || BindControlPointsFromGrid();
            }
            // When leaving is refused, the map view stays in binding mode for the user to
            // continue.
            if (!e.CanLeave)
            {
                return;
            }
            mapView.WorkMode = MapViewWorkMode.Normal;
            mapView.Cursor = Cursors.Default;
        }

        private void btnLoadImage_Click(object sender, EventArgs e)
        {
            OpenFileDialog ofd = new OpenFileDialog
            {
                CheckFileExists = true,
                Title = "Выберете файл с изображением карты",
                Filter = "(*.bmp, *.gif, *.tiff, *.jpg, *.jpeg)|*.bmp;*.gif;*.tiff;*.jpg;*.jpeg"
            };
            if (ofd.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            string imgName = ofd.FileName;
            // The suggested map file keeps the image's folder and base name with a .map extension;
            // for example, maps\city.jpg becomes maps\city.map. Cancelling either dialog creates
            // nothing.
            string mapName = Path.GetDirectoryName(ofd.FileName) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(ofd.FileName) + ".map";
            SaveFileDialog sfd = new SaveFileDialog
            {
                CheckPathExists = true,
                Title = "Введите имя файла карты для сохранения",
                FileName = mapName,
                Filter = "Файлы " + ProductName + " (*.map)|*.map",
                AddExtension = true
            };
            if (sfd.ShowDialog(this) != DialogResult.OK)
            {
                return;
            }
            CreateMapFileFromImage(imgName, sfd.FileName);
        }

        private void btnCloseMap_Click(object sender, EventArgs e)
        {
            // After the map is closed, the binding controls are shown again so a new map can be
            // bound.
            CloseMap();
            EnableDisableBindingControls(true);
        }

        private void btnBind_Click(object sender, EventArgs e)
        {
            // The result is ignored here. In TabPageSettingsMap_Leave the same call decides
            // whether the tab may be left.
            BindControlPointsFromGrid();
        }

        #endregion

        #endregion

    }
}
