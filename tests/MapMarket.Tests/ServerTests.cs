// MarketDB against the Market database server stand-in: the start-up sequence and the default filters.
using System;
using System.Data;
using System.Data.SqlClient;
using GaldaTix.Internal;
using NUnit.Framework;

namespace MapMarket.Tests
{
	[TestFixture]
	public class ServerTests
	{
		const string DocumentForm = "MapMarket.Список накладных";
		ServerFixture server;
		MarketDB db;

		[OneTimeSetUp]
		public void Start()
		{
			string user = Environment.UserName.Replace("'", "''");
			server = ServerFixture.Start(
				"INSERT INTO Фильтр_в_формах ([Код фильтра в форме], [Наименование формы], [Наименование фильтра], [Имя пользователя], [По умолчанию]) " +
				"VALUES (7, N'" + DocumentForm + "', N'Мои накладные', N'" + user + "', 1);\n" +
				"INSERT INTO Фильтр_в_формах_строки ([Код фильтра в форме], [Код аналитики], Код, Знак) VALUES (7, 1, 5, '='), (7, 2, 9, '=');");
			db = server.OpenMarketDB();
		}

		[OneTimeTearDown]
		public void Stop()
		{
			if (db != null) db.Dispose();
			if (server != null) server.Dispose();
		}

		int FilterRows(int spid)
		{
			using (SqlCommand cmd = db.CreateSqlCommand("SELECT COUNT(*) FROM Фильтр WHERE spid=@spid"))
			{
				cmd.Parameters.AddWithValue("@spid", spid);
				return (int)cmd.ExecuteScalar();
			}
		}

		[Test]
		public void Open_SetsRoleAndReadsSessionAndUser()
		{
			Assert.That(db.Spid, Is.InRange(51, 99));
			Assert.AreEqual(Environment.UserName, db.UserName);
			Assert.IsNotEmpty(db.UserHostName);
			Assert.AreEqual(ConnectionState.Open, db.Connection.State);
		}

		[Test]
		public void DefaultDocumentFilter_IsFoundAndRestoredIntoTheSpid()
		{
			int code = db.FindDefaultFilterForDocument(DocumentForm);
			Assert.AreEqual(7, code);
			db.SetDefaultMarketFilter(db.Spid + 6000, code);
			Assert.AreEqual(2, FilterRows(db.Spid + 6000));
			Assert.AreEqual(0, db.FindDefaultFilterForDocument("MapMarket.Список партнеров"));
		}

		[Test]
		public void DefaultFilterOfAForm_ReplacesTheRowsOfItsSpid()
		{
			int spid = db.Spid + 2000;
			db.SetDefaultMarketFilter(spid, DocumentForm);
			db.SetDefaultMarketFilter(spid, DocumentForm);
			Assert.AreEqual(2, FilterRows(spid));
			db.SetDefaultMarketFilter(spid, "MapMarket.Список партнеров");
			Assert.AreEqual(0, FilterRows(spid));
		}
	}
}
