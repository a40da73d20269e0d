/*
 * Holds the timing settings of one job and implements ISchedulable: a start date, an optional end
 * date and last execution date, and a recurring flag. It also holds an Interval count whose unit
 * is given by IntervalType, an until rule with an optional ExactRuns count, a DaysOfWeek string, a
 * configured flag and a time zone id.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    public class Schedule : ISchedulable
    {
        public int Id { get; set; }

        /// <summary>
        /// DataType.Date only hints how the value is shown; the DateTimeOffset still holds a time
        /// and an offset.
        /// </summary>
        [DataType(DataType.Date), Display(Name = "Start date")]
        public DateTimeOffset StartDate { get; set; }

        [DataType(DataType.Date), Display(Name = "End date")]
        public DateTimeOffset? EndDate { get; set; }

        [DataType(DataType.Date), Display(Name = "Last Execution Date")]
        public DateTimeOffset? LastExecutionDate { get; set; }

        public Job Job { get; set; }

        public int JobId { get; set; }

        [Display(Name = "Is recurring")]
        public bool IsRecurring { get; set; }

        public int? ExactRuns { get; set; }

        public int Interval { get; set; }

        [Display(Name = "Recurrence interval unit")]
        public RecurrenceInterval IntervalType { get; set; }

        [Display(Name = "Until")]
        public RecurrenceType UntilType { get; set; }

        [Display(Name = "daysOfWeek")]
        public string DaysOfWeek { get; set; }

        public bool IsConfigured { get; set; }

        public string TimeZoneId { get; set; }
    }
}
