using System;
using System.Globalization;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents a converter-type, that converts <see cref="SimpleTimeRange"/> type to <see cref="System.String"/> type.
	/// </summary>
	public class SimpleTimeRangeTypeConverter : System.ComponentModel.TypeConverter
	{
		#region TypeConverter Members

		/// <summary>
		/// Returns whether this converter can convert the object to the specified type.
		/// </summary>
		public override bool CanConvertTo(System.ComponentModel.ITypeDescriptorContext context, Type destinationType)
		{
			// Only string is offered and there is no ConvertFrom override here;
			// SimpleTimeRange.Parse reads this format back.
			return destinationType == typeof(System.String);
		}

		/// <summary>
		/// Converts the given value object to the specified type, using the specified context and culture information.
		/// </summary>
		public override object ConvertTo(System.ComponentModel.ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
		{
			// destinationType is not checked. value must be a boxed SimpleTimeRange, or the cast
			// throws.
			return ((SimpleTimeRange)value).ToString();
		}

		#endregion
	}
}
