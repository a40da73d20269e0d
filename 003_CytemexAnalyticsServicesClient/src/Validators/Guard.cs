/*
 * Argument checks that return silently when the value is acceptable and otherwise throw an
 * argument exception naming the parameter. Each method tests one condition, so callers chain
 * several to validate one input.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;

namespace Cytemex.Analytics.Services.Client.Validators
{
    public static class Guard
    {
        internal static void ArgumentNotNull(string argumentName, object value)
        {
            if (value == null)
            {
                throw new ArgumentNullException(argumentName);
            }
        }

        /// <summary>
        /// Whitespace-only strings such as "  " are rejected as well, and with
        /// ArgumentNullException rather than ArgumentException.
        /// </summary>
        internal static void ArgumentNotNullOrWhiteSpace(string argumentName, string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new ArgumentNullException(argumentName);
            }
        }

        internal static void ArgumentNotEmptyGuid(string argumentName, Guid value)
        {
            // Only Guid.Empty fails, and the message is worded as for a missing value.
            if (value == Guid.Empty)
            {
                throw new ArgumentException($"Value cannot be null or empty.\nParameter name: {argumentName}");
            }
        }

        /// <summary>
        /// Applies the object's data-annotation attributes with validateAllProperties true, so
        /// Range and similar attributes are checked as well as Required. The value must not be null
        /// because ValidationContext rejects a null instance.
        /// </summary>
        internal static void ArgumentIsValid(string argumentName, object value)
        {
            var context = new ValidationContext(value);
            var results = new List<ValidationResult>();

            if (!Validator.TryValidateObject(value, context, results, true))
            {
                // Joins every failure message with its trailing period removed, so two failures
                // read as "A must be ..., B must be between 1 and 5".
                var errorMessage = string.Join(", ", results.Select(r => r.ErrorMessage.TrimEnd('.'))) ?? "";
                throw new ArgumentException($"{argumentName} is invalid.\n{errorMessage}");
            }
        }

        /// <summary>
        /// Zero passes; only negative values throw.
        /// </summary>
        internal static void ArgumentIsNotNegative(string argumentName, long value)
        {
            if (value < 0)
            {
                throw new ArgumentOutOfRangeException(argumentName);
            }
        }

        /// <summary>
        /// NaN compares false with 0, so it passes this check.
        /// </summary>
        internal static void ArgumentIsNotNegative(string argumentName, double value)
        {
            if (value < 0)
            {
                throw new ArgumentOutOfRangeException(argumentName);
            }
        }
    }
}
