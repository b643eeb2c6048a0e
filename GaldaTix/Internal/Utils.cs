using System;
using System.Drawing;
using System.Text;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Некоторые утилиты для работы с приложением.
    /// </summary>
    public static class Utils
    {
        #region Format latitude and longitude values

        /// <summary>
        /// Convert degrees to degrees minutes.
        /// </summary>
        public static void DegreesToDegreesMinutes(float value, out int degrees, out float minutes, out float sign)
        {
            // The sign is kept apart so degrees and minutes are both computed on the absolute
            // value. Example: -37.5 gives sign -1, degrees 37, minutes 30.
            sign = Math.Sign(value);
            degrees = (int)Math.Floor(sign < 0 ? -value : value);
            minutes = (((sign * value) - degrees) * 60);
        }

        /// <summary>
        /// Convert degrees minutes to degrees.
        /// </summary>
        public static float DegreesMinutesToDegrees(int degrees, float minutes, float sign)
        {
            // Inverse of DegreesToDegreesMinutes: (37 + 30/60) * -1 = -37.5.
            return ((float)degrees + (minutes / 60f)) * sign;
        }

        /// <summary>
        /// Converts the sign of a floating-point number with correspondens by DegreesType to a single character
        /// representing a single hemispher.
        /// </summary>
        public static char SignToChar(DegreesType type, float sign)
        {
            // A sign of 0 (the equator or the prime meridian) maps to N or E.
            switch (type)
            {
                case DegreesType.Longitude: return (sign < 0 ? 'W' : 'E');
                case DegreesType.Latitude: return (sign < 0 ? 'S' : 'N');
                default: throw new Exception("Неизвестное значение enum DegreesType");
            }
        }

        /// <summary>
        /// Converts a single character representing a single hemisphere to the sign of a floating-point number
        /// with correspondens by DegreesType.
        /// </summary>
        public static float CharToSign(DegreesType type, char c)
        {
            // Lower-case letters are accepted.
            c = Char.ToUpper(c);

            if (c != 'E' && c != 'W' && c != 'N' && c != 'S')
                throw new Exception(String.Format("Не известный символ {0}", c));

            switch (type)
            {
                // For longitude 'W' gives -1 and 'E' gives +1, matching SignToChar, so the two
                // round-trip for longitude.
                case DegreesType.Longitude:
                    if (c == 'W') return -1f;
                    else if (c == 'E') return 1f;
                    else break;
                case DegreesType.Latitude:
                    if (c == 'S') return -1f;
                    else if (c == 'N') return 1f;
                    else break;
            }

            // Reached when the letter belongs to the other axis, such as 'N' for longitude.
            throw new Exception(String.Format("Несовместимые значения type: {0} c: {1}", type, c));
        }

        /// <summary>
        /// Convert angle(Latitude/Longitude) to string.
        /// </summary>
        public static string DegreesToString(DegreesType type, float value)
        {
            int degrees;
            float minutes, sign;
            Utils.DegreesToDegreesMinutes(value, out degrees, out minutes, out sign);

            // Always shows four decimal places of minutes, for example "37° 30.0000 S".
            return String.Format("{0}° {1:0.0000} {2}", degrees, Math.Round(minutes, 5), Utils.SignToChar(type, sign));
        }
        #endregion

        /// <summary>
        /// Gets the center coordinates of the rectangle.
        /// </summary>
        /// <param name="rectangle">A rectangle.</param>
        public static Point CenterRectangle(this Rectangle rectangle)
        {
            // Integer division rounds a width of 5 down to 2.
            return new Point(rectangle.Left + (rectangle.Width / 2), rectangle.Top + (rectangle.Height / 2));
        }

        /// <summary>
        /// Gets the center coordinates of the rectangle.
        /// </summary>
        /// <param name="rectangle">A rectangle.</param>
        public static PointF CenterRectangle(this RectangleF rectangle)
        {
            return new PointF(rectangle.Left + (rectangle.Width / 2), rectangle.Top + (rectangle.Height / 2));
        }

        public static Color Darker(Color color, float percent)
        {
            return System.Windows.Forms.ControlPaint.Dark(color, percent);
        }

        public static Color Lighter(Color color, float percent)
        {
            return System.Windows.Forms.ControlPaint.Light(color, percent);
        }

        public static Color Invert(Color color)
        {
            // int.MaxValue minus the ARGB value is masked to 24 bits, so alpha becomes 0 and the
            // result is fully transparent.
            return Color.FromArgb(int.MaxValue - color.ToArgb() & 0xffffff);
        }

        public static string DateTimeToString(DateTime dateTime)
        {
            return dateTime.ToString("dd.MM.yy HH:mm:ss");
        }

        /// <summary>
        /// When onlyDate is false only the time is returned; when it is true only the date.
        /// </summary>
        public static string DateTimeToString(DateTime dateTime, bool onlyDate)
        {
            if (!onlyDate)
                return dateTime.ToString("HH:mm:ss");
            return dateTime.ToString("dd.MM.yy");
        }

        /// <summary>
        /// Parts are not zero-padded: 2024-03-05 09:04:07 gives "2024-3-5 9:4:7".
        /// </summary>
        public static string DateTimeToYYYYMMDDString(DateTime dt, string dateSeparator)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(dt.Year).Append(dateSeparator).Append(dt.Month).Append(dateSeparator).Append(dt.Day).Append(' ');
            sb.Append(dt.Hour).Append(':').Append(dt.Minute).Append(':').Append(dt.Second);
            return sb.ToString();
        }

        /// <summary>
        /// Makes a DateTime value representing the start time of the specified day.
        /// </summary>
        /// <param name="dateTime">The DateTime value to be used to determine the day.</param>
        public static DateTime StartOfDay(this DateTime dateTime)
        {
            return dateTime.Date;
        }

        /// <summary>
        /// Makes a DateTime value representing the end time of the specified day.
        /// </summary>
        /// <param name="dateTime">The DateTime value to be used to determine the day.</param>
        public static DateTime EndOfDay(this DateTime dateTime)
        {
            // The last millisecond of the day with the same Kind; ticks below the millisecond are
            // not included.
            return new DateTime(dateTime.Year, dateTime.Month, dateTime.Day, 23, 59, 59, 999, dateTime.Kind);
        }

        public static string TrackLengthToString(this double trackLength)
        {
            // Values up to and including 1000 stay in metres; 1500 gives "1.50 км" in a culture
            // that uses '.'.
            bool hasUnit = trackLength > 1000;
            if (hasUnit)
                trackLength /= 1000;

            return String.Format("{0:F02} {1}", trackLength, hasUnit ? "км" : "м");

        }

        public static string SpeedToString(this double speed)
        {
            return speed.ToString("F02");
        }

        /// <summary>
        /// COLORREF order (0x00BBGGRR) as GDI expects; alpha is dropped.
        /// </summary>
        public static int ToBgr(this Color color)
        {
            return (int)(((color.B << 16) | (color.G << 8) | color.R) & 0xFFFFFFFF);
        }

        public static Double Distance(decimal Lat1, decimal Lon1, decimal Lat2, decimal Lon2)
        {
            return Distance((double)Lat1, (double)Lon1, (double)Lat2, (double)Lon2);
        }

        /// <summary>
        /// Haversine formula on a sphere with the equatorial radius of WGS84; returns metres.
        /// Negating both longitudes does not change the distance.
        /// </summary>
        public static Double Distance(Double Lat1, Double Lon1, Double Lat2, Double Lon2)
        {
            // Degrees to radians: 2π/360 = π/180.
            Double lat1 = (Math.PI * 2.0) * Lat1 / 360.0;
            Double lon1 = (Math.PI * 2.0) * Lon1 / 360.0;
            Double lat2 = (Math.PI * 2.0) * Lat2 / 360.0;
            Double lon2 = (Math.PI * 2.0) * Lon2 / 360.0;
            lon1 = -lon1;
            lon2 = -lon2;

            Double distance =
              2.0 * Math.Asin(
                Math.Sqrt(
                  Math.Sin((lat1 - lat2) / 2.0) * Math.Sin((lat1 - lat2) / 2.0) +
                  Math.Cos(lat1) * Math.Cos(lat2)
                  * (Math.Sin((lon1 - lon2) / 2.0) * Math.Sin((lon1 - lon2) / 2.0))));
            distance *= (6378137.0); // Радиус Земли
            return distance;
        }

        #region Safe

        /// <summary>
        /// Преобразует объект в строку. Если объект равен <see cref="DBNull"/>, то возвращается <see langword="null"/>.
        /// </summary>
        /// <param name="value">Объект.</param>
        /// <returns>Полученное строковое значение.</returns>
        public static string SafeCastString(object value)
        {
            // A null value also returns null, because the string cast of null succeeds; a value of
            // any other type throws InvalidCastException.
            return DBNull.Value.Equals(value) ? null : (string)value;
        }

        /// <summary>
        /// Преобразует объект типа Integer в объект класса Color. 
        /// Если объект равен <see cref="DBNull"/>, то возвращается <see cref="Color.White"/>.
        /// </summary>
        /// <param name="value">Объект.</param>
        /// <returns>Полученный цвет.</returns>
        public static Color SafeCastColor(object value)
        {
            // The int is read as ARGB, so an alpha byte of 0 gives a transparent color.
            return DBNull.Value.Equals(value) ? Color.White : Color.FromArgb((int)value);
        }

        ///<summary>
        ///Преобразует объект в int. Если объект равен <see cref="DBNull"/>, то возвращается ноль.
        ///</summary>
        ///<param name="value">Объект.</param>
        ///<returns>Полученный number.</returns>
        public static int SafeCastInt(object value)
        {
            return SafeCastInt(value, 0);
        }

        ///<summary>
        ///Преобразует объект в int. Если объект равен <see cref="DBNull"/>, 
        ///то возвращается defaultValue.
        ///</summary>
        ///<param name="value">Объект.</param>
        ///<param name="defaultValue">Значение по умолчанию.</param>
        ///<returns>Полученный number or default(int).</returns>
        public static int SafeCastInt(object value, Int32 defaultValue)
        {
            // The unboxing cast needs a boxed int exactly; a long or short value throws
            // InvalidCastException.
            return DBNull.Value.Equals(value) ? defaultValue : (int)value;
        }

        /// <summary>
        /// Преобразует объект в decimal. Если объект равен <see cref="DBNull"/>, 
        /// то возвращается defaultValue.
        /// </summary>
        /// <param name="value">Объект.</param>
        /// <param name="defaultValue">Значение по умолчанию.</param>
        /// <returns>Полученный number or defaultValue.</returns>
        public static decimal SafeCastDecimal(object value, decimal defaultValue)
        {
            // The unboxing cast needs a boxed decimal; a double value throws.
            return DBNull.Value.Equals(value) ? defaultValue : (decimal)value;
        }

        /// <summary>
        /// <see cref="SafeCastDecimal(Object, Decimal)"/>.
        /// </summary>
        public static decimal SafeCastDecimal(object value)
        {
            return SafeCastDecimal(value, 0m);
        }

        #endregion
    }
}
