// Stand-in for the Market database server (SQL Server can't be had here): sessions, result sets
// and the helpers the stored procedures (Procedures*.cs) use to run SQLite statements.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Reflection;
using Microsoft.Data.Sqlite;
using SQLitePCL;

namespace MarketServer
{
	/// <summary>One client session (one TDS connection).</summary>
	public sealed class Session
	{
		public int Spid;
		public string UserName = "", HostName = "", ProgramName = "", Database = "Market";
		/// <summary>The application role set by sp_setapprole, or null.</summary>
		public string AppRole;
		/// <summary>Name of the open transaction, or null.</summary>
		public string Transaction;
	}

	/// <summary>A result column: its name and its SQL Server type ("int", "nvarchar(255)", "decimal(18,6)", ...).</summary>
	public sealed class Column
	{
		public string Name, SqlType;
		public Column(string name, string sqlType) { Name = name; SqlType = sqlType; }
	}

	/// <summary>A result set. Values are typed after the column's SQL type (int, short, long, byte,
	/// bool, double, float, decimal, DateTime, string) or null.</summary>
	public sealed class ResultSet
	{
		public List<Column> Columns = new List<Column>();
		public List<object[]> Rows = new List<object[]>();

		public int Index(string column)
		{
			for (int i = 0; i < Columns.Count; i++)
				if (string.Equals(Columns[i].Name, column, StringComparison.OrdinalIgnoreCase)) return i;
			throw new ArgumentException("No column " + column);
		}

		/// <summary>Overrides a column's SQL type and converts its values.</summary>
		public ResultSet Type(string column, string sqlType)
		{
			int i = Index(column);
			Columns[i].SqlType = sqlType;
			foreach (object[] row in Rows) row[i] = Sql.ToClr(row[i], sqlType);
			return this;
		}
	}

	public sealed partial class ProcCall
	{
		/// <summary>The argument, or null when absent, DEFAULT or NULL.</summary>
		public object Arg(string name)
		{
			object v;
			if (!Args.TryGetValue(name.TrimStart('@'), out v) || v is DBNull) return null;
			return v;
		}

		public int ArgInt(string name, int dflt)
		{
			object v = Arg(name);
			if (v == null || (v is string && ((string)v).Trim() == "")) return dflt;
			if (v is bool) return (bool)v ? 1 : 0;
			return Convert.ToInt32(v is string ? decimal.Parse((string)v, CultureInfo.InvariantCulture) : v, CultureInfo.InvariantCulture);
		}

		public string ArgStr(string name, string dflt)
		{
			object v = Arg(name);
			if (v == null) return dflt;
			if (v is DateTime) return Sql.DateText((DateTime)v);
			return Convert.ToString(v, CultureInfo.InvariantCulture);
		}

		/// <summary>Runs SQLite statements (args bound to $0, $1, ...); returns the last result set.</summary>
		public ResultSet Query(string sqliteSql, params object[] args) { int n; return Sql.Run(Db, sqliteSql, Sql.Positional(args), out n) ?? new ResultSet(); }

		/// <summary>Runs SQLite statements; returns the number of rows changed.</summary>
		public int Execute(string sqliteSql, params object[] args) { int n; Sql.Run(Db, sqliteSql, Sql.Positional(args), out n); return n; }

		/// <summary>The first value of the first row, or null.</summary>
		public object Scalar(string sqliteSql, params object[] args)
		{
			ResultSet rs = Query(sqliteSql, args);
			return rs.Rows.Count > 0 && rs.Columns.Count > 0 ? rs.Rows[0][0] : null;
		}

		/// <summary>Adds the result set to the ones sent to the client.</summary>
		public ResultSet Return(ResultSet rs) { Results.Add(rs); return rs; }
	}

	/// <summary>The [Procedure] methods of Procedures, found by reflection.</summary>
	public static class ProcedureRegistry
	{
		static Dictionary<string, Action<ProcCall>> procs;

