// Stand-in for SQL-DMO's SQLDMO.SQLServerClass (COM server of SQL Server's management objects).
// Only what MarketDB.SetAppRole calls: LoginSecure and Connect, which here checks that the named
// server accepts a TCP connection and closes it again, or throws.
using System;
using System.Net.Sockets;

namespace SQLDMO
{
	public class SQLServerClass
	{
		const int DefaultPort = 1433;

		/// <summary>Windows authentication; the connection test below sends no login either way.</summary>
		public bool LoginSecure { get; set; }

		/// <summary>
		/// serverName is "host" or "host,port" (an "\instance" suffix is ignored); "." and
		/// "(local)" mean this machine. Throws when nothing answers there.
		/// </summary>
		public void Connect(object serverName, object login, object password)
		{
			string name = (serverName as string ?? "").Trim();
			int port = DefaultPort;
			int comma = name.IndexOf(',');
			if (comma >= 0)
			{
				if (!int.TryParse(name.Substring(comma + 1).Trim(), out port) || port <= 0 || port > 65535)
					throw new ArgumentException("Invalid server port: " + name, "serverName");
				name = name.Substring(0, comma).Trim();
			}
			int slash = name.IndexOf('\\');
			if (slash >= 0)
				name = name.Substring(0, slash);
			if (name.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase))
				name = name.Substring(4);
			if (name.Length == 0 || name == "." || string.Equals(name, "(local)", StringComparison.OrdinalIgnoreCase))
				name = "127.0.0.1";
			try
			{
				using (TcpClient client = new TcpClient())
				{
					if (!client.ConnectAsync(name, port).Wait(15000))
						throw new TimeoutException("Connection timed out.");
				}
			}
			catch (Exception ex)
			{
				Exception inner = ex is AggregateException ? ex.InnerException : ex;
				throw new InvalidOperationException(string.Format("[SQL-DMO] Cannot connect to server '{0}' (port {1}): {2}", name, port, inner.Message), inner);
			}
		}
	}
}
