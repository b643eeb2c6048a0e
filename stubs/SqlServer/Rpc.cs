// Stand-in for the Market SQL Server: RPC requests (stored procedures with named, DEFAULT and
// output parameters and a return status; sp_executesql; sp_setapprole) and transaction-manager
// requests (begin/commit/rollback of a named transaction).
using System;
using System.Collections.Generic;
using Microsoft.Data.Sqlite;

namespace MarketServer
{
	static class Rpc
	{
		internal sealed class Param { public string Name; public int Status; public object Value; public int Ordinal; }

		public static bool IsProcedure(string name)
		{
			return name.Equals("sp_setapprole", StringComparison.OrdinalIgnoreCase) || name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)
				|| ProcedureRegistry.Find(name) != null;
		}

		public static void Run(Session s, TdsWriter w, byte[] m)
		{
			int h = BitConverter.ToInt32(m, 0);
			var r = new TdsReader(m, h >= 4 && h <= m.Length ? h : 0);
			while (r.More)
			{
				int nl = r.UShort();
				string name;
				// Only procedure number 10 (sp_executesql) is known here; any other number becomes
				// a name like sp_#12 that matches no registered procedure, so the call fails with
				// 2812, unlike SQL Server, which runs those numbered procedures.
				if (nl == 0xFFFF) { int id = r.UShort(); name = id == 10 ? "sp_executesql" : "sp_#" + id; }
				else name = r.Unicode(nl);
				r.UShort();
				var pars = new List<Param>();
				while (r.More && r.Peek != 0x80 && r.Peek != 0xFF && r.Peek != 0xFE)
					pars.Add(new Param { Name = r.BVarChar(), Status = r.Byte(), Value = r.TypedValue(), Ordinal = pars.Count });
				if (r.More) r.Byte();
				try
				{
					Execute(s, w, name, pars);
				}
				catch (Exception e)
				{
					WriteError(w, e, name);
					w.Done(0x03, 0, 0, 0xFE);
				}
			}
			w.Finish();
		}

		static void Execute(Session s, TdsWriter w, string name, List<Param> pars)
		{
			name = name.Replace("[", "").Replace("]", "");
			if (name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) name = name.Substring(4);
			if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
			{
				var args = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
				for (int i = 2; i < pars.Count; i++) args[pars[i].Name.StartsWith("@") ? pars[i].Name : "@" + pars[i].Name] = pars[i].Value;
				// The declarations string in pars[1] is skipped, so declared parameter types and
				// OUTPUT markers are not applied as SQL Server applies them; each later parameter
				// is passed with the value as sent.
				if (!Batch.SqlBatch(s, w, (string)pars[0].Value, args, true)) { w.Done(0x03, 0, 0, 0xFE); return; }
				w.ReturnStatus(0);
				w.Done(0x01, 0, 0, 0xFE);
				return;
			}
			var c = new ProcCall { Session = s, Db = Server.Db };
			var outs = new List<Param>();
			for (int i = 0; i < pars.Count; i++)
			{
				Param p = pars[i];
				string key = p.Name.Length == 0 ? "#" + i : p.Name.TrimStart('@');
				if ((p.Status & 0x01) != 0) outs.Add(p);
				if ((p.Status & 0x02) != 0) continue;
				c.Args[key] = p.Value ?? DBNull.Value;
			}
			Call(w, c, name, outs);
		}

