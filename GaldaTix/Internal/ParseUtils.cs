/*
 * Parses and formats numbers with one fixed, culture-independent format: a dot as decimal
 * separator, no group separator and INF/-INF/NaN symbols, so the text does not depend on the
 * user's locale. The static constructor builds this format once, and every method shares it.
 */
using System.Globalization;

namespace GaldaTix.Internal
{
	public static class ParseUtils
	{
		static readonly NumberFormatInfo DefaultNumberFormatInfo;

		static ParseUtils()
		{
			DefaultNumberFormatInfo = new NumberFormatInfo();
			DefaultNumberFormatInfo.NaNSymbol = "NaN";
			DefaultNumberFormatInfo.NativeDigits = new string[] { "0", "1", "2", "3", "4", "5", "6", "7", "8", "9" };
			DefaultNumberFormatInfo.NegativeInfinitySymbol = "-INF";
			DefaultNumberFormatInfo.NegativeSign = "-";
			DefaultNumberFormatInfo.NumberDecimalDigits = 7;
			DefaultNumberFormatInfo.NumberDecimalSeparator = ".";
			DefaultNumberFormatInfo.NumberGroupSeparator = "";
			DefaultNumberFormatInfo.NumberGroupSizes = new int[] { 3 };
			DefaultNumberFormatInfo.NumberNegativePattern = 1; // (-ч.ч)
			DefaultNumberFormatInfo.PositiveInfinitySymbol = "INF";
			DefaultNumberFormatInfo.PositiveSign = "+";
		}

		/// <summary>
		/// Null or empty text counts as success with value 0. Otherwise the result comes from
		/// TryParse with NumberStyles.Number, which allows surrounding whitespace, a leading or
		/// trailing sign and a decimal point but no exponent, so "1e5" returns false.
		/// </summary>
		public static bool ParseDecimal(string s, out decimal value)
		{
			value = 0;
			return string.IsNullOrEmpty(s) || decimal.TryParse(s, NumberStyles.Number, DefaultNumberFormatInfo, out value);
		}

		/// <summary>
		/// Same rules as ParseDecimal, including success with 0 for null or empty text.
		/// </summary>
		public static bool ParseDouble(string s, out double value)
		{
			value = 0;
			return string.IsNullOrEmpty(s) || double.TryParse(s, NumberStyles.Number, DefaultNumberFormatInfo, out value);
		}

		public static string FormatDecimal(decimal value)
		{
			return value.ToString(DefaultNumberFormatInfo);
		}

		public static string FormatDecimal(decimal value, string format)
		{
			return value.ToString(format, DefaultNumberFormatInfo);
		}

		public static string FormatDouble(double value)
		{
			return value.ToString(DefaultNumberFormatInfo);
		}

		public static string FormatDouble(double value, string format)
		{
			return value.ToString(format, DefaultNumberFormatInfo);
		}

		public static string FormatInt(int value)
		{
			return value.ToString(DefaultNumberFormatInfo);
		}

		/// <summary>
		/// Lower-case hexadecimal with a 0x prefix; negative values print their two's-complement
		/// form, so -1 gives 0xffffffff.
		/// </summary>
		public static string FormatHex(int value)
		{
			return "0x" + value.ToString("x", DefaultNumberFormatInfo);
		}
	}
}
