/*
 * Loads the sales agents from the database into Agent items and writes an agent's color back to
 * the database whenever it changes in the table. Fill builds one Agent per row of the agent query,
 * and OnListChanged answers item changes of the "Цвет" property with an update statement.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
    public class AgentTable : Table<Agent>
    {
        public AgentTable(MarketDB marketDb, string name)
            : base(marketDb, name)
        {
        }

        protected override void Fill()
        {
            try
            {
                // A failure on any row stops the loop. Rows already added stay in the table, and
                // the error is shown, not rethrown.
                DataTable agents = MarketDB.Fill(MarketSqlString.AgentQuery);

                for (int i = 0; i < agents.Rows.Count; i++)
                {
                    var agent = new Agent((int)agents.Rows[i]["Код торгового агента"]);
                    // Values are set between BeginInit and EndInit. The name parts and the color
                    // go through the SafeCast helpers, while "Фио агента" is cast directly.
                    agent.BeginInit();
                    agent.Фио_агента = (string)agents.Rows[i]["Фио агента"];
                    agent.Фамилия = Utils.SafeCastString(agents.Rows[i]["Фамилия"]);
                    agent.Имя = Utils.SafeCastString(agents.Rows[i]["Имя"]);
                    agent.Отчество = Utils.SafeCastString(agents.Rows[i]["Отчество"]);
                    agent.Цвет = Utils.SafeCastColor(agents.Rows[i]["Цвет"]);
                    agent.EndInit();
                    
                    Add(agent);
                }
            }
            catch (Exception ex)
            {
                ErrorBox.Show(ex, "Не могу получить таблицу \"Торговых агентов\"");
            }
        }

        protected override void OnListChanged(ListChangedEventArgs e)
        {
            // Base listeners are notified before the database update, so they see the new color
            // even if saving it fails.
            base.OnListChanged(e);

            if (e.ListChangedType != ListChangedType.ItemChanged ||
                e.PropertyDescriptor.DisplayName != "Цвет")
                return;

            Agent item = this[e.NewIndex];

            try
            {
                using (SqlCommand updAgentColor = MarketDB.CreateSqlCommand(
                    string.Format(MarketSqlString.AgentColorUpdate, item.Код_торгового_агента, item.Цвет.ToArgb())))
                {
                    updAgentColor.ExecuteNonQuery();
                }
            }
            catch (Exception ex)
            {
                // On failure the item keeps its new color in memory, and only a message is shown.
                ErrorBox.Show(ex, "Не могу изменить цвет для агента {0}", item.Фио_агента);
            }
        }
    }
}
