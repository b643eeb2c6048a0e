// Stand-in for the Market database's stored procedures (SQL Server can't be had here): partners,
// warehouses, the document work list per spid, route sheets ('Маршрутный лист' documents linked
// to themselves; their documents carry the sheet's code in [Код связи с маршрутным листом]).
using System;
using System.Collections.Generic;

namespace MarketServer
{
	static partial class Procedures
	{
		const string Sheet = "Маршрутный лист";

		static string TempName(int spid) { return "##Документы_для_образца_" + spid; }

		// @spid int -> Код партнера, Наименование партнера, Адрес, Адрес офиса, Пункт разгрузки, Внешний склад, Транспорт партнера, Long, Lat (decimal, 0 = none)
		[Procedure("RS_Список_партнеров_для_карты")]
		static void RSСписокПартнеров(ProcCall c)
		{
			var args = new List<object>();
			string w = Where(c, c.ArgInt("spid", c.ArgInt("#0", 0)), "p", "Партнеры", args);
			c.Return(c.Query("SELECT p.[Код партнера], p.[Наименование партнера], p.Адрес, p.[Адрес офиса], p.[Пункт разгрузки], p.[Внешний склад], " +
				"p.[Транспорт партнера], COALESCE(p.longitude, 0) AS Long, COALESCE(p.latitude, 0) AS Lat FROM Партнеры p WHERE " + w +
				" ORDER BY p.[Наименование партнера]", args.ToArray())).Type("Long", "decimal(18,6)").Type("Lat", "decimal(18,6)");
		}

		// @spid int -> Код склада, Наименование склада, Longitude, Latitude (decimal, 0 = none)
		[Procedure("RS_Список_складов_для_карты")]
		static void RSСписокСкладов(ProcCall c)
		{
			var args = new List<object>();
			string w = Where(c, c.ArgInt("spid", c.ArgInt("#0", 0)), "s", "Склады", args);
			c.Return(c.Query("SELECT s.[Код склада], s.[Наименование склада], COALESCE(s.longitude, 0) AS Longitude, COALESCE(s.latitude, 0) AS Latitude " +
				"FROM Склады s WHERE " + w + " ORDER BY s.[Наименование склада]", args.ToArray())).Type("Longitude", "decimal(18,6)").Type("Latitude", "decimal(18,6)");
		}

		// @spid int, @nach_data, @kon_data, @name_type_op, @order_by ('Районы города'), @Дополнительный_фильтр (ignored),
		// @Ограничение_для_типов_операций: all nvarchar = '' -> fills the work list of @spid; RETURN its count
		[Procedure("Список_документов")]
		static void СписокДокументов(ProcCall c)
		{
			int spid = c.ArgInt("spid", 0);
			var args = new List<object> { spid };
			string w = Where(c, spid, "v", "Документы_для_фильтра", args);
			DateTime? from = DateArg(c, "nach_data"), to = DateArg(c, "kon_data");
			string type = c.ArgStr("name_type_op", ""), restriction = c.ArgStr("Ограничение_для_типов_операций", "");
			if (from != null) { args.Add(Day(from.Value)); w += " AND date(v.Дата) >= $" + (args.Count - 1); }
			if (to != null) { args.Add(Day(to.Value)); w += " AND date(v.Дата) <= $" + (args.Count - 1); }
			if (type != "")
			{
				args.Add(type);
				w += " AND v.[Код типа операции] IN (SELECT [Код типа операции] FROM [Типы операций] WHERE [Название типа операции] = $" + (args.Count - 1) + ")";
			}
			if (restriction != "" && c.Scalar("SELECT 1 FROM [Ограничения для типов операций] WHERE Ограничение = $0", restriction) != null)
			{
				args.Add(restriction);
				w += " AND v.[Код типа операции] IN (SELECT [Код типа операции] FROM [Ограничения для типов операций] WHERE Ограничение = $" + (args.Count - 1) + ")";
			}
			string order = c.ArgStr("order_by", "") == "Районы города" ? "v.[Район города], v.[Наименование партнера], v.Дата, v.[Код документа]" : "v.Дата, v.[Код документа]";
			c.Execute("DELETE FROM [Список документов] WHERE spid = $0; INSERT INTO [Список документов] (spid, [Код документа], Порядок) " +
				"SELECT $0, v.[Код документа], ROW_NUMBER() OVER (ORDER BY " + order + ") FROM Документы_для_фильтра v WHERE " + w, args.ToArray());
			c.ReturnStatus = ToInt(c.Scalar("SELECT COUNT(*) FROM [Список документов] WHERE spid = $0", spid));
		}

