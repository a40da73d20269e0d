/*
 * Converts variables in both directions between NorroVex CVar objects and the domain CVariable and
 * InputVariable types, for single items and for lists. Data types and cultures are translated
 * through private and public enum switches, and any value without a mapping throws
 * InvalidOperationException. Values cross as JSON: a CVar value is stored with SetJsonValue, and
 * going back it is read with GetValue and set on the CVar. Only five data types round-trip: String
 * with String, Long with Int, Decimal with Double, DateTime, and Boolean.
 */
using System;
using NorroVex;
using FoxCentral.Domain;
using System.Collections.Generic;

namespace FoxCentral.Web.Mappers
{
    public class CVariableMapper
    {
        /// <summary>
        /// A null list gives an empty list. Unlike the DTO list mapper, null elements are kept:
        /// each one becomes an empty CVariable, so the output count equals the input count.
        /// </summary>
        public static IList<CVariable> MapCVarListToCVariableList(List<CVar> cVars)
        {
            var result = new List<CVariable>();
            if (cVars == null)
            {
                return result;
            }

            foreach (var cVar in cVars)
            {
                var toAdd = MapCVarToCVariable(cVar);
                result.Add(toAdd);
            }

            return result;
        }

        /// <summary>
        /// Same shape in reverse: a null list is empty, and each null element becomes a new CVar.
        /// </summary>
        public static List<CVar> MapCVariableListToCVarList(IList<CVariable> cVariables)
        {
            var result = new List<CVar>();

            if (cVariables == null)
            {
                return result;
            }

            foreach (var cVariable in cVariables)
            {
                var toAdd = MapCVariableToCVar(cVariable);
                result.Add(toAdd);
            }

            return result;
        }

        /// <summary>
        /// Overload for input variables. Each one goes through the same CVariable-to-CVar
        /// conversion, so null entries also become new CVar objects.
        /// </summary>
        public static List<CVar> MapCVariableListToCVarList(IList<InputVariable> inputVariables)
        {
            var result = new List<CVar>();

            if (inputVariables == null)
            {
                return result;
            }

            foreach (var cVariable in inputVariables)
            {
                var toAdd = MapCVariableToCVar(cVariable);
                result.Add(toAdd);
            }

            return result;
        }

        /// <summary>
        /// A null CVar yields a CVariable with default property values rather than null.
        /// </summary>
        public static CVariable MapCVarToCVariable(CVar cVar)
        {
            if (cVar == null)
            {
                return new CVariable();
            }
            
            // The type is translated first, so an unsupported type throws before any property is
            // copied.
            var variableDataType = MapCVarDataType(cVar.DataType);
            
            var cVariable = new CVariable
            {
                Culture = MapCVarCultureToCVariable(cVar.Culture),
                DataType = variableDataType,
                Description = cVar.Description,
                InputVariable = cVar.InputVariable,
                Name = cVar.Name,
                Notes = cVar.Notes,
                OutputVariable = cVar.OutputVariable,
                InputVarRequired = cVar.InputVarRequired
            };
            
            var valueObject = cVar.Value(false);
            // An empty textual value leaves the JSON value unset, so a string variable holding ""
            // maps with no stored value.
            if (!string.IsNullOrEmpty(valueObject.ToString()))
            {
                cVariable.SetJsonValue(valueObject);
            }
            return cVariable;
        }

        /// <summary>
        /// A null CVariable yields a new CVar with default properties.
        /// </summary>
        public static CVar MapCVariableToCVar(CVariable cVariable)
        {
            if (cVariable == null)
            {
                return new CVar();
            }

            // Int becomes Long and Double becomes Decimal, so a round trip from CVar keeps Long
            // and Decimal variables unchanged.
            var cVarDataType = MapCVariableDataType(cVariable.DataType);
            
            var cVar = new CVar
            {
                Culture = MapCVariableToCVarCulture(cVariable.Culture),
                DataType = cVarDataType,
                Description = cVariable.Description,
                InputVariable = cVariable.InputVariable,
                Name = cVariable.Name,
                Notes = cVariable.Notes,
                OutputVariable = cVariable.OutputVariable,
                InputVarRequired = cVariable.InputVarRequired
            };
            
            // Check the string since the GetValue() method may not return null if the Value is of type null
            if (string.IsNullOrWhiteSpace(cVariable.JsonSerializedValue))
            {
                return cVar;
            }
            
            // DateTime values are set only when GetValue returns a DateTimeOffset, and they are
            // converted to the server's local clock time. For example, 12:00 +00:00 on a server at
            // +02:00 is stored as 14:00. Any other value type leaves the CVar without a value.
            if (cVar.DataType == CVar.genmVariableDataType.genmdt_DateTime)
            {
                if (cVariable.GetValue() is DateTimeOffset dt)
                {
                    cVar.SetValue(dt.LocalDateTime);
                }
            }
            else
            {
                // Non-date values are passed through as GetValue returns them.
                cVar.SetValue(cVariable.GetValue());
            }

            return cVar;
        }

