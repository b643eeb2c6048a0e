/*
 * Keeps, for one client, a map from agent id to the week-day names on which that agent is
 * scheduled, plus a selected agent (CurrentIdAgent) and an optional week-day filter. The add and
 * remove methods keep each day list free of duplicates and drop an agent once its last day is
 * removed. The Current* properties read the selected agent's list: with no filter they return all
 * of its days, and with a filter they return either that one day or nothing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Collections.ObjectModel;

namespace GaldaTix.MapMarket
{
	/// <summary>
	/// Содержит информацию по агентам и дням недели, 
	/// которые привязаны к определённому клиенту
	/// </summary>
	/// <remarks>
	/// Для одного контрагента может быть меспользовано несколько торговых агенты
	/// </remarks>
	public sealed class MapViewClientItemScheduleAgentData
	{

		#region Методы

		/// <summary>
		/// A new agent first gets an empty list. An existing agent that already has the day is left
		/// unchanged, so a list never holds the same name twice.
		/// </summary>
		public void AddAgentAndWeekDay(int idAgent, string weekDayName)
		{
			List<string> weekDayList;

			if (!agentToDaysMap.TryGetValue(idAgent, out weekDayList))
			{
				weekDayList = new List<string>();
				agentToDaysMap[idAgent] = weekDayList;
			}
			else if (weekDayList.Contains(weekDayName))
			{
				return;
			}

			weekDayList.Add(weekDayName);
		}

		public void RemoveAgent(int idAgent)
		{
			agentToDaysMap.Remove(idAgent);
			// Clears the selection when the removed agent was the selected one.
			if (CurrentIdAgent == idAgent)
			{
				CurrentIdAgent = 0;
			}
		}

		public void RemoveAgentWeekDay(int idAgent, string weekDayName)
		{
			List<string> weekDayList;

			if (!agentToDaysMap.TryGetValue(idAgent, out weekDayList))
			{
				return;
			}

			weekDayList.Remove(weekDayName);

			// Removing the last day also removes the agent, so AgentCount counts only agents with
			// at least one day.
			if (weekDayList.Count == 0)
			{
				RemoveAgent(idAgent);
			}
		}

		/// <summary>
		/// Only the map is cleared; CurrentIdAgent and the week-day filter keep their values.
		/// </summary>
		public void ResetData()
		{
			agentToDaysMap.Clear();
		}

		#endregion

		#region Выборки

		public Dictionary<int, List<string>> AgentToDaysMap
		{
			get { return agentToDaysMap; }
		}

		public string WeekDayFilter
		{
			get { return weekDayFilter; }
		}

		public int AgentCount
		{
			get { return agentToDaysMap.Count; }
		}

		public int CurrentAgentWeekDaysCount
		{
			get
			{
				if (string.IsNullOrEmpty(weekDayFilter))
				{
					List<string> weekDayList;

					if (!agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
					{
						return 0;
					}

					return weekDayList.Count;
				}
				else
				{
					List<string> weekDayList;

					// With a filter the count is 0 or 1. For example, an agent with Monday and
					// Friday gives 1 under the filter Friday and 0 under Sunday.
					if (agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
					{
						if (!weekDayList.Contains(weekDayFilter))
						{
							return 0;
						}

						return 1;
					}

					return 0;
				}
			}
		}

		/// <summary>
		/// The iterator runs lazily, so the map is read when the result is enumerated. It yields
		/// one colour per day from WeekDay.GetWeekDayColor, in the order the days were added.
		/// </summary>
		public IEnumerable<Color> CurrentAgentColors
		{
			get
			{
				if (string.IsNullOrEmpty(weekDayFilter))
				{
					List<string> weekDayList;

					if (agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
					{
						foreach (string weekDayName in weekDayList)
						{
							yield return WeekDay.GetWeekDayColor(weekDayName);
						}
					}
				}
				else
				{
					List<string> weekDayList;

					if (agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
					{
						if (weekDayList.Contains(weekDayFilter))
						{
							yield return WeekDay.GetWeekDayColor(weekDayFilter);
						}
					}
				}
			}
		}


		public ReadOnlyCollection<string> CurrentAgentWeekDays
		{
			get
			{
				if (string.IsNullOrEmpty(weekDayFilter))
				{
					List<string> weekDayList;

					if (!agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
	                {
	                    return new ReadOnlyCollection<string>(new List<string>());
	                }

					// Without a filter this is a read-only wrapper over the live list, so later
					// add and remove calls show through it.
					return weekDayList.AsReadOnly();
				}
				else
				{
					List<string> weekDayList;

					if (agentToDaysMap.TryGetValue(CurrentIdAgent, out weekDayList))
	                {
						if (weekDayList.Contains(weekDayFilter))
						{
							return new List<string>() { weekDayFilter }.AsReadOnly();
						}
	                }

					return new List<string>().AsReadOnly();
				}
			}
		}

		public int CurrentIdAgent { get; set; }

		#endregion

		#region Установки

		/// <summary>
		/// A null or empty name throws. To clear the filter, call ResetWeekDayFilter, because the
		/// Current* properties treat an empty filter as no filter.
		/// </summary>
		public void SetWeekDayFilter(string weekDayName)
		{
			if (string.IsNullOrEmpty(weekDayName))
			{
				throw new ArgumentNullException("weekDayName");
			}

			weekDayFilter = weekDayName;
		}

		public void ResetWeekDayFilter()
		{
			weekDayFilter = string.Empty;
		}

		#endregion

		#region Поля

		private readonly Dictionary<int, List<string>> agentToDaysMap = new Dictionary<int, List<string>>();
		private string weekDayFilter = string.Empty;

		#endregion
	}
}
