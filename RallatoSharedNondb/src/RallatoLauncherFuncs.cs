using System;
using System.Diagnostics;

namespace Rallato.Shared.Nondb
{
	/// <summary>
	/// Starts the host's module executables from the host's exe folder.
	/// </summary>
	public class RallatoLauncherFuncs
	{
		private RallatoLauncherFuncs()
		{
		}

		/// <summary>
		/// Starts exeName from the folder GetPelneroExePath names, with the given command line;
		/// true when the process was started.
		/// </summary>
		public static bool LaunchPelneroApp(string exeName, string commandLine)
		{
			try
			{
				return Process.Start(RegFuncs.GetPelneroExePath() + exeName, commandLine) != null;
			}
			catch (Exception e)
			{
				System.Console.WriteLine("Error starting " + exeName + " : " + e.Message);
				return false;
			}
		}
	}
}
