/*
 * Describes one work item's activity: status and message text, plus start and completion times
 * that stay null until set.
 */
using System;

namespace FoxCentral.Web.Models
{
    public class InstanceActivityWorkItemData
    {
        public string Status { get; set; }
        public string Message { get; set; }
        public DateTimeOffset? DateInitiated { get; set; }
        public DateTimeOffset? DateCompleted { get; set; }
    }
}
