using System;
using System.Globalization;

namespace GaldaTix.Text
{
    /// <summary>
    /// Форматирование значений.
    /// </summary>
    public static class Formating
    {
        /// <summary>
        /// A culture-neutral decimal point, so the output does not depend on the regional settings
        /// of the machine.
        /// </summary>
        private static readonly NumberFormatInfo DefaultNumberFormatInfo;

        static Formating()
        {
            DefaultNumberFormatInfo = new NumberFormatInfo();
            DefaultNumberFormatInfo.NumberDecimalSeparator = ".";
        }

        #region Decimal

        /// <summary>
        /// Преобразует десятичное значение в равносильное представление строки.
        /// </summary>
        /// <param name="value">Десятичное значение.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Decimal(decimal value)
        {
            return value.ToString(DefaultNumberFormatInfo);
        }

        /// <summary>
        /// Преобразует десятичное значение в равносильное представление строки.
        /// </summary>
        /// <param name="value">Десятичное значение.</param>
        /// <param name="format">Формат.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Decimal(decimal value, string format)
        {
            // Without a NumberFormatInfo the current culture applies, so the decimal separator can
            // differ from the overload that takes only a value.
            return value.ToString(format);
        }

        /// <summary>
        /// Преобразует десятичное значение в равносильное представление строки, используя 
        /// заданную культуру.
        /// </summary>
        /// <param name="value">Десятичное значение.</param>
        /// <param name="nfi">Определяет формат номера для конкретной культуры.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Decimal(decimal value, NumberFormatInfo nfi)
        {
            if (nfi == null) throw new ArgumentNullException("nfi");
            return value.ToString(nfi);
        }

        /// <summary>
        /// Преобразует десятичное значение в равносильное представление строки, используя 
        /// заданные формат и культуру.
        /// </summary>
        /// <param name="value">Десятичное значение.</param>
        /// <param name="format">Числовый формат.</param>
        /// <param name="nfi">Определяет формат номера для конкретной культуры.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Decimal(decimal value, string format, NumberFormatInfo nfi)
        {
            if (nfi == null) throw new ArgumentNullException("nfi");
            return value.ToString(format, nfi);
        }

        #endregion

        #region Double

        /// <summary>
        /// Преобразует число двойной точности в равносильное представление строки.
        /// </summary>
        /// <param name="value">Число двойной точности с плавающей точкой.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Double(double value)
        {
            return value.ToString(DefaultNumberFormatInfo);
        }

        /// <summary>
        /// Преобразует число двойной точности в равносильное представление строки.
        /// </summary>
        /// <param name="value">Число двойной точности с плавающей точкой.</param>
        /// <param name="format">Формат.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Double(double value, string format)
        {
            // Uses the current culture, unlike Double(value), which always writes '.'.
            return value.ToString(format);
        }

        /// <summary>
        /// Преобразует число двойной точности в равносильное представление строки, используя 
        /// заданную культуру.
        /// </summary>
        /// <param name="value">Число двойной точности с плавающей точкой.</param>
        /// <param name="nfi">Определяет формат номера для конкретной культуры.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Double(double value, NumberFormatInfo nfi)
        {
            if (nfi == null) throw new ArgumentNullException("nfi");
            return value.ToString(nfi);
        }

        /// <summary>
        /// Преобразует число двойной точности в равносильное представление строки, используя 
        /// заданные формат и культуру.
        /// </summary>
        /// <param name="value">Число двойной точности с плавающей точкой.</param>
        /// <param name="format">Числовый формат.</param>
        /// <param name="nfi">Определяет формат номера для конкретной культуры.</param>
        /// <returns>Результат преобразования.</returns>
        public static string Double(double value, string format, NumberFormatInfo nfi)
        {
            if (nfi == null) throw new ArgumentNullException("nfi");
            return value.ToString(format, nfi);
        }

        #endregion

        #region DateTime

        /// <summary>
        /// Преобразует значение даты и времени в равносильное представление строки.
        /// </summary>
        /// <param name="value">ДАТА и ВРЕМЯ.</param>
        /// <param name="dateFormat">Формат даты.</param>
        /// <param name="dateSeparator">Символ разделителя.</param>
        /// <returns>Результат преобразования.</returns>
        public static string DateTime(System.DateTime value, DateTimeFormat dateFormat, string dateSeparator)
        {
            switch (dateFormat)
            {
                // Two-digit year through Year % 100: 2024-03-05 with separator "." gives
                // "05.03.24".
                case DateTimeFormat.ddMMyy:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D2}", dateSeparator, value.Day, value.Month, value.Year % 100);
                case DateTimeFormat.MMddyyyy:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D4}", dateSeparator, value.Month, value.Day, value.Year);
                case DateTimeFormat.yyyyMMdd:
                    return string.Format("{1:D4}{0}{2:D2}{0}{3:D2}", dateSeparator, value.Year, value.Month, value.Day);
                // Time-only formats ignore dateSeparator and always use ':'.
                case DateTimeFormat.HHmmss:
                    return string.Format("{0:D2}:{1:D2}:{2:D2}", value.Hour, value.Minute, value.Second);
                case DateTimeFormat.HHmmssfff:
                    return string.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", value.Hour, value.Minute, value.Second, value.Millisecond);
                case DateTimeFormat.ddMMyy_HHmmss:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Day, value.Month, value.Year % 100, value.Hour, value.Minute, value.Second);
                case DateTimeFormat.ddMMyy_HHmmssfff:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Day, value.Month, value.Year % 100, value.Hour, value.Minute, value.Second, value.Millisecond);
                case DateTimeFormat.MMddyyyy_HHmmss:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Month, value.Day, value.Year, value.Hour, value.Minute, value.Second);
                case DateTimeFormat.MMddyyyy_HHmmssfff:
                    return string.Format("{1:D2}{0}{2:D2}{0}{3:D4} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Month, value.Day, value.Year, value.Hour, value.Minute, value.Second, value.Millisecond);
                case DateTimeFormat.yyyyMMdd_HHmmss:
                    return string.Format("{1:D4}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}", dateSeparator, value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second);
                case DateTimeFormat.yyyyMMdd_HHmmssfff:
                    return string.Format("{1:D4}{0}{2:D2}{0}{3:D2} {4:D2}:{5:D2}:{6:D2}.{7:D3}", dateSeparator, value.Year, value.Month, value.Day, value.Hour, value.Minute, value.Second, value.Millisecond);
                // An undefined enum value returns an empty string instead of throwing.
                default:
                    return "";
            }
        }

        #endregion
    }
}
