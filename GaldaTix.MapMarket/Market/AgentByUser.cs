/*
 * Represents a sales agent linked to a user, with the agent code passed to the base TableItem and
 * the user code stored here; properties are marked read-only, and the name fields can be set only
 * within the assembly.
 */
using System.ComponentModel;

namespace GaldaTix.MapMarket.Market
{
  /// <summary>
  /// Торговый агент, привязанный к пользователю (его задания CRM - расписание посещений).
  /// </summary>
  public class AgentByUser : TableItem
  {
    internal AgentByUser(int кодТорговогоАгента, int кодПользователя)
      : base(кодТорговогоАгента)
    {
      КодПользователя = кодПользователя;
    }

    [ReadOnly(true)]
    public string Фио_агента { get; internal set; }

    [ReadOnly(true)]
    public string Фамилия { get; internal set; }

    [ReadOnly(true)]
    public string Имя { get; internal set; }

    [ReadOnly(true)]
    public string Отчество { get; internal set; }

    [ReadOnly(true)]
    public int Код_торгового_агента
    {
      // Has no storage of its own; reads Id from TableItem.
      get { return this.Id; }
    }

    /// <summary>
    /// Assigned only in the constructor.
    /// </summary>
    [ReadOnly(true)]
    public int КодПользователя { get; private set; }
  }
}
