using System;

namespace GaldaTix.MapMarket
{
  /// <summary>
  /// Информация о карте
  /// </summary>
  [Serializable()]
  public struct MapFileInfo
  {
    private bool active;

    private string fileName;

    private int order;

    public MapFileInfo(int order, string fileName, bool active)
    {
      this.order = order;
      this.fileName = fileName;
      this.active = active;
    }

    /// <summary>
    /// Порядок печати карты
    /// </summary>
    public int Order
    {
      get { return this.order; }
      set { this.order = value; }
    }

    /// <summary>
    /// Имя карты на диске
    /// </summary>
    public string FileName
    {
      get { return this.fileName; }
      set { this.fileName = value; }
    }

    /// <summary>
    /// Активность подложки
    /// </summary>
    public bool Active
    {
      get { return this.active; }
      set { this.active = value; }
    }

    /// <summary>
    /// Сравнение
    /// </summary>
    /// <param name="a">Сравниваемый объект</param>
    /// <param name="b">Сравниваемый объект</param>
    /// <returns>
    /// true - объекты равны
    /// false - объекты не равны
    /// </returns>
    public static bool operator ==(MapFileInfo a, MapFileInfo b)
    {
      // File names compare case-sensitively, so paths that differ only in letter case are unequal.
      return a.order == b.order && a.fileName == b.fileName && a.active == b.active;
    }

    public static bool operator !=(MapFileInfo a, MapFileInfo b)
    {
      return !(a == b);
    }

    public override bool Equals(object obj)
    {
      // The type check rejects other boxed types before the unboxing cast, which would otherwise
      // throw.
      if (obj == null || GetType() != obj.GetType()) return false;

      MapFileInfo info = (MapFileInfo)obj;
      return this == info;
    }

    public override int GetHashCode()
    {
      // Uses the same three fields as ==, so equal values hash alike; a null file name contributes
      // 0.
      return order.GetHashCode() ^ (fileName != null ? fileName.GetHashCode() : 0) ^ active.GetHashCode();
    }

    public override string ToString()
    {
      return "{Order=" + order + ", FileName=" + fileName + ", Active=" + active + "}";
    }
  }
}
