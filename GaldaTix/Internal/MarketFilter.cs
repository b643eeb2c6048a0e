/*
 * Writes and removes per-session filter rows in the market database by calling stored procedures
 * with a spid, which by default is the one MarketDB reports. Insert adds one row for an analytics
 * name and item. One Clear overload sends only the spid; the other also sends an analytics name.
 * Every public operation first checks the disposed flag. Dispose only drops the references and
 * marks the object unusable; it closes no connection itself.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace GaldaTix.Internal
{
	public class MarketFilter : IDisposable
	{
		bool disposed;
		int spid;
		MarketDB marketDb;

		/// <summary>
		/// Takes the spid from the given database object before the other constructor runs.
		/// </summary>
		public MarketFilter(MarketDB marketDb) : this(marketDb, marketDb.Spid)
		{
		}

		public MarketFilter(MarketDB marketDb, int spid)
		{
			if (marketDb == null) {
				throw new ArgumentNullException("marketDb");
			}

			this.spid = spid;
			this.marketDb = marketDb;
		}

		public void Insert(string analytics, int id, string name, string sign, string value1, string value2)
		{
			CheckThrowDisposed();

			if (string.IsNullOrEmpty(analytics)) {
				throw new ArgumentNullException("analytics");
			}

			// A null or empty sign is sent as the literal "[]"; the name and both values are
			// passed exactly as given.
			string clearSign = string.IsNullOrEmpty(sign) ? "[]" : sign;

			// MarketDB creates the command and it is disposed after execution; any SqlException
			// reaches the caller.
			using (SqlCommand cmd = marketDb.CreateSqlCommand("Фильтр_Добавление_записи", CommandType.StoredProcedure)) {
				cmd.Parameters.AddWithValue("@spid", spid);
				cmd.Parameters.AddWithValue("@Наименование_аналитики", analytics);
				cmd.Parameters.AddWithValue("@Код", id);
				cmd.Parameters.AddWithValue("@Наименование", name);
				cmd.Parameters.AddWithValue("@Знак", clearSign);
				cmd.Parameters.AddWithValue("@Значение1", value1);
				cmd.Parameters.AddWithValue("@Значение2", value2);
				cmd.ExecuteNonQuery();
			}
		}

		public void Clear()
		{
			CheckThrowDisposed();

			// Only @spid is passed here, unlike the overload below, which also names the
			// analytics.
			using (SqlCommand cmd = marketDb.CreateSqlCommand("Удаление_фильтра", CommandType.StoredProcedure)) {
				cmd.Parameters.AddWithValue("@spid", spid);
				cmd.ExecuteNonQuery();
			}
		}

		public void Clear(string analytics)
		{
			CheckThrowDisposed();

			if (string.IsNullOrEmpty(analytics)) {
				throw new ArgumentNullException("analytics");
			}

			using (SqlCommand cmd = marketDb.CreateSqlCommand("Удаление_фильтра", CommandType.StoredProcedure)) {
				cmd.Parameters.AddWithValue("@spid", spid);
				cmd.Parameters.AddWithValue("@Наименование_аналитики", analytics);
				cmd.ExecuteNonQuery();
			}
		}

		void CheckThrowDisposed()
		{
			if (disposed) {
				throw new ObjectDisposedException(typeof(MarketFilter).Name);
			}
		}

		static string Normalize(string str)
		{
			if (str == null) {
				return "NULL";
			}

			return "'" + str + "'";
		}

		/// <summary>
		/// Resets spid to -1 and drops the database reference, after which every public method
		/// throws ObjectDisposedException; calling Dispose twice does no harm.
		/// </summary>
		public void Dispose()
		{
			spid = -1;
			marketDb = null;
			GC.SuppressFinalize(this);
			disposed = true;
		}
	}

	/// <summary>
	/// A serializable exception with the four usual constructors, including the protected one used
	/// for deserialization.
	/// </summary>
	[Serializable]
	public class MarketFilterAnalyticsNotFoundException : Exception
	{
		public MarketFilterAnalyticsNotFoundException()
		{
		}

		public MarketFilterAnalyticsNotFoundException(string message) : base(message)
		{
		}

		public MarketFilterAnalyticsNotFoundException(string message, Exception inner) : base(message, inner)
		{
		}

		protected MarketFilterAnalyticsNotFoundException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) : base(info, context)
		{
		}
	}
}
