// Stand-in for the Market SQL Server: TDS token writing and reading (MS-TDS 2.2.5-2.2.7), with the
// SQL Server types the program unboxes (int, smallint, bit, decimal, float, datetime, nvarchar).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;

namespace MarketServer
{
	static class Tds
	{
		/// <summary>The text of a SQL batch message, after its ALL_HEADERS.</summary>
		public static string SqlText(byte[] m)
		{
			int h = BitConverter.ToInt32(m, 0);
			// The ALL_HEADERS block is skipped unread, so a transaction descriptor or other header
			// in it has no effect here.
			if (h < 4 || h > m.Length) h = 0;
			return Encoding.Unicode.GetString(m, h, m.Length - h);
		}

		public static readonly DateTime Base = new DateTime(1900, 1, 1);
	}

	/// <summary>Builds a tabular-result message.</summary>
	sealed class TdsWriter
	{
		readonly MemoryStream m = new MemoryStream();

		public byte[] ToArray() { return m.ToArray(); }
		public void Byte(int b) { m.WriteByte((byte)b); }
		public void Bytes(byte[] b) { m.Write(b, 0, b.Length); }
		public void BytesN(byte[] b, int n) { m.Write(b, 0, n); }
		public void UShort(int v) { Byte(v); Byte(v >> 8); }
		public void Int(int v) { Bytes(BitConverter.GetBytes(v)); }
		public void Long(long v) { Bytes(BitConverter.GetBytes(v)); }
		public void BVarChar(string s) { s = s ?? ""; if (s.Length > 255) s = s.Substring(0, 255); Byte(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }
		public void UsVarChar(string s) { s = s ?? ""; UShort(s.Length); Bytes(Encoding.Unicode.GetBytes(s)); }

		int lastDone = -1;
		public string LastError;

		public void Done(int status, int curCmd, long rows, byte token = 0xFD)
		{
			if (token != 0xFF) lastDone = (int)m.Position + 1;
			Byte(token); UShort(status); UShort(curCmd); Long(rows);
		}

		/// <summary>Clears DONE_MORE on the last DONE/DONEPROC (or writes a final DONE).</summary>
		public void Finish()
		{
			if (lastDone < 0) { Done(0, 0, 0); return; }
			byte[] b = m.GetBuffer();
			b[lastDone] &= 0xFE;
		}

		public void EnvChange(int type, string nv, string ov)
		{
			var t = new TdsWriter();
			t.Byte(type); t.BVarChar(nv); t.BVarChar(ov);
			byte[] b = t.ToArray();
			Byte(0xE3); UShort(b.Length); Bytes(b);
		}

		public static readonly byte[] Collation = { 0x19, 0x04, 0xD0, 0x00, 0x00 }; // Cyrillic_General_CI_AS

		public void EnvCollation() { Byte(0xE3); UShort(1 + 1 + 5 + 1); Byte(7); Byte(5); Bytes(Collation); Byte(0); }

		public void EnvBytes(int type, byte[] nv, byte[] ov)
		{
			Byte(0xE3); UShort(3 + nv.Length + ov.Length); Byte(type);
			Byte(nv.Length); Bytes(nv); Byte(ov.Length); Bytes(ov);
		}

		public void LoginAck()
		{
			var t = new TdsWriter();
			t.Byte(1); t.Bytes(new byte[] { 0x74, 0, 0, 4 }); t.BVarChar("Microsoft SQL Server"); t.Bytes(new byte[] { 10, 50, 0x06, 0x40 });
			byte[] b = t.ToArray();
			Byte(0xAD); UShort(b.Length); Bytes(b);
		}

		public void Error(int number, int state, int cls, string msg, string proc, int line = 1)
		{
			var t = new TdsWriter();
			t.Int(number); t.Byte(state); t.Byte(cls); t.UsVarChar(msg); t.BVarChar("MARKETSRV"); t.BVarChar(proc ?? ""); t.Int(line);
			byte[] b = t.ToArray();
			Byte(0xAA); UShort(b.Length); Bytes(b);
		}

		public void ReturnStatus(int v) { Byte(0x79); Int(v); }

		/// <summary>COLMETADATA and ROW tokens of a result set.</summary>
		public void Result(ResultSet rs)
		{
			var types = new TypeInfo[rs.Columns.Count];
			Byte(0x81); UShort(rs.Columns.Count);
			for (int i = 0; i < types.Length; i++)
			{
				types[i] = TypeInfo.Of(rs.Columns[i].SqlType, rs, i);
				// Each column is flagged nullable, whatever its declared type.
				Int(0); UShort(0x0001 | 0x0008);
				types[i].Write(this);
				BVarChar(rs.Columns[i].Name);
			}
			foreach (object[] row in rs.Rows)
			{
				Byte(0xD1);
				for (int i = 0; i < types.Length; i++) types[i].WriteValue(this, row[i]);
			}
		}

		/// <summary>A RETURNVALUE token for an output parameter.</summary>
		public void ReturnValue(int ordinal, string name, object value)
		{
			TypeInfo t = TypeInfo.OfValue(value);
			// The type comes from the CLR type of the value, not from the parameter's declared
			// type as SQL Server sends it; a null goes out as nvarchar.
			Byte(0xAC); UShort(ordinal); BVarChar(name); Byte(1); Int(0); UShort(1);
			t.Write(this);
			t.WriteValue(this, value);
		}
	}