		public static Action<ProcCall> Find(string name)
		{
			if (procs == null)
			{
				var d = new Dictionary<string, Action<ProcCall>>(StringComparer.OrdinalIgnoreCase);
				foreach (Type t in typeof(ProcedureRegistry).Assembly.GetTypes())
					foreach (MethodInfo m in t.GetMethods(BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic))
					{
						var a = m.GetCustomAttribute<ProcedureAttribute>();
						if (a != null) d[a.Name] = (Action<ProcCall>)Delegate.CreateDelegate(typeof(Action<ProcCall>), m);
					}
				procs = d;
			}
			Action<ProcCall> p;
			if (name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) name = name.Substring(4);
			return procs.TryGetValue(name.Trim('[', ']'), out p) ? p : null;
		}
	}

	/// <summary>Runs SQLite statements through the raw API, so that declared column types are kept.</summary>
	public static class Sql
	{
		public static string DateText(DateTime d) { return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture); }

		public static Dictionary<string, object> Positional(object[] args)
		{
			var d = new Dictionary<string, object>();
			for (int i = 0; args != null && i < args.Length; i++) d["$" + i] = args[i];
			return d;
		}

		/// <summary>Runs every statement of sql; returns the last result set (null if none) and the rows changed.</summary>
		public static ResultSet Run(SqliteConnection db, string sql, Dictionary<string, object> args, out int changed)
		{
			sqlite3 h = db.Handle;
			ResultSet last = null;
			changed = 0;
			string rest = sql;
			while (!string.IsNullOrWhiteSpace(rest))
			{
				sqlite3_stmt st;
				string tail;
				if (raw.sqlite3_prepare_v2(h, rest, out st, out tail) != raw.SQLITE_OK)
					throw new SqliteException(raw.sqlite3_errmsg(h).utf8_to_string(), raw.sqlite3_errcode(h));
				rest = tail;
				using (st)
				{
					if (st.IsInvalid) continue;
					int np = raw.sqlite3_bind_parameter_count(st);
					for (int i = 1; i <= np; i++)
					{
						string pn = raw.sqlite3_bind_parameter_name(st, i).utf8_to_string();
						object v = null;
						if (pn != null && args != null && !args.TryGetValue(pn, out v) && !args.TryGetValue(pn.Substring(1), out v)
							&& !args.TryGetValue("@" + pn.Substring(1), out v))
							throw new SqliteException("Must declare the scalar variable \"" + pn + "\".", 1);
						Bind(st, i, v);
					}
					int nc = raw.sqlite3_column_count(st);
					ResultSet rs = null;
					if (nc > 0)
					{
						rs = new ResultSet();
						for (int i = 0; i < nc; i++)
							rs.Columns.Add(new Column(raw.sqlite3_column_name(st, i).utf8_to_string(), raw.sqlite3_column_decltype(st, i).utf8_to_string()));
					}
					int rc;
					while ((rc = raw.sqlite3_step(st)) == raw.SQLITE_ROW)
					{
						var row = new object[nc];
						for (int i = 0; i < nc; i++)
						{
							switch (raw.sqlite3_column_type(st, i))
							{
								case raw.SQLITE_INTEGER: row[i] = raw.sqlite3_column_int64(st, i); break;
								case raw.SQLITE_FLOAT: row[i] = raw.sqlite3_column_double(st, i); break;
								case raw.SQLITE_TEXT: row[i] = raw.sqlite3_column_text(st, i).utf8_to_string(); break;
								case raw.SQLITE_BLOB: row[i] = raw.sqlite3_column_blob(st, i).ToArray(); break;
								default: row[i] = null; break;
							}
						}
						rs.Rows.Add(row);
					}
					if (rc != raw.SQLITE_DONE)
						throw new SqliteException(raw.sqlite3_errmsg(h).utf8_to_string(), rc);
					if (rs != null)
					{
						for (int i = 0; i < nc; i++)
						{
							string t = rs.Columns[i].SqlType;
							if (string.IsNullOrEmpty(t)) t = rs.Columns[i].SqlType = TypeOfValues(rs, i);
							foreach (object[] row in rs.Rows) row[i] = ToClr(row[i], t);
						}
						last = rs;
					}
					else changed += raw.sqlite3_changes(h);
				}
			}
			return last;
		}

