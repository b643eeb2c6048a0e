namespace GaldaTix.MapMarket
{
	using System.Drawing;
	using GaldaTix.MapMarket.Properties;

	/// <summary>
	/// Weekday colours ("Понедельник" … "Воскресенье"), kept in the settings Цвет&lt;day name&gt;;
	/// an unknown name throws SettingsPropertyNotFoundException.
	/// </summary>
	public static class WeekDay
	{
		public static Color GetWeekDayColor(string weekDayName)
		{
			return (Color)Settings.Default["Цвет" + weekDayName];
		}

		public static void SetWeekDayColor(string weekDayName, Color color)
		{
			Settings.Default["Цвет" + weekDayName] = color;
		}
	}
}
