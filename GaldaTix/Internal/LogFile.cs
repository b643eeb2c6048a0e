using System;
using System.IO;
using System.Text;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Represents a character writer that writes encoded text to a log file.
	/// </summary>
	public class LogFile : TextWriter
	{
		private FileStream file;
		private Encoding encoding;

		/// <summary>
		/// Initializes a new instance of the <see cref="LogFile"/> class using <b>UTF8</b> encoding.
		/// The file is opened, or created if it does not exist.
		/// </summary>
		/// <param name="fileName">The complete name, including path, to the file to write.</param>
		public LogFile(string fileName) : this(fileName, Encoding.UTF8)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="LogFile"/> class with the specified encoding.
		/// The file is opened, or created if it does not exist.
		/// </summary>
		/// <param name="fileName">The complete name, including path, to the file to write.</param>
		/// <param name="encoding">The character encoding to use.</param>
		public LogFile(string fileName, Encoding encoding)
		{
			// An empty name is rejected with ArgumentNullException, the same as null.
			if(string.IsNullOrEmpty(fileName))
				throw new ArgumentNullException("fileName");

			if(encoding == null)
				throw new ArgumentNullException("encoding");

			// FileShare.Read lets other processes read the log while it is open. Opening fails if
			// another handle already has the file open for writing.
			this.file		= new FileStream(fileName, FileMode.Append, FileAccess.Write, FileShare.Read);
			this.encoding	= encoding;
		}

		/// <summary>
		/// Writes a character to the file.
		/// </summary>
		/// <param name="value">The character to write to the text stream.</param>
		public override void Write(char value)
		{
			// Routed through the array overload so all output takes one encoding path; the other
			// TextWriter Write overloads end up in these two.
			Write(new[] { value }, 0, 1);
		}

		/// <summary>
		/// Writes a subarray of characters to the file.
		/// </summary>
		/// <param name="buffer">The character array to write data from.</param>
		/// <param name="index">The character position in the buffer at which to start retrieving data.</param>
		/// <param name="count">The number of characters to write.</param>
		public override void Write(char[] buffer, int index, int count)
		{
			// Encoding.GetBytes never emits a preamble, so no byte order mark is written. Each
			// call is encoded and written at once, and this class keeps no buffer of its own.
			byte[] data = Encoding.GetBytes(buffer, index, count);
			file.Write(data, 0, data.Length);
		}

		/// <summary>
		/// Returns the character encoding in which the output is written.
		/// </summary>
		public override Encoding Encoding
		{
			get { return encoding; }
		}

		/// <summary>
		/// Releases the file used by this writer.
		/// </summary>
		/// <param name="disposing"><b>true</b> to release managed and unmanaged resources.</param>
		protected override void Dispose(bool disposing)
		{
			if(disposing && file != null)
				file.Dispose();
			base.Dispose(disposing);
		}
	}
}