	/// <summary>A TDS TYPE_INFO: how a column or parameter travels.</summary>
	sealed class TypeInfo
	{
		public byte Tds;      // 0x26 INTN, 0x68 BITN, 0x6D FLTN, 0x6A DECIMALN, 0x6F DATETIMN, 0xE7 NVARCHAR, 0xA5 BIGVARBINARY
		public int Length;    // fixed length, or max length in bytes (0xFFFF = max)
		public byte Precision, Scale;

		public static TypeInfo OfValue(object v)
		{
			if (v == null || v is DBNull || v is string || v is char) return new TypeInfo { Tds = 0xE7, Length = 8000 };
			if (v is int) return new TypeInfo { Tds = 0x26, Length = 4 };
			if (v is short) return new TypeInfo { Tds = 0x26, Length = 2 };
			if (v is long) return new TypeInfo { Tds = 0x26, Length = 8 };
			if (v is byte) return new TypeInfo { Tds = 0x26, Length = 1 };
			if (v is bool) return new TypeInfo { Tds = 0x68, Length = 1 };
			if (v is double) return new TypeInfo { Tds = 0x6D, Length = 8 };
			if (v is float) return new TypeInfo { Tds = 0x6D, Length = 4 };
			if (v is decimal) return new TypeInfo { Tds = 0x6A, Length = 17, Precision = 38, Scale = (byte)Math.Min(20, (decimal.GetBits((decimal)v)[3] >> 16) & 0xFF) };
			if (v is DateTime) return new TypeInfo { Tds = 0x6F, Length = 8 };
			if (v is byte[]) return new TypeInfo { Tds = 0xA5, Length = 8000 };
			return new TypeInfo { Tds = 0xE7, Length = 8000 };
		}

