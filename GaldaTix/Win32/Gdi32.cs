/*
 * P/Invoke declarations for GDI functions, plus a few from user32, used to create, copy and scale
 * bitmaps between device contexts. Most functions are declared twice: once over raw IntPtr handles
 * and once over the DcHandle and BitmapHandle types, so callers can pass and receive those handle
 * objects instead of bare pointers. Every import sets SetLastError, so Marshal.GetLastWin32Error
 * gives the failure cause after a false or zero return.
 */
using System;
using System.Runtime.InteropServices;

namespace GaldaTix.Win32
{
	public static class Gdi32
	{
		/// <summary>
		/// Managed form of the Win32 BITMAP structure that GetObject fills for a bitmap handle; C#
		/// structs use sequential layout by default, so the field order must match the native one.
		/// </summary>
		public struct BITMAP
		{
			public uint bmType;
			public uint bmWidth;
			public uint bmHeight;
			public uint bmWidthBytes;
			public ushort bmPlanes;
			public ushort bmBitsPixel;
			public IntPtr bmBits;
		}

		/// <summary>
		/// Stretch modes for SetStretchBltMode; HALFTONE gives the best quality when shrinking, at
		/// a higher cost, and MAXSTRETCHBLTMODE equals the highest defined mode.
		/// </summary>
		public const int BLACKONWHITE = 1;
		public const int WHITEONBLACK = 2;
		public const int COLORONCOLOR = 3;
		public const int HALFTONE = 4;
		public const int MAXSTRETCHBLTMODE = 4;

		/// <summary>
		/// Standard raster-operation codes for the dwRop argument of BitBlt and StretchBlt, which
		/// say how source, destination and brush pixels combine.
		/// </summary>
		public const int SRCCOPY = 0x00CC0020;
		public const int SRCPAINT = 0x00EE0086;
		public const int SRCAND = 0x008800C6;
		public const int SRCINVERT = 0x00660046;
		public const int SRCERASE = 0x00440328;
		public const int NOTSRCCOPY = 0x00330008;
		public const int NOTSRCERASE = 0x001100A6;
		public const int MERGECOPY = 0x00C000CA;
		public const int MERGEPAINT = 0x00BB0226;
		public const int PATCOPY = 0x00F00021;
		public const int PATPAINT = 0x00FB0A09;
		public const int PATINVERT = 0x005A0049;
		public const int DSTINVERT = 0x00550009;
		public const int BLACKNESS = 0x00000042;
		public const int WHITENESS = 0x00FF0062;

		/// <summary>
		/// Copies a rectangle of pixels between device contexts without scaling; returns false on
		/// failure.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool BitBlt(IntPtr hdcDest, int nXDest, int nYDest, int nWidth, int nHeight, IntPtr hdcSrc, int nXSrc, int nYSrc, int dwRop);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool BitBlt(GaldaTix.Internal.Drawing.DcHandle dest, int nXDest, int nYDest, int nWidth, int nHeight, GaldaTix.Internal.Drawing.DcHandle src, int nXSrc, int nYSrc, int dwRop);

		/// <summary>
		/// Creates a bitmap in the format of the given DC; it must be freed with DeleteObject.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static IntPtr CreateCompatibleBitmap(IntPtr hdc, int nWidth, int nHeight);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static GaldaTix.Internal.Drawing.BitmapHandle CreateCompatibleBitmap(GaldaTix.Internal.Drawing.DcHandle dc, int nWidth, int nHeight);

		/// <summary>
		/// Creates an in-memory DC like the given one, or like the screen when passed IntPtr.Zero;
		/// it must be freed with DeleteDC.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static IntPtr CreateCompatibleDC(IntPtr hdc);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static GaldaTix.Internal.Drawing.DcHandle CreateCompatibleDC(GaldaTix.Internal.Drawing.DcHandle dc);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool DeleteDC(IntPtr hdc);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool DeleteDC(GaldaTix.Internal.Drawing.DcHandle hdc);

