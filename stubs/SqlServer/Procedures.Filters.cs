// Stand-in for the Market database's stored procedures (SQL Server can't be had here): the filter
// procedures. Condition rows live in Фильтр keyed by spid, saved filters in Фильтр_в_формах(_строки),
// the analytic catalogue in Аналитики (schema.sql). The list procedures honour the rows of their
// @spid through Where(); no rows means no restriction, but for the flags Удален, Проект and Отложен («Нет»).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace MarketServer
{
	static partial class Procedures
	{
		const string FilterCols = "[Код аналитики], Код, Наименование, Знак, Значение1, Значение2, [Код стадии выполнения заказа], Ограничения";

		static void Ok(ProcCall c, int ret) { c.ReturnStatus = ret; c.Outputs["Сообщение"] = ""; }

		static void Fail(ProcCall c, string message) { c.ReturnStatus = -1; c.Outputs["Сообщение"] = message; }

		static int ToInt(object v) { return v == null ? 0 : Convert.ToInt32(v, CultureInfo.InvariantCulture); }

		/// <summary>A date argument: DateTime, or text dd.MM.yy[ HH:mm:ss], dd.MM.yyyy, M/d/yyyy, ISO; null when empty.</summary>
		static DateTime? DateArg(ProcCall c, string name)
		{
			object v = c.Arg(name);
			if (v is DateTime) return (DateTime)v;
			string s = v as string;
			return string.IsNullOrWhiteSpace(s) ? (DateTime?)null : Sql.ParseDate(s);
		}

		/// <summary>SQLite text of a date as datetime() returns it.</summary>
		static string Dt(DateTime d) { return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture); }

		static string Day(DateTime d) { return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture); }

		/// <summary>The predicate of the filter rows of spid over alias.[Поле] of the row set `view`:
		/// "1=1" plus one condition per analytic whose column the view has (Удален, Проект, Отложен = 0 when none
		/// is stored). Values go into args ($n).</summary>
		static string Where(ProcCall c, int spid, string alias, string view, List<object> args)
		{
			var cols = new HashSet<string>(c.Query("SELECT name FROM pragma_table_info($0)", view).Rows.Select(r => (string)r[0]),
				StringComparer.OrdinalIgnoreCase);
			ResultSet rows = c.Query("SELECT a.Поле, a.[Вид поля], f.Код, f.Наименование, f.Знак, f.Значение1, f.Значение2, f.[Код аналитики] " +
				"FROM Фильтр f JOIN Аналитики a ON a.[Код аналитики] = f.[Код аналитики] WHERE f.spid = $0 ORDER BY f.[Код записи]", spid);
			Func<object, string> p = v => { args.Add(v); return "$" + (args.Count - 1); };
			var sb = new StringBuilder("1=1");
			foreach (var g in rows.Rows.Where(r => r[0] != null && cols.Contains((string)r[0])).GroupBy(r => ToInt(r[7])))
			{
				string kind = (string)g.First()[1], col = alias + ".[" + g.First()[0] + "]";
				var any = new List<string>();
				foreach (object[] r in g)
				{
					string sign = string.IsNullOrEmpty((string)r[4]) ? "=" : (string)r[4], name = (string)r[3], v1 = (string)r[5], v2 = (string)r[6];
					if (sign == "__") { any.Add(col + " IS NULL"); continue; }
					if (sign == "##") { any.Add(col + " IS NOT NULL"); continue; }
					switch (kind)
					{
						case "Список":
						case "Текст":
							object v = kind == "Список" ? (object)ToInt(r[2]) : (name ?? v1);
							if (sign == "<>") sb.Append(" AND " + col + " IS NOT " + p(v));
							else if (sign == "**") any.Add(col + " LIKE '%' || " + p(v) + " || '%'");
							else any.Add(col + " = " + p(v));
							break;
						case "Контекст": // равно, не содержит, else содержит
							if (sign == "<>") sb.Append(" AND COALESCE(" + col + ", '') NOT LIKE '%' || " + p(v1 ?? name) + " || '%'");
							else any.Add(col + (sign == "=" ? " = " + p(v1 ?? name) : " LIKE '%' || " + p(v1 ?? name) + " || '%'"));
							break;
						case "Бит":
							if (name == "Да") any.Add(col + " = 1");
							else if (name == "Нет") any.Add("COALESCE(" + col + ", 0) = 0");
							break;
						default: // Число, Дата, Время
							string e = col;
							Func<string, object> val = s => s;
							if (kind == "Число")
								val = s => double.Parse((s ?? "0").Replace(',', '.'), CultureInfo.InvariantCulture);
							else if (kind == "Время") { e = "time(" + col + ")"; val = s => Sql.ParseDate("2000-01-01 " + s).ToString("HH:mm:ss"); }
							else if ((v1 ?? "").Contains(":") || (v2 ?? "").Contains(":")) { e = "datetime(" + col + ")"; val = s => Dt(Sql.ParseDate(s)); }
							else { e = "date(" + col + ")"; val = s => Day(Sql.ParseDate(s)); }
							if (sign == "**") any.Add("CAST(" + col + " AS TEXT) LIKE '%' || " + p(v1) + " || '%'");
							else if (sign == "[]") any.Add(e + " BETWEEN " + p(val(v1)) + " AND " + p(val(v2 ?? v1)));
							else if (sign == "=" || sign == "<>" || sign == ">" || sign == "<") any.Add(e + " " + sign + " " + p(val(v1)));
							break;
					}
				}
				if (any.Count > 0) sb.Append(" AND (" + string.Join(" OR ", any) + ")");
			}
			foreach (string bit in new[] { "Удален", "Проект", "Отложен" }) // no stored condition is «Нет», as the filter dialog shows it
				if (cols.Contains(bit) && !rows.Rows.Any(r => (string)r[0] == bit)) sb.Append(" AND COALESCE(" + alias + ".[" + bit + "], 0) = 0");
			return sb.ToString();
		}

		// @spid int, @Наименование_аналитики nvarchar = NULL, @Код_аналитики int = 0, @Код int = 0, @Наименование nvarchar = NULL,
		// @Знак nvarchar = '=', @Значение1 nvarchar = NULL, @Значение2 nvarchar = NULL
		[Procedure("Фильтр_Добавление_записи")]
		static void ФильтрДобавление(ProcCall c)
		{
			int spid = c.ArgInt("spid", 0), code = c.ArgInt("Код_аналитики", 0);
			string analytic = c.ArgStr("Наименование_аналитики", null), sign = c.ArgStr("Знак", "");
			if (!string.IsNullOrEmpty(analytic))
			{
				object a = c.Scalar("SELECT [Код аналитики] FROM Аналитики WHERE Аналитика = $0", analytic);
				if (a == null) throw new ArgumentException("Аналитика '" + analytic + "' не найдена");
				code = ToInt(a);
			}
			string kind = (string)c.Scalar("SELECT [Вид поля] FROM Аналитики WHERE [Код аналитики] = $0", code);
			int id = c.ArgInt("Код", 0);
			string name = c.ArgStr("Наименование", null);
			if (kind == "Список" || kind == "Текст") // several values: replace only the same value
				c.Execute("DELETE FROM Фильтр WHERE spid = $0 AND [Код аналитики] = $1 AND Код = $2 AND Наименование IS $3", spid, code, id, name);
			else
				c.Execute("DELETE FROM Фильтр WHERE spid = $0 AND [Код аналитики] = $1", spid, code);
			c.Execute("INSERT INTO Фильтр (spid, [Код аналитики], Код, Наименование, Знак, Значение1, Значение2) VALUES ($0, $1, $2, $3, $4, $5, $6)",
				spid, code, id, name, sign == "" ? "=" : sign, c.ArgStr("Значение1", null), c.ArgStr("Значение2", null));
		}

		// @spid int, @Наименование_аналитики nvarchar = NULL, @Код_аналитики int = NULL (neither: every row of @spid)
		[Procedure("Удаление_фильтра")]
		static void УдалениеФильтра(ProcCall c)
		{
			int spid = c.ArgInt("spid", 0);
			string analytic = c.ArgStr("Наименование_аналитики", null);
			if (!string.IsNullOrEmpty(analytic))
				c.Execute("DELETE FROM Фильтр WHERE spid = $0 AND [Код аналитики] IN (SELECT [Код аналитики] FROM Аналитики WHERE Аналитика = $1)", spid, analytic);
			else if (c.Arg("Код_аналитики") != null)
				c.Execute("DELETE FROM Фильтр WHERE spid = $0 AND [Код аналитики] = $1", spid, c.ArgInt("Код_аналитики", 0));
			else
				c.Execute("DELETE FROM Фильтр WHERE spid = $0", spid);
		}

		// @spid int -> 1 row, 1 int column
		[Procedure("ФильтрКоличествоЗаписей")]
		static void ФильтрКоличествоЗаписей(ProcCall c)
		{
			c.Return(c.Query("SELECT COUNT(*) AS Количество FROM Фильтр WHERE spid = $0", c.ArgInt("spid", 0))).Type("Количество", "int");
		}

		// @spid int, @Код_аналитики int -> 0..1 row: Код записи, Код, Наименование, Знак, Значение1, Значение2, Код стадии выполнения заказа, Ограничения
		[Procedure("RS_ФильтрЗначенияАналитики")]
		static void RSФильтрЗначенияАналитики(ProcCall c)
		{
			c.Return(c.Query("SELECT [Код записи], Код, Наименование, Знак, Значение1, Значение2, [Код стадии выполнения заказа], Ограничения " +
				"FROM Фильтр WHERE spid = $0 AND [Код аналитики] = $1 ORDER BY [Код записи] LIMIT 1", c.ArgInt("spid", 0), c.ArgInt("Код_аналитики", 0)));
		}

		// @spid int (the rows are kept in Фильтр, which always exists)
		[Procedure("Фильтр_создать_если_не_существует")]
		static void ФильтрСоздать(ProcCall c) { }

		/// <summary>Replaces the rows of spid with those of the saved filter (none when code is null).</summary>
		static void LoadFilter(ProcCall c, int spid, object code)
		{
			c.Execute("DELETE FROM Фильтр WHERE spid = $0", spid);
			if (code != null)
				c.Execute("INSERT INTO Фильтр (spid, " + FilterCols + ") SELECT $0, " + FilterCols + " FROM Фильтр_в_формах_строки WHERE [Код фильтра в форме] = $1", spid, code);
		}

		// @spid int, @Наименование_формы nvarchar: the user's default saved filter of the form, or no rows
		[Procedure("Фильтр_по_умолчанию")]
		static void ФильтрПоУмолчанию(ProcCall c)
		{
			LoadFilter(c, c.ArgInt("spid", 0), c.Scalar("SELECT [Код фильтра в форме] FROM Фильтр_в_формах WHERE [Наименование формы] = $0 " +
				"AND [Имя пользователя] = $1 AND [По умолчанию] = 1 ORDER BY 1 LIMIT 1", c.ArgStr("Наименование_формы", ""), c.Session.UserName));
		}

		// @spid int, @Код_фильтра_в_форме int
		[Procedure("Фильтр_восстановление_по_коду_фильтра")]
		static void ФильтрВосстановление(ProcCall c)
		{
			LoadFilter(c, c.ArgInt("spid", 0), c.ArgInt("Код_фильтра_в_форме", 0));
		}

		// @spid int, @Наименование_формы nvarchar, @Наименование nvarchar, OUTPUT @Сообщение -> RETURN filter code or -1
		[Procedure("Фильтр_изменение")]
		static void ФильтрИзменение(ProcCall c)
		{
			string form = c.ArgStr("Наименование_формы", ""), name = c.ArgStr("Наименование", "");
			ResultSet f = c.Query("SELECT [Код фильтра в форме], [Имя пользователя] FROM Фильтр_в_формах WHERE [Наименование формы] = $0 AND [Наименование фильтра] = $1", form, name);
			if (f.Rows.Count == 0) { Fail(c, "Сохраненный фильтр '" + name + "' не найден"); return; }
			if ((string)f.Rows[0][1] != c.Session.UserName) { Fail(c, "Фильтр '" + name + "' создан пользователем " + f.Rows[0][1]); return; }
			int code = ToInt(f.Rows[0][0]);
			c.Execute("DELETE FROM Фильтр_в_формах_строки WHERE [Код фильтра в форме] = $0; INSERT INTO Фильтр_в_формах_строки ([Код фильтра в форме], " + FilterCols +
				") SELECT $0, " + FilterCols + " FROM Фильтр WHERE spid = $1", code, c.ArgInt("spid", 0));
			Ok(c, code);
		}

		// @Код int, OUTPUT @Сообщение -> RETURN the copy's code or -1
		[Procedure("Фильтр_дублирование")]
		static void ФильтрДублирование(ProcCall c)
		{
			int code = c.ArgInt("Код", 0);
			ResultSet f = c.Query("SELECT [Наименование формы], [Наименование фильтра] FROM Фильтр_в_формах WHERE [Код фильтра в форме] = $0", code);
			if (f.Rows.Count == 0) { Fail(c, "Сохраненный фильтр не найден"); return; }
			string name = f.Rows[0][1] + " (копия)";
			for (int i = 2; c.Scalar("SELECT 1 FROM Фильтр_в_формах WHERE [Наименование фильтра] = $0", name) != null; i++)
				name = f.Rows[0][1] + " (копия " + i + ")";
			int copy = ToInt(c.Scalar("INSERT INTO Фильтр_в_формах ([Наименование формы], [Наименование фильтра], [Имя пользователя]) VALUES ($0, $1, $2); " +
				"SELECT last_insert_rowid()", f.Rows[0][0], name, c.Session.UserName));
			c.Execute("INSERT INTO Фильтр_в_формах_строки ([Код фильтра в форме], " + FilterCols + ") SELECT $0, " + FilterCols +
				" FROM Фильтр_в_формах_строки WHERE [Код фильтра в форме] = $1", copy, code);
			Ok(c, copy);
		}

		// #0 or @Наименование_формы nvarchar -> Код фильтра в форме, Наименование: 'по умолчанию' (0), 'последний' (-1), own and shared filters
		[Procedure("RS_Список_сохраненных_фильтров")]
		static void RSСписокСохраненныхФильтров(ProcCall c)
		{
			c.Return(c.Query("SELECT 0 AS [Код фильтра в форме], 'по умолчанию' AS Наименование UNION ALL SELECT -1, 'последний' UNION ALL " +
				"SELECT * FROM (SELECT [Код фильтра в форме], [Наименование фильтра] FROM Фильтр_в_формах WHERE [Наименование формы] = $0 " +
				"AND ([Имя пользователя] = $1 OR Общедоступный = 1) ORDER BY 2)", c.ArgStr("#0", c.ArgStr("Наименование_формы", "")), c.Session.UserName))
				.Type("Код фильтра в форме", "int").Type("Наименование", "nvarchar(100)");
		}

		// #0 or @Наименование_формы nvarchar -> Код фильтра в форме, Наименование фильтра, Общедоступный, Имя пользователя, По умолчанию (the user's own)
		[Procedure("RS_Список_сохраненных_фильтров_для_редактирования")]
		static void RSСписокФильтровДляРедактирования(ProcCall c)
		{
			c.Return(c.Query("SELECT [Код фильтра в форме], [Наименование фильтра], Общедоступный, [Имя пользователя], [По умолчанию] FROM Фильтр_в_формах " +
				"WHERE [Наименование формы] = $0 AND [Имя пользователя] = $1 ORDER BY 2", c.ArgStr("#0", c.ArgStr("Наименование_формы", "")), c.Session.UserName));
		}

		// @Аналитика nvarchar, @Наименование_формы nvarchar, @spid int -> the analytic's values: Код, Наименование (Список) or Наименование (Текст)
		[Procedure("RS_Список_записей_по_аналитике_в_фильтре")]
		static void RSСписокЗаписейПоАналитике(ProcCall c)
		{
			string source = c.Scalar("SELECT Источник FROM Аналитики WHERE Аналитика = $0", c.ArgStr("Аналитика", "")) as string;
			if (source != null) { c.Return(c.Query(source)); return; }
			var rs = new ResultSet();
			rs.Columns.Add(new Column("Код", "int"));
			rs.Columns.Add(new Column("Наименование", "nvarchar(255)"));
			c.Return(rs);
		}

		static readonly Dictionary<string, string> signText = new Dictionary<string, string> {
			{ "__", "пусто" }, { "##", "не пусто" }, { "=", "=" }, { "**", "содержит" }, { "<>", "кроме" }, { ">", ">" }, { "<", "<" }, { "[]", "в интервале" } };

		// #0 or @spid int -> the tree of the current filter: Тип, Родитель, Наименование, Вид аналитики, Аналитика, Вид поля, Код аналитики, Знак, Код
		[Procedure("Дерево_по_текущему_фильтру")]
		static void ДеревоПоТекущемуФильтру(ProcCall c)
		{
			ResultSet rows = c.Query("SELECT a.Аналитика, a.[Вид аналитики], a.[Вид поля], a.[Код аналитики], f.Знак, f.Код, f.Наименование, f.Значение1, f.Значение2, a.Источник " +
				"FROM Фильтр f JOIN Аналитики a ON a.[Код аналитики] = f.[Код аналитики] WHERE f.spid = $0 ORDER BY a.Аналитика, f.[Код записи]", c.ArgInt("#0", c.ArgInt("spid", 0)));
			var rs = new ResultSet();
			foreach (string n in new[] { "Тип", "Родитель", "Наименование", "Вид аналитики", "Аналитика", "Вид поля", "Код аналитики", "Знак", "Код" })
				rs.Columns.Add(new Column(n, n == "Код аналитики" || n == "Код" ? "int" : "nvarchar(255)"));
			rs.Rows.Add(new object[] { "cur_fltr", "", "Текущий фильтр", "", "", "", 0, "", 0 });
			string last = null;
			foreach (object[] r in rows.Rows)
			{
				string analytic = (string)r[0], sign = (string)r[4], text;
				if (analytic != last)
					rs.Rows.Add(new object[] { "fltr", "Текущий фильтр", analytic, r[1], analytic, r[2], r[3], "", 0 });
				last = analytic;
				string s;
				if (!signText.TryGetValue(sign ?? "=", out s)) s = sign;
				if ((string)r[2] == "Бит") text = (string)r[6];
				else if (sign == "[]") text = "с " + r[7] + " по " + r[8];
				else if (sign == "__" || sign == "##") text = s;
				else if ((string)r[2] == "Текст") text = (string)(r[6] ?? r[7]); // the list row's text, as the dialog looks it up
				else if ((string)r[2] == "Список" && r[9] != null) // the record's name, from the analytic's list
					text = (sign == "=" ? "" : s + " ") + (c.Scalar("SELECT Наименование FROM (" + r[9] + ") WHERE Код = $0", r[5]) ?? r[5]);
				else text = (sign == "=" ? "" : s + " ") + (r[6] ?? r[7] ?? r[5].ToString());
				rs.Rows.Add(new object[] { "elmt", analytic, text, r[1], analytic, r[2], r[3], sign, r[5] });
			}
			c.Return(rs);
		}
	}
}
