/*
 * Loads images into System.Drawing Bitmaps by calling the GDI+ flat API directly, from a file
 * path, a byte array, or a .NET Stream exposed to GDI+ as a COM IStream. Each public loader
 * follows the same path. It calls GdipLoadImageFromFile or GdipLoadImageFromStream and turns a
 * non-zero status into ImageFastException. It then asks GDI+ for the image type and wraps a bitmap
 * handle through the non-public static Bitmap.FromGDIplus, found by reflection. Any other image
 * type raises BadImageFormatException. On Mono the Bitmap constructors do the decoding instead,
 * and GDI+ startup is done once by GdiPlusApi's static constructor.
 */
using System;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices.ComTypes;
using GaldaTix.Internal;

namespace GaldaTix.Drawing.Imaging
{
    /// <summary>
    /// Carries a GDI+ status code next to the ordinary exception message, so callers can read both
    /// the English message passed in and a localized description.
    /// </summary>
    public class ImageFastException : Exception
    {
        private int _errorCode;

        /// <summary>
        /// Without a message argument the base Exception supplies its default text, and only
        /// ErrorCode and ErrorMessage describe the failure.
        /// </summary>
        public ImageFastException(int errorCode)
        {
            _errorCode = errorCode;
        }

        public ImageFastException(string message, int errorCode)
            : base(message)
        {
            _errorCode = errorCode;
        }

        public int ErrorCode
        {
            get
            {
                return _errorCode;
            }
        }

