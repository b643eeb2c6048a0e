// Stand-in for the Market SQL Server: the TDS listener on 127.0.0.1 (prelogin, LOGIN7 with an
// NTLM sign-in, SQL batches, RPC calls, transactions) over one SQLite database.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace MarketServer
{
	public static class Server
	{
		/// <summary>Every request runs under this lock, on the one shared database connection.</summary>
		public static readonly object Lock = new object();
		public static SqliteConnection Db;
		/// <summary>The session whose request runs now.</summary>
		public static Session Current;
		static int nextSpid = 51;
		static readonly List<int> freeSpids = new List<int>();

		static int Main(string[] args)
		{
			if (args.Length < 1) { Console.Error.WriteLine("usage: MarketServer <port> [--db path] [data.sql ...]"); return 2; }
			Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
			int port = int.Parse(args[0]);
			string dbPath = null;
			var data = new List<string>();
			for (int i = 1; i < args.Length; i++)
			{
				if (args[i] == "--db" && i + 1 < args.Length) dbPath = args[++i];
				else data.Add(args[i]);
			}
			bool fresh = dbPath == null || !File.Exists(dbPath);
			Db = new SqliteConnection("Data Source=" + (dbPath ?? ":memory:"));
			Db.Open();
			Db.CreateFunction("LEN", (object s) => s == null ? (int?)null : Convert.ToString(s, System.Globalization.CultureInfo.InvariantCulture).TrimEnd(' ').Length);
			Db.CreateFunction("Пользователь", () => Current == null ? null : Current.UserName);
			var system = new Session { Spid = 1, UserName = "sa", ProgramName = "MarketServer" };
			Current = system;
			int n;
			// These temp tables hold only the few columns listed here, not the full set of SQL
			// Server's system views.
			Sql.Run(Db, "CREATE TEMP TABLE sysprocesses (spid int, nt_username nvarchar(128), hostname nvarchar(128), program_name nvarchar(128), dbid smallint, loginame nvarchar(128));"
				+ "CREATE TEMP TABLE sysdatabases (dbid smallint, name nvarchar(128));"
				+ "INSERT INTO sysdatabases VALUES (1, 'master');", null, out n);
			if (fresh)
			{
				string schema = Path.Combine(AppContext.BaseDirectory, "schema.sql");
				if (File.Exists(schema)) Batch.RunScript(system, File.ReadAllText(schema));
			}
			foreach (string f in data) Batch.RunScript(system, File.ReadAllText(f));
			var listener = new TcpListener(IPAddress.Loopback, port);
			listener.Start();
			Console.WriteLine("MarketServer listening on 127.0.0.1:" + port);
			Console.Out.Flush();
			while (true)
			{
				TcpClient client = listener.AcceptTcpClient();
				var t = new Thread(() => new Connection(client).Run()) { IsBackground = true };
				t.Start();
			}
		}

		public static int NewSpid()
		{
			lock (freeSpids)
			{
				if (freeSpids.Count > 0) { freeSpids.Sort(); int s = freeSpids[0]; freeSpids.RemoveAt(0); return s; }
				return nextSpid++;
			}
		}

		public static void FreeSpid(int spid) { lock (freeSpids) freeSpids.Add(spid); }
	}

	/// <summary>One TDS connection.</summary>
	sealed class Connection
	{
		readonly TcpClient client;
		readonly NetworkStream stream;
		Session session;
		int packetSize = 4096;
		byte[] challenge;
		Login7 login;

		public Connection(TcpClient c) { client = c; stream = c.GetStream(); }

		public void Run()
		{
			try
			{
				while (true)
				{
					int type;
					byte[] msg = ReadMessage(out type);
					if (msg == null) break;
					Handle(type, msg);
				}
			}
			catch (IOException) { }
			catch (Exception e) { Console.Error.WriteLine(e); }
			finally
			{
				if (session != null)
				{
					lock (Server.Lock)
					{
						int n;
						if (session.Transaction != null) try { Sql.Run(Server.Db, "ROLLBACK", null, out n); } catch (Exception) { }
						Sql.Run(Server.Db, "DELETE FROM sysprocesses WHERE spid = $0", Sql.Positional(new object[] { session.Spid }), out n);
					}
					Server.FreeSpid(session.Spid);
				}
				client.Close();
			}
		}

		byte[] ReadMessage(out int type)
		{
			var ms = new MemoryStream();
			type = 0;
			var h = new byte[8];
			while (true)
			{
				if (!ReadFull(h, 8)) return null;
				type = h[0];
				int len = (h[2] << 8) | h[3];
				var body = new byte[len - 8];
				if (!ReadFull(body, body.Length)) return null;
				ms.Write(body, 0, body.Length);
				if ((h[1] & 1) != 0) return ms.ToArray();
			}
		}

		bool ReadFull(byte[] b, int n)
		{
			int o = 0;
			while (o < n)
			{
				int r = stream.Read(b, o, n - o);
				if (r <= 0) return false;
				o += r;
			}
			return true;
		}

		void Send(byte[] data, byte type = 4)
		{
			int max = packetSize - 8, o = 0, id = 1;
			do
			{
				int n = Math.Min(max, data.Length - o);
				var p = new byte[n + 8];
				p[0] = type;
				p[1] = (byte)(o + n >= data.Length ? 1 : 0);
				p[2] = (byte)((n + 8) >> 8); p[3] = (byte)(n + 8);
				int spid = session != null ? session.Spid : 0;
				p[4] = (byte)(spid >> 8); p[5] = (byte)spid;
				p[6] = (byte)id++;
				Buffer.BlockCopy(data, o, p, 8, n);
				stream.Write(p, 0, p.Length);
				o += n;
			} while (o < data.Length);
			stream.Flush();
		}

		void Handle(int type, byte[] msg)
		{
			switch (type)
			{
				case 18: Send(Prelogin()); break;
				case 16: Login(msg); break;
				case 17: Sspi(msg); break;
				case 1: case 3: case 14:
					if (session == null) throw new IOException("request before login");
					var w = new TdsWriter();
					lock (Server.Lock)
					{
						Server.Current = session;
						if (type == 1) Batch.SqlBatch(session, w, Tds.SqlText(msg));
						else if (type == 3) Rpc.Run(session, w, msg);
						else Rpc.TransactionManager(session, w, msg);
					}
					Send(w.ToArray());
					break;
				case 6:
					var a = new TdsWriter();
					// An attention gets only a DONE with the attention bit; requests here run one
					// at a time to completion, so no running request is cancelled.
					a.Done(0x20, 0, 0);
					Send(a.ToArray());
					break;
				default: throw new IOException("unknown packet type " + type);
			}
		}

		static byte[] Prelogin()
		{
			// VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off).
			var opts = new List<byte[]> { new byte[] { 10, 50, 0x06, 0x40, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[0], new byte[] { 0 } };
			var ms = new MemoryStream();
			int off = opts.Count * 5 + 1;
			for (int i = 0; i < opts.Count; i++)
			{
				ms.WriteByte((byte)i);
				ms.WriteByte((byte)(off >> 8)); ms.WriteByte((byte)off);
				ms.WriteByte((byte)(opts[i].Length >> 8)); ms.WriteByte((byte)opts[i].Length);
				off += opts[i].Length;
			}
			ms.WriteByte(0xFF);
			foreach (byte[] o in opts) ms.Write(o, 0, o.Length);
			return ms.ToArray();
		}

		void Login(byte[] m)
		{
			login = new Login7(m);
			if (login.Sspi != null && login.Sspi.Length > 0)
			{
				byte[] reply = Ntlm.Challenge(login.Sspi, out challenge);
				var w = new TdsWriter();
				w.Byte(0xED); w.UShort(reply.Length); w.Bytes(reply);
				Send(w.ToArray());
				return;
			}
			// SQL login (no integrated security): the login name is the user.
			Complete(login.UserName, null);
		}

		void Sspi(byte[] m)
		{
			string domain, user, workstation;
			Ntlm.Authenticate(m, out domain, out user, out workstation);
			Complete(user, workstation);
		}

		void Complete(string user, string workstation)
		{
			// An empty user name is the only refusal; no password is read or checked, unlike SQL
			// Server.
			if (string.IsNullOrEmpty(user))
			{
				var e = new TdsWriter();
				e.Error(18456, 1, 14, "Login failed for user ''.", null);
				e.Done(0x02, 0, 0);
				Send(e.ToArray());
				return;
			}
			string db = string.IsNullOrEmpty(login.Database) ? "master" : login.Database;
			session = new Session
			{
				Spid = Server.NewSpid(),
				UserName = user,
				HostName = !string.IsNullOrEmpty(login.HostName) ? login.HostName : workstation ?? "",
				ProgramName = login.AppName ?? "",
				Database = db,
			};
			lock (Server.Lock)
			{
				int n;
				// Any database name the client asks for is accepted and added to sysdatabases,
				// whereas SQL Server refuses a database that does not exist.
				Sql.Run(Server.Db, "INSERT INTO sysdatabases (dbid, name) SELECT (SELECT max(dbid) FROM sysdatabases) + 4, $0 WHERE NOT EXISTS (SELECT 1 FROM sysdatabases WHERE name = $0)",
					Sql.Positional(new object[] { db }), out n);
				Sql.Run(Server.Db, "INSERT INTO sysprocesses (spid, nt_username, hostname, program_name, dbid, loginame) SELECT $0, $1, $2, $3, dbid, $4 FROM sysdatabases WHERE name = $5",
					Sql.Positional(new object[] { session.Spid, user, session.HostName, session.ProgramName, user, db }), out n);
			}
			int requested = login.PacketSize;
			if (requested < 512 || requested > 32767) requested = 4096;
			var w = new TdsWriter();
			w.EnvChange(1, db, "master");
			w.EnvCollation();
			w.EnvChange(2, "us_english", "");
			w.EnvChange(4, requested.ToString(), "4096");
			w.LoginAck();
			w.Done(0, 0, 0);
			Send(w.ToArray());
			packetSize = requested;
		}
	}

	/// <summary>The fields of a LOGIN7 message the server uses.</summary>
	sealed class Login7
	{
		public string HostName, UserName, AppName, Database;
		public int PacketSize;
		public byte[] Sspi;

		public Login7(byte[] m)
		{
			PacketSize = BitConverter.ToInt32(m, 8);
			HostName = Str(m, 36);
			UserName = Str(m, 40);
			AppName = Str(m, 48);
			Database = Str(m, 68);
			int off = BitConverter.ToUInt16(m, 78), len = BitConverter.ToUInt16(m, 80);
			if (len == 65535 && m.Length >= 94) len = BitConverter.ToInt32(m, 90);
			if (len > 0 && off + len <= m.Length) { Sspi = new byte[len]; Buffer.BlockCopy(m, off, Sspi, 0, len); }
		}

		static string Str(byte[] m, int at)
		{
			int off = BitConverter.ToUInt16(m, at), len = BitConverter.ToUInt16(m, at + 2);
			return len == 0 ? "" : Encoding.Unicode.GetString(m, off, len * 2);
		}
	}
}
