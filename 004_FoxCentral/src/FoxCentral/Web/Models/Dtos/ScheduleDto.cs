using Newtonsoft.Json;
using System;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Schedule of all details - DTO
    /// </summary>
    public class ScheduleDto : FoxCentral.Domain.ISchedulable
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        /// <summary>
        /// Gets or sets the schedule's start date.
        /// </summary>
        [JsonProperty("startDate")]
        public DateTimeOffset StartDate { get; set; }

        /// <summary>
        /// Gets or sets the end date of the schedule if it is through-end-date type, otherwise is null.
        /// </summary>
        [JsonProperty("endDate")]
        public DateTimeOffset? EndDate { get; set; }

        /// <summary>
        /// Gets or sets the exact runs number if it is a exact-runs type, otherwise is null.
        /// </summary>
        [JsonProperty("exactRuns")]
        public int? ExactRuns { get; set; }

        /// <summary>
        /// Gets or sets the frequency number(for example if the interval for is DAYS and frequency is 5,
        /// then the schedule would run every 5 days).
        /// </summary>
        [JsonProperty("interval")]
        public int Interval { get; set; }

        /// <summary>
        /// Gets or sets the type of the interval.
        /// </summary>
        [JsonProperty("intervalType")]
        public Domain.RecurrenceInterval IntervalType { get; set; }

        [JsonProperty("isRecurring")]
        public bool IsRecurring { get; set; }

        [JsonProperty("untilType")]
        public Domain.RecurrenceType UntilType { get; set; }

        /// <summary>
        /// The days of the week are carried as one string, not as a collection.
        /// </summary>
        [JsonProperty("daysOfWeek")]
        public string DaysOfWeek { get; set; }

        [JsonProperty("isConfigured")]
        public bool IsConfigured { get; set; }

        /// <summary>
        /// Time zone don't get mapped to db, so reschedule every day at the valid hours in this time zone
        /// </summary>
        [JsonProperty("timeZoneId")]
        public string TimeZoneId { get; set; }

        /// <summary>
        /// Holds the validation error for this schedule; it is meant to be empty when the schedule
        /// is valid.
        /// </summary>
        [JsonProperty("validationErrorMessage")]
        public string ValidationErrorMessage { get; set; }

        /// <summary>
        /// The configured status uses the web Constants enum, not a Domain type.
        /// </summary>
        [JsonProperty("configuredStatus")]
        public Constants.ConfigureScheduleStatus ConfiguredStatus { get; set; }

        /// <summary>
        /// LastExecutionDate has no JsonProperty, so it serializes under its C# name rather than
        /// camelCase.
        /// </summary>
        public DateTimeOffset? LastExecutionDate { get; set; }
    }
}
