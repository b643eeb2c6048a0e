/*
 * Manages a SQL Server temporary table of document codes for the session given by spid. The
 * constructor runs a stored procedure with that spid, InsertDocument adds rows, and Dispose runs a
 * second procedure with the table name. The name is built from the same spid and is exposed
 * through TableName for other queries.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace GaldaTix.Internal
{
    public sealed class MarketDocumentTempTable : IDisposable
    {
        private readonly int spid;
        private readonly MarketDB marketDB;
        private readonly string tableName;
        bool disposed;

        internal MarketDocumentTempTable(MarketDB marketDB, int spid)
        {
            this.marketDB = marketDB;
            this.spid = spid;

            // The ## prefix makes this a global temporary table, visible to other connections; the
            // spid suffix keeps names apart, e.g. spid 57 gives ##Документы_для_образца_57.
            this.tableName = string.Format("##Документы_для_образца_{0}", spid);
            CreateTable();
        }

        public string TableName
        {
            get { return this.tableName; }
        }

        public void InsertDocument(params int[] idDoc)
        {
            if (disposed)
                throw new ObjectDisposedException(GetType().ToString());

            StringBuilder sb = new StringBuilder();
            // One insert statement per id goes into a single batch sent as one command; with no
            // ids the batch text is empty.
            foreach (int id in idDoc)
                sb.AppendFormat("insert into [{0}] ([Код документа]) values({1})", this.tableName, id).AppendLine();

            using (var cmd = this.marketDB.CreateSqlCommand(sb.ToString()))
                cmd.ExecuteNonQuery();
        }

        public void Dispose()
        {
            DisposeCore();
        }

        private void DisposeCore()
        {
            if (disposed)
                return;

            // disposed is set only after the drop returns, so if DeleteTable throws, a later
            // Dispose tries again.
            DeleteTable();

            this.disposed = true;
        }

        private void CreateTable()
        {
            using (var cmd = this.marketDB.CreateSqlCommand("Документы_для_образца_новая_таблица", CommandType.StoredProcedure))
            {
                cmd.Parameters.AddWithValue("@spid", this.spid);
                cmd.ExecuteNonQuery();
            }
        }

        private void DeleteTable()
        {
            using (var cmd = this.marketDB.CreateSqlCommand("Удаление_временной_таблицы", CommandType.StoredProcedure))
            {
                cmd.Parameters.AddWithValue("@Таблица", this.tableName);
                cmd.ExecuteNonQuery();
            }
        }
    }
}
