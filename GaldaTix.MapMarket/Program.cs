namespace GaldaTix.MapMarket
{
	using System;
	using System.Windows.Forms;
	using GaldaTix.Internal;

	static class Program
	{
		/// <summary>
		/// Starts one instance only; the configuration and licence check (MarketCheck) opens the
		/// database or shows why it can't, and the main window runs on that session.
		/// </summary>
		[STAThread]
		static void Main()
		{
			Application.EnableVisualStyles();
			Application.SetCompatibleTextRenderingDefault(false);

			SingleInstance singleInstance = new SingleInstance();
			if (singleInstance.IsRunning(true))
				return;

			MarketDB marketDb = MarketCheck.Check();
			if (marketDb == null)
				return;

			using (marketDb)
			{
				Application.Run(new MainForm(singleInstance, marketDb));
			}
		}
	}
}
