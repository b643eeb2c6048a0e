/*
 * Loads the agent-to-user links into this table. Each row of the SelectAgentByUser query becomes
 * an AgentByUser built from the agent and user codes, with its name fields set between BeginInit
 * and EndInit. Any failure is shown in an error box and is not rethrown.
 */
using System.Data;
using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Market
{
	/// <summary>
	/// Таблица представлений "Привязка агента к пользователю"
	/// </summary>
	public sealed class AgenByUserTable : Table<AgentByUser>
	{
		#region **  Constructor  **

		public AgenByUserTable(MarketDB marketDb, string name)
			: base(marketDb, name)
		{
		}

		#endregion

		#region *** Protected members ***

		protected override void Fill()
		{
			try
			{
				DataTable tbl = MarketDB.Fill(MarketSqlString.SelectAgentByUser);
				for (int i = 0; i < tbl.Rows.Count; i++)
				{
					AgentByUser agentByUser = new AgentByUser((int)tbl.Rows[i]["Код торгового агента"], (int)tbl.Rows[i]["Код пользователя"]);
					agentByUser.BeginInit();
					// ФИО is cast directly, so a DBNull there throws and stops the loop, while
					// rows already added stay in the table. The name parts go through
					// Utils.SafeCastString.
					agentByUser.Фио_агента = (string)tbl.Rows[i]["ФИО"];
					agentByUser.Фамилия = Utils.SafeCastString(tbl.Rows[i]["Фамилия"]);
					agentByUser.Имя = Utils.SafeCastString(tbl.Rows[i]["Имя"]);
					agentByUser.Отчество = Utils.SafeCastString(tbl.Rows[i]["Отчество"]);
					agentByUser.EndInit();
					this.Add(agentByUser);
				}
			}
			catch (System.Exception e)
			{
				ErrorBox.Show(e, "Не могу получить таблицу \"Торговых агентов\"");
			}
		}

		#endregion **  Protected members  **
	}
}
