/*
 * Holds one typed variable value together with its description, notes and input/output flags, and
 * converts values between text and a stored Boolean, String, Int16, Int32, Double, DateTime,
 * Single or Byte. SetValue converts incoming values, turning null, DBNull and unparseable input
 * into a default, and records the data type it stored; Value reads the stored object back, either
 * typed or as text. For Int, Lng and Dbl values, and for dates with a non-System culture,
 * SetValue, Value and IsDifferentValue swap the calling thread's CurrentCulture to the variable's
 * culture and restore it in finally. Except for the serialization constructor, each method catches
 * its own exceptions, traces them and returns a fallback instead of throwing.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace NorroVex
{
    public partial class CVar : IDisposable, ISerializable
    {
        #region Private Variables

        private string mstrVariableName;
        private string mstrDescription;
        private string mstrNotes;
        private genmVariableDataType mvenmVariableDataType;
        /// <summary>
        /// The boxed value; its runtime type, not mvenmVariableDataType, drives ClearVariable,
        /// IsDifferentValue and ValueProperty, so SetValue keeps the two in step by recording the
        /// type it actually stored.
        /// </summary>
        private object mobjVariableValue;
        /// <summary>
        /// Selects the culture numbers and dates are parsed and formatted under; GetCultureCode
        /// turns it into a culture name, and System or any unmapped member resolves to en-US there.
        /// </summary>
        private genmCulture mvenmCulture;
        private bool mblnInstantSave;
        private bool mblnInputVariable;
        private bool mblnOutputVariable;
        private bool mblnInputVarRequired;
        private bool mblnOutputVarRequired;
        private string mstrDefaultFile;
        /// <summary>
        /// Optional diagnostics sink assigned through Diag; while it is null, errors go only to
        /// debug output.
        /// </summary>
        private CDiag mobjDiag;

        #endregion

        #region Constructors

        /// <summary>
        /// Creates an empty variable with type Unknown, culture System, all input/output flags off
        /// and no default file.
        /// </summary>
        public CVar()
        {
            try
            {
                // A plain object placeholder gives ClearVariable a non-null value whose runtime
                // type System.Object takes its default branch, so the new variable ends up holding
                // an empty string.
                this.mobjVariableValue = new object();
                this.mvenmVariableDataType = genmVariableDataType.Unknown;
                this.mstrVariableName = "";
                this.mstrDescription = "";
                this.mstrNotes = "";
                this.mblnInputVariable = false;
                this.mblnOutputVariable = false;
                this.mblnInputVarRequired = false;
                this.mblnOutputVarRequired = false;
                this.mstrDefaultFile = "";
                this.mvenmCulture = genmCulture.System;
                this.ClearVariable();
            }
            catch (Exception ex)
            {
                // Errors are traced only when a diagnostics object is attached and its tracing is
                // on; the debug print below runs in every case and the exception is not rethrown.
                // Every method below repeats this handler.
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Rebuilds a variable by matching each serialized entry name against the key constants.
        /// Unknown names are ignored, and the parameterless constructor does not run here, so a
        /// field with no entry keeps its runtime default: null strings, culture Unknown and type
        /// Unknown. A null info throws instead of being caught.
        /// </summary>
        public CVar(System.Runtime.Serialization.SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new System.ArgumentNullException("info");
            }

            System.Runtime.Serialization.SerializationInfoEnumerator enumerator = info.GetEnumerator();
            // Entries are handled in the order the enumerator yields them; that order affects only
            // how the value entry is converted.
            while (enumerator.MoveNext())
            {
                switch (enumerator.Name)
                {
                    case (mstr_mstrVariableName):
                        this.mstrVariableName = info.GetString(mstr_mstrVariableName);
                        break;
                    case (mstr_mstrDescription):
                        this.mstrDescription = info.GetString(mstr_mstrDescription);
                        break;
                    case (mstr_mstrNotes):
                        this.mstrNotes = info.GetString(mstr_mstrNotes);
                        break;
                    case (mstr_mvenmVariableDataType):
                        this.mvenmVariableDataType = (genmVariableDataType)info.GetValue(mstr_mvenmVariableDataType, this.mvenmVariableDataType.GetType());
                        break;
                    case (mstr_mobjVariableValue):
                        // The value goes through SetValue instead of straight into the field, so
                        // it is converted to whatever data type has been read so far;
                        // GetObjectData adds the type entry before the value entry. The culture
                        // entry is added after it, so when entries arrive in that order, any
                        // culture switch inside SetValue still sees the default Unknown, which
                        // GetCultureCode resolves to en-US.
                        this.SetValue(info.GetValue(mstr_mobjVariableValue,typeof(object)));
                        break;
                    case (mstr_mblnInstantSave):
                        this.mblnInstantSave = info.GetBoolean(mstr_mblnInstantSave);
                        break;
                    case (mstr_mvenmCulture):
                        int intCulture = info.GetInt32(mstr_mvenmCulture);
                        // Values 1 to 99 are read as a separate numbering and mapped by
                        // ConvertLangEnumToCultureEnum, so 4 becomes French_FR; anything else is
                        // cast directly, so 300 is also French_FR, -1 is System and 0 is Unknown.
                        if (intCulture > 0 && intCulture < 100)
                        {
                            this.mvenmCulture = this.ConvertLangEnumToCultureEnum(intCulture);
                        }
                        else
                        {
                            this.mvenmCulture = (genmCulture)intCulture;
                        }
                        break;
                    case (mstr_mblnInputVariable):
                        this.mblnInputVariable = info.GetBoolean(mstr_mblnInputVariable);
                        break;
                    case (mstr_mblnOutputVariable):
                        this.mblnOutputVariable = info.GetBoolean(mstr_mblnOutputVariable);
                        break;
                    case (mstr_mblnInputVarRequired):
                        this.mblnInputVarRequired = info.GetBoolean(mstr_mblnInputVarRequired);
                        break;
                    case (mstr_mblnOutputVarRequired):
                        this.mblnOutputVarRequired = info.GetBoolean(mstr_mblnOutputVarRequired);
                        break;
                    case (mstr_mstrDefaultFile):
                        this.mstrDefaultFile = info.GetString(mstr_mstrDefaultFile);
                        break;
                }
            }
        }

        #endregion

        #region IDisposable Support

        private bool mblnDisposedValue = false; // To detect redundant calls

        /// <summary>
        /// Only records that disposal happened, by setting mblnDisposedValue.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            int intThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                if (!this.mblnDisposedValue)
                {
                    if (blnDisposing)
                    {
                    }
                }
                // Set outside the check, so it stays true on repeated calls.
                this.mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }
        /// <summary>
        /// Runs Dispose(true) and then tells the garbage collector that the finalizer need not run
        /// for this instance.
        /// </summary>
        public void Dispose()
        {
            int intThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                Dispose(true);
                System.GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Finalizer path, reached only when Dispose was never called, so SuppressFinalize was not
        /// applied; it calls Dispose(false).
        /// </summary>
        ~CVar()
        {
            int intThreadId = Thread.CurrentThread.ManagedThreadId;
            try
            {
                Dispose(false);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Resets the value of the variable to the default for its current type.
        /// </summary>
        public void ClearVariable()
        {
            try
            {
                // Chooses the reset value from the runtime type of the stored object, not from
                // DataType, so the eight listed types keep their type. A DateTime resets to the
                // current time rather than a fixed value, and any other type becomes an empty
                // string.
                switch (this.mobjVariableValue.GetType().FullName)
                {
                    case "System.Boolean":
                        this.mobjVariableValue = false;
                        break;
                    case "System.String":
                        this.mobjVariableValue = "";
                        break;
                    case "System.Int16":
                        this.mobjVariableValue = Convert.ToInt16(0);
                        break;
                    case "System.Int32":
                        this.mobjVariableValue = 0;
                        break;
                    case "System.Double":
                        this.mobjVariableValue = Convert.ToDouble(0);
                        break;
                    case "System.DateTime":
                        this.mobjVariableValue = DateTime.Now;
                        break;
                    case "System.Single":
                        this.mobjVariableValue = Convert.ToSingle(0);
                        break;
                    case "System.Byte":
                        this.mobjVariableValue = Convert.ToByte(0);
                        break;
                    default:
                        this.mobjVariableValue = "";
                        break;
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Deep copies the contents from one variable into this one.
        /// Returns boolean if the content was copied or not.
        /// </summary>
        /// <param name="objSourceVariable"></param>
        /// <returns></returns>
        public bool Copy(CVar objSourceVariable)
        {
            bool blnReturnValue=false;
            try
            {
                // A null source copies nothing and returns false. An exception part-way also
                // returns false and leaves whatever fields were already set. Diag is never copied,
                // so this instance keeps its own diagnostics.
                if(objSourceVariable != null)
                {
                    this.Name = objSourceVariable.Name;
                    this.Description = objSourceVariable.Description;
                    this.Notes = objSourceVariable.Notes;
                    // DataType and Culture must be copied before the value so that SetValue parses
                    // the text under the source's type and culture.
                    this.DataType = objSourceVariable.DataType;
                    this.Culture = objSourceVariable.Culture;
                    // The value travels as text: Value(true) formats it under the source culture
                    // and SetValue reads it back under the same culture, so a Dbl of 1.5 with
                    // German_DE becomes "1,5" and parses back to 1.5. A source typed File comes
                    // out as Str, because SetValue records File values as Str.
                    this.SetValue(Convert.ToString(objSourceVariable.Value(true)));
                    this.InstantSave = objSourceVariable.InstantSave;
                    this.InputVariable = objSourceVariable.InputVariable;
                    this.OutputVariable = objSourceVariable.OutputVariable;
                    this.InputVarRequired = objSourceVariable.InputVarRequired;
                    this.OutputVarRequired = objSourceVariable.OutputVarRequired;
                    this.DefaultFile = objSourceVariable.DefaultFile;
                    blnReturnValue = true;
                }
                return blnReturnValue;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                blnReturnValue = false;
                return blnReturnValue;
            }
            finally
            { }
        }

        /// <summary>
        /// Returns the variables data type as a string
        /// </summary>
        /// <returns></returns>
        public string DataTypeAsString()
        {
            string strReturnValue = "";
            try
            {

                // Only Str, Lng, Dbl, Dat, Bln and File have labels; Int, Sng, Byt, Image and
                // Unknown fall to the default branch and yield an empty string.
                switch (DataType)
                {
                    case genmVariableDataType.Str:
                        strReturnValue = "Text";
                        break;
                    case genmVariableDataType.Lng:
                        strReturnValue = "Number";
                        break;
                    case genmVariableDataType.Dbl:
                        strReturnValue = "Decimal";
                        break;
                    case genmVariableDataType.Dat:
                        strReturnValue = "Date";
                        break;
                    case genmVariableDataType.Bln:
                        strReturnValue = "Boolean";
                        break;
                    case genmVariableDataType.File:
                        strReturnValue = "File";
                        break;
                    default:
                        break;
                }
                return strReturnValue;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                strReturnValue = "";
                return strReturnValue;
            }
            finally
            { }
        }

        /// <summary>
        /// Checks to see if the variable value is different from what is passed in.
        /// </summary>
        /// <param name="objValueToCompare"></param>
        /// <returns></returns>
        public bool IsDifferentValue(object objValueToCompare)
        {
            CultureInfo ciOriginalCulture = null;
            bool blnReturnValue = false;
            try
            {
                // Swaps the thread culture according to the runtime type of the stored value:
                // always for Int16, Int32 and Double, and for DateTime only when the culture is
                // not System. Single and Byte comparisons run under the thread's own culture.
                if (this.mobjVariableValue.GetType().FullName == "System.Int16" || this.mobjVariableValue.GetType().FullName == "System.Int32" || this.mobjVariableValue.GetType().FullName == "System.Double" || (this.mobjVariableValue.GetType().FullName == "System.DateTime" && this.mvenmCulture != genmCulture.System))
                {
                    ciOriginalCulture = Thread.CurrentThread.CurrentCulture;
                    Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo(this.GetCultureCode(this.mvenmCulture));
                }
                bool blnValuesDifferent = false;
                // The argument is converted to the stored value's runtime type before comparing,
                // so a stored Int32 5 and the text "5" count as equal, and a stored Double 1.5
                // under German_DE equals the text "1,5".
                switch (this.mobjVariableValue.GetType().FullName)
                {
                    case "System.Boolean":
                        if (Convert.ToBoolean(this.mobjVariableValue) != Convert.ToBoolean(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.String":
                        // Convert.ToString turns a null argument into an empty string, so null
                        // matches a stored empty string.
                        if (this.mobjVariableValue.ToString() != Convert.ToString(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.Int16":
                        if (Convert.ToInt16(this.mobjVariableValue) != Convert.ToInt16(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.Int32":
                        if (Convert.ToInt32(this.mobjVariableValue) != Convert.ToInt32(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.Double":
                        if (Convert.ToDouble(this.mobjVariableValue) != Convert.ToDouble(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.DateTime":
                        if (Convert.ToDateTime(this.mobjVariableValue) != Convert.ToDateTime(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.Single":
                        if (Convert.ToSingle(this.mobjVariableValue) != Convert.ToSingle(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    case "System.Byte":
                        if (Convert.ToByte(this.mobjVariableValue) != Convert.ToByte(objValueToCompare))
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                    default:
                        if (this.mobjVariableValue.ToString() != objValueToCompare.ToString())
                        {
                            blnValuesDifferent = true;
                        }
                        break;
                }
                blnReturnValue = blnValuesDifferent;
                return blnReturnValue;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // Any conversion failure lands here and reports no difference, for example
                // comparing a stored Int32 with "abc", or passing a null argument in the default
                // branch.
                blnReturnValue = false;
                return blnReturnValue;
            }
            finally
            {
                // Restores the thread culture whether the comparison returned or threw.
                if (ciOriginalCulture != null)
                {
                    Thread.CurrentThread.CurrentCulture = ciOriginalCulture;
                    ciOriginalCulture = null;
                }
            }
        }

        /// <summary>
        /// Sets the value of the variable.
        /// </summary>
        /// <param name="varValue"></param>
        public void SetValue(object varValue)
        {
            try
            {
                // Converts using the data type currently recorded, so a variable typed Lng turns
                // "42" into Int32 42 while an Unknown one keeps the text.
                this.SetValue(varValue, this.mvenmVariableDataType);
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// Sets the value of the variable using the specified data type.
        /// </summary>
        /// <param name="varValue"></param>
        /// <param name="venmDataType"></param>
        public void SetValue(object varValue, genmVariableDataType venmDataType)
        {
            object tmpValue = this.mobjVariableValue;
            CultureInfo ciOriginalCulture = null;
            double dblTestValue = 0.0;
            try
            {
                // Int, Lng and Dbl always parse under the variable's culture, and System resolves
                // to en-US there, so with culture System the text "1,5" reads as 15 because the
                // comma is a group separator. Dates switch only for a non-System culture and
                // otherwise use the thread's culture, while Bln, Sng and Byt keep the thread's
                // culture.
                if (venmDataType == genmVariableDataType.Int || venmDataType == genmVariableDataType.Lng || venmDataType == genmVariableDataType.Dbl || (venmDataType == genmVariableDataType.Dat && this.mvenmCulture != genmCulture.System))
                {
                    ciOriginalCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
                    System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo(this.GetCultureCode(this.mvenmCulture));
                }
                switch (venmDataType)
                {
                    case genmVariableDataType.Bln:
                        // Numeric text is true when it is not zero, so "2" gives true and "0"
                        // false. Otherwise only TRUE, YES, ON or .T., trimmed and matched without
                        // regard to case, give true; a boxed true also works because it renders as
                        // "True".
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  false;
                        }
                        if (double.TryParse(Convert.ToString(varValue), out dblTestValue))
                        {
                            if (dblTestValue != 0)
                            {
                                varValue = true;
                            }
                            else
                            {
                                varValue = false;
                            }
                        }
                        else
                        { 
                            if (Convert.ToString(varValue).Trim().ToUpper() == "TRUE" || Convert.ToString(varValue).Trim().ToUpper() == "YES" || Convert.ToString(varValue).Trim().ToUpper() == "ON" || Convert.ToString(varValue).Trim().ToUpper() == ".T.")
                            {
                                varValue = true;
                            }
                            else
                            {
                                varValue = false;
                            }
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Bln;
                        this.mobjVariableValue = Convert.ToBoolean(varValue);
                        break;
                    case genmVariableDataType.Str:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue = "";
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Str;
                        this.mobjVariableValue = Convert.ToString(varValue);
                        break;
                    // The double pre-check only decides between the input and 0, and
                    // Convert.ToInt16 must still succeed. Text such as "12.7" or "40000" passes
                    // the check but throws into the catch with the stored value unchanged, while a
                    // boxed Double 12.7 rounds to 13.
                    case genmVariableDataType.Int:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  Convert.ToInt16(0);
                        }
                        if (!double.TryParse(Convert.ToString(varValue), out dblTestValue))
                        {
                            varValue = Convert.ToInt16(0);
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Int;
                        this.mobjVariableValue = Convert.ToInt16(varValue);
                        break;
                    // Same pattern with Int32 storage: null, DBNull and non-numeric text become 0,
                    // and "42" becomes 42.
                    case genmVariableDataType.Lng:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  0;
                        }
                        if (!double.TryParse(Convert.ToString(varValue), out dblTestValue))
                        {
                            varValue = 0;
                        }
                        
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Lng;
                        this.mobjVariableValue = Convert.ToInt32(varValue);
                        break;
                    // Stored as a Double parsed under the swapped culture; null, DBNull and
                    // non-numeric text become 0.0.
                    case genmVariableDataType.Dbl:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  Convert.ToDouble(0);
                        }
                        if (!double.TryParse(Convert.ToString(varValue), out dblTestValue))
                        {
                            varValue = Convert.ToDouble(0);
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Dbl;
                        this.mobjVariableValue = Convert.ToDouble(varValue);
                        break;
                    // Missing or unparseable input becomes the current time, so two calls with bad
                    // input store different values.
                    case genmVariableDataType.Dat:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  DateTime.Now;
                        }
                        DateTime dtmTestValue;
                        if (!DateTime.TryParse(Convert.ToString(varValue), out dtmTestValue))
                        {
                            varValue = DateTime.Now;
                        }
                        
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Dat;
                        this.mobjVariableValue = Convert.ToDateTime(varValue);
                        break;
                    // Same pattern with Single storage, but parsed under the thread's own culture
                    // because Sng is not in the culture switch.
                    case genmVariableDataType.Sng:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  Convert.ToSingle(0);
                        }
                        if (!double.TryParse(Convert.ToString(varValue), out dblTestValue))
                        {
                            varValue = Convert.ToSingle(0);
                        }
                        
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Sng;
                        this.mobjVariableValue = Convert.ToSingle(varValue);
                        break;
                    // There is no parse pre-check here: text that is not a whole number from 0 to
                    // 255, such as "300" or "abc", throws and is caught, leaving the stored value
                    // as it was.
                    case genmVariableDataType.Byt:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  Convert.ToByte(0);
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Byt;
                        this.mobjVariableValue = Convert.ToByte(varValue);
                        break;
                    // File values are stored as strings and the type is recorded as Str, so
                    // DataType reads Str afterwards rather than File.
                    case genmVariableDataType.File:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  "";
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Str;
                        this.mobjVariableValue = Convert.ToString(varValue);
                        break;
                    // Unknown and Image both land here and are stored as text with type Unknown.
                    default:
                        if (varValue == null || varValue.GetType().FullName == "System.DBNull")
                        {
                            varValue =  "";
                        }
                        this.mvenmVariableDataType = CVar.genmVariableDataType.Unknown;
                        this.mobjVariableValue =  Convert.ToString(varValue);
                        break;

                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
                tmpValue = null;
                // Restores the caller's thread culture even when a conversion threw.
                if (ciOriginalCulture != null)
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = ciOriginalCulture;
                    ciOriginalCulture = null;
                }
            }
        }

        /// <summary>
        /// Returns the value of the variable
        /// </summary>
        /// <param name="blnAsString"></param>
        /// <returns></returns>
        public object Value(bool blnAsString = false)
        {
            CultureInfo ciOriginalCulture = null;
            object objReturnValue = null;
            try
            {
                // The culture choice follows the recorded DataType, the same test SetValue uses,
                // so text comes back in the culture it was parsed in.
                if (this.mvenmVariableDataType == genmVariableDataType.Int || this.mvenmVariableDataType == genmVariableDataType.Lng || this.mvenmVariableDataType == genmVariableDataType.Dbl || (this.mvenmVariableDataType == genmVariableDataType.Dat && this.mvenmCulture != genmCulture.System))
                {
                    ciOriginalCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
                    System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo(this.GetCultureCode(this.mvenmCulture));
                }
                // ValueProperty hands back a freshly converted copy, typed by the stored object's
                // runtime type.
                objReturnValue = this.ValueProperty;
                if (blnAsString == true)
                {
                    // Dates whose hour, minute and second are all zero render as the short date
                    // only; any other time renders in the full general format of the active
                    // culture.
                    if (this.mvenmVariableDataType == genmVariableDataType.Dat)
                    {
                        DateTime dtmValue = Convert.ToDateTime(this.ValueProperty);
                        if (dtmValue.Hour == 0 && dtmValue.Minute == 0 && dtmValue.Second == 0)
                        {
                            objReturnValue = dtmValue.ToShortDateString();
                        }
                        else
                        {
                            objReturnValue = dtmValue.ToString();
                        }
                    }
                    else
                    {
                        objReturnValue = this.ValueProperty.ToString();
                    }
                }
                return objReturnValue;
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                // A failed read returns null; Copy passes that through Convert.ToString, so it
                // arrives at SetValue as an empty string.
                objReturnValue = null;
                return objReturnValue;
            }
            finally
            {
                if (ciOriginalCulture != null)
                {
                    System.Threading.Thread.CurrentThread.CurrentCulture = ciOriginalCulture;
                    ciOriginalCulture = null;
                }
            }
        }
        #endregion

        #region  Private Methods

        /// <summary>
        /// Returns the culture code based on the culture code related enum.
        /// </summary>
        /// <param name="venmCulture"></param>
        /// <returns></returns>
        private string GetCultureCode(genmCulture venmCulture)
        {

            try
            {
                // Maps the ten named cultures to .NET culture names. System, Unknown and the
                // remaining members, such as the invariant, Turkish, Japanese and Chinese ones,
                // fall back to en-US, which is why numbers under culture System follow en-US
                // rules.
                switch (venmCulture)
                {
                    case genmCulture.English_US:
                        return "en-US";
                    case genmCulture.English_UK:
                        return "en-GB";
                    case genmCulture.English_AU:
                        return "en-AU";
                    case genmCulture.Spanish_ES:
                        return "es-ES";
                    case genmCulture.French_FR:
                        return "fr-FR";
                    case genmCulture.German_DE:
                        return "de-DE";
                    case genmCulture.Danish_DK:
                        return "da-DK";
                    case genmCulture.Italian_IT:
                        return "it-IT";
                    case genmCulture.Slovak_SK:
                        return "sk-SK";
                    case genmCulture.Swedish_SE:
                        return "sv-SE";
                    default:
                        return "en-US";
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                return "en-US";
            }
            finally
            { }
        }

        /// <summary>
        /// Converts and returns a genmCulture enum for the enum values stored in the attribute
        /// collection for this variable.
        /// </summary>
        /// <param name="intCulture"></param>
        /// <returns></returns>
        private genmCulture ConvertLangEnumToCultureEnum(int intCulture)
        {
            try
            {
                // Maps the 1 to 99 numbering found in stored culture entries: 2 to 9 each name one
                // culture, for example 8 gives English_UK, while 1 and 10 to 99 give System.
                // English_AU and Swedish_SE have no number in this scheme.
                if (intCulture == 2)
                {
                    return genmCulture.English_US;
                }
                else if (intCulture == 3)
                {
                    return genmCulture.Spanish_ES;
                }
                else if (intCulture == 4)
                {
                    return genmCulture.French_FR;
                }
                else if (intCulture == 5)
                {
                    return genmCulture.German_DE;
                }
                else if (intCulture == 6)
                {
                    return genmCulture.Danish_DK;
                }
                else if (intCulture == 7)
                {
                    return genmCulture.Italian_IT;
                }
                else if (intCulture == 8)
                {
                    return genmCulture.English_UK;
                }
                else if (intCulture == 9)
                {
                    return genmCulture.Slovak_SK;
                }
                else
                {
                    return genmCulture.System;
                }
            }
            catch (Exception ex)
            {
                if (mobjDiag != null)
                {
                    if (mobjDiag.IsTraceOn)
                    {
                        mobjDiag.AddTraceItem(MethodInfo.GetCurrentMethod(), "Error: [" + ex.ToString() + "]", 0, 0, true, CDiag.genmTraceLineColor.Red);
                    }
                }
                System.Diagnostics.Debug.Print(MethodInfo.GetCurrentMethod() + " -> Error: [" + ex.ToString() + "]");
                return genmCulture.System;
            }
            finally
            { }
        }

        #endregion
    }
}
