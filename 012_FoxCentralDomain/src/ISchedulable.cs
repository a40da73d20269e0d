/*
 * Describes anything that can be scheduled: a start time and optional end time, recurrence by an
 * interval counted in a RecurrenceInterval unit, an end rule from RecurrenceType, a days-of-week
 * string and a time zone.
 */
using System;

namespace FoxCentral.Domain
{
    public interface ISchedulable
    {
        int Id { get; set; }
        DateTimeOffset StartDate { get; set; }
        DateTimeOffset? EndDate { get; set; }
        DateTimeOffset? LastExecutionDate { get; set; }
        bool IsRecurring { get; set; }
        int? ExactRuns { get; set; }
        int Interval { get; set; }
        RecurrenceInterval IntervalType { get; set; }
        RecurrenceType UntilType { get; set; }
        string DaysOfWeek { get; set; }
        bool IsConfigured { get; set; }
        string TimeZoneId { get; set; }
    }
}
