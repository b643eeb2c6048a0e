// Stand-in for the Market SQL Server: runs T-SQL batches on SQLite after rewriting the forms the
// program sends (table hints, N'..', TOP, @@SPID, master.dbo.sys*, dbo., ##temp tables,
// IF NOT EXISTS(..) INSERT, exec/bare procedure calls, statements without separators).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace MarketServer
{
	/// <summary>
	/// Unlike SQL Server, nothing here parses T-SQL: Mask hides literals and comments, Split
	/// guesses statement ends from separators and leading keywords, and each piece is rewritten
	/// with its literals put back and run on SQLite, or handed to Rpc.Call when it names a
	/// procedure.
	/// </summary>
	static class Batch
	{
		/// <summary>Runs a script (schema or data file), batches separated by GO lines. Errors stop the server.</summary>
		public static void RunScript(Session s, string text)
		{
			foreach (string b in Regex.Split(text, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
			{
				if (b.Trim().Length == 0) continue;
				var w = new TdsWriter();
				if (!SqlBatch(s, w, b)) throw new Exception("script failed: " + w.LastError + "\n" + b);
			}
		}

		/// <summary>Runs a batch; writes its results. Returns false after an error.</summary>
		public static bool SqlBatch(Session s, TdsWriter w, string text, Dictionary<string, object> args = null, bool inProc = false)
		{
			List<string> pieces;
			string masked = Mask(text, out pieces);
			List<string> statements = Split(masked);
			for (int i = 0; i < statements.Count; i++)
			{
				try
				{
					Statement(s, w, statements[i], pieces, args, i == 0, inProc ? (byte)0xFF : (byte)0xFD);
				}
				catch (Exception e)
				{
					// Any error ends the whole batch here, whereas SQL Server ends only the
					// statement for many errors and goes on with the rest of the batch.
					Rpc.WriteError(w, e, null);
					if (!inProc) w.Done(0x02, 0, 0);
					return false;
				}
			}
			if (!inProc) w.Finish();
			return true;
		}

		static readonly Regex ProcCallRx = new Regex(@"^(?:EXEC(?:UTE)?\s+)?(?:@\w+\s*=\s*)?((?:\u0001\d+\u0002|[\w#]+)(?:\.(?:\u0001\d+\u0002|[\w#]+))*)(?:\s+(.*))?$", RegexOptions.Singleline | RegexOptions.IgnoreCase);

		static void Statement(Session s, TdsWriter w, string st, List<string> pieces, Dictionary<string, object> args, bool first, byte done)
		{
			st = st.Trim();
			bool exec = Regex.IsMatch(st, @"^EXEC(UTE)?\s", RegexOptions.IgnoreCase);
			Match pm = ProcCallRx.Match(st);
			if (pm.Success && (exec || first))
			{
				string name = Unmask(pm.Groups[1].Value, pieces).Replace("[", "").Replace("]", "");
				if (name.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase)) name = name.Substring(4);
				if (exec || Rpc.IsProcedure(name))
				{
					var c = new ProcCall { Session = s, Db = Server.Db };
					ParseArgs(pm.Groups[2].Value, pieces, args, c);
					Rpc.Call(w, c, name, null);
					return;
				}
			}
			Match m = Regex.Match(st, @"^IF\s+NOT\s+EXISTS\s*\(", RegexOptions.IgnoreCase);
			if (m.Success)
			{
				int end = Close(st, m.Length - 1);
				string cond = st.Substring(m.Length, end - m.Length);
				Match ins = Regex.Match(st.Substring(end + 1), @"^\s*(INSERT\s+INTO\s+.*?)\s*VALUES\s*\((.*)\)\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
				// Only IF NOT EXISTS(...) followed by INSERT ... VALUES is accepted, turned into
				// INSERT ... SELECT ... WHERE NOT EXISTS; SQL Server takes any statement or block
				// after the condition.
				if (!ins.Success) throw new NotSupportedException("IF NOT EXISTS without INSERT ... VALUES");
				st = ins.Groups[1].Value + " SELECT " + ins.Groups[2].Value + " WHERE NOT EXISTS(" + cond + ")";
			}
			string sql = Unmask(Rewrite(st, s), pieces);
			int changed;
			ResultSet rs = Sql.Run(Server.Db, sql, args, out changed);
			if (rs != null) { w.Result(rs); w.Done(0x11, 0xC1, rs.Rows.Count, done); }
			else w.Done(0x11, 0, changed, done);
		}

		static int Close(string s, int open)
		{
			int depth = 0;
			for (int i = open; i < s.Length; i++)
			{
				if (s[i] == '(') depth++;
				else if (s[i] == ')' && --depth == 0) return i;
			}
			throw new FormatException("unbalanced parentheses");
		}

		/// <summary>Positional or named arguments of `exec Name 'a', 5, @x='y'`.</summary>
		static void ParseArgs(string text, List<string> pieces, Dictionary<string, object> vars, ProcCall c)
		{
			if (string.IsNullOrWhiteSpace(text)) return;
			int pos = 0;
			foreach (string part in SplitTop(text, ','))
			{
				string a = part.Trim();
				a = Regex.Replace(a, @"\s+OUT(PUT)?$", "", RegexOptions.IgnoreCase);
				string name = null;
				Match m = Regex.Match(a, @"^@(\w+)\s*=\s*(.*)$", RegexOptions.Singleline);
				if (m.Success) { name = m.Groups[1].Value; a = m.Groups[2].Value.Trim(); }
				object v;
				string u = Unmask(a, pieces);
				if (a.Equals("DEFAULT", StringComparison.OrdinalIgnoreCase)) { pos++; continue; }
				if (a.Equals("NULL", StringComparison.OrdinalIgnoreCase)) v = DBNull.Value;
				else if (u.StartsWith("'")) v = u.Substring(1, u.Length - 2).Replace("''", "'");
				else if (u.StartsWith("@"))
				{
					if (vars == null || !vars.TryGetValue(u, out v)) throw new Exception("Must declare the scalar variable \"" + u + "\".");
					v = v ?? DBNull.Value;
				}
				else
				{
					int iv; decimal dv;
					if (int.TryParse(u, NumberStyles.Integer, CultureInfo.InvariantCulture, out iv)) v = iv;
					else if (decimal.TryParse(u, NumberStyles.Float, CultureInfo.InvariantCulture, out dv)) v = dv;
					else v = u;
				}
				c.Args[name ?? "#" + pos] = v;
				pos++;
			}
		}

		static List<string> SplitTop(string s, char sep)
		{
			var r = new List<string>();
			int depth = 0, start = 0;
			for (int i = 0; i < s.Length; i++)
			{
				if (s[i] == '(') depth++;
				else if (s[i] == ')') depth--;
				else if (s[i] == sep && depth == 0) { r.Add(s.Substring(start, i - start)); start = i + 1; }
			}
			r.Add(s.Substring(start));
			return r;
		}

		/// <summary>Replaces string literals, bracketed names and comments by placeholders (\u0001n\u0002);
		/// drops the N of N'..'.</summary>
		public static string Mask(string text, out List<string> pieces)
		{
			pieces = new List<string>();
			var sb = new StringBuilder();
			int i = 0;
			while (i < text.Length)
			{
				char ch = text[i];
				if (ch == '\'' || ch == '[' || ch == '"')
				{
					char close = ch == '[' ? ']' : ch;
					int j = i + 1;
					while (j < text.Length)
					{
						if (text[j] == close)
						{
							if (j + 1 < text.Length && text[j + 1] == close) { j += 2; continue; }
							break;
						}
						j++;
					}
					// An unclosed quote or bracket runs to the end of the text here, where SQL
					// Server reports an error.
					string lit = text.Substring(i, Math.Min(j + 1, text.Length) - i);
					if (ch == '"') lit = "[" + lit.Substring(1, lit.Length - 2) + "]";
					sb.Append('\u0001').Append(pieces.Count).Append('\u0002');
					pieces.Add(lit);
					i = j + 1;
				}
				else if ((ch == 'N' || ch == 'n') && i + 1 < text.Length && text[i + 1] == '\'' && (i == 0 || !IsWord(text[i - 1]))) i++;
				else if (ch == '-' && i + 1 < text.Length && text[i + 1] == '-')
				{
					while (i < text.Length && text[i] != '\n') i++;
				}
				else if (ch == '/' && i + 1 < text.Length && text[i + 1] == '*')
				{
					int j = text.IndexOf("*/", i + 2, StringComparison.Ordinal);
					i = j < 0 ? text.Length : j + 2;
					sb.Append(' ');
				}
				else { sb.Append(ch); i++; }
			}
			return sb.ToString();
		}

		static bool IsWord(char c) { return char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#'; }

		public static string Unmask(string masked, List<string> pieces)
		{
			return Regex.Replace(masked, "\u0001(\\d+)\u0002", m => pieces[int.Parse(m.Groups[1].Value)]);
		}

		static readonly Regex StatementStart = new Regex(@"^\s*(INSERT|UPDATE|DELETE|IF|EXEC|EXECUTE|DROP|CREATE)\b", RegexOptions.IgnoreCase);

		/// <summary>Splits a masked batch at ';' and before lines that begin a new statement.</summary>
		static List<string> Split(string masked)
		{
			var r = new List<string>();
			var cur = new StringBuilder();
			int depth = 0;
			bool inCreate = false;
			string[] lines = masked.Split('\n');
			for (int li = 0; li < lines.Length; li++)
			{
				string line = lines[li];
				if (depth == 0 && cur.ToString().Trim().Length > 0 && StatementStart.IsMatch(line) && !inCreate
					&& !Regex.IsMatch(cur.ToString(), @"\b(UNION|ALL|EXCEPT|INTERSECT|THEN|ELSE|BEGIN|AS)\s*$", RegexOptions.IgnoreCase))
				{
					r.Add(cur.ToString()); cur.Clear();
				}
				foreach (char ch in line)
				{
					if (ch == '(') depth++;
					else if (ch == ')') depth--;
					if (ch == ';' && depth == 0 && !inCreate)
					{
						r.Add(cur.ToString()); cur.Clear();
						continue;
					}
					cur.Append(ch);
				}
				cur.Append('\n');
				// CREATE TRIGGER bodies keep their own ';' up to END.
				string t = cur.ToString();
				if (!inCreate && Regex.IsMatch(t, @"^\s*CREATE\s+(TEMP\s+)?TRIGGER\b", RegexOptions.IgnoreCase)) inCreate = true;
				if (inCreate && Regex.IsMatch(line, @"^\s*END\s*;?\s*$", RegexOptions.IgnoreCase)) { inCreate = false; r.Add(t.TrimEnd().TrimEnd(';')); cur.Clear(); }
			}
			if (cur.ToString().Trim().Length > 0) r.Add(cur.ToString());
			r.RemoveAll(x => x.Trim().Length == 0);
			return r;
		}

		/// <summary>T-SQL to SQLite on a masked statement.</summary>
		static string Rewrite(string st, Session s)
		{
			var o = RegexOptions.IgnoreCase;
			// Locking hints are removed, so they have no effect here.
			st = Regex.Replace(st, @"\bWITH\s*\(\s*(NOLOCK|ROWLOCK|UPDLOCK|READPAST|HOLDLOCK|TABLOCK|PAGLOCK|READUNCOMMITTED)(\s*,\s*\w+)*\s*\)", " ", o);
			st = Regex.Replace(st, @"\bmaster\.dbo\.", "", o);
			st = Regex.Replace(st, @"(?<![\w\u0002])dbo\.", "", o);
			st = Regex.Replace(st, @"@@SPID\b", s.Spid.ToString(CultureInfo.InvariantCulture), o);
			st = Regex.Replace(st, @"@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", o);
			st = Regex.Replace(st, @"\bGETDATE\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f','now','localtime')", o);
			st = Regex.Replace(st, @"\bISNULL\s*\(", "IFNULL(", o);
			st = Regex.Replace(st, @"(?<![\w\u0002\[])(##\w+)", "[$1]");
			Match top = Regex.Match(st, @"\bSELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?", o);
			if (top.Success)
			{
				st = st.Substring(0, top.Index) + "SELECT " + top.Groups[1].Value + st.Substring(top.Index + top.Length);
				st = st.TrimEnd() + " LIMIT " + top.Groups[2].Value;
			}
			return st;
		}
	}
}