        /// <summary>
        /// Maps ErrorCode to a Russian description. Codes 0 to 20 follow the order of the GDI+
        /// Status enumeration, from Ok through PropertyNotSupported, so 13 is the
        /// unknown-image-format status that a corrupt or unsupported file usually produces. This
        /// text is separate from Exception.Message.
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                switch (ErrorCode)
                {
                    case 0:
                        {
                            return "Нет ошибки";
                        }
                    case 1:
                        {
                            return "Общая ошибка";
                        }
                    case 2:
                        {
                            return "Не правильный параметр";
                        }
                    case 3:
                        {
                            return "Нет свободной памяти";
                        }
                    case 4:
                        {
                            return "Объект занят";
                        }
                    case 5:
                        {
                            return "Маленький буфер";
                        }
                    case 6:
                        {
                            return "Не реализовано";
                        }
                    case 7:
                        {
                            return "Ошибка системы";
                        }
                    case 8:
                        {
                            return "Не правильное состояние";
                        }
                    case 9:
                        {
                            return "Прервано";
                        }
                    case 10:
                        {
                            return "Файл не найден";
                        }
                    case 11:
                        {
                            return "Переполнение";
                        }
                    case 12:
                        {
                            return "Доступ запрещен";
                        }
                    case 13:
                        {
                            return "Не известный формат изображения";
                        }
                    case 14:
                        {
                            return "Шрифт не найден";
                        }
                    case 15:
                        {
                            return "Стиль шрифта не найден";
                        }
                    case 16:
                        {
                            return "Шрифт не TrueType";
                        }
                    case 17:
                        {
                            return "Не поддерживаемая версия GDI+";
                        }
                    case 18:
                        {
                            return "GDI+ не инициализирован";
                        }
                    case 19:
                        {
                            return "Свойство не найдено";
                        }
                    case 20:
                        {
                            return "Свойство не поддерживается";
                        }
                    // Any code outside 0 to 20, including negative values and HRESULT-style codes,
                    // falls back to the unknown-code text.
                    default:
                        {
                            return "Неизвестный код ошибки";
                        }

                }
            }
        }

    }


    public static class ImageFast
    {
        /// <summary>
        /// Cached so each successful load can invoke the non-public FromGDIplus factory by
        /// reflection without looking up the type again.
        /// </summary>
        private static readonly Type BmpType = typeof(Bitmap);
        private static readonly Type EmfType = typeof(Metafile);
        // Mono's System.Drawing has no Bitmap.FromGDIplus and libgdiplus no COM IStream, so there
        // the Bitmap constructors decode the image.
        private static readonly bool OnMono = Type.GetType("Mono.Runtime") != null;

        internal class ImageFastCancelException : Exception
        {
            public ImageFastCancelException()
                : base()
            {
            }
        }

        /// <summary>
        /// Holds the gdiplus.dll imports used by the loaders. Because the class has a static
        /// constructor, GDI+ is started before any of these static members is first used.
        /// </summary>
        internal static class GdiPlusApi
        {
            private static readonly IntPtr GdipToken;
            /// <summary>
            /// Starts GDI+ version 1 with default options. The process-exit cleanup is registered
            /// only when GdiplusStartup returns 0 (Ok), so shutdown is attempted only with a token
            /// that startup actually handed out.
            /// </summary>
            static GdiPlusApi()
            {
                GdipToken = IntPtr.Zero;
                if (GdipToken != IntPtr.Zero)
                    return;

                StartupInput input = StartupInput.Default;
                StartupOutput output;
                int status = GdiplusStartup(out GdipToken, ref input, out output);
                if (status == 0)
                    AppDomain.CurrentDomain.ProcessExit += new EventHandler(CleanupGdiplus);
            }

            /// <summary>
            /// Runs on ProcessExit and hands the startup token back to GDI+. A zero token means no
            /// session is held, so the shutdown call is skipped.
            /// </summary>
            private static void CleanupGdiplus(object sender, EventArgs e)
            {
                if (GdipToken != IntPtr.Zero)
                    GdiplusShutdown(GdipToken);
            }

            /// <summary>
            /// CharSet.Unicode marshals the path as a wide string, which is what the flat API
            /// expects. On success the out value is a native GpImage pointer that the caller must
            /// wrap or release.
            /// </summary>
            [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
            internal static extern int GdipLoadImageFromFile(string filename, out IntPtr image);

            /// <summary>
            /// The IStream here is the nested ImageFast.IStream, marshaled as a COM interface. GDI+
            /// pulls the image bytes by calling back into the managed Read, Seek and Stat methods.
            /// </summary>
            [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
            internal static extern int GdipLoadImageFromStream(IStream stream, out IntPtr image);

            [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
            internal static extern int GdiplusStartup(out IntPtr token, ref StartupInput input, out StartupOutput output);

            [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
            internal static extern int GdiplusShutdown(IntPtr token);

            [DllImport("gdiplus.dll", CharSet = CharSet.Unicode, ExactSpelling = true)]
            internal static extern int GdipGetImageType(IntPtr image, out GdipImageTypeEnum type);



            /// <summary>
            /// Values match the GDI+ ImageType enumeration. Only Bitmap is accepted by the loaders,
            /// and Metafile or Unknown leads to BadImageFormatException.
            /// </summary>
            internal enum GdipImageTypeEnum
            {
                Unknown = 0,
                Bitmap = 1,
                Metafile = 2
            }

            /// <summary>
            /// Field order mirrors GdiplusStartupInput. The bool fields use the default 4-byte BOOL
            /// marshaling, which matches the native layout.
            /// </summary>
            internal struct StartupInput
            {
                public int GdiplusVersion;
                public IntPtr DebugEventCallback;
                public bool SuppressBackgroundThread;
                public bool SuppressExternalCodecs;

                /// <summary>
                /// Requests GDI+ version 1 with no debug callback. GDI+ runs its own background
                /// thread and may load external codecs.
                /// </summary>
                public static StartupInput Default
                {
                    get
                    {
                        StartupInput memberwiseClone = new StartupInput();

                        memberwiseClone.GdiplusVersion = 1;
                        memberwiseClone.SuppressBackgroundThread = false;
                        memberwiseClone.SuppressExternalCodecs = false;

                        return memberwiseClone;
                    }
                }
            }

            /// <summary>
            /// GDI+ fills these hook pointers only when SuppressBackgroundThread is true. With the
            /// default input they are not needed.
            /// </summary>
            internal struct StartupOutput
            {
                public IntPtr Hook;
                public IntPtr Unhook;
            }
        }

        /// <summary>
        /// Serves the first length bytes of a caller's array to GDI+ as a read-only COM stream
        /// without copying them. Only Read, Seek and Stat do work. The other members throw
        /// NotSupportedException, which reaches the native caller as a failure HRESULT.
        /// </summary>
        internal sealed class GPReadonlyStream : IStream
        {
            private readonly byte[] buffer;
            private readonly int length;
            /// <summary>
            /// Current offset into the array. Seek sets it and Read advances it.
            /// </summary>
            private long pos;
            public GPReadonlyStream(byte[] buffer, int length)
            {
                this.buffer = buffer;
                this.length = length;
            }

            /// <summary>
            /// Copies min(len, length - pos) bytes and advances pos by that amount. For example,
            /// with length 1000, pos 900 and len 4096, it copies 100 bytes and leaves pos at 1000.
            /// The next call then returns 0, which GDI+ reads as end of data.
            /// </summary>
            public int Read(IntPtr buf, int len)
            {
                int toCopy = (int)Math.Min(len, length - pos);

                Marshal.Copy(buffer, unchecked((int)pos), buf, toCopy);
                pos += toCopy;

                return toCopy;
            }
            public int Write(IntPtr buf, int len)
            {
                throw new NotSupportedException();
            }

            /// <summary>
            /// Origins 0, 1 and 2 are STREAM_SEEK_SET, CUR and END. Any other origin leaves pos
            /// unchanged, and the new offset is returned either way. For example, with length 1000,
            /// Seek(-10, 2) gives 990.
            /// </summary>
            public long Seek(long dlibMove, int dwOrigin)
            {
                switch (dwOrigin)
                {
                    case 0: // beginning
                        this.pos = dlibMove;
                        break;
                    case 1: // current
                        this.pos += dlibMove;
                        break;
                    case 2: // end
                        this.pos = length + dlibMove;
                        break;
                }
                return this.pos;
            }
            public void SetSize(long libNewSize) { throw new NotSupportedException(); }
            public long CopyTo(IStream pstm, long cb, long[] pcbRead) { throw new NotSupportedException(); }
            public void Commit(int grfCommitFlags) { throw new NotSupportedException(); }
            public void Revert() { throw new NotSupportedException(); }
            public void LockRegion(long libOffset, long cb, int dwLockType) { throw new NotSupportedException(); }
            public void UnlockRegion(long libOffset, long cb, int dwLockType) { throw new NotSupportedException(); }

            /// <summary>
            /// Reports only the stream size. All other STATSTG fields stay zero, including the name
            /// pointer, so there is no string for the caller to free.
            /// </summary>
            public void Stat(IntPtr pStatstg, int grfStatFlag)
            {
                STATSTG stats = new STATSTG();
                stats.cbSize = this.length;
                System.Runtime.InteropServices.Marshal.StructureToPtr(stats, pStatstg, true);
            }

            public IStream Clone()
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Sequential managed mirror of the COM STATSTG structure. The CLSID is spelled out as an
        /// int, two shorts and eight bytes to reproduce the GUID layout, and the three FILETIME
        /// values are 64-bit integers. Stat methods copy an instance into the caller's buffer with
        /// StructureToPtr.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        internal class STATSTG
        {
            public IntPtr pwcsName = System.IntPtr.Zero;
            public int type = 0;
            [MarshalAs(UnmanagedType.I8)]
            public long cbSize = 0;
            [MarshalAs(UnmanagedType.I8)]
            public long mtime = 0;
            [MarshalAs(UnmanagedType.I8)]
            public long ctime = 0;
            [MarshalAs(UnmanagedType.I8)]
            public long atime = 0;
            [MarshalAs(UnmanagedType.I4)]
            public int grfMode = 0;
            [MarshalAs(UnmanagedType.I4)]
            public int grfLocksSupported = 0;
            public int clsid_data1 = 0;
            [MarshalAs(UnmanagedType.I2)]
            public short clsid_data2 = 0;
            [MarshalAs(UnmanagedType.I2)]
            public short clsid_data3 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b0 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b1 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b2 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b3 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b4 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b5 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b6 = 0;
            [MarshalAs(UnmanagedType.U1)]
            public byte clsid_b7 = 0;
            [MarshalAs(UnmanagedType.I4)]
            public int grfStateBits = 0;
            [MarshalAs(UnmanagedType.I4)]
            public int reserved = 0;
        }


        /// <summary>
        /// Adapts a .NET Stream to COM IStream for reading and writing by GDI+. A seek past the end
        /// is remembered in virtualPosition instead of growing the stream at once. The next Read,
        /// Write or Commit applies it. The constructor and every native Read raise the progress
        /// callback.
        /// </summary>
        internal class GPStream : IStream
        {
            [StructLayout(LayoutKind.Explicit)]
            private struct _PROCESSOR_INFO_UNION
            {
                [FieldOffset(0)]
                public uint dwOemId;

                [FieldOffset(0)]
                public ushort wProcessorArchitecture;

                [FieldOffset(2)]
                public ushort wReserved;
            }

            /// <summary>
            /// Managed layout of the Win32 SYSTEM_INFO structure. Only dwPageSize is used, to size
            /// the reusable read buffer.
            /// </summary>
            private struct SYSTEM_INFO
            {
                public _PROCESSOR_INFO_UNION uProcessorInfo;
                public ushort wReserved;

                public uint dwPageSize;
                public IntPtr lpMinimumApplicationAddress;
                public IntPtr lpMaximumApplicationAddress;
                public IntPtr dwActiveProcessorMask;
                public uint dwNumberOfProcessors;
                public uint dwProcessorType;
                public uint dwAllocationGranularity;
                public ushort dwProcessorLevel;
                public ushort dwProcessorRevision;
            }

            [DllImport("kernel32")]
            private static extern void GetSystemInfo([MarshalAs(UnmanagedType.Struct)] ref SYSTEM_INFO lpSystemInfo);

            protected System.IO.Stream dataStream;
            /// <summary>
            /// Page-sized scratch array reused by Read(IntPtr, int) whenever the request fits, so
            /// small reads do not allocate.
            /// </summary>
            private byte[] optimizedBuffer;
            /// <summary>
            /// -1 means no seek is pending. Any other value is a position beyond the current end
            /// that has not yet been applied to dataStream.
            /// </summary>
            private long virtualPosition = -1L;

            private readonly EventHandler<ProgressChangedCanCancelEventArgs> _progressHandler;
            private readonly object _userState;

            /// <summary>
            /// Reports progress once before any data is read. A seekable stream is used directly
            /// and is not disposed here. A non-seekable stream is drained into a MemoryStream
            /// first, because GDI+ needs to seek while decoding.
            /// </summary>
            internal GPStream(System.IO.Stream stream, EventHandler<ProgressChangedCanCancelEventArgs> progressHandler, object userState)
            {
                SYSTEM_INFO systemInfo = new SYSTEM_INFO();
                GetSystemInfo(ref systemInfo);
                optimizedBuffer = new byte[systemInfo.dwPageSize];
                this._progressHandler = progressHandler;
                this._userState = userState;

                ReportProgress();

                if (!stream.CanSeek)
                {
                    int readBytes;
                    byte[] buffer = new byte[256];
                    int offset = 0;
                    do
                    {
                        // Doubles the array whenever fewer than 256 bytes remain free, then reads
                        // up to 256 more bytes. For example, after the first read fills 256 bytes,
                        // the next pass grows the array to 512. The loop ends when Read returns 0.
                        if (buffer.Length < offset + 256)
                        {
                            byte[] tmp = new byte[buffer.Length * 2];
                            System.Array.Copy(buffer, tmp, buffer.Length);
                            buffer = tmp;
                        }
                        readBytes = stream.Read(buffer, offset, 256);
                        offset += readBytes;
                    }
                    while (readBytes != 0);

                    dataStream = new System.IO.MemoryStream(buffer);
                }
                else
                {
                    dataStream = stream;
                }
            }

            /// <summary>
            /// Sends the fixed Russian text with percentage 0 and the stored user state. It does
            /// nothing when no handler was given.
            /// </summary>
            private void ReportProgress()
            {
                if (this._progressHandler == null)
                    return;

                var args = new ProgressChangedCanCancelEventArgs("Загрузка изображения", 0, this._userState);
                this._progressHandler(this, args);
            }

            /// <summary>
            /// Applies a pending seek. If the target is past the end, the stream is first
            /// lengthened with SetLength. For example, with Length 100, Seek(50, 2) stores 150, and
            /// the next Write sets Length and Position to 150 before writing. This needs a stream
            /// that supports SetLength.
            /// </summary>
            private void ActualizeVirtualPosition()
            {
                if (virtualPosition == -1L)
                    return;

                if (virtualPosition > dataStream.Length)
                    dataStream.SetLength(virtualPosition);

                dataStream.Position = virtualPosition;
                virtualPosition = -1L;
            }

            /// <summary>
            /// The helper always throws, so the return statement is never reached.
            /// </summary>
            public virtual IStream Clone()
            {
                NotImplemented();
                return null;
            }

            /// <summary>
            /// Flushes the underlying stream and then applies any pending position, so a seek past
            /// the end takes effect even when no write follows.
            /// </summary>
            public virtual void Commit(int grfCommitFlags)
            {
                dataStream.Flush();
                ActualizeVirtualPosition();
            }

            [System.Security.Permissions.UIPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Window = System.Security.Permissions.UIPermissionWindow.AllWindows)]
            [System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.Assert, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
            public virtual long CopyTo(IStream pstm, long cb, long[] pcbRead)
            {
                IntPtr buffer = Marshal.AllocHGlobal(4096);
                if (buffer == IntPtr.Zero)
                {
                    throw new OutOfMemoryException();
                }
                long written = 0;
                try
                {
                    while (written < cb)
                    {
                        int toRead = 4096;
                        if (written + toRead > cb)
                            toRead = (int)(cb - written);
                        int read = Read(buffer, toRead);
                        if (read == 0)
                            break;
                        if (pstm.Write(buffer, read) != read)
                        {
                            throw EFail("Wrote an incorrect number of bytes");
                        }
                        written += read;
                    }
                }
                finally
                {
                    Marshal.FreeHGlobal(buffer);
                }
                if (pcbRead != null && pcbRead.Length > 0)
                {
                    pcbRead[0] = written;
                }
                return written;
            }

            /// <summary>
            /// Throws an ExternalException carrying the generic E_FAIL HRESULT. Because the method
            /// throws itself, the throw keyword at call sites only satisfies the compiler's flow
            /// analysis.
            /// </summary>
            protected static System.Runtime.InteropServices.ExternalException EFail(string msg)
            {
                throw new System.Runtime.InteropServices.ExternalException(msg, unchecked((int)0x80004005));
            }

            /// <summary>
            /// Returns either the stream passed in or the MemoryStream copy made for a non-seekable
            /// source.
            /// </summary>
            public virtual System.IO.Stream GetDataStream()
            {
                return dataStream;
            }

            /// <summary>
            /// Lock requests succeed without locking anything.
            /// </summary>
            public virtual void LockRegion(long libOffset, long cb, int dwLockType) { }

            protected static void NotImplemented()
            {
                throw new NotImplementedException();
            }

            /// <summary>
            /// Reads into the page buffer when length fits, or into a new array otherwise, then
            /// copies into the native buffer. Progress is reported once per call. The count
            /// returned is what the underlying stream delivered.
            /// </summary>
            public virtual int Read(IntPtr buf, int length)
            {
                bool useOptimized = (length <= optimizedBuffer.Length);
                byte[] buffer = (useOptimized ? optimizedBuffer : new byte[length]);
                int bytesRead = Read(buffer, length);
                Marshal.Copy(buffer, 0, buf, length);

                ReportProgress();
                return bytesRead;
            }

            /// <summary>
            /// Applies any pending seek before reading, and always fills the array from index 0.
            /// </summary>
            public virtual int Read(byte[] buffer, int length)
            {
                ActualizeVirtualPosition();
                return dataStream.Read(buffer, 0, length);
            }

            public virtual void Revert() { NotImplemented(); }

            /// <summary>
            /// The current position counts a pending virtual position if one exists. Targets up to
            /// Length move the real Position and clear the pending value. Targets beyond it are
            /// only stored, so seeking alone never grows the stream. For example, with Length 100
            /// and position 40, Seek(30, 1) moves to 70, while Seek(80, 1) stores 120 and returns
            /// it.
            /// </summary>
            public virtual long Seek(long offset, int origin)
            {
                long curPosition = virtualPosition == -1 ? dataStream.Position : virtualPosition;
                long endPosition = dataStream.Length;


                switch (origin)
                {
                    case 0: // begin
                        {
                            if (offset <= endPosition)
                            {
                                dataStream.Position = offset;
                                virtualPosition = -1;
                            }
                            else
                            {
                                virtualPosition = offset;
                            }
                            break;
                        }
                    case 1: // current
                        {
                            if (offset + curPosition <= endPosition)
                            {
                                dataStream.Position = curPosition + offset;
                                virtualPosition = -1;
                            }
                            else
                            {
                                virtualPosition = offset + curPosition;
                            }
                            break;
                        }
                    case 2: // end
                        {
                            if (offset <= 0)
                            {
                                dataStream.Position = endPosition + offset;
                                virtualPosition = -1;
                            }
                            else
                            {
                                virtualPosition = endPosition + offset;
                            }
                            break;
                        }
                }

                // Callers see the virtual position while one is pending, even though
                // dataStream.Position has not moved.
                return (virtualPosition == -1 ? dataStream.Position : virtualPosition);
            }

            /// <summary>
            /// Resizes the underlying stream directly. Any pending virtual position is left as it
            /// is.
            /// </summary>
            public virtual void SetSize(long value)
            {
                dataStream.SetLength(value);
            }

            /// <summary>
            /// Reports dataStream.Length as the size. A pending virtual extension is not counted
            /// until it has been applied.
            /// </summary>
            public void Stat(IntPtr pstatstg, int grfStatFlag)
            {
                STATSTG stats = new STATSTG();
                stats.cbSize = this.dataStream.Length;
                Marshal.StructureToPtr(stats, pstatstg, true);
            }

            /// <summary>
            /// Unlock requests succeed without doing anything, matching LockRegion.
            /// </summary>
            public virtual void UnlockRegion(long libOffset, long cb, int dwLockType) { }

            /// <summary>
            /// Copies the native bytes into a new managed array on every call and then delegates to
            /// the byte-array overload.
            /// </summary>
            public virtual int Write(IntPtr buf, int length)
            {
                byte[] buffer = new byte[length];
                Marshal.Copy(buf, buffer, 0, length);
                return Write(buffer, length);
            }

            /// <summary>
            /// Applies any pending seek first, which can lengthen the stream. It then writes all
            /// bytes and reports the full length as written.
            /// </summary>
            public virtual int Write(byte[] buffer, int length)
            {
                ActualizeVirtualPosition();
                dataStream.Write(buffer, 0, length);
                return length;
            }
        }

        /// <summary>
        /// Redeclares the COM IStream with its well-known IID as an IUnknown-based interface.
        /// Method order must match the native vtable. Since PreserveSig is not set, each int or
        /// long return value becomes the native out parameter, such as pcbRead or the new position.
        /// Exceptions thrown by an implementation become failure HRESULTs.
        /// </summary>
        [Guid("0000000C-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComImport()]
        internal interface IStream
        {
            int Read([In()] IntPtr buf, [In()] int len);

            int Write([In()] IntPtr buf, [In()] int len);

            [return: MarshalAs(UnmanagedType.I8)]
            long Seek([In(), MarshalAs(UnmanagedType.I8)] long dlibMove, [In()] int dwOrigin);

            void SetSize([In(), MarshalAs(UnmanagedType.I8)] long libNewSize);

            [return: MarshalAs(UnmanagedType.I8)]
            long CopyTo([In(), MarshalAs(UnmanagedType.Interface)] IStream pstm, [In(), MarshalAs(UnmanagedType.I8)] long cb, [Out(), MarshalAs(UnmanagedType.LPArray)] long[] pcbRead);

            void Commit([In()] int grfCommitFlags);

            void Revert();

            void LockRegion([In(), MarshalAs(UnmanagedType.I8)] long libOffset, [In(), MarshalAs(UnmanagedType.I8)] long cb, [In()] int dwLockType);

            void UnlockRegion([In(), MarshalAs(UnmanagedType.I8)] long libOffset, [In(), MarshalAs(UnmanagedType.I8)] long cb, [In()] int dwLockType);

            void Stat([In()] IntPtr pStatstg, [In()] int grfStatFlag);

            [return: MarshalAs(UnmanagedType.Interface)]
            IStream Clone();
        }

        /// <summary>
        /// Makes the path absolute, then loads through GDI+ unless running on Mono. Any non-zero
        /// status from loading or from the type query becomes ImageFastException carrying that
        /// status.
        /// </summary>
        public static Bitmap FromFile(string fileName)
        {
            if (fileName == null)
            {
                throw new ArgumentNullException("fileName");
            }
            fileName = System.IO.Path.GetFullPath(fileName);
            if (OnMono)
                return new Bitmap(fileName);
            int status;
            IntPtr img;
            if ((status = GdiPlusApi.GdipLoadImageFromFile(fileName, out img)) != 0)
            {
                throw new ImageFastException("GDI+ threw a status error code.", status);
            }
            GdiPlusApi.GdipImageTypeEnum imgtype;
            if ((status = GdiPlusApi.GdipGetImageType(img, out imgtype)) != 0)
            {
                throw new ImageFastException("GDI+ couldn't get the image type", status);
            }
            switch (imgtype)
            {
                case GdiPlusApi.GdipImageTypeEnum.Bitmap:
                    {
                        // Bitmap.FromGDIplus is a non-public static factory in System.Drawing. It
                        // wraps the existing native image pointer in a Bitmap, so the image is not
                        // decoded a second time.
                        return (Bitmap)BmpType.InvokeMember("FromGDIplus",
                            BindingFlags.InvokeMethod | BindingFlags.NonPublic | BindingFlags.Static,
                            null, null, new object[] { img });
                    }
                default:
                    {
                        throw new BadImageFormatException("Only bitmap supported.");
                    }
            }
        }

        /// <summary>
        /// Decodes the first length bytes of buffer through GPReadonlyStream, without copying the
        /// array. Only a null or zero-size array is rejected up front.
        /// </summary>
        public static Bitmap FromBuffer(byte[] buffer, int length)
        {
            if (buffer == null)
            {
                throw new ArgumentNullException("buffer");
            }
            if (buffer.Length == 0)
            {
                throw new ArgumentException("buffer length equal zero.");
            }
            // On Mono the same byte range is decoded through a MemoryStream view of the array.
            if (OnMono)
                return new Bitmap(new MemoryStream(buffer, 0, length));

            IntPtr nativeImage;

            int status = GdiPlusApi.GdipLoadImageFromStream(new GPReadonlyStream(buffer, length), out nativeImage);

            if (status != 0)
            {
                throw new ImageFastException("GDI+ threw a status error code.", status);
            }

            GdiPlusApi.GdipImageTypeEnum type;

            if ((status = GdiPlusApi.GdipGetImageType(nativeImage, out type)) != 0)
            {
                throw new ImageFastException("GDI+ couldn't get the image type", status);
            }
            switch (type)
            {
                case GdiPlusApi.GdipImageTypeEnum.Bitmap:
                    return (Bitmap)BmpType.InvokeMember("FromGDIplus", BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.InvokeMethod, null, null, new object[] { nativeImage });
                default:
                    throw new BadImageFormatException("Only bitmap supported.");
            }
        }

        /// <summary>
        /// Wraps the stream in GPStream, whose callback forwards each progress report to
        /// progressHandler as new event args with a null sender. The handler's Cancel choice is
        /// copied back onto GPStream's args. A non-seekable stream is read completely before
        /// decoding starts.
        /// </summary>
        public static Bitmap FromStream(Stream stream, EventHandler<ProgressChangedCanCancelEventArgs> progressHandler, object userState)
        {
            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }
            if (OnMono)
                return new Bitmap(stream);

            IntPtr nativeImage;

            int status = GdiPlusApi.GdipLoadImageFromStream(new GPStream(stream, (sender, e) =>
                {
                    if (progressHandler == null)
                        return;

                    var args = new ProgressChangedCanCancelEventArgs(e.Text, e.ProgressPercentage, e.UserState);
                    progressHandler(null, args);
                    e.Cancel = args.Cancel;
                }, userState), out nativeImage);

            if (status != 0)
            {
                throw new ImageFastException("GDI+ threw a status error code.", status);
            }

            GdiPlusApi.GdipImageTypeEnum type;

            if ((status = GdiPlusApi.GdipGetImageType(nativeImage, out type)) != 0)
            {
                throw new ImageFastException("GDI+ couldn't get the image type", status);
            }

            switch (type)
            {
                case GdiPlusApi.GdipImageTypeEnum.Bitmap:
                    return (Bitmap)BmpType.InvokeMember("FromGDIplus", BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.InvokeMethod, null, null, new object[] { nativeImage });
                default:
                    throw new BadImageFormatException("Only bitmap supported.");
            }
        }

        private static void ProgressHandler(object sender, ProgressChangedCanCancelEventArgs e)
        {
            var handler = (EventHandler<ProgressChangedCanCancelEventArgs>)e.UserState;
        }
    }
}
