/*
 * Loads sales agents for the map in one of two modes and keeps them in a checkable, sorted table.
 * Fill first fetches the agent-to-partner rows from the server. It then builds one AgentCO per
 * agent, either from those contract rows alone or from order rows that may carry GPS fixes, and
 * every built item starts in the unchecked list. OnListChanged moves items between the checked and
 * unchecked lists as their "Активный" flag flips, while the SetCheck family and GetChecked set and
 * read those flags. The agent type and date range are stored fields read on each fill, and the
 * date range reaches the server only through a session filter keyed by spid.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;
using GaldaTix.Controls.MapView;
using System.Linq;

namespace GaldaTix.MapMarket.Market
{
    public class AgentCOTable : Table<AgentCO>
    {
        public event EventHandler<AgentCoNewRowEventArgs> NewRow;

        /// <summary>
        /// Fill puts every newly built item in uncheckedAgents; after that, OnListChanged moves an
        /// item between the two lists when its check flag changes.
        /// </summary>
        private readonly List<AgentCO> checkedAgents = new List<AgentCO>();
        private readonly List<AgentCO> uncheckedAgents = new List<AgentCO>();
        /// <summary>
        /// Source of the Agent objects that each AgentCO wraps, looked up by agent code.
        /// </summary>
        private readonly AgentTable baseTable;
        private AgentCOType coType;
        private DateTime startDate;
        private DateTime endDate;
        /// <summary>
        /// Session key used both by MarketFilter and by each stored procedure call, so the filter
        /// rows and the queries share one key.
        /// </summary>
        private readonly int spid;

        public AgentCOTable(MarketDB marketDb, int spid, AgentTable baseTable,
            AgentCOType coType, DateTime startDate, DateTime endDate)
            : base(marketDb, "Агенты по заказам/договору", false)
        {
            if (baseTable == null)
                throw new ArgumentNullException("baseTable");

            this.spid = spid;
            this.baseTable = baseTable;
            this.coType = coType;
            // Dates are widened to whole days, so the range covers the start day from its
            // beginning and the end day to its end; the setters apply the same rounding.
            this.startDate = startDate.StartOfDay();
            this.endDate = endDate.EndOfDay();

            // Every field is assigned before Refresh, so anything it loads sees the chosen type,
            // session and range.
            Refresh();
        }

        public AgentCOType CoType
        {
            get { return coType; }
            set 
            {
                // Setting the type only stores it; FillAgentForMap and Fill read it on the next
                // load.
                if (coType != value)
                {
                    coType = value;
                }
            }
        }

        public DateTime StartDate
        {
            get { return startDate; }
            set
            {
                // The value is rounded before comparing, so two times on the same day count as no
                // change.
                DateTime temp = value.StartOfDay();
                if (startDate != temp)
                {
                    startDate = temp;
                }
            }
        }

        public DateTime EndDate
        {
            get { return endDate; }
            set
            {
                DateTime temp = value.EndOfDay();
                if (endDate != temp)
                {
                    endDate = temp;
                }
            }
        }

        public AgentCO[] CheckedAgents
        {
            // Returns a copy, so callers can't change the internal list, and an array already
            // taken doesn't follow later fills or check changes.
            get { return checkedAgents.ToArray(); }
        }

        public AgentCO[] UncheckedAgents
        {
            get { return uncheckedAgents.ToArray(); }
        }

        protected override void Fill()
        {
            // Both lists are cleared before the query, so a failed load leaves them empty instead
            // of holding items from the previous fill.
            checkedAgents.Clear();
            uncheckedAgents.Clear();

            try
            {
                DataTable agentForMap = new DataTable();
                FillAgentForMap(agentForMap);
                // Any other type value builds no items.
                switch (coType)
                {
                    case AgentCOType.Contract:
                        FillByContract(agentForMap);
                        break;

                    case AgentCOType.Orders:
                        FillByOrder(agentForMap);
                        break;
                }

                // Every built item starts unchecked, and checkedAgents stays empty until a check
                // flag changes.
                for (int i = 0; i < Count; i++)
                    uncheckedAgents.Add(this[i]);
            }
            catch (Exception ex)
            {
                // Errors are shown and swallowed. Items added before the failure stay in the table
                // but never reach uncheckedAgents, because the loop above is skipped.
                ErrorBox.Show(ex, "Не могу получить список агентов по \"{0}\"",
                    (coType == AgentCOType.Contract) ? "договору" : "заказам");
            }

            // Runs even after a failed load and sorts by the property found under "ФИО агента",
            // ignoring case.
            PropertyDescriptor prop = TypeDescriptor.GetProperties(typeof(AgentCO)).Find("ФИО агента", true);
            ApplySortCore(prop, ListSortDirection.Ascending);
        }

        /// <summary>
        /// Collapses runs of equal agent codes, so it assumes rows arrive grouped by agent: codes
        /// 5,5,7,7,7 give [5,7], but 5,7,5 give [5,7,5].
        /// </summary>
        private List<int> GetAgentsId(DataTable agentForMap)
        {
            List<int> result = new List<int>();
            int prevId = -1;
            for (int i = 0; i < agentForMap.Rows.Count; i++)
            {
                int id = (int)agentForMap.Rows[i]["Код торгового агента"];
                if (id != prevId)
                {
                    result.Add(id);
                    prevId = id;
                }
            }

            return result;
        }

        private void FillByOrder(DataTable agentForMap)
        {
            // An agent's code is removed from this list once its orders are turned into an item,
            // so the codes left at the end are map agents with no orders.
            List<int> allAgentId = GetAgentsId(agentForMap);

            DataTable orders = new DataTable();
            FillOrders(orders);

            // Parallel buffers for the current agent. cId and cDate hold one entry per order,
            // while cPos, cDtTm and indx hold one entry per order that has a GPS time, with indx
            // giving that order's position in cId.
            List<DateTime> cDate = new List<DateTime>();
            List<int> cId = new List<int>();
            List<GeoPoint> cPos = new List<GeoPoint>();
            List<DateTime> cDtTm = new List<DateTime>();
            List<int> indx = new List<int>();

            // -1 means "no agent yet", so an agent code of -1 can't be told apart from the start.
            int prevId = -1;
            for (int i = 0; i < orders.Rows.Count; i++)
            {
                int agentId = (int)orders.Rows[i]["Код торгового агента"];
                // An order counts as having a GPS fix when its record time is not DBNull;
                // Longitude and Latitude are then read as decimal.
                bool haveGPS = !Convert.IsDBNull(orders.Rows[i]["Время записи"]);

                // Rows must be grouped by agent. When the code changes, the buffered orders of the
                // previous agent become one AgentCO and the buffers are emptied.
                if (prevId != -1 && agentId != prevId)
                {
                    Add(new AgentCO(baseTable.GetById(prevId),
                        cId.ToArray(), cDate.ToArray(), cPos.ToArray(), cDtTm.ToArray(), indx.ToArray()));

                    // List.Remove drops only the first matching code; a code missing from the map
                    // list is ignored.
                    allAgentId.Remove(prevId);

                    cId.Clear();
                    cDate.Clear();
                    cPos.Clear();
                    cDtTm.Clear();
                    indx.Clear();
                }
                prevId = agentId;

                cId.Add((int)orders.Rows[i]["Код партнера"]);
                cDate.Add((DateTime)orders.Rows[i]["Дата создания"]);

                if (haveGPS)
                {
                    cPos.Add(new GeoPoint((decimal)orders.Rows[i]["Longitude"], (decimal)orders.Rows[i]["Latitude"]));
                    cDtTm.Add((DateTime)orders.Rows[i]["Время записи"]);
                    // Example: an agent with three orders, where only the second and third have
                    // GPS times, gets a cId of length 3, a cPos of length 2 and an indx of [1, 2].
                    indx.Add(cId.Count - 1);
                }
            }

            // Flushes the last agent, which the loop never closes; with no order rows at all,
            // nothing is added here.
            if (cId.Count != 0)
            {
                Add(new AgentCO(baseTable.GetById(prevId), cId.ToArray(), cDate.ToArray(),
                    cPos.ToArray(), cDtTm.ToArray(), indx.ToArray()));

                allAgentId.Remove(prevId);
            }

            // Map agents with no orders in the range still get an item, with all of its arrays
            // empty.
            for (int i = 0; i < allAgentId.Count; i++)
            {
                Add(new AgentCO(baseTable.GetById(allAgentId[i]), new int[0], new DateTime[0],
                        new GeoPoint[0], new DateTime[0], new int[0]));
            }
        }

        /// <summary>
        /// The date range is passed only as a filter row for this spid; the document procedure gets
        /// empty strings for its own date and filter parameters.
        /// </summary>
        private void FillOrders(DataTable orders)
        {
            using (MarketFilter filter = new MarketFilter(MarketDB, spid))
            {
                string startDT = Utils.DateTimeToString(StartDate);
                string endDT = Utils.DateTimeToString(EndDate);

                filter.Insert("По времени создания исходного документа", 0, null, null, startDT, endDT);
            }

            // Executed for its effect only; no rows are read from it here.
            using (SqlCommand selDoc = MarketDB.CreateSqlCommand("Список_документов", CommandType.StoredProcedure))
            {
                selDoc.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
                selDoc.Parameters.AddWithValue("@spid", spid);
                selDoc.Parameters.AddWithValue("@nach_data", string.Empty);
                selDoc.Parameters.AddWithValue("@kon_data", string.Empty);
                selDoc.Parameters.AddWithValue("@name_type_op", string.Empty);
                selDoc.Parameters.AddWithValue("@order_by", string.Empty);
                selDoc.Parameters.AddWithValue("@Дополнительный_фильтр", string.Empty);
                selDoc.Parameters.AddWithValue("@Ограничение_для_типов_операций", string.Empty);
                selDoc.ExecuteNonQuery();
            }

            // The filter is removed right after the document procedure and before the order list
            // is read.
            using (MarketFilter filter = new MarketFilter(MarketDB, spid))
            {
                filter.Clear("По времени создания исходного документа");
            }

            // This procedure takes only @spid; the date range is not passed to it directly.
            using (SqlCommand selOrder = MarketDB.CreateSqlCommand("RS_Список_заказов_для_карты",
                System.Data.CommandType.StoredProcedure))
            {
                selOrder.Parameters.AddWithValue("@spid", spid);
                using (SqlDataAdapter adapter = MarketDB.CreateAdapter(selOrder))
                {
                    adapter.Fill(orders);
                }
            }
        }

        /// <summary>
        /// Builds one AgentCO per run of equal agent codes from the partner codes in the map rows.
        /// The rows must be grouped by agent, and unlike FillByOrder, agents without rows get no
        /// item.
        /// </summary>
        private void FillByContract(DataTable agentForMap)
        {
            int prevId = -1;

            List<int> cId = new List<int>();

            for (int i = 0; i < agentForMap.Rows.Count; i++)
            {
                int agentId = (int)agentForMap.Rows[i]["Код торгового агента"];
                if (prevId != -1 && agentId != prevId)
                {
                    Add(new AgentCO(baseTable.GetById(prevId), cId.ToArray()));

                    cId.Clear();
                }
                prevId = agentId;

                cId.Add((int)agentForMap.Rows[i]["Код партнера"]);
            }

            // Flushes the final agent; an empty result adds nothing.
            if (cId.Count != 0)
            {
                Add(new AgentCO(baseTable.GetById(prevId), cId.ToArray()));
            }
        }

        private void FillAgentForMap(DataTable agentForMap)
        {
            using (SqlCommand forMapAgent = MarketDB.CreateSqlCommand("RS_Список_агентов_для_карты",
                System.Data.CommandType.StoredProcedure))
            {
                forMapAgent.Parameters.AddWithValue("@spid", spid);
                // 1 requests the contract-based list, and 0 is sent for any other type.
                forMapAgent.Parameters.AddWithValue("@по_договорам", (coType == AgentCOType.Contract) ? 1 : 0);

                using (SqlDataAdapter adapter = MarketDB.CreateAdapter(forMapAgent))
                {
                    adapter.Fill(agentForMap);
                }
            }
        }

        /// <summary>
        /// Moves the item between the checked and unchecked lists before calling the base, so
        /// handlers reached through the base already see the updated lists.
        /// </summary>
        protected override void OnListChanged(ListChangedEventArgs e)
        {
            // Only item changes to the property named "Активный" are handled here; every other
            // change just passes through.
            if (e.ListChangedType == ListChangedType.ItemChanged &&
                e.PropertyDescriptor.Name == "Активный")
            {
                if (this[e.NewIndex].Checked)
                {
                    uncheckedAgents.Remove(this[e.NewIndex]);
                    checkedAgents.Add(this[e.NewIndex]);
                }
                else
                {
                    checkedAgents.Remove(this[e.NewIndex]);
                    uncheckedAgents.Add(this[e.NewIndex]);
                }
            }

            base.OnListChanged(e);
        }

        /// <summary>
        /// Ids with no matching item are skipped, and a null array throws.
        /// </summary>
        public void SetChecked(int[] ids, bool check)
        {
            if (ids == null)
                throw new ArgumentNullException("ids");

            for (int i = 0; i < ids.Length; i++)
            {
                AgentCO agent = GetById(ids[i]);
                if (agent != null)
                {
                    agent.Checked = check;
                }
            }
        }

        public void SetCheck(bool check)
        {
            for (int i = 0; i < Count; i++)
                this[i].Checked = check;
        }

        public void SetCheck()
        {
            SetCheck(true);
        }

        public void ClearCheck()
        {
            SetCheck(false);
        }

        /// <summary>
        /// Walks the table rather than checkedAgents, so the codes come out in the table's current
        /// order.
        /// </summary>
        public int[] GetChecked()
        {
            List<int> ids = new List<int>();

            for (int i = 0; i < Count; i++)
            {
                if (this[i].Checked)
                {
                    ids.Add(this[i].Код_торгового_агента);
                }
            }

            return ids.ToArray();
        }

        private void SendNewRow(int agentIndex, int idClient)
        {
            EventHandler<AgentCoNewRowEventArgs> handler = NewRow;
            if (handler != null)
                handler(this, new AgentCoNewRowEventArgs(CoType, agentIndex, idClient));
        }
    }

    /// <summary>
    /// Payload of the NewRow event, holding the agent type, an index and a client code; all three
    /// are fixed at construction.
    /// </summary>
    public class AgentCoNewRowEventArgs : EventArgs
    {
        public AgentCOType CoType { get; private set; }
        public int AgentIndex { get; private set; }
        public int IdClient { get; private set; }

        public AgentCoNewRowEventArgs(AgentCOType coType, int agentIndex, int idClient)
        {
            CoType = coType;
            AgentIndex = agentIndex;
            IdClient = idClient;
        }
    }
}
