using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;

using GaldaTix.Internal;
using GaldaTix.Controls.MapView;

namespace GaldaTix.MapMarket.Track
{
  /// <summary>
  /// Загрузка трека в формате Ozi.
  /// </summary>
  public class OziTrack
  {
    /// <summary>
    /// Строка, начиная с которой идут точки трека.
    /// </summary>
    const int FirstPointLine = 6;

    /// <summary>
    /// Read skips the first FirstPointLine lines without checking them: these five header lines
    /// plus the point-count line.
    /// </summary>
    const string HeaderLine1 = "OziExplorer Track Point File Version 2.1";
    const string HeaderLine2 = "WGS 84";
    const string HeaderLine3 = "Altitude is in Feet";
    const string HeaderLine4 = "Reserved 3";
    /// <summary>
    /// {0} is the line colour as a BGR integer, {1} the file name without its folder.
    /// </summary>
    const string HeaderLine5 = "0,2,{0},{1},0,0,0,8421376";

    // строка-заголовок трека
    //  0      1  ДЗ  2  3  4         5          6     - индексы столбцов
    // 55.948000,97.024300,0,0.000000,39597.45000,17.08.2008,13:48:00
    // (0) - широта
    // (1) - долгота
    // (3) - высота
    // (4) - дата и время в формате OLE
    //     тег (2) = 1, если новый день
    const string DataLine = "{0},{1},{2},0,{3},{4},{5}";

    /// <summary>
    /// Точки трека
    /// </summary>
    private MapViewTrackPoint[] track;

    /// <summary>
    /// Ошибка при чтении/записи.
    /// </summary>
    public System.Exception WriteException { get; private set; }

    /// <summary>
    /// Ошибка при чтении/записи.
    /// </summary>
    public System.Exception ReadException { get; private set; }

    public OziTrack()
    {
    }

    public OziTrack(IList<MapViewTrackPoint> track)
      : this()
    {
      if (track == null)
      {
        throw new System.ArgumentNullException("track");
      }
      // Copies the caller's list so that later additions to or removals from it leave this track
      // unchanged.
      this.track = new MapViewTrackPoint[track.Count];
      track.CopyTo(this.track, 0);
    }

    public MapViewTrackPoint[] Track
    {
      get { return this.track; }
    }

    /// <summary>
    /// Цвет линии трека
    /// </summary>
    public Color LineColor { get; set; }

    /// <summary>
    /// Запись трека в файл.
    /// В случае неуспеха записывает в WriteException.
    /// </summary>
    /// <param name="fileName">Имя файла.</param>
    /// <returns>Результат записи.</returns>
    public bool Write(string fileName)
    {
      if (string.IsNullOrEmpty(fileName))
      {
        throw new System.ArgumentNullException("fileName");
      }

      FileStream strm = null;

      try
      {
        // FileMode.Create truncates an existing file of the same name.
        strm = new FileStream(fileName, FileMode.Create,
          FileAccess.ReadWrite, FileShare.Read);

        // Code page 1251 writes the file name and the culture-formatted date text in Windows
        // Cyrillic encoding.
        using (StreamWriter writer = new StreamWriter(strm, Encoding.GetEncoding(1251)))
        {
          writer.WriteLine(HeaderLine1);
          writer.WriteLine(HeaderLine2);
          writer.WriteLine(HeaderLine3);
          writer.WriteLine(HeaderLine4);
          writer.WriteLine(HeaderLine5,
            ParseUtils.FormatInt(LineColor.ToBgr()),
            Path.GetFileName(fileName));

          // Read ignores this count and takes every line from FirstPointLine onward.
          writer.WriteLine(ParseUtils.FormatInt(this.track.Length));

          // MinValue marks the first point as a new day unless its own date is DateTime.MinValue.
          var prevDate = System.DateTime.MinValue;

          for (int i = 0; i < this.track.Length; i++)
          {
            var date = this.track[i].Time;

            // Points at 23:59 and 00:01 on the next day give 0 then 1; two points on the same date
            // give 1 then 0.
            var isNewDay = date.Date != prevDate;

            // Only columns 0, 1 and 4 are read back; the short date and time use the current
            // culture and local time.
            writer.WriteLine(DataLine,
              ParseUtils.FormatDecimal(this.track[i].GeoPoint.Lat, "0.0000000"),
              ParseUtils.FormatDecimal(this.track[i].GeoPoint.Long, "0.0000000"),
              isNewDay ? '1' : '0',
              ParseUtils.FormatDouble(this.track[i].Time.ToUniversalTime().ToOADate()),
              this.track[i].Time.ToShortDateString(),
              this.track[i].Time.ToShortTimeString());

            // Only the date part is kept, so points at different times on one day compare equal.
            prevDate = this.track[i].Time.Date;
          }

          writer.Close();
        }
      }
      catch (System.Exception ex)
      {
        // try надо. Иначе затираем ошибку, которая вывалилась из writer.
        this.WriteException = ex;

        // strm is still null when the FileStream constructor itself threw.
        try { if (strm != null) strm.Close(); }
        catch { };

        return false;
      }

      return true;
    }

    /// <summary>
    /// Чтение трека из файла.
    /// В случае неуспеха записывает в ReadException.
    /// </summary>
    /// <param name="fileName">Имя файла.</param>
    /// <returns>Результат чтения.</returns>
    public bool Read(string fileName)
    {
      if (string.IsNullOrEmpty(fileName))
      {
        throw new System.ArgumentNullException("fileName");
      }

      // Cleared so that an error from an earlier call is not reported after a successful read.
      this.ReadException = null;

      string[] lines;

      try
      {
        lines = File.ReadAllLines(fileName);
      }
      catch (System.Exception ex)
      {
        this.ReadException = ex;
        return false;
      }

      List<MapViewTrackPoint> pointsList = new List<MapViewTrackPoint>();

      // A file with FirstPointLine lines or fewer gives an empty track and still returns true.
      for (int i = FirstPointLine; i < lines.Length; i++)
      {
        MapViewTrackPoint trackPoint;

        try
        {
          trackPoint = ParseLine(lines[i]);
        }
        catch (System.Exception ex)
        {
          // One bad line aborts the whole read, and Track keeps its previous value because it is
          // assigned only after the loop.
          this.ReadException = ex;
          return false;
        }

        pointsList.Add(trackPoint);
      }

      this.track = pointsList.ToArray();

      return true;
    }

    /// <summary>
    /// Разбор одной строки трека.
    /// </summary>
    /// <param name="line">Строка трека.</param>
    /// <returns>Точка трека.</returns>
    private static MapViewTrackPoint ParseLine(string line)
    {
      decimal longitude, latitude;

      // At least five comma-separated fields are needed; a shorter line throws from the indexer,
      // and Read catches it.
      var tokens = line.Split(',');

      if (tokens.Length == 0)
      {
        throw new System.Exception("Пустая строка");
      }

      if (!ParseUtils.ParseDecimal(tokens[0], out latitude))
      {
        throw new System.Exception("Не правильная широта");
      }

      if (!ParseUtils.ParseDecimal(tokens[1], out longitude))
      {
        throw new System.Exception("Не правильная долгота");
      }

      // В файле записана дата в формате OLE в utc, надо перевести в локальное время
      double date;

      if (!ParseUtils.ParseDouble(tokens[4], out date))
      {
        throw new System.Exception("Не правильная дата");
      }

      var pointTime = System.DateTime.FromOADate(date).ToLocalTime();

      // GeoPoint takes longitude first, the reverse of the file's column order.
      return new MapViewTrackPoint(pointTime, new GeoPoint(longitude, latitude));
    }
  }
}
