/*
 * Adds an entered text Value to a domain variable and checks that value against the variable's
 * DataType during model validation. Validate skips every check when the variable is optional and
 * no value arrived. Otherwise it picks a parser by type, and checkType runs it, treating any
 * exception as a failed check. Each failure yields one error tied to Value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class CVariableViewModel : Domain.CVariable, IValidatableObject
    {
        public string Value { get; set; }

        /// <summary>
        /// This is the parser shape used by checkType: the parsed result is discarded, and only
        /// whether parsing throws matters.
        /// </summary>
        public delegate void ParseDelegateType(string input);

        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            string message;

            // An optional variable with a null Value passes outright, but an empty string still
            // goes through the type checks, so "" fails Number.
            if (!InputVarRequired && Value == null)
            {
                message = "";
                yield break;
            }

            // A DataType with no case here yields no errors.
            switch (DataType)
            {
                case Domain.CVariableDataType.Boolean:
                    // bool.Parse accepts "true" or "false" in any case, trimmed; "1", "yes" and a
                    // null Value all fail.
                    if (!checkType(BoolParse, Value, out message))
                    {
                        yield return new ValidationResult("A boolean value must be provided.", new[] { nameof(Value) });
                    }
                    break;
                case Domain.CVariableDataType.Decimal:
                    // double.Parse follows the current culture, so the accepted decimal separator
                    // depends on it.
                    if (!checkType(DoubleParse, Value, out message))
                    {
                        yield return new ValidationResult("A numerical value must be provided.", new[] { nameof(Value) });
                    }
                    break;
                case Domain.CVariableDataType.Number:
                    // int.Parse rejects fractions and overflow: "12" passes, while "12.5" and
                    // "3000000000" fail.
                    if (!checkType(IntParse, Value, out message))
                    {
                        yield return new ValidationResult("A numerical value must be provided.", new[] { nameof(Value) });
                    }
                    break;
                case Domain.CVariableDataType.DateTime:
                    if (Value == null)
                    {
                        yield return new ValidationResult("A date value must be provided.", new[] { nameof(Value) });
                    }
                    break;
                case Domain.CVariableDataType.Text:
                    if (string.IsNullOrEmpty(Value) || string.IsNullOrWhiteSpace(Value))
                    {
                        yield return new ValidationResult("A string value must be provided.", new[] { nameof(Value) });
                    }
                    break;
            }
        }

        /// <summary>
        /// The exception text comes back through message, but Validate does not put it into its
        /// results.
        /// </summary>
        private bool checkType(ParseDelegateType parseMethod, string input, out string message)
        {
            try
            {
                parseMethod(input);
                message = "";
                return true;
            }
            catch (Exception ex)
            {
                message = ex.Message;
                return false;
            }
        }

        private void BoolParse(string input)
        {
            bool.Parse(input);
        }

        private void DoubleParse(string input)
        {
            double.Parse(input);
        }

        private void IntParse(string input)
        {
            int.Parse(input);
        }
    }
}
