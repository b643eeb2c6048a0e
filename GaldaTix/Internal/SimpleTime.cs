using System;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Время.
    /// </summary>
    [Serializable]
    public struct SimpleTime
    {
        /// <summary>
        /// Every value is stored as seconds since midnight, so the valid range is 0 (00:00:00) to
        /// 86399 (23:59:59); there is no 24:00:00.
        /// </summary>
        public static readonly SimpleTime MinValue = new SimpleTime(0, 0, 0);
        public static readonly SimpleTime MaxValue = new SimpleTime(23, 59, 59);
        /// <summary>
        /// Empty is default(SimpleTime), whose seconds are 0, so it compares equal to MinValue and
        /// to midnight; IsEmpty is also true for a real 00:00:00.
        /// </summary>
        public static readonly SimpleTime Empty;

        /// <summary>
        /// Seconds since midnight is the only stored state; Hour, Minute and Second are all derived
        /// from it.
        /// </summary>
        private readonly int seconds;

        #region SimpleTime()

        /// <summary>
        /// Инициализирует новый экземпляр <see cref="SimpleTime"/>.
        /// </summary>
        /// <param name="hour">Часы.</param>
        /// <param name="minute">Минуты.</param>
        /// <param name="second">Секунды.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Одно из значений аргументов <paramref name="hour"/>, <paramref name="minute"/> или <paramref name="second"/>
        /// выходит за пределы диапазона.
        /// </exception>
        public SimpleTime(int hour, int minute, int second)
        {
            if (hour < 0 || hour > 23) throw new ArgumentOutOfRangeException("hour");
            if (minute < 0 || minute > 59) throw new ArgumentOutOfRangeException("minute");
            if (second < 0 || second > 59) throw new ArgumentOutOfRangeException("second");

            // Example: 13:45:30 gives (13*60+45)*60+30 = 49530.
            this.seconds = (hour * 60 + minute) * 60 + second;
        }

        /// <summary>
        /// Инициализирует новый экземпляр <see cref="SimpleTime"/>.
        /// </summary>
        /// <param name="time">Копируемое значение.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Параметр <paramref name="time"/> выходит за пределы диапазона.<br/>
        /// Параметр <paramref name="time"/> имеет кол-во секунд МЕНЬШЕ 
        /// <see cref="MinValue"/> или БОЛЬШЕ <see cref="MaxValue"/>.
        /// </exception>
        public SimpleTime(SimpleTime time)
            : this(time.TotalSeconds)
        { }

        /// <summary>
        /// Инициализирует новый экземпляр <see cref="SimpleTime"/>.
        /// </summary>
        /// <param name="dateTime">Время.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Значения потенциальных аргументов конструктора <see cref="SimpleTime(Int32, Int32, Int32)"/> 
        /// выходят за пределы диапазона.
        /// </exception>
        public SimpleTime(DateTime dateTime)
            : this(dateTime.Hour, dateTime.Minute, dateTime.Second)
        { }

        /// <summary>
        /// Инициализирует новый экземпляр <see cref="SimpleTime"/>.
        /// </summary>
        /// <param name="seconds">Кол-во секунд.</param>
        /// <exception cref="ArgumentOutOfRangeException">
        /// Параметр <paramref name="seconds"/> выходит за пределы диапазона.<br/>
        /// Параметр <paramref name="seconds"/> имеет кол-во секунд МЕНЬШЕ 
        /// <see cref="MinValue"/> или БОЛЬШЕ <see cref="MaxValue"/>.<br/>
        /// </exception>
        public SimpleTime(int seconds)
        {
            // The range check uses MinValue and MaxValue, so 0..86399 is accepted and 86400
            // throws.
            if (seconds < MinValue.TotalSeconds || seconds > MaxValue.TotalSeconds) throw new ArgumentOutOfRangeException("seconds");

            this.seconds = seconds;
        }

        #endregion

        /// <summary>
        /// Example: 49530 / 3600 = 13.
        /// </summary>
        public int Hour
        {
            get { return this.TotalSeconds / 3600; }
        }

        /// <summary>
        /// Example: 49530 / 60 = 825 minutes, minus 13*60 = 780, gives 45.
        /// </summary>
        public int Minute
        {
            get { return this.TotalSeconds / 60 - Hour * 60; }
        }

        /// <summary>
        /// Example: 49530 % 60 = 30.
        /// </summary>
        public int Second
        {
            get { return this.seconds % 60; }
        }

        /// <summary>
        /// Кол-во секунд.
        /// </summary>
        public int TotalSeconds
        {
            get { return this.seconds; }
        }

        /// <summary>
        /// Возвращает значение, указывающее, является ли текущие значение структуры пустым.
        /// </summary>
        public bool IsEmpty
        {
            // True for 00:00:00 as well, because Empty holds zero seconds.
            get { return this == Empty; }
        }

        #region Операторы

        /// <summary>
        /// Возвращает значение, указывающее, равны ли два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param> 
        /// <returns>
        ///     <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="a" /> равно значению <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator ==(SimpleTime a, SimpleTime b)
        {
            return a.TotalSeconds == b.TotalSeconds;
        }

        /// <summary>
        /// Возвращает значение, указывающее, отличаются ли два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param>
        /// <returns>
        ///     <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="a" /> не равно значению <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator !=(SimpleTime a, SimpleTime b)
        {
            return !(a == b);
        }

        /// <summary>
        /// Возвращает значение, указывающее, отличаются ли два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param>
        /// <returns>
        ///     <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="a" /> БОЛЬШЕ значения <see cref="SimpleTime.TotalSeconds" />
        ///              параметра <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator >(SimpleTime a, SimpleTime b)
        {
            return a.TotalSeconds > b.TotalSeconds;
        }

        /// <summary>
        /// Возвращает значение, указывающее, отличаются ли два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param>
        /// <returns>
        ///     <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="a" /> МЕНЬШЕ значения <see cref="SimpleTime.TotalSeconds" /> параметра
        ///              <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator <(SimpleTime a, SimpleTime b)
        {
            return a.TotalSeconds < b.TotalSeconds;
        }

        /// <summary>
        /// Сравнивает два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param>
        /// <returns>
        /// <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        /// <paramref name="a" /> БОЛЬШЕ ИЛИ РАВНО значения <see cref="SimpleTime.TotalSeconds" /> параметра
        /// <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator >=(SimpleTime a, SimpleTime b)
        {
            return a.TotalSeconds >= b.TotalSeconds;
        }

        /// <summary>
        /// Сравнивает два указанных экземпляра.
        /// </summary>
        /// <param name="a">Левое значение сравнения.</param>
        /// <param name="b">Правое значение сравнения.</param>
        /// <returns>
        /// <see langword="true" /> если <see cref="SimpleTime.TotalSeconds" /> параметра
        /// <paramref name="a" /> МЕНЬШЕ ИЛИ РАВНО значения <see cref="SimpleTime.TotalSeconds" /> параметра
        /// <paramref name="b" />, в противном случае - <see langword="false" />.
        /// </returns>
        public static bool operator <=(SimpleTime a, SimpleTime b)
        {
            return a.TotalSeconds <= b.TotalSeconds;
        }

        #endregion

        #region DateTime ONLY TIME ToDateTime(SimpleTime time)

        /// <summary>
        /// Преобразует <see cref="SimpleTime"/> в <see cref="DateTime"/>.
        /// </summary>
        /// <param name="time">Значение для преобразования.</param>
        /// <returns>Реузьтат конвертации.</returns>
        public static DateTime ToDateTime(SimpleTime time)
        {
            // Uses DateTime.MinValue as the date, so the result falls on 0001-01-01 at the given
            // time.
            return ToDateTime(time, DateTime.MinValue);
        }

        /// <summary>
        /// Преобразует <see cref="SimpleTime"/> в <see cref="DateTime"/>.
        /// </summary>
        /// <param name="time">Значение для преобразования.</param>
        /// <param name="baseDateTime">Значение даты, записываемое в полученный результат.</param>
        /// <returns>Реузьтат конвертации.</returns>
        public static DateTime ToDateTime(SimpleTime time, DateTime baseDateTime)
        {
            // Only Year, Month and Day are taken from baseDateTime; its time and Kind are not
            // carried over, so the result has Kind Unspecified.
            return new DateTime(baseDateTime.Year, baseDateTime.Month, baseDateTime.Day,
                time.Hour, time.Minute, time.Second);
        }

        #endregion

        #region TimeSpan ToTimeSpan()

        /// <summary>
        /// Преобразует структуру в объект TimeSpan.
        /// </summary>
        /// <returns>Время.</returns>
        public TimeSpan ToTimeSpan()
        {
            // The result is always under one day, since Hour never exceeds 23.
            return new TimeSpan(this.Hour, this.Minute, this.Second);
        }

        #endregion

        #region bool Equals(Object obj)

        /// <summary>
        /// Сравнивает два объекта для определения равенства.
        /// </summary>
        /// <param name="obj">Объект.</param>       
        /// <returns>
        /// <see langword="false"/> если <paramref name="obj"/> имеет значение <see langword="null" />
        /// или объект типа не равный типу <see cref="SimpleTime"/>, в противном случае происходит 
        /// сравнение <see cref="SimpleTime.TotalSeconds" /> экземпляра класса <paramref name="obj"/>
        /// и <see cref="SimpleTime.TotalSeconds" /> экземпляра класса <see cref="SimpleTime"/> 
        /// на котором производится вызов.
        /// </returns>
        public override bool Equals(Object obj)
        {
            // The exact type check means a boxed SimpleTime matches, and any other type, including
            // DateTime or TimeSpan, does not.
            if (obj == null || obj.GetType() != this.GetType()) return false;

            return ((SimpleTime)obj).TotalSeconds == this.TotalSeconds;
        }

        #endregion

        #region int GetHashCode()

        /// <summary>
        /// Возвращает хэш-код объекта.
        /// </summary>
        /// <returns>
        /// Возвращается хэш-код <see cref="SimpleTime.TotalSeconds" />.
        /// </returns>
        public override int GetHashCode()
        {
            return TotalSeconds.GetHashCode();
        }

        #endregion

        #region String ToString()

        /// <summary>
        /// Конвертирует <see cref="SimpleTime"/> в строку.
        /// </summary>
        /// <returns>Результат конвертации.</returns>
        public override string ToString()
        {
            // Fixed width HH:mm:ss, which is the same form TryParse accepts, so Parse(ToString())
            // gives back the same value.
            return Hour.ToString("00") + ":" + Minute.ToString("00") + ":" + Second.ToString("00");
        }

        /// <summary>
        /// Drops the seconds, so this string cannot be read back by Parse.
        /// </summary>
        public string ToStringHHMM()
        {
            return Hour.ToString("00") + ":" + Minute.ToString("00");
        }

        #endregion

        #region static SimpleTime Parse(String s)

        /// <summary>
        /// Преобразует указанное представление времени в эквивалентное ему 
        /// <see cref="SimpleTime"/> значение. 
        /// </summary>
        /// <param name="s">Строка.</param>
        /// <returns>Полученное значение.</returns>
        /// <exception cref="FormatException">Строка не соответстувет формату HH:mm:ss.</exception>
        public static SimpleTime Parse(string s)
        {
            SimpleTime result;

            if (!TryParse(s, out result))
                throw new FormatException();

            return result;
        }

        #endregion

        #region static bool TryParse(String s, out SimpleTime result)

        /// <summary>
        /// Преобразует указанное представление времени в эквивалентное ему 
        /// <see cref="SimpleTime"/> значение.
        /// </summary>
        /// <param name="s">Строка.</param>
        /// <param name="result">Результат конвертации строки в структур <see cref="SimpleTime"/>.</param>
        /// <returns><see langword="true" /> В случае удачной конвертации, 
        /// в противном случае возврашается <see langword="false" />.</returns>
        public static bool TryParse(string s, out SimpleTime result)
        {
            // Null input throws instead of returning false, unlike an empty or malformed string.
            if (s == null) throw new ArgumentNullException("s");

            // result is always assigned before the first return false, as an out parameter
            // requires; on failure it holds Empty.
            result = new SimpleTime();

            // Only the exact 8-character form HH:mm:ss is accepted; "9:05:00" or a value with
            // milliseconds fails here.
            if (s.Length != 8)
                return false;

            // если время 11:11:11 то длина s равна 8, а символы ':' находятся в следующих позициях: 2, 5

            if (s[2] != ':' || s[5] != ':')
                return false;

            int hour = 0;
            // int.TryParse on two characters also accepts forms such as " 9" or "+9"; the range
            // checks still keep the values within the bounds of the constructor.
            if (!int.TryParse(s.Substring(0, 2), out hour) || hour > 23 || hour < 0)
                return false;

            int minute = 0;
            if (!int.TryParse(s.Substring(3, 2), out minute) || minute > 59 || minute < 0)
                return false;

            int second = 0;
            if (!int.TryParse(s.Substring(6, 2), out second) || second > 59 || second < 0)
                return false;

            // All three parts are already in range here, so the constructor cannot throw.
            result = new SimpleTime(hour, minute, second);

            return true;
        }

        #endregion
    }
}
