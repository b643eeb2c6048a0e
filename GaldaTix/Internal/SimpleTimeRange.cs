using System;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents an intervals of hours, minutes and seconds.
	/// </summary>
	[Serializable]
	public struct SimpleTimeRange
	{
		/// <summary>
		/// The default instance is Empty: both ends hold the default SimpleTime.
		/// </summary>
		private SimpleTime first;
		private SimpleTime last;

		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleTimeRange"/> structure using the specified <see cref="SimpleTime"/> values.
		/// </summary>
		/// <param name="first">The first date.</param>
		/// <param name="last">The last date.</param>
		/// <exception cref="ArgumentException">
		/// The first date is greater than last.
		/// </exception>
		public SimpleTimeRange(SimpleTime first, SimpleTime last)
		{
			// Keeps first <= last, and equal ends are allowed. The First and Last setters and the
			// copy constructor do not repeat this check.
			if(first > last)
				throw new ArgumentException("first больше чем last");

			this.first	= first;
			this.last	= last;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SimpleTimeRange"/> structure using the specified <see cref="DateTime"/> values.
		/// </summary>
		/// <param name="first">The first date.</param>
		/// <param name="last">The last date.</param>
		public SimpleTimeRange(DateTime first, DateTime last)
			: this(new SimpleTime(first), new SimpleTime(last))
		{
		}

		/// <summary>
		/// Copy-constructor.
		/// </summary>
		/// <param name="range">Range to copy from.</param>
		public SimpleTimeRange(SimpleTimeRange range)
		{
			first	= range.First;
			last	= range.Last;
		}

		/// <summary>
		/// Gets or sets the first point in range.
		/// </summary>
		public SimpleTime First
		{
			get { return first; }
			set { first = value; }
		}

		/// <summary>
		/// Gets or sets the last point in range.
		/// </summary>
		public SimpleTime Last
		{
			get { return last; }
			set { last = value; }
		}

		/// <summary>
		/// Gets the duration of the <see cref="SimpleTimeRange"/>.
		/// </summary>
		public TimeSpan Duration
		{
			get {
				// Both points are put on the same day so only time of day matters; 08:30:00 to
				// 17:15:30 gives 8:45:30. If Last is earlier than First, the span is negative.
				DateTime day	= DateTime.MinValue;
				DateTime t1		= new DateTime(day.Year, day.Month, day.Day, first.Hour, first.Minute, first.Second);
				DateTime t2		= new DateTime(day.Year, day.Month, day.Day, last.Hour, last.Minute, last.Second);

				return t2 - t1;
			}
		}

		/// <summary>
		/// Gets a value that indicates whether range is empty.
		/// </summary>
		public bool IsEmpty
		{
			// Any range whose ends equal the default SimpleTime counts as empty.
			get { return this == Empty; }
		}

		/// <summary>
		/// Determines whether <see cref="SimpleTimeRange"/> contains the specified <see cref="SimpleTime"/>.
		/// </summary>
		/// <param name="time"><see cref="SimpleTime"/> to check.</param>
		/// <returns><b>true</b> if the daterange contains the specified value; otherwise, <b>false</b>.</returns>
		public bool Contains(SimpleTime time)
		{
			// Both ends are inclusive.
			return time >= first && time <= last;
		}

		/// <summary>
		/// Indicates whether two <see cref="SimpleTimeRange"/> instances are equal.
		/// </summary>
		public static bool operator == (SimpleTimeRange a, SimpleTimeRange b)
		{
			return 
				a.First == b.First  &&  a.Last == b.Last;
		}

		/// <summary>
		/// Indicates whether two <see cref="SimpleTimeRange"/> instances are not equal.
		/// </summary>
		public static bool operator != (SimpleTimeRange a, SimpleTimeRange b)
		{
			return !(a == b);
		}

		/// <summary>
		/// Determines whether this instance and another specified <see cref="SimpleTimeRange"/> instance have the same <see cref="First"/> and <see cref="Last"/> values.
		/// </summary>
		/// <param name="obj">Another <see cref="SimpleTimeRange"/> instance.</param>
		/// <returns>true if obj equals the type and value <i>of this instance</i>; otherwise, false.</returns>
		public override bool Equals(object obj)
		{
			if(obj == null  ||  obj.GetType() != GetType())
				return false;

			SimpleTimeRange rv = (SimpleTimeRange)obj;
			return First == rv.First  &&  Last == rv.Last;
		}

		/// <summary>
		/// Returns the hashcode for this instance.
		/// </summary>
		public override int GetHashCode()
		{
			// XOR makes a range and its swapped ends hash alike, and a range with equal ends
			// hashes to 0.
			return First.GetHashCode() ^ Last.GetHashCode();
		}
		
		/// <summary>
		/// Converts the current <see cref="SimpleTimeRange"/> instance to its equivalent <see cref="String"/> representation.
		/// </summary>
		public override string ToString()
		{
			// TryParse reads this back only if each SimpleTime prints as exactly 8 characters.
			return "[" + First + ";" + Last + "]";
		}

		/// <summary>
		/// Generates a <see cref="SimpleTimeRange"/> instance from string.
		/// </summary>
		public static SimpleTimeRange Parse(string s)
		{
			// Thrown without a message for any format mismatch.
			SimpleTimeRange result;
			if(!TryParse(s, out result))
				throw new FormatException();

			return result;
		}

		/// <summary>
		/// Generates a <see cref="SimpleTimeRange"/> instance from string. A return value indicates whether the generation succeeded or failed.
		/// </summary>
		/// <returns>
		/// Returns a <b>false</b> when the string has wrong format.
		/// By the way, you shouldn't try any <i>getting</i> operation over out param from return <b>false</b> value,
		/// i.e. you shouldn't use an out param if this method returned a <b>false</b> value
		/// </returns>
		public static bool TryParse(string s, out SimpleTimeRange result)
		{
			// Null throws instead of returning false; result is Empty on every false return.
			if(s == null)
				throw new ArgumentNullException("s");

			result = SimpleTimeRange.Empty;

			// The layout is '[' at 0, an 8-character time at 1..8, ';' at 9, another time at
			// 10..17 and ']' at 18, 19 characters in all.
			if(s.Length != 19  ||  s[0] != '['  ||  s[9] != ';'  ||  s[18] != ']')
			{
				return false;
			}

			SimpleTime first;
			if(! SimpleTime.TryParse(s.Substring(1, 8), out first))
			{
				return false;
			}

			SimpleTime last;
			if(! SimpleTime.TryParse(s.Substring(10, 8), out last))
			{
				return false;
			}

			// A first later than last is a wrong format too.
			if(first > last)
				return false;

			result = new SimpleTimeRange(first, last);

			return true;
		}

		/// <summary>
		/// Represents an empty <see cref="SimpleTimeRange"/>.
		/// </summary>
		public static readonly SimpleTimeRange Empty = new SimpleTimeRange();
	}
}
