/*
 * View model for one bot event row: its type, job, bot user and machine, message and event time,
 * with DisplayName labels on most fields.
 */
using System.ComponentModel;
using FoxCentral.Domain;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotEventViewModel
    {
        public int Id { get; set; }

        [DisplayName("Type")]
        public BotEventType BotEventType { get; set; }

        [DisplayName("Job")]
        public string JobName { get; set; }

        public DateTimeOffset JobInstanceCreatedTime { get; set; }

        [DisplayName("User")]
        public string BotUserName { get; set; }
        [DisplayName("Machine")]
        public string BotMachineName { get; set; }

        [DisplayName("Message")]
        public string Message { get; set; }
        [DisplayName("Event time")]
        public DateTimeOffset EventTime { get; set; }

        /// <summary>
        /// Computed on each read, never stored. It uses .DateTime, so the clock time is printed as
        /// stored without converting its offset; the format gives day, short month name and year,
        /// then 24-hour time followed by the AM/PM designator, all under the current culture.
        /// </summary>
        [DisplayName("Job instance")]
        public string JobInstanceDisplayName => JobName + " (" + JobInstanceCreatedTime.DateTime.ToString("d MMM yyyy - HH:mm tt") + ")";
    }
}
