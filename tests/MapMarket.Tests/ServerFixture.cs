// Test helper: starts the Market database server stand-in (bin/SqlServer/MarketServer.dll, run by
// dotnet) on a free loopback port with the tests' own data, and opens MarketDB on it as Main would.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using GaldaTix.Internal;
using NUnit.Framework;

namespace MapMarket.Tests
{
	public sealed class ServerFixture : IDisposable
	{
		Process process;
		string dir;

		public int Port { get; private set; }

		/// <summary>"127.0.0.1,port", the server name MarketDB gets.</summary>
		public string DataSource { get { return "127.0.0.1," + Port; } }

		/// <summary>Starts the server with the given data SQL (run after the schema).</summary>
		public static ServerFixture Start(params string[] dataSql)
		{
			var f = new ServerFixture();
			f.dir = Path.Combine(Path.GetTempPath(), "mapmarket-server-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(f.dir);
			// Integrated security goes through GSSAPI NTLM (gss-ntlmssp), which reads its credentials from
			// NTLM_USER_FILE at each login (set here is early enough); the server takes the user from the
			// NTLM message. One file for every fixture of the run, written only when it differs, so it is never
			// emptied under a login (a live re-reading of an earlier window may log in at any time).
			string ntlm = Path.Combine(Path.GetTempPath(), "mapmarket-ntlm-" + Environment.UserName), user = "MARKET:" + Environment.UserName + ":password\n";
			if (!File.Exists(ntlm) || File.ReadAllText(ntlm) != user)
				File.WriteAllText(ntlm, user);
			Environment.SetEnvironmentVariable("NTLM_USER_FILE", ntlm);

			string server = Path.Combine(Path.GetDirectoryName(typeof(ServerFixture).Assembly.Location), "SqlServer", "MarketServer.dll");
			if (!File.Exists(server)) Assert.Fail("Build the server first (stubs/SqlServer/MarketServer.csproj): " + server);
			var args = new System.Text.StringBuilder();
			for (int i = 0; i < dataSql.Length; i++)
			{
				string file = Path.Combine(f.dir, "data" + i + ".sql");
				File.WriteAllText(file, dataSql[i]);
				args.Append(" \"").Append(file).Append('"');
			}
			var l = new TcpListener(IPAddress.Loopback, 0);
			l.Start();
			f.Port = ((IPEndPoint)l.LocalEndpoint).Port;
			l.Stop();
			var psi = new ProcessStartInfo("dotnet", "\"" + server + "\" " + f.Port + args)
			{
				UseShellExecute = false,
				RedirectStandardOutput = true,
				RedirectStandardError = true,
			};
			f.process = Process.Start(psi);
			var listening = new ManualResetEvent(false);
			var log = new System.Text.StringBuilder();
			f.process.OutputDataReceived += (s, e) => { if (e.Data != null && e.Data.Contains("listening")) listening.Set(); };
			f.process.ErrorDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); };
			f.process.BeginOutputReadLine();
			f.process.BeginErrorReadLine();
			for (int i = 0; i < 300 && !listening.WaitOne(100); i++)
			{
				if (f.process.HasExited)
				{
					Thread.Sleep(200);
					lock (log) Assert.Fail("The server stopped: " + log);
				}
			}
			return f;
		}

		/// <summary>MarketDB for this server and the database Market, opened (role set, spid and user read).</summary>
		public MarketDB OpenMarketDB()
		{
			var db = new MarketDB(DataSource, "Market");
			Assert.IsTrue(db.Open(), "MarketDB.Open");
			return db;
		}

		public void Dispose()
		{
			try { if (process != null && !process.HasExited) { process.Kill(); process.WaitForExit(5000); } }
			catch (InvalidOperationException) { }
			try { Directory.Delete(dir, true); } catch (IOException) { }
		}
	}
}
