/*
 * Handles two parts of the main form's map work: editing agents' visit schedules by drag and drop
 * or by sequence mode, and showing agents' orders or contracts as coloured client items and
 * tracks. Schedule edits go through the job create, add-day, delete-day and delete calls, and each
 * edit ends with RefreshAgentsScheduleJobs so the tree and map show the stored state. Sequence
 * mode is started and stopped as a pair; it shares _scheduleSequenceMode, посещенияДеньНедели,
 * sequenceModeForm and посещенияSequenceOperations, and when it stops it turns the new order
 * numbers into visit times. The agents-orders tab builds both agent tables on its first opening,
 * and the combo box picks the active one. Dictionaries keyed by agent or client id remember which
 * tracks and items were added, so the visibility and cleanup methods can find them again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml.Serialization;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Forms;

using C1.Win.C1FlexGrid;
using C1.Win.C1SuperTooltip;
using GaldaTix.Controls.MapView;
using GaldaTix.Internal;



namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Главная форма клиентского приложения.
	/// </summary>
	public partial class MainForm : Form
	{
		

		/// <summary>
		/// Offers the target client's visit days to the dragged client. For example, if the target
		/// has Monday and Wednesday and the dragged client has Wednesday, only Monday is left and
		/// it is added without a dialog; with two or more days left, the user picks which ones.
		/// </summary>
		private void AddWeekDaysToScheduleJob(MapViewClientItem dropClient, MapViewClientItem dragClient)
		{
			ReadOnlyCollection<string> dropWeekDays = dropClient.ScheduleAgentData.CurrentAgentWeekDays;
			ReadOnlyCollection<string> dragWeekDays = dragClient.ScheduleAgentData.CurrentAgentWeekDays;

			// The result is the target client's days that the dragged client does not have yet,
			// so no day is added twice.
			List<string> weekDays = new List<string>();
			foreach (string day in dropWeekDays)
			{
				if (dragWeekDays.Contains(day) == false)
					weekDays.Add(day);
			}

			if (weekDays.Count == 0)
				return;

			if (weekDays.Count > 1)
			{
				using (AgentScheduleWeekDayChooseForm form = new AgentScheduleWeekDayChooseForm(weekDays))
				{
					form.Message = "Выберете день недели для посещения:";
					// Cancelling the dialog or confirming it with no day chosen both leave the
					// schedule unchanged.
					if (form.ShowDialog(this) == DialogResult.Cancel || form.DstWeekDays.Count == 0)
						return;
					weekDays = new List<string>(form.DstWeekDays);
				}
			}

			AddWeekDaysToScheduleJobs(dragClient.ScheduleAgentData.CurrentIdAgent, dragClient.Id, weekDays);
		}

		/// <summary>
		/// Finds the user bound to an agent by a linear scan of _agentByUserTable and takes the
		/// first match; -1 means no user is bound, and callers must check for it before creating a
		/// job.
		/// </summary>
		int GetUserIdByAgentId(int idAgent)
		{
			foreach (Market.AgentByUser item in _agentByUserTable)
			{
				if (item.Код_торгового_агента == idAgent)
					return item.КодПользователя;
			}
			return -1;
		}

		/// <summary>
		/// When the agent has no job for this partner, one job is created with the first day and
		/// the rest are added to it. For days {Mon, Fri}, the job is created for Mon, then Fri is
		/// added. When jobs exist, every listed day is added to every one of them.
		/// </summary>
		void AddWeekDaysToScheduleJobs(int кодТорговогоАгента, int кодПартнера, IList<string> weekDays)
		{
			if (weekDays.Count == 0)
				return;

			IList<AgentScheduleJob> jobs = GetAgentClientJobs(кодТорговогоАгента, кодПартнера);
			if (jobs.Count == 0)
			{
				int userId = GetUserIdByAgentId(кодТорговогоАгента);
				// A job needs a user id, so an agent with no bound user gets no new job.
				if (userId == -1)
					return;

				AgentScheduleJob job = ScheduleJobCreate(userId, weekDays[0], кодПартнера);
				for (int i = 1; i < weekDays.Count; i++)
					ScheduleJobAddWeekDay(job.КодЗадания, job.КодРасписание, weekDays[i]);
			}
			else
			{
				foreach (AgentScheduleJob job in jobs)
				{
					foreach (string weekDay in weekDays)
					{
						ScheduleJobAddWeekDay(job.КодЗадания, job.КодРасписание, weekDay);
					}
				}
			}

			// Reloads the jobs so the map and tree show the stored changes, then gives focus back
			// to the map for further dragging.
			RefreshAgentsScheduleJobs(true);
			mapView.Focus();
		}

		/// <summary>
		/// Removes visit days from every job of the dragged client's current agent for that client.
		/// A client with exactly one day loses it without a dialog; any other count, zero included,
		/// opens the chooser over all of the client's days.
		/// </summary>
		void RemoveWeekDaysFromScheduleJob(MapViewClientItem dragClient)
		{
			IList<AgentScheduleJob> jobs = GetAgentClientJobs(dragClient.ScheduleAgentData.CurrentIdAgent, dragClient.Id);
			if (jobs.Count == 0)
				return;

			List<string> weekDays = new List<string>(dragClient.ScheduleAgentData.CurrentAgentWeekDays);

			if (weekDays.Count != 1)
			{
				using (AgentScheduleWeekDayChooseForm form = new AgentScheduleWeekDayChooseForm(dragClient.ScheduleAgentData.CurrentAgentWeekDays))
				{
					form.Message = "Выберете какой день убрать из посещения:";
					// The assignment inside the condition replaces weekDays with the user's
					// choice, so the jobs loop below works on the chosen days and not on all of
					// the client's days.
					if (form.ShowDialog(this) == DialogResult.Cancel || (weekDays = new List<string>(form.DstWeekDays)).Count == 0)
						return;
				}
			}

			foreach (AgentScheduleJob job in jobs)
			{
				RemoveWeekDaysFromScheduleJob(job, weekDays);
			}

			RefreshAgentsScheduleJobs(true);
			mapView.Focus();
		}

		/// <summary>
		/// Turns the job's seven day flags into day names in fixed Monday-to-Sunday order. The
		/// names are the same strings used by the day lists and the chooser, so they can be
		/// compared with List.Contains and List.Remove.
		/// </summary>
		static List<string> GetJobWeekDays(AgentScheduleJob job)
		{
			List<string> result = new List<string>();

			if (job.Понедельник == true)
				result.Add("Понедельник");
			if (job.Вторник == true)
				result.Add("Вторник");
			if (job.Среда == true)
				result.Add("Среда");
			if (job.Четверг == true)
				result.Add("Четверг");
			if (job.Пятница == true)
				result.Add("Пятница");
			if (job.Суббота == true)
				result.Add("Суббота");
			if (job.Воскресенье == true)
				result.Add("Воскресенье");
			return result;
		}

		/// <summary>
		/// A job with no days set is left alone.
		/// </summary>
		void RemoveWeekDaysFromScheduleJob(AgentScheduleJob job, IEnumerable<string> weekDays)
		{
			List<string> dates = GetJobWeekDays(job);
			if (dates.Count == 0)
				return;

			// This works on a copy of the job's days to see whether anything would remain after
			// the removal.
			foreach (string date in weekDays)
				dates.Remove(date);

			// If every day would be removed, the whole job is deleted in one call instead of
			// removing its days one at a time.
			if (dates.Count == 0)
				ScheduleJobDelete(job.КодЗадания);
			else
			{
				// The list was emptied of the removed days above, so it is rebuilt here. Each day
				// is deleted only if the job really has it; a requested day the job lacks is
				// skipped.
				dates = GetJobWeekDays(job);
				foreach (string weekDay in weekDays)
				{
					if (dates.Contains(weekDay))
						ScheduleJobDeleteWeekDay(job.КодЗадания, job.КодРасписание, weekDay);
				}
			}
		}

		/// <summary>
		/// Enters the mode in which the user clicks clients on the map in visit order for one
		/// weekday. A second call while the mode is active does nothing. The weekday name kept in
		/// посещенияДеньНедели is read again when the mode stops, to write the visit times.
		/// </summary>
		private void StartScheduleSequenceMode(Node weekDayNode)
		{
			if (weekDayNode == null)
				throw new ArgumentNullException("weekDayNode");
			if (weekDayNode.Level != SWLevel.Weekday)
				throw new ArgumentException("Узел не являеться днем недели.", "weekDayNode");

			if (_scheduleSequenceMode)
				return;

			_scheduleSequenceMode = true;
			посещенияДеньНедели = (string)weekDayNode.Row["День недели"];

			ПосещениеSequenceData[] sequenceData = BuildScheduleSequenceInfo(weekDayNode);
			(sequenceModeForm = new SequenceModeForm(SequenceModeFormType.Посещения) { Owner = this }).Completed +=
				delegate { StopScheduleSequenceMode(); };
			sequenceModeForm.Clean +=
				delegate { ПосещенияCleanSequence(); };
			sequenceModeForm.Show();

			посещенияSequenceOperations = new ПосещенияSequenceOperations(sequenceModeForm, sequenceData);
			// Must run after посещенияSequenceOperations is assigned, because it asks that object
			// which work items take part in the sequence; every other item, and every item that is
			// not a work item, is hidden.
			ScheduleSequenceModeHideMapViewItems();
			// Each numbering change is written into the job rows' "Новая очередность" cells. The
			// old "Очередность" value stays, so the two can be compared when the mode stops.
			посещенияSequenceOperations.Update += delegate(object sender, SequenceOperationsUpdateEventArgs<ПосещениеSequenceData> e)
			{
				foreach (ПосещениеSequenceData item in e.Items)
				{
					SetNewScheduleSequenceNumber(item);
				}
			};
			посещенияSequenceOperations.Redraw +=
				delegate { mapView.Invalidate(); };
			посещенияSequenceOperations.HighlightLineChanged +=
				delegate { mapView.Invalidate(); };

			// Dragging and selecting are turned off so that clicks on the map only set the order;
			// StopScheduleSequenceMode turns them back on.
			mapView.CanDragItem = false;
			mapView.CanSelectItem = false;
			mapView.Cursor = _sequenceCursor;

			mapView.Focus();
			mapView.Invalidate();
		}

		/// <summary>
		/// Writes the client's sequence number into every job row grouped under that client, so all
		/// of one client's jobs for the day share a number.
		/// </summary>
		static void SetNewScheduleSequenceNumber(ПосещениеSequenceData sequenceData)
		{
			foreach (Row row in sequenceData.ScheduleJob)
			{
				AgentScheduleJob job = (AgentScheduleJob)row.UserData;
				row["Новая очередность"] = sequenceData.Number;
			}
		}

		void ScheduleSequenceModeHideMapViewItems()
		{
			foreach (MapViewItem item in mapView.Items)
			{
				if (!(item is MapViewWorkItem) || посещенияSequenceOperations.ContainItem((MapViewWorkItem)item) == false)
					item.Visible = false;
			}
		}

		/// <summary>
		/// Groups the weekday node's job rows by map client, keyed by the client item instance. A
		/// client with several jobs on that day becomes one sequence entry that holds all of its
		/// rows.
		/// </summary>
		ПосещениеSequenceData[] BuildScheduleSequenceInfo(Node weekDayNode)
		{
			Dictionary<MapViewClientItem, List<Row>> uniqueClients = new Dictionary<MapViewClientItem, List<Row>>();

			foreach (Row item in GetSWNodeRows(weekDayNode))
			{
				AgentScheduleJob job = (AgentScheduleJob)item.UserData;
				MapViewClientItem clientItem = GetClientItemById(job.КодПартнера);

				List<Row> jobRows;
				if (uniqueClients.TryGetValue(clientItem, out jobRows) == false)
					uniqueClients[clientItem] = jobRows = new List<Row>();

				jobRows.Add(item);
			}

			List<ПосещениеSequenceData> result = new List<ПосещениеSequenceData>();
			foreach (KeyValuePair<MapViewClientItem, List<Row>> item in uniqueClients)
			{
				result.Add(new ПосещениеSequenceData(item.Key, item.Value.ToArray()));
			}
			return result.ToArray();
		}

		/// <summary>
		/// Clearing needs a Yes answer; it then resets both the operations and the form's running
		/// number.
		/// </summary>
		void ПосещенияCleanSequence()
		{
			if (AskBox.ShowYesNo("Очистить очередность посещений?") == DialogResult.No)
				return;

			посещенияSequenceOperations.Clear();
			sequenceModeForm.ResetSequenceNumber();
		}

		/// <summary>
		/// Does nothing unless the mode is active. New visit times are written before the mode flag
		/// is cleared and before the jobs are reloaded by RefreshAgentsScheduleJobs, so the reload
		/// already shows the new order.
		/// </summary>
		void StopScheduleSequenceMode()
		{
			if (_scheduleSequenceMode == false)
				return;

			sequenceModeForm.Close();
			UpdateAgentScheduleJobsSequenceNumber();
			посещенияSequenceOperations = null;
			mapView.CanDragItem = true;
			mapView.CanSelectItem = true;
			mapView.Cursor = Cursors.Default;

			_scheduleSequenceMode = false;
			RefreshAgentsScheduleJobs(true);
		}

		/// <summary>
		/// Turns the order numbers into visit times on today's date. The agent's working time is
		/// split into equal steps, rounded down to a whole 10 minutes. For example, a 9:00–18:00
		/// interval (540 minutes) with 6 rows gives 540/60 = 9, so the step is 90 minutes: number 1
		/// is set to 9:00, number 2 to 10:30 and number 3 to 12:00.
		/// </summary>
		void UpdateAgentScheduleJobsSequenceNumber()
		{
			Node weekDayNode = GetWeekDayNode(посещенияДеньНедели);
			int rowCount = GetSWNodeRowCount(weekDayNode);
			// SortedDictionary walks the numbers in ascending order, and rows that share a number
			// are kept together.
			SortedDictionary<int, List<Row>> itemDict = new SortedDictionary<int, List<Row>>();
			foreach (Row item in GetSWNodeRows(weekDayNode))
			{
				int number = (int)item["Новая очередность"];
				List<Row> itemRows;
				if (itemDict.TryGetValue(number, out itemRows) == false)
					itemDict[number] = itemRows = new List<Row>();
				itemRows.Add(item);
			}

			SimpleTimeRange workInterval = MapMarketSettings.AgentWorkTime;
			TimeSpan startInterval = workInterval.First.ToTimeSpan();
			int step = (int)((workInterval.Duration.TotalMinutes / (10 * rowCount))) * 10;

			DateTime firstDateTime = DateTime.Now.Date;
			foreach (KeyValuePair<int, List<Row>> item in itemDict)
			{
				foreach (Row row in item.Value)
				{
					AgentScheduleJob job = (AgentScheduleJob)row.UserData;
					// Only rows whose number changed are written, so an unchanged job keeps its
					// stored time.
					if ((int)row["Очередность"] != (int)row["Новая очередность"])
					{
						// Number 0 stands for no place in the order, and gets today's date at
						// midnight rather than a time in the working interval.
						if (item.Key == 0)
							ScheduleJobSetWeekDayTime(job.КодЗадания, job.КодРасписание, посещенияДеньНедели, firstDateTime);
						else
						{
							DateTime time = firstDateTime + startInterval + TimeSpan.FromMinutes(step * (item.Key - 1));
							ScheduleJobSetWeekDayTime(job.КодЗадания, job.КодРасписание, посещенияДеньНедели, time);
						}
					}
				}
			}
		}
		/// <summary>
		/// On the first opening, the document date range is set to today while the Initialization
		/// flag is on; the flag is cleared once both dates are set.
		/// </summary>
		void InitializeWorkTabPage()
		{
			if (_tabPageWorkFirstOpen == true)
			{
				Initialization = true;

				DateTime now = DateTime.Now.Date;
				rangeDatesDocuments.StartDate = now;
				rangeDatesDocuments.EndDate = now;

				Initialization = false;

				_tabPageWorkFirstOpen = false;
			}

			using (new AppWaitCursor())
			{
				// The items keep the data of the last opening, so it is cleared before both parts
				// add to it again.
				ResetTransportDataClientsByMap(_workDocClientsVisibility);
				ResetTransportDataWarehousesByMap(_workDocWarehousesVisibility);
				ResetTransportDataClientsByMap(_workTransClientsVisibility);
				ResetTransportDataWarehousesByMap(_workTransWarehousesVisibility);
				FillWorkDocumentGrid();
				FillWorkTransportGrid();
				FillWorkTransportTree();
			}

			// Runs after the grids are filled, because it reads the main warehouse ids from their
			// rows.
			InitMainWarehouses();
		}

		/// <summary>
		/// Builds a map from main warehouse id to map coordinates from both work grids. Each id is
		/// looked up once, and a warehouse with no map item is left out of the map.
		/// </summary>
		void InitMainWarehouses()
		{
			_mainWarehousePosMap.Clear();
			// The document grid is read from row index 2 on.
			for (int i = 2; i < grdWorkDocuments.Rows.Count; i++)
			{
				int warehouseId = (int)grdWorkDocuments.Rows[i]["Главный склад"];
				if (_mainWarehousePosMap.ContainsKey(warehouseId) == false)
				{
					MapViewWarehouseItem item = GetWarehouseItemById(warehouseId);
					if (item != null)
						_mainWarehousePosMap[warehouseId] = item.LongLat;
				}
			}
			for (int i = grdWorkTransport.Rows.Fixed; i < grdWorkTransport.Rows.Count; i++)
			{
				// In the transport grid only rows at the Nakl node level carry a main warehouse
				// id.
				if (grdWorkTransport.Rows[i].Node.Level == WTLevel.Nakl)
				{
					int warehouseId = (int)grdWorkTransport[i, WTCol.MainWarehouseId];
					if (_mainWarehousePosMap.ContainsKey(warehouseId) == false)
					{
						MapViewWarehouseItem item = GetWarehouseItemById(warehouseId);
						if (item != null)
							_mainWarehousePosMap[warehouseId] = item.LongLat;
					}
				}
			}
		}

		/// <summary>
		/// Does nothing while _nowSwitchMap is set. On the first opening, the grid type and the
		/// committed-orders checkbox are restored from the user settings, and the date range is set
		/// to today.
		/// </summary>
		void InitializeAgentsOrdersTabPage()
		{
			if (_nowSwitchMap)
				return;

			if (_tabPageAgentsOrdersFirstOpen == true)
			{
				Initialization = true;

				// Grid type index 0 means the by-orders view and index 1 the by-contracts view;
				// IsShowAgentsGridTypeByOrders and ActiveAgentCOTable rely on this mapping.
				cbxAgentOrdersGridType.SelectedIndex = (Properties.Settings.Default.AgentByOrders == true) ? 0 : 1;
				cbxShowCommitedOrders.Checked = Properties.Settings.Default.ShowCommitedOrders;

				DateTime now = DateTime.Now.Date;
				rangeDatesAgentsOrders.StartDate = now;
				rangeDatesAgentsOrders.EndDate = now;

				Initialization = false;

				_tabPageAgentsOrdersFirstOpen = false;

				// Both tables are built once (again after the map items are reloaded) for the date range set just above; later calls only
				// refresh them.
				_agentByContractTable = new Market.AgentCOTable(MarketDB, AgentSpid, _agentTable, Market.AgentCOType.Contract,
					rangeDatesAgentsOrders.StartDate, rangeDatesAgentsOrders.EndDate);
				_agentByOrderTable = new Market.AgentCOTable(MarketDB, AgentSpid, _agentTable, Market.AgentCOType.Orders,
					rangeDatesAgentsOrders.StartDate, rangeDatesAgentsOrders.EndDate);

				_agentByContractTable.ListChanged += AgentCoTableListChanged;
				_agentByOrderTable.ListChanged += AgentCoTableListChanged;

				FillGridAgentOrders();
			}
			RefreshAgentOrders(false);
		}

		/// <summary>
		/// Reacts only to edits of single rows: a change of the "Активный" check redoes the map
		/// visibility, and a change of "Цвет" recolours that agent's clients and tracks.
		/// </summary>
		void AgentCoTableListChanged(object sender, ListChangedEventArgs e)
		{
			if (e.ListChangedType != ListChangedType.ItemChanged)
				return;

			if (e.PropertyDescriptor.Name == "Активный")
			{
				UpdateGridAgentsOrdersSelection();
			}
			if (e.PropertyDescriptor.Name == "Цвет")
			{
				Market.AgentCO c = ((Market.AgentCOTable)sender)[e.NewIndex];
				UpdateAgentOrdersColor(c);
			}
		}

		/// <summary>
		/// Recolours the agent's slice on each of its client items, and also its orders and
		/// committed-orders tracks where they exist. BeginUpdate and EndUpdate group the changes
		/// into one map update.
		/// </summary>
		void UpdateAgentOrdersColor(Market.AgentCO agent)
		{
			mapView.BeginUpdate();
			for (int i = 0; i < agent.IdClient.Length; i++)
			{
				MapViewClientItem item = GetClientItemById(agent.IdClient[i]);
				item.AgentData.ChangeColor(agent.Код_торгового_агента, agent.Цвет);

				MapViewTrack track;
				if (_agentsOrderTrackVisibility.TryGetValue(agent.Код_торгового_агента, out track))
					track.Color = agent.Цвет;

				if (_agentsCommitedOrderTrackVisibility.TryGetValue(agent.Код_торгового_агента, out track))
					track.Color = agent.Цвет;
			}
			mapView.EndUpdate();
		}

		/// <summary>
		/// When no agent is checked, all agents count as selected, so an empty selection shows
		/// everything. Deselected agents are hidden first and selected ones shown after. A client
		/// shared by a hidden agent and a shown agent therefore stays visible.
		/// </summary>
		void UpdateGridAgentsOrdersSelection()
		{
			Market.AgentCO[] agentSelected;
			Market.AgentCO[] agentDeselected;
			Market.AgentCO[] agentChecked = ActiveAgentCOTable.CheckedAgents;
			Market.AgentCO[] agentUnchecked = ActiveAgentCOTable.UncheckedAgents;
			if (agentChecked.Length == 0)
			{
				agentSelected = agentUnchecked;
				agentDeselected = agentChecked;
			}
			else
			{
				agentSelected = agentChecked;
				agentDeselected = agentUnchecked;
			}

			// Tracks exist only in the by-orders view, so they are toggled only there; client
			// items are toggled in both views.
			if (IsShowAgentsGridTypeByOrders)
			{
				SetAgentCoTrackVisibility(agentDeselected, false);
				SetAgentCoTrackVisibility(agentSelected, true);

				SetAgentCoCommitedTrackVisibility(agentDeselected, false);
				SetAgentCoCommitedTrackVisibility(agentSelected, true);
			}
			SetAgentCoClientItemVisibility(agentDeselected, false);
			SetAgentCoClientItemVisibility(agentSelected, true);
		}

		void SetAgentCoClientItemVisibility(IList<Market.AgentCO> agents, bool visible)
		{
			for (int i = 0; i < agents.Count; i++)
			{
				for (int j = 0; j < agents[i].IdClient.Length; j++)
				{
					GetClientItemById(agents[i].IdClient[j]).Visible = visible;
				}
			}
		}

		void SetAgentCoTrackVisibility(IList<Market.AgentCO> agents, bool visible)
		{
			// Returns early when no orders tracks are loaded, as in the by-contracts view.
			if (agents == null || _agentsOrderTrackVisibility.Count == 0)
				return;
			for (int i = 0; i < agents.Count; i++)
			{
				_agentsOrderTrackVisibility[agents[i].Код_торгового_агента].Visible = visible;
			}
		}

		void SetAgentCoCommitedTrackVisibility(IEnumerable<Market.AgentCO> agents, bool visibly)
		{
			if (agents == null || _agentsCommitedOrderTrackVisibility.Count == 0)
				return;

			// Committed tracks and their order items stay hidden when the "show committed orders"
			// box is clear, whatever the selection.
			visibly = visibly && cbxShowCommitedOrders.Checked;
			MapViewTrack track;
			foreach (Market.AgentCO a in agents)
			{
				if (_agentsCommitedOrderTrackVisibility.TryGetValue(a.Код_торгового_агента, out track))
				{
					track.Visible = visibly;
					foreach (MapViewCommitedOrderItem item in a.MapViewItems)
					{
						item.Visible = visibly;
					}
				}
			}
		}

		/// <summary>
		/// Rebinds the grid to the active table and reloads the map data for the current view. Grid
		/// redraw and map updates are held off until the finally block, so an exception cannot
		/// leave either control frozen.
		/// </summary>
		void FillGridAgentOrders()
		{
			mapView.BeginUpdate();
			gridAgentsOrders.Redraw = false;
			try
			{
				gridAgentsOrders.DataMember = null;
				gridAgentsOrders.DataSource = ActiveAgentCOTable;

				// The agent data of the clients from the last load is reset and the registry
				// cleared before the new view adds its clients again.
				ResetAgentDataClientsByMap(_agentsClientsVisibility);
				_agentsClientsVisibility.Clear();

				DeleteAgentsOrdersTracks();
				if (IsShowAgentsGridTypeByOrders)
					LoadAgentOrderTrack();
				else
					LoadAgentContractClientItem();

				// Columns are ordered as check box, colour, then agent name. The agent id column
				// stays bound to the data but is hidden from view.
				gridAgentsOrders.Cols.Fixed = 0;

				gridAgentsOrders.Cols["Активный"].Move(0);
				gridAgentsOrders.Cols["Активный"].Width = 30;

				gridAgentsOrders.Cols["Цвет"].Move(1);
				gridAgentsOrders.Cols["Цвет"].Width = 60;

				gridAgentsOrders.Cols["ФИО агента"].Move(2);

				gridAgentsOrders.Cols["Код торгового агента"].Visible = false;

				gridAgentsOrders.Cols["Активный"].Caption = string.Empty;
			}
			finally
			{
				gridAgentsOrders.Redraw = true;
				mapView.EndUpdate();
			}
		}

		/// <summary>
		/// By-contracts view: every client of every agent gets that agent's colour slice and is
		/// registered in _agentsClientsVisibility. No tracks are built.
		/// </summary>
		void LoadAgentContractClientItem()
		{
			Market.AgentCOTable agentTable = ActiveAgentCOTable;
			for (int i = 0; i < agentTable.Count; i++)
			{
				Market.AgentCO agent = agentTable[i];
				if (agent.IdClient.Length == 0)
					continue;

				for (int j = 0; j < agent.IdClient.Length; j++)
				{
					MapViewClientItem item = GetClientItemById(agent.IdClient[j]);
					item.AgentData.AddAgents(agent.Код_торгового_агента, agent.Цвет);
					_agentsClientsVisibility[agent.IdClient[j]] = item;
				}
			}
		}

		/// <summary>
		/// By-orders view: builds one track per agent through its clients in the order of
		/// OrderDate, which is matched to IdClient by index. Clients with empty coordinates are
		/// left out of both the track and the registry. All tracks start hidden, and the selection
		/// logic shows them later.
		/// </summary>
		void LoadAgentOrderTrack()
		{
			Market.AgentCOTable agentTable = ActiveAgentCOTable;
			for (int i = 0; i < agentTable.Count; i++)
			{
				Market.AgentCO agent = agentTable[i];
				MapViewTrack track = new MapViewTrack();
				for (int j = 0; j < agent.IdClient.Length; j++)
				{
					MapViewClientItem item = GetClientItemById(agent.IdClient[j]);
					if (item.LongLat.IsEmpty)
						continue;
					_agentsClientsVisibility[agent.IdClient[j]] = item;

					item.AgentData.AddAgents(agent.Код_торгового_агента, agent.Цвет);
					track.Add(agent.OrderDate[j], item.LongLat);
				}

				track.Color = agent.Цвет;
				track.ShowStartCap = true;
				track.ShowEndCap = true;
				track.ShowTrackPoint = false;
				track.Font = MapMarketSettings.TrackTextFont;
				track.TexColorIndepended = MapMarketSettings.TrackTextColorIndepended;
				track.TextColor = MapMarketSettings.TrackTextColor;
				track.Width = MapMarketSettings.TrackWidth;
				track.DetectInterval = false;
				track.Visible = false;

				mapView.Tracks.Add(track);
				_agentsOrderTrackVisibility[agent.Код_торгового_агента] = track;

				// Agents with committed GPS data also get a dashed second track through the
				// committed locations. Its point markers are added to the map hidden.
				if (agent.IsHaveCommitedGpsData == true)
				{
					track = new MapViewTrack();
					for (int j = 0; j < agent.CommitedOrderDate.Length; j++)
					{
						track.Add(agent.CommitedOrderDate[j], agent.CommitedOrderLocation[j]);
					}

					track.Color = agent.Цвет;
					track.ShowStartCap = true;
					track.ShowEndCap = true;
					track.ShowTrackPoint = false;
					track.Font = MapMarketSettings.TrackTextFont;
					track.TexColorIndepended = MapMarketSettings.TrackTextColorIndepended;
					track.TextColor = MapMarketSettings.TrackTextColor;
					track.Width = MapMarketSettings.TrackWidth;
					track.DetectInterval = false;
					track.TrackPenDashStyle = DashStyle.Dash;
					track.Visible = false;

					mapView.Tracks.Add(track);
					_agentsCommitedOrderTrackVisibility[agent.Код_торгового_агента] = track;

					for (int j = 0; j < agent.MapViewItems.Count; j++)
					{
						agent.MapViewItems[j].Visible = false;
						mapView.Items.Add(agent.MapViewItems[j]);
					}
				}
			}
			// The time slider runs from the start of the first day to the end of the last day. Its
			// value starts at the beginning of the working time on the first day, or at midnight
			// when no working time is set.
			agentsTrackPanel1.BeginInit();
			agentsTrackPanel1.WorkInterval = MapMarketSettings.AgentWorkTime;
			agentsTrackPanel1.Minimum = Utils.StartOfDay(rangeDatesAgentsOrders.StartDate);
			agentsTrackPanel1.Maximum = Utils.EndOfDay(rangeDatesAgentsOrders.EndDate);
			agentsTrackPanel1.EndInit();

			SimpleTimeRange workInterval = agentsTrackPanel1.WorkInterval;
			if (workInterval.IsEmpty)
				agentsTrackPanel1.Value = Utils.StartOfDay(rangeDatesAgentsOrders.StartDate);
			else
				agentsTrackPanel1.Value = new DateTime(rangeDatesAgentsOrders.StartDate.Year,
					rangeDatesAgentsOrders.StartDate.Month, rangeDatesAgentsOrders.StartDate.Day,
					agentsTrackPanel1.WorkInterval.First.Hour, agentsTrackPanel1.WorkInterval.First.Minute,
					agentsTrackPanel1.WorkInterval.First.Second);
			UpdateAgentsTracksWorkInterval();
		}

		/// <summary>
		/// Removes every track and committed-order item this tab added and clears the registries.
		/// Map items are copied into a new list before items with the CommitedItem filter are
		/// removed, because a collection cannot change while it is being enumerated.
		/// </summary>
		void DeleteAgentsOrdersTracks()
		{
			mapView.BeginUpdate();

			foreach (MapViewTrack item in _agentsOrderTrackVisibility.Values)
			{
				mapView.Tracks.Remove(item);
			}
			_agentsOrderTrackVisibility.Clear();

			foreach (MapViewTrack item in _agentsCommitedOrderTrackVisibility.Values)
			{
				mapView.Tracks.Remove(item);
			}
			_agentsCommitedOrderTrackVisibility.Clear();

			foreach (MapViewCommitedOrderItem item in _agentsCommitedOrderItemVisibility.Values)
			{
				mapView.Items.Remove(item);
			}
			_agentsCommitedOrderItemVisibility.Clear();

			foreach (MapViewItem item in new List<MapViewItem>(mapView.Items))
			{
				if (item.Filter == MapViewItemFilter.CommitedItem)
					mapView.Items.Remove(item);
			}

			mapView.EndUpdate();
		}

		bool IsShowAgentsGridTypeByOrders
		{
			get { return (cbxAgentOrdersGridType.SelectedIndex == 0); }
		}

		Market.AgentCOTable ActiveAgentCOTable
		{
			// Index 0 selects the orders table; any other index, including none, selects the
			// contracts table.
			get { return ((cbxAgentOrdersGridType.SelectedIndex == 0) == true) ? _agentByOrderTable : _agentByContractTable; }
		}

		/// <summary>
		/// Looks only at clients registered for the current view, so it finds nothing for an agent
		/// until the tab has been filled.
		/// </summary>
		MapViewClientItem[] GetClientItemByAgentId(int agentId)
		{
			List<MapViewClientItem> result = new List<MapViewClientItem>();
			foreach (MapViewClientItem clientItem in _agentsClientsVisibility.Values)
			{
				if (clientItem.AgentData.ContainsAgent(agentId) == true)
					result.Add(clientItem);
			}
			return result.ToArray();
		}

		void ForClientsByAgentId(int agentId, Action<MapViewClientItem> action)
		{
			if (action == null)
				throw new ArgumentNullException("action");

			foreach (MapViewClientItem clientItem in _agentsClientsVisibility.Values)
			{
				if (clientItem.AgentData.ContainsAgent(agentId) == true)
					action(clientItem);
			}
		}

		/// <summary>
		/// A client is shown only when the registry holds this exact item instance under its id, so
		/// an item that is not the registered one for that id is hidden. All clients are switched
		/// to pie drawing of agent data.
		/// </summary>
		void SetAgentsOrdersMapViewClientsVisibility()
		{
			SetMapViewClientsProps(delegate(MapViewClientItem item)
			{
				MapViewClientItem dstItem;

				if (_agentsClientsVisibility.TryGetValue(item.Id, out dstItem) && dstItem == item)
					item.Visible = true;
				else
					item.Visible = false;

				item.DrawMode = MapViewClientItemDrawMode.Pie;
				item.DataType = MapViewClientDataType.Agent;
			});
		}

		/// <summary>
		/// Shows exactly the tracks that this tab registered, orders and committed alike, and hides
		/// every other track on the map. The dictionary is keyed by track object and is used only
		/// for its membership test.
		/// </summary>
		void SetAgentsOrdersMapViewTrackVisibility()
		{
			var trackIds = new Dictionary<MapViewTrack, int>();
			foreach (KeyValuePair<int, MapViewTrack> item in _agentsOrderTrackVisibility)
			{
				trackIds.Add(item.Value, item.Key);
			}
			foreach (KeyValuePair<int, MapViewTrack> item in _agentsCommitedOrderTrackVisibility)
			{
				trackIds.Add(item.Value, item.Key);
			}
			int dummy;
			foreach (MapViewTrack item in mapView.Tracks)
			{
				item.Visible = trackIds.TryGetValue(item, out dummy);
			}
		}
	}
}
