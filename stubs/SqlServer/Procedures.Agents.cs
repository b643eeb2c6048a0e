// Stand-in for the Market database's stored procedures (SQL Server can't be had here): agents and
// their partners and orders, CRM visit tasks with weekly schedules, GPS points and tracks.
using System;
using System.Collections.Generic;

namespace MarketServer
{
	static partial class Procedures
	{
		// @spid int, @по_договорам int = 1 -> Код торгового агента, Код партнера by agent: contracts (1) or the agents' documents (0), filtered by @spid
		[Procedure("RS_Список_агентов_для_карты")]
		static void RSСписокАгентов(ProcCall c)
		{
			var args = new List<object>();
			string view = c.ArgInt("по_договорам", 1) != 0 ? "Договоры_для_фильтра" : "Документы_для_фильтра";
			string w = Where(c, c.ArgInt("spid", 0), "v", view, args);
			c.Return(c.Query("SELECT DISTINCT v.[Код торгового агента], v.[Код партнера] FROM " + view + " v JOIN [Торговые агенты] a " +
				"ON a.[Код торгового агента] = v.[Код торгового агента] WHERE v.[Код партнера] IS NOT NULL AND " + w + " ORDER BY 1, 2", args.ToArray()))
				.Type("Код торгового агента", "int").Type("Код партнера", "int");
		}

		// @spid int -> the agents' orders of the work list of @spid: Код торгового агента, Код партнера, Дата создания, and the agent's
		// last GPS fix of that day up to the order (Время записи NULL = none), Longitude, Latitude
		[Procedure("RS_Список_заказов_для_карты")]
		static void RSСписокЗаказов(ProcCall c)
		{
			c.Return(c.Query("SELECT d.[Код торгового агента], d.[Код партнера], COALESCE(d.[Дата создания], d.Дата) AS [Дата создания], g.[Время записи], g.Longitude, g.Latitude " +
				"FROM [Список документов] l JOIN Документы d ON d.[Код документа] = l.[Код документа] JOIN [Торговые агенты] a ON a.[Код торгового агента] = d.[Код торгового агента] " +
				"LEFT JOIN [Координаты коммуникаторов] g ON g.rowid = (SELECT x.rowid FROM [Координаты коммуникаторов] x WHERE x.[Код торгового агента] = d.[Код торгового агента] " +
				"AND datetime(x.[Время записи]) <= datetime(COALESCE(d.[Дата создания], d.Дата)) AND date(x.[Время записи]) = date(COALESCE(d.[Дата создания], d.Дата)) " +
				"ORDER BY datetime(x.[Время записи]) DESC LIMIT 1) WHERE l.spid = $0 AND d.[Код партнера] IS NOT NULL ORDER BY 1, 3, d.[Код документа]", c.ArgInt("spid", 0)))
				.Type("Дата создания", "datetime");
		}

		// @Kod_agenta int -> Код партнера (by contract)
		[Procedure("map_ПартнерТорговогоАгента")]
		static void ПартнерТорговогоАгента(ProcCall c)
		{
			c.Return(c.Query("SELECT DISTINCT [Код партнера] FROM Договоры WHERE [Код торгового агента] = $0 ORDER BY 1", c.ArgInt("Kod_agenta", 0))).Type("Код партнера", "int");
		}

		static readonly string[] weekDays = { "Понедельник", "Вторник", "Среда", "Четверг", "Пятница", "Суббота", "Воскресенье" };
		static readonly string[] dayCols = { "Пн", "Вт", "Ср", "Чт", "Пт", "Сб", "Вс" };

		static string DayCol(string day)
		{
			int i = Array.FindIndex(weekDays, d => string.Equals(d, (day ?? "").Trim(), StringComparison.OrdinalIgnoreCase));
			if (i < 0) i = Array.FindIndex(dayCols, d => string.Equals(d, (day ?? "").Trim(), StringComparison.OrdinalIgnoreCase));
			return i < 0 ? null : dayCols[i];
		}

