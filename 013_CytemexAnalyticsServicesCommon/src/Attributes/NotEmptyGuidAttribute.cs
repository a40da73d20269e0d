/*
 * Fails DataAnnotations validation for a member that holds Guid.Empty. IsValid builds the failure
 * message from the member's display name first. It returns null, which the validator treats as
 * success, only for a non-empty Guid. Any other value fails, including null and any value that is
 * not a Guid.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Common.Attributes
{
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.Field | AttributeTargets.Property, AllowMultiple = false)]
    public class NotEmptyGuidAttribute : ValidationAttribute
    {
        public const string DefaultErrorMessage = "The {0} field must not be empty.";

        public NotEmptyGuidAttribute()
            : base(DefaultErrorMessage)
        {
        }

        /// <summary>
        /// Example: an IsolationId property left at Guid.Empty yields "The IsolationId field must
        /// not be empty."
        /// </summary>
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            var errorMessage = new ValidationResult(string.Format(DefaultErrorMessage, validationContext.DisplayName));

            if (value is Guid valueAsGuid)
            {
                return valueAsGuid == Guid.Empty ? errorMessage : null;
            }

            return errorMessage;
        }
    }
}
