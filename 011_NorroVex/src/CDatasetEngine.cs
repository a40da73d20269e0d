/*
 * Loads a CSV dataset described by a JSON botflow payload and hands its rows out as arrays of
 * CRecord key/value entries. InitDataset reads the "DataSetSchema" object from the payload,
 * imports the file through ImportCSV and resets a row cursor. GetNextRecord then returns one row
 * per call and advances the cursor, while GetAllRecords builds every row at once without moving
 * it. Both methods check the column headers against the schema, type-check each enabled field and
 * write any problems into the BOT_ERRORMSG entry, which IsBadRecord reads back.
 * ValidateDatasetSchema checks a file against a payload using only local objects, and
 * UnloadDataset or Dispose clears the loaded state.
 */
using FoxCentral.Integration.Models;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using static NorroVex.CDiag;
using static NorroVex.CWin32Helper;

namespace NorroVex
{
    /// <summary>
    /// Holds one loaded dataset at a time: the imported table, its schema, the row count and a
    /// zero-based cursor. All of these fields are shared by the public methods, so InitDataset must
    /// succeed before GetNextRecord or GetAllRecords can return rows. Every method catches its own
    /// exceptions and reports failure through a return value or an error string rather than
    /// throwing.
    /// </summary>
    public class CDatasetEngine : IDisposable
    {
        #region Properties

        /// <summary>
        /// The getter reports the flag, but the setter never reads the value it is given. A set
        /// while the flag is off creates a new CDiag, turns its trace on and starts it. A set while
        /// the flag is on only clears the flag.
        /// </summary>
        public bool Diag
        {
            get { return mblnDiag; }
            set
            {
                if (mblnDiag == false)
                {
                    mblnDiag = true;
                    // From here on, each method writes enter, exit and error lines, because every
                    // trace call is guarded by checking mobjDiag for null and IsTraceOn.
                    mobjDiag = new CDiag();
                    mobjDiag.IsTraceOn = true;
                    // StartTrace takes this string by reference, so it must be a variable and not
                    // a literal.
                    string strLogFilePath = "";

                    // Start Trace
                    mobjDiag.StartTrace(false, ref strLogFilePath, true);
                }
                else
                {
                    mblnDiag = false;
                }
            }
        }

        /// <summary>
        /// Presents the zero-based cursor as a one-based number. The getter returns the index of
        /// the next row GetNextRecord will read, plus one. Example: after InitDataset the getter
        /// returns 1; after one GetNextRecord call the cursor is 1, so the getter returns 2.
        /// Setting 5 stores index 4, so the next GetNextRecord returns the fifth data row.
        /// </summary>
        public int CurrentRecordNumber
        {
            get { return mintDSCurRecordNum + 1; }
            set { mintDSCurRecordNum = value - 1; }
        }

        /// <summary>
        /// Set only by InitDataset from the imported row count, and reset to 0 by UnloadDataset and
        /// Dispose. GetNextRecord itself bounds-checks against the table's Rows.Count, not against
        /// this field.
        /// </summary>
        public int TotalRecordCount
        {
            get { return mintDSRecordCount; }
        }
        #endregion

        #region Class Level Variables

        /// <summary>
        /// Stays null unless the Diag setter has run, so every trace call is skipped by default.
        /// </summary>
        private CDiag mobjDiag = null;
        /// <summary>
        /// Used only in the constructor, to find and read the session control config that decides
        /// whether tracing starts.
        /// </summary>
        private CWin32Helper mobjWin32Helper = null;
        private bool mblnDiag = false;
        /// <summary>
        /// Built by ImportCSV during InitDataset. Its columns are the CSV headers, then one column
        /// per schema field marked Added, then RECORDNMBR, PROCESSED and BOT_ERRORMSG, in that
        /// order.
        /// </summary>
        private DataTable mdtDataset = null;
        private int mintDSRecordCount = 0;
        /// <summary>
        /// Zero-based index of the next row GetNextRecord will return. It can equal the row count,
        /// which means every row has been read.
        /// </summary>
        private int mintDSCurRecordNum = 0;
        /// <summary>
        /// Deserialized from the payload's "DataSetSchema" object. Its FieldDefinitions are matched
        /// to the table's columns by position, not by name lookup.
        /// </summary>
        private CDatasetSchema mobjCurDSSchema = null;
        /// <summary>
        /// Number of bot-only columns that ImportCSV appends when asked to. The record methods
        /// subtract this value from the column count to find how many columns belong to the CSV and
        /// the schema.
        /// </summary>
        private const int mintADDEDFIELDCOUNT = 3;
        /// <summary>
        /// The names of the three bot columns. The record builders compare column keys to these
        /// names with exact case, so they must match the names ImportCSV gives the columns.
        /// </summary>
        private const string mstrRECORDNMBR = "RECORDNMBR";
        private const string mstrPROCESSED = "PROCESSED";
        private const string mstrBOT_ERRORMSG = "BOT_ERRORMSG";
        #endregion

        #region Constructors / Destructors

        /// <summary>
        /// Object Constructor
        /// Create Dataset Engine Object
        /// </summary>
        public CDatasetEngine()
        {
            // The thread id is only passed to the trace calls, so entries from different threads
            // can be told apart.
            int intInstance = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    // mobjDiag is still null when the constructor starts, so this entry line, and
                    // the matching exit line, are written only if diagnostics were turned on
                    // earlier in the same call.
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // ================
                // Setup Diagnostics
                // ================
                mblnDiag = false;
                try
                {
                    // A failure here is only printed, which leaves mobjWin32Helper null for the
                    // config lookup that follows.
                    mobjWin32Helper = new CWin32Helper();
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Debug.Print("Failed to Create CWin32 Helper object. Make sure FOXWin32.dll is installed " +
                        "-> Error: '" + ex.Message + "'");
                }

                // ==============================
                // Setup Diagnostics (if required)
                // ==============================
                try
                {
                    // Get path of FoxTALK Session Control setup file
                    string strError = "";
                    // Builds the full path of FTSessionControl.cfg inside the default preferences
                    // folder returned by the helper. Any exception in this block is caught by the
                    // inner catch, so the engine is still created without tracing.
                    string _strPathOfPreferencesIni = mobjWin32Helper.FinishPath(mobjWin32Helper.GetDefaultPrefsPath(ref strError, false), "FTSessionControl.cfg");

                    if (mobjWin32Helper != null)
                    {
                        if (File.Exists(_strPathOfPreferencesIni))
                        {
                            // Reads the NorroVex key from the LOG section, defaulting to "0"
                            // because Convert.ToInt32(false) is 0. The text is converted to an int
                            // and then to a bool, so any non-zero number turns tracing on.
                            // Example: "1" gives 1 and true, "0" gives false, and non-numeric text
                            // throws a FormatException that the inner catch only prints.
                            if (Convert.ToBoolean(Convert.ToInt32(mobjWin32Helper.GetPrivateProfileString
                                ("LOG", "NorroVex", Convert.ToInt32(false).ToString(), _strPathOfPreferencesIni))))
                            {
                                // Going through the property, not the field, creates the CDiag
                                // object and starts the trace file.
                                Diag = true;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Debug.Print("Failed to Start Diagnostics! " +
                        "-> Error: '" + ex.Message + "'");
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, -1);
                }

                // Debug.Print is compiled only into debug builds, so in release builds the trace
                // file is the only record of this error.
                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }
        }
        #region IDisposable Support
        private bool mblnDisposedValue = false; // To detect redundant calls

        /// <summary>
        /// Releases the table and the schema, and resets the row count and cursor, whatever the
        /// value of blnDisposing. Both the public Dispose and the finalizer route through here.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            int intInstance = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // mobjDiag is cleared before the cleanup, so nothing after this point, including
                // the exit line in the finally block, is written to the trace.
                mobjDiag = null;

                mblnDisposedValue = true;

                if (mdtDataset != null)
                {
                    mdtDataset.Dispose();
                }

                // Clearing the references after Dispose lets the record methods see the dataset as
                // not initialized if they are called later.
                mdtDataset = null;
                mintDSRecordCount = 0;
                mintDSCurRecordNum = 0;

                if (mobjCurDSSchema != null)
                {
                    mobjCurDSSchema.Dispose();
                }

                mobjCurDSSchema = null;
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }
        }

