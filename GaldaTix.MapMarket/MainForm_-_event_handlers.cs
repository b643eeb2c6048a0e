/*
 * Turns drag-and-drop, clicks and hover on the map and on the work-tab transport tree into changes
 * to routing sheets, documents and stored coordinates, and handles settings changes and the form's
 * lifecycle. Drops inside the transport tree go to one of three Drag* handlers, chosen by the
 * level of the dragged node: transport, routing sheet or document. Each handler picks a target
 * from the drop node, calls the MList* helpers, refreshes the work grids with UpdateWorkTabGrids
 * and then selects the affected row. AskWhichMList and AskWhichTransport show a context menu and
 * keep pumping messages until it closes, so they return the user's choice as a plain value. Map
 * events are routed by the selected docking tab and by the _sequenceMode and _scheduleSequenceMode
 * flags.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using System.Windows.Forms;

using C1.Win.C1FlexGrid;
using C1.Win.C1Command;
using C1.Win.C1SuperTooltip;

using GaldaTix.Controls.MapView;
using GaldaTix.MapMarket.Market;
using GaldaTix.Win32;

using System.Data.SqlClient;
using GaldaTix;

namespace GaldaTix.MapMarket
{
    public partial class MainForm : Form
    {
        #region DragDropMapViewHelpers - Список, Перемещение внутри Перегрузка

        /// <summary>
        /// Moves every routing sheet of the dragged transport, and the documents in them, to the
        /// transport the drop lands on. A drop on a document climbs two levels and a drop on a
        /// sheet climbs one, so dstNode is always a transport by the time its id is read.
        /// </summary>
        private void DragInternalTransportSrcAuto(Point dropPoint, Node transportNode, Node dstNode)
        {
            // Источник только транспорт

            // Все Id маршрутных листов в транспорте
            int[] listMlist = GetMListFromTransportNode(transportNode);
            // A transport with no sheets has nothing to move, so the grid is left untouched.
            if (listMlist.Length == 0) return;

            // Если дропают на накладную, то заменяем на транспорт, где она (потом на маршрутный садим)
            if (dstNode.Level == WTLevel.Nakl) dstNode = dstNode.GetNode(NodeTypeEnum.Parent);

            // Если дропают на маршрутный лист, то заменяем на транспорт, где он 
            if (dstNode.Level == WTLevel.MList) dstNode = dstNode.GetNode(NodeTypeEnum.Parent);

            int codTransport = (int)dstNode.Row[WTCol.Id];

            // The sheet ids are passed to MListSetTransport first, then each document id found
            // under the source's MList rows is passed to the same call with the same destination
            // transport id.
            for (int i = 0; i < listMlist.Length; i++)
                MListSetTransport(listMlist[i], codTransport);
            foreach (Row row in WTEnumRowInNode(transportNode, WTLevel.MList))
                foreach (int codNakl in GetNaklsFromMlistNode(row.Node))
                    MListSetTransport(codNakl, codTransport);

            // The grid is rebuilt before the destination is selected and expanded, so the user
            // sees the moved sheets under their new transport.
            UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);

            grdWorkTransport.Select(dstNode.Row.Index, 1, true);
            dstNode.Expanded = true;
        }

        /// <summary>
        /// Returns -1 when the user cancels or closes the menu, -2 when "Новый" is picked (offered
        /// only if allowNew), or otherwise the WTCol.Id of the chosen routing sheet under the
        /// transport.
        /// </summary>
        private int AskWhichMList(Control owner, Point dropPoint, Node transport, bool allowNew)
        {
            // The Children count only sets the starting capacity; the list holds the grid row
            // index of each MList row found under the transport.
            List<int> childRowIndex = new List<int>(transport.Children);
            foreach (Row row in WTEnumRowInNode(transport, WTLevel.MList))
                childRowIndex.Add(row.Index);

            // With a single sheet and no "new" option there is nothing to choose, so the value in
            // column 10 of that row is returned without showing a menu.
            if (childRowIndex.Count == 1 && !allowNew)
                return (int)grdWorkTransport[childRowIndex[0], 10];

            // -1 stays in place if the menu closes without a click, which callers treat the same
            // as cancel.
            int codMList = -1;

            // Every selectable item shares this handler and stores its Tag, so the value left here
            // after the menu closes is the last item clicked.
            EventHandler singleClick = new EventHandler(delegate(object sender, EventArgs e)
            {
                codMList = (int)((ToolStripMenuItem)sender).Tag;
            });

            ContextMenuStrip cms = new ContextMenuStrip()
            {
                ShowCheckMargin = false,
                ShowImageMargin = false,
                ShowItemToolTips = false,
            };

            // The bold title is a passive item with no click handler; its Tag of -1 matches
            // cancel.
            ToolStripMenuItemPassive title = new ToolStripMenuItemPassive("В какой маршрутный лист?");
            title.Font = new Font(title.Font, FontStyle.Bold);
            title.Tag = -1;
            cms.Items.Add(title);
            cms.Items.Add(new ToolStripSeparator());

            if (allowNew)
            {
                ToolStripMenuItem tsmi = new ToolStripMenuItem("Новый") { Tag = -2 };
                tsmi.Click += singleClick;
                cms.Items.Add(tsmi);
                cms.Items.Add(new ToolStripSeparator());
            }


            // Menu items carry grid row indexes, not sheet ids; these are turned into ids only
            // after the menu closes.
            for (int i = 0; i < childRowIndex.Count; i++)
            {
                ToolStripMenuItem tsmi = new ToolStripMenuItem(grdWorkTransport[childRowIndex[i], 1].ToString()) { Tag = childRowIndex[i] };
                tsmi.Click += singleClick;
                cms.Items.Add(tsmi);
            }

            cms.Items.Add(new ToolStripSeparator());

            ToolStripMenuItem tsmi2 = new ToolStripMenuItem("Отмена") { Tag = -1 };
            tsmi2.Click += singleClick;
            cms.Items.Add(tsmi2);


            // Show returns at once, so the loop below pumps messages until the menu hides, which
            // makes this method behave like a modal prompt.
            cms.Capture = true;
            cms.Show(owner, dropPoint);

            while (cms.Visible) Application.DoEvents();

            cms.Dispose();

            // Only a real row index is turned into a sheet id; -1 and -2 pass through unchanged.
            // For example, picking the item tagged 7 returns the Id column of grid row 7.
            if (codMList != -1 && codMList != -2)
                codMList = (int)grdWorkTransport[codMList, WTCol.Id];

            return codMList;
        }

        /// <summary>
        /// Returns -1 when the item has no transport or the user cancels, the only id when there is
        /// exactly one, and otherwise the id picked from the menu.
        /// </summary>
        private int AskWhichTransport(MapViewWorkItem dropClient, Point dropPoint)
        {
            int[] idTransports = dropClient.TransportData.GetTransportId();

            int idTransport = -1;

            if (idTransports.Length == 0) return -1;
            if (idTransports.Length == 1) return idTransports[0];

            ContextMenuStrip cms = new ContextMenuStrip()
            {
                ShowCheckMargin      = false,
                ShowImageMargin      = true,
                ShowItemToolTips     = false,
            };

            EventHandler singleClick = new EventHandler(delegate(object sender, EventArgs e)
            {
                idTransport = (int)((ToolStripMenuItem)sender).Tag;
            });


            // Unlike the title in AskWhichMList, this title has the click handler attached, but
            // its Tag of -1 also means cancel.
            ToolStripMenuItemPassive tsmip = new ToolStripMenuItemPassive("В какую машину перегрузить?");
            tsmip.Font = new Font(tsmip.Font, FontStyle.Bold);
            tsmip.Tag = -1;
            tsmip.Click += singleClick;
            cms.Items.Add(tsmip);

            cms.Items.Add(new ToolStripSeparator());

            // Each item's Tag is its position in idTransports, not the transport id itself; the id
            // is looked up after the menu closes.
            for (int i = 0; i < idTransports.Length; i++)
            {
                Transport t = _transportTable.GetById(idTransports[i]);

                // The icon comes from _autoImages, keyed by the ARGB value of the transport's
                // colour code.
                ToolStripMenuItem tsmi = new ToolStripMenuItem(t.Номер_транспорта, (Image)_autoImages[t.Цветовой_код.ToArgb()]);
                tsmi.Click += singleClick;
                tsmi.Tag = i;
                cms.Items.Add(tsmi);
            }

            cms.Items.Add(new ToolStripSeparator());

            ToolStripMenuItem tsmi2 = new ToolStripMenuItem("Отмена") { Tag = -1 };
            tsmi2.Click += singleClick;
            cms.Items.Add(tsmi2);


            cms.Capture = true;
            cms.Show(mapView, dropPoint);

            while (cms.Visible) Application.DoEvents();

            cms.Dispose();

            // Maps the chosen position back to an id. For example, Tag 1 with idTransports {12,
            // 40} returns 40.
            if (idTransport != -1) idTransport = idTransports[idTransport];

            return idTransport;
        }

        /// <summary>
        /// Fills the placeholder with the singular or plural noun phrase and returns the user's Yes
        /// or No.
        /// </summary>
        private DialogResult AskDeleteMlist(bool oneMlist)
        {
            return AskBox.ShowYesNo("Расформировать {0}?", oneMlist ? "маршрутный лист" : "маршрутные листы");
        }

        private DialogResult AskUnloadNakl(bool oneNakl)
        {
            // Only the word ending is chosen here: "ую" for one document, "ые" for several.
            return AskBox.ShowYesNo("Исключить накладн{0} из маршрутного листа", oneNakl ? "ую" : "ые");
        }


        #endregion


        #region DragDropMapViewHandler - DragDrop, источник таблица Транспорт

        /// <summary>
        /// Handles a routing sheet dragged inside the transport tree. Dropped on a transport, the
        /// sheet moves there whole. Dropped on another sheet or on a document in it, its documents
        /// are merged into that sheet and the source sheet is deleted.
        /// </summary>
        private void DragInternalTransportSrcMList(Point dropPoint, Node mlistNode, Node dstNode)
        {
            int[] listNakl = GetNaklsFromMlistNode(mlistNode);
            if (listNakl.Length == 0) return;

            Node node = null;

            if (dstNode.Level == WTLevel.Auto)
            {
                //Транспорт на МЛ
                if (dstNode.Row.Equals(mlistNode.GetNode(NodeTypeEnum.Parent).Row)) return;
                // A different transport: the sheet keeps its identity and only its transport
                // changes, along with each of its document ids.
                node = dstNode;
                MListSetTransport((int)mlistNode.Row[WTCol.Id], (int)dstNode.Row[WTCol.Id]);
                for (int i = 0; i < listNakl.Length; i++)
                    MListSetTransport(listNakl[i], (int)dstNode.Row[WTCol.Id]);
            }
            else if (dstNode.Level == WTLevel.MList || dstNode.Level == WTLevel.Nakl)
            {
                // Если на накладную, то находим маршрутный лист
                if (dstNode.Level == WTLevel.Nakl) dstNode = dstNode.GetNode(NodeTypeEnum.Parent);

                // Dropping a sheet onto itself or onto one of its own documents is ignored.
                if (dstNode.Row.Equals(mlistNode.Row)) return;


                // The target's transport row is remembered so it can be selected after the
                // refresh.
                node = dstNode.GetNode(NodeTypeEnum.Parent);

                // The parent transport id is passed as the second argument of MListAdd, as in the
                // other drop handlers.
                int dstSheet = (int)dstNode.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id];

                // Documents are added one call at a time, each wrapped in a one-element array, in
                // their order under the source sheet.
                for (int i = 0; i < listNakl.Length; i++)
                    MListAdd((int)dstNode.Row[WTCol.Id], dstSheet, new int[] { listNakl[i] });

                // The source sheet is deleted only after all its documents have been added to the
                // target.
                MListDelete((int)mlistNode.Row[WTCol.Id]);
            }

            UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);

            // node stays null when the drop level is neither transport nor sheet nor document, so
            // nothing is selected then.
            if (node != null) grdWorkTransport.Select(node.Row.Index, 1, true);
        }

        #endregion

        #region DragDropMapViewHandler - DragDrop, источник накладн - перегрузки

        /// <summary>
        /// Handles one document dragged inside the transport tree: into a new or existing sheet of
        /// a transport, into another sheet, or to a new position in its own sheet. After a move
        /// that completes, the source sheet is deleted if the document was its only child and the
        /// drop went elsewhere; otherwise MListSumm is called for it with its transport id.
        /// srcMlist.Children is read before the grid refresh, so a value of 1 means the moved
        /// document was the last one. For example, a sheet with 3 documents goes to MListSumm,
        /// while a sheet with 1 is deleted.
        /// </summary>
        private void DragInternalTransportSrcNakl(Point dropPoint, Node naklNode, Node dstNode)
        {
            int codNakl = (int)naklNode.Row[WTCol.Id];

            Node srcMlist = naklNode.GetNode(NodeTypeEnum.Parent);
            int srcCodMlist = (int)srcMlist.Row[WTCol.Id];

            Node node = null;
            int newMlist = -1;



            // Drop 1
            switch (dstNode.Level)
            {
                case WTLevel.Auto:
                    // A transport with no sheets gets a new sheet holding just this document;
                    // newMlist stays -1 here, so no row is selected afterwards.
                    if (dstNode.Children == 0)
                    {
                        // Создать новый МЛ в этом транспорте
                        MListCreate((int)dstNode.Row[WTCol.Id], new int[] { codNakl });
                    }
                    else
                    {
                        // -1 means cancel and ends the drop before any change or source cleanup.
                        newMlist = AskWhichMList(grdWorkTransport, dropPoint, dstNode, true);
                        if (newMlist == -1) return;

                        if (newMlist == -2) // Новый -> MListCreate
                            newMlist = MListCreate((int)dstNode.Row[WTCol.Id], new int[] { codNakl });


                        else
                        {
                            // Добавить к существующему МЛ
                            int[] listMList = GetMListFromTransportNode(dstNode);
                            // Adding into an existing sheet of the transport that already holds
                            // the source sheet is ignored, which also skips the cleanup below.
                            if (Array.Exists(listMList, item => item == srcCodMlist)) return;

                            MListAdd(newMlist, (int)dstNode.Row[WTCol.Id], new int[] { codNakl });
                        }

                    }
                    break;

                case WTLevel.MList:
                case WTLevel.Nakl:
                    // Если на накладную, то Накладное - замещаем ее
                    Node dstTmp = null;
                    if (dstNode.Level == WTLevel.Nakl)
                    {
                        dstTmp = dstNode;
                        dstNode = dstNode.GetNode(NodeTypeEnum.Parent);
                    }

                    // Within the same sheet, only a drop onto a document reorders. A drop onto the
                    // sheet row itself changes nothing, and the document stays in its sheet.
                    if (dstNode.Row.Equals(srcMlist.Row))
                    {
                        // внутри одного МЛ
                        if (dstTmp != null) // Если на накладную, то изменить очерденость
                            ChangeSequence(dstNode, naklNode, dstTmp);
                    }
                    else
                    {
                        // node is set only when the document moves to a different sheet; that
                        // sheet's row is selected after the refresh.
                        node = dstNode; // Только иначе будем делать выборку в таблице

                        int dstSheet = (int)dstNode.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id];

                        // newMlist records the target sheet, but with node set the selection uses
                        // node instead.
                        newMlist = (int)dstNode.Row[WTCol.Id];
                        MListAdd(newMlist, dstSheet, new int[] { codNakl });
                    }
                    break;
            };

            // Учитывая все выше сказанное и отработанное, если в srcMList осталась одна, но в таблице нужно подменить MListDelete/MListSumm
            if (srcMlist.Children == 1 && !dstNode.Row.Equals(srcMlist.Row))
                MListDelete(srcCodMlist);
            else
                MListSumm(srcCodMlist, (int)srcMlist.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id]);

            // After the refresh, node is used when it was set; otherwise the MList rows are
            // scanned for newMlist, and nothing is selected while it is -1.
            UpdateWorkTabGrids(UpdateWorkTabGridsFlags.Transport, true);

            if (node != null)
                grdWorkTransport.Select(node.Row.Index, 1, true);
            else
            {
                if (newMlist != -1)
                    for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
                        if (grdWorkTransport.Rows[i].Node.Level == WTLevel.MList && (int)grdWorkTransport[i, WTCol.Id] == newMlist)
                        {
                            grdWorkTransport.Select(i, 1, true);
                            break;
                        }
            }
        }

        #endregion

        #region DragDropMapViewHandler - DragDrop, источник документы таблица

        /// <summary>
        /// Adds documents dragged from the documents grid to the transport tree, either as a new
        /// sheet on a transport or into an existing sheet. A drop on a document inserts them before
        /// it, and the map is repainted so it matches.
        /// </summary>
        private void DragFromDocumentsToTransport(Point dropPoint, int dstRow, DragDropInfo dragInfo)
        {
            Node dstNode = grdWorkTransport.Rows[dstRow].Node;
            DragDropRows dataDragDrop = (DragDropRows)dragInfo.Data;

            // Собираем id который хотим добавить
            int[] listNaklId = new int[dataDragDrop.Count];
            // The dragged rows are consecutive, starting at FirstRow, so document ids are read
            // from "Код документа" in that order. For example, FirstRow 5 and Count 3 read rows 5,
            // 6 and 7.
            for (int i = 0; i < dataDragDrop.Count; i++)
                listNaklId[i] = (int)grdWorkDocuments[dataDragDrop.FirstRow + i, "Код документа"];


            // Remains -1 only if no sheet was created or picked; it is used to find the row to
            // select after the refresh.
            int newMlistId = -1;

            Node node             = null;    //Вернем работаем с гридом
            switch (dstNode.Level)
            {
                case WTLevel.Auto:
                    // Транспорт
                    int codTransport = (int)dstNode.Row[WTCol.Id];

                    // 1) Расположить да или нет

                    if (GetMListCount(dstNode) == 0)
                    {
                        // 2.1) Нет, создаем новый
                        newMlistId = MListCreate(codTransport, listNaklId);
                        // -1 from MListCreate means no sheet was made, so nothing is refreshed.
                        if (newMlistId == -1) return;
                    }
                    else
                    {
                        // 2.2) Да, то спрашиваем куда
                        newMlistId = AskWhichMList(grdWorkTransport, dropPoint, dstNode, true);
                        // With existing sheets the user chooses; cancelling or closing the menu
                        // leaves everything unchanged.
                        if (newMlistId == -1) return;

                        if (newMlistId == -2)   // Если -2, то создаем новый
                            newMlistId = MListCreate(codTransport, listNaklId);
                        else
                            MListAdd(newMlistId, codTransport, listNaklId); // Добавляем в выбр.
                    }
                    break;

                case WTLevel.MList:
                case WTLevel.Nakl:
                    // Маршрутный лист или накладная
                    Node dstNodeTmp = null;

                    // Если на накладную, то Маршрутный, нужны будут позже обе
                    if (dstNode.Level == WTLevel.Nakl)
                    {
                        dstNodeTmp = dstNode;
                        dstNode = dstNode.GetNode(NodeTypeEnum.Parent);
                    }

                    // Dropping on a sheet or document selects that sheet afterwards, so the row
                    // search below is not needed.
                    node = dstNode; // Только иначе будем делать выборку в таблице


                    // Despite its name, lastSequence holds the id of the parent transport row, the
                    // same value the other handlers pass as MListAdd's second argument.
                    int lastSequence = (int)dstNode.GetNode(NodeTypeEnum.Parent).Row[WTCol.Id];
                    newMlistId = (int)dstNode.Row[WTCol.Id];

                    // A failed add stops the drop before reordering or refreshing.
                    if (!MListAdd(newMlistId, lastSequence, listNaklId))
                        return;

                    // Only a drop on a document reorders: the new documents are placed before the
                    // document that was dropped on.
                    if (dstNodeTmp != null)
                        InsertNaklsBefore(dstNode, dstNodeTmp, listNaklId);

                    break;
            }

            // All work grids are refreshed here, not just the transport grid, because the
            // documents grid is also a source.
            UpdateWorkTabGrids(UpdateWorkTabGridsFlags.All, true);


            // Применяем режим показывания
            if (node != null) 
                grdWorkTransport.Select(node.Row.Index, 1, true);
            else
            {
                //Теоретически должны - т.е. в транспорт относим точно
                for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
                    if (grdWorkTransport.Rows[i].Node.Level == WTLevel.MList && (int)grdWorkTransport[i, WTCol.Id] == newMlistId)
                    {
                        grdWorkTransport.Select(i, 1, true);
                        break;
                    }
            }

            // Перерисовываем
            mapView.Invalidate();
        }

        #endregion

        #region Общие - События


        /// <summary>
        /// Gives keyboard focus to whatever control the mouse moves over; senders that are not
        /// controls are ignored.
        /// </summary>
        private void MouseMoveControlHandler(object sender, MouseEventArgs e)
        {
            Control ctrl = sender as Control;
            if (ctrl == null) return;
            ctrl.Focus();
        }

        #endregion

        #region mapView события

        private void mapView_DoubleClick(object sender, EventArgs e)
        {
            // A double click only loads a map while none is open; with a map shown it does
            // nothing.
            if (mapView.Map != null) return;

            OpenMap();
        }
        
        private void mapView_MouseClick(object sender, MouseEventArgs e)
        {
            // Only clicks that include the left button are handled, and the handler is chosen by
            // the active tab, with the sequence modes checked only on their own tabs.
            if ((e.Button & MouseButtons.Left) != MouseButtons.Left) return;

            if (dockingTab.SelectedTab == tabPageClients)
            {
                ClickOnClientTabPageActive(e);
            }

            else if (dockingTab.SelectedTab == tabPageWarehouse)
            {
                ClickOnWarehouseTabPageActive(e);
            }

            else if (dockingTab.SelectedTab == tabPageWork && _sequenceMode)
            {
                РазвозSequenceModeMouseClick(e);
            }

            else if (dockingTab.SelectedTab == tabPageAgentsOrders && dockingTabAgents.SelectedTab == tabPageAgentsScheduleOfVisits && _scheduleSequenceMode)
            {
                ПосещенияSequenceModeMouseClick(e);    
            }
        }

        /// <summary>
        /// Places the client selected in the clients grid at the clicked map point, writing the new
        /// coordinates to the database, the grid and the map item.
        /// </summary>
        private void ClickOnClientTabPageActive(MouseEventArgs e)
        {
            int row = grdClients.Selection.r1;
            // An empty (filtered) list has no chosen row.
            if (row < grdClients.Rows.Fixed) return;

            MapViewClientItem clientItem = GetClientItemById((int)grdClients[row, "Код партнера"]);
            if (clientItem == null) return;

            // A client with both coordinates non-zero counts as already placed, so moving it needs
            // confirmation; if either is 0 it is placed without asking. For example, Long 0 and
            // Lat 55 asks nothing.
            if ((decimal)grdClients[row, "Long"] != 0 && (decimal)grdClients[row, "Lat"] != 0)
                if (AskBox.ShowYesNo("Переместить клиента?") == DialogResult.No) return;

            // Чтобы не центрировать при обновлении таблицы
            _notCenterAtClientItem = true;
            // The click is converted from control coordinates to map pixels and then to a
            // geographic point.
            Point clientLocation = mapView.ClientToMap(e.Location);
            GeoPoint gp = mapView.Map.PointToGeoPoint(clientLocation);
            
            // The database, the grid cells and the map item are all updated with the same
            // GeoPoint, so they stay consistent. The cells are written through the row's data: a
            // list sorted by a coordinate moves the row as soon as the first is set.
            UpdateClientLongLat((int)grdClients[row, "Код партнера"], gp.Long, gp.Lat);
            DataRow dataRow = ((DataRowView)grdClients.Rows[row].DataSource).Row;
            dataRow["Long"] = gp.Long;
            dataRow["Lat"] = gp.Lat;
            clientItem.LongLat = gp;

            // Selecting the moved item would normally centre the map on it; the flag set above
            // prevents that until it is cleared below.
            clientItem.Selected = true;

            _notCenterAtClientItem = false;
        }

        /// <summary>
        /// Does for the warehouse selected in the warehouses grid what ClickOnClientTabPageActive
        /// does for a client, using the Longitude and Latitude columns.
        /// </summary>
        private void ClickOnWarehouseTabPageActive(MouseEventArgs e)
        {
            int row = grdWarehouses.Selection.r1;
            // An empty list has no chosen row, so nothing is placed.
            if (row < grdWarehouses.Rows.Fixed) return;

            MapViewWarehouseItem warehouseItem = GetWarehouseItemById((int)grdWarehouses[row, "Код склада"]);
            if (warehouseItem == null) return;

            // As for clients, a warehouse is treated as unplaced when either coordinate is 0.
            if ((decimal)grdWarehouses[row, "Longitude"] != 0 && (decimal)grdWarehouses[row, "Latitude"] != 0)
                if (AskBox.ShowYesNo("Переместить склад?") == DialogResult.No) return;

            // Чтобы не центрировать при обновлении таблицы
            _notCenterAtWarehouseItem = true;
            Point clientLocation = mapView.ClientToMap(e.Location);
            GeoPoint gp = mapView.Map.PointToGeoPoint(clientLocation);

            // The database, the grid row's data and the map item receive the same GeoPoint, with
            // the grid written through its DataRow.
            UpdateWarehouseLongLat((int)grdWarehouses[row, "Код склада"], gp.Long, gp.Lat);
            DataRow dataRow = ((DataRowView)grdWarehouses.Rows[row].DataSource).Row;
            dataRow["Longitude"] = gp.Long;
            dataRow["Latitude"] = gp.Lat;
            warehouseItem.LongLat = gp;

            warehouseItem.Selected = true;

            // Cleared only after the item is selected, so that selection does not recentre the
            // map.
            _notCenterAtWarehouseItem = false;
        }

        private void mapView_MouseHover(object sender, EventArgs e)
        {
            // The hint to double-click is shown only while no map is loaded.
            if (mapView.Map == null)
                sttMapView.SetToolTip(mapView, "Щелкните два раза мышью<br>чтобы загрузить карту.");
        }

        private void mapView_MouseLeave(object sender, EventArgs e)
        {
            // Убрать горячие кнопки с мапвиев и SuperTooltip
            sttMapView.SetToolTip(mapView, string.Empty);
            // The labels get a single space rather than an empty string.
            lblMapX.Text = lblMapY.Text = lblMapLong.Text = lblMapLat.Text = " ";
        }

        /// <summary>
        /// Shows an item tooltip chosen by the active tab and sub-tab, and on the GPS tab by the
        /// observe type. Hidden items get no tooltip.
        /// </summary>
        private void mapView_ItemMouseEnter(object sender, MapViewItemMouseEnterEventArgs e)
        {
            // Если выключили видимость - ничего не показываем
            if (!e.Item.Visible) return;

            // Each cast yields null for other item types, so at most one of these four is
            // non-null.
            MapViewClientItem clientItem = e.Item as MapViewClientItem;
            MapViewWarehouseItem warehouseItem = e.Item as MapViewWarehouseItem;
            MapViewCommitedOrderItem commitedClientItem = e.Item as MapViewCommitedOrderItem;
            MapMarket.Market.MapViewGpsItem gpsItem = e.Item as MapMarket.Market.MapViewGpsItem;

            if (dockingTab.SelectedTab == tabPageWork)
            {
                if (clientItem != null)
                {
                    ShowTabPageWorkToolTip(clientItem);
                }

                else if (warehouseItem != null)
                {
                    ShowTabPageWorkToolTip(warehouseItem);
                }
            }

            else if (dockingTab.SelectedTab == tabPageAgentsOrders)
            {
                if (dockingTabAgents.SelectedTab == tabPageAgentsClientsBase)
                {
                    if (commitedClientItem != null)
                    {
                        ShowTabPageAgentsCommitedOrdersToolTip(commitedClientItem);
                    }
                    else
                    {
                        // Any item that is not a committed order is passed here as a client item.
                        ShowTabPageAgentsOrdersToolTip(clientItem);
                    }
                }

                else if (dockingTabAgents.SelectedTab == tabPageAgentsScheduleOfVisits)
                {
                    ShowTabPageAgentsScheduleOfVisitsToolTip(clientItem);
                }

            }

            else if (dockingTab.SelectedTab == tabPageGpsObserve)
            {
                // Index 0 of the observe type uses the track tooltip; other indexes use the live
                // tooltip, and only for GPS items.
                if (cbxObserveType.SelectedIndex == 0) // Track
                {
                    ShowTabPageGpsObserveTrackToolTop(clientItem);
                }

                else if (gpsItem!=null)  // Position
                {
                    ShowTabPageGpsObserveLiveToolTop(gpsItem);
                }
            }
        }

        /// <summary>
        /// Leaving any item hides the item tooltip.
        /// </summary>
        private void mapView_ItemMouseLeave(object sender, MapViewItemMouseLeaveEventArgs e)
        {
            sttMapItem.Hide();
        }

        private void mapView_ControlPointChange(object sender, MapViewControlPointChangeEventArgs e)
        {
            // The control points grid keeps point i in column i + 1, so control point 0 writes to
            // column 1.
            grdControlPoints[CPRow.X, e.ControlPointIndex+1] = mapView.ControlPoints[e.ControlPointIndex].XY.X;
            grdControlPoints[CPRow.Y, e.ControlPointIndex+1] = mapView.ControlPoints[e.ControlPointIndex].XY.Y;

            // Marks the control points as edited.
            IsControlPointChanged = true;
        }

        /// <summary>
        /// Only the work tab and the schedule-of-visits sub-tab react to selection changes.
        /// </summary>
        private void mapView_SelectionItemsChange(object sender, MapViewSelectionItemsChangeEventArgs e)
        {
            if (dockingTab.SelectedTab == tabPageWork)
            {
                TabPageWorkMapViewSelectionItemsChange();
            }
            else if (dockingTab.SelectedTab == tabPageAgentsOrders && dockingTabAgents.SelectedTab == tabPageAgentsScheduleOfVisits)
            {
                TabPageAgentsScheduleOfVisitsMapViewSelectionItemsChange();
            }
        }

		private void mapView_MouseMove(object sender, MouseEventArgs e)
		{
			// While any mouse button is held, as during a drag, the item tooltip is hidden.
			if (e.Button != MouseButtons.None)
				sttMapItem.Hide();

			// The main-warehouse info and the status-bar coordinates are updated on every move.
			ShowMainWarehouseInfo(e);
            UpdateStatusBarLatLong(e.Location);
		}

        /// <summary>
        /// Only the work tab reacts to a pending selection change, and it receives the event
        /// arguments.
        /// </summary>
        private void mapView_SelectionItemsChanging(object sender, MapViewSelectionItemsChangingEventArgs e)
        {
            if (dockingTab.SelectedTab == tabPageWork)
            {
                TabPageWorkMapViewSelectionItemsChanging(e);
            }
        }

        #endregion

        #region mapView - работа с DragDrop

        /// <summary>
        /// Accepts only client or warehouse items dragged onto the map; other data is ignored. The
        /// drop is handled by whichever sequence mode is on first, and only then by the active tab.
        /// </summary>
        private void mapView_DragDrop(object sender, DragEventArgs e)
        {
            // Перетаскивание элемент автомобиля <-> транспорт

            // Перенести на мапвиев данный клиент, если элемент мапвиев - клиента
            if (!e.Data.GetDataPresent(typeof(MapViewClientItem)) && !e.Data.GetDataPresent(typeof(MapViewWarehouseItem)))
                return;

            // A client item is taken first when both types are present; either one is handled as a
            // MapViewWorkItem.
            MapViewWorkItem dragClient = e.Data.GetDataPresent(typeof(MapViewClientItem)) ?
                        (MapViewWorkItem)e.Data.GetData(typeof(MapViewClientItem)) : (MapViewWorkItem)e.Data.GetData(typeof(MapViewWarehouseItem));


            // The drag event's coordinates are in screen space, so they are converted to mapView
            // client coordinates before the hit test.
            Point dropPoint = mapView.PointToClient(new Point(e.X, e.Y));
            MapViewHitTest hitTest = mapView.HitTest(dropPoint);

            if (_sequenceMode)
            {
                РазвозSequenceDragDrop(dropPoint, hitTest, dragClient);
            }
            else if (_scheduleSequenceMode)
            {
                ПосещенияSequenceDragDrop(dropPoint, hitTest, dragClient);
            }
            else if (dockingTab.SelectedTab == tabPageWork)
            {
                ReloadDragDrop(dropPoint, hitTest, dragClient);
            }
            // Внимание, только для clientItem
            else if (dockingTab.SelectedTab == tabPageAgentsOrders && dockingTabAgents.SelectedTab == tabPageAgentsScheduleOfVisits)
            {
                TabPageAgentsScheduleOfVisitsChange(dropPoint, hitTest, (MapViewClientItem)e.Data.GetData(typeof(MapViewClientItem)));
            }
        }

        /// <summary>
        /// Changes the order of visits. A drop on another item asks whether to insert before or
        /// after it; a drop on empty map space hands the item and the map point to Drop.
        /// </summary>
        private void ПосещенияSequenceDragDrop(Point dropPoint, MapViewHitTest hitTest, MapViewWorkItem dragClient)
        {
            // The highlight line is cleared whatever the outcome of the drop.
            посещенияSequenceOperations.ResetHighlighLine();

            // Add after
            if (hitTest.HitType == MapViewHitTestType.Item)
            {
                // Родной брось не считается
                if (dragClient == hitTest.Item) return;

                // "Вставить после" has no handler, so after stays the default; only "before" and
                // "cancel" change these flags.
                bool isInsertAfter = true;
                bool userCancel = false;

                // The flags are read right after this call, so it must not return until the menu
                // closes. If it closes with no choice, neither handler runs and the item is
                // inserted after.
                ShowContextMenu(mapView, dropPoint, new ToolStripItem[]{
                    new ToolStripMenuItem("Вставить перед", null, new EventHandler((s, e) => {isInsertAfter = false;})),
                    new ToolStripMenuItem("Вставить после"),
                    new ToolStripSeparator(),
                    new ToolStripMenuItem("Отмена", null, new EventHandler((s, e) =>{userCancel = true;}))

                });

                if (userCancel) return;

                посещенияSequenceOperations.Insert(dragClient, (MapViewWorkItem)hitTest.Item, isInsertAfter);

            }

            // Add as last
            else
            {
                // The drop point is converted to map coordinates before being handed to Drop.
                посещенияSequenceOperations.Drop(dragClient, mapView.ClientToMap(dropPoint));
            }

        }

        /// <summary>
        /// Does the same as ПосещенияSequenceDragDrop, but for the delivery order, through
        /// развозSequenceOperations.
        /// </summary>
        private void РазвозSequenceDragDrop(Point dropPoint, MapViewHitTest hitTest, MapViewWorkItem dragClient)
        {
            развозSequenceOperations.ResetHighlighLine();

            // Add after
            if (hitTest.HitType == MapViewHitTestType.Item)
            {
                // Родной брось не считается
                if (dragClient == hitTest.Item) return;

                bool isInsertAfter = true;
                bool userCancel = false;

                // Same menu and flags as for visits: the default is after, "before" clears
                // isInsertAfter and cancel sets userCancel.
                ShowContextMenu(mapView, dropPoint, new ToolStripItem[]{
                    new ToolStripMenuItem("Вставить перед", null, new EventHandler((s, e) => {isInsertAfter = false;})),
                    new ToolStripMenuItem("Вставить после"),
                    new ToolStripSeparator(),
                    new ToolStripMenuItem("Отмена", null, new EventHandler((s, e) =>{userCancel = true;}))

                });

                if (userCancel) return;

                // Both items are the same MapViewWorkItem type, so clients and warehouses can be
                // ordered relative to each other.
                развозSequenceOperations.Insert(dragClient, (MapViewWorkItem)hitTest.Item, isInsertAfter);

            }

            // Add as last
            else
            {
                развозSequenceOperations.Drop(dragClient, mapView.ClientToMap(dropPoint));
            }

        }

        #endregion

        #region MapViewSettings события

        /// <summary>
        /// Client item settings are applied only while a map is loaded, and then the map is redrawn
        /// at once.
        /// </summary>
        private void Settings_ClientItemChange(object sender, ClientItemSettingsChangeEventArgs e)
        {
            if (mapView.Map == null) return;

            UpdateClientsProperties();
            mapView.Refresh();
        }

        private void Settings_MapViewChange(object sender, MapViewSettingsChangeEventArgs e)
        {
            // Only the best-quality drawing change is handled; any other change type is ignored.
            switch (e.ChangeType)
            {
                case MapViewSettingsChangeType.BestQualityDraw:
                    mapView.BestQualityDraw = (bool)e.Value;
                    break;
            }
        }

        #endregion

        #region MapMarketSettingsProperties события

        /// <summary>
        /// Copies the track settings to every track on the map whenever a setting whose name starts
        /// with "Track" changes.
        /// </summary>
        private void Settings_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // An event with a null or empty property name is ignored rather than treated as all
            // properties changing.
            if (string.IsNullOrEmpty(e.PropertyName)) return;

            // The prefix test ignores case and uses the current culture.
            if (!e.PropertyName.StartsWith("Track", true, null)) return;
            if (mapView.Tracks.Count == 0) return;

            // All five settings are set on each track inside one BeginUpdate/EndUpdate pair, so
            // the tracks are updated as one batch.
            mapView.BeginUpdate();

            foreach (MapViewTrack track in mapView.Tracks)
            {
                track.TexColorIndepended = MapMarketSettings.TrackTextColorIndepended;
                track.TextColor = MapMarketSettings.TrackTextColor;
                track.Font = MapMarketSettings.TrackTextFont;
                track.SplitInterval = MapMarketSettings.TrackSplitInterval;
                track.Width = MapMarketSettings.TrackWidth;
            }

            mapView.EndUpdate();
        }
        #endregion

        #region MainForm события

        private void MainForm_Load(object sender, EventArgs e)
        {
            // The window title shows the product, the user and host, and the database and server
            // from MarketDB.
            this.Text = string.Format("{0}, Пользователь {1} на компьютере {2}. База {3} на сервере {4}",
                Application.ProductName, MarketDB.UserName, MarketDB.UserHostName, MarketDB.BaseName, MarketDB.HostName);

            // The filter is added for the whole application, not just this form.
            Application.AddMessageFilter(new GaldaTix.Internal.WheelDispatcher());

            // Сначала позиция формы, т.к. после этого загружаются карты
            RestoreMainFormProps();

            // Сначала загружаем позиция main Frame, потом mapView, если боль какая значит загрузится сначала
            RestoreMapViewProps();

            // The degree editor works on the control points grid; its Leave event goes to
            // DegreeEditorLeave.
            _degreeEditor = new DegreeEditor(grdControlPoints);
            _degreeEditor.Leave += new EventHandler(DegreeEditorLeave);
            
            // Настройки

            propertyGridSettings.SelectedObject = MapMarketSettings;

            // Отчет и геокодирование
            splitMapViewAndAgentTrackBar.Panel2Collapsed = true;

            // Открыть последнею карту при старте
            if (MapMarketSettings.LoadLastMap && !string.IsNullOrEmpty(MapMarketSettings.LastMap))
            {
                // If the last map fails to load, both settings are cleared so the next start does
                // not try it again.
                LoadMapFromFile(MapMarketSettings.LastMap);

                // A map that did not load leaves mapView.Map null.
                if (mapView.Map == null)
                {
                    MapMarketSettings.LoadLastMap = false;
                    MapMarketSettings.LastMap = string.Empty;
                }
            }
            else
                SwitchToLastTabPage();

            // Устанавливаем данные для элементов мапвиев 
            InitializeMapViewClientItems();
        }

        #region WndProc

        /// <summary>
        /// Lets a second launch bring this window forward: the message named by
        /// SingleInstance.Message restores the window and raises it.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            // Every message is passed to the base first; only the single-instance message gets
            // extra handling.
            base.WndProc(ref m);

            // Passed
            if (m.Msg != SingleInstance.Message) return;

            // restore window if minimized
            if (User32.IsIconic(this.Handle) != 0)
            {
                // A non-zero IsIconic result means the window is minimised.
                User32.ShowWindow(this.Handle, User32.SW_RESTORE);
            }

            // bring our window to the front
            this.TopMost = true;
            // Turning TopMost on and off again brings the window to the front without leaving it
            // above other windows.
            this.Show();
            this.TopMost = false;
        }
        #endregion

        private void MainForm_FormClosed(object sender, FormClosedEventArgs e)
        {
        }

        private void MainForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // The map view settings are saved before the form's own.
            SaveMapViewProps();
            SaveMainFormProps();
            // The info window closes with it, keeping its place (Mono leaves owned windows open).
            TransportInfo = null;
        }

        #endregion
    }
}