		// @кодПользователя int, @кодЗадания int = 0 (all) -> Код задания, Наименование задания, Дата и время начала, Пн..Вс, Код партнера,
		// Пн_Время..Вс_Время, Одинаковое_время, Код расписания
		[Procedure("map_CRM_СписокЗаданийПользователя")]
		static void CrmСписокЗаданий(ProcCall c)
		{
			c.Return(c.Query("SELECT z.[Код задания], z.[Наименование задания], z.[Дата и время начала], r.Пн, r.Вт, r.Ср, r.Чт, r.Пт, r.Сб, r.Вс, z.[Код партнера], " +
				"r.Пн_Время, r.Вт_Время, r.Ср_Время, r.Чт_Время, r.Пт_Время, r.Сб_Время, r.Вс_Время, r.Одинаковое_время, z.[Код расписания] " +
				"FROM CRM_Задания z JOIN CRM_Расписания r ON r.[Код расписания] = z.[Код расписания] WHERE z.[Код пользователя] = $0 AND ($1 = 0 OR z.[Код задания] = $1) " +
				"ORDER BY z.[Код задания]", c.ArgInt("кодПользователя", 0), c.ArgInt("кодЗадания", 0)));
		}

		// @кодПользователя int, @кодПартнера int, @деньНедели nvarchar ('Понедельник'..'Воскресенье'), OUTPUT @Сообщение -> RETURN new Код задания or -1
		[Procedure("map_CRM_СоздатьЗаданиеПользователя")]
		static void CrmСоздатьЗадание(ProcCall c)
		{
			string col = DayCol(c.ArgStr("деньНедели", ""));
			int partner = c.ArgInt("кодПартнера", 0);
			object name = c.Scalar("SELECT [Наименование партнера] FROM Партнеры WHERE [Код партнера] = $0", partner);
			if (col == null) { Fail(c, "Неизвестный день недели '" + c.ArgStr("деньНедели", "") + "'"); return; }
			if (name == null) { Fail(c, "Партнер " + partner + " не найден"); return; }
			int schedule = ToInt(c.Scalar("INSERT INTO CRM_Расписания (" + col + ") VALUES (1); SELECT last_insert_rowid()"));
			Ok(c, ToInt(c.Scalar("INSERT INTO CRM_Задания ([Код пользователя], [Код партнера], [Наименование задания], [Дата и время начала], [Код расписания]) " +
				"VALUES ($0, $1, $2, $3, $4); SELECT last_insert_rowid()", c.ArgInt("кодПользователя", 0), partner, "Посещение: " + name, DateTime.Today, schedule)));
		}

		// @Код_задания int, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("CRM_Задания_Удаление_задания")]
		static void CrmУдалениеЗадания(ProcCall c)
		{
			object schedule = c.Scalar("SELECT [Код расписания] FROM CRM_Задания WHERE [Код задания] = $0", c.ArgInt("Код_задания", 0));
			if (schedule == null) { Fail(c, "Задание " + c.ArgInt("Код_задания", 0) + " не найдено"); return; }
			c.Execute("DELETE FROM CRM_Задания WHERE [Код задания] = $0; DELETE FROM CRM_Расписания WHERE [Код расписания] = $1", c.ArgInt("Код_задания", 0), schedule);
			Ok(c, 0);
		}

		/// <summary>Sets `set` on the day's columns of the task's schedule; false (with the message) when the task, schedule or day is unknown.</summary>
		static bool SetDay(ProcCall c, Func<string, string> set, params object[] more)
		{
			string col = DayCol(c.ArgStr("деньНедели", ""));
			if (col == null) { Fail(c, "Неизвестный день недели '" + c.ArgStr("деньНедели", "") + "'"); return false; }
			var args = new List<object> { c.ArgInt("кодЗадания", 0), c.ArgInt("кодРасписания", 0) };
			args.AddRange(more);
			if (c.Execute("UPDATE CRM_Расписания SET " + set(col) + " WHERE [Код расписания] = $1 AND [Код расписания] IN " +
				"(SELECT [Код расписания] FROM CRM_Задания WHERE [Код задания] = $0)", args.ToArray()) == 0)
			{ Fail(c, "Расписание задания не найдено"); return false; }
			Ok(c, 0);
			return true;
		}

		// @кодЗадания int, @кодРасписания int, @деньНедели nvarchar, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("map_CRM_ДобавитьДеньНеделиВРасписанииЗадания")]
		static void CrmДобавитьДень(ProcCall c) { SetDay(c, col => col + " = 1"); }

