/*
 * Writes a route as a text file in the format named by the header constants. The constructor keeps
 * the description, with null turned into an empty string, and stores the point sequence as given.
 * Write enumerates that sequence each time it is called. It writes three header lines, then one W
 * line per point with its name, latitude and longitude.
 */
using System;
using System.Collections.Generic;
using System.IO;

using GaldaTix.Internal;

namespace GaldaTix.MapMarket.Track
{
    /// <summary>
    /// Описывает маршрут OziExplorer.
    /// </summary>
    public sealed class OziRoute
    {
        #region Константы
        private const String HeaderLine1 = "H1,OziExplorer CE Route2 File Version 1.0";
        private const String HeaderLine2 = "H2,WGS 84";
        /// <summary>
        /// {0} takes the description, so an empty description gives "H3,,,0".
        /// </summary>
        private const String HeaderLine3 = "H3,{0},,0";
        /// <summary>
        /// The fields are name, latitude, then longitude; the trailing 0 is fixed.
        /// </summary>
        private const String PointLine= "W,{0},{1},{2},0";
        #endregion

        #region Поля
        private readonly String desciption;
        private readonly IEnumerable<OziRoutePoint> points;
        #endregion

        #region Конструктор
        /// <summary>
        /// Конструктор класса <see cref="GaldaTix.MapMarket.Track.OziRoute"/>.
        /// </summary>
        /// <param name="desciption">Описание маршрута.</param>
        /// <param name="points">Точки маршрута.</param>
        /// <exception cref="ArgumentNullException">
        /// <paramref name="points"/> равно null.
        /// </exception>
        public OziRoute(String desciption, IEnumerable<OziRoutePoint> points)
        {
            // Only points is checked here; a null description is accepted and becomes empty.
            if (points == null)
            {
                throw new ArgumentNullException("points");
            }

            this.desciption = desciption ?? String.Empty;
            this.points = points;
        }
        #endregion

        #region Методы

        /// <summary>
        /// Записывает файл маршрута.
        /// </summary>
        /// <param name="fileName">Имя файла.</param>
        /// <exception cref="ArgumentNullException">fileName равно null или является пустой строкой ("").</exception>
        public void Write(String fileName)
        {
            // An empty name throws ArgumentNullException as well, not ArgumentException.
            if (String.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }

            // FileMode.Create replaces an existing file, and FileShare.Read lets other processes
            // read it while it is being written.
            using (var stream = new FileStream(fileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read))
            using (var w = new StreamWriter(stream, OziUtils.OziEncoding))
            {
                w.WriteLine(HeaderLine1);
                w.WriteLine(HeaderLine2);
                // The description and the point names pass through OziUtils.RemoveComma before
                // they are placed in comma-separated fields.
                w.WriteLine(HeaderLine3, OziUtils.RemoveComma(desciption));
                foreach(var point in points)
                {
                    // Latitude and longitude are formatted by ParseUtils.FormatDecimal with the
                    // pattern 0.0000000.
                    w.WriteLine(PointLine, OziUtils.RemoveComma(point.Name),
                        ParseUtils.FormatDecimal(point.Point.Lat, "0.0000000"),
                        ParseUtils.FormatDecimal(point.Point.Long, "0.0000000"));
                }
            }
        }
        #endregion
    }
}
