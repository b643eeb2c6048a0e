using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Text;
using System.ComponentModel;

namespace GaldaTix.Internal
{
	/// <summary>
	/// Provides the abstraction to check whether the application is already running or not.
	/// </summary>
	/// <remarks>
	/// The <see cref="Message"/> value is a system-wide registered window message that is sent
	/// to the main window of an already running instance to activate it.
	/// </remarks>
	public sealed class SingleInstance
	{
		/// <summary>
		/// RegisterWindowMessage returns the same id to every process that registers the same
		/// string in the session, so all instances share this value through the fixed token.
		/// </summary>
		private readonly int message;
		
		//------------------------------------------- InstanceToken -----------------------------------------
		/// <summary>
		/// InstanceToken is used as a "GUID" that will identify our window uniquely, and can
		/// be searched from other processes or applications.
		/// </summary>
		static readonly Guid InstanceToken = new Guid("{8235D5CF-19D4-406e-89FC-BB6AE4100C57}");
	
		//--------------------------------------------------------------  RegisterWindowMessage  ----------------
		/// <summary>
		/// RegisterWindowMessage(...)
		///
		/// Define a new Window Message that is guaranteed to be unique throughout the system.
		/// </summary>
		[DllImport("user32.dll", SetLastError = true)]
		static extern int RegisterWindowMessage(string lpString);

		//---------------------------------------------------------------------------------- SendMessage ------
		[DllImport("user32.dll", CharSet = CharSet.Auto)]
		static extern IntPtr SendMessage(IntPtr hWnd, uint Msg, IntPtr wParam, IntPtr lParam);

		// Under Mono: the folder another process runs in, the target of /proc/<pid>/cwd.
		[DllImport("libc")]
		static extern int readlink(string path, byte[] buffer, int size);

		//-----------------------------------------------------------------------------------------  SingleInstance 
		/// <summary>
		/// Initializes a new instance of the SingleInstance class.
		/// </summary>
		public SingleInstance()
		{
			// Create Window Message based on the unique instance token
			message = RegisterWindowMessage(InstanceToken.ToString());
			// Zero means failure; SetLastError = true keeps the error code that Win32Exception
			// reads.
			if(message == 0)
				throw new Win32Exception();
		}

		//-------------------------------------------------------------------------------------------  Message -----
		/// <summary>
		/// Gets the identifier of the registered window message.
		/// </summary>
		/// <value>
		/// Same meaning with <b>Msg</b> parameter of the <see cref="SendMessage"/>
		/// function.
		/// </value>
		public int Message
		{
			get {
				return message;
			}
		}

		//------------------------------------------------------------------------------------- IsRunning(...) ----
		/// <summary>
		/// Determines whether this instance is already runnning.
		/// <para>
		/// This method compares the current process to other loaded processes with the same name and checks
		/// whether they were started from the same executable.
		/// </para>
		/// </summary>
		/// <param name="activate">If true the window searched for it must be activated.</param>
		/// <returns>
		/// true if this instance is running; otherwise, false.
		/// </returns>
		/// <example>
		/// <code>
		/// SingleInstance instance = new SingleInstance();
		/// if(instance.IsRunning(true))
		/// {
		///     Close();
		///     return;
		/// }
		/// </code>
		/// </example>
		public bool IsRunning(bool activate)
		{
			// Candidates share the process name; the full path check then drops copies of the
			// executable run from another location. Under Mono other programs are listed under the
			// runtime's name with the runtime as their main module; the assembly they run is the one
			// named on their command line (a relative path from the folder it runs in).
			Process current = Process.GetCurrentProcess();
			string location = Assembly.GetEntryAssembly().Location, runtime = current.MainModule.FileName;
			Process[] processes = Process.GetProcessesByName(current.ProcessName);
			if(runtime != location)
				processes = processes.Concat(Process.GetProcessesByName(Path.GetFileNameWithoutExtension(runtime))).ToArray();
			bool foundInstance = false;

			foreach(Process process in processes)
			{
				if(process.Id != current.Id)
				{
					// This is an exact, case-sensitive string match after turning '/' into '\'.
					// Reading MainModule of another process can throw Win32Exception, for example
					// on access denied or a 32/64-bit mismatch, and the exception propagates to
					// the caller.
					string fileName = process.MainModule.FileName;
					if(runtime != location && fileName == runtime)
					{
						byte[] folder = new byte[4096];
						int length = readlink("/proc/" + process.Id + "/cwd", folder, folder.Length);
						// A folder that cannot be read (another user's process) leaves the runtime's name.
						if(length > 0)
							fileName = Path.GetFullPath(Path.Combine(Encoding.UTF8.GetString(folder, 0, length), File.ReadAllText("/proc/" + process.Id + "/cmdline").Split('\0')[1])).Replace("/", "\\");
					}
					if(location.Replace("/", "\\") == fileName)
					{
						foundInstance = true;
						// Stops at the first match, so later instances are not looked at.
						if(!activate)
							break;
	
						Activate(process.MainWindowHandle);
						break;
					}
				}
			}

			return foundInstance;
		}

		/// <summary>
		/// Activates the first running instance, if there is one.
		/// </summary>
		public void ActivateFirstInstance()
		{
			// The found or not-found result is discarded.
			IsRunning(true);
		}

		//------------------------------------------------------------------------------------  Activate(...) ------
		/// <summary>
		/// Activates the specified window.
		/// </summary>
		/// <param name="hWnd">The handle of the window.</param>
		private void Activate(IntPtr hWnd)
		{
			// SendMessage blocks until the target window has handled the message. The running
			// instance must react to Message itself to come forward; this method only sends it.
			SendMessage(hWnd, (uint)message, IntPtr.Zero, IntPtr.Zero);
		}
	}
}
