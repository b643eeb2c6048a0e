/*
 * Redirects each mouse wheel message to the window under the pointer instead of the focused one:
 * it focuses that window's control, sends the message to it, and consumes the original.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace GaldaTix.Internal
{
	public class WheelDispatcher : IMessageFilter
	{
		[StructLayout(LayoutKind.Sequential)]
		private struct POINT
		{
			public int x;
			public int y;
		}

		[DllImport("user32.dll")]
		private static extern IntPtr WindowFromPoint(POINT point);

		private const uint WM_MOUSEWHEEL = 0x020A;

		#region IMessageFilter Members
		
		public bool PreFilterMessage(ref Message m)
		{
			if(m.Msg == WM_MOUSEWHEEL)
			{
				POINT pos = new POINT();
				// The low and high words are read as signed 16-bit values so negative screen
				// coordinates survive: lParam 0xFFF60064 gives x 100 and y -10.
				pos.x				= (Int16)( (int)(long)m.LParam & 0xFFFF );
				pos.y				= (Int16)( (((int)(long)m.LParam) & (-65536)) >> 16 );
				// Under Mono lParam holds the point in the client area of the window under the
				// pointer, so the pointer's screen position is taken.
				if(Type.GetType("Mono.Runtime") != null)
					pos = new POINT { x = Cursor.Position.X, y = Cursor.Position.Y };
				m.HWnd				= WindowFromPoint(pos);

				Control dispatcher = Control.FromHandle(m.HWnd);
				if(dispatcher != null)
					dispatcher.Focus();

				SendMessage(m.HWnd, m.Msg, m.WParam, m.LParam);
				// Returning true stops normal dispatch, so the wheel is not handled a second time.
				return true;
			}

			return false;
		}

		#endregion

		[DllImport("user32.dll")]
		private static extern int SendMessage(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam);

		[DllImport("user32.dll", CharSet=CharSet.Auto, ExactSpelling=true)]
		public static extern IntPtr SetCapture(IntPtr hwnd);
	}
}
