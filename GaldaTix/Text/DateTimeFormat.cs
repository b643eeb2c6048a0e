/*
 * Named date and time layouts; each name spells out its pattern, with an underscore between the
 * date part and the time part.
 */
namespace GaldaTix.Text
{
	public enum DateTimeFormat
	{
		ddMMyy,
		MMddyyyy,
		yyyyMMdd,
		HHmmss,
		HHmmssfff,
		ddMMyy_HHmmss,
		ddMMyy_HHmmssfff,
		MMddyyyy_HHmmss,
		MMddyyyy_HHmmssfff,
		yyyyMMdd_HHmmss,
		yyyyMMdd_HHmmssfff
	}
}
