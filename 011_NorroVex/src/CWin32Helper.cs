/*
 * Supplies Windows file-system helpers: checking path text, creating folders, joining a folder and
 * a file name, locating a preferences folder under the common application data folder, and reading
 * INI values through the kernel32 GetPrivateProfileString call. GetDefaultPrefsPath drives the
 * main chain: it asks GetFoxtrotProgramDataFolder for the base folder, then CreateFolderPath trims
 * the path and runs IsValidPath, which checks each segment of backslash-led paths with
 * ContainsValidPathChars. Each path and INI method catches its own exceptions and returns false or
 * an empty string instead of throwing. The error always goes to Debug output, and also to the
 * CDiag trace when one is assigned through Diag and its IsTraceOn is set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace NorroVex
{
    public class CWin32Helper : IDisposable
    {
        /// <summary>
        /// Set once Dispose(bool) has run; the class holds nothing to release, so it only guards an
        /// empty cleanup branch.
        /// </summary>
        private bool mblnDisposedValue;

        /// <summary>
        /// Win32 INI reader; the public wrapper of the same name passes a StringBuilder as the
        /// output buffer and that builder's capacity as nSize.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern uint GetPrivateProfileString(
            string lpAppName,
            string lpKeyName,
            string lpDefault,
            StringBuilder lpReturnedString,
            int nSize,
            string lpFileName);

        /// <summary>
        /// Optional diagnostics sink shared by every catch block; when it is null, errors still
        /// reach Debug.Print but no trace item is written.
        /// </summary>
        public CDiag Diag
        {
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }

        private CDiag mobjDiag = null;

        /// <summary>
        /// Nothing to set up; Diag can be assigned at any time after construction.
        /// </summary>
        public CWin32Helper()
        {
            try
            {
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Standard dispose pattern: blnDisposing is true when called from Dispose() and false when
        /// called from the finalizer, and since there are no resources both paths only mark the
        /// object disposed.
        /// </summary>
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
                mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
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
                // Keeps the finalizer from calling Dispose(false) again once explicit disposal has
                // run.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        ~CWin32Helper()
        {
            try
            {
                Dispose(false);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Builds the rejected set from Path.GetInvalidPathChars plus '/' and '?', and returns true
        /// only when the scan loop finishes without a hit; a null strPath throws inside the try and
        /// yields false.
        /// </summary>
        public bool ContainsValidPathChars(string strPath)
        {
            char[] chrInvalidChars;
            char[] chrExtra;
            char[] chrCombinedInvalid;
            var blnReturn = false;
            try
            {
                chrInvalidChars = Path.GetInvalidPathChars();
                chrExtra = new char[] { '/', '?' };
                // One array sized to hold both sets, with the extra characters copied in after the
                // platform ones.
                chrCombinedInvalid = new char[chrInvalidChars.Length + chrExtra.Length];
                chrInvalidChars.CopyTo(chrCombinedInvalid, 0);
                chrExtra.CopyTo(chrCombinedInvalid, chrInvalidChars.Length);
                foreach (char chrChar in chrCombinedInvalid)
                {
                    if (strPath.IndexOf(chrChar) > 0)
                    {
                        return blnReturn;
                    }
                }
                blnReturn = true;
            }
            catch (Exception ex)
            {
                // A trace item is written only when diagnostics are attached and switched on; the
                // same check guards every catch block in this class.
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return blnReturn;
        }

        /// <summary>
        /// Returns true when the folder already exists or was just created. Returns false for text
        /// IsValidPath rejects, for a null path (Trim throws and the exception is caught), or for a
        /// creation error such as access denied. Directory.CreateDirectory also creates any missing
        /// parent folders.
        /// </summary>
        public bool CreateFolderPath(string strPath)
        {
            DirectoryInfo diTemp = null;
            var blnReturn = false;
            try
            {
                // Trimmed so surrounding spaces reach neither validation nor CreateDirectory.
                strPath = strPath.Trim();
                if (!IsValidPath(strPath))
                {
                    return blnReturn;
                }
                if (!Directory.Exists(strPath))
                {
                    diTemp = Directory.CreateDirectory(strPath);
                    // Confirms the returned DirectoryInfo reports the folder before success is
                    // claimed.
                    if (!diTemp.Exists)
                    {
                        return blnReturn;
                    }
                }
                blnReturn = true;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return blnReturn;
        }

        /// <summary>
        /// Joins with exactly one backslash: ("C:\Data", "a.ini") and ("C:\Data\", "a.ini") both
        /// give "C:\Data\a.ini", and a blank or whitespace path returns the file name alone. A null
        /// path throws, is caught, and returns "".
        /// </summary>
        public string FinishPath(string strPath, string strFileName)
        {
            var strReturn = "";
            try
            {
                if (strPath.Trim() == "")
                {
                    strReturn = strFileName;
                }
                else if (strPath.EndsWith("\\"))
                {
                    strReturn = strPath + strFileName;
                }
                else
                {
                    strReturn = strPath + "\\" + strFileName;
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return strReturn;
        }

        /// <summary>
        /// Returns the base preferences folder, ending in a backslash, after making sure it exists;
        /// with blnCreateSystemFolder it also creates a System subfolder. Any failure returns "".
        /// </summary>
        public string GetDefaultPrefsPath(ref string strError, bool blnCreateSystemFolder = false)
        {
            string strPath;
            var strReturn = "";
            try
            {
                strPath = GetFoxtrotProgramDataFolder();
                // An empty base path fails here too, because IsValidPath rejects "" and
                // CreateFolderPath then returns false.
                if (!CreateFolderPath(strPath))
                {
                    return strReturn;
                }
                if (blnCreateSystemFolder)
                {
                    // The base path already ends in a backslash, so plain concatenation yields a
                    // proper subfolder path.
                    if (!CreateFolderPath(strPath + "System"))
                    {
                        return strReturn;
                    }
                }
                strReturn = strPath;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return strReturn;
        }

        /// <summary>
        /// Appends a fixed subfolder name, wrapped in backslashes, to the CommonApplicationData
        /// path, so the result always ends in a separator.
        /// </summary>
        public string GetFoxtrotProgramDataFolder()
        {
            var strFolder = string.Empty;
            var strProgramDataPath = string.Empty;
            var strFoxtrotPath = string.Empty;
            var strReturn = "";
            try
            {
                strProgramDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                strFolder = strProgramDataPath + @"\Foxtrot Suite\";
                // Only the system base path is validated; when it fails, "" is returned, which
                // GetDefaultPrefsPath treats as failure.
                if (IsValidPath(strProgramDataPath))
                {
                    strReturn = strFolder;
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return strReturn;
        }

        /// <summary>
        /// Reads one INI value into a 999-character buffer. The Win32 call copies strDefault when
        /// the section, key or file is not found, and it truncates values that do not fit the
        /// buffer. An exception from the call returns "".
        /// </summary>
        public string GetPrivateProfileString(string strSection, string strKey, string strDefault, string strFullIniFilePath)
        {
            StringBuilder objBuilder;
            uint intChars = 0;
            try
            {
                // Capacity doubles as nSize, which counts the terminating null, so at most 998
                // characters come back.
                objBuilder = new StringBuilder(999);
                intChars = GetPrivateProfileString(strSection, strKey, strDefault, objBuilder, objBuilder.Capacity, strFullIniFilePath);
                return objBuilder.ToString();
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(),
                            " -> Error: [" + ex.ToString() + "]",
                            1, 0, true, CDiag.genmTraceLineColor.None, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
                return "";
            }
            finally
            {
                // Runs after the return value has been built, so it only drops the local
                // reference.
                objBuilder = null;
            }
        }

        /// <summary>
        /// Accepts two shapes of trimmed path: a drive form whose first three characters are a
        /// letter, a colon and a backslash (for example "C:\Data"), or a form that starts with a
        /// backslash and has another at index 2. For the backslash form, the text after the first
        /// character must hold at least two non-empty segments, and each segment passes through
        /// ContainsValidPathChars. Text shorter than three characters makes Substring throw; the
        /// exception is caught and the result is false.
        /// </summary>
        public bool IsValidPath(string strPath)
        {
            var strFolder = string.Empty;
            var strDrivePath = string.Empty;
            var strChar = string.Empty;
            var strPart1 = string.Empty;
            var strPart2 = string.Empty;
            var strFolders = string.Empty;
            int intIndex;
            var blnReturn = false;
            try
            {
                strPath = strPath.Trim();
                // Trimmed text longer than 248 characters is rejected outright.
                if (strPath.Length > 248)
                {
                    return blnReturn;
                }
                // The first character decides which of the two shapes is checked.
                strChar = strPath.Substring(0, 1);
                if (!strChar.StartsWith(@"\"))
                {
                    if (!char.IsLetter(strChar[0]))
                    {
                        return blnReturn;
                    }
                    strChar = strPath.Substring(1, 1);
                    if (!strChar.StartsWith(@":"))
                    {
                        return blnReturn;
                    }
                    strChar = strPath.Substring(2, 1);
                    if (!strChar.StartsWith(@"\"))
                    {
                        return blnReturn;
                    }

                    strDrivePath = strPath.Substring(1, 3);
                    strFolders = strPath.Substring(strPath.Length - 3);
                }
                else
                {
                    // A path that starts with a backslash must also have one at index 2. The
                    // segment checks below run on the text after the leading backslash.
                    strChar = strPath.Substring(2, 1);
                    if (!strChar.StartsWith(@"\"))
                    {
                        return blnReturn;
                    }

                    strDrivePath = strPath.Substring(1, 2);
                    strFolders = strPath.Substring(1);
                    // The first segment must be non-empty: in "\a\b" the text becomes "a\b" and
                    // the backslash is at index 1.
                    intIndex = strFolders.IndexOf(@"\");
                    if (intIndex > 0)
                    {
                        strPart1 = strFolders.Substring(0, intIndex);
                        // Everything after the first separator must also be non-empty, so "\a\" is
                        // rejected.
                        strPart2 = strFolders.Substring(intIndex + 1);
                        if (strPart1.Length > 0)
                        {
                            if (strPart2.Length > 0)
                            {
                                intIndex = strPart2.IndexOf(@"\");
                                if (intIndex > 0)
                                {
                                    strPart2 = strPart2.Substring(0, intIndex);
                                    if (strPart2.Length == 0)
                                    {
                                        return blnReturn;
                                    }
                                    strDrivePath = strDrivePath + strPart1 + "\\" + strPart2;
                                }
                                else
                                {
                                    strDrivePath = strDrivePath + strPart1 + "\\" + strPart2;
                                }
                            }
                            else
                            {
                                return blnReturn;
                            }
                        }
                        else
                        {
                            return blnReturn;
                        }
                    }
                    else
                    {
                        return blnReturn;
                    }
                    // Splits one segment off per pass. A trailing backslash ends the loop without
                    // producing an empty segment, so "a\b\" checks only "a" and "b".
                    do
                    {
                        if (strFolders.Length == 1 && strFolders.IndexOf(@"\") > 0)
                        {
                            return blnReturn;
                        }
                        intIndex = strFolders.IndexOf(@"\");
                        if (intIndex > 0)
                        {
                            strFolder = strFolders.Substring(0, intIndex);
                            strFolders = strFolders.Substring(intIndex + 1);
                        }
                        else
                        {
                            // The last segment has no following separator and consumes the
                            // remaining text.
                            strFolder = strFolders;
                            strFolders = "";
                        }
                        if (strFolder.Length > 0)
                        {
                            if (!ContainsValidPathChars(strFolder))
                            {
                                return blnReturn;
                            }
                        }
                        else
                        {
                            // An empty segment rejects the whole path.
                            return blnReturn;
                        }
                    } while (strFolders.Length > 0);
                }
                blnReturn = true;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                            0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                    }
                }
                Debug.Print(MethodBase.GetCurrentMethod()?.ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            return blnReturn;
        }
    }
}