		// @кодЗадания int, @кодРасписания int, @деньНедели nvarchar, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("map_CRM_УдалитьДеньНеделиИзРасписанияЗадания")]
		static void CrmУдалитьДень(ProcCall c) { SetDay(c, col => col + " = 0, " + col + "_Время = '1900-01-01 00:00:00.000'"); }

		// @кодЗадания int, @кодРасписания int, @деньНедели nvarchar, @время datetime, OUTPUT @Сообщение -> RETURN 0 or -1
		// (with Одинаковое_время every day takes the time)
		[Procedure("map_CRM_УстановитьВремяДняНеделиВРасписанииЗадания")]
		static void CrmУстановитьВремя(ProcCall c)
		{
			object time = DateArg(c, "время") ?? DateTime.Today;
			SetDay(c, col => string.Join(", ", Array.ConvertAll(dayCols,
				d => d + "_Время = CASE WHEN Одинаковое_время = 1 OR '" + d + "' = '" + col + "' THEN $2 ELSE " + d + "_Время END")), time);
		}

		// @Дата nvarchar dd.MM.yy -> the day's last point per agent (Тип источника 0) and vehicle (1): Источник, Тип источника (int), Время записи, Долгота, Широта
		[Procedure("GPS_Последняя_точка")]
		static void GpsПоследняяТочка(ProcCall c)
		{
			DateTime day = DateArg(c, "Дата") ?? DateTime.Today;
			const string last = "SELECT g.{0} AS Источник, {1} AS [Тип источника], g.[Время записи], g.Longitude AS Долгота, g.Latitude AS Широта " +
				"FROM [Координаты коммуникаторов] g JOIN {2} s ON s.{0} = g.{0} WHERE g.rowid = (SELECT x.rowid FROM [Координаты коммуникаторов] x " +
				"WHERE x.{0} = g.{0} AND date(x.[Время записи]) = $0 ORDER BY datetime(x.[Время записи]) DESC LIMIT 1)";
			c.Return(c.Query(string.Format(last, "[Код торгового агента]", 0, "[Торговые агенты]") + " UNION ALL " +
				string.Format(last, "[Код транспорта]", 1, "Транспорт") + " ORDER BY 2, 1", Day(day)))
				.Type("Источник", "int").Type("Тип источника", "int").Type("Время записи", "datetime").Type("Долгота", "decimal(18,6)").Type("Широта", "decimal(18,6)");
		}

		/// <summary>The column and time range of a track: source code transport selects [Код транспорта].</summary>
		static object[] TrackArgs(ProcCall c, bool transport, out string col)
		{
			col = transport ? "[Код транспорта]" : "[Код торгового агента]";
			DateTime from = DateArg(c, "Начальная_дата") ?? DateTime.MinValue, to = DateArg(c, "Конечная_дата") ?? DateTime.MaxValue.Date;
			if (to.TimeOfDay == TimeSpan.Zero) to = to.AddDays(1).AddSeconds(-1);
			return new object[] { c.ArgInt("Код", 0), Dt(from), Dt(to) };
		}

		// @Начальная_дата, @Конечная_дата nvarchar dd.MM.yy HH:mm:ss, @Код int, @Источник int (1 agent, 2 transport) -> Время, Долгота, Широта, Смещение (float), by time
		[Procedure("GPS_Трек")]
		static void GpsТрек(ProcCall c)
		{
			string col;
			object[] args = TrackArgs(c, c.ArgInt("Источник", 1) == 2, out col);
			c.Return(c.Query("SELECT [Время записи] AS Время, Longitude AS Долгота, Latitude AS Широта, Смещение FROM [Координаты коммуникаторов] " +
				"WHERE " + col + " = $0 AND datetime([Время записи]) BETWEEN $1 AND $2 ORDER BY datetime([Время записи])", args));
		}

		// @Начальная_дата, @Конечная_дата nvarchar dd.MM.yy HH:mm:ss, @Источник int (0 agent, 1 transport), @Код int: deletes the points
		[Procedure("GPS_Удалить_трек")]
		static void GpsУдалитьТрек(ProcCall c)
		{
			string col;
			object[] args = TrackArgs(c, c.ArgInt("Источник", 0) == 1, out col);
			c.Execute("DELETE FROM [Координаты коммуникаторов] WHERE " + col + " = $0 AND datetime([Время записи]) BETWEEN $1 AND $2", args);
		}
	}
}
