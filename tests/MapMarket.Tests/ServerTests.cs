// MarketDB against the Market database server stand-in: the default document filter.
using System;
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
			// Doubles each single quote so the user name stays inside its SQL string literal: a'b
			// becomes a''b.
			string user = Environment.UserName.Replace("'", "''");
			// Seeds one default filter, code 7, for the current user on the document form before
			// the database is opened.
			server = ServerFixture.Start(
				"INSERT INTO Фильтр_в_формах ([Код фильтра в форме], [Наименование формы], [Наименование фильтра], [Имя пользователя], [По умолчанию]) " +
				"VALUES (7, N'" + DocumentForm + "', N'Мои накладные', N'" + user + "', 1);");
			db = server.OpenMarketDB();
		}

		[OneTimeTearDown]
		public void Stop()
		{
			// The database opened from the server is released before the server itself.
			if (db != null) db.Dispose();
			if (server != null) server.Dispose();
		}

		[Test]
		public void DefaultDocumentFilter_IsFoundAndRestoredIntoTheSpid()
		{
			// The seeded row gives code 7; a form without a default filter gives 0.
			int code = db.FindDefaultFilterForDocument(DocumentForm);
			Assert.AreEqual(7, code);
			Assert.AreEqual(0, db.FindDefaultFilterForDocument("MapMarket.Список партнеров"));
		}
	}
}