		static void Bind(sqlite3_stmt st, int i, object v)
		{
			if (v == null || v is DBNull) raw.sqlite3_bind_null(st, i);
			else if (v is string) raw.sqlite3_bind_text(st, i, (string)v);
			else if (v is bool) raw.sqlite3_bind_int64(st, i, (bool)v ? 1 : 0);
			else if (v is DateTime) raw.sqlite3_bind_text(st, i, DateText((DateTime)v));
			else if (v is double || v is float || v is decimal) raw.sqlite3_bind_double(st, i, Convert.ToDouble(v, CultureInfo.InvariantCulture));
			else if (v is byte[]) raw.sqlite3_bind_blob(st, i, (byte[])v);
			else if (v is Guid) raw.sqlite3_bind_text(st, i, v.ToString());
			else raw.sqlite3_bind_int64(st, i, Convert.ToInt64(v, CultureInfo.InvariantCulture));
		}

		static string TypeOfValues(ResultSet rs, int i)
		{
			// Any real value makes the column float (COALESCE(x, 0) gives an integer 0 in other rows).
			if (rs.Rows.Exists(row => row[i] is double)) return "float";
			foreach (object[] row in rs.Rows)
			{
				object v = row[i];
				if (v is long) return (long)v >= int.MinValue && (long)v <= int.MaxValue ? "int" : "bigint";
				if (v is byte[]) return "varbinary(8000)";
				if (v != null) return "nvarchar(4000)";
			}
			return "int";
		}

		/// <summary>The base name of a SQL type, lower case, without its length: "decimal(18,6)" -> "decimal".</summary>
		public static string BaseType(string sqlType)
		{
			string t = (sqlType ?? "").Trim().ToLowerInvariant();
			int p = t.IndexOf('(');
			return (p < 0 ? t : t.Substring(0, p)).Trim();
		}

		/// <summary>Converts a SQLite (or CLR) value to the CLR type of the SQL Server type.</summary>
		public static object ToClr(object v, string sqlType)
		{
			if (v == null || v is DBNull) return null;
			var ci = CultureInfo.InvariantCulture;
			switch (BaseType(sqlType))
			{
				case "int": case "integer": return v is string ? (int)decimal.Parse((string)v, ci) : Convert.ToInt32(v, ci);
				case "smallint": return v is string ? (short)decimal.Parse((string)v, ci) : Convert.ToInt16(v, ci);
				case "bigint": return v is string ? (long)decimal.Parse((string)v, ci) : Convert.ToInt64(v, ci);
				case "tinyint": return v is string ? (byte)decimal.Parse((string)v, ci) : Convert.ToByte(v, ci);
				case "bit":
					if (v is string) { string s = ((string)v).Trim(); return s == "1" || s.Equals("true", StringComparison.OrdinalIgnoreCase); }
					return Convert.ToInt64(v, ci) != 0;
				case "float": case "double": return v is string ? double.Parse((string)v, ci) : Convert.ToDouble(v, ci);
				case "real": return v is string ? float.Parse((string)v, ci) : Convert.ToSingle(v, ci);
				case "decimal": case "numeric": case "money": case "smallmoney":
					if (v is string) return decimal.Parse((string)v, NumberStyles.Float, ci);
					if (v is double) return (decimal)(double)v;
					return Convert.ToDecimal(v, ci);
				case "datetime": case "smalldatetime": case "date": case "datetime2":
					if (v is DateTime) return v;
					if (v is string) return ParseDate((string)v);
					return new DateTime(1900, 1, 1).AddDays(Convert.ToDouble(v, ci));
				case "varbinary": case "binary": case "image": return v is byte[] ? v : v;
				default:
					if (v is DateTime) return DateText((DateTime)v);
					if (v is bool) return (bool)v ? "1" : "0";
					return Convert.ToString(v, ci);
			}
		}

		static readonly string[] dateFormats = {
			"yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss",
			"dd.MM.yy HH:mm:ss", "dd.MM.yyyy HH:mm:ss", "dd.MM.yy", "dd.MM.yyyy", "d.M.yyyy", "d.M.yy", "yyyyMMdd", "yyyyMMdd HH:mm:ss" };

		/// <summary>Parses the date texts the program and the database use (two-digit years included).</summary>
		public static DateTime ParseDate(string s)
		{
			DateTime d;
			if (DateTime.TryParseExact(s.Trim(), dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, out d)) return d;
			return DateTime.Parse(s, CultureInfo.InvariantCulture);
		}
	}
}
