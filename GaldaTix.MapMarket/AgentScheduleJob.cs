using System;
using System.Data;

namespace GaldaTix.MapMarket
{
  /// <summary>
  /// Задания в расписании агента
  /// </summary>
  public sealed class AgentScheduleJob
  {
    private readonly bool воскресенье;
    private readonly DateTime воскресеньеВремя;
    private readonly bool вторник;
    private readonly DateTime вторникВремя;
    private readonly DateTime датаИВремяНачала;
    private readonly int кодЗадания;
    private readonly int кодПартнера;
    private readonly int кодРасписание;
    private readonly string наименованиеЗадания;
    private readonly bool одинаковоеВремя;
    private readonly bool понедельник;
    private readonly DateTime понедельникВремя;
    private readonly bool пятница;
    private readonly DateTime пятницаВремя;
    private readonly bool среда;
    private readonly DateTime средаВремя;
    private readonly bool суббота;
    private readonly DateTime субботаВремя;
    private readonly bool четверг;
    private readonly DateTime четвергВремя;

    /// <summary>
    /// Reads one row into an immutable object. Every column must exist and be non-null: a DBNull
    /// cast to int, bool or DateTime throws InvalidCastException.
    /// </summary>
    public AgentScheduleJob(IDataRecord reader)
    {
      кодЗадания = (int) reader["Код задания"];
      // The name is the only column that goes through Utils.SafeCastString rather than a direct
      // cast.
      наименованиеЗадания = Internal.Utils.SafeCastString(reader["Наименование задания"]);
      датаИВремяНачала = (DateTime) reader["Дата и время начала"];
      // The short column names Пн to Вс hold the day flags; the weekday form uses full names such
      // as "Понедельник" instead.
      понедельник = (bool) reader["Пн"];
      вторник = (bool) reader["Вт"];
      среда = (bool) reader["Ср"];
      четверг = (bool) reader["Чт"];
      пятница = (bool) reader["Пт"];
      суббота = (bool) reader["Сб"];
      воскресенье = (bool) reader["Вс"];
      кодПартнера = (int) reader["Код партнера"];
      // All seven times are read even for days whose flag is false, so those columns need a value
      // on every row.
      понедельникВремя = (DateTime) reader["Пн_Время"];
      вторникВремя = (DateTime) reader["Вт_Время"];
      средаВремя = (DateTime) reader["Ср_Время"];
      четвергВремя = (DateTime) reader["Чт_Время"];
      пятницаВремя = (DateTime) reader["Пт_Время"];
      субботаВремя = (DateTime) reader["Сб_Время"];
      воскресеньеВремя = (DateTime) reader["Вс_Время"];
      // This flag is stored as read; the seven per-day times are kept separately whatever its
      // value.
      одинаковоеВремя = (bool) reader["Одинаковое_время"];
      // Several jobs can share one schedule record through this code.
      кодРасписание = (int) reader["Код расписания"];
    }

    /// <summary>
    /// Код записи расписания, которая описывает общие свойства задания.
    /// </summary>
    public int КодРасписание
    {
      get { return кодРасписание; }
    }

    /// <summary>
    /// Признак, что по всем дням одинаковое время
    /// </summary>
    public bool ОдинаковоеВремя
    {
      get { return одинаковоеВремя; }
    }

    /// <summary>
    /// Время посещения в воскресенье
    /// </summary>
    public DateTime ВоскресеньеВремя
    {
      get { return воскресеньеВремя; }
    }

    /// <summary>
    /// Время посещения в субботу
    /// </summary>
    public DateTime СубботаВремя
    {
      get { return субботаВремя; }
    }

    /// <summary>
    /// Время посещения в пятницу
    /// </summary>
    public DateTime ПятницаВремя
    {
      get { return пятницаВремя; }
    }

    /// <summary>
    /// Время посещения в четверг
    /// </summary>
    public DateTime ЧетвергВремя
    {
      get { return четвергВремя; }
    }

    /// <summary>
    /// Время посещения в среду
    /// </summary>
    public DateTime СредаВремя
    {
      get { return средаВремя; }
    }

    /// <summary>
    /// Время посещения во вторник
    /// </summary>
    public DateTime ВторникВремя
    {
      get { return вторникВремя; }
    }

    /// <summary>
    /// Время посещения в понедельник
    /// </summary>
    public DateTime ПонедельникВремя
    {
      get { return понедельникВремя; }
    }

    /// <summary>
    /// Код задания
    /// </summary>
    public int КодЗадания
    {
      get { return кодЗадания; }
    }

    /// <summary>
    /// Наименование задания
    /// </summary>
    public string НаименованиеЗадания
    {
      get { return наименованиеЗадания; }
    }

    /// <summary>
    /// Дата и время начала периода посещения.
    /// </summary>
    public DateTime ДатаИВремяНачала
    {
      get { return датаИВремяНачала; }
    }

    /// <summary>
    /// Признак, что нужно посетить в понедельник
    /// </summary>
    public bool Понедельник
    {
      get { return понедельник; }
    }

    /// <summary>
    /// Признак, что нужно посетить во вторник
    /// </summary>
    public bool Вторник
    {
      get { return вторник; }
    }

    /// <summary>
    /// Признак, что нужно посетить в среду
    /// </summary>
    public bool Среда
    {
      get { return среда; }
    }

    /// <summary>
    /// Признак, что нужно посетить в четверг
    /// </summary>
    public bool Четверг
    {
      get { return четверг; }
    }

    /// <summary>
    /// Признак, что нужно посетить в пятницу
    /// </summary>
    public bool Пятница
    {
      get { return пятница; }
    }

    /// <summary>
    /// Признак, что нужно посетить в субботу
    /// </summary>
    public bool Суббота
    {
      get { return суббота; }
    }

    /// <summary>
    /// Признак, что нужно посетить в воскресенье
    /// </summary>
    public bool Воскресенье
    {
      get { return воскресенье; }
    }

    /// <summary>
    /// Код партнера, для которого задано задание
    /// </summary>
    public int КодПартнера
    {
      get { return кодПартнера; }
    }
  }
}
