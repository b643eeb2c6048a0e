/*
 * Declares user32.dll entry points and their constants as static members, so callers pass window
 * handles straight to Win32 to send messages, activate, restore or retitle windows, read combo box
 * state and scroll. Nothing here holds state; GetComboBoxInfo fills a caller-owned COMBOBOXINFO
 * through its ref parameter.
 */
using System;
using System.Runtime.InteropServices;

namespace GaldaTix.Win32
{
  public static class User32
  {
  	public const int WM_NCLBUTTONDOWN = 0x00A1;
  	public const int HTCLOSE = 0x14;
  	/// <summary>
  	/// Passed to ShowWindow as nCmdShow.
  	/// </summary>
  	public const int SW_RESTORE = 9;
  
  	/// <summary>
  	/// CharSet.Auto binds the Unicode or ANSI export to match the platform.
  	/// </summary>
  	[DllImport("user32.dll", CharSet=CharSet.Auto)]
  	public static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);
  
  	public const int WM_INITDIALOG = 0x0110;
  
  	/// <summary>
  	/// SetLastError lets callers read the failure code with Marshal.GetLastWin32Error after the
  	/// call.
  	/// </summary>
  	[DllImport("user32.dll", SetLastError=true)]
  	public static extern IntPtr SetForegroundWindow(IntPtr hWnd);
  
  	[DllImport("user32.dll", SetLastError=true)]
  	public static extern int ShowWindow(IntPtr hWnd, int nCmdShow);
  
  	[DllImport("user32.dll", SetLastError=true)]
  	public static extern IntPtr SetActiveWindow(IntPtr hWnd);
  
  	/// <summary>
  	/// Nonzero when the window is minimized.
  	/// </summary>
  	[DllImport("user32.dll")]
  	public static extern int IsIconic(IntPtr hWnd);
  
  	[DllImport("user32.dll")]
  	public static extern bool SetWindowText(IntPtr hWnd, string lpString);
  
  	/// <summary>
  	/// Bits tested in COMBOBOXINFO.stateButton.
  	/// </summary>
  	public const int STATE_SYSTEM_INVISIBLE = 0x8000;
  	public const int STATE_SYSTEM_PRESSED = 0x00000008;
  
  	/// <summary>
  	/// Set cbSize to Marshal.SizeOf(typeof(COMBOBOXINFO)) before calling GetComboBoxInfo.
  	/// </summary>
  	public struct COMBOBOXINFO
  	{
  		/// <summary>
  		/// Field order must match the native layout, because GetComboBoxInfo writes the fields by
  		/// position.
  		/// </summary>
  		public int cbSize;
  		public WinDef.RECT rcItem;
  		public WinDef.RECT rcButton;
  		public int stateButton;
  		public IntPtr hwndCombo;
  		public IntPtr hwndItem;
  		public IntPtr hwndList;
  	}
  
  	[DllImport("user32.dll")]
  	public static extern bool GetComboBoxInfo(IntPtr hwndCombo, ref COMBOBOXINFO pcbi);
  
  	/// <summary>
  	/// Sent with SendMessage; a nonzero result means the list is dropped down.
  	/// </summary>
  	public const int CB_GETDROPPEDSTATE = 0x0157;
  
  	/// <summary>
  	/// Both rectangles go by ref, so callers must pass RECT variables.
  	/// </summary>
  	[DllImport("user32.dll")]
  	public static extern bool ScrollWindow(IntPtr hWnd, int XAmount, int YAmount, ref WinDef.RECT lpRect, ref WinDef.RECT lpClipRect);
  }
}
