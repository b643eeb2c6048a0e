// Stand-in for the Market database's stored procedures (SQL Server can't be had here): configurable
// reports of a catalogue ([Настраиваемые отчеты]) and their fields ([Поля_в_настраиваемых_отчетах],
// chosen from [Поля справочников]). Parameters come with or without '@'.
namespace MarketServer
{
	static partial class Procedures
	{
		// @Справочник varchar(50), @Только_пользователя bit = 1 -> Наименование отчета, Общедоступный, Код отчета, По умолчанию, Шрифт
		// (the default reports and the user's own; with 0 also the shared ones)
		[Procedure("RS_Список_настраиваемых_отчетов_пользователя")]
		static void RSСписокОтчетов(ProcCall c)
		{
			c.Return(c.Query("SELECT [Наименование отчета], Общедоступный, [Код отчета], [По умолчанию], Шрифт FROM [Настраиваемые отчеты] WHERE Справочник = $0 " +
				"AND ([По умолчанию] = 1 OR [Имя пользователя] = $1 OR ($2 = 0 AND Общедоступный = 1)) ORDER BY [По умолчанию] DESC, [Наименование отчета]",
				c.ArgStr("Справочник", ""), c.Session.UserName, c.ArgInt("Только_пользователя", 1)));
		}

		// @Справочник varchar(50), @Код_отчета int -> the catalogue's fields: Выбор (bit), Наименование, Очередность (text), Код поля
		[Procedure("RS_Список_полей_отчетов_по_справочнику")]
		static void RSСписокПолейОтчета(ProcCall c)
		{
			c.Return(c.Query("SELECT f.[Код отчета] IS NOT NULL AS Выбор, p.Наименование, CAST(f.Очередность AS TEXT) AS Очередность, p.[Код поля] " +
				"FROM [Поля справочников] p LEFT JOIN [Поля_в_настраиваемых_отчетах] f ON f.[Код поля] = p.[Код поля] AND f.[Код отчета] = $1 " +
				"WHERE p.Справочник = $0 ORDER BY 1 DESC, f.Очередность, p.Наименование", c.ArgStr("Справочник", ""), c.ArgInt("Код_отчета", 0)))
				.Type("Выбор", "bit").Type("Очередность", "nvarchar(10)");
		}

		/// <summary>The report's owner and default flag, or null (with the message) when it is missing.</summary>
		static object[] Report(ProcCall c)
		{
			ResultSet r = c.Query("SELECT [Имя пользователя], [По умолчанию], Справочник FROM [Настраиваемые отчеты] WHERE [Код отчета] = $0", c.ArgInt("Код_отчета", 0));
			if (r.Rows.Count == 0) { Fail(c, "Отчет " + c.ArgInt("Код_отчета", 0) + " не найден"); return null; }
			return r.Rows[0];
		}

		// @Справочник varchar(50), @Код_отчета int, OUTPUT @Сообщение -> RETURN 0 or -1 (default and other users' reports are refused)
		[Procedure("Удаление_настраиваемого_отчета")]
		static void УдалениеОтчета(ProcCall c)
		{
			object[] r = Report(c);
			if (r == null) return;
			if ((bool)r[1]) { Fail(c, "Отчет по умолчанию удалить нельзя"); return; }
			if ((string)r[0] != c.Session.UserName) { Fail(c, "Отчет создан другим пользователем"); return; }
			c.Execute("DELETE FROM [Поля_в_настраиваемых_отчетах] WHERE [Код отчета] = $0; DELETE FROM [Настраиваемые отчеты] WHERE [Код отчета] = $0", c.ArgInt("Код_отчета", 0));
			Ok(c, 0);
		}

		// @Код_отчета int, OUTPUT @Сообщение -> RETURN the copy's code or -1
		[Procedure("Дублирование_настраиваемого_отчета")]
		static void ДублированиеОтчета(ProcCall c)
		{
			if (Report(c) == null) return;
			int code = c.ArgInt("Код_отчета", 0);
			int copy = ToInt(c.Scalar("INSERT INTO [Настраиваемые отчеты] (Справочник, [Наименование отчета], Шрифт, [Имя пользователя]) " +
				"SELECT Справочник, 'Копия ' || COALESCE([Наименование отчета], ''), Шрифт, $1 FROM [Настраиваемые отчеты] WHERE [Код отчета] = $0; SELECT last_insert_rowid()",
				code, c.Session.UserName));
			c.Execute("INSERT INTO [Поля_в_настраиваемых_отчетах] SELECT $1, [Код поля], Очередность FROM [Поля_в_настраиваемых_отчетах] WHERE [Код отчета] = $0", code, copy);
			Ok(c, copy);
		}

		// @Код_отчета int, OUTPUT @Сообщение -> RETURN 0 or -1: the fields become the catalogue's default set
		[Procedure("Восстановление_настраиваемого_отчета_по_умолчанию")]
		static void ВосстановлениеОтчета(ProcCall c)
		{
			object[] r = Report(c);
			if (r == null) return;
			c.Execute("DELETE FROM [Поля_в_настраиваемых_отчетах] WHERE [Код отчета] = $0; INSERT INTO [Поля_в_настраиваемых_отчетах] " +
				"SELECT $0, [Код поля], [Очередность по умолчанию] FROM [Поля справочников] WHERE Справочник = $1 AND [Очередность по умолчанию] IS NOT NULL",
				c.ArgInt("Код_отчета", 0), r[2]);
			Ok(c, 0);
		}
	}
}