        /// <summary>
        /// The only five CVariable types translate to String, Long, Decimal, DateTime and Boolean.
        /// Any other value throws without a message.
        /// </summary>
        private static CVar.genmVariableDataType MapCVariableDataType(CVariableDataType cVariableDataType)
        {
            switch (cVariableDataType)
            {
                case CVariableDataType.String:
                    return CVar.genmVariableDataType.genmdt_String;
                case CVariableDataType.Int:
                    return CVar.genmVariableDataType.genmdt_Long;
                case CVariableDataType.Double:
                    return CVar.genmVariableDataType.genmdt_Decimal;
                case CVariableDataType.DateTime:
                    return CVar.genmVariableDataType.genmdt_DateTime;
                case CVariableDataType.Bool:
                    return CVar.genmVariableDataType.genmdt_Boolean;
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Inverse of the private type switch, and also used by the input variable DTO mapper.
        /// Integer, Image, Byte, Single and Unknown all throw.
        /// </summary>
        public static CVariableDataType MapCVarDataType(CVar.genmVariableDataType cVarDataType)
        {
            switch (cVarDataType)
            {
                case CVar.genmVariableDataType.genmdt_String:
                    return CVariableDataType.String;
                case CVar.genmVariableDataType.genmdt_Long:
                    return CVariableDataType.Int;
                case CVar.genmVariableDataType.genmdt_Decimal:
                    return CVariableDataType.Double;
                case CVar.genmVariableDataType.genmdt_DateTime:
                    return CVariableDataType.DateTime;
                case CVar.genmVariableDataType.genmdt_Boolean:
                    return CVariableDataType.Bool;
                default:
                    throw new InvalidOperationException();
            }
        }

        /// <summary>
        /// Both the Japanese and the Japan CVar cultures map to Japanese, so a CVar with the Japan
        /// culture comes back as the Japanese one after a round trip. Turkish and Turkey stay
        /// distinct.
        /// </summary>
        private static CVariableLanguageType MapCVarCultureToCVariable(CVar.genmCulture cVarLanguageType)
        {
            switch (cVarLanguageType)
            {
                case CVar.genmCulture.genmcDEFAULT:
                    return CVariableLanguageType.Default;
                case CVar.genmCulture.genmcINVARIANT:
                    return CVariableLanguageType.Invariant;
                case CVar.genmCulture.genmcTURKISH:
                    return CVariableLanguageType.Turkish;
                case CVar.genmCulture.genmcJAPANESE:
                    return CVariableLanguageType.Japanese;
                case CVar.genmCulture.genmcJAPAN:
                    return CVariableLanguageType.Japanese;
                case CVar.genmCulture.genmcTURKEY:
                    return CVariableLanguageType.TurkeyTurkish;
                case CVar.genmCulture.genmcGERMAN:
                    return CVariableLanguageType.German;
                case CVar.genmCulture.genmcENGLISH:
                    return CVariableLanguageType.English;
                case CVar.genmCulture.genmcFRENCH:
                    return CVariableLanguageType.French;
                case CVar.genmCulture.genmcSPANISH:
                    return CVariableLanguageType.Spanish;
                case CVar.genmCulture.genmcCHINA:
                    return CVariableLanguageType.Chinese;
            }

            // Reached for any culture not handled by a case, since the switch has no default.
            throw new InvalidOperationException(
                "Unsupported genmLanguage encountered: " + cVarLanguageType);
        }

        /// <summary>
        /// Japanese maps back only to the Japanese CVar culture, never to Japan.
        /// </summary>
        private static CVar.genmCulture MapCVariableToCVarCulture(CVariableLanguageType cVariableLanguageType)
        {
            switch (cVariableLanguageType)
            {
                case CVariableLanguageType.Default:
                    return CVar.genmCulture.genmcDEFAULT;
                case CVariableLanguageType.Invariant:
                    return CVar.genmCulture.genmcINVARIANT;
                case CVariableLanguageType.Turkish:
                    return CVar.genmCulture.genmcTURKISH;
                case CVariableLanguageType.TurkeyTurkish:
                    return CVar.genmCulture.genmcTURKEY;
                case CVariableLanguageType.German:
                    return CVar.genmCulture.genmcGERMAN;
                case CVariableLanguageType.English:
                    return CVar.genmCulture.genmcENGLISH;
                case CVariableLanguageType.French:
                    return CVar.genmCulture.genmcFRENCH;
                case CVariableLanguageType.Spanish:
                    return CVar.genmCulture.genmcSPANISH;
                case CVariableLanguageType.Japanese:
                    return CVar.genmCulture.genmcJAPANESE;
                case CVariableLanguageType.Chinese:
                    return CVar.genmCulture.genmcCHINA;
            }

            // Reached for any language type the switch does not list.
            throw new InvalidOperationException(
                "Unsupported genmLanguage encountered: " + cVariableLanguageType);
        }
    }
}
