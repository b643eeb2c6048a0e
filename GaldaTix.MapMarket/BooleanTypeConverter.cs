/*
 * Shows a bool as "Да" or "Нет" and reads text back as true only when it is exactly "Да"; any
 * other text gives false.
 */
using System;
using System.Globalization;
using System.ComponentModel;

namespace GaldaTix.MapMarket {
	internal sealed class BooleanTypeConverter : BooleanConverter {
		public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destType) {
			return (bool) value ? "Да" : "Нет";
		}

		public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value) {
			return (string) value == "Да";
		}
	}
}
