/*
 * Defines Win32 geometry structs laid out sequentially for P/Invoke, with implicit conversions to
 * and from System.Drawing types. RECT stores edges while Rectangle stores position and size, so
 * converting between them adds or subtracts extents; SIZE maps field for field. RGNDATA is read
 * through a pointer, with its rectangle array following the header directly in memory.
 */
using System;
using System.Runtime.InteropServices;
using System.Drawing;

namespace GaldaTix.Win32
{
    public static class WinDef
    {
        // https://msdn.microsoft.com/ru-ru/library/windows/desktop/dd162897.aspx

        [StructLayout(LayoutKind.Sequential)]
        public struct RECT
        {
            public Int32 left;
            public Int32 top;
            public Int32 right;
            public Int32 bottom;

            public RECT(Int32 left, Int32 top, Int32 right, Int32 bottom)
            {
                this.left = left;
                this.top = top;
                this.right = right;
                this.bottom = bottom;
            }

            /// <summary>
            /// Rectangle.Right and Bottom are Left+Width and Top+Height, the exclusive edges that
            /// RECT stores.
            /// </summary>
            public RECT(Rectangle rect)
            {
                this.left = rect.Left;
                this.top = rect.Top;
                this.right = rect.Right;
                this.bottom = rect.Bottom;
            }

            public static implicit operator RECT(Rectangle rc)
            {
                return new RECT(rc);
            }

            /// <summary>
            /// Width and height come from edge differences: left 10 and right 30 give width 20, and
            /// a RECT with right less than left yields a negative width.
            /// </summary>
            public static implicit operator Rectangle(RECT rect)
            {
                return new Rectangle(rect.left, rect.top, rect.right - rect.left, rect.bottom - rect.top);
            }
        }

        // https://msdn.microsoft.com/ru-ru/library/windows/desktop/dd145106.aspx
        [StructLayout(LayoutKind.Sequential)]
        public struct SIZE
        {
            public Int32 cx;

            public Int32 cy;

            public SIZE(Int32 cx, Int32 cy)
            {
                this.cx = cx;      
                this.cy = cy;      
            }

            public SIZE(Size size)
            {
                this.cx = size.Width;
                this.cy = size.Height;
            }

            public static implicit operator SIZE(Size size)
            {
                return new SIZE(size);
            }

            public static implicit operator Size(SIZE size)
            {
                return new Size(size.cx, size.cy);
            }
        }

        // https://msdn.microsoft.com/en-gb/library/windows/desktop/dd145034.aspx
        [StructLayout(LayoutKind.Sequential)]
        public unsafe struct RGNDATA
        {
            public RGNDATAHEADER rdh;

            /// <summary>
            /// Pointer to an array of continuous RECT structs for RGNDATA
            /// </summary>
            public static RECT* GetRectsPointer(RGNDATA* me)
            {
                // Skips sizeof(RGNDATAHEADER) bytes past the struct's start, where the region's
                // rectangles begin. It is only valid when me points into a buffer holding the
                // header's nCount RECTs.
                return (RECT*)((byte*)me + sizeof(RGNDATAHEADER));
            }
        }

        //https://msdn.microsoft.com/en-gb/library/windows/desktop/dd162914.aspx
        [StructLayout(LayoutKind.Sequential)]
        public struct RGNDATAHEADER
        {
            public UInt32 dwSize;
            public UInt32 iType;
            /// <summary>
            /// Number of RECT entries stored after the header.
            /// </summary>
            public UInt32 nCount;
            public UInt32 nRgnSize;
            public RECT rcBound;
        }
    }
}
