namespace FOXDiag
{
	using System;
	using System.Diagnostics;
	using System.IO;
	using System.Reflection;
	using System.Runtime.InteropServices;
	using System.Threading;
	using FOXEnum;

	/// <summary>
	/// Writes the plain-text, line-numbered trace log of the bot-side parts. Nothing is written
	/// until StartTrace sets the file and switches tracing on. The parameter names are the ones
	/// the Visual Basic callers name (iLoop:=, iLineColor:=, bNewLine:=, threadId:= ...).
	/// </summary>
	public class CDiag : IDisposable
	{
		public const string mstrENTER_TEXT = ">>>-- ENTER -->>>";
		public const string mstrEXIT_TEXT = "<<<-- EXIT ---<<<";

		private readonly object mobjLock = new object();
		private string mstrLogPath = string.Empty;
		private int mintLineNumber;

		public bool IsTraceOn { get; set; }

		/// <summary>
		/// Set by a starter that runs with no window; errors are then only traced.
		/// </summary>
		public bool SilentMode { get; set; }

		public void Dispose()
		{
			IsTraceOn = false;
		}

		/// <summary>
		/// Switches tracing on and writes a START banner to the file. An empty path picks
		/// FOXDiagLog_yyMMdd_HHmmss.txt in the temp folder and returns it through the ref argument.
		/// </summary>
		public void StartTrace(bool blnVirtual, ref string strFullFilePath, bool blnResetLineCount = true)
		{
			try
			{
				if (blnResetLineCount)
				{
					mintLineNumber = 0;
				}
				if (string.IsNullOrWhiteSpace(strFullFilePath))
				{
					strFullFilePath = Path.Combine(Path.GetTempPath(), "FOXDiagLog_" + DateTime.Now.ToString("yyMMdd_HHmmss") + ".txt");
				}
				mstrLogPath = strFullFilePath.Trim();
				string strFolder = Path.GetDirectoryName(mstrLogPath);
				if (!string.IsNullOrEmpty(strFolder) && !Directory.Exists(strFolder))
				{
					Directory.CreateDirectory(strFolder);
				}
				string strLine = new string('=', 102);
				File.AppendAllText(mstrLogPath, Environment.NewLine + strLine + Environment.NewLine + "  -->  START NEW LOG" + Environment.NewLine + strLine);
				IsTraceOn = true;
			}
			catch (Exception ex)
			{
				modDiag.MyPrintErr(MethodBase.GetCurrentMethod(), ex.HResult, ex.Message);
			}
		}

		public void AddTraceEnter(MethodBase objMethodBase, int iLoop = 0, genmTraceLineColor iLineColor = genmTraceLineColor.None, int threadId = -1)
		{
			AddTraceItem(objMethodBase, mstrENTER_TEXT, iLoop, 0, false, iLineColor, true, false, threadId);
		}

		public void AddTraceExit(MethodBase objMethodBase, int iLoop = 0, genmTraceLineColor iLineColor = genmTraceLineColor.None, int threadId = -1)
		{
			AddTraceItem(objMethodBase, mstrEXIT_TEXT, iLoop, 0, false, iLineColor, true, false, threadId);
		}

		/// <summary>
		/// Traces an error number and description as an error line (Red unless a colour is given).
		/// </summary>
		public void AddTraceErr(MethodBase objMethodBase, long lngErrNumber, string strErrDescription, int iLoop = 0, genmTraceLineColor iLineColor = genmTraceLineColor.Red, int threadId = -1)
		{
			AddTraceItem(objMethodBase, "Error " + lngErrNumber.ToString() + ": " + strErrDescription, iLoop, 0, true, iLineColor, true, false, threadId);
		}

		/// <summary>
		/// The form the callers use with bNewLine:= and intThreadId:= (always by name; bNewLine is
		/// nullable so that a positional call with a bool there keeps to the overload below). Each
		/// line is written on a line of its own, so bNewLine changes nothing.
		/// </summary>
		public void AddTraceItem(MethodBase objMethodBase, string strDetail,
			[Optional, DefaultParameterValue(0)] int iLoop,
			[Optional, DefaultParameterValue(0)] int iTimeOut,
			[Optional, DefaultParameterValue(false)] bool bError,
			[Optional, DefaultParameterValue(genmTraceLineColor.None)] genmTraceLineColor iLineColor,
			bool? bNewLine,
			int intThreadId = -1)
		{
			AddTraceItem(objMethodBase, strDetail, iLoop, iTimeOut, bError, iLineColor, true, false, intThreadId);
		}

		/// <summary>
		/// Appends one line when tracing is on: line number, time, thread, module, method, then the
		/// detail indented two spaces per iLoop level. -1 as thread takes the calling thread's id.
		/// The colour is not written into the file; error lines are marked "ERR".
		/// </summary>
		public void AddTraceItem(MethodBase objMethodBase, string strDetail, int iLoop = 0, int iTimeOut = 0, bool bError = false, genmTraceLineColor iLineColor = genmTraceLineColor.None, bool bExpanded = true, bool bShowAll = false, int threadId = -1)
		{
			try
			{
				if (!IsTraceOn || string.IsNullOrEmpty(mstrLogPath))
				{
					return;
				}
				if (threadId == -1)
				{
					threadId = Thread.CurrentThread.ManagedThreadId;
				}
				lock (mobjLock)
				{
					mintLineNumber += 1;
					string strText = Environment.NewLine + "[" + mintLineNumber.ToString().PadRight(6) + "][" + DateTime.Now.ToString("MM/dd/yyyy HH:mm:ss.fff") + "][" + threadId.ToString().PadRight(3) + "][" + (bError ? "ERR" : "   ") + "][" + (objMethodBase == null ? "" : objMethodBase.Module.Name).PadRight(15) + "][" + (objMethodBase == null ? "" : objMethodBase.Name).PadRight(34) + "][" + new string(' ', 2 * Math.Max(iLoop, 0)) + strDetail + "]";
					File.AppendAllText(mstrLogPath, strText);
				}
			}
			catch (Exception ex)
			{
				modDiag.MyPrintErr(MethodBase.GetCurrentMethod(), ex.HResult, ex.Message);
			}
		}
	}
}
