namespace FOXWin32API
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.IO;

	/// <summary>
	/// Helper for the Windows API calls of the bot-side parts.
	/// </summary>
	public class CWin32APIHelper
	{
		/// <summary>
		/// The processes of a program, by its name without ".exe". Under Mono a .NET program runs
		/// as the mono process, so there the processes whose command line runs name.exe count too.
		/// </summary>
		public Process[] GetProcessesByName(string strName)
		{
			List<Process> lstProcesses = new List<Process>(Process.GetProcessesByName(strName));
			if (Type.GetType("Mono.Runtime") == null || !Directory.Exists("/proc"))
			{
				return lstProcesses.ToArray();
			}
			foreach (Process objProcess in Process.GetProcesses())
			{
				try
				{
					string[] aryArgs = File.ReadAllText("/proc/" + objProcess.Id + "/cmdline").Split('\0');
					if (aryArgs.Length > 1 && aryArgs[0].Contains("mono") && Array.Exists(aryArgs, strArg => string.Equals(Path.GetFileName(strArg), strName + ".exe", StringComparison.OrdinalIgnoreCase)))
					{
						lstProcesses.Add(objProcess);
					}
				}
				catch (Exception)
				{
					// The process ended or its command line cannot be read: it is not counted.
				}
			}
			return lstProcesses.ToArray();
		}
	}
}