		public static TypeInfo Of(string sqlType, ResultSet rs, int col)
		{
			string b = Sql.BaseType(sqlType);
			int[] a = Args(sqlType);
			switch (b)
			{
				case "int": case "integer": return new TypeInfo { Tds = 0x26, Length = 4 };
				case "smallint": return new TypeInfo { Tds = 0x26, Length = 2 };
				case "bigint": return new TypeInfo { Tds = 0x26, Length = 8 };
				case "tinyint": return new TypeInfo { Tds = 0x26, Length = 1 };
				case "bit": return new TypeInfo { Tds = 0x68, Length = 1 };
				case "float": case "double": return new TypeInfo { Tds = 0x6D, Length = 8 };
				case "real": return new TypeInfo { Tds = 0x6D, Length = 4 };
				// Every date and time type travels as an 8-byte datetime, whereas SQL Server sends
				// date and datetime2 with their own types and smalldatetime in 4 bytes.
				case "datetime": case "smalldatetime": case "date": case "datetime2": return new TypeInfo { Tds = 0x6F, Length = 8 };
				// money and smallmoney go out as decimal with at least 4 decimal places, not as
				// SQL Server's money types.
				case "decimal": case "numeric": case "money": case "smallmoney":
					if (a.Length >= 1 && b != "money" && b != "smallmoney")
						return new TypeInfo { Tds = 0x6A, Length = 17, Precision = (byte)Math.Min(38, a[0]), Scale = (byte)(a.Length > 1 ? a[1] : 0) };
					int scale = b.EndsWith("money") ? 4 : 0;
					foreach (object[] row in rs.Rows)
						if (row[col] is decimal) scale = Math.Max(scale, (decimal.GetBits((decimal)row[col])[3] >> 16) & 0xFF);
					return new TypeInfo { Tds = 0x6A, Length = 17, Precision = 38, Scale = (byte)Math.Min(scale, 20) };
				case "varbinary": case "binary": case "image": return new TypeInfo { Tds = 0xA5, Length = 8000 };
				default:
					// Every other type, varchar and char included, is sent as nvarchar with the
					// fixed collation. A declared length over 4000, or max, gives 8000 bytes,
					// which widens to max only when a row holds more than 4000 characters, so
					// nvarchar(max) is not always sent as max the way SQL Server sends it.
					int len = a.Length > 0 && a[0] > 0 && a[0] <= 4000 ? a[0] * 2 : 8000;
					foreach (object[] row in rs.Rows)
					{
						string s = row[col] as string;
						if (s != null && s.Length * 2 > len) len = s.Length > 4000 ? 0xFFFF : 8000;
					}
					return new TypeInfo { Tds = 0xE7, Length = len };
			}
		}

		static int[] Args(string sqlType)
		{
			int p = (sqlType ?? "").IndexOf('(');
			if (p < 0) return new int[0];
			var r = new List<int>();
			foreach (string s in sqlType.Substring(p + 1).TrimEnd(')', ' ').Split(','))
			{
				int v;
				r.Add(int.TryParse(s.Trim(), out v) ? v : (s.Trim().ToLowerInvariant() == "max" ? 0 : 0));
			}
			return r.ToArray();
		}

		public void Write(TdsWriter w)
		{
			w.Byte(Tds);
			switch (Tds)
			{
				case 0x6A: w.Byte(Length); w.Byte(Precision); w.Byte(Scale); break;
				case 0xE7: w.UShort(Length); w.Bytes(TdsWriter.Collation); break;
				case 0xA5: w.UShort(Length); break;
				default: w.Byte(Length); break;
			}
		}