		/// <summary>
		/// Returns the object that was selected before, which is normally selected again before the
		/// new bitmap is deleted, since a bitmap should not be deleted while it is selected.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static IntPtr SelectObject(IntPtr hdc, IntPtr hgdiobj);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static IntPtr SelectObject(GaldaTix.Internal.Drawing.DcHandle dc, GaldaTix.Internal.Drawing.BitmapHandle bitmap);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool DeleteObject(IntPtr hObject);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool DeleteObject(GaldaTix.Internal.Drawing.BitmapHandle bitmap);

		/// <summary>
		/// Copies while scaling the source rectangle to the destination size; the DC's stretch mode
		/// controls how pixels are merged.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool StretchBlt(IntPtr hdcDest, int nXOriginDest, int nYOriginDest, int nWidthDest, int nHeightDest, IntPtr hdcSrc, int nXOriginSrc, int nYOriginSrc, int nWidthSrc, int nHeightSrc, int dwRop);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool StretchBlt(GaldaTix.Internal.Drawing.DcHandle dst, int nXOriginDest, int nYOriginDest, int nWidthDest, int nHeightDest, GaldaTix.Internal.Drawing.DcHandle src, int nXOriginSrc, int nYOriginSrc, int nWidthSrc, int nHeightSrc, int dwRop);

		/// <summary>
		/// Returns the previous stretch mode, or 0 on failure.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static int SetStretchBltMode(IntPtr hdc, int iStretchMode);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static int SetStretchBltMode(GaldaTix.Internal.Drawing.DcHandle dc, int iStretchMode);

		/// <summary>
		/// GetDC lives in user32, not gdi32; a DC it returns is released with ReleaseDC, not
		/// DeleteDC.
		/// </summary>
		[DllImport("user32.dll", SetLastError=true)]
		public extern static IntPtr GetDC(IntPtr hwnd);

		/// <summary>
		/// Reads the dimension set earlier by SetBitmapDimensionEx, in 0.1 mm units; it is not the
		/// pixel size and stays zero unless set.
		/// </summary>
		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool GetBitmapDimensionEx(IntPtr hBitmap, ref WinDef.SIZE lpDimension);

		[DllImport("gdi32.dll", SetLastError=true)]
		public extern static bool GetBitmapDimensionEx(GaldaTix.Internal.Drawing.BitmapHandle bitmap, ref WinDef.SIZE lpDimension);

		/// <summary>
		/// Call once with size 0 and a null buffer to learn the needed byte count, then again with
		/// a buffer of that size.
		/// </summary>
		[DllImport("gdi32.dll", ExactSpelling=true, CharSet=System.Runtime.InteropServices.CharSet.Auto, SetLastError=true)]
		public extern static uint GetRegionData(System.Runtime.InteropServices.HandleRef hRgn, uint size, IntPtr lpRgnData);

		[DllImport("gdi32.dll", ExactSpelling=true, CharSet=System.Runtime.InteropServices.CharSet.Auto, SetLastError=true)]
		public extern static uint GetRegionData(IntPtr hRgn, uint size, IntPtr lpRgnData);

		/// <summary>
		/// Fills the buffer with a description of a GDI object, such as a BITMAP for a bitmap
		/// handle; returns the bytes written, or 0 on failure.
		/// </summary>
		[DllImport("gdi32.dll", CharSet=CharSet.Auto, SetLastError=true)]
		public extern static int GetObject(IntPtr hgdiobj, int cbBuffer, IntPtr lpvObject);

		/// <summary>
		/// Declared unsafe so lprcUpdate can be a raw pointer, and null when the update rectangle
		/// is not needed.
		/// </summary>
		[DllImport("user32.dll", CharSet=CharSet.Auto, SetLastError=true)]
		public extern unsafe static bool ScrollDC(IntPtr hDc, int dx, int dy, ref WinDef.RECT lprcScroll, ref WinDef.RECT lprcClip, IntPtr hrgnUpdate, WinDef.RECT* lprcUpdate);
	}
}
