/*
 * Reads a Botflow handed over as a JSON wrapper whose "Botflow" property holds base64 text of
 * gzip-compressed JSON. It reports either how many connections, lookup lists, variables, tasks and
 * actions the Botflow defines, or which of its variables are inputs, outputs or both.
 * GetBotflowMetaData and GetBotflowVariableList each unescape the wrapper, decode and decompress
 * the payload, and walk it with a forward-only JsonTextReader, choosing work by property name and
 * using the reader's Path and Depth to tell list items apart from content nested inside them. The
 * three public list methods are thin wrappers that pass a filter value to GetBotflowVariableList.
 * Tracing goes through a CDiag held in mobjDiag, which is created when Diag is set to true (the
 * constructor does this from a prefs file) and is dropped by Dispose.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Threading;
using System.Reflection;
using System.Runtime.CompilerServices;

using Newtonsoft.Json;          // This is using the Newtonsoft Json assembly which was installed using NuGet.
using Newtonsoft.Json.Linq;


namespace NorroVex
{
    /// <summary>
    /// This class will work with Botflows and allow the calling application to get information about the Botflow, to include the variables and actions/tasks 
    /// </summary>
    public class CBotflowAPI : IDisposable
    {
        #region "Module Level Private Variable Declarations"
        /// <summary>
        /// Trace sink shared by every method here and handed to each deserialized CVar. It stays
        /// null until Diag is first set to true and is set back to null by Dispose. Every trace
        /// call tests it for null and IsTraceOn first, so a null here silently turns all tracing
        /// off.
        /// </summary>
        CDiag mobjDiag = null;
        /// <summary>
        /// Used only by the constructor to locate the prefs file and read one INI value from it. It
        /// stays null if the helper cannot be created, and nothing else in the class reads it.
        /// </summary>
        CWin32Helper mobjWin32Helper = null;
        #endregion
        #region "Private Constants"
        /// <summary>
        /// These strings are the JSON property names the readers react to, compared with exact,
        /// case-sensitive equality. They must be const because most of them are switch case labels;
        /// mstrTasks and mstrActions are instead compared by hand inside the TaskGroups branch, and
        /// mstrVariables is used by both readers.
        /// </summary>
        private const string mstrActions = "Actions";
        private const string mstrEmulatorConnections = "EmulatorConnections";
        private const string mstrEmailAccounts = "EmailAccounts";
        private const string mstrExcelConnections = "ExcelConnections";
        private const string mstrFTPConnections = "FTPConnections";
        private const string mstrLookupLists = "LookupLists";
        private const string mstrNWCConnections = "NWCConnections";
        private const string mstrPDFConnections = "PDFConnections";
        private const string mstrSlackConnections = "SlackConnections";
        private const string mstrSQLConnections = "SQLConnections";
        private const string mstrVariables = "Variables";
        private const string mstrTaskGroups = "TaskGroups";
        private const string mstrTasks = "Tasks";
        private const string mstrOpenBrace = "[";
        private const string mstrCloseBrace = "]";
        #endregion
        #region "Public Properties"
        /// <summary>
        /// Backing flag for Diag. It only records what was last assigned through the property; the
        /// trace guards elsewhere look at mobjDiag, not at this flag.
        /// </summary>
        private bool mblnDiag = false;
        /// <summary>
        /// Turning this on creates and starts a fresh CDiag trace. Turning it off only clears the
        /// flag.
        /// </summary>
        public bool Diag
        {
            get
            {
                return mblnDiag;
            }
            set
            {
                // A new CDiag is made only on the false-to-true transition, so assigning true
                // twice in a row does not start a second trace or replace the existing sink.
                if (value && !mblnDiag)
                {
                    mblnDiag = true;
                    mobjDiag = new CDiag();
                    mobjDiag.IsTraceOn = true;
                    // The empty path is passed by ref to StartTrace; whatever it holds afterwards
                    // is not read by this class.
                    string strLogFilePath = "";                   
                    mobjDiag.StartTrace(false, ref strLogFilePath, true);
                }
                else if (!value)
                {
                    // Only the flag changes here: mobjDiag keeps its CDiag, and because the guards
                    // test mobjDiag and IsTraceOn, trace items keep being written after Diag is
                    // set to false.
                    mblnDiag = false;
                }
            }
        }
        #endregion
        #region "Internally Called Private Procedures And Functions"
        #endregion
        #region "Constructor"
        /// <summary>
        /// Sets up the helper and decides from the prefs file whether tracing starts. Every failure
        /// is caught and printed to the debug output, so construction itself does not throw.
        /// </summary>
        public CBotflowAPI()
        {
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            try
            {
                // Field initialisers have already run and nothing has set Diag yet, so mobjDiag is
                // always null at this point and no enter line is written for the constructor.
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                // Diag is cleared before the prefs file is read, so tracing stays off unless the
                // NorroVex key in section LOG turns it on.
                mblnDiag = false;
                // The helper is created in its own try so that a failure is reported on its own.
                // The object is still built, just without the prefs lookup and therefore without
                // tracing.
                try
                {
                    mobjWin32Helper = new CWin32Helper();
                }
                catch (Exception ex)
                {
                    Debug.Print("Failed to Create CWin32 Helper object. Make sure FOXWin32.dll is installed -> Error: '" + ex.Message + "'");
                }
                try
                {
                    // Receives any error text from GetDefaultPrefsPath by ref; its content is not
                    // inspected afterwards.
                    string strError = "";
                    // If the helper could not be created, this call throws before the null test
                    // below is reached. The catch further down then prints the error and Diag
                    // stays false.
                    string strPrefsFile = mobjWin32Helper.FinishPath(mobjWin32Helper.GetDefaultPrefsPath(ref strError, false),
                                                                       "FTSessionControl.cfg");
                    if (mobjWin32Helper != null)
                    {
                        // With no prefs file present, Diag simply stays false and no trace is
                        // started.
                        if (File.Exists(strPrefsFile))
                        {
                            // Reads key NorroVex from section LOG, defaulting to "0" (the text of
                            // Convert.ToInt32(false)). The text is turned into an int and then
                            // into a bool: "1" or "5" gives true and starts a trace, "0" or a
                            // missing key gives false, and non-numeric text throws a
                            // FormatException that is caught below.
                            Diag = Convert.ToBoolean(Convert.ToInt32(mobjWin32Helper.GetPrivateProfileString("LOG", "NorroVex", Convert.ToInt32(false).ToString(), strPrefsFile)));
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A bad prefs value or path problem only stops tracing from starting; the
                    // instance remains fully usable for the Botflow calls.
                    Debug.Print("Failed to Start Diagnostics! -> Error: '" + ex.Message + "'");
                }
            }
            catch (Exception ex)
            {
                // Reached only for errors outside the two inner try blocks; the trace line is
                // written only if the prefs read had already switched Diag on.
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // If the prefs file turned Diag on during this constructor, an exit line is
                // written here even though no matching enter line was written earlier.
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
        }
        #endregion
        #region "Destructor and External Dispose"
        #region "IDisposable Support"
        // To detect redundant calls
        private bool mblnDisposedValue = false;

        /// <summary>
        /// This method will check to see if the mblnDisposedValue variable has already been set, and if it hasn't it
        /// will continue to set all local variables to null - for good order clean up
        /// </summary>
        /// <param name="blnDisposing"></param>
        protected virtual void Dispose(bool blnDisposing)
        {
            // The managed thread id tags the enter and exit trace lines so that calls made from
            // different threads can be told apart in the log.
            int i = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
                // The trace sink is dropped before anything else. As a result the exit line in
                // finally is never written, and every later call on this instance runs with
                // tracing off.
                mobjDiag = null;
                // No managed resources are released in the disposing branch. The flag is set on
                // every call, so repeated calls from Dispose and then the finaliser do no harm.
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
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, i);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
            }
        }
        /// <summary>
        /// This code added to correctly implement the disposable pattern.  This procedure is part of the constructor Class - and
        /// is externally called
        /// </summary>
        public void Dispose()
        {
            // Public entry of the dispose pattern; callers should call it once they no longer need
            // the instance so that the trace sink is dropped.
            int i = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
                // Dispose(true) runs first and SuppressFinalize second, so once the call succeeds
                // the finaliser no longer runs for this object.
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, i);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
            }
        }
        /// <summary>
        /// This method serves as the default deconstructor
        /// </summary>
        ~CBotflowAPI()
        {
            // Do not change this code.  Put clean-up code in Dispose(bool blnDisposing) above.
            int i = Thread.CurrentThread.ManagedThreadId;
            // Runs on the finaliser thread only when Dispose was never called, because Dispose
            // suppresses finalisation; the id logged is then that thread's id.
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
                // Passes false so that the disposing branch is skipped during finalisation.
                Dispose(false);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, i);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, i);
                }
            }
        }
        #endregion
        #endregion

        #region "Public Procedures and Functions"
        /// <summary>
        /// Counts the top-level entries of each known Botflow collection and the tasks and actions
        /// nested under TaskGroups. It returns a CBotflowMetaData whose counters start from the
        /// defaults of a new instance; on an error it returns the counts gathered so far instead of
        /// throwing.
        /// </summary>
        public CBotflowMetaData GetBotflowMetaData(string strBotflow)
        {
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            GZipStream objGzip = null;                                      // Objects to inflate the compress stream (that contains the binary representation of the base64 string)
            StreamReader objStreamReader = null;                            // Object of the read inflated stream
            JsonReader objJsonReader = null;                                // Object to go through the stream and take action (based on the sensitive path)
            CBotflowMetaData objBotflowMetaData = new CBotflowMetaData();   // Object to store all of the information to be passed back to the caller

            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                if (objBotflowMetaData == null)
                {
                    if (mobjDiag != null && mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "objBotflowMetaData IS NULL!", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, iSubProcessID);
                    }
                    return objBotflowMetaData;
                }
                // Replace the escaped double quotes
                strBotflow = strBotflow.Replace("\\\"", "\"");

                // Get the JObject out of it - it is in the "Botflow" branch
                JObject jObject = JObject.Parse(strBotflow);
                // The "Botflow" value must be base64 text of gzip-compressed JSON. If the key is
                // missing, ToString on the null result throws, and an invalid base64 string makes
                // FromBase64String throw; either way the catch below returns the empty metadata.
                MemoryStream objMemoryStream = new MemoryStream(Convert.FromBase64String(((object)jObject["Botflow"]).ToString()));
                // The decoded bytes are decompressed and read as text, and the JSON is then
                // scanned token by token, so the payload is never built into a full object tree.
                objGzip = new GZipStream(objMemoryStream, CompressionMode.Decompress);
                objStreamReader = new StreamReader(objGzip);
                objJsonReader = new JsonTextReader(objStreamReader);

                // Visits every token of the payload and acts only on property names. A matched
                // case reads its whole array before returning here, so property names inside that
                // array are never seen by this switch; unmatched properties fall to default and
                // the reader walks into their values token by token.
                while (objJsonReader.Read())
                {
                    if (objJsonReader.TokenType == JsonToken.PropertyName)
                    {
                        // Value holds the property name as an object; Convert.ToString makes it
                        // usable as a switch key.
                        switch (Convert.ToString(objJsonReader.Value))
                        {
                            case mstrEmulatorConnections:
                                // Steps from the property name onto its value, which is expected
                                // to be the collection's StartArray token at depth 1.
                                objJsonReader.Read();
                                // Whenever a trace sink exists, its trace flag is forced back on
                                // before each trace item in this method, so these lines are
                                // written even if IsTraceOn had been switched off.
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading EmulatorConnections.", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the EmulatorConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // The loop around this test reads one token per pass and stops
                                    // on the EndArray at depth 1, which closes this collection;
                                    // arrays nested inside items end at depth 3 or more and keep
                                    // it going. Each item's StartObject has path
                                    // "EmulatorConnections[n]" and depth 2, so every object item
                                    // counts once, whatever it contains. For [{...},{...}] the
                                    // count is 2, and for [] the first read meets the closing
                                    // EndArray and the count stays 0.
                                    if ((objJsonReader.Path.StartsWith("EmulatorConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Emualtor connections Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        // Counted on the item's StartObject token only, so nested
                                        // objects inside an item never add to the count.
                                        objBotflowMetaData.EmulatorConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading EmulatorConnections count -> " + objBotflowMetaData.EmulatorConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // The reader now sits on the collection's EndArray, so the outer
                                // loop resumes with the next sibling property.
                                break;
                            case mstrEmailAccounts:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading EmailAccounts.", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the EmailAccounts
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same scan as EmulatorConnections: only StartObject tokens at
                                    // depth 2 with path "EmailAccounts[n]" are counted, and arrays
                                    // inside an account do not end the loop because their EndArray
                                    // depth is above 1.
                                    if ((objJsonReader.Path.StartsWith("EmailAccounts[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Email Account Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        // One increment for each object item; [{...}] gives 1, and
                                        // nested objects inside an account add nothing.
                                        objBotflowMetaData.EmailAccounts++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading EmailAccounts count -> " + objBotflowMetaData.EmailAccounts.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrExcelConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading ExcelConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the ExcelConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test applied to
                                    // "ExcelConnections[n]" paths; non-object items such as plain
                                    // strings in the array are passed over without being counted.
                                    if ((objJsonReader.Path.StartsWith("ExcelConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Excel Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.ExcelConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading ExcelConnections count -> " + objBotflowMetaData.ExcelConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrFTPConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading FTPConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the FTPConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test for "FTPConnections[n]". The
                                    // loop ends on the EndArray at depth 1 that closes
                                    // FTPConnections.
                                    if ((objJsonReader.Path.StartsWith("FTPConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding FTP Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.FTPConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading FTPConnections count -> " + objBotflowMetaData.FTPConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrLookupLists:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading LookupLists", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the LookupLists
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth != 1))
                                {
                                    // Unlike the other collections, items are recognised by a path
                                    // with no "." rather than by depth 2, and the loop above stops
                                    // on depth not equal to 1 rather than depth above 1.
                                    // "LookupLists[0]" passes the test, while
                                    // "LookupLists[0].Items[1]" contains a dot and is skipped, so
                                    // an object inside a property of a list is not counted.
                                    // Because the parent of LookupLists is an object, its closing
                                    // EndArray is at depth 1 and the loop still ends there.
                                    if ((objJsonReader.Path.StartsWith("LookupLists[") && objJsonReader.Path.EndsWith("]")) &&
                                        (!objJsonReader.Path.Contains(".")) && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Lookup List Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        // For "LookupLists":[{"Items":[{...},{...}]}] the count
                                        // rises once, for LookupLists[0], and not for the two
                                        // inner objects.
                                        objBotflowMetaData.LookupLists++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading LookupLists count -> " + objBotflowMetaData.LookupLists.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrNWCConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading NWCConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the NWCConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test for "NWCConnections[n]" paths.
                                    // The loop ends on the closing EndArray at depth 1.
                                    if ((objJsonReader.Path.StartsWith("NWCConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding NWC Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.NWCConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading NWCConnections count -> " + objBotflowMetaData.NWCConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrPDFConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading PDFConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the PDFConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test for "PDFConnections[n]" paths;
                                    // objects nested inside an item sit at depth 3 or more and are
                                    // not counted.
                                    if ((objJsonReader.Path.StartsWith("PDFConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding PDF Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.PDFConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading PDFConnections count -> " + objBotflowMetaData.PDFConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrSlackConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading SlackConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the SlackConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test for "SlackConnections[n]"
                                    // paths. The loop ends on the closing EndArray at depth 1.
                                    if ((objJsonReader.Path.StartsWith("SlackConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Slack Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.SlackConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading SlackConnections count -> " + objBotflowMetaData.SlackConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrSQLConnections:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading SQLConnections", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the SQLConnections
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Same depth-2 StartObject test for "SQLConnections[n]" paths.
                                    // The loop ends on the closing EndArray at depth 1.
                                    if ((objJsonReader.Path.StartsWith("SQLConnections[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding SQL Connection Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.SQLConnections++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading SQLConnections count -> " + objBotflowMetaData.SQLConnections.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrVariables:
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading Variables.", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the Variables
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // Counts top-level variable objects only.
                                    // GetBotflowVariableList reads the same array but deserializes
                                    // each item and filters it, so the two results can differ when
                                    // some variables are neither inputs nor outputs.
                                    if ((objJsonReader.Path.StartsWith("Variables[") && objJsonReader.Path.EndsWith("]")) &&
                                        objJsonReader.Depth == 2 && objJsonReader.TokenType == JsonToken.StartObject)
                                    {
                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                        {
                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Variable Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                        }
                                        objBotflowMetaData.Variables++;
                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading Variables count -> " + objBotflowMetaData.Variables.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            case mstrTaskGroups:
                                // Moves onto the StartArray of TaskGroups (depth 1). The loop
                                // below then reads the whole array, watching for a "Tasks"
                                // property inside each group.
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading TaskGroups", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                    // Logs where the reader stands after that step, which lets the
                                    // depth arithmetic used below be checked in the trace.
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Read until we are exiting out of the TaskGroups
                                while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                       (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 1))
                                {
                                    // A group's own properties sit at depth 3, for example
                                    // "TaskGroups[0].Tasks". Every other token in the group passes
                                    // through untouched.
                                    if (objJsonReader.TokenType == JsonToken.PropertyName)
                                    {
                                        // Then we are under the TaskGroups - find the Tasks
                                        if ((string)objJsonReader.Value == mstrTasks)
                                        {
                                            // From here the reader walks the Tasks array: its
                                            // StartArray is at depth 3, each task object at depth
                                            // 4, and the loop stops on the EndArray at depth 3
                                            // that closes this group's Tasks.
                                            if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                            if (mobjDiag != null && mobjDiag.IsTraceOn)
                                            {
                                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading Tasks", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                            }
                                            // Read until we are exiting out of the Tasks
                                            while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                                   (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 3))
                                            {
                                                // A task counts on its StartObject at depth 4 with a
                                                // path such as "TaskGroups[0].Tasks[2]".
                                                // "TaskGroups[0]" does not contain "Tasks[", so
                                                // group objects themselves never match.
                                                if ((objJsonReader.Path.Contains("Tasks[") && objJsonReader.Path.EndsWith("]")) &&
                                                    objJsonReader.Depth == 4 && objJsonReader.TokenType == JsonToken.StartObject)
                                                {
                                                    if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                                    if (mobjDiag != null && mobjDiag.IsTraceOn)
                                                    {
                                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Task Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                    }
                                                    // Example:
                                                    // "TaskGroups":[{"Tasks":[{"Actions":[{},{}]},{"Actions":[{}]}]}]
                                                    // counts 2 tasks here and 3 actions below.
                                                    objBotflowMetaData.Tasks++;
                                                }
                                                //
                                                // Now read and find the Actions - that are subtags of Tasks
                                                // Since there are Actions defined for each Task, we will need to read through this property
                                                //
                                                if (objJsonReader.TokenType == JsonToken.PropertyName)
                                                {
                                                    // "Actions" is a property of a task at depth 5. Its
                                                    // array is read to the EndArray at depth 5, and each
                                                    // action object is counted at depth 6, so nested
                                                    // arrays inside an action do not stop the scan.
                                                    if ((string)objJsonReader.Value == mstrActions)
                                                    {
                                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                                        {
                                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading Actions", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                        }
                                                        // Read until we are exiting out of the Actions
                                                        while ((objJsonReader.Read() && objJsonReader.TokenType != JsonToken.EndArray) ||
                                                               (objJsonReader.TokenType == JsonToken.EndArray && objJsonReader.Depth > 5))
                                                        {
                                                            // Only StartObject tokens at depth 6 whose path
                                                            // holds "Actions[" count, for example
                                                            // "TaskGroups[0].Tasks[1].Actions[0]"; objects
                                                            // nested deeper inside an action are left out.
                                                            if ((objJsonReader.Path.Contains("Actions[") && objJsonReader.Path.EndsWith("]")) &&
                                                                objJsonReader.Depth == 6 && objJsonReader.TokenType == JsonToken.StartObject)
                                                            {
                                                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                                                {
                                                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Adding Action Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                                }
                                                                // Actions keeps a running total across all tasks of
                                                                // all task groups rather than being reset for each
                                                                // task.
                                                                objBotflowMetaData.Actions++;
                                                            }
                                                        }
                                                        // After this loop the reader sits on the EndArray of
                                                        // Actions, so the Tasks loop goes on with the task's
                                                        // next property.
                                                        if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                                        if (mobjDiag != null && mobjDiag.IsTraceOn)
                                                        {
                                                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "EXIT Actions Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                                        }
                                                    }
                                                }
                                            }
                                            // The reader now sits on the EndArray that closes this
                                            // group's Tasks, and the TaskGroups loop resumes with
                                            // the next token.
                                            if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                            if (mobjDiag != null && mobjDiag.IsTraceOn)
                                            {
                                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "EXIT TASKS Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                            }
                                        }
                                    }
                                    // This trace sits inside the TaskGroups loop, so it is written
                                    // once for every token read there, not once after the loop.
                                    if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                    if (mobjDiag != null && mobjDiag.IsTraceOn)
                                    {
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading TaskGroups action count -> " + objBotflowMetaData.Actions.ToString(), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                    }
                                }
                                // Reached on the EndArray at depth 1 that closes TaskGroups; the
                                // outer switch then continues with the following property.
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "EXIT TASKSGROUPS Path -> " + objJsonReader.Path + " Token Type -> " + objJsonReader.TokenType + " Depth -> " + objJsonReader.Depth, 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            // Properties not listed above are ignored, but the outer loop still
                            // reads into their values.
                            default:
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A JSON, base64 or gzip error, or a missing "Botflow" key, ends the scan here.
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // Returns the partly filled counters rather than null. Callers therefore cannot
                // tell a failed read from a Botflow that has few entries, except through the
                // trace.
                return objBotflowMetaData;
            }
            finally
            {
                // Closing the gzip stream also closes the MemoryStream beneath it, since it was
                // not opened with leaveOpen. The later Close calls then act on readers over
                // already-closed streams.
                if (objGzip != null) { objGzip.Close(); } objGzip = null;
                if (objStreamReader != null) { objStreamReader.Close(); } objStreamReader = null;
                if (objJsonReader != null) { objJsonReader.Close(); } objJsonReader = null;
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
            // Reached after a full scan; every counter not met in the payload is left at the value
            // given by new CBotflowMetaData().
            return objBotflowMetaData;
        }
        /// <summary>
        /// This procedure will get the binary representation of the Botflow and, once inflated, use the Path to find all of 
        /// the Variables.  Once found they will be read into a local List object which will be returned to the caller of 
        /// this procedure / function 
        /// </summary>
        /// <param name="venmBotFlowVariableType"></param>
        /// <param name="strBotflow"></param>
        /// <returns></returns>
        private List<CVar> GetBotflowVariableList(CVar.genmBotFlowVariableType venmBotFlowVariableType, string strBotflow)

        {
            // The thread id tags the enter and exit lines, while items inside the method use -1.
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            List<CVar> objInputList = null;
            GZipStream objGzip = null;                                      // Objects to inflate the compress stream (that contains the binary representation of the base64 string)
            StreamReader objStreamReader = null;                            // Object of the read inflated stream
            JsonReader objJsonReader = null;                                // Object to go through the stream and take action (based on the sensitive path)

            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                // Starts empty, so a Botflow without matching variables yields an empty list; null
                // is returned only when an exception is caught.
                objInputList = new List<CVar>();
                // Replace the escaped double quotes
                strBotflow = strBotflow.Replace("\\\"", "\"");

                // Get the JObject out of it - it is in the "Botflow" branch
                JObject jObject = JObject.Parse(strBotflow);
                // Same unescape, base64 decode and gzip steps as GetBotflowMetaData. A missing
                // "Botflow" key or bad data throws here and the method returns null.
                MemoryStream objMemoryStream = new MemoryStream(Convert.FromBase64String(((object)jObject["Botflow"]).ToString()));
                objGzip = new GZipStream(objMemoryStream, CompressionMode.Decompress);
                objStreamReader = new StreamReader(objGzip);
                objJsonReader = new JsonTextReader(objStreamReader);
                // One serializer is reused to build a CVar from each variable object directly off
                // the stream.
                JsonSerializer objJsonSerializer = new JsonSerializer();
                // Scans every token until the "Variables" property is met. Other properties fall
                // to default, so the reader walks through them token by token.
                while (objJsonReader.Read())
                {
                    if (objJsonReader.TokenType == JsonToken.PropertyName)
                    {
                        switch (Convert.ToString(objJsonReader.Value))
                        {
                            case mstrVariables:
                                // Steps from the "Variables" name onto its StartArray.
                                objJsonReader.Read();
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Bef Reading Variables.", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                // Exits on the first EndArray it reads. This works because
                                // Deserialize consumes each variable object in full, nested arrays
                                // included, and leaves the reader on that object's EndObject; the
                                // next EndArray met is therefore the one closing Variables.
                                while (objJsonReader.Read())
                                {
                                    // If we are exiting out of Variables
                                    if (objJsonReader.TokenType == JsonToken.EndArray)
                                    {
                                        break;
                                    }

                                    // Matches item tokens such as "Variables[3]" only when
                                    // "Variables" is a root property; an array of that name nested
                                    // elsewhere has a path that does not start with "Variables["
                                    // and its items are skipped.
                                    if ((objJsonReader.Path.StartsWith("Variables[") && objJsonReader.Path.EndsWith("]")))
                                    {
                                        // Reads the whole variable object from the current
                                        // StartObject and leaves the reader on its EndObject.
                                        CVar objJsonVar = objJsonSerializer.Deserialize<CVar>(objJsonReader);
                                        // Each variable shares this instance's trace sink; when
                                        // tracing is off it gets null.
                                        objJsonVar.Diag = mobjDiag;
                                        // Only one of the three filter values can equal the
                                        // requested type, so each variable is added at most once.
                                        // Example: a variable with InputVariable true and
                                        // OutputVariable false is returned for Input and for
                                        // InputOrOutput but not for Output.
                                        if (venmBotFlowVariableType.Equals(CVar.genmBotFlowVariableType.Input) && objJsonVar.InputVariable)
                                        {
                                            objInputList.Add(objJsonVar);
                                        }
                                        if (venmBotFlowVariableType.Equals(CVar.genmBotFlowVariableType.Output) && objJsonVar.OutputVariable)
                                        {
                                            objInputList.Add(objJsonVar);
                                        }
                                        // InputOrOutput keeps variables that carry either flag;
                                        // variables with neither flag are left out for every
                                        // filter value.
                                        if (venmBotFlowVariableType.Equals(CVar.genmBotFlowVariableType.InputOrOutput) && 
                                            (objJsonVar.InputVariable || objJsonVar.OutputVariable))
                                        {
                                            objInputList.Add(objJsonVar);
                                        }

                                    }
                                }
                                if (mobjDiag != null) { mobjDiag.IsTraceOn = true; }
                                if (mobjDiag != null && mobjDiag.IsTraceOn)
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Aft Reading Variables.", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                                }
                                break;
                            default:
                                break;
                        }
                    }
                }
                // Dumps each returned variable with its flags and value when tracing is on.
                // Value(false) and DataTypeAsString are called only in this case.
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Variables returned:", 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                    foreach (CVar chkVar in objInputList)
                    {
                        // Only the presence of a default file is logged, not its content.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Name: " + chkVar.Name + " Value: " + chkVar.Value(false) + " Type: " + chkVar.DataTypeAsString() + " Input Variable: " + chkVar.InputVariable + " Output Variable: " + chkVar.OutputVariable + " Input Variable Required: " + chkVar.InputVarRequired + " Output Variable Required: " + chkVar.OutputVarRequired + " Default File Present: " + (string.IsNullOrWhiteSpace(chkVar.DefaultFile) ? "False" : "True"), 0, 0, false, CDiag.genmTraceLineColor.None, true, false, -1);
                    }
                }
                // Returned before finally runs; the streams are still closed afterwards.
                return objInputList;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, -1);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // Any failure discards the variables read so far and returns null, unlike
                // GetBotflowMetaData, which returns partial counts.
                objInputList = null;
                return objInputList;
            }
            finally
            {
                // Same close order as in GetBotflowMetaData; closing the gzip stream also closes
                // the MemoryStream under it.
                if (objGzip != null) { objGzip.Close(); } objGzip = null;
                if (objStreamReader != null) { objStreamReader.Close(); } objStreamReader = null;
                if (objJsonReader != null) { objJsonReader.Close(); } objJsonReader = null;
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
        }
        /// <summary>
        /// Returns the variables whose InputVariable flag is set, an empty list if there are none,
        /// or null if the Botflow could not be read.
        /// </summary>
        public List<CVar> GetInputVariableList(string strBotflow)
        {
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            List<CVar> objInputList = null;
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                // The empty list is replaced by the next line's result, so a failed read still
                // reaches the caller as null.
                objInputList = new List<CVar>();
                objInputList = GetBotflowVariableList(CVar.genmBotFlowVariableType.Input, strBotflow);
                return objInputList;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, iSubProcessID);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // Errors while reading the Botflow are caught inside GetBotflowVariableList, which
                // then returns null; this catch covers anything thrown in this method itself, and
                // it too returns null.
                objInputList = null;
                return objInputList;
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
        }
        /// <summary>
        /// Returns variables flagged as input, output or both, each listed once and in the order
        /// they appear in the Botflow; null if the Botflow could not be read.
        /// </summary>
        public List<CVar> GetInputAndOutputVariableList(string strBotflow)
        {
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            List<CVar> objInputList = null;
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                objInputList = new List<CVar>();
                // The helper's result, including null on failure, is passed straight back to the
                // caller.
                objInputList = GetBotflowVariableList(CVar.genmBotFlowVariableType.InputOrOutput, strBotflow);
                return objInputList;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, iSubProcessID);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                objInputList = null;
                return objInputList;
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
        }
        /// <summary>
        /// Returns only the variables whose OutputVariable flag is set, an empty list if there are
        /// none, or null if the Botflow could not be read.
        /// </summary>
        public List<CVar> GetOutputVariableList(string strBotflow)
        {
            int iSubProcessID = Thread.CurrentThread.ManagedThreadId;       // Reset SubProcess each time we enter a Public Function
            List<CVar> objOutputList = null;
            try
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
                objOutputList = new List<CVar>();
                // As with the input list, the empty list created above is replaced, so null from
                // the helper reaches the caller unchanged.
                objOutputList = GetBotflowVariableList(CVar.genmBotFlowVariableType.Output, strBotflow);
                return objOutputList;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red, true, false, iSubProcessID);
                }
                Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                objOutputList = null;
                return objOutputList;
            }
            finally
            {
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, CDiag.genmTraceLineColor.None, iSubProcessID);
                }
            }
        }
        #endregion
    }
}
