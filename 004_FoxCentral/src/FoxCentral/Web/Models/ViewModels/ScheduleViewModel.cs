/*
 * Form model for a job schedule: a start, an optional recurrence every Interval units of
 * IntervalType, and an end set by a run count or an end date. It can be filled from a stored
 * Schedule. The two string properties carry the dates as UTC text, while StartDate and EndDate
 * hold the DateTimeOffset values. Validate can return several errors together.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

using FoxCentral.Domain;
using FoxCentral.Web.Models.Validations;

namespace FoxCentral.Web.Models.ViewModels
{
    public class ScheduleViewModel : ISchedulable, IValidatableObject
    {
        public ScheduleViewModel() { }

        /// <summary>
        /// Copies the stored schedule's fields; DaysOfWeek, TimeZoneId and LastExecutionDate keep
        /// their defaults, and JobName is null when Job is null.
        /// </summary>
        public ScheduleViewModel(Schedule schedule)
        {
            EndDate = schedule.EndDate;
            ExactRuns = schedule.ExactRuns;
            Id = schedule.Id;
            Interval = schedule.Interval;
            IntervalType = schedule.IntervalType;
            IsRecurring = schedule.IsRecurring;
            JobId = schedule.JobId;
            StartDate = schedule.StartDate;
            UntilType = schedule.UntilType;
            JobName = schedule.Job?.Name;
            IsConfigured = schedule.IsConfigured;
        }

        public int Id { get; set; }


        [Required(ErrorMessage = "Start date is required")]
        [StartDateNotInPast]
        [Display(Name = "Start date")]
        [DataType(DataType.Date)]
        public DateTimeOffset StartDate { get; set; }

        public string StartDateStringInput
        {
            get
            {
                // "Z" here is a literal character, so the time is converted to UTC first; for
                // example 10:00 at +02:00 renders as "…T08:00:00.000Z".
                return StartDate.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ");
            }
            set
            {
                // Null or empty input leaves StartDate as it was.
                if (!string.IsNullOrEmpty(value))
                {
                    // The success flag is not read, so unparseable text stores
                    // default(DateTimeOffset), and text without an offset is read in the server's
                    // local offset.
                    DateTimeOffset.TryParse(value, out var result);
                    StartDate = result; ;
                }
            }
        }

        public string EndDateStringInput
        {
            get
            {
                // A missing end date renders as an empty string rather than a formatted default.
                if (!EndDate.HasValue) return "";
                return EndDate.Value.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ");
            }
            set
            {
                if (!string.IsNullOrEmpty(value))
                {
                    // This parses the same way as StartDateStringInput, and any non-empty input
                    // gives EndDate a value, so HasValue becomes true even when parsing fails.
                    DateTimeOffset.TryParse(value, out var result);
                    EndDate = result; ;
                }
            }
        }

        [Display(Name = "End date")]
        [DataType(DataType.Date)]
        public DateTimeOffset? EndDate { get; set; }

        public int JobId { get; set; }

        [Display(Name = "Is recurring")]
        public bool IsRecurring { get; set; }

        [Display(Name = "Exact runs")]
        public int? ExactRuns { get; set; }

        public int Interval { get; set; }

        [Display(Name = "Recurrence interval unit")]
        public RecurrenceInterval IntervalType { get; set; }

        [Display(Name = "Until")]
        public RecurrenceType UntilType { get; set; }

        [Display(Name = "daysOfWeek")]
        public string DaysOfWeek { get; set; }

        [Display(Name = "Job")]
        public string JobName { get; set; }

        public bool IsConfigured { get; set; }

        public string TimeZoneId { get; set; }

        public DateTimeOffset? LastExecutionDate { get; set; }

        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            // The fallback only shapes the message below, which is reached only when EndDate has a
            // value, so that message always shows EndDate itself.
            DateTimeOffset parsedEndDate = EndDate ?? new DateTimeOffset();
            // This repeats the attribute's day-level check, comparing StartDate's date in its own
            // offset with the server's local date.
            if (StartDate.Date.Date < DateTime.Now.Date)
            {
                yield return new ValidationResult($"The Start Date cannot be in the past", new[] { nameof(StartDate) });
            }
            if (IsRecurring)
            {
                // Accepts 1 to 9999 inclusive: 0 and 10000 both fail.
                if (Interval < 1 || Interval > 9999)
                {
                    yield return new ValidationResult("An interval number greater than zero and less than 10000 must be provided.", new[] { nameof(Interval) });
                }
                // Any UntilType other than Number or Date gets no end-condition check.
                if (UntilType == RecurrenceType.Number)
                {
                    if (ExactRuns == null || ExactRuns < 1 || ExactRuns > 9999)
                    {
                        yield return new ValidationResult("A number of runs greater than zero and less than 10000 must be provided.", new[] { nameof(ExactRuns) });
                    }
                }
                else if (UntilType == RecurrenceType.Date)
                {
                    if (EndDate == null)
                    {
                        yield return new ValidationResult("An end date must be provided for a schedule that ends on a date.", new[] { nameof(EndDate) });
                    }
                    else if (EndDate < StartDate)
                    {
                        // Values are compared as instants, so offsets matter: 01:00 at +02:00 is
                        // earlier than 00:30 at +00:00 on the same day, and equal instants pass;
                        // "D" prints the culture's long date.
                        yield return new ValidationResult($"End Date ({parsedEndDate.ToString("D")}) must come " +
                            $"after Start Date ({StartDate.ToString("D")}).", new[] { nameof(EndDate) });
                    }
                }
            }
        }
    }
}
