/*
 * Rejects a DateTimeOffset whose calendar day, read in its own offset, comes before the server's
 * local date; the time of day is ignored, so any time today passes.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Web.Models.Validations
{
    public class StartDateNotInPastAttribute : ValidationAttribute
    {
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            // Unboxing throws if value is null or is not a DateTimeOffset.
            var date = (DateTimeOffset)value;
            if (date.DateTime.Date < DateTime.Now.Date)
            {
                return new ValidationResult("Start date cannot be in the past");
            }
            return ValidationResult.Success;
        }
    }
}
