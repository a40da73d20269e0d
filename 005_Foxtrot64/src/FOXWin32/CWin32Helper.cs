namespace FOXWin32
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.IO;
	using System.Reflection;
	using System.Text;

	/// <summary>
	/// Settings paths, INI files and the bot's identity for the bot-side parts. The INI files are
	/// read and written here in managed code ([section], key=value, names case-insensitive), with
	/// the results the Windows profile functions give.
	/// </summary>
	public class CWin32Helper : IDisposable
	{
		public void Dispose()
		{
		}

		/// <summary>
		/// The version of the running program, as its entry assembly states it.
		/// </summary>
		public string ProductVersion
		{
			get
			{
				Assembly objAssembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
				return objAssembly.GetName().Version.ToString();
			}
		}

		/// <summary>
		/// Joins a folder and a file name with one separator between them. A blank folder gives the
		/// bare file name.
		/// </summary>
		public string FinishPath(string strPath, string strFileName)
		{
			if (strPath == null || strPath.Trim() == "")
			{
				return strFileName;
			}
			if (strPath.EndsWith("\\") || strPath.EndsWith(Path.DirectorySeparatorChar.ToString()))
			{
				return strPath + strFileName;
			}
			return strPath + Path.DirectorySeparatorChar + strFileName;
		}

		/// <summary>
		/// The shared settings folder (all users' application data, "Foxtrot Suite"), created if
		/// missing, with a trailing separator; with blnCreateSystemFolder its System subfolder too.
		/// Returns "" and sets strError when a folder cannot be made.
		/// </summary>
		public string GetDefaultPrefsPath(ref string strError, bool blnCreateSystemFolder = false)
		{
			try
			{
				string strPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Foxtrot Suite") + Path.DirectorySeparatorChar;
				Directory.CreateDirectory(strPath);
				if (blnCreateSystemFolder)
				{
					Directory.CreateDirectory(strPath + "System");
				}
				return strPath;
			}
			catch (Exception ex)
			{
				strError = ex.Message;
				Debug.Print(MethodBase.GetCurrentMethod().Name + " -> Error: [" + ex.ToString() + "]");
				return "";
			}
		}

		/// <summary>
		/// The name a bot gets when none is set: machine and user, so each user's session is a bot
		/// of its own.
		/// </summary>
		public string GetDefaultBotName()
		{
			return Environment.MachineName + "_" + Environment.UserName;
		}

		/// <summary>
		/// The value of key in [section], without surrounding blanks and quotes; strDefault when the
		/// file, the section or the key is missing.
		/// </summary>
		public string GetPrivateProfileString(string strSection, string strKey, string strDefault, string strFullIniFilePath)
		{
			try
			{
				if (!File.Exists(strFullIniFilePath))
				{
					return strDefault;
				}
				string[] aryLines = File.ReadAllLines(strFullIniFilePath);
				int intLine = FindKey(aryLines, strSection, strKey, out _);
				if (intLine < 0)
				{
					return strDefault;
				}
				string strValue = aryLines[intLine].Substring(aryLines[intLine].IndexOf('=') + 1).Trim();
				if (strValue.Length >= 2 && (strValue[0] == '"' || strValue[0] == '\'') && strValue[strValue.Length - 1] == strValue[0])
				{
					strValue = strValue.Substring(1, strValue.Length - 2);
				}
				return strValue;
			}
			catch (Exception ex)
			{
				Debug.Print(MethodBase.GetCurrentMethod().Name + " -> Error: [" + ex.ToString() + "]");
				return strDefault;
			}
		}

		/// <summary>
		/// Sets key=value in [section], replacing the key's line or adding the key (and the section)
		/// when missing; the file is created when it does not exist. Returns false on failure.
		/// </summary>
		public bool WritePrivateProfileString(string strSection, string strKey, string strValue, string strFullIniFilePath)
		{
			try
			{
				List<string> lstLines = File.Exists(strFullIniFilePath) ? new List<string>(File.ReadAllLines(strFullIniFilePath)) : new List<string>();
				int intSectionEnd;
				int intLine = FindKey(lstLines.ToArray(), strSection, strKey, out intSectionEnd);
				string strNewLine = strKey + "=" + strValue;
				if (intLine >= 0)
				{
					lstLines[intLine] = strNewLine;
				}
				else if (intSectionEnd >= 0)
				{
					lstLines.Insert(intSectionEnd, strNewLine);
				}
				else
				{
					lstLines.Add("[" + strSection + "]");
					lstLines.Add(strNewLine);
				}
				File.WriteAllLines(strFullIniFilePath, lstLines.ToArray());
				return true;
			}
			catch (Exception ex)
			{
				Debug.Print(MethodBase.GetCurrentMethod().Name + " -> Error: [" + ex.ToString() + "]");
				return false;
			}
		}

		/// <summary>
		/// The index of the key's line in the section, or -1. intSectionEnd is where a new key of
		/// the section goes (after its last non-blank line), or -1 when the section is missing.
		/// </summary>
		private static int FindKey(string[] aryLines, string strSection, string strKey, out int intSectionEnd)
		{
			bool blnInSection = false;
			intSectionEnd = -1;
			for (int intIndex = 0; intIndex < aryLines.Length; intIndex++)
			{
				string strLine = aryLines[intIndex].Trim();
				if (strLine.StartsWith("[") && strLine.EndsWith("]"))
				{
					blnInSection = string.Equals(strLine.Substring(1, strLine.Length - 2).Trim(), strSection, StringComparison.OrdinalIgnoreCase);
					if (blnInSection)
					{
						intSectionEnd = intIndex + 1;
					}
					continue;
				}
				if (!blnInSection || strLine.Length == 0 || strLine.StartsWith(";"))
				{
					continue;
				}
				intSectionEnd = intIndex + 1;
				int intEquals = strLine.IndexOf('=');
				if (intEquals > 0 && string.Equals(strLine.Substring(0, intEquals).Trim(), strKey, StringComparison.OrdinalIgnoreCase))
				{
					return intIndex;
				}
			}
			return -1;
		}
	}
}
