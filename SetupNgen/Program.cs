/*
 * Runs ngen.exe for each assembly in a fixed list, installing native images from this exe's folder
 * or uninstalling them when the first argument is "/delete". Main walks the list, InstallAssembly
 * builds each ngen command line and waits for it to finish, and GetNgenPath picks the ngen
 * matching the process bitness and running runtime. A failure on one file is printed and the loop
 * moves on.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace SetupNgen
{
	class Program
	{
		// The exe's folder (under Mono MainModule is mono itself).
		static readonly string ourPath = Path.GetDirectoryName(typeof(Program).Assembly.Location);

		static void Main(string[] args)
		{
			bool doDelete = false;
			// With no arguments nothing runs; any first argument other than "/delete" means
			// install.
			if (args.Length < 1)
				return;

			if (args[0] == "/delete")
				doDelete = true;

			foreach (string file in new string[] {
				"C1.C1Zip.2.dll",
				"C1.Data.2.dll",
				"C1.Data.Design.2.dll",
				"C1.Data.Express.2.dll",
				"C1.Win.C1Command.2.dll",
				"C1.Win.C1FlexGrid.2.dll",
				"C1.Win.C1Input.2.dll",
				"C1.Win.C1List.2.dll",
				"C1.Win.C1Sizer.2.dll",
				"C1.Win.C1SuperTooltip.2.dll",
				"Interop.SQLDMO.dll",
				"MapView.dll",
				"Market_lib.dll",
				"GaldaTix.Internal.dll",
				"MapMarket.exe"})
			{
				try
				{
					// queue and force32bit are false here, so no /queue flag is added and bitness
					// follows the current process.
					InstallAssembly(file, doDelete, false, false);
				}
				catch (Exception e)
				{
					Console.WriteLine(e);
				}
			}
		}

		private static void InstallAssembly(string name, bool delete, bool queue, bool force32bit)
		{
			if (delete)
			{
				// Uninstall takes the bare assembly name, so "MapView.dll" becomes "MapView";
				// install takes the full path under ourPath.
				name = Path.GetFileName(name);
				name = Path.ChangeExtension(name, null);
			}
			else
			{
				name = Path.Combine(ourPath, name);
			}

			string install = delete ? "uninstall" : "install";
			string quote = "\"" + name + "\"";
			string queueStr = queue && !delete ? "/queue" : "";
			string appBase = " /AppBase:\"" + ourPath + "\"";
			string newArgs = queueStr + appBase;
			string installArgs = install + " " + quote + " " + newArgs;
			string fileName = GetNgenPath(force32bit);
			ProcessStartInfo info = new ProcessStartInfo(fileName, installArgs);
			info.UseShellExecute = false;
			info.CreateNoWindow = true;
			Console.WriteLine("run:" + fileName + " " + installArgs);
			Process p = Process.Start(info);
			// Waiting keeps the ngen runs one at a time, in list order.
			p.WaitForExit();
		}

		private static string GetNgenPath(bool force32bit)
		{
			string framework;

			if (IntPtr.Size == 8 && !force32bit)
			{
				// On a 64-bit popcessor running a 64-bit application, we want to use the 64-bit framework and ngen
				framework = "Framework64";
			}
			else
			{
				// On a 32-bit popcessor or running a 32-bit application, we want to use the 32-bit framework and ngen
				framework = "Framework";
			}

			// Version.ToString(3) gives major.minor.build, matching the runtime's folder name
			// under Microsoft.NET.
			string path =
				"%WINDIR%\\Microsoft.NET\\"
				+ framework
				+ "\\v" + Environment.Version.ToString(3) + "\\";
			string pathExpanded = Environment.ExpandEnvironmentVariables(path);
			return Path.Combine(pathExpanded, "ngen.exe");
		}
	}
}