		/// <summary>Runs a procedure inside a savepoint and writes its results, return status and outputs.</summary>
		public static void Call(TdsWriter w, ProcCall c, string name, List<Param> outs)
		{
			Action<ProcCall> proc = ProcedureRegistry.Find(name);
			if (proc == null && name.Equals("sp_setapprole", StringComparison.OrdinalIgnoreCase)) proc = SetAppRole;
			if (proc == null) throw new ServerError(2812, "Could not find stored procedure '" + name + "'.");
			int n;
			// A thrown error rolls back all of the procedure's writes, whereas SQL Server by
			// default keeps the statements that completed before the error.
			Sql.Run(c.Db, "SAVEPOINT proc_call", null, out n);
			try
			{
				proc(c);
				Sql.Run(c.Db, "RELEASE proc_call", null, out n);
			}
			catch (Exception)
			{
				try { Sql.Run(c.Db, "ROLLBACK TO proc_call; RELEASE proc_call", null, out n); } catch (Exception) { }
				throw;
			}
			foreach (ResultSet rs in c.Results)
			{
				w.Result(rs);
				w.Done(0x11, 0xC1, rs.Rows.Count, 0xFF);
			}
			w.ReturnStatus(c.ReturnStatus);
			if (outs != null)
				foreach (Param p in outs)
				{
					object v;
					if (!c.Outputs.TryGetValue(p.Name.TrimStart('@'), out v)) v = p.Value;
					w.ReturnValue(p.Ordinal, p.Name.StartsWith("@") ? p.Name : "@" + p.Name, v is DBNull ? null : v);
				}
			w.Done(0x01, 0, 0, 0xFE);
		}

		/// <summary>sp_setapprole: the application role Market_User, with whatever password the program sends.</summary>
		static void SetAppRole(ProcCall c)
		{
			string role = c.ArgStr("rolename", c.ArgStr("#0", ""));
			if (!role.Equals("Market_User", StringComparison.OrdinalIgnoreCase))
				throw new ServerError(15281, "Application role '" + role + "' does not exist or the password is incorrect.");
			c.Session.AppRole = role;
		}

		public static void WriteError(TdsWriter w, Exception e, string proc)
		{
			int number = 50000;
			var se = e as ServerError;
			if (se != null) number = se.Number;
			else if (e is SqliteException && e.Message.Contains("no such table")) number = 208;
			else if (e is SqliteException && e.Message.Contains("no such column")) number = 207;
			w.LastError = e.Message;
			w.Error(number, 1, 16, e.Message, proc);
			if (!(e is ServerError) && !(e is SqliteException)) Console.Error.WriteLine(e);
		}

		public static void TransactionManager(Session s, TdsWriter w, byte[] m)
		{
			int h = BitConverter.ToInt32(m, 0);
			var r = new TdsReader(m, h >= 4 && h <= m.Length ? h : 0);
			int req = r.UShort();
			byte[] desc = BitConverter.GetBytes((long)s.Spid << 32 | 1);
			int n;
			try
			{
				switch (req)
				{
					case 5:
						r.Byte();
						string name = r.More ? r.Unicode(r.Byte() / 2) : ""; // SqlClient sends the length in bytes
						// Only one open transaction per session is allowed, whereas SQL Server
						// would nest a second BEGIN.
						if (s.Transaction != null) throw new ServerError(50000, "A transaction is already open.");
						Sql.Run(Server.Db, "BEGIN", null, out n);
						s.Transaction = name;
						w.EnvBytes(8, desc, new byte[0]);
						break;
					case 7:
					case 8:
						string tn = r.More ? r.Unicode(r.Byte() / 2) : "";
						if (s.Transaction == null)
							throw new ServerError(req == 7 ? 3902 : 3903, "The " + (req == 7 ? "COMMIT" : "ROLLBACK") + " TRANSACTION request has no corresponding BEGIN TRANSACTION.");
						Sql.Run(Server.Db, req == 7 ? "COMMIT" : "ROLLBACK", null, out n);
						s.Transaction = null;
						w.EnvBytes(req == 7 ? 9 : 10, new byte[0], desc);
						break;
					default:
						throw new ServerError(50000, "Transaction manager request " + req + " is not supported.");
				}
				w.Done(0, 0, 0);
			}
			catch (Exception e)
			{
				WriteError(w, e, null);
				w.Done(0x02, 0, 0);
			}
		}
	}

	/// <summary>An error with a SQL Server error number.</summary>
	public sealed class ServerError : Exception
	{
		public readonly int Number;
		public ServerError(int number, string message) : base(message) { Number = number; }
	}
}
