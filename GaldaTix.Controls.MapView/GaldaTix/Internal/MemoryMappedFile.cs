/*
 * Exposes a file as a Stream whose Read and Write go through Win32 file-mapping views instead of
 * ordinary file I/O. The constructor creates one read-write mapping object over the file's handle
 * and records the system allocation granularity. Each Read or Write then maps a short-lived view
 * around just the requested bytes, copies with Marshal.Copy, unmaps it and advances the wrapped
 * FileStream's Position. Position, Length, Seek, Flush and the Can* properties all delegate to
 * that FileStream, so it alone holds the current offset. Transfers are clipped at the current file
 * length and SetLength is not supported, so this class never grows the file.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace GaldaTix.Internal
{
    public class MemoryMappedFile : Stream
    {
         /// <summary>
         /// Managed mirror of the Win32 SYSTEM_INFO structure, laid out sequentially so
         /// GetSystemInfo can fill it; only dwAllocationGranularity is read from it.
         /// </summary>
         [StructLayout(LayoutKind.Sequential)]
            private struct SYSTEM_INFO
        {
            public _PROCESSOR_INFO_UNION uProcessorInfo;
            public UInt32 dwPageSize;
            public IntPtr lpMinimumApplicationAddress;
            public IntPtr lpMaximumApplicationAddress;
            public IntPtr dwActiveProcessorMask;
            public UInt32 dwNumberOfProcessors;
            public UInt32 dwProcessorType;
            public UInt32 dwAllocationGranularity;
            public UInt16 dwProcessorLevel;
            public UInt16 dwProcessorRevision;
        }

        /// <summary>
        /// First member of SYSTEM_INFO; the explicit offsets overlay the 32-bit OEM id with the two
        /// 16-bit words that share its storage.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        private struct _PROCESSOR_INFO_UNION
        {
            [FieldOffset(0)]
            public UInt32 dwOemId;
            [FieldOffset(0)]
            public UInt16 wProcessorArchitecture;
            [FieldOffset(2)]
            public UInt16 wReserved;
        }

        /// <summary>
        /// Protection for the mapping object: pages are readable and writable, so the one mapping
        /// serves both Read and Write.
        /// </summary>
        private const uint PAGE_READWRITE = 0x04;
        /// <summary>
        /// Access requested for the views mapped in Write.
        /// </summary>
        private const uint FILE_MAP_WRITE = 0x02;

        /// <summary>
        /// Wrapped stream; its handle backs the mapping, and its Position and Length drive every
        /// transfer.
        /// </summary>
        private readonly FileStream fileStream;
        /// <summary>
        /// Handle of the mapping object, kept for the object's lifetime; views are mapped from it
        /// per call and it is closed in Dispose.
        /// </summary>
        private readonly SafeFileHandle memoryMapedHandle;
        /// <summary>
        /// Holds the allocation granularity, not the page size; every view offset is rounded down
        /// to a multiple of it.
        /// </summary>
        private readonly long dwPageSize;
        /// <summary>
        /// When true, Dispose leaves fileStream open for the caller who supplied it.
        /// </summary>
        private readonly bool leaveOpen;

        /// <summary>
        /// A maximum size of 0,0 makes the mapping span the file's size at the moment it is
        /// created.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern SafeFileHandle CreateFileMapping(
            SafeFileHandle hFile,
            IntPtr lpAttributes,
            uint flProtect,
            uint dwMaximumSizeHigh,
            uint dwMaximumSizeLow,
            IntPtr lpName
        );

        /// <summary>
        /// Returns the view's base address, or IntPtr.Zero on failure; the 64-bit file offset is
        /// passed as high and low 32-bit halves.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern IntPtr MapViewOfFile(
            SafeFileHandle hFileMappingObject,
            uint dwDesiredAccess,
            uint dwFileOffsetHigh,
            uint dwFileOffsetLow,
            uint dwNumberOfBytesToMap
        );

        /// <summary>
        /// Returns nonzero on success.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        private static extern int UnmapViewOfFile(
           IntPtr lpBaseAddress
        );

        [DllImport("kernel32.dll", SetLastError = false)]
        private static extern void GetSystemInfo(
            [MarshalAs(UnmanagedType.Struct)]
            ref SYSTEM_INFO lpSystemInfo
        );


        /// <summary>
        /// Opens an existing file read-write while letting others read it, and passes leaveOpen
        /// false so this object disposes the stream it created.
        /// </summary>
        public MemoryMappedFile(string fileName) : this(File.Open(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.Read), false)
        {
        }

        public MemoryMappedFile(FileStream fileStream) : this(fileStream, true)
        {
        }

        /// <summary>
        /// The stream must allow both reading and writing, since a PAGE_READWRITE mapping needs
        /// both, and the file must not be empty, as Win32 refuses a zero-size mapping of an empty
        /// file.
        /// </summary>
        public MemoryMappedFile(FileStream fileStream, bool leaveOpen)
        {
            if (fileStream == null) throw new ArgumentNullException("fileStream");

            this.memoryMapedHandle = CreateFileMapping(fileStream.SafeFileHandle, IntPtr.Zero, PAGE_READWRITE, 0, 0, IntPtr.Zero);

            // GetLastWin32Error is meaningful here because the import sets SetLastError.
            if (this.memoryMapedHandle.IsInvalid)
                throw new Win32Exception(Marshal.GetLastWin32Error());

            SYSTEM_INFO si = new SYSTEM_INFO();
            GetSystemInfo(ref si);
            // A view must start at a multiple of the allocation granularity, not just of a page.
            this.dwPageSize = si.dwAllocationGranularity;

            this.fileStream = fileStream;
            this.leaveOpen = leaveOpen;
        }

        /// <summary>
        /// Only the base cleanup runs on this path; Dispose returns early when not disposing.
        /// </summary>
        ~MemoryMappedFile()
        {
            Dispose(false);
        }

        public override bool CanRead
        {
            get { return fileStream.CanRead; }
        }

        public override bool CanSeek
        {
            get { return fileStream.CanSeek; }
        }

        public override bool CanWrite
        {
            get { return fileStream.CanWrite; }
        }

        public override void Flush()
        {
            fileStream.Flush();
        }

        public override long Length
        {
            get { return fileStream.Length; }
        }

        public override long Position
        {
            get { return fileStream.Position; }
            set { fileStream.Position = value; }
        }


        /// <summary>
        /// Reads at most the bytes left before the end of the file. For example, with Length 100,
        /// Position 90 and count 20, only 10 bytes are copied and returned.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            if (buffer == null)
                throw new ArgumentNullException("buffer");

            // Ensures count bytes fit in buffer after offset.
            if ((buffer.Length - offset) < count)
                throw new IndexOutOfRangeException("Offset and length were out of bounds for the array or count is greater than the number of elements from index to the end of the source collection.");

            // A zero count returns before any view is mapped.
            if (count == 0)
                return 0;
            
            
            int bytesRead;

            if (fileStream.Position + count > fileStream.Length)
                bytesRead = (int)(fileStream.Length - fileStream.Position);
            else
                bytesRead = count;

            long skipPageBytes = 0;
            long position = fileStream.Position;

            if ((position % dwPageSize) != 0)
            {
                skipPageBytes = (position % dwPageSize);
                // The view offset is rounded down to a multiple of dwPageSize, and skipPageBytes
                // is how far past it the data starts. With a 65536-byte granularity, position
                // 70000 maps from 65536, skips 4464 bytes and maps bytesRead + 4464.
                position = (position / dwPageSize) * dwPageSize;

            }
            // The view's size covers the skipped lead-in plus the data, so the copy starting at p
            // + skipPageBytes stays inside the view.
            IntPtr p = MapViewOfFile(memoryMapedHandle, PAGE_READWRITE, (uint)((position >> 32) & 0xFFFFFFFF), (uint)(position & 0xFFFFFFFF), (uint)bytesRead + (uint)skipPageBytes);
            
            if(p == IntPtr.Zero)
                throw new Win32Exception(Marshal.GetLastWin32Error());

            Marshal.Copy((IntPtr)(p.ToInt64() + skipPageBytes), buffer, offset, bytesRead);
            
            // Each view is unmapped before returning, so no view outlives a call.
            if (UnmapViewOfFile(p) == 0)
                throw new Win32Exception(Marshal.GetLastWin32Error());

            // Advancing the wrapped stream makes consecutive reads sequential.
            fileStream.Position += bytesRead;
            return bytesRead;
        }

        public override long Seek(long offset, SeekOrigin origin)
        {
            return fileStream.Seek(offset, origin);
        }

        /// <summary>
        /// The mapping's size is fixed when it is created, so the length cannot change through this
        /// class.
        /// </summary>
        public override void SetLength(long value)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Same clipping and alignment as Read; bytes that would fall past the current length are
        /// dropped. An already aligned position such as 131072 gives skipPageBytes 0.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            if (count == 0)
                return;

            int bytesWrite;

            if (fileStream.Position + count > fileStream.Length)
                bytesWrite = (int)(fileStream.Length - fileStream.Position);
            else
                bytesWrite = count;

            long skipPageBytes = 0;
            long position = fileStream.Position;

            if ((position % dwPageSize) != 0)
            {
                skipPageBytes = (position % dwPageSize);
                position = (position / dwPageSize) * dwPageSize;

            }

            IntPtr p = MapViewOfFile(memoryMapedHandle, FILE_MAP_WRITE, (uint)((position >> 32) & 0xFFFFFFFF), (uint)(position & 0xFFFFFFFF), (uint)bytesWrite + (uint)skipPageBytes);

            if (p == IntPtr.Zero)
                throw new Win32Exception(Marshal.GetLastWin32Error());

            // Copies straight into the mapped view; the change reaches the file through the
            // mapping, not through fileStream.
            Marshal.Copy(buffer, offset, (IntPtr)((long)p + skipPageBytes), bytesWrite);

            UnmapViewOfFile(p);
            fileStream.Position += bytesWrite;
        }

        /// <summary>
        /// Base cleanup always runs first; the mapping handle and the stream are released only on
        /// the explicit Dispose path.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
            
            if (!disposing)
                return;

            if (!this.memoryMapedHandle.IsClosed)
                this.memoryMapedHandle.Close();

            // The stream is disposed only when this object owns it.
            if (!this.leaveOpen && fileStream != null)
                fileStream.Dispose();
        }
    }
}