		// The partner (for 'Перемещение' the receiving warehouse) of document alias d, with p = Партнеры, s = Склады joined
		const string PartnerJoin = " JOIN [Типы операций] t ON t.[Код типа операции] = d.[Код типа операции]" +
			" LEFT JOIN Партнеры p ON p.[Код партнера] = d.[Код партнера] LEFT JOIN Склады s ON s.[Код склада] = d.[Код склада получателя]";
		const string PartnerCols = "COALESCE(CASE WHEN t.[Название типа операции] = 'Перемещение' THEN d.[Код склада получателя] ELSE d.[Код партнера] END, 0) AS [Код партнера], " +
			"COALESCE(p.[Наименование партнера], s.[Наименование склада]) AS [Наименование партнера], " +
			"COALESCE(d.[Пункт разгрузки], p.[Пункт разгрузки], p.Адрес, s.Адрес) AS [Пункт разгрузки]";

		// @spid int -> the work list's documents not on a route sheet: Код документа, № док, Дата, Операция, Код партнера,
		// Наименование партнера, Пункт разгрузки, Вес, Объем (float), Кол-во упаковок, Главный склад
		[Procedure("RS_Список_документов_для_карты")]
		static void RSСписокДокументов(ProcCall c)
		{
			c.Return(c.Query("SELECT d.[Код документа], d.[Номер документа] AS [№ док], d.Дата, t.[Название типа операции] AS Операция, " + PartnerCols +
				", d.Вес, d.Объем, d.[Кол-во упаковок], d.[Главный склад] FROM [Список документов] l JOIN Документы d ON d.[Код документа] = l.[Код документа]" +
				PartnerJoin + " WHERE l.spid = $0 AND d.[Код связи с маршрутным листом] IS NULL AND t.[Название типа операции] <> $1 ORDER BY l.Порядок",
				c.ArgInt("spid", c.ArgInt("#0", 0)), Sheet)).Type("Код партнера", "int").Type("Наименование партнера", "nvarchar(255)").Type("Пункт разгрузки", "nvarchar(255)");
		}

		// @Код_транспорта int, @Начальная_дата datetime, @Конечная_дата datetime (whole days, both included; or #0..#2)
		// -> Код документа, Номер документа, Вес, Объем, Дата, Кол-во упаковок, Главный склад
		[Procedure("Список_маршрутных_листов")]
		static void СписокМаршрутныхЛистов(ProcCall c)
		{
			DateTime? from = DateArg(c, c.Arg("#1") != null ? "#1" : "Начальная_дата"), to = DateArg(c, c.Arg("#2") != null ? "#2" : "Конечная_дата");
			c.Return(c.Query("SELECT d.[Код документа], d.[Номер документа], d.Вес, d.Объем, d.Дата, d.[Кол-во упаковок], d.[Главный склад] FROM Документы d " +
				"JOIN [Типы операций] t ON t.[Код типа операции] = d.[Код типа операции] WHERE t.[Название типа операции] = $0 AND d.[Код транспорта] = $1 " +
				"AND ($2 IS NULL OR date(d.Дата) >= $2) AND ($3 IS NULL OR date(d.Дата) <= $3) ORDER BY d.Дата, d.[Код документа]",
				Sheet, c.ArgInt("#0", c.ArgInt("Код_транспорта", 0)), from == null ? null : Day(from.Value), to == null ? null : Day(to.Value)));
		}

		// @Код_маршрутного_листа int (or #0) -> the sheet's documents by Очередность: Код документа, Номер документа, Вес, Объем, Пункт разгрузки,
		// Latitude, Longitude (decimal), Наименование партнера, Код партнера, Дата, Кол-во упаковок, Название типа операции, Главный склад, Очередность
		[Procedure("Список_накладных")]
		static void СписокНакладных(ProcCall c)
		{
			c.Return(c.Query("SELECT d.[Код документа], d.[Номер документа], d.Вес, d.Объем, COALESCE(d.[Пункт разгрузки], p.[Пункт разгрузки], p.Адрес, s.Адрес) AS [Пункт разгрузки], " +
				"COALESCE(p.latitude, s.latitude, 0) AS Latitude, COALESCE(p.longitude, s.longitude, 0) AS Longitude, " +
				"COALESCE(p.[Наименование партнера], s.[Наименование склада]) AS [Наименование партнера], " +
				"CASE WHEN t.[Название типа операции] = 'Перемещение' THEN d.[Код склада получателя] ELSE d.[Код партнера] END AS [Код партнера], " +
				"d.Дата, d.[Кол-во упаковок], t.[Название типа операции], d.[Главный склад], d.Очередность FROM Документы d" + PartnerJoin +
				" WHERE d.[Код связи с маршрутным листом] = $0 AND d.[Код документа] <> $0 ORDER BY d.Очередность, d.[Код документа]",
				c.ArgInt("#0", c.ArgInt("Код_маршрутного_листа", 0)))).Type("Пункт разгрузки", "nvarchar(255)").Type("Latitude", "decimal(18,6)")
				.Type("Longitude", "decimal(18,6)").Type("Наименование партнера", "nvarchar(255)").Type("Код партнера", "int");
		}

