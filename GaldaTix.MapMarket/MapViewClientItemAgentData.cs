using System;
using System.Collections.Generic;
using System.Drawing;

namespace GaldaTix.MapMarket
{
  /// <summary>
  /// Информация о торговых агентах
  /// </summary>
  public sealed class MapViewClientItemAgentData
  {
    /// <summary>
    /// Id торгового агента / количество в ней записей
    /// </summary>
    private readonly Dictionary<int, int> agent = new Dictionary<int, int>();

    /// <summary>
    /// Список id торговых агентов
    /// </summary>
    private readonly List<int> agentIds = new List<int>();

    /// <summary>
    /// Список цветов торговых агентов
    /// </summary>
    private readonly List<int> colors = new List<int>();

    /// <summary>
    /// Количество торговых агентов
    /// </summary>
    public int AgentCount { get { return agent.Count; } }

    /// <summary>
    /// Цвета торговых агентов
    /// </summary>
    public int[] AgentsColor { get { return colors.ToArray(); } }

    /// <summary>
    /// Добавить торгового агента
    /// </summary>
    /// <param name="agentId">Id торгового агента</param>
    /// <param name="agentColor">Цвет торгового агента</param>
    public void AddAgents(int agentId, Color agentColor)
    {
      // agentIds and colors are parallel lists: one index holds an agent and its colour, so they
      // are only added to and cleared together.
      if (!agentIds.Contains(agentId))
      {
        agentIds.Add(agentId);
        // A repeat call for a known agent keeps the first colour; ChangeColor replaces it.
        colors.Add(agentColor.ToArgb());
      }

      int count;
      // agent counts how many times each id was added; AgentCount is the number of distinct ids,
      // not the sum of those counts.
      if (agent.TryGetValue(agentId, out count))
      {
        agent[agentId] = count + 1;
        return;
      }

      agent[agentId] = 1;
    }

    /// <summary>
    /// Изменить цвет торгового агента
    /// </summary>
    /// <param name="agentId">Id торгового агента</param>
    /// <param name="agentColor">Цвет торгового агента</param>
    public void ChangeColor(int agentId, Color agentColor)
    {
      int index = agentIds.FindIndex(x => x == agentId);
      // An unknown id is ignored without error.
      if (index == -1)
      {
        return;
      }

      colors[index] = agentColor.ToArgb();
    }

    /// <summary>
    /// Сбросить данные по торговых агентах
    /// </summary>
    public void ResetData()
    {
      agent.Clear();
      agentIds.Clear();
      colors.Clear();
    }

    /// <summary>
    /// Содержит ли вещь такого торгового агента
    /// </summary>
    /// <param name="agentId">Id торгового агента</param>
    /// <returns>
    /// true - если вещь содержит торгового агента
    /// false - если вещь не содержит торгового агента
    /// </returns>
    public bool ContainsAgent(int agentId)
    {
      return agentIds.Contains(agentId);
    }
  }
}