        /// <summary>
        /// Object Destructor
        /// </summary>
        public void Dispose()
        {
            int intInstance = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Runs the shared cleanup with blnDisposing set to true.
                Dispose(true);

                // Stops the finalizer from running the same cleanup a second time once Dispose has
                // already run.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }
        }

        /// <summary>
        /// Object Finalizer
        /// </summary>
        ~CDatasetEngine()
        {
            // The finalizer runs on the runtime's finalizer thread, so this id belongs to that
            // thread and not to the caller's.
            int intInstance = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
                Dispose(false);
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }
        }
        #endregion
        #endregion

        #region Public Methods
        /// <summary>
        /// Get all records
        /// </summary>
        /// <param name="strErrorMsg"></param>
        /// <returns>A List of type CRecord[] containing all the records for the imported dataset</returns>
        public List<CRecord[]> GetAllRecords(ref string strErrorMsg)
        {
            // Builds every row of the loaded table into a new list and does not move the
            // GetNextRecord cursor. It returns null, with strErrorMsg set, when the dataset is not
            // loaded, when the table has fewer columns than the schema or when a header does not
            // match. A row that fails a type check is still returned, with its BOT_ERRORMSG entry
            // holding the reasons.
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            List<CRecord[]> lstRecordSet = null;
            bool blnSucceeded = true;
            // The array length is the 3 bot columns plus one slot for each enabled schema field and
            // for each other column past the schema fields.
            // For example, 4 schema fields with 3 enabled give 6 slots.
            int intValueCount = mintADDEDFIELDCOUNT;
            int intCurValueCount = 0;
            // Reset at the start of each row, so a bad value in one row never marks the rows after
            // it.
            bool blnBadRecord = false;
            string strBadRecordMsg = "";

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                strErrorMsg = "";

                // A table with no data rows fails this check too, so an empty CSV file gets the
                // "not initialized" message and a null result.
                if ((mdtDataset != null) && (mobjCurDSSchema != null) && (mdtDataset.Rows.Count >= 1) && (mobjCurDSSchema.FieldDefinitions.Count >= 1))
                {
                    if ((mobjCurDSSchema != null) && (mobjCurDSSchema.FieldDefinitions.Count > 0) && (mdtDataset != null))
                    {
                        // Get list of added fields, if any.
                        if ((mdtDataset.Columns.Count - mintADDEDFIELDCOUNT) >= mobjCurDSSchema.FieldDefinitions.Count)
                        {
                            // Validate the column headers in the dataset
                            for (int i = 0; i < mobjCurDSSchema.FieldDefinitions.Count; i++)
                            {
                                // Headers are compared after trimming and upper-casing, so " name"
                                // and "NAME" count as a match. Only the first
                                // FieldDefinitions.Count columns are checked; the bot columns
                                // after them are not.
                                if (mdtDataset.Columns[i].ColumnName.Trim().ToUpper() != mobjCurDSSchema.FieldDefinitions[i].Name.Trim().ToUpper())
                                {
                                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                    {
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Column Header " + (i + 1).ToString() + " does not match schema header " + mobjCurDSSchema.FieldDefinitions[i].Name, 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                    }

                                    strErrorMsg = "Column Header " + (i + 1).ToString() + " does not match schema header " + mobjCurDSSchema.FieldDefinitions[i].Name;
                                    blnSucceeded = false;
                                    break;
                                }

                                // Counts only the enabled schema fields, because disabled fields
                                // are skipped when the row array is filled.
                                if (mobjCurDSSchema.FieldDefinitions[i].Enabled)
                                {
                                    intValueCount++;
                                }
                            }

                            // Construct the records
                            if (blnSucceeded)
                            {
                                int i = 0;
                                int j = 0;

                                // Adds every column past the schema fields. Example: a CSV with 3
                                // headers and 3 enabled schema fields, loaded by InitDataset, has
                                // 6 columns, so 3 + 3 + (6 - 3 - 3) gives 6 slots.
                                intValueCount += mdtDataset.Columns.Count - mintADDEDFIELDCOUNT - mobjCurDSSchema.FieldDefinitions.Count;
                                lstRecordSet = new List<CRecord[]>();

                                for (i = 0; i < mdtDataset.Rows.Count; i++)
                                {
                                    // A new array is made for each row, so the arrays in the list
                                    // never share entries.
                                    CRecord[] aryRecord = new CRecord[intValueCount];

                                    intCurValueCount = 0;
                                    blnBadRecord = false;
                                    strBadRecordMsg = "";

                                    // The columns are walked in table order, so BOT_ERRORMSG, the
                                    // last column, is reached after every schema field has been
                                    // checked and its message is complete.
                                    for (j = 0; j < mdtDataset.Columns.Count; j++)
                                    {
                                        CRecord objCurRecord = new CRecord();
                                        objCurRecord.Key = mdtDataset.Columns[j].ColumnName;
                                        objCurRecord.Value = new CRecordValue();

                                        // Values come from ImportCSV, which fills each row from
                                        // strings, so ToString below gives the imported text.
                                        object objCurValue = mdtDataset.Rows[i][j];

                                        // Only columns that have a schema definition at the same
                                        // position are type-checked; columns past them keep the
                                        // default value type.
                                        if (j < mobjCurDSSchema.FieldDefinitions.Count)
                                        {
                                            // A disabled field gets no slot in the array, which is
                                            // why the array counts only enabled fields.
                                            if (!mobjCurDSSchema.FieldDefinitions[j].Enabled)
                                            {
                                                continue;
                                            }

                                            objCurRecord.AddedByBot = mobjCurDSSchema.FieldDefinitions[j].Added;

                                            // Check whether this column in the dataset is of the correct format
                                            switch (mobjCurDSSchema.FieldDefinitions[j].Type)
                                            {
                                                // Boolean.TryParse accepts only "true" or "false",
                                                // ignoring case and surrounding spaces, so a value
                                                // such as "1" or "yes" marks the row as bad.
                                                case genmFTDataTypes.Boolean:
                                                case genmFTDataTypes.Binary:
                                                    objCurRecord.Value.Type = CRecordDataType.BOOLEAN;

                                                    if (!Boolean.TryParse(objCurValue.ToString(), out bool blnTmpVal))
                                                    {
                                                        blnBadRecord = true;
                                                        strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of boolean type. ";
                                                    }
                                                    break;

                                                // DateTime.TryParse uses the current culture, so
                                                // whether a value such as "03/04/2024" parses
                                                // depends on the machine's date format settings.
                                                case genmFTDataTypes.Date:
                                                case genmFTDataTypes.Time:
                                                case genmFTDataTypes.TimeStamp:
                                                    objCurRecord.Value.Type = CRecordDataType.DATETIME;

                                                    if (!DateTime.TryParse(objCurValue.ToString(), out DateTime dtTmpVal))
                                                    {
                                                        blnBadRecord = true;
                                                        strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of DateTime type. ";
                                                    }
                                                    break;

                                                // These four types are checked with Double.TryParse
                                                // under the current culture. Example: "12.5" parses,
                                                // while "12,5" parses or fails depending on the
                                                // decimal separator.
                                                case genmFTDataTypes.Long:
                                                case genmFTDataTypes.Double:
                                                case genmFTDataTypes.Decimal:
                                                case genmFTDataTypes.Float:
                                                    objCurRecord.Value.Type = CRecordDataType.DECIMAL;

                                                    if (!Double.TryParse(objCurValue.ToString(), out double dblTmpVal))
                                                    {
                                                        blnBadRecord = true;
                                                        strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of Decimal type. ";
                                                    }
                                                    break;

                                                // Int32.TryParse rejects decimal points and values
                                                // outside the 32-bit range. Example: "3.0" and
                                                // "3000000000" both mark the row as bad.
                                                case genmFTDataTypes.Integer:
                                                case genmFTDataTypes.Single:
                                                case genmFTDataTypes.Numeric:
                                                    objCurRecord.Value.Type = CRecordDataType.INTEGER;

                                                    if (!int.TryParse(objCurValue.ToString(), out int intTmpVal))
                                                    {
                                                        blnBadRecord = true;
                                                        strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of Integer type. ";
                                                    }
                                                    break;

                                                // A Text value is bad only when it is longer than
                                                // the schema length. Example: with Length 10, "Hello
                                                // World" has 11 characters and fails, while an empty
                                                // string passes.
                                                case genmFTDataTypes.Text:
                                                    objCurRecord.Value.Type = CRecordDataType.STRING;

                                                    if (objCurValue.ToString().Length > mobjCurDSSchema.FieldDefinitions[j].Length)
                                                    {
                                                        blnBadRecord = true;
                                                        strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' exceeds the length of " + mobjCurDSSchema.FieldDefinitions[j].Length + ". ";
                                                    }
                                                    break;
                                            }
                                        }

                                        // These are the three added fields by the BOT
                                        // RECORDNMBR, PROCESSED and BOT_ERRORMSG
                                        if ((objCurRecord.Key == mstrBOT_ERRORMSG) || (objCurRecord.Key == mstrPROCESSED) || (objCurRecord.Key == mstrRECORDNMBR))
                                        {
                                            // The bot columns are recognised by their exact name,
                                            // since they sit past the schema fields and have no
                                            // definitions to read the flag from.
                                            objCurRecord.AddedByBot = true;
                                        }

                                        // The BOT_ERRORMSG value is replaced only when this row
                                        // failed a check; otherwise it keeps the imported value,
                                        // which ImportCSV sets to an empty string.
                                        if (blnBadRecord && (objCurRecord.Key == mstrBOT_ERRORMSG))
                                        {
                                            objCurRecord.Value.Value = strBadRecordMsg;
                                        }
                                        else
                                        {
                                            objCurRecord.Value.Value = objCurValue;
                                        }

                                        // intCurValueCount advances only for columns that were
                                        // kept, so the array fills with no gaps even when fields
                                        // are disabled.
                                        aryRecord[intCurValueCount] = objCurRecord;
                                        intCurValueCount++;
                                    }

                                    // A bad row is still added, so the caller must use IsBadRecord
                                    // or read BOT_ERRORMSG to separate bad rows from good ones.
                                    lstRecordSet.Add(aryRecord);
                                }
                            }
                        }
                        else
                        {
                            // The dataset has less columns than the schema!
                            if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "There are less columns in the dataset than the schema", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                            }

                            // The caller gets null here because the list is created only after the
                            // headers pass.
                            strErrorMsg = "There are less columns in the dataset than the schema";
                        }
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Unable to get all records as the dataset has not been initialized", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                    }

                    // This message covers a missing table, a missing schema, a table with no rows
                    // and a schema with no fields alike.
                    strErrorMsg = "Unable to get all records as the dataset has not been initialized";
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                // After an exception the method returns null, or a list only partly built if the
                // failure happened while rows were being added, and strErrorMsg is left as it was.
                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
            }

            return (lstRecordSet);
        }

        /// <summary>
        /// Get next record in dataset
        /// </summary>
        /// <param name="blnBadRecord"></param>
        /// <param name="strErrorMsg"></param>
        /// <returns>CRecord[] of Next dataset record</returns>
        public CRecord[] GetNextRecord(ref bool blnBadRecord, ref string strErrorMsg)
        {
            // Builds the row at the cursor with the same checks and layout as GetAllRecords, then
            // moves the cursor forward by one. blnBadRecord tells the caller whether any field
            // failed, so IsBadRecord is not needed for this result. A call made after the last row
            // returns null with a message and leaves the cursor unchanged.
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            CRecord[] aryRecord = null;
            bool blnSucceeded = true;
            int intValueCount = mintADDEDFIELDCOUNT;
            int intCurValueCount = 0;
            string strBadRecordMsg = "";

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                strErrorMsg = "";

                // A table with no data rows is treated the same as one that was never loaded.
                if ((mdtDataset != null) && (mobjCurDSSchema != null) && (mdtDataset.Rows.Count >= 1) && (mobjCurDSSchema.FieldDefinitions.Count >= 1))
                {
                    // The cursor can reach Rows.Count after the last row is read, or go past it
                    // through the CurrentRecordNumber setter. A negative value set that way is not
                    // caught here, and the row access below then throws.
                    if (mintDSCurRecordNum >= mdtDataset.Rows.Count)
                    {
                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Unable to get the next record as the current record number has exceeded the record count", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                            mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                        }

                        strErrorMsg = "Unable to get the next record as the current record number has exceeded the record count";
                        // The finally block still runs before this return happens.
                        return null;
                    }

                    if ((mobjCurDSSchema != null) && (mobjCurDSSchema.FieldDefinitions.Count > 0) && (mdtDataset != null))
                    {
                        // Get list of added fields, if any.
                        if ((mdtDataset.Columns.Count - mintADDEDFIELDCOUNT) >= mobjCurDSSchema.FieldDefinitions.Count)
                        {
                            // Validate the column headers in the dataset
                            for (int i = 0; i < mobjCurDSSchema.FieldDefinitions.Count; i++)
                            {
                                // The headers are checked again on every call, so each row read
                                // also confirms the table's layout.
                                if (mdtDataset.Columns[i].ColumnName.Trim().ToUpper() != mobjCurDSSchema.FieldDefinitions[i].Name.Trim().ToUpper())
                                {
                                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                    {
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Column Header " + (i + 1).ToString() + " does not match schema header " + mobjCurDSSchema.FieldDefinitions[i].Name, 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                    }

                                    strErrorMsg = "Column Header " + (i + 1).ToString() + " does not match schema header " + mobjCurDSSchema.FieldDefinitions[i].Name;
                                    blnSucceeded = false;
                                    break;
                                }

                                if (mobjCurDSSchema.FieldDefinitions[i].Enabled)
                                {
                                    intValueCount++;
                                }
                            }

                            // Construct the record
                            if (blnSucceeded)
                            {
                                int j = 0;

                                // The array length follows the same rule as in GetAllRecords: 3
                                // plus the number of enabled schema fields and other columns past them.
                                intValueCount += mdtDataset.Columns.Count - mintADDEDFIELDCOUNT - mobjCurDSSchema.FieldDefinitions.Count;
                                // Unlike GetAllRecords, the array exists before the columns are
                                // filled, so an exception part way through returns a partly filled
                                // array.
                                aryRecord = new CRecord[intValueCount];
                                // blnBadRecord is reset only once the headers pass; on the earlier
                                // failure paths the caller's value is left as it was.
                                blnBadRecord = false;

                                for (j = 0; j < mdtDataset.Columns.Count; j++)
                                {
                                    CRecord objCurRecord = new CRecord();
                                    objCurRecord.Key = mdtDataset.Columns[j].ColumnName;
                                    objCurRecord.Value = new CRecordValue();

                                    // Reads the row at the cursor. The cursor is moved forward
                                    // only after the whole row has been built.
                                    object objCurValue = mdtDataset.Rows[mintDSCurRecordNum][j];

                                    if (j < mobjCurDSSchema.FieldDefinitions.Count)
                                    {
                                        if (!mobjCurDSSchema.FieldDefinitions[j].Enabled)
                                        {
                                            continue;
                                        }

                                        objCurRecord.AddedByBot = mobjCurDSSchema.FieldDefinitions[j].Added;

                                        // Check whether this column in the dataset is of the correct format
                                        switch (mobjCurDSSchema.FieldDefinitions[j].Type)
                                        {
                                            case genmFTDataTypes.Boolean:
                                            case genmFTDataTypes.Binary:
                                                objCurRecord.Value.Type = CRecordDataType.BOOLEAN;

                                                // Same rule as in GetAllRecords: only "true" or
                                                // "false", in any case, pass as Boolean.
                                                if (!Boolean.TryParse(objCurValue.ToString(), out bool blnTmpVal))
                                                {
                                                    blnBadRecord = true;
                                                    strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of boolean type. ";
                                                }
                                                break;

                                            case genmFTDataTypes.Date:
                                            case genmFTDataTypes.Time:
                                            case genmFTDataTypes.TimeStamp:
                                                objCurRecord.Value.Type = CRecordDataType.DATETIME;

                                                if (!DateTime.TryParse(objCurValue.ToString(), out DateTime dtTmpVal))
                                                {
                                                    blnBadRecord = true;
                                                    strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of DateTime type. ";
                                                }
                                                break;

                                            case genmFTDataTypes.Long:
                                            case genmFTDataTypes.Double:
                                            case genmFTDataTypes.Decimal:
                                            case genmFTDataTypes.Float:
                                                objCurRecord.Value.Type = CRecordDataType.DECIMAL;

                                                if (!Double.TryParse(objCurValue.ToString(), out double dblTmpVal))
                                                {
                                                    blnBadRecord = true;
                                                    strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of Decimal type. ";
                                                }
                                                break;

                                            case genmFTDataTypes.Integer:
                                            case genmFTDataTypes.Single:
                                            case genmFTDataTypes.Numeric:
                                                objCurRecord.Value.Type = CRecordDataType.INTEGER;

                                                // Same range as int.TryParse in GetAllRecords; only
                                                // whole numbers that fit in 32 bits pass.
                                                if (!Int32.TryParse(objCurValue.ToString(), out int intTmpVal))
                                                {
                                                    blnBadRecord = true;
                                                    strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' is not of Integer type. ";
                                                }
                                                break;

                                            case genmFTDataTypes.Text:
                                                objCurRecord.Value.Type = CRecordDataType.STRING;

                                                if (objCurValue.ToString().Length > mobjCurDSSchema.FieldDefinitions[j].Length)
                                                {
                                                    blnBadRecord = true;
                                                    strBadRecordMsg += "Value in field '" + objCurRecord.Key + "' exceeds the length of " + mobjCurDSSchema.FieldDefinitions[j].Length + ". ";
                                                }
                                                break;
                                        }
                                    }

                                    // These are the three added fields by the BOT
                                    // RECORDNMBR, PROCESSED and BOT_ERRORMSG
                                    if ((objCurRecord.Key == mstrBOT_ERRORMSG) || (objCurRecord.Key == mstrPROCESSED) || (objCurRecord.Key == mstrRECORDNMBR))
                                    {
                                        objCurRecord.AddedByBot = true;
                                    }

                                    // BOT_ERRORMSG is the last column, so the message holds every
                                    // failure found in this row by the time it is written.
                                    if (blnBadRecord && (objCurRecord.Key == mstrBOT_ERRORMSG))
                                    {
                                        objCurRecord.Value.Value = strBadRecordMsg;
                                    }
                                    else
                                    {
                                        objCurRecord.Value.Value = objCurValue;
                                    }

                                    aryRecord[intCurValueCount] = objCurRecord;
                                    intCurValueCount++;
                                }

                                // The cursor moves past bad rows too, so a loop that calls until
                                // null visits every row exactly once.
                                mintDSCurRecordNum++;
                            }
                        }
                        else
                        {
                            // The dataset has less columns than the schema!
                            if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "There are less columns in the dataset than the schema", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                            }

                            strErrorMsg = "There are less columns in the dataset than the schema";
                        }
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        // The trace text and the returned message differ slightly; code that
                        // matches on text should use strErrorMsg.
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Unable to get the next recordas the dataset has not been initialized", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                    }

                    // As in GetAllRecords, an empty table and a missing schema give this same
                    // message.
                    strErrorMsg = "Unable to get the next record as the dataset has not been initialized";
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if (mobjDiag != null && mobjDiag.IsTraceOn)
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
            }

            // The result is null on every failure path and a filled array otherwise.
            return (aryRecord);
        }

        /// <summary>
        /// Determines if the botflow json payload has a dataset schema
        /// </summary>
        /// <param name="strBotflowPayload"></param>
        /// <returns>Boolean indicating whether a dataset schema was found in the payload</returns>
        public bool HasDatasetSchema(string strBotflowPayload)
        {
            // Parses the payload only to check for the key; the schema itself is not read or kept.
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            bool blnSucceeded = false;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // A null, empty or whitespace payload returns false without parsing.
                if (!string.IsNullOrWhiteSpace(strBotflowPayload))
                {
                    // Load Json Payload
                    JObject objBotFlowPayloadInfo;
                    // JObject.Parse throws on invalid JSON or on a top-level array, and the catch
                    // below turns that into false.
                    objBotFlowPayloadInfo = JObject.Parse(strBotflowPayload);

                    // Load Dataset object from Botflow
                    if (objBotFlowPayloadInfo.ContainsKey("DataSetSchema"))
                    {
                        // ContainsKey matches the key with exact case, so "datasetschema" is not
                        // found.
                        blnSucceeded = true;

                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Found a Dataset Schema in the payload!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return blnSucceeded;
        }

        /// <summary>
        /// Initialize dataset for processing.
        /// </summary>
        /// <param name="strFullFilePath"></param>
        /// <param name="strBotflowPayload"></param>
        /// <param name="strErrorMsg"></param>
        /// <returns>True if succeeded and False otherwise</returns>
        public bool InitDataset(string strFullFilePath, string strBotflowPayload, ref string strErrorMsg)
        {
            // Replaces the loaded schema and table, then resets the cursor and row count on
            // success. Each later check still runs after an earlier one fails, so strErrorMsg
            // holds the last failure found. Example: an empty payload and a missing file report
            // "Missing Dataset file".
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            bool blnSucceeded = true;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Cleared first, so a success leaves the caller with an empty message.
                strErrorMsg = "";

                // Extract the Botflow Payload info
                if (!string.IsNullOrWhiteSpace(strBotflowPayload))
                {
                    // Load Json Payload
                    JObject objBotFlowPayloadInfo;
                    // Invalid JSON throws here, and the catch returns false with the parser's own
                    // message.
                    objBotFlowPayloadInfo = JObject.Parse(strBotflowPayload);

                    // Load Dataset object from Botflow
                    if (objBotFlowPayloadInfo.ContainsKey("DataSetSchema"))
                    {
                        // Only the "DataSetSchema" property is deserialized; the rest of the
                        // payload is ignored.
                        mobjCurDSSchema = JsonConvert.DeserializeObject<CDatasetSchema>(objBotFlowPayloadInfo["DataSetSchema"].ToString());

                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Succesfully parsed the Dataset payload!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }
                    }
                    else
                    {
                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Dataset Schema does not exist. Return Failure!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }

                        strErrorMsg = "Dataset Schema does not exist";
                        blnSucceeded = false;
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Botflow Payload is empty. Return Failure!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                    }

                    strErrorMsg = "Botflow Payload is empty";
                    blnSucceeded = false;
                }

                // Extract the file information file
                if (!string.IsNullOrWhiteSpace(strFullFilePath) && File.Exists(strFullFilePath))
                {
                    // Import the Dataset CSV file
                    if (!ImportCSV(strFullFilePath, ref mdtDataset, mobjCurDSSchema.FieldDefinitions, true, genmImportType.Full))
                    {
                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Failed to import the CSV!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }

                        // On a failed import mdtDataset still refers to the table that ImportCSV
                        // created, but the row count and cursor are left unchanged.
                        strErrorMsg = "Failed to import the CSV";
                        blnSucceeded = false;
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Missing Dataset file!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                    }

                    strErrorMsg = "Missing Dataset file";
                    blnSucceeded = false;
                }

                // The counters change only when every step above succeeded.
                if (blnSucceeded)
                {
                    // Initialize record count to 0
                    mintDSCurRecordNum = 0;
                    // This count includes every data row, bad ones as well, because rows are
                    // type-checked only when records are built.
                    mintDSRecordCount = mdtDataset.Rows.Count;
                }
            }
            catch (Exception ex)
            {
                // Here the exception text replaces any message set earlier.
                strErrorMsg = ex.Message;
                blnSucceeded = false;

                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return blnSucceeded;
        }

        /// <summary>
        /// Check if record is a bad record (e.g. BOT_ERRORMSG is not null or whitespace)
        /// </summary>
        /// <param name="aryRecord"></param>
        /// <param name="strErrorMsg"></param>
        /// <returns>True if it is bad record and False otherwise</returns>
        public bool IsBadRecord(CRecord[] aryRecord, ref string strErrorMsg)
        {
            // Returns true when the first BOT_ERRORMSG entry in the array has a value that is not
            // blank. An array with no such entry, or a null or empty array, returns false and
            // leaves strErrorMsg as it was.
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            bool blnSucceeded = false;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Process each record independently!
                if ((aryRecord != null) && (aryRecord.Length != 0))
                {
                    // Each array from GetNextRecord or GetAllRecords holds a BOT_ERRORMSG entry,
                    // because that bot column is past the schema fields and is never skipped.
                    foreach (CRecord objRecord in aryRecord)
                    {
                        if (objRecord.Key == mstrBOT_ERRORMSG)
                        {
                            // The caller gets the entry's text even when it is blank, so
                            // strErrorMsg is set to "" for a good row.
                            strErrorMsg = (objRecord.Value.Value).ToString();
                            // Whitespace-only text counts as no error.
                            blnSucceeded = !(string.IsNullOrWhiteSpace(strErrorMsg));
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return blnSucceeded;
        }

        /// <summary>
        /// Validates botflow json payload and a file against Dataset definition
        /// </summary>
        /// <param name="strFullFilePath">Full path of physical file to validate</param>
        /// <param name="strBotflowPayload">JSON payload of the botflow</param>
        /// <param name="venmDatasetValidationFailure">Out parameter specifying the reason the dataset file failed if validation fails</param>
        /// <param name="strErrorMsg">Indicates the failure message</param>
        /// <param name="blnValidateRecords">Optional parameter. Indicates whether the records are validated against the schema data types</param>
        /// <returns>Boolean indicating whether a Botflow Payload and a file validated against Schema</returns>
        public bool ValidateDatasetSchema(string strFullFilePath, string strBotflowPayload, ref genmDatasetValidationFailure venmDatasetValidationFailure, ref string strErrorMsg, bool blnValidateRecords = false)
        {
            // Works only on local copies of the schema and table, so a dataset loaded by
            // InitDataset is not changed. Every check runs and the last failure sets
            // venmDatasetValidationFailure. Example: a payload without a schema and a missing file
            // report MissingFile, not MissingSchema. strErrorMsg is set only by the extension
            // check, a header mismatch or a data type mismatch.
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            bool blnSucceeded = true;
            CDatasetSchema objDatasetSchema = null;
            DataTable dtDataset = null;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Unknown stays as the result when validation passes or when only an exception
                // occurs.
                venmDatasetValidationFailure = genmDatasetValidationFailure.Unknown;
                strErrorMsg = "";

                // Extract the Botflow Payload info
                if (!string.IsNullOrWhiteSpace(strBotflowPayload))
                {
                    // Load Json Payload
                    JObject objBotFlowPayloadInfo;
                    // Invalid JSON throws here; the catch returns false and the failure stays
                    // Unknown.
                    objBotFlowPayloadInfo = JObject.Parse(strBotflowPayload);

                    // Load Dataset object from Botflow
                    if (objBotFlowPayloadInfo.ContainsKey("DataSetSchema"))
                    {
                        objDatasetSchema = JsonConvert.DeserializeObject<CDatasetSchema>(objBotFlowPayloadInfo["DataSetSchema"].ToString());

                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Succesfully parsed the Dataset payload!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }
                    }
                    else
                    {
                        if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                        {
                            // This branch is reached when the payload is not empty but has no
                            // "DataSetSchema" key, even though the trace text says the payload is
                            // empty.
                            mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Botflow Payload is empty. Return Failure!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                        }

                        venmDatasetValidationFailure = genmDatasetValidationFailure.MissingSchema;
                        blnSucceeded = false;
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Botflow Payload is empty. Return Failure!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                    }

                    venmDatasetValidationFailure = genmDatasetValidationFailure.MissingSchema;
                    blnSucceeded = false;
                }

                // Extract the file information file
                if (!string.IsNullOrWhiteSpace(strFullFilePath) && File.Exists(strFullFilePath))
                {
                    // The file must exist before its extension is checked; a missing file skips
                    // straight to MissingFile.
                    if (!ValidateFileExtension(strFullFilePath, objDatasetSchema.SourceType, ref strErrorMsg))
                    {
                        venmDatasetValidationFailure = genmDatasetValidationFailure.FileTypeMismatch;
                        blnSucceeded = false;
                    }
                    else
                    {
                        switch (objDatasetSchema.SourceType)
                        {
                            case genmDataSourceType.CSVFiles:
                                // Import the Dataset CSV file
                                if (!ImportCSV(strFullFilePath, ref dtDataset, objDatasetSchema.FieldDefinitions, false, blnValidateRecords ? genmImportType.First50Records : genmImportType.ColHeadersOnly))
                                {
                                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                    {
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Failed to import the CSV!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                    }

                                    venmDatasetValidationFailure = genmDatasetValidationFailure.ImportFailure;
                                    blnSucceeded = false;
                                }
                                break;

                            // CSV is the only source type that is imported; any other source type
                            // ends as ImportFailure.
                            default:
                                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Source Type does not match a valid data source!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                }

                                venmDatasetValidationFailure = genmDatasetValidationFailure.ImportFailure;
                                blnSucceeded = false;
                                break;
                        }
                    }
                }
                else
                {
                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                    {
                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Missing Dataset file!", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                    }

                    venmDatasetValidationFailure = genmDatasetValidationFailure.MissingFile;
                    blnSucceeded = false;
                }

                // A failed import still leaves an empty table in dtDataset, so this block runs and
                // reports MissingColumns.
                if ((objDatasetSchema != null) && (objDatasetSchema.FieldDefinitions.Count > 0) && (dtDataset != null))
                {
                    // Determine whether the dataset has the number of columns expected by the schema
                    if (dtDataset.Columns.Count == objDatasetSchema.FieldDefinitions.Count)
                    {
                        // Validate the column headers in the dataset
                        for (int i = 0; i < dtDataset.Columns.Count; i++)
                        {
                            // Headers are matched by position, after trimming and upper-casing.
                            // The Added field columns come last, so they match only if the Added
                            // definitions are listed after the other definitions and in the same
                            // order.
                            if (dtDataset.Columns[i].ColumnName.Trim().ToUpper() != objDatasetSchema.FieldDefinitions[i].Name.Trim().ToUpper())
                            {
                                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                {
                                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Column Header " + (i + 1).ToString() + " does not match schema header " + objDatasetSchema.FieldDefinitions[i].Name, 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                }

                                venmDatasetValidationFailure = genmDatasetValidationFailure.ColHeaderMismatch;
                                strErrorMsg = "Column Header " + (i + 1).ToString() + " does not match schema header " + objDatasetSchema.FieldDefinitions[i].Name;
                                blnSucceeded = false;
                                break;
                            }
                        }

                        // Verify the records against the data types and lengths of the schema
                        if (blnValidateRecords && blnSucceeded)
                        {
                            // i and j are declared outside the loops so that, after a break, the
                            // message can report where the first bad value was found.
                            int i = 0;
                            int j = 0;

                            // In the record check every column is type-checked, including the
                            // appended Added field columns, and the Enabled flag is not looked at.
                            for (i = 0; i < dtDataset.Rows.Count; i++)
                            {
                                for (j = 0; j < dtDataset.Columns.Count; j++)
                                {
                                    // The Added field columns hold the defaults ImportCSV wrote,
                                    // so they pass their own type checks unless a Text length is
                                    // below the length of the default.
                                    object objCurValue = dtDataset.Rows[i][j];

                                    switch (objDatasetSchema.FieldDefinitions[j].Type)
                                    {
                                        case genmFTDataTypes.Boolean:
                                        case genmFTDataTypes.Binary:
                                            // Uses the same Boolean rule as the record builders,
                                            // so "1" or "yes" fails here too.
                                            if (!Boolean.TryParse(objCurValue.ToString(), out bool blnTmpVal))
                                            {
                                                blnSucceeded = false;
                                            }
                                            break;

                                        case genmFTDataTypes.Date:
                                        case genmFTDataTypes.Time:
                                        case genmFTDataTypes.TimeStamp:
                                            if (!DateTime.TryParse(objCurValue.ToString(), out DateTime dtTmpVal))
                                            {
                                                blnSucceeded = false;
                                            }
                                            break;

                                        case genmFTDataTypes.Long:
                                        case genmFTDataTypes.Double:
                                        case genmFTDataTypes.Decimal:
                                        case genmFTDataTypes.Float:
                                            if (!double.TryParse(objCurValue.ToString(), out double dblTmpVal))
                                            {
                                                blnSucceeded = false;
                                            }
                                            break;

                                        case genmFTDataTypes.Integer:
                                        case genmFTDataTypes.Single:
                                        case genmFTDataTypes.Numeric:
                                            if (!Int32.TryParse(objCurValue.ToString(), out int intTmpVal))
                                            {
                                                blnSucceeded = false;
                                            }
                                            break;

                                        case genmFTDataTypes.Text:
                                            // Check whether this column in the dataset is of the correct format
                                            if (objCurValue.ToString().Length > objDatasetSchema.FieldDefinitions[j].Length)
                                            {
                                                blnSucceeded = false;
                                            }
                                            break;
                                    }

                                    // Stops at the first bad value in the row, so j still points
                                    // at the failing column.
                                    if (!blnSucceeded)
                                    {
                                        break;
                                    }
                                }

                                // A failed row stops the whole scan; later rows are not checked.
                                if (!blnSucceeded)
                                {
                                    if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                                    {
                                        mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Data type in column " + (j + 1).ToString() + " row " + (i + 1).ToString() + " does not match the schema data type", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                                    }

                                    venmDatasetValidationFailure = genmDatasetValidationFailure.DataTypeMismatch;
                                    // Both numbers are one-based and count data rows only.
                                    // Example: a bad value in the first column of the third data
                                    // row gives "column 1 row 3".
                                    strErrorMsg = "Data type in column " + (j + 1).ToString() + " row " + (i + 1).ToString() + " does not match the schema data type";
                                    break;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Check whether there are more or less columns in dataset
                        if (dtDataset.Columns.Count > objDatasetSchema.FieldDefinitions.Count)
                        {
                            if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "There are more columns in the dataset than the schema", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                            }

                            // Extra columns are reported without naming them, and strErrorMsg is
                            // not set.
                            venmDatasetValidationFailure = genmDatasetValidationFailure.ExtraColumns;
                            blnSucceeded = false;
                        }
                        else
                        {
                            if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                            {
                                mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "There are less columns in the dataset than the schema", 0, 0, false, genmTraceLineColor.None, true, false, -1);
                            }

                            venmDatasetValidationFailure = genmDatasetValidationFailure.MissingColumns;
                            blnSucceeded = false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // An exception always returns false, even when every check so far had passed.
                blnSucceeded = false;
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return blnSucceeded;
        }

        /// <summary>
        /// Close Dataset file.
        /// </summary>
        public void UnloadDataset()
        {
            // Clears the same state as Dispose but keeps tracing on and leaves the object usable.
            // After this, GetNextRecord and GetAllRecords report the dataset as not initialized
            // until InitDataset succeeds again.
            int intInstance = Thread.CurrentThread.ManagedThreadId;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // UnLoad Dataset object
                if (mdtDataset != null)
                {
                    mdtDataset.Dispose();
                }

                // The counters are reset along with the table, so CurrentRecordNumber and
                // TotalRecordCount read 1 and 0 afterwards.
                mdtDataset = null;
                mintDSRecordCount = 0;
                mintDSCurRecordNum = 0;

                // Unload Dataset integration schema object
                if (mobjCurDSSchema != null)
                {
                    mobjCurDSSchema.Dispose();
                }

                mobjCurDSSchema = null;
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }
        }

        #endregion

        #region Private Methods
        /// <summary>
        /// Returns new copies of the schema fields marked Added, in schema order; the list is empty
        /// when none are marked. ImportCSV uses the list order both to add columns and to fill
        /// their default values, so the two always line up.
        /// </summary>
        private List<CFieldDefinition> GetAddedFieldsList(List<CFieldDefinition> lstFieldDefs)
        {
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            List<CFieldDefinition> lstExtraFieldDefs = new List<CFieldDefinition>();

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                foreach (CFieldDefinition objFieldDef in lstFieldDefs)
                {
                    if (objFieldDef.Added)
                    {
                        // A new definition is built from the five values so the returned list does
                        // not share objects with the schema.
                        lstExtraFieldDefs.Add(new CFieldDefinition(objFieldDef.Enabled, objFieldDef.Length, objFieldDef.Name, objFieldDef.Type, objFieldDef.Added));
                    }
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                // On an exception the list returned holds only the copies made before the failure.
                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return lstExtraFieldDefs;
        }

        /// <summary>
        /// Replaces dtDataset with a new table built from the file and returns true once the header
        /// line has been read. Each physical line is one record read with ReadLine, and every value
        /// is stored as a string. Data rows are read for Full and First50Records imports only;
        /// ColHeadersOnly builds the columns alone. An empty file returns false with an empty
        /// table.
        /// </summary>
        private bool ImportCSV(string strFullFilePath, ref DataTable dtDataset, List<CFieldDefinition> lstSchemaFieldDefs, bool blnIncludeAddedFields, genmImportType venmImportType)
        {
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            // Splits only on commas followed by an even number of quote characters up to the end
            // of the line, that is, commas outside quoted values. Example: a,"b,c",d splits into
            // a, "b,c" and d.
            string strCSVParser = ",(?=(?:[^\"]*\"[^\"]*\")*(?![^\"]*\"))";
            StreamReader objStreamReader = null;
            int intCurRowNumber = 0;
            int intNumCols = 0;
            List<CFieldDefinition> lstExtraFieldDefs = new List<CFieldDefinition>();
            bool blnSucceeded = false;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // This StreamReader overload also honours a byte order mark, so a file that starts
                // with one is read in the encoding it names instead of Encoding.Default.
                objStreamReader = new StreamReader(strFullFilePath, Encoding.Default);
                // The new table is handed back through the ref parameter before any reading, so
                // the caller gets a table even when the import fails part way.
                dtDataset = new DataTable();

                // Get list of added fields, if any.
                if (lstSchemaFieldDefs != null)
                {
                    lstExtraFieldDefs = GetAddedFieldsList(lstSchemaFieldDefs);
                }

                // Peek returns -1 at the end of the stream, so an empty file skips all column
                // building and the method returns false.
                if (objStreamReader.Peek() >= 0)
                {
                    // Read the CSV file's Column Headers Only
                    string[] aryHeadings = Regex.Split(objStreamReader.ReadLine(), strCSVParser);
                    // The header count fixes how many CSV values every data row keeps.
                    intNumCols = aryHeadings.Length;

                    foreach (string strHeading in aryHeadings)
                    {
                        // Trim removes only the quote characters at each end, so quotes inside a
                        // header are kept. A repeated header name, or one equal to a bot column
                        // name, makes Columns.Add throw, and the import returns false.
                        dtDataset.Columns.Add(strHeading.Trim(new char[] { '"' }), typeof(Object));
                    }

                    // Dynamically adding columns based on extra fields, if any exist
                    if (lstExtraFieldDefs.Count > 0)
                    {
                        // These columns follow the CSV columns, which is the position the record
                        // methods and ValidateDatasetSchema rely on.
                        foreach (CFieldDefinition objFieldDef in lstExtraFieldDefs)
                        {
                            dtDataset.Columns.Add(objFieldDef.Name, typeof(Object));
                        }
                    }

                    // Dynamically adding hidden columns to be used by the BOT
                    if (blnIncludeAddedFields)
                    {
                        // The bot columns are the only typed columns; every other column holds
                        // objects.
                        dtDataset.Columns.Add(mstrRECORDNMBR, typeof(int));
                        dtDataset.Columns.Add(mstrPROCESSED, typeof(Boolean));
                        dtDataset.Columns.Add(mstrBOT_ERRORMSG, typeof(String));
                    }

                    // Are we importing the entire dataset?
                    if (venmImportType != genmImportType.ColHeadersOnly)
                    {
                        // Read till end of file
                        while (objStreamReader.Peek() >= 0)
                        {
                            // Stop reading after the first 50 records if requested
                            if ((venmImportType == genmImportType.First50Records) && (intCurRowNumber >= 50))
                            {
                                // With First50Records the import stops after rows 0 to 49, so at
                                // most 50 rows are loaded.
                                break;
                            }

                            // The header array is reused as the buffer for each row's values from
                            // here on.
                            string[] aryData = Regex.Split(objStreamReader.ReadLine(), strCSVParser);

                            // Determine how to load columns for current row if the number of columns do not match
                            if (aryHeadings.Length != intNumCols)
                            {
                                // After a row has had default and bot values appended, the buffer
                                // is longer than the header count, so it is cut back to the CSV
                                // width before the next row is copied in.
                                Array.Resize(ref aryHeadings, intNumCols);
                            }

                            // Short rows are padded and long rows are cut to the header count.
                            // Example: with 3 headers, "a,b" becomes a, b and an empty string, and
                            // "a,b,c,d" becomes a, b and c.
                            if (aryHeadings.Length != aryData.Length)
                            {
                                for (int i = 0; i < aryHeadings.Length; i++)
                                {
                                    if (i >= aryData.Length)
                                    {
                                        aryHeadings[i] = "";
                                    }
                                    else
                                    {
                                        aryHeadings[i] = aryData[i];
                                    }
                                }
                            }
                            else
                            {
                                // When the widths match, the split array is used as it is.
                                aryHeadings = aryData;
                            }

                            for (int i = 0; i < aryHeadings.Length; i++)
                            {
                                // As with the headers, only the quote characters at each end are
                                // removed, so a doubled quote inside a value stays as two quotes.
                                aryHeadings[i] = aryHeadings[i].Trim(new char[] { '"' });
                            }

                            // Dynamically adding values for columns based on extra fields, if any exist, otherwise add no values.
                            if (lstExtraFieldDefs.Count > 0)
                            {
                                // Default values are appended in the same order as the Added
                                // columns were added, so each value lands in its own column.
                                List<string> lstTmpDataValues = aryHeadings.ToList<string>();

                                foreach (CFieldDefinition objFieldDef in lstExtraFieldDefs)
                                {
                                    switch (objFieldDef.Type)
                                    {
                                        case genmFTDataTypes.Boolean:
                                        case genmFTDataTypes.Binary:
                                            lstTmpDataValues.Add("false");
                                            break;

                                        case genmFTDataTypes.Date:
                                        case genmFTDataTypes.Time:
                                        case genmFTDataTypes.TimeStamp:
                                            // Date fields get today's date at midnight, written as
                                            // text in the current culture.
                                            lstTmpDataValues.Add(new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day).ToString());
                                            break;

                                        case genmFTDataTypes.Double:
                                        case genmFTDataTypes.Decimal:
                                        case genmFTDataTypes.Float:
                                            // Long is given "0" below, with the integer types,
                                            // rather than "0.0".
                                            lstTmpDataValues.Add("0.0");
                                            break;

                                        case genmFTDataTypes.Integer:
                                        case genmFTDataTypes.Single:
                                        case genmFTDataTypes.Long:
                                        case genmFTDataTypes.Numeric:
                                            lstTmpDataValues.Add("0");
                                            break;

                                        case genmFTDataTypes.Text:
                                            lstTmpDataValues.Add("");
                                            break;

                                        // Any other type gets an empty string, so the value count
                                        // still matches the column count.
                                        default:
                                            lstTmpDataValues.Add("");
                                            break;
                                    }
                                }

                                aryHeadings = lstTmpDataValues.ToArray();
                            }

                            // Extra fields to be added by the Bot if requested
                            if (blnIncludeAddedFields)
                            {
                                List<string> lstTmpDataValues = aryHeadings.ToList<string>();
                                // RECORDNMBR is one-based and counts data rows only, so the first
                                // data row gets 1.
                                lstTmpDataValues.Add((intCurRowNumber + 1).ToString());
                                lstTmpDataValues.Add("false");
                                // BOT_ERRORMSG starts empty, which the record builders and
                                // IsBadRecord treat as no error.
                                lstTmpDataValues.Add("");
                                aryHeadings = lstTmpDataValues.ToArray();
                            }

                            DataRow dr = dtDataset.NewRow();
                            // The number of values always equals the number of columns: the CSV
                            // width, plus one per Added field, plus three when the bot columns
                            // were added.
                            dr.ItemArray = aryHeadings;
                            dtDataset.Rows.Add(dr);
                            intCurRowNumber++;
                        }
                    }

                    // Reached only when the file had a header line; a ColHeadersOnly import also
                    // reports success here.
                    blnSucceeded = true;
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                // Closing in the finally block releases the file whether the import succeeded or
                // threw.
                if (objStreamReader != null)
                {
                    objStreamReader.Close();
                    objStreamReader = null;
                }
            }

            return blnSucceeded;
        }

        /// <summary>
        /// Returns true only when the source type is CSVFiles and the path ends in ".csv" in any
        /// letter case. On failure the message is set for the caller, and on success strErrorMsg is
        /// left as it was.
        /// </summary>
        private bool ValidateFileExtension(string strFullFilePath, genmDataSourceType venmSourceType, ref string strErrorMsg)
        {
            int intInstance = Thread.CurrentThread.ManagedThreadId;
            bool blnSucceeded = false;

            try
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceEnter(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }

                switch (venmSourceType)
                {
                    case genmDataSourceType.CSVFiles:
                        // GetExtension returns only the last extension. Example: "data.Csv"
                        // passes, while "data.csv.bak" gives ".bak" and fails.
                        if (Path.GetExtension(strFullFilePath).ToUpper() == ".CSV")
                        {
                            blnSucceeded = true;
                        }
                        else
                        {
                            strErrorMsg = "The dataset file must be a CSV file.";
                        }
                        break;

                    default:
                        // Every source type other than CSVFiles is rejected with this message.
                        strErrorMsg = "The dataset file must be a supported file type.";
                        break;
                }
            }
            catch (Exception ex)
            {
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceItem(MethodBase.GetCurrentMethod(), "Error: [" + ex.ToString() + "]",
                       0, 0, true, genmTraceLineColor.Red, true, false, intInstance);
                }

                System.Diagnostics.Debug.Print(MethodBase.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                // Check if Trace is enabled
                if ((mobjDiag != null) && (mobjDiag.IsTraceOn))
                {
                    mobjDiag.AddTraceExit(MethodBase.GetCurrentMethod(), 0, genmTraceLineColor.None, intInstance);
                }
            }

            return blnSucceeded;
        }
        #endregion
    }
}
