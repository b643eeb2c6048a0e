// Stand-in for the Market database server (SQL Server can't be had here): the contract between
// the TDS front end (which decodes RPC calls and encodes results) and the stored procedures
// (Procedures*.cs), which run real logic over the SQLite database.
using System;
using System.Collections.Generic;
using Microsoft.Data.Sqlite;

namespace MarketServer
{
	/// <summary>One call of a stored procedure (RPC request, or `exec Name args` text).</summary>
	public sealed partial class ProcCall
	{
		/// <summary>The calling session (Spid, UserName, HostName, ProgramName, Database).</summary>
		public Session Session;

		/// <summary>The database; the procedure runs inside the session's transaction, if any.</summary>
		public SqliteConnection Db;

		/// <summary>Arguments by name without '@' (case-insensitive); NULL is DBNull.Value.
		/// Positional arguments (`exec Name 'a', 5`) come as "#0", "#1", ...
		/// A parameter sent as DEFAULT is absent.</summary>
		public Dictionary<string, object> Args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		/// <summary>Values of the OUTPUT parameters, by name without '@'.</summary>
		public Dictionary<string, object> Outputs = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

		/// <summary>RETURN status.</summary>
		public int ReturnStatus;

		/// <summary>Result sets to send, in order.</summary>
		public List<ResultSet> Results = new List<ResultSet>();
	}

	/// <summary>A stored procedure: registered by name in Procedures.</summary>
	[AttributeUsage(AttributeTargets.Method)]
	public sealed class ProcedureAttribute : Attribute
	{
		public ProcedureAttribute(string name) { Name = name; }
		public string Name { get; }
	}
}
