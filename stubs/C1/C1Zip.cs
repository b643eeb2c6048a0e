// Stand-in for ComponentOne's C1.C1Zip stream classes (C1ZStreamReader, C1ZStreamWriter), as
// MapFile uses them: zlib-format streams (RFC 1950: 2-byte header, deflate data, Adler-32
// trailer) over a base stream, which they close on Dispose only while OwnsBaseStream is true.
using System;
using System.IO;
using System.IO.Compression;

namespace C1.C1Zip
{
	/// <summary>Decompresses zlib data read from the base stream.</summary>
	public class C1ZStreamReader : Stream
	{
		private readonly Stream baseStream;
		private DeflateStream inflater;

		public C1ZStreamReader(Stream baseStream)
		{
			if (baseStream == null)
				throw new ArgumentNullException("baseStream");
			this.baseStream = baseStream;
			OwnsBaseStream = true;
		}

		public bool OwnsBaseStream { get; set; }

		/// <summary>The header is checked on the first read (deflate method, check bits, no dictionary).</summary>
		private DeflateStream Inflater
		{
			get
			{
				if (inflater == null)
				{
					int cmf = baseStream.ReadByte();
					int flg = baseStream.ReadByte();
					if (cmf < 0 || flg < 0 || (cmf & 0x0F) != 8 || ((cmf << 8) | flg) % 31 != 0 || (flg & 0x20) != 0)
						throw new InvalidDataException("Not a zlib stream.");
					inflater = new DeflateStream(baseStream, CompressionMode.Decompress, true);
				}
				return inflater;
			}
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			return Inflater.Read(buffer, offset, count);
		}

		public override bool CanRead { get { return true; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return false; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }
		public override void Write(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (inflater != null)
					inflater.Dispose();
				if (OwnsBaseStream)
					baseStream.Dispose();
			}
			base.Dispose(disposing);
		}
	}

	/// <summary>Compresses what is written into zlib data on the base stream; Dispose ends it.</summary>
	public class C1ZStreamWriter : Stream
	{
		private readonly Stream baseStream;
		private readonly DeflateStream deflater;
		private uint adlerA = 1, adlerB = 0;
		private bool finished;

		public C1ZStreamWriter(Stream baseStream)
		{
			if (baseStream == null)
				throw new ArgumentNullException("baseStream");
			this.baseStream = baseStream;
			OwnsBaseStream = true;
			// CMF 0x78: deflate with a 32K window; FLG 0x9C: default level, check bits.
			baseStream.WriteByte(0x78);
			baseStream.WriteByte(0x9C);
			deflater = new DeflateStream(baseStream, CompressionMode.Compress, true);
		}

		public bool OwnsBaseStream { get; set; }

		public override void Write(byte[] buffer, int offset, int count)
		{
			// Adler-32 of the uncompressed data (mod 65521), kept in 32 bits by reducing often.
			for (int i = 0; i < count; )
			{
				int end = Math.Min(count, i + 5552);
				for (; i < end; i++)
				{
					adlerA += buffer[offset + i];
					adlerB += adlerA;
				}
				adlerA %= 65521;
				adlerB %= 65521;
			}
			deflater.Write(buffer, offset, count);
		}

		public override bool CanRead { get { return false; } }
		public override bool CanSeek { get { return false; } }
		public override bool CanWrite { get { return true; } }
		public override long Length { get { throw new NotSupportedException(); } }
		public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }
		public override void Flush() { deflater.Flush(); }
		public override int Read(byte[] buffer, int offset, int count) { throw new NotSupportedException(); }
		public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
		public override void SetLength(long value) { throw new NotSupportedException(); }

		protected override void Dispose(bool disposing)
		{
			if (disposing && !finished)
			{
				finished = true;
				deflater.Dispose();
				uint adler = (adlerB << 16) | adlerA;
				baseStream.WriteByte((byte)(adler >> 24));
				baseStream.WriteByte((byte)(adler >> 16));
				baseStream.WriteByte((byte)(adler >> 8));
				baseStream.WriteByte((byte)adler);
				baseStream.Flush();
				if (OwnsBaseStream)
					baseStream.Dispose();
			}
			base.Dispose(disposing);
		}
	}
}