		// @spid int: (re)creates ##Документы_для_образца_<spid> ([Код документа] int)
		[Procedure("Документы_для_образца_новая_таблица")]
		static void ДокументыДляОбразцаНоваяТаблица(ProcCall c)
		{
			string t = TempName(c.ArgInt("spid", 0));
			c.Execute("DROP TABLE IF EXISTS [" + t + "]; CREATE TEMP TABLE [" + t + "] ([Код документа] int)");
		}

		// @Таблица nvarchar: drops that ## table if it exists
		[Procedure("Удаление_временной_таблицы")]
		static void УдалениеВременнойТаблицы(ProcCall c)
		{
			string t = c.ArgStr("Таблица", "").Trim('[', ']');
			if (t.StartsWith("##") && !t.Contains("]")) c.Execute("DROP TABLE IF EXISTS [" + t + "]");
		}

		/// <summary>The documents of ##Документы_для_образца_spid, or an error message.</summary>
		static List<int> TempDocuments(ProcCall c, int spid, int sheet, out string error)
		{
			var ids = new List<int>();
			error = null;
			string t = TempName(spid);
			if (c.Scalar("SELECT 1 FROM sqlite_temp_master WHERE name = $0 UNION SELECT 1 FROM sqlite_master WHERE name = $0", t) == null)
			{ error = "Нет таблицы " + t; return ids; }
			foreach (object[] r in c.Query("SELECT DISTINCT x.[Код документа], d.[Код документа], d.[Номер документа], d.[Код связи с маршрутным листом] " +
				"FROM [" + t + "] x LEFT JOIN Документы d ON d.[Код документа] = x.[Код документа]").Rows)
			{
				if (r[1] == null) { error = "Документ " + r[0] + " не найден"; return ids; }
				// A document of another sheet moves to this one (the program deletes or re-sums the old sheet); a sheet itself can't
				if (r[3] != null && ToInt(r[3]) == ToInt(r[0])) { error = "Документ № " + r[2] + " является маршрутным листом"; return ids; }
				ids.Add(ToInt(r[0]));
			}
			if (ids.Count == 0) error = "Не выбраны документы";
			return ids;
		}

		static bool IsSheet(ProcCall c, int doc)
		{
			return c.Scalar("SELECT 1 FROM Документы d JOIN [Типы операций] t ON t.[Код типа операции] = d.[Код типа операции] " +
				"WHERE d.[Код документа] = $0 AND t.[Название типа операции] = $1", doc, Sheet) != null;
		}

		/// <summary>Numbers the sheet's documents 1..n (unsequenced last) unless keep, and recomputes its totals.</summary>
		static void SumSheet(ProcCall c, int sheet, bool keep)
		{
			if (!keep)
				c.Execute("UPDATE Документы SET Очередность = (SELECT n FROM (SELECT [Код документа] k, ROW_NUMBER() OVER (ORDER BY Очередность = 0, Очередность, [Код документа]) n " +
					"FROM Документы WHERE [Код связи с маршрутным листом] = $0 AND [Код документа] <> $0) WHERE k = Документы.[Код документа]) " +
					"WHERE [Код связи с маршрутным листом] = $0 AND [Код документа] <> $0", sheet);
			c.Execute("UPDATE Документы SET (Вес, Объем, [Кол-во упаковок]) = (SELECT COALESCE(SUM(Вес), 0), COALESCE(SUM(Объем), 0), COALESCE(SUM([Кол-во упаковок]), 0) " +
				"FROM Документы x WHERE x.[Код связи с маршрутным листом] = $0 AND x.[Код документа] <> $0) WHERE [Код документа] = $0", sheet);
		}

