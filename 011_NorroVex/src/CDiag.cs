/*
 * Writes a diagnostic trace to a text file. Each line is numbered, timestamped and tagged with
 * thread, module and method, and each chunk of text is passed through mobjEncryption.Encrypt
 * before it is appended. StartTrace has to run first: it turns tracing on, chooses or builds the
 * file path, creates the file with a column header, then appends a banner and a header block.
 * After that, AddTraceEnter and AddTraceExit feed into AddTraceItem, which writes only while
 * tracing is on and the file exists. Most methods catch their own exceptions and report them
 * through Debug.Print, so failures do not reach the caller.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Threading;

namespace NorroVex
{
    /// <summary>
    /// The line counter and log path belong to each instance, so two instances writing to one file
    /// keep separate numbering.
    /// </summary>
    public class CDiag : IDisposable, ISerializable
    {
        public const string mstrENTER_TEXT = ">>>-- ENTER -->>>";
        public const string mstrEXIT_TEXT = "<<<-- EXIT ---<<<";
        /// <summary>
        /// The ENTER pair frames a caller's detail text in the AddTraceEnter overload that takes
        /// strInsertDetail.
        /// </summary>
        public const string mstrENTER_TEXT_BEG = ">>>-- ENTER - ";
        public const string mstrENTER_TEXT_END = " -->>>";
        public const string mstrEXIT_TEXT_BEG = "<<<-- EXIT - ";
        public const string mstrEXIT_TEXT_END = " ---<<<";
        public const string mstrUIA_INSPECT_DELAY_DEFAULT = "5";

        /// <summary>
        /// Created in the constructor and released in Dispose. If its construction fails, it stays
        /// null, and each later write ends in its method's catch block instead of the file.
        /// </summary>
        private CAESEncryption mobjEncryption;
        /// <summary>
        /// Set only by StartTrace. Until then it is null, File.Exists returns false for it, and
        /// AddTraceItem writes nothing.
        /// </summary>
        private string mstrLogPath;
        /// <summary>
        /// Counts written lines. It is raised just before a line is formatted and reset to 0 by
        /// StartTrace unless blnResetLineCount is false.
        /// </summary>
        private int mintLineNumber;
        private bool mblnDisposedValue;

        /// <summary>
        /// Setting this true without calling StartTrace still writes nothing, because no log path
        /// has been chosen.
        /// </summary>
        public bool IsTraceOn
        {
            get { return mblnTraceOn; }
            set { mblnTraceOn = value; }
        }

        private bool mblnTraceOn = false;

        /// <summary>
        /// Win32 call that StartTrace uses as the owner handle when it builds a default path and
        /// none was passed.
        /// </summary>
        [DllImport("User32.dll", SetLastError = false)]
        public static extern IntPtr GetDesktopWindow();

        public CDiag()
        {
            try
            {
                mobjEncryption = new CAESEncryption();
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        protected virtual void Dispose(bool blnDisposing)
        {
            try
            {
                if (!mblnDisposedValue)
                {
                    if (blnDisposing)
                    {
                    }
                }
                // This release runs on both the Dispose and finalizer paths. Setting the field to
                // null makes a second call skip it.
                if (mobjEncryption != null)
                {
                    mobjEncryption.Dispose();
                    mobjEncryption = null;
                }
                mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void Dispose()
        {
            try
            {
                Dispose(true);
                // Keeps the finalizer from calling Dispose(false) again after the resources are
                // released.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
        {
            // Every request for this object's serialized state gets NotSupportedException.
            throw new NotSupportedException();
        }

        ~CDiag()
        {
            try
            {
                // Reached only when Dispose was never called.
                Dispose(false);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void AddTraceEnter(MethodBase objMethodBase, int intIndentLev = 0, genmTraceLineColor venmColor = genmTraceLineColor.None, int intThreadID = -1)
        {
            try
            {
                // Sends the fixed enter marker with window handle 0 and no error flag, and passes
                // the caller's indent, color and thread id through unchanged.
                AddTraceItem(objMethodBase, mstrENTER_TEXT, intIndentLev, 0, false, venmColor, true, false, intThreadID);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void AddTraceEnter(MethodBase objMethodBase, string strInsertDetail, int intIndentLev = 0, genmTraceLineColor venmColor = genmTraceLineColor.None, int intThreadID = -1)
        {
            try
            {
                // An empty detail falls back to the plain marker. A null detail does not match
                // here and concatenates as nothing, giving ">>>-- ENTER -  -->>>". A detail of
                // "Load" gives ">>>-- ENTER - Load -->>>".
                if (strInsertDetail == "")
                {
                    AddTraceEnter(objMethodBase, intIndentLev, venmColor, intThreadID);
                }
                else
                {
                    AddTraceItem(objMethodBase, mstrENTER_TEXT_BEG + strInsertDetail + mstrENTER_TEXT_END, intIndentLev, 0, false, venmColor, true, false, intThreadID);
                }
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void AddTraceExit(MethodBase objMethodBase, int intIndentLev = 0, genmTraceLineColor venmColor = genmTraceLineColor.None, int intThreadID = -1)
        {
            try
            {
                AddTraceItem(objMethodBase, mstrEXIT_TEXT, intIndentLev, 0, false, venmColor, true, false, intThreadID);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public void AddTraceItem(MethodBase objMethodBase, string strDetail, int intIndentLev = 0, int hwndTargetWindow = 0, bool blnIsError = false, genmTraceLineColor venmColor = genmTraceLineColor.None, bool blnSplitInto254CharLines = true, bool blnLimitTo254Chars = false, int intThreadID = -1)
        {
            string strLogText = string.Empty;
            string strIndentSpaces = string.Empty;
            int intIndentSpaces = 0;
            string strNew = string.Empty;
            string strAppend = string.Empty;
            int intLogThreadId = -1;
            try
            {
                // Checked first, so nothing is counted or formatted while tracing is off.
                if (!mblnTraceOn)
                {
                    return;
                }
                // An error line with no color of its own becomes Red. A color the caller chose is
                // kept even for errors.
                if (venmColor == genmTraceLineColor.None && blnIsError == true)
                {
                    venmColor = genmTraceLineColor.Red;
                }
                strNew = strDetail;
                // -1 means "use the calling thread". Any other value, including 0, is logged as
                // given.
                if (intThreadID == -1)
                {
                    intLogThreadId = Thread.CurrentThread.ManagedThreadId;
                }
                else
                {
                    intLogThreadId = intThreadID;
                }
                // Lines go only to a file that already exists. StartTrace creates it, and if it is
                // deleted later, lines are dropped without raising the counter.
                if (File.Exists(mstrLogPath))
                {
                    mintLineNumber += 1;
                    // Two spaces per level, so level 3 puts 6 spaces before the detail. A negative
                    // level makes the string constructor throw, and that line is lost even though
                    // the counter has already advanced.
                    intIndentSpaces = 2 * intIndentLev;
                    strIndentSpaces = new string(' ', intIndentSpaces);
                    // Pads each field to a fixed width for alignment. Example: line 7 from thread
                    // 12 in Module.dll starts "[7     ][03/05/2024 14:09:05.042][12 ][Module.dll
                    // ]". Longer values are not truncated, so they push the columns out of line.
                    // The clock is read once, so the parts of the time agree with each other.
                    DateTime dtmNow = DateTime.Now;
                    strLogText = Environment.NewLine + "[" + PadRightSpaces(mintLineNumber.ToString(), 6) + "][" + PadLeftZeroes(dtmNow.Month.ToString(), 2) + "/" + PadLeftZeroes(dtmNow.Day.ToString(), 2) + "/" + PadLeftZeroes(dtmNow.Year.ToString(), 4) + " " + PadLeftZeroes(dtmNow.Hour.ToString(), 2) + ":" + PadLeftZeroes(dtmNow.Minute.ToString(), 2) + ":" + PadLeftZeroes(dtmNow.Second.ToString(), 2) + "." + PadLeftZeroes(dtmNow.Millisecond.ToString(), 3) + "][" + PadRightSpaces(intLogThreadId.ToString(), 3) + "][" + PadRightSpaces(objMethodBase.Module.Name, 15) + "][" + PadRightSpaces(objMethodBase.Name, 34) + "][" + strIndentSpaces + strDetail + "]";
                    // Each entry is encrypted and appended as its own chunk. Its text starts with
                    // a newline, so consecutive entries are separated in the plain text.
                    File.AppendAllText(mstrLogPath, mobjEncryption.Encrypt(strLogText));
                }
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
            }
            finally
            {
            }
        }

        public void InsertDiagHeader()
        {
            string strLHSItem = string.Empty;
            string strRHSItem = string.Empty;
            try
            {
                // The label is padded with dots to 15 characters: "Product" has 7, so 8 dots
                // follow. A label longer than 15 makes the count negative and throws, which skips
                // the rest of the header.
                strLHSItem = "Product";
                strRHSItem = "RPACentral";
                // Goes through AddTraceItem, so header lines are numbered and written only while
                // tracing is on. StartTrace turns tracing on before calling this.
                AddTraceItem(MethodInfo.GetCurrentMethod(), strLHSItem + " " + new string('.', 15 - strLHSItem.Length) + " :  " + strRHSItem, 0, 0, false);
                strLHSItem = "OS Version";
                OperatingSystem objOSInfo = System.Environment.OSVersion;
                strRHSItem = objOSInfo.VersionString;
                AddTraceItem(MethodInfo.GetCurrentMethod(), strLHSItem + " : " + strRHSItem, 0, 0, false);
                AddTraceItem(MethodInfo.GetCurrentMethod(), "••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••••", 0, 0, false);
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
            }
            finally
            {
            }
        }

        /// <summary>
        /// ("7", 2) gives "07", while ("123", 2) comes back as given. A null input throws inside
        /// the try, the error is printed, and null is returned.
        /// </summary>
        private string PadLeftZeroes(string strParam, int intSize)
        {
            try
            {
                int intCount = 0;
                string strNewString = "";

                if (strParam.Length >= intSize)
                {
                    return strParam;
                }
                else
                {
                    intCount = intSize - strParam.Length;
                    strNewString = new string('0', intCount) + strParam;
                    return strNewString;
                }
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
                return strParam;
            }
            finally
            {
            }
        }

        /// <summary>
        /// ("12", 3) gives "12 ", so short thread ids fill their 3-character column. Inputs at or
        /// above the size come back as given.
        /// </summary>
        private string PadRightSpaces(string strParam, int intSize)
        {
            try
            {
                int intCount = 0;
                string strNewString = "";

                if (strParam.Length >= intSize)
                {
                    return strParam;
                }
                else
                {
                    intCount = intSize - strParam.Length;
                    strNewString = strParam + new string(' ', intCount);
                    return strNewString;
                }
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
                return strParam;
            }
            finally
            {
            }
        }

        public void StartTrace(bool blnVirtual, ref string strFullFilePath, bool blnResetLineCount = true)
        {
            try
            {
                IntPtr hwndOwnerHandle = IntPtr.Zero;
                // Passes a zero handle, which the other overload replaces with the desktop window
                // when it builds a default path.
                StartTrace(blnVirtual, hwndOwnerHandle, ref strFullFilePath, blnResetLineCount);
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
            }
            finally
            {
            }
        }

        public void StartTrace(bool blnVirtual, IntPtr hwndOwnerHandle, ref string strFullFilePath, bool blnResetLineCount = true)
        {
            string strText = string.Empty;
            string strAppend = string.Empty;
            string strPath = string.Empty;
            string strExecLogData = string.Empty;
            try
            {
                // With false, numbering carries on from the last line this instance wrote.
                if (blnResetLineCount)
                {
                    mintLineNumber = 0;
                }
                else
                {
                }
                // Turned on before the file work, so InsertDiagHeader at the end can write. It
                // stays on even if a later step throws.
                mblnTraceOn = true;
                // Only an empty path triggers the default. A null path throws on Length, and the
                // catch reports it, leaving tracing on but the log path unchanged.
                if (strFullFilePath.Length == 0)
                {
                    strPath = @"C:\ProgramData\RPACentral";
                    // The default folder is created if missing, before a file inside it is
                    // written.
                    if (!Directory.Exists(strPath))
                    {
                        Directory.CreateDirectory(strPath);
                    }
                    if (hwndOwnerHandle == IntPtr.Zero)
                    {
                        hwndOwnerHandle = GetDesktopWindow();
                    }
                    // The two-digit year comes from Substring(2, 2) of the four-digit year.
                    // Example: 2024-03-05 14:09:07 gives NorroVexLog_240305_140907.txt.
                    strFullFilePath = strPath + @"\NorroVexLog_" + DateTime.Now.Year.ToString().Substring(2, 2) + PadLeftZeroes(DateTime.Now.Month.ToString(), 2) + PadLeftZeroes(DateTime.Now.Day.ToString(), 2) + "_" + PadLeftZeroes(DateTime.Now.Hour.ToString(), 2) + PadLeftZeroes(DateTime.Now.Minute.ToString(), 2) + PadLeftZeroes(DateTime.Now.Second.ToString(), 2) + ".txt";
                }
                // strFullFilePath is passed by ref, so a built default path is handed back to the
                // caller. The stored copy is trimmed but the caller's copy is not.
                mstrLogPath = strFullFilePath.Trim();
                // The column header is written only for a new file. Starting again on an existing
                // file appends below its earlier logs.
                if (!File.Exists(mstrLogPath))
                {
                    File.AppendAllText(mstrLogPath, mobjEncryption.Encrypt("[LineNumber],[Time],[ModuleName],[ProcedureName],[Description]"));
                }
                else
                {
                }
                // A line of 102 '=' characters above and below "START NEW LOG" marks where each
                // StartTrace run begins in the file.
                strAppend = new string('=', 102);
                strText = Environment.NewLine + Environment.NewLine + strAppend + Environment.NewLine + "  -->  START NEW LOG" + Environment.NewLine + strAppend + Environment.NewLine;
                File.AppendAllText(mstrLogPath, mobjEncryption.Encrypt(strText));
                // Runs last, once the path is set and the file exists, so its lines pass
                // AddTraceItem's checks.
                InsertDiagHeader();
            }
            catch (Exception ex)
            {
                MyPrintErr(MethodInfo.GetCurrentMethod(), ex);
            }
            finally
            {
            }
        }

        private void MyPrintErr(MethodBase objMethodBase, Exception ex)
        {
            // Debug.Print is compiled only into DEBUG builds, so in other builds the errors this
            // class catches are not reported.
            Debug.Print("Module = " + objMethodBase.Module.Name + " Method = " + objMethodBase.Name + " -> Error: [" + ex.ToString() + "]");
        }

        /// <summary>
        /// Each dark shade is its base color plus 100, for example Red 1 and DarkRed 101, while 201
        /// and 202 stand apart.
        /// </summary>
        public enum genmTraceLineColor
        {
            None = 0,
            Red = 1,
            Orange = 2,
            Yellow = 3,
            Green = 4,
            Blue = 5,
            Purple = 6,
            Gray = 7,
            Aqua = 8,
            Lime = 9,
            DarkRed = 101,
            DarkOrange = 102,
            DarkYellow = 103,
            DarkGreen = 104,
            DarkBlue = 105,
            DarkPurple = 106,
            DarkGray = 107,
            DarkAqua = 108,
            DarkLime = 109,
            Black = 201,
            Ghost = 202
        }
    }
}
