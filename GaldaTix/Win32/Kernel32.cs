/*
 * Declares the Win32 SetLastError call, which sets the calling thread's last-error code.
 */
using System.Runtime.InteropServices;

namespace GaldaTix.Win32
{
	public static class Kernel32
	{
		[DllImport("kernel32.dll")]
		public static extern void SetLastError(int dwErrorCode);
	}
}