		public void WriteValue(TdsWriter w, object v)
		{
			if (v is DBNull) v = null;
			var ci = CultureInfo.InvariantCulture;
			switch (Tds)
			{
				case 0x26:
					if (v == null) { w.Byte(0); return; }
					long l = v is string ? (long)decimal.Parse((string)v, ci) : Convert.ToInt64(v, ci);
					w.Byte(Length);
					byte[] lb = BitConverter.GetBytes(l);
					w.BytesN(lb, Length);
					return;
				case 0x68:
					if (v == null) { w.Byte(0); return; }
					w.Byte(1); w.Byte((bool)Sql.ToClr(v, "bit") ? 1 : 0);
					return;
				case 0x6D:
					if (v == null) { w.Byte(0); return; }
					double d = (double)Sql.ToClr(v, "float");
					if (Length == 4) { w.Byte(4); w.Bytes(BitConverter.GetBytes((float)d)); }
					else { w.Byte(8); w.Bytes(BitConverter.GetBytes(d)); }
					return;
				case 0x6A:
					if (v == null) { w.Byte(0); return; }
					decimal m = Math.Round((decimal)Sql.ToClr(v, "decimal"), Scale, MidpointRounding.AwayFromZero);
					w.Byte(17); w.Byte(m < 0 ? 0 : 1);
					decimal u = Math.Abs(m);
					for (int i = 0; i < Scale; i++) u *= 10;
					int[] bits = decimal.GetBits(decimal.Truncate(u));
					w.Int(bits[0]); w.Int(bits[1]); w.Int(bits[2]); w.Int(0);
					return;
				case 0x6F:
					if (v == null) { w.Byte(0); return; }
					DateTime t = (DateTime)Sql.ToClr(v, "datetime");
					int days = (int)(t.Date - Tds_Base).TotalDays;
					uint ticks = (uint)Math.Round((t - t.Date).TotalMilliseconds * 0.3);
					w.Byte(8); w.Int(days); w.Int((int)ticks);
					return;
				case 0xA5:
					if (v == null) { w.UShort(0xFFFF); return; }
					byte[] bb = (byte[])v;
					w.UShort(bb.Length); w.Bytes(bb);
					return;
				default:
					if (Length == 0xFFFF)
					{
						if (v == null) { w.Long(-1); return; }
						byte[] sb = Encoding.Unicode.GetBytes((string)Sql.ToClr(v, "nvarchar"));
						w.Long(sb.Length); w.Int(sb.Length); w.Bytes(sb); w.Int(0);
						return;
					}
					if (v == null) { w.UShort(0xFFFF); return; }
					byte[] s = Encoding.Unicode.GetBytes((string)Sql.ToClr(v, "nvarchar"));
					if (s.Length > Length) Array.Resize(ref s, Length);
					w.UShort(s.Length); w.Bytes(s);
					return;
			}
		}

		static readonly DateTime Tds_Base = new DateTime(1900, 1, 1);
	}

	/// <summary>Reads RPC parameters (MS-TDS 2.2.6.6).</summary>
	sealed class TdsReader
	{
		readonly byte[] b;
		public int Pos;

		public TdsReader(byte[] m, int pos) { b = m; Pos = pos; }
		public bool More { get { return Pos < b.Length; } }
		public int Peek { get { return b[Pos]; } }
		public int Byte() { return b[Pos++]; }
		public int UShort() { int v = BitConverter.ToUInt16(b, Pos); Pos += 2; return v; }
		public int Int() { int v = BitConverter.ToInt32(b, Pos); Pos += 4; return v; }
		public long Long() { long v = BitConverter.ToInt64(b, Pos); Pos += 8; return v; }
		public byte[] Bytes(int n) { var r = new byte[n]; Buffer.BlockCopy(b, Pos, r, 0, n); Pos += n; return r; }
		public string Unicode(int chars) { string s = Encoding.Unicode.GetString(b, Pos, chars * 2); Pos += chars * 2; return s; }
		public string BVarChar() { return Unicode(Byte()); }

