/*
 * Holds a sales agent's read-only name fields and a colour on top of TableItem, whose Id serves as
 * the agent code. Only the colour raises PropertyChanged. The constructor and setters are
 * internal, so only this assembly creates and fills agents.
 */
using System.Drawing;
using GaldaTix.Internal;
using System.ComponentModel;

namespace GaldaTix.MapMarket.Market
{
  /// <summary>
  /// Торговый агент.
  /// </summary>
  public class Agent : TableItem
  {
    private Color цвет;

    /// <summary>
    /// Инициализация нового экземпляра агента.
    /// </summary>
    /// <param name="id">Код торгового агента</param>
    internal Agent(int id)
      : base(id)
    {
    }

    [DisplayName("ФИО агента")]
    [ReadOnly(true)]
    public string Фио_агента { get; internal set; }

    [ReadOnly(true)]
    public string Фамилия { get; internal set; }

    [ReadOnly(true)]
    public string Имя { get; internal set; }

    [ReadOnly(true)]
    public string Отчество { get;  internal set; }

    /// <summary>
    /// Код агента
    /// </summary>
    [ReadOnly(true)]
    [DisplayName("Код торгового агента")]
    public int Код_торгового_агента
    {
      get { return this.Id; }
    }

    /// <summary>
    /// Цвет агента
    /// </summary>
    public Color Цвет
    {
      get { return this.цвет; }
      internal set
      {
        // Assigning the same colour does nothing, so listeners are notified only on a real change,
        // and not at all between BeginInit and EndInit.
        if (value == this.цвет)
          return;

        this.цвет = value;
        this.NotifyPropertyChanged("Цвет");
      }
    }
  }
}
