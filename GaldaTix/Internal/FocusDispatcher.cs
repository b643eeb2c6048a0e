using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Collections;

namespace GaldaTix.Internal
{
    /// <summary>
    /// Message filter that moves focus to a registered control when the mouse moves over it.
    /// </summary>
    public class FocusDispatcher : IMessageFilter
    {
        [StructLayout(LayoutKind.Sequential)]
        private struct POINT
        {
            public Int32 x;
            public Int32 y;
        }

        private readonly Dictionary<IntPtr, Control> focusControl = new Dictionary<IntPtr, Control>();
        const UInt32 WM_MOUSEMOVE = 512;

        [DllImport("user32.dll", CharSet = System.Runtime.InteropServices.CharSet.Auto, ExactSpelling = true)]
        public static extern IntPtr  SetCapture(IntPtr hwnd);

        public FocusDispatcher(IEnumerable<Control> focusControls)
        {
            // Reading Handle creates the window handle if it does not exist yet; duplicate
            // controls throw in Add.
            foreach (Control control in focusControls)
                focusControl.Add(control.Handle, control);
        }

        public bool PreFilterMessage(ref Message m)
        {
            if (m.Msg == WM_MOUSEMOVE)
            {
                //Получить координаты курсора из предоставленных сообщением данных
                POINT pt = new POINT();
                // The short casts keep negative coordinates on multi-monitor setups. Client
                // coordinates are converted to screen coordinates for WindowFromPoint.
                pt.x = (short)((int)m.LParam & 0xFFFF);
                pt.y = (short)(((int)m.LParam & 0xFFFF0000) >> 16);
                ClientToScreen(m.HWnd, ref pt);

                //Получите окно, расположенное в указанном месте (под курсором мыши)
                m.HWnd = WindowFromPoint(pt);

                Control control;
                if (this.focusControl.TryGetValue(m.HWnd, out control))
                {
                    control.Focus();

                    if (control.Focused)
                    {
                        if (!control.Capture)
                            control.Capture = false;
                    }
                }
                // Returning false lets every WM_MOUSEMOVE continue on to its control while the
                // filter is installed.
                return false;
            }
            return false;
        }

        [DllImport("user32.dll")]
        static extern IntPtr WindowFromPoint(POINT point);

        [DllImport("user32.dll")]
        static extern bool ClientToScreen(IntPtr hWnd, ref POINT lpPoint);

        [DllImport("user32.dll")]
        static extern int SendMessage(IntPtr hWnd, int msg, IntPtr wparam, IntPtr lparam);
    }
}