		/// <summary>Reads a TYPE_INFO and a value; returns the CLR value (null for NULL).</summary>
		public object TypedValue()
		{
			int type = Byte();
			switch (type)
			{
				case 0x30: return (byte)Byte();
				case 0x32: return Byte() != 0;
				case 0x34: return (short)UShort();
				case 0x38: return Int();
				case 0x7F: return Long();
				case 0x3E: { double d = BitConverter.ToDouble(b, Pos); Pos += 8; return d; }
				case 0x3B: { float f = BitConverter.ToSingle(b, Pos); Pos += 4; return f; }
				case 0x3D: return DateTimeValue(8);
				case 0x3A: return DateTimeValue(4);
				case 0x26: { Byte(); int n = Byte(); if (n == 0) return null; return n == 1 ? (object)(byte)Byte() : n == 2 ? (object)(short)UShort() : n == 4 ? (object)Int() : Long(); }
				case 0x68: { Byte(); int n = Byte(); if (n == 0) return null; return Byte() != 0; }
				case 0x6D: { Byte(); int n = Byte(); if (n == 0) return null; if (n == 4) { float f = BitConverter.ToSingle(b, Pos); Pos += 4; return (double)f; } double d = BitConverter.ToDouble(b, Pos); Pos += 8; return d; }
				case 0x6E: { Byte(); int n = Byte(); if (n == 0) return null; if (n == 4) return Int() / 10000m; long hi = (uint)Int(); long lo = (uint)Int(); return ((hi << 32) | lo) / 10000m; }
				case 0x6F: { Byte(); int n = Byte(); if (n == 0) return null; return DateTimeValue(n); }
				case 0x6A: case 0x6C:
				{
					Byte(); Byte(); int scale = Byte();
					int n = Byte(); if (n == 0) return null;
					bool pos = Byte() == 1;
					var bytes = Bytes(n - 1);
					var ib = new byte[16]; Buffer.BlockCopy(bytes, 0, ib, 0, Math.Min(12, bytes.Length));
					decimal d = new decimal(BitConverter.ToInt32(ib, 0), BitConverter.ToInt32(ib, 4), BitConverter.ToInt32(ib, 8), !pos, (byte)scale);
					return d;
				}
				case 0x24: { Byte(); int n = Byte(); if (n == 0) return null; return new Guid(Bytes(n)); }
				case 0x28: { int n = Byte(); if (n == 0) return null; return DateOnly3(); }
				case 0x2A:
				{
					int scale = Byte(); int n = Byte(); if (n == 0) return null;
					long t = 0; for (int i = 0; i < n - 3; i++) t |= (long)Byte() << (8 * i);
					for (int i = scale; i < 7; i++) t *= 10;
					return DateOnly3().AddTicks(t);
				}
				case 0xE7: case 0xEF: case 0xA7: case 0xAF:
				{
					int max = UShort(); byte[] coll = Bytes(5);
					bool uni = type == 0xE7 || type == 0xEF;
					byte[] data;
					if (max == 0xFFFF) data = Plp();
					else { int n = UShort(); if (n == 0xFFFF) return null; data = Bytes(n); }
					if (data == null) return null;
					return uni ? Encoding.Unicode.GetString(data) : Ansi(coll).GetString(data);
				}
				case 0xA5: case 0xAD:
				{
					int max = UShort();
					if (max == 0xFFFF) return Plp();
					int n = UShort(); if (n == 0xFFFF) return null; return Bytes(n);
				}
				case 0x63: case 0x23: case 0x22:
				{
					Int(); byte[] coll = type != 0x22 ? Bytes(5) : null;
					int n = Int(); if (n == -1) return null;
					byte[] data = Bytes(n);
					return type == 0x63 ? Encoding.Unicode.GetString(data) : type == 0x23 ? Ansi(coll).GetString(data) : (object)data;
				}
				// Other types, time and datetimeoffset among them, are not read here; such a
				// parameter throws while the RPC is being parsed and the connection is closed,
				// though SQL Server accepts these types.
				default: throw new NotSupportedException("TDS type 0x" + type.ToString("X2"));
			}
		}

		DateTime DateTimeValue(int n)
		{
			if (n == 4) { int d = UShort(); int mins = UShort(); return Tds.Base.AddDays(d).AddMinutes(mins); }
			int days = Int(); uint ticks = (uint)Int();
			return Tds.Base.AddDays(days).AddMilliseconds(Math.Round(ticks / 0.3));
		}

		DateTime DateOnly3() { int d = Byte() | (Byte() << 8) | (Byte() << 16); return new DateTime(1, 1, 1).AddDays(d); }

		byte[] Plp()
		{
			long total = Long();
			if (total == -1) return null;
			var ms = new MemoryStream();
			while (true) { int n = Int(); if (n == 0) break; ms.Write(b, Pos, n); Pos += n; }
			return ms.ToArray();
		}

		static Encoding Ansi(byte[] coll)
		{
			int lcid = coll == null ? 0x419 : (coll[0] | (coll[1] << 8) | ((coll[2] & 0x0F) << 16));
			// Only three LCIDs map to code page 1251 and all others to 1252, whereas SQL Server
			// uses the code page of each collation.
			try { return Encoding.GetEncoding(lcid == 0x419 || lcid == 0x422 || lcid == 0x423 ? 1251 : 1252); }
			catch (Exception) { return Encoding.Latin1; }
		}
	}
}
