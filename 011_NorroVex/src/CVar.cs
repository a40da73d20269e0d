/*
 * Declares the variable's serialization keys, its culture and data-type enumerations, its property
 * accessors and its serialization writer. Every property is a plain field accessor except
 * ValueProperty and ValueCleared, which inspect the runtime type of the stored object.
 * GetObjectData writes each persisted field under a key constant and the serialization constructor
 * reads the same keys back, so the constants define the stored format.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Resources;
using System.Runtime.Serialization;
using System.Security;
using System.Security.Cryptography;

namespace NorroVex
{
    [Serializable()]
    public partial class CVar : IDisposable, ISerializable
    {

        #region Constants

        /// <summary>
        /// Entry names in SerializationInfo. GetObjectData writes these exact strings and the
        /// serialization constructor matches on them, so changing one stops existing stored data
        /// from loading into that field.
        /// </summary>
        public const string mstr_mstrVariableName = "RPA_mstrVariableName";
        public const string mstr_mstrDescription = "RPA_mstrDescription";
        public const string mstr_mstrNotes = "RPA_mstrNotes";
        public const string mstr_mvenmVariableDataType = "RPA_mvenmVariableDataType";
        public const string mstr_mobjVariableValue = "RPA_mobjVariableValue";
        public const string mstr_mblnInstantSave = "RPA_mblnInstantSave";
        public const string mstr_mvenmCulture = "RPA_mvenmCulture";
        public const string mstr_LinkedToProject = "RPA_LinkedToProject";
        public const string mstr_LinkedProject = "RPA_LinkedProject";
        public const string mstr_mblnInputVariable = "RPA_mblnInputVariable";
        public const string mstr_mblnOutputVariable = "RPA_mblnOutputVariable";
        public const string mstr_mblnInputVarRequired = "RPA_mblnInputVarRequired";
        public const string mstr_mblnOutputVarRequired = "RPA_mblnOutputVarRequired";
        public const string mstr_mstrDefaultFile = "RPA_mstrDefaultFile";

        #endregion

        #region Types

        public enum genmBotFlowVariableType
        {
            Unknown = -1,
            Input = 0,
            Output = 1,
            InputOrOutput =2
        }

        /// <summary>
        /// Named cultures use values of 100 and above, which leaves 1 to 99 for the numbering that
        /// the serialization constructor maps through ConvertLangEnumToCultureEnum. The genmc
        /// aliases share values with other members, so genmcDEFAULT equals System and genmcFRENCH
        /// equals French_FR.
        /// </summary>
        public enum genmCulture
        {
            System = -1,
            Unknown = 0,
            English_US = 100,
            English_UK = 101,
            English_AU = 102,
            Spanish_ES = 200,
            French_FR = 300,
            German_DE = 400,
            Danish_DK = 500,
            Italian_IT = 600,
            Slovak_SK = 700,
            Swedish_SE = 800,
            genmcINVARIANT = 900,
            genmcTURKISH = 1000,
            genmcTURKEY = 1001,
            genmcJAPANESE = 1100,
            genmcJAPAN = 1101,
            genmcCHINA = 1200,
            genmcDEFAULT = System,
            genmcENGLISH = English_US,
            genmcSPANISH = Spanish_ES,
            genmcFRENCH = French_FR,
            genmcGERMAN = German_DE
        }

        /// <summary>
        /// The genmdt_ aliases share numbers with the short names, so genmdt_Long and Lng are the
        /// same value and hit the same switch cases. SetValue stores Int as Int16, Lng as Int32,
        /// Dbl as Double, Sng as Single and Byt as Byte.
        /// </summary>
        public enum genmVariableDataType
        {
            Unknown = 0,
            Str = 1,
            Lng = 2,
            Dbl = 3,
            Dat = 4,
            Bln = 5,
            Image = 6,
            Int = 7,
            Sng = 8,
            Byt = 9,
            File = 10,
            genmdt_Unknown = Unknown,
            genmdt_String = Str,
            genmdt_Long = Lng,
            genmdt_Decimal = Dbl,
            genmdt_DateTime = Dat,
            genmdt_Boolean = Bln,
            genmdt_Image = Image,
            genmdt_Integer = Int,
            genmdt_Single = Sng,
            genmdt_Byte = Byt
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Plain assignment: changing the culture does not reconvert the stored value; it only
        /// changes how later SetValue, Value and IsDifferentValue calls parse and format it.
        /// </summary>
        public genmCulture Culture
        {
            get { return mvenmCulture; }
            set { mvenmCulture = value; }
        }

        /// <summary>
        /// Plain assignment with no conversion. The stored object keeps its runtime type until the
        /// next SetValue, so setting Lng over a stored string leaves ValueProperty returning that
        /// string while Value switches culture as if the value were numeric.
        /// </summary>
        public genmVariableDataType DataType
        {
            get { return mvenmVariableDataType; }
            set { mvenmVariableDataType = value; }
        }

        public string DefaultFile
        {
            get { return mstrDefaultFile; }
            set { mstrDefaultFile = value; }
        }

        public string Description
        {
            get { return mstrDescription; }
            set { mstrDescription = value; }
        }

        /// <summary>
        /// The diagnostics sink used by every catch handler; null leaves errors to debug output
        /// only.
        /// </summary>
        public CDiag Diag
        {
            get { return mobjDiag; }
            set { mobjDiag = value; }
        }

        public bool InputVariable
        {
            get { return mblnInputVariable; }
            set { mblnInputVariable = value; }
        }

        public bool InputVarRequired
        {
            get { return mblnInputVarRequired; }
            set { mblnInputVarRequired = value; }
        }

        public bool InstantSave
        {
            get { return mblnInstantSave; }
            set { mblnInstantSave = value; }
        }

        public string Name
        {
            get { return mstrVariableName; }
            set { mstrVariableName = value; }
        }

        public string Notes
        {
            get { return mstrNotes; }
            set { mstrNotes = value; }
        }

        public bool OutputVariable
        {
            get { return mblnOutputVariable; }
            set { mblnOutputVariable = value; }
        }

        public bool OutputVarRequired
        {
            get { return mblnOutputVarRequired; }
            set { mblnOutputVarRequired = value; }
        }

        /// <summary>
        /// Returns the stored value converted to its own runtime type with no culture switch, so
        /// callers get a typed copy; any type outside the eight listed comes back as its ToString
        /// text.
        /// </summary>
        public object ValueProperty
        {
            get
            {
                try
                {
                    switch (mobjVariableValue.GetType().FullName)
                    {
                        case "System.Boolean":
                            return Convert.ToBoolean(mobjVariableValue);
                        case "System.String":
                            return mobjVariableValue.ToString();
                        case "System.Int16":
                            return Convert.ToInt16(mobjVariableValue);
                        case "System.Int32":
                            return Convert.ToInt32(mobjVariableValue);
                        case "System.Double":
                            return Convert.ToDouble(mobjVariableValue);
                        case "System.DateTime":
                            return Convert.ToDateTime(mobjVariableValue);
                        case "System.Single":
                            return Convert.ToSingle(mobjVariableValue);
                        case "System.Byte":
                            return Convert.ToByte(mobjVariableValue);
                        default:
                            return mobjVariableValue.ToString();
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
                    return mobjVariableValue.ToString();
                }
            }
        }

        /// <summary>
        /// Mirrors ClearVariable's defaults for the current runtime type without changing the
        /// variable; for a DateTime, each read returns the current time.
        /// </summary>
        public object ValueCleared
        {
            get
            {
                switch (mobjVariableValue.GetType().FullName)
                {
                    case "System.Boolean":
                        return false;
                    case "System.String":
                        return "";
                    case "System.Int16":
                        return Convert.ToInt16(0);
                    case "System.Int32":
                        return 0;
                    case "System.Double":
                        return Convert.ToDouble(0);
                    case "System.DateTime":
                        return DateTime.Now;
                    case "System.Single":
                        return Convert.ToSingle(0);
                    case "System.Byte":
                        return Convert.ToByte(0);
                    default:
                        return "";
                }
            }
        }
        #endregion

        #region Serialization Methods

        /// <summary>
        /// Writes every field except the diagnostics object and the disposal flag, adding the data
        /// type before the value so that the reading constructor can convert the value to it. The
        /// culture is written as the enum, and the reader takes it back as an Int32.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }

            info.AddValue(mstr_mstrVariableName, mstrVariableName, typeof(string));
            info.AddValue(mstr_mstrDescription, mstrDescription, typeof(string));
            info.AddValue(mstr_mstrNotes, mstrNotes, typeof(string));
            info.AddValue(mstr_mvenmVariableDataType, mvenmVariableDataType, typeof(genmVariableDataType));
            info.AddValue(mstr_mobjVariableValue, mobjVariableValue, typeof(object));
            info.AddValue(mstr_mblnInstantSave, mblnInstantSave, typeof(bool));
            info.AddValue(mstr_mvenmCulture, mvenmCulture, typeof(genmCulture));
            info.AddValue(mstr_mblnInputVariable, mblnInputVariable, typeof(bool));
            info.AddValue(mstr_mblnOutputVariable, mblnOutputVariable, typeof(bool));
            info.AddValue(mstr_mblnInputVarRequired, mblnInputVarRequired, typeof(bool));
            info.AddValue(mstr_mblnOutputVarRequired, mblnOutputVarRequired, typeof(bool));
            info.AddValue(mstr_mstrDefaultFile, mstrDefaultFile, typeof(string));

        }

        #endregion
    }
}
