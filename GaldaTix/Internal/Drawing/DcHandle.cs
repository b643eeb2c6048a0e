/*
 * Wraps a Windows GDI device context in a SafeHandle and exposes several gdi32 drawing calls on
 * it. A context taken from a Graphics through GetHdc is handed back with ReleaseHdc. Any other
 * owned handle is destroyed with DeleteDC. Each wrapper turns a zero or false native result into a
 * Win32Exception built from the thread's last Win32 error.
 */
using System;
using Microsoft.Win32.SafeHandles;
using System.Drawing;
using GaldaTix.Win32;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace GaldaTix.Internal.Drawing
{
	public class DcHandle : SafeHandle
	{

        public enum RopMode { 
		   SrcCopy = 0x00CC0020,/* dest = source                */
		   SrcPaint = 0x00EE0086,/* dest = source OR dest        */
		   SrcAnd = 0x008800C6,/* dest = source AND dest       */
		   SrcInvert = 0x00660046,/* dest = source XOR dest       */
		   SrcErase = 0x00440328,/* dest = source AND (NOT dest ) */
		   NotSrcCopy = 0x00330008,/* dest = (NOT source)           */
		   NotSrcErase = 0x001100A6,/* dest = (NOT src) AND (NOT dest) */
		   MergeCopy = 0x00C000CA,/* dest = (source AND pattern)   */
		   MergePaint = 0x00BB0226,/* dest = (NOT source) OR dest   */
		   PatCopy = 0x00F00021,/* dest = pattern                */
		   PatPaint = 0x00FB0A09,/* dest = DPSnoo                 */
		   PatInvert = 0x005A0049,/* dest = pattern XOR dest       */
		   DstInvert = 0x00550009,/* dest = (NOT dest)             */
		   Blackness = 0x00000042,/* dest = BLACK                  */
		   Whiteness = 0x00FF0062/* dest = WHITE                  */
        }

        /// <summary>
        /// BlackOnWhite and the alias names share values, so a mode returned by SetStretchBltMode
        /// may display under either name.
        /// </summary>
        public enum StretchMode { 
          /*
	         * StretchBlt() Modes
	         */
	        BlackOnWhite = 1, //STRETCH_ANDSCANS,
	        WhiteOnBlack = 2, //STRETCH_ORSCANS,
	        ColorOnColor = 3, //STRETCH_DELETESCANS,
	        Halftone = 4, //STRETCH_HALFTONE,

	        AndScans = BlackOnWhite,
	        OrScans = WhiteOnBlack,
	        DeleteScans = ColorOnColor,
        }

        public DcHandle()
            : this(IntPtr.Zero) { }

        public DcHandle(IntPtr dcHandle)
            : this(dcHandle, true) { }

        /// <summary>
        /// The base receives zero and the real handle is set afterwards. With ownsHandle false,
        /// SafeHandle never calls ReleaseHandle, so the context stays open.
        /// </summary>
        public DcHandle(IntPtr dcHandle, bool ownsHandle)
            : base(IntPtr.Zero, ownsHandle)
        {
            SetHandle(dcHandle);
        }

        /// <summary>
        /// Keeps the Graphics so that release returns the HDC through ReleaseHdc. Until then, the
        /// Graphics object cannot be used for drawing.
        /// </summary>
        public DcHandle(Graphics graphics)
            : base(IntPtr.Zero, true)
        {
            SetHandle(graphics.GetHdc());
            this.graphics = graphics;
        }

        /// <summary>
        /// Creates a memory DC compatible with dc. An invalid result raises a Win32Exception from
        /// the last error.
        /// </summary>
        public static DcHandle CreateCompatibleDC(DcHandle dc) {
            DcHandle res = Gdi32.CreateCompatibleDC(dc);
            if (res.IsInvalid)
                throw new Win32Exception();
            return res;
        }

        /// <summary>
        /// Passing a null DC asks GDI for a memory DC compatible with the current screen.
        /// </summary>
        public static DcHandle CreateCompatibleDC()
        {
            DcHandle res = new DcHandle(Gdi32.CreateCompatibleDC(IntPtr.Zero)); 
            if (res.IsInvalid)
                throw new Win32Exception();
            return res;
        }

        private Graphics graphics;

        /// <summary>
        /// Only zero counts as invalid. Device contexts never use -1 as a failure value.
        /// </summary>
        public override bool IsInvalid { get { return handle == IntPtr.Zero; } }
        /// <summary>
        /// Returning false when DeleteDC fails tells SafeHandle that the release did not succeed.
        /// </summary>
        protected override bool ReleaseHandle()
        {
            if (graphics != null)
            {
                graphics.ReleaseHdc(handle);
                graphics = null;
            }
            else
            {
                if (!Gdi32.DeleteDC(handle))
                    return false;
            }               
            SetHandle(IntPtr.Zero);
			return true;
        }

        /// <summary>
        /// Returns the previous stretch mode. A result of 0 means the call failed.
        /// </summary>
        public StretchMode SetStretchBltMode(StretchMode mode) {
            int res = Gdi32.SetStretchBltMode(this, (int)mode);
            if (res == 0)
                throw new Win32Exception();
            return (StretchMode)res;
        }

        public void BitBlt(int nXDest, int nYDest, int nWidth, int nHeight,
            DcHandle src, int nXSrc, int nYSrc, RopMode mode) {
            if (!Gdi32.BitBlt(this, nXDest, nYDest, nWidth, nHeight, src, nXSrc, nYSrc, (int)mode))
                throw new Win32Exception();
        }

        public void StretchBlt(int nXOriginDest, int nYOriginDest, int nWidthDest, int nHeightDest,
             DcHandle src, int nXOriginSrc, int nYOriginSrc, int nWidthSrc, int nHeightSrc, RopMode mode) {
            if (!Gdi32.StretchBlt(handle, nXOriginDest, nYOriginDest, nWidthDest, nHeightDest, src.handle,
                nXOriginSrc, nYOriginSrc, nWidthSrc, nHeightSrc, (int)mode))
                throw new Win32Exception();
        }
        
        /// <summary>
        /// The previously selected bitmap comes back as a non-owning handle, so disposing the
        /// returned object does not delete that bitmap.
        /// </summary>
        public BitmapHandle SelectObject(BitmapHandle bitmap) {
            IntPtr res = Gdi32.SelectObject(this, bitmap);
            if (res == IntPtr.Zero) {
                throw new Win32Exception();
            }
            return new BitmapHandle(res, false);
        }

        /// <summary>
        /// The temporary memory DC and its Graphics exist only to turn updateRegion into an HRGN.
        /// After a successful scroll, updateRect is filled only when a region was passed. The HRGN
        /// is released in the finally block even when ScrollDC fails.
        /// </summary>
        public unsafe void ScrollDC(int dx, int dy, Rectangle scrollRect, Rectangle clipRect, Region updateRegion, out Rectangle updateRect) {
            updateRect = Rectangle.Empty;
            using (var compatibleDC = CreateCompatibleDC())
            using (var compatibleGraphics = Graphics.FromHdc(compatibleDC.handle))
            {
                WinDef.RECT scrollRectW = new WinDef.RECT(scrollRect);
                WinDef.RECT clipRectW = new WinDef.RECT(clipRect);
                WinDef.RECT updateRectW = new WinDef.RECT();

                IntPtr hrgn = updateRegion == null ? IntPtr.Zero : updateRegion.GetHrgn(compatibleGraphics);
                try
                {
                    bool res = Gdi32.ScrollDC(handle, dx, dy, ref scrollRectW, ref clipRectW,
                        hrgn, &updateRectW);
                    if (!res)
                        throw new Win32Exception();
                    if (updateRegion != null) {
                        // An infinite region has no HRGN (GetHrgn gives zero), so it stays as it is.
                        if (hrgn != IntPtr.Zero)
                            using (Region updated = Region.FromHrgn(hrgn))
                            {
                                updateRegion.MakeEmpty();
                                updateRegion.Union(updated);
                            }
                        updateRect = updateRectW;
                    }
                }
                finally
                {
                    if (hrgn != IntPtr.Zero)
                        updateRegion.ReleaseHrgn(hrgn);
                }
            }   
        }
    }
}
