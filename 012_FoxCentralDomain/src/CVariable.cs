/*
 * Describes a typed variable of a job instance and stores its value as a JSON string. SetJsonValue
 * writes that string with Json.NET. GetValue reads it back as the CLR type chosen by DataType. The
 * two To methods copy the variable into its input or output form.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel;

namespace FoxCentral.Domain
{
    public class CVariable
    {
        public int Id { get; set; }

        public CVariableLanguageType Culture { get; set; }

        [DisplayName("Data type")]
        public CVariableDataType DataType { get; set; }
        public string Description { get; set; }
        public bool InputVariable { get; set; }
        public bool InputVarRequired { get; set; }
        public string Name { get; set; }
        public string Notes { get; set; }
        public bool OutputVariable { get; set; }
        public int JobInstanceId { get; set; }
        public string JsonSerializedValue { get; set; }

        /// <summary>
        /// Nothing checks the value against DataType here; GetValue later reads the JSON back as
        /// the type mapped from DataType.
        /// </summary>
        public void SetJsonValue(object value)
        {
            JsonSerializedValue = JsonConvert.SerializeObject(value);
        }

        /// <summary>
        /// Returns null when no value was stored. Otherwise it deserializes to the mapped type:
        /// DataType Int with "42" gives a boxed int 42, and Dat gives a DateTimeOffset.
        /// </summary>
        public object GetValue()
        {
            if (JsonSerializedValue == null)
                return null;
            return JsonConvert.DeserializeObject(JsonSerializedValue, GetTypeFromCVariableType());
        }

        /// <summary>
        /// Copies every property, including the raw JSON value, into a new InputVariable; the
        /// source object is left unchanged.
        /// </summary>
        public InputVariable ToInputVariable()
        {
            return new InputVariable
            {
                Culture = Culture,
                DataType = DataType,
                Description = Description,
                Id = Id,
                InputVariable = InputVariable,
                InputVarRequired = InputVarRequired,
                JobInstanceId = JobInstanceId,
                JsonSerializedValue = JsonSerializedValue,
                Name = Name,
                Notes = Notes,
                OutputVariable = OutputVariable
            };
        }

        /// <summary>
        /// Does the same field-by-field copy as ToInputVariable, producing an OutputVariable.
        /// </summary>
        public OutputVariable ToOutputVariable()
        {
            return new OutputVariable
            {
                Culture = Culture,
                DataType = DataType,
                Description = Description,
                Id = Id,
                InputVariable = InputVariable,
                InputVarRequired = InputVarRequired,
                JobInstanceId = JobInstanceId,
                JsonSerializedValue = JsonSerializedValue,
                Name = Name,
                Notes = Notes,
                OutputVariable = OutputVariable
            };
        }

        /// <summary>
        /// Maps the five supported data types to CLR types. Any other DataType throws
        /// InvalidOperationException, which reaches GetValue's caller only when a value is present.
        /// </summary>
        private Type GetTypeFromCVariableType()
        {
            switch (DataType)
            {
                case CVariableDataType.Bln:
                    return typeof(bool);
                case CVariableDataType.Str:
                    return typeof(string);
                case CVariableDataType.Dat:
                    return typeof(DateTimeOffset);
                case CVariableDataType.Int:
                    return typeof(int);
                case CVariableDataType.Dbl:
                    return typeof(double);
                default:
                    throw new InvalidOperationException("Unsupported CVariableDataType encountered.");
            }
        }
    }
}