		// @spid int, @Тип_операции nvarchar = 'Маршрутный лист', OUTPUT @Сообщение -> RETURN the new sheet's code or -1.
		// The sheet is numbered one above the highest number of its type (numbers of deleted sheets
		// are not taken again) and takes the latest date and the most frequent main warehouse of its documents.
		[Procedure("Создание_Сводной_накладной")]
		static void СозданиеСводнойНакладной(ProcCall c)
		{
			string error, type = c.ArgStr("Тип_операции", Sheet);
			List<int> ids = TempDocuments(c, c.ArgInt("spid", 0), -1, out error);
			if (error != null) { Fail(c, error); return; }
			object typeCode = c.Scalar("SELECT [Код типа операции] FROM [Типы операций] WHERE [Название типа операции] = $0", type);
			if (typeCode == null) { Fail(c, "Нет типа операции '" + type + "'"); return; }
			string list = string.Join(",", ids);
			int sheet = ToInt(c.Scalar("INSERT INTO Документы ([Номер документа], Дата, [Дата создания], [Код типа операции], [Главный склад]) " +
				"SELECT (SELECT COALESCE(MAX(CAST([Номер документа] AS INTEGER)), 0) + 1 FROM Документы WHERE [Код типа операции] = $0), (SELECT MAX(Дата) FROM Документы WHERE [Код документа] IN (" + list + ")), $1, $0, " +
				"COALESCE((SELECT [Главный склад] FROM Документы WHERE [Код документа] IN (" + list + ") GROUP BY 1 ORDER BY COUNT(*) DESC, 1 LIMIT 1), 0); SELECT last_insert_rowid()",
				typeCode, DateTime.Now));
			c.Execute("UPDATE Документы SET [Код связи с маршрутным листом] = $0 WHERE [Код документа] = $0 OR [Код документа] IN (" + list + ")", sheet);
			SumSheet(c, sheet, true);
			Ok(c, sheet);
		}

		// @spid int, @kod_sv_nakl int (sheet), @Без_переупорядочивания int = 0, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("Добавление_документов_к_маршрутному_листу")]
		static void ДобавлениеДокументовКМаршрутномуЛисту(ProcCall c)
		{
			int sheet = c.ArgInt("kod_sv_nakl", 0);
			if (!IsSheet(c, sheet)) { Fail(c, "Маршрутный лист " + sheet + " не найден"); return; }
			string error;
			List<int> ids = TempDocuments(c, c.ArgInt("spid", 0), sheet, out error);
			if (error != null) { Fail(c, error); return; }
			c.Execute("UPDATE Документы SET [Код связи с маршрутным листом] = $0, [Код транспорта] = (SELECT [Код транспорта] FROM Документы WHERE [Код документа] = $0), " +
				"[Код водителя] = (SELECT [Код водителя] FROM Документы WHERE [Код документа] = $0) WHERE [Код документа] IN (" + string.Join(",", ids) + ")", sheet);
			SumSheet(c, sheet, c.ArgInt("Без_переупорядочивания", 0) != 0);
			Ok(c, 0);
		}

		// @kod_nakl int (sheet), @Без_переупорядочивания int = 0, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("Суммирование_в_маршрутном_листе")]
		static void СуммированиеВМаршрутномЛисте(ProcCall c)
		{
			int sheet = c.ArgInt("kod_nakl", 0);
			if (!IsSheet(c, sheet)) { Fail(c, "Документ " + sheet + " не является маршрутным листом"); return; }
			SumSheet(c, sheet, c.ArgInt("Без_переупорядочивания", 0) != 0);
			Ok(c, 0);
		}

		// @kod_nakl int (document), @Без_переупорядочивания int = 0, OUTPUT @Сообщение -> RETURN 0 or -1
		[Procedure("Удаление_документа_из_маршрутного_листа")]
		static void УдалениеДокументаИзМаршрутногоЛиста(ProcCall c)
		{
			int doc = c.ArgInt("kod_nakl", 0);
			object sheet = c.Scalar("SELECT [Код связи с маршрутным листом] FROM Документы WHERE [Код документа] = $0 AND [Код связи с маршрутным листом] <> $0", doc);
			if (sheet == null) { Fail(c, "Документ " + doc + " не включен в маршрутный лист"); return; }
			c.Execute("UPDATE Документы SET [Код связи с маршрутным листом] = NULL, Очередность = 0, [Код транспорта] = NULL, [Код водителя] = NULL WHERE [Код документа] = $0", doc);
			SumSheet(c, ToInt(sheet), c.ArgInt("Без_переупорядочивания", 0) != 0);
			Ok(c, 0);
		}

		// @kod_nakl int, OUTPUT @Сообщение -> RETURN 0 or -1; a route sheet's documents are released first
		[Procedure("Удаление_документа")]
		static void УдалениеДокумента(ProcCall c)
		{
			int doc = c.ArgInt("kod_nakl", 0);
			object link = c.Scalar("SELECT COALESCE([Код связи с маршрутным листом], 0) FROM Документы WHERE [Код документа] = $0", doc);
			if (link == null) { Fail(c, "Документ " + doc + " не найден"); return; }
			if (ToInt(link) != 0 && ToInt(link) != doc) { Fail(c, "Документ включен в маршрутный лист " + link); return; }
			c.Execute("UPDATE Документы SET [Код связи с маршрутным листом] = NULL, Очередность = 0, [Код транспорта] = NULL, [Код водителя] = NULL " +
				"WHERE [Код связи с маршрутным листом] = $0; DELETE FROM Документы WHERE [Код документа] = $0", doc);
			Ok(c, 0);
		}
	}
}
