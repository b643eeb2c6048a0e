// The Market procedures the jobs rest on, through MarketDB's own helpers: a list honours the filter
// of its spid, a route sheet is built from the temp table with totals, orders carry their GPS fix.
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture]
	public class ProcedureTests
	{
		ServerFixture server;
		MarketDB db;

		[OneTimeSetUp]
		public void Start()
		{
			server = ServerFixture.Start(
				"INSERT INTO Партнеры ([Код партнера], [Наименование партнера], longitude, latitude) VALUES (1, N'Альфа', 30.1, 59.9), (2, N'Бета', 30.2, 59.8), (3, N'Гамма', NULL, NULL);\n" +
				"INSERT INTO [Типы операций] VALUES (1, N'Расход'), (2, N'Маршрутный лист');\n" +
				"INSERT INTO [Торговые агенты] ([Код торгового агента], [Фио агента]) VALUES (4, N'Иванов');\n" +
				"INSERT INTO Документы ([Код документа], [Номер документа], Дата, [Дата создания], [Код типа операции], [Код партнера], [Код торгового агента], Вес, Объем, [Кол-во упаковок]) VALUES " +
				"(10, N'10', '2024-03-05', '2024-03-05 10:00:00', 1, 1, 4, 1.5, 0.25, 2), (11, N'11', '2024-03-05', '2024-03-05 12:00:00', 1, 2, 4, 2.5, 0.5, 3);\n" +
				"INSERT INTO [Координаты коммуникаторов] ([Время записи], Latitude, Longitude, [Код торгового агента]) VALUES ('2024-03-05 09:55:00', 59.9, 30.1, 4), ('2024-03-05 11:00:00', 59.8, 30.2, 4);");
			db = server.OpenMarketDB();
		}

		[OneTimeTearDown]
		public void Stop()
		{
			if (db != null) db.Dispose();
			if (server != null) server.Dispose();
		}

		DataTable Proc(string name, params object[] nameValues)
		{
			using (SqlCommand cmd = db.CreateSqlCommand(name, CommandType.StoredProcedure))
			{
				for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
				return db.Fill(cmd);
			}
		}

		int RoutineReturn(string name, out string message, params object[] nameValues)
		{
			using (SqlCommand cmd = db.CreateSqlCommand(name, CommandType.StoredProcedure))
			{
				cmd.Parameters.Add("Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue;
				cmd.Parameters.Add("@Сообщение", SqlDbType.VarChar, 300).Direction = ParameterDirection.Output;
				for (int i = 0; i < nameValues.Length; i += 2) cmd.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
				cmd.ExecuteNonQuery();
				message = cmd.Parameters["@Сообщение"].Value as string;
				return (int)cmd.Parameters["Return"].Value;
			}
		}

		[Test]
		public void PartnerList_HonoursTheFilterOfItsSpidOnly()
		{
			int spid = db.Spid + 2000;
			using (var filter = new MarketFilter(db, spid))
				filter.Insert("По коду-счетчику партнера", 0, null, "[]", "2", "3");
			DataTable filtered = Proc("RS_Список_партнеров_для_карты", "@spid", spid);
			Assert.AreEqual(new[] { 2, 3 }, new[] { (int)filtered.Rows[0]["Код партнера"], (int)filtered.Rows[1]["Код партнера"] });
			Assert.AreEqual(0m, (decimal)filtered.Rows[1]["Lat"], "no coordinates give 0");
			Assert.AreEqual(3, Proc("RS_Список_партнеров_для_карты", "@spid", db.Spid).Rows.Count, "no filter rows: no restriction");
		}

		[Test]
		public void RouteSheet_LinksTheTempTableDocumentsAndSumsThem()
		{
			string message;
			int sheet;
			using (var temp = db.CreateTempTable())
			{
				temp.InsertDocument(10, 11);
				sheet = RoutineReturn("Создание_Сводной_накладной", out message, "@spid", db.Spid, "@Тип_операции", "Маршрутный лист");
			}
			Assert.That(sheet, Is.GreaterThan(11), message);
			DataTable docs = Proc("Список_накладных", "@Код_маршрутного_листа", sheet);
			Assert.AreEqual(2, docs.Rows.Count);
			Assert.AreEqual(4.0, (double)db.Fill("SELECT Вес FROM Документы WHERE [Код документа]=" + sheet).Rows[0][0]);

			Assert.AreEqual(0, RoutineReturn("Удаление_документа_из_маршрутного_листа", out message, "@kod_nakl", 10, "@Без_переупорядочивания", 0));
			Assert.AreEqual(2.5, (double)db.Fill("SELECT Вес FROM Документы WHERE [Код документа]=" + sheet).Rows[0][0]);
			Assert.AreEqual(-1, RoutineReturn("Удаление_документа_из_маршрутного_листа", out message, "@kod_nakl", 10, "@Без_переупорядочивания", 0));
			Assert.IsNotEmpty(message);
			Assert.AreEqual(0, RoutineReturn("Удаление_документа", out message, "@kod_nakl", sheet));
		}

		[Test]
		public void Orders_OfTheCreationTimeFilter_CarryTheAgentsLastFix()
		{
			int spid = db.Spid + 4000;
			using (var filter = new MarketFilter(db, spid))
				filter.Insert("По времени создания исходного документа", 0, null, null, "05.03.24 11:00:00", "05.03.24 23:59:59");
			using (SqlCommand cmd = db.CreateSqlCommand("Список_документов", CommandType.StoredProcedure))
			{
				cmd.Parameters.AddWithValue("@spid", spid);
				foreach (string p in new[] { "@nach_data", "@kon_data", "@name_type_op", "@order_by", "@Дополнительный_фильтр", "@Ограничение_для_типов_операций" })
					cmd.Parameters.AddWithValue(p, string.Empty);
				cmd.ExecuteNonQuery();
			}
			DataTable orders = Proc("RS_Список_заказов_для_карты", "@spid", spid);
			Assert.AreEqual(1, orders.Rows.Count);
			Assert.AreEqual(2, (int)orders.Rows[0]["Код партнера"]);
			Assert.AreEqual(new DateTime(2024, 3, 5, 11, 0, 0), (DateTime)orders.Rows[0]["Время записи"]);
			Assert.AreEqual(30.2m, (decimal)orders.Rows[0]["Longitude"]);
		}
	}
}
