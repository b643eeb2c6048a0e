/*
 * Wraps a GDI bitmap in a SafeHandle that calls DeleteObject on release, and makes plain or
 * resized copies of it. A copy first asks CopyImage for a new bitmap. If that returns zero, it
 * selects the source and a new compatible bitmap into two memory DCs and blits or stretches
 * between them. Size queries GetObject on each read and decides which of those copy modes is used.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using GaldaTix.Win32;

namespace GaldaTix.Internal.Drawing
{
    public class BitmapHandle : SafeHandle
    {
        private const uint IMAGE_BITMAP = 0;
        private const uint LR_COPYDELETEORG = 0x2000;

        [DllImport("user32.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern IntPtr CopyImage(IntPtr hImage, uint uType, int cxDesired, int cyDesired, uint fuFlags);

        #region .ctor

        public BitmapHandle()
            : this(IntPtr.Zero)
        {
        }

        public BitmapHandle(IntPtr bitmapHandle)
            : this(bitmapHandle, true)
        {
        }

        /// <summary>
        /// The base gets IntPtr.Zero and SetHandle then stores the real value, so any value, zero
        /// included, becomes the handle. With zero, IsInvalid is true and SafeHandle does not call
        /// ReleaseHandle.
        /// </summary>
        public BitmapHandle(IntPtr bitmapHandle, bool ownsHandle)
            : base(IntPtr.Zero, ownsHandle)
        {
            this.SetHandle(bitmapHandle);
        }

        /// <summary>
        /// GetHbitmap creates a new GDI bitmap from the managed image. The chained constructors
        /// pass ownsHandle true, so this instance deletes it on release.
        /// </summary>
        public BitmapHandle(Bitmap bmp)
            : this(bmp.GetHbitmap())
        {
        }

        #endregion

        public static BitmapHandle CreateCompatibleBitmap(DcHandle dc, int width, int height)
        {
            var result = Gdi32.CreateCompatibleBitmap(dc, width, height);
            if (result.IsInvalid)
                throw new Win32Exception();
            return result;
        }

        /// <summary>
        /// Returns a copy of BitmapHandle.
        /// </summary>
        /// <param name="newSize">If size is empty then 
        /// the bitmap will be created with the same size as the source image.</param>
        public BitmapHandle Copy(Size newSize)
        {
            return CopyInternal(this, newSize);
        }

        public BitmapHandle Copy()
        {
            return Copy(this.Size);
        }

        private static BitmapHandle CopyInternal(BitmapHandle srcBmp, Size size)
        {
            // An empty size means keep the source size. For example, Copy(Size.Empty) on a 100×50
            // bitmap asks for 100×50 and takes the unscaled path below.
            if (size == Size.Empty)
                size = srcBmp.Size;

            // Width and height 0 make CopyImage keep the source dimensions. The source bitmap is
            // left intact, so srcBmp's handle stays valid after the copy.
            IntPtr h = srcBmp.Size == size
                ? CopyImage(srcBmp.handle, IMAGE_BITMAP, 0, 0, 0)
                : CopyImage(srcBmp.handle, IMAGE_BITMAP, size.Width, size.Height, 0);

            if (h != IntPtr.Zero)
                return new BitmapHandle(h);

            int error;
            using (DcHandle srcDc = DcHandle.CreateCompatibleDC())
            using (DcHandle destDc = DcHandle.CreateCompatibleDC())
            using (BitmapHandle destBmp = new BitmapHandle(
                Gdi32.CreateCompatibleBitmap(Gdi32.GetDC(IntPtr.Zero), size.Width, size.Height), true))
            {
                // SelectObject returns the object each DC held before. Both are put back below, so
                // neither bitmap stays selected when the DCs are disposed.
                IntPtr srcDcHandle = Gdi32.SelectObject(srcDc, srcBmp);
                IntPtr destBmpCopyHandle = Gdi32.SelectObject(destDc, destBmp);

                if (srcBmp.Size == size)
                    destDc.BitBlt(0, 0, size.Width, size.Height, srcDc, 0, 0, DcHandle.RopMode.SrcCopy);
                else
                    destDc.StretchBlt(0, 0, size.Width, size.Height, srcDc, 0, 0, srcBmp.Size.Width, srcBmp.Size.Height, DcHandle.RopMode.SrcCopy);

                // Read straight after the blit, before the SelectObject calls that follow can
                // change the thread's last error.
                error = Marshal.GetLastWin32Error();

                Gdi32.SelectObject(destDc.DangerousGetHandle(), destBmpCopyHandle);
                Gdi32.SelectObject(srcDc.DangerousGetHandle(), srcDcHandle);                   

                // The target bitmap is handed over to the result, so disposal must not delete it.
                h = destBmp.DangerousGetHandle();
                destBmp.SetHandleAsInvalid();
            }

            // On a failed blit the new bitmap is deleted and the error is set again, so a caller
            // that gets null can still read it with Marshal.GetLastWin32Error.
            if (error != 0)
            {
                if (h != IntPtr.Zero)
                    Gdi32.DeleteObject(h);
                Kernel32.SetLastError(error);
                return null;
            }

            return new BitmapHandle(h);
        }

        public unsafe Size Size
        {
            get
            {
                Gdi32.BITMAP bmp = default(Gdi32.BITMAP);
                int ret = Marshal.SizeOf(bmp);
                // GetObject returns the number of bytes it wrote; any count other than the full
                // BITMAP size gives a 0×0 result.
                if (Gdi32.GetObject(this.handle, ret, (IntPtr)(&bmp)) != ret)
                    return new Size(0, 0);
                return new Size((int)bmp.bmWidth, (int)bmp.bmHeight);
            }
        }

        #region IsInvalid

        public override bool IsInvalid
        {
            get { return handle == IntPtr.Zero; }
        }

        #endregion

        #region ReleaseHandle()

        protected override bool ReleaseHandle()
        {
            bool ok = Gdi32.DeleteObject(handle);
            if (!ok)
                return false;
            SetHandle(IntPtr.Zero);
            return true;
        }

        #endregion
    }
}
