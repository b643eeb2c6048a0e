// Stand-in for the Market SQL Server's Windows sign-in: answers the client's NTLM NEGOTIATE (raw or
// inside SPNEGO) with a CHALLENGE and reads the user from the AUTHENTICATE message (MS-NLMP 2.2.1).
// No password is checked.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace MarketServer
{
	/// <summary>
	/// Only NTLM is taken, raw or in SPNEGO, where a Windows server also accepts Kerberos;
	/// Challenge and Authenticate share no state.
	/// </summary>
	static class Ntlm
	{
		static readonly byte[] Signature = Encoding.ASCII.GetBytes("NTLMSSP\0");
		static readonly byte[] NtlmOid = { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A };
		/// <summary>
		/// The target names are fixed here, where a Windows server sends its own domain and
		/// computer names.
		/// </summary>
		const string Domain = "MARKET", Computer = "MARKETSRV";

		static int Find(byte[] b)
		{
			for (int i = 0; i + Signature.Length <= b.Length; i++)
			{
				int k = 0;
				while (k < Signature.Length && b[i + k] == Signature[k]) k++;
				if (k == Signature.Length) return i;
			}
			return -1;
		}

		/// <summary>The reply to the client's first token: an NTLM CHALLENGE, wrapped in SPNEGO when the token was.</summary>
		public static byte[] Challenge(byte[] token, out byte[] serverChallenge)
		{
			int at = Find(token);
			if (at < 0) throw new IOException("SSPI token without NTLM");
			uint clientFlags = BitConverter.ToUInt32(token, at + 12);
			serverChallenge = RandomNumberGenerator.GetBytes(8);
			uint flags = 0x00000001 | 0x00000004 | 0x00000200 | 0x00008000 | 0x00010000 | 0x00800000 | 0x02000000;
			flags |= clientFlags & (0x00000010 | 0x00000020 | 0x00080000 | 0x20000000 | 0x40000000 | 0x80000000);
			byte[] target = Encoding.Unicode.GetBytes(Domain);
			var info = new MemoryStream();
			AvPair(info, 2, Encoding.Unicode.GetBytes(Domain));
			AvPair(info, 1, Encoding.Unicode.GetBytes(Computer));
			AvPair(info, 4, Encoding.Unicode.GetBytes(Domain.ToLowerInvariant()));
			AvPair(info, 3, Encoding.Unicode.GetBytes(Computer.ToLowerInvariant()));
			AvPair(info, 7, BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc()));
			AvPair(info, 0, new byte[0]);
			byte[] ti = info.ToArray();
			var m = new MemoryStream();
			var w = new BinaryWriter(m);
			w.Write(Signature); w.Write(2);
			int payload = 56;
			w.Write((ushort)target.Length); w.Write((ushort)target.Length); w.Write(payload);
			w.Write(flags);
			w.Write(serverChallenge);
			w.Write(0L);
			w.Write((ushort)ti.Length); w.Write((ushort)ti.Length); w.Write(payload + target.Length);
			w.Write(new byte[] { 6, 1, 0xB1, 0x1D, 0, 0, 0, 15 });
			w.Write(target); w.Write(ti);
			w.Flush();
			byte[] msg = m.ToArray();
			if (at == 0) return msg;
			// SPNEGO NegTokenResp: negState accept-incomplete, supportedMech NTLMSSP, responseToken.
			byte[] body = Concat(new byte[] { 0xA0, 0x03, 0x0A, 0x01, 0x01 }, Tlv(0xA1, NtlmOid), Tlv(0xA2, Tlv(0x04, msg)));
			return Tlv(0xA1, Tlv(0x30, body));
		}

		/// <summary>Reads the domain, user and workstation of an AUTHENTICATE message (raw or in SPNEGO).</summary>
		public static void Authenticate(byte[] token, out string domain, out string user, out string workstation)
		{
			int at = Find(token);
			if (at < 0 || BitConverter.ToInt32(token, at + 8) != 3) throw new IOException("no NTLM AUTHENTICATE");
			bool unicode = (BitConverter.ToUInt32(token, at + 60) & 1) != 0;
			domain = Field(token, at, 28, unicode);
			user = Field(token, at, 36, unicode);
			workstation = Field(token, at, 44, unicode);
		}

		static string Field(byte[] t, int at, int f, bool unicode)
		{
			int len = BitConverter.ToUInt16(t, at + f), off = BitConverter.ToInt32(t, at + f + 4);
			if (len == 0) return "";
			return unicode ? Encoding.Unicode.GetString(t, at + off, len) : Encoding.ASCII.GetString(t, at + off, len);
		}

		static void AvPair(Stream s, ushort id, byte[] v)
		{
			s.Write(BitConverter.GetBytes(id), 0, 2);
			s.Write(BitConverter.GetBytes((ushort)v.Length), 0, 2);
			s.Write(v, 0, v.Length);
		}

		static byte[] Tlv(byte tag, byte[] v)
		{
			var m = new MemoryStream();
			m.WriteByte(tag);
			if (v.Length < 128) m.WriteByte((byte)v.Length);
			else if (v.Length < 256) { m.WriteByte(0x81); m.WriteByte((byte)v.Length); }
			else { m.WriteByte(0x82); m.WriteByte((byte)(v.Length >> 8)); m.WriteByte((byte)v.Length); }
			m.Write(v, 0, v.Length);
			return m.ToArray();
		}

		static byte[] Concat(params byte[][] parts)
		{
			var m = new MemoryStream();
			foreach (byte[] p in parts) m.Write(p, 0, p.Length);
			return m.ToArray();
		}
	}
}
